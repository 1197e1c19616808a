' Reads and writes the custom properties stored under a sheet or subset XML node. LoadFromNode
' finds the custom-properties container and builds one CustomProp per entry through the
' constructor. It sorts them by their flags value into a visible and a hidden dictionary, each
' keyed by property name. Each instance keeps its own XML node, so SaveToNode can later write
' propName and propValue back into that same node in place.
Option Explicit On 
Option Strict On

Namespace AutoCAD_SheetSet
    Public Class CustomProp
        Public mNode As Xml.XmlNode
        Public propName As String
        Public propValue As String
        Private myFlags As String

        ''' <summary>
        ''' Returns the visible properties and passes the hidden ones back through hiddenDict.
        ''' hiddenDict is replaced with a new dictionary on every call, so a caller that omits it
        ''' loses the hidden entries. Without a custom-properties container the result is an empty
        ''' dictionary.
        ''' </summary>
        Friend Shared Function LoadFromNode(parentNode As Xml.XmlNode, Optional ByRef hiddenDict As Dictionary(Of String, CustomProp) = Nothing) As Dictionary(Of String, CustomProp)
            Dim resultDict As New Dictionary(Of String, CustomProp)
            hiddenDict = New Dictionary(Of String, CustomProp)
            Dim errorReport As String = Constants.vbNullString
            Dim customPropsNode As Xml.XmlNode = parentNode.SelectSingleNode(TagConstants.KeyNode_CustomProps)
            If customPropsNode Is Nothing Then
                Return resultDict
            Else
                Dim nodes As Xml.XmlNodeList = customPropsNode.SelectNodes(TagConstants.NodeName_CustomProp)
                Dim child As Xml.XmlNode
                For Each child In nodes
                    Dim newCustProp As New CustomProp(child)
                    ' A second entry with an already used name makes Dictionary.Add throw. That
                    ' entry is then skipped, its message is added to the report, and loading
                    ' continues with the rest.
                    Try
                        If newCustProp.Flags = TagConstants.FlagValue_CustomPropHidden Then
                            hiddenDict.Add(newCustProp.propName, newCustProp)
                        Else
                            resultDict.Add(newCustProp.propName, newCustProp)
                        End If
                    Catch ex As Exception
                        errorReport &= TagConstants.EndOfStringItemDelim & ex.Message
                    End Try
                Next
                ' All failures are shown together in one message box after the loop, not once per
                ' entry.
                If errorReport <> Constants.vbNullString Then
                    MessageBox.Show(TagConstants.errorMsg_ReadingCustomProp & errorReport, SheetSet.MessageBoxTitle)
                End If
            End If
            Return resultDict
        End Function

        Public ReadOnly Property Flags() As String
            Get
                Return myFlags
            End Get
        End Property

        ''' <summary>
        ''' Child entries are matched by their name attribute. If there is no flags or value child,
        ''' the matching field stays Nothing.
        ''' </summary>
        Friend Sub New(parent As Xml.XmlNode)
            mNode = parent
            propName = mNode.Attributes(TagConstants.AttributeName_Name).Value
            Dim childrenNodes As Xml.XmlNodeList = mNode.SelectNodes(TagConstants.NodeName_Generic)
            Dim childNode As Xml.XmlNode
            For Each childNode In childrenNodes
                Select Case childNode.Attributes(TagConstants.AttributeName_Name).Value
                    Case TagConstants.NodeValue_Flags
                        myFlags = childNode.InnerText
                    Case TagConstants.NodeValue_Value
                        propValue = childNode.InnerText
                End Select
            Next
        End Sub

        ''' <summary>
        ''' Rewrites the name attribute and the text of the existing value child. If there is no
        ''' value child but a flags child exists, the flags child is cloned, renamed to the value
        ''' entry, given the custom-property type and inserted right after it. With neither child
        ''' present, no value is written.
        ''' </summary>
        Friend Sub SaveToNode()
            mNode.Attributes(TagConstants.AttributeName_Name).Value = propName
            Dim childrenNodes As Xml.XmlNodeList = mNode.SelectNodes(TagConstants.NodeName_Generic)
            Dim valueNode As Xml.XmlNode = Nothing
            Dim lastNode As Xml.XmlNode = Nothing
            Dim childNode As Xml.XmlNode
            For Each childNode In childrenNodes
                Select Case childNode.Attributes(TagConstants.AttributeName_Name).Value
                    Case TagConstants.NodeValue_Flags
                        lastNode = childNode
                    Case TagConstants.NodeValue_Value
                        childNode.InnerText = propValue
                        valueNode = childNode
                End Select
            Next
            If valueNode Is Nothing AndAlso lastNode IsNot Nothing Then
                valueNode = lastNode.Clone()
                valueNode.Attributes(TagConstants.AttributeName_Name).Value = TagConstants.NodeValue_Value
                valueNode.Attributes(TagConstants.AttributeName_Type).Value = TagConstants.AttributeValue_CustomPropType
                valueNode.InnerText = propValue
                mNode.InsertAfter(valueNode, lastNode)
            End If
        End Sub

    End Class

End Namespace
