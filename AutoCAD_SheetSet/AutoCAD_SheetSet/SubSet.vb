' Represents a subset of a sheet set, or the root of the tree when it has no parent. The
' constructor reads the node's strings and new-sheet settings. It then recurses into the XML
' children, building nested SubSet and Sheet objects in document order. SaveAll and RemapPaths
' walk the same tree depth first, handling each subset, then its child subsets, then its own
' sheets.
Option Explicit On

Namespace AutoCAD_SheetSet

    Public Class SubSet
        ' tags should typically be used for intenral work within a program
        ' this allows adjusting the 'display name' separate from the 'working names'
        Public Tag As String

        Private mySheetSet As SheetSet
        Private myParent As SubSet
        Private myNode As Xml.XmlNode
        Private myHandle As String

        Private myContainedSubSets As List(Of SubSet)
        Private myContainedSheets As List(Of Sheet)

        ''' <summary>
        ''' Declared without a type, so it holds an Object; Title and SaveSubSet convert it to
        ''' String.
        ''' </summary>
        Public Name = Constants.vbNullString ' title
        Public Description As String = Constants.vbNullString
        Public PromptForTemplate As Boolean
        Public DoNotPlot As Boolean

        Public NewSheetCreation As SheetSet.NewSheetInfo

        Public ReadOnly Property Title As String
            Get
                Return CType(Name, String)
            End Get
        End Property

        Public ReadOnly Property SubSets() As ObjectModel.ReadOnlyCollection(Of SubSet)
            Get
                Return myContainedSubSets.AsReadOnly
            End Get
        End Property

        ''' <summary>
        ''' Collects sheets depth first: this subset's own sheets, then each child subset's full
        ''' list. Example: a root holding sheet S1 and child A holding S2 gives S1, S2.
        ''' </summary>
        Public Function AllSheets() As List(Of Sheet)
            Dim result As New List(Of Sheet)
            result.AddRange(Me.Sheets)
            For Each childSubSet As SubSet In Me.SubSets
                result.AddRange(childSubSet.AllSheets)
            Next
            Return result
        End Function

        Public ReadOnly Property Sheets() As ObjectModel.ReadOnlyCollection(Of Sheet)
            Get
                Return myContainedSheets.AsReadOnly
            End Get
        End Property

        Public ReadOnly Property Handle() As String
            Get
                Return myHandle
            End Get
        End Property

        Friend Function GetXmlNode() As Xml.XmlNode
            Return myNode
        End Function

        Public ReadOnly Property Owner() As SheetSet
            Get
                Return mySheetSet
            End Get
        End Property

        Public ReadOnly Property Parent() As SubSet
            Get
                Return myParent
            End Get
        End Property

        ''' <summary>
        ''' Only subsets with a parent are added to the owner's handle dictionary, so the root is
        ''' not registered. A duplicate handle makes Add throw, and the exception propagates, so the
        ''' whole load fails. Sheet handles that case differently by assigning a new handle.
        ''' </summary>
        Friend Sub New(node As Xml.XmlNode, parentSubSet As SubSet, ownerSheetSet As SheetSet)
            ' Set first because each Sheet built below reaches the owner through this subset's
            ' Owner inside its own constructor.
            mySheetSet = ownerSheetSet
            myParent = parentSubSet
            myNode = node

            Name = Constants.vbNullString
            Description = Constants.vbNullString

            myHandle = myNode.Attributes(TagConstants.AttributeName_Handle).Value
            If myParent IsNot Nothing Then
                Try
                    ownerSheetSet._allItems.Add(myHandle, Me) ' key doubleupliate throws
                Catch ex As Exception
                    Throw ex
                End Try
            End If

            LoadSheetSetSubSetProps()
            LoadStrings()

            myContainedSubSets = New List(Of SubSet)
            myContainedSheets = New List(Of Sheet)
            Dim child As Xml.XmlNode
            ' Only direct children that are sheets or subsets are used; other children are
            ' ignored. Each child subset recurses into its own children the same way.
            For Each child In node
                If child.Name = TagConstants.NodeName_Sheet Then
                    Dim ss As Sheet
                    Try
                        ss = New Sheet(child, Me)
                    Catch ex As Exception
                        Throw ex
                    End Try
                    myContainedSheets.Add(ss)
                ElseIf child.Name = TagConstants.NodeName_SubSet Then
                    Dim sub1 As SubSet
                    Try
                        sub1 = New SubSet(child, Me, ownerSheetSet)
                    Catch ex As Exception
                        Throw ex
                    End Try
                    myContainedSubSets.Add(sub1)
                End If
            Next
        End Sub

        Private Sub LoadStrings()
            Dim stringNodes As Xml.XmlNodeList = myNode.SelectNodes(TagConstants.NodeName_Generic)
            Dim child As Xml.XmlNode
            For Each child In stringNodes
                Select Case child.Attributes(TagConstants.AttributeName_Name).Value
                    Case TagConstants.nodeValue_SubSetSet_Name
                        Name = child.InnerText
                    Case TagConstants.NodeValue_Description
                        Description = child.InnerText
                    Case TagConstants.NodeValue_PromptForSheetTemplate
                        PromptForTemplate = (child.InnerText = TagConstants.attrValue_True)
                    Case TagConstants.NodeValue_SubSetDoNotPlot
                        DoNotPlot = (child.InnerText = TagConstants.attrValue_True)

                End Select
            Next
        End Sub


        ''' <summary>
        ''' Finds the default subset-properties entry and the new-sheet file reference entry by
        ''' property name. Both are wrapped in a NewSheetInfo, which SaveSheetSetSubSetProps and
        ''' RemapPaths later use.
        ''' </summary>
        Private Sub LoadSheetSetSubSetProps()

            Dim layoutListProp As Xml.XmlNode = SheetSet.SelectSingleNodeWithPropName(
                myNode, TagConstants.KeyNode_SubSetProps, TagConstants.attrValue_DefaultSheetSubSetProps)

            Dim defLayoutProp As Xml.XmlNode = SheetSet.SelectSingleNodeWithPropName(
                myNode, TagConstants.NodeVal_NewSheetFileReference, TagConstants.expectedDefaultNewSheetFileReference)

            NewSheetCreation = New SheetSet.NewSheetInfo(mySheetSet, layoutListProp, defLayoutProp)

        End Sub

        ''' <summary>
        ''' Only updates entries that already exist; unlike Sheet.WriteProperties, missing entries
        ''' are not created. The booleans are written as the true or false constants.
        ''' </summary>
        Private Sub SaveSubSet()
            Dim stringNodes As Xml.XmlNodeList = myNode.SelectNodes(TagConstants.NodeName_Generic)
            Dim child As Xml.XmlNode
            For Each child In stringNodes
                Select Case child.Attributes(TagConstants.AttributeName_Name).Value
                    Case TagConstants.nodeValue_SubSetSet_Name
                        child.InnerText = CStr(Name)
                    Case TagConstants.NodeValue_Description
                        child.InnerText = Description
                    Case TagConstants.NodeValue_PromptForSheetTemplate
                        If PromptForTemplate Then
                            child.InnerText = TagConstants.attrValue_True
                        Else
                            child.InnerText = TagConstants.attrValue_False
                        End If
                    Case TagConstants.NodeValue_SubSetDoNotPlot
                        If DoNotPlot Then
                            child.InnerText = TagConstants.attrValue_True
                        Else
                            child.InnerText = TagConstants.attrValue_False
                        End If
                End Select
            Next
        End Sub

        Private Sub SaveSheetSetSubSetProps()
            NewSheetCreation.Save()
        End Sub

        'also called on sheets
        Friend Sub RemapPaths(Optional breakLinks As Boolean = False, Optional pathRoot As String = Nothing, Optional replacementRoot As String = Nothing)
            If Owner.RemapLog IsNot Nothing Then
                If myParent IsNot Nothing Then
                    Owner.RemapLog.Add(TagConstants.SubSetTitlePrefix & Title)
                End If
                Owner.RemapLog.Add(TagConstants.remapAllSheetLayouts)
            End If
            NewSheetCreation.ReMap(breakLinks, pathRoot, replacementRoot)
            For Each childSubSet As SubSet In myContainedSubSets
                childSubSet.RemapPaths(breakLinks, pathRoot, replacementRoot)
            Next
            For Each child As Sheet In myContainedSheets
                child.RemapFilePaths(breakLinks, pathRoot, replacementRoot)
            Next
        End Sub

        ''' <summary>
        ''' Runs in this order: new-sheet settings, this subset's strings, child subsets
        ''' recursively, then WriteProperties on each sheet.
        ''' </summary>
        Friend Sub SaveAll()
            SaveSheetSetSubSetProps()
            SaveSubSet()
            For Each childSubSet As SubSet In Me.myContainedSubSets
                childSubSet.SaveAll()
            Next
            For Each child As Sheet In Me.myContainedSheets
                child.WriteProperties()
            Next
        End Sub

    End Class

End Namespace
