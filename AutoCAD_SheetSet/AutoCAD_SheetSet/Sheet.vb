' Represents one sheet of a sheet set, loaded from its XML node and written back to it. The
' constructor registers the sheet in the owner's handle dictionary. LoadSheetProps then reads the
' standard string entries, the layout file reference and the custom properties into public fields.
' Callers edit those fields, and WriteProperties copies them back into the same node, creating
' missing entries. RemapFilePaths and FoundFilePath resolve or rewrite the layout file location,
' logging each change when the owner has a remap log.
Option Explicit On
Imports System.IO


Namespace AutoCAD_SheetSet
    Public Class Sheet
        Public Tag As String
        Public XTagObject As Object

        ''' <summary>
        ''' Owner is reached through this field, so a sheet needs a parent subset before its
        ''' constructor touches Owner.
        ''' </summary>
        Private myParent As SubSet ' for subset or sheetset

        Private myNode As Xml.XmlNode
        Private myHandle As String

        Public Title As String = Constants.vbNullString
        Public Description As String
        Public Number As String
        Public Revision As String
        Public RevisionDate As String

        Public Purpose As String
        Public Category As String
        Public DoNotPlot As Boolean
        Public SheetCustomProps As Dictionary(Of String, CustomProp)

        Public LayoutName As String
        Public FilePath As String
        Public LayoutHandle As String
        Public FilePath_Relative As String
        Public FilePath_UNC As String
        Public FoundLayoutName As String

        Friend Function GetXmlNode() As Xml.XmlNode
            Return myNode
        End Function

        Public ReadOnly Property Handle() As String
            Get
                Return myHandle
            End Get
        End Property

        Public ReadOnly Property Owner() As SheetSet
            Get
                Return myParent.Owner
            End Get
        End Property

        Public ReadOnly Property Parent() As SubSet
            Get
                Return myParent
            End Get
        End Property

        ''' <summary>
        ''' The handle must be unique across the whole sheet set. If the owner's dictionary already
        ''' holds it, the sheet gets a new handle made of a prefix plus a GUID. That handle is also
        ''' written into the XML node, so the saved file and the dictionary agree.
        ''' </summary>
        Friend Sub New(node As Xml.XmlNode, parentSubSet As SubSet)
            myParent = parentSubSet
            myNode = node
            myHandle = myNode.Attributes(TagConstants.AttributeName_Handle).Value
            Try
                Owner._allItems.Add(myHandle, Me)
            Catch ex As Exception
                ' change the hadnle and add .. cause its necssary
                myHandle = TagConstants.attrPreFixFauxHandle & Guid.NewGuid.ToString
                myNode.Attributes(TagConstants.AttributeName_Handle).Value = myHandle
                Owner._allItems.Add(myHandle, Me)
            End Try

            LoadSheetProps()
        End Sub

        Private Sub LoadSheetProps()
            Dim child As Xml.XmlNode
            Dim info As SheetSet.FileReference

            For Each child In myNode.SelectNodes(TagConstants.NodeName_Generic)
                Select Case child.Attributes(TagConstants.AttributeName_Name).Value
                    Case TagConstants.NodeValue_Name
                        Title = child.InnerText
                    Case TagConstants.NodeValue_Description
                        Description = child.InnerText
                    Case TagConstants.NodeValue_SheetNumber
                        Number = child.InnerText
                    Case TagConstants.NodeValue_Category
                        Category = child.InnerText
                    Case TagConstants.NodeValue_DoNotPlot
                        ' Only text exactly equal to the true constant counts; any other text,
                        ' including an empty one, gives False.
                        DoNotPlot = (child.InnerText = TagConstants.attrValue_True)
                    Case TagConstants.nodeValue_Purpose
                        Purpose = child.InnerText
                    Case TagConstants.NodeValue_Revision
                        Revision = child.InnerText
                    Case TagConstants.NodeValue_RevisionDate
                        RevisionDate = child.InnerText
                End Select
            Next

            ' The layout reference is found by its property name among the node's property
            ' entries. Its parts are copied into separate fields so they can be edited or remapped
            ' and then written back by WriteProperties.
            Dim layoutFileRefNode As Xml.XmlNode = SheetSet.SelectSingleNodeWithPropName(myNode, TagConstants.KeyNode_SubSetProps, TagConstants.NodeVal_LayoutFileReference)

            info = New SheetSet.FileReference(Owner, layoutFileRefNode, False)
            LayoutName = info.Name
            LayoutHandle = info.Handle
            FilePath = info.FilePath
            FilePath_Relative = info.FilePath_Relative
            FilePath_UNC = info.FilePath_UNC

            ' Hidden custom properties are not kept here, so WriteProperties writes back only the
            ' visible ones.
            SheetCustomProps = CustomProp.LoadFromNode(myNode)

        End Sub

        ''' <summary>
        ''' Returns empty when neither an absolute nor a relative path is stored. Otherwise the file
        ''' is resolved from both paths and the sheet set's own path. If that finds nothing, the
        ''' stored absolute path is returned when ifnotfoundusesavedvalue is True, and an empty
        ''' string otherwise.
        ''' </summary>
        Public Function FoundFilePath(Optional ifnotfoundusesavedvalue As Boolean = True) As String
            If FilePath = Constants.vbNullString AndAlso FilePath_Relative = Constants.vbNullString Then
                Return Constants.vbNullString
            Else
                Dim result As String = SheetSet.FileReference.ResolveFilePath(
                    FilePath, FilePath_Relative, Owner.Path)
                If result = Constants.vbNullString And ifnotfoundusesavedvalue Then
                    Return FilePath
                Else
                    Return result
                End If
            End If
        End Function

        ''' <summary>
        ''' Works in two modes. With a pathRoot, every occurrence of pathRoot in both stored paths
        ''' is replaced by replacementRoot, and each change is logged as a before/after pair. For
        ''' example, with "C:\Old" and "D:\New", "C:\Old\A.dwg" becomes "D:\New\A.dwg". Without a
        ''' pathRoot, the file is resolved through FoundFilePath and, if found, stored as the new
        ''' absolute path.
        ''' </summary>
        Friend Sub RemapFilePaths(Optional breakLinks As Boolean = False, Optional pathRoot As String = Nothing, Optional replacementRoot As String = Nothing)

            ' In Visual Basic a Nothing pathRoot compares equal to the empty string, so omitting
            ' it selects the resolve mode.
            If pathRoot <> Constants.vbNullString Then
                If FilePath_Relative <> Constants.vbNullString Then
                    If Owner.RemapLog IsNot Nothing Then
                        Owner.RemapLog.Add(FilePath_Relative)
                    End If
                    FilePath_Relative = FilePath_Relative.Replace(pathRoot, replacementRoot)
                    If Owner.RemapLog IsNot Nothing Then
                        Owner.RemapLog.Add(FilePath_Relative)
                    End If
                End If

                If FilePath <> Constants.vbNullString Then
                    If Owner.RemapLog IsNot Nothing Then
                        Owner.RemapLog.Add(FilePath)
                    End If

                    FilePath = FilePath.Replace(pathRoot, replacementRoot)

                    If Owner.RemapLog IsNot Nothing Then
                        Owner.RemapLog.Add(FilePath)
                    End If
                Else
                    Dim FoundFilePath As String = Me.FoundFilePath(False)
                    If FoundFilePath <> Constants.vbNullString Then
                        If Owner.RemapLog IsNot Nothing Then
                            Owner.RemapLog.Add(FilePath)
                            Owner.RemapLog.Add(FoundFilePath)
                        End If
                    End If
                End If

            Else
                Dim FoundFilePath As String = Me.FoundFilePath(False)
                If Owner.RemapLog IsNot Nothing Then
                    Owner.RemapLog.Add(TagConstants.remapLayoutTitlePrefix & Title)
                End If
                If FoundFilePath <> Constants.vbNullString Then
                    If Owner.RemapLog IsNot Nothing Then
                        Owner.RemapLog.Add(FilePath)
                        Owner.RemapLog.Add(FoundFilePath)
                    End If
                    ' The copy helper gets the saved and the found path before FilePath is
                    ' overwritten, because the old value is gone after the next line.
                    If breakLinks = True Then
                        SheetSetResources.PathHelper.TryCopyPath(FilePath, FoundFilePath)
                    End If
                    FilePath = FoundFilePath
                Else
                    If Owner.RemapLog IsNot Nothing Then
                        Owner.RemapLog.Add(FilePath & TagConstants.remapNoFileFoundSuffix & FilePath_Relative & TagConstants.EndOfStringItemDelim)
                        Owner.RemapLog.Add(Constants.vbNullString)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Writes the standard entries by matching values to names by position. propToSave must
        ''' keep the same order as the name list in the loop below. For example, position 4 pairs
        ''' the do-not-plot entry with the true or false constant chosen from DoNotPlot.
        ''' </summary>
        Friend Sub WriteProperties()
            Dim stringNodes As Xml.XmlNodeList = myNode.SelectNodes(TagConstants.NodeName_Generic)
            Dim valPosition As Integer = 0
            ' The first existing generic child is the template for any entry that is missing.
            Dim valNodeToClone As Xml.XmlNode = stringNodes(0)
            Dim propToSave() As String =
                {Title, Description, Number, Category, CStr(IIf(DoNotPlot, TagConstants.attrValue_True, TagConstants.attrValue_False)),
                Purpose, Revision, RevisionDate}


            For Each nodeType In {TagConstants.NodeValue_Name, TagConstants.NodeValue_Description, TagConstants.NodeValue_SheetNumber,
                                  TagConstants.NodeValue_Category, TagConstants.NodeValue_DoNotPlot, TagConstants.nodeValue_Purpose,
                                  TagConstants.NodeValue_Revision, TagConstants.NodeValue_RevisionDate}
                Dim val As String = propToSave(valPosition)
                If val = Constants.vbNullString Then
                    val = Constants.vbNullString
                End If
                Dim foundNode As Boolean = False
                Dim child As Xml.XmlNode
                ' Every child carrying this name is updated, not just the first one.
                For Each child In stringNodes
                    If child.Attributes(TagConstants.AttributeName_Name).Value = nodeType Then
                        foundNode = True
                        child.InnerText = val
                    End If
                Next
                ' A missing entry is cloned from the template, renamed and inserted right after
                ' the template, so new entries land near the start of the node.
                If foundNode = False Then
                    Dim newNode As Xml.XmlNode = valNodeToClone.Clone
                    newNode.Attributes(TagConstants.AttributeName_Name).Value = nodeType
                    newNode.InnerText = val
                    myNode.InsertAfter(newNode, valNodeToClone)
                End If
                valPosition += 1
            Next


            ' The file reference is rebuilt from the same property entry that LoadSheetProps read,
            ' filled from the fields that may have been edited or remapped, and then saved.
            Dim fileRefNode As Xml.XmlNode = SheetSet.SelectSingleNodeWithPropName(myNode, TagConstants.KeyNode_SubSetProps,
                                                                               TagConstants.NodeVal_LayoutFileReference)
            Dim FileRef As New SheetSet.FileReference(Owner, fileRefNode, True)
            FileRef.Name = Me.LayoutName
            FileRef.Handle = Me.LayoutHandle
            FileRef.FilePath = Me.FilePath
            FileRef.FilePath_Relative = Me.FilePath_Relative
            FileRef.FilePath_UNC = Me.FilePath_UNC
            FileRef.Save()
            For Each prop As CustomProp In SheetCustomProps.Values
                prop.SaveToNode()
            Next
        End Sub

        ''' <summary>
        ''' Walks up from the parent subset, joining names with the directory separator, and stops
        ''' below the root unless includeSheetSetName is True. Example: a sheet in subset B inside A
        ''' under root R gives "A\B" on Windows, or "R\A\B" with the flag. A sheet directly under
        ''' the root gives an empty string.
        ''' </summary>
        Public Function SubSetPath(Optional includeSheetSetName As Boolean = False) As String
            Dim current As SubSet = Parent
            Dim result As String = Constants.vbNullString
            While current IsNot Nothing AndAlso (current IsNot Owner.Root OrElse includeSheetSetName)
                If result = Constants.vbNullString Then
                    result = CStr(current.Name)
                Else
                    result = current.Name + Path.DirectorySeparatorChar + result
                End If
                current = current.Parent ' loops up to the top
            End While
            Return result
        End Function


    End Class
End Namespace
