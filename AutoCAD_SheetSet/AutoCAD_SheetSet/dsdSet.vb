' Parses a sheet-set description text file into sheets grouped by drawing file, and can show the
' result in a WinForms TreeView. The constructor reads the file line by line and tracks whether it
' is inside a project section or a subset section. Each project section's file path and sheet name
' become a dsdSheet when the next section-header line arrives. Reading stops at the first
' target-type entry inside a subset section. ShowOnTreeView then walks Drawings to build a set
' node, then drawing nodes, then sheet nodes, each tagged with the object it shows.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Namespace AutoCAD_SheetSet
Public Class dsdSet
    ''' <summary>
    ''' Each access fetches the image again from the resource helper.
    ''' </summary>
    Public Shared ReadOnly Property dsdIcon As Image
        Get
            Return SheetSetResources.ImageResources.GetDsdIcon()
        End Get
    End Property
    Public Shared ReadOnly Property dwgIcon As Image
        Get
            Return SheetSetResources.ImageResources.GetDwgIcon()
        End Get
    End Property
    Public Shared ReadOnly Property SubSetIcon As Image
        Get
            Return SheetSetResources.ImageResources.GetSubSetIcon()
        End Get
    End Property

    Public Tag As String

#Region "Private Members"
    Private dsdPath As String
    Private targetTyp As Integer
    ''' <summary>
    ''' Key is the upper-cased drawing file name without extension. The value holds every sheet
    ''' whose path has that name, in file order.
    ''' </summary>
    Private _dsdDrawings As Dictionary(Of String, List(Of dsdSheet))

#End Region
    Public Sub New(ipath As String)
        dsdPath = ipath
        ' FileShare.ReadWrite lets the file be read while another process still has it open for
        ' writing.
        Dim fs As New FileStream(dsdPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim sr As New StreamReader(fs)


        Dim s As String
        Dim DrawingMarker As String = ResourceStrings.ProjectsMarker()
        Dim SubSetMarker As String = ResourceStrings.SubSetsMarker()
        Dim inProjectSection As Boolean
        Dim dwgName As String = ResourceStrings.EmptyText()
        Dim nwDwgName As String = dwgName
        Dim inSubsetSection As Boolean
        Using fs
            Using sr
                With sr
                    .BaseStream.Seek(0, SeekOrigin.Begin)
                    _dsdDrawings = New Dictionary(Of String, List(Of dsdSheet))
                    ' The loop ends at end of stream or at the Exit Do after a target type is
                    ' read, so later lines are never parsed.
                    Do While .Peek > -1
                        s = .ReadLine.Trim 'get a line from the file and trim it...
                        ' A section-header line closes the current section. A project section is
                        ' committed only here, so a project section with no header after it is not
                        ' added.
                        If Substr(s, 0, 1) = ResourceStrings.CrossSectionChar() Then
                            If inProjectSection AndAlso dwgName <> ResourceStrings.EmptyText() Then
                                Dim Sht As New dsdSheet(dwgName, nwDwgName, Me)
                                Dim S_List As List(Of dsdSheet)
                                ' Upper-casing makes grouping case-insensitive. For example,
                                ' "C:\A\Plan.dwg" and "D:\B\PLAN.DWG" both land in list "PLAN".
                                Dim drName As String = Sht.DrawingName.ToUpper 'Drawing key
                                If _dsdDrawings.ContainsKey(drName) Then
                                    S_List = _dsdDrawings(drName)
                                Else
                                    S_List = New List(Of dsdSheet)
                                    _dsdDrawings.Add(drName, S_List)
                                End If
                                S_List.Add(Sht)
                            End If
                            ' The state is reset after the commit, so the same header line can
                            ' also open a new section in the checks below.
                            inProjectSection = False
                            inSubsetSection = False
                            dwgName = ResourceStrings.EmptyText()
                            nwDwgName = dwgName
                        End If

                        ' The line is upper-cased and Substr clips the marker length, so a line
                        ' shorter than the marker compares without throwing.
                        If Substr(s, 0, DrawingMarker.Length).ToUpper = DrawingMarker Then
                            inProjectSection = True

                        ElseIf Substr(s, 0, SubSetMarker.Length).ToUpper = SubSetMarker Then
                            inProjectSection = False
                            inSubsetSection = True

                        ElseIf inProjectSection Then
                            If Substr(s, 0, 4).ToUpper = ResourceStrings.DwgNameKey() Then 'Get the file path and name
                                Try
                                    ' If there is no equal sign, IndexOf gives -1 and the whole
                                    ' line is kept.
                                    dwgName = s.Substring(s.IndexOf(ResourceStrings.EqualSign()) + 1)
                                Catch ex As Exception
                                    dwgName = ResourceStrings.EmptyText()
                                End Try
                                ' Skips the remaining checks for this line, because the path has
                                ' been taken.
                                Continue Do
                            ElseIf Substr(s, 0, 7).ToUpper = ResourceStrings.NewNameKey() Then
                                'Get the drawing name
                                Try
                                    nwDwgName = s.Substring(s.IndexOf(ResourceStrings.EqualSign()) + 1)
                                Catch ex As Exception

                                End Try
                            End If

                        ElseIf inSubsetSection Then 'There is a SubSet Definition and we are in it
                            If Substr(s, 0, 5).ToUpper = ResourceStrings.TargetTypeKey() Then
                                Try
                                    ' Val reads only the leading number after the equal sign and
                                    ' gives 0 if there is none.
                                    targetTyp = Val(s.Substring(s.IndexOf(ResourceStrings.EqualSign()) + 1))
                                    Exit Do
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    Loop
                    sr.Close()
                End With
            End Using
            fs.Close()
        End Using

    End Sub
    ''' <summary>
    ''' Returns at most length characters and clips at the end of the text. For example,
    ''' Substr("abc", 0, 7) gives "abc" and an empty line gives an empty result.
    ''' </summary>
    Private Function Substr(text As String, startIndex As Integer, length As Integer) As String
        Dim n As Integer = (text.Length - startIndex)
        Return text.Substring(startIndex, Math.Min(n, length))
    End Function

    ''' <summary>
    ''' Stays 0 unless a target-type line was parsed in a subset section.
    ''' </summary>
    Public ReadOnly Property TargetType As Integer
        Get
            Return targetTyp
        End Get
    End Property

    Public ReadOnly Property Path As String
        Get
            Return dsdPath
        End Get
    End Property


    Public ReadOnly Property Drawings As Dictionary(Of String, List(Of dsdSheet))
        Get
            Return _dsdDrawings
        End Get
    End Property

    Public ReadOnly Property Title As String
        Get
            Return System.IO.Path.GetFileNameWithoutExtension(dsdPath)
        End Get
    End Property

    ''' <summary>
    ''' Adds the set as a new root after PrepareTreeView has set up the tree. Existing nodes stay
    ''' unless clearTreeView asks PrepareTreeView to clear them.
    ''' </summary>
    Public Shared Sub ShowOnTreeView(ByVal setToShow As dsdSet, ByVal tv As TreeView, Optional singleSelect As Boolean = False,
                              Optional clearTreeView As Boolean = False, Optional Expand As Boolean = True)
        'General call
        SheetSet.PrepareTreeView(tv, singleSelect, clearTreeView)

        Dim dsdImage As String = ResourceStrings.DsdImageKey()
        Dim files As List(Of dsdSheet)
        'Creates the DSD item

        Dim DSDnode As TreeNode = tv.Nodes.Add(setToShow.Title)
        DSDnode.ImageKey = dsdImage
        DSDnode.SelectedImageKey = dsdImage
        DSDnode.Tag = setToShow

        'Now the drawings
        For Each drawingName As String In setToShow.Drawings.Keys
            files = setToShow.Drawings.Item(drawingName)
            'Create the Drawing parent item
            Dim DwgNode As TreeNode = Nothing
            ' A drawing node is tagged with its whole sheet list, so a handler can reach every
            ' sheet for that drawing file.
            DwgNode = DSDnode.Nodes.Add(drawingName)
            DwgNode.ImageKey = ResourceStrings.FolderImageKey()
            DwgNode.SelectedImageKey = DwgNode.ImageKey
            DwgNode.Tag = files

            'drawing items
            For Each drwngItem As dsdSheet In files
                ' The node text is the sheet name from the new-name entry, not the file path.
                Dim fileNode As TreeNode = DwgNode.Nodes.Add(drwngItem.Name)
                fileNode.ImageKey = ResourceStrings.DwgImageKey()
                fileNode.SelectedImageKey = fileNode.ImageKey
                fileNode.Tag = drwngItem
            Next
            ' Drawing nodes are expanded before the root, so with Expand set, all three levels
            ' open.
            If Expand = True Then DwgNode.Expand()
        Next
        If Expand = True Then DSDnode.Expand()
    End Sub

End Class
End Namespace
