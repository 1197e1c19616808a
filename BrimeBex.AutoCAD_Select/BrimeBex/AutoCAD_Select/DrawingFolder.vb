Imports App.Text

Namespace BrimeBex.AutoCAD_Select
Public Class DrawingFolder

    Public Tag As String

    Private folders As List(Of DrawingFolder)
    Private files As List(Of DrawingFile)
    Private _Path As String
    Private _ObjectTypeName As String
    Private _objectnamewildcard As String


    ''' <summary>
    ''' Tot welk DrawingFolder behoort deze DrawingFolder
    ''' </summary>
    ''' <remarks></remarks>
    Private _Parent As DrawingFolder
    Private _ErrorMessage As String


    Event OpenDrawing(dwg As DrawingFile, ByRef cancel As Boolean,
                      number As Integer, total As Integer)
    Event OpenDrawingsDone(cancelled As Boolean, dwgs As List(Of DrawingFile))

    Event WildCardChanged()

    Friend Sub StartOpening(c As Integer)
        _drawingsToOpen = c
        dwgOpenend = New List(Of DrawingFile)
        _ErrorMessage = StringResources.ReadString5()
    End Sub

    ''' <summary>
    ''' Subfolders pass the call up the parent chain, so progress events and the opened list are
    ''' kept only on the root.
    ''' </summary>
    Friend Sub HandleDrawing(dwg As DrawingFile, ByRef cancel As Boolean)
        If _Parent Is Nothing Then
            ' Only the root raises OpenDrawing. The number is the 1-based position among drawings
            ' collected so far, and total is the value given to StartOpening. For example, the
            ' third drawing of 10 gives number 3 and total 10.
            RaiseEvent OpenDrawing(dwg, cancel, dwgOpenend.Count + 1, _drawingsToOpen)
            If cancel Then
                _ErrorMessage = StringResources.ReadString55()
                Return
            Else
                If Not dwgOpenend Is Nothing Then
                    dwgOpenend.Add(dwg)
                End If
            End If
        Else
            _Parent.HandleDrawing(dwg, cancel)
        End If
    End Sub

    Friend Sub FinishOpening(cancel As Boolean, Optional dwg As DrawingFile = Nothing)
        If _Parent Is Nothing Then
            ' FinishOpening can run without StartOpening on this root, so an empty list is made
            ' before the event is raised.
            If dwgOpenend Is Nothing Then
                dwgOpenend = New List(Of DrawingFile)
            End If
            If Not dwg Is Nothing Then
                dwgOpenend.Add(dwg)
            End If
            ' Listeners receive the list, then the root drops it. Nothing means no opening pass is
            ' in progress.
            RaiseEvent OpenDrawingsDone(cancel, dwgOpenend)
            _drawingsToOpen = Nothing
            dwgOpenend = Nothing
        Else
            _Parent.FinishOpening(cancel, dwg)
        End If
    End Sub

    Private _drawingsToOpen As Integer
    Private dwgOpenend As List(Of DrawingFile)


    Public ReadOnly Property ErrorMessage As String
        Get
            Return _ErrorMessage
        End Get
    End Property

    Private Sub New()

    End Sub


    ''' <summary>
    ''' Initializes a new instance of the <see cref="DrawingFolder"/> class.
    ''' </summary>
    ''' <param name="folderPath">The folder path.</param>
    ''' <param name="parent">The parent folder.</param>
    ''' <param name="objectName">Name van het block, blockReference, Textstyle, layer, linetype, etc.
    ''' In this class all DrawingFiles will have the property objectNameWildcard.</param>
    ''' <param name="objectnamewildcard">The object name wildcard.</param>
    ''' <param name="IncludeSubFolders">Find drawings also in subfolders.</param>
    ''' <param name="OpenDrawingLater">if set to <c>true</c> the objects in the	drawing will <b>not
    ''' </b> be found instantly. You then have to use the <seealso cref="OpenAndFindObjects"></seealso>
    ''' sub. Experimental</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal folderPath As String, ByVal parent As DrawingFolder, ByVal objectName As String,
                    ByVal objectnamewildcard As String,
                   Optional ByVal IncludeSubFolders As Boolean = False,
                   Optional ByRef OpenDrawingLater As Boolean = False,
                   Optional filter() As String = Nothing)

        ' When not activated, folders and files stay Nothing, and SubFolders returns Nothing.
        If Not Commons.IsActivated Then Exit Sub

        folders = New List(Of DrawingFolder)
        files = New List(Of DrawingFile)


        _Path = folderPath

        If filter Is Nothing Then
            ReDim filter(0)
            filter(0) = StringResources.ReadString56()
        End If


        _Parent = parent
        ' Only the root stores the type name and wildcard. Children read them through Parent.
        If parent Is Nothing Then
            If Not objectName Is Nothing Then
                _ObjectTypeName = objectName
            Else
                _ObjectTypeName = StringResources.ReadString5()
            End If
            If Not objectnamewildcard Is Nothing Then
                _objectnamewildcard = objectnamewildcard
            Else
                _objectnamewildcard = StringResources.ReadString5()
            End If
        End If


        ' Open nu eerst drawings in de folder:

        Dim drwgs As New List(Of String)
        For Each file As String In IO.Directory.GetFiles(folderPath, StringResources.ReadString57(), IO.SearchOption.TopDirectoryOnly)
            ' GetExtension includes the leading dot; the case of the extension does not matter.
            If filter.Contains(IO.Path.GetExtension(file), StringComparer.OrdinalIgnoreCase) Then
                drwgs.Add(file)
            End If
        Next

        For Each dwg As String In drwgs
            ' The type name comes from the property, which is upper-cased, while the wildcard is
            ' passed as given.
            Dim d = New DrawingFile(dwg, Me, ObjectTypeName, objectnamewildcard, True)

            files.Add(d)
        Next

        If IncludeSubFolders Then
            For Each Folder As String In IO.Directory.GetDirectories(folderPath)
                ' Any exception while building a subfolder, at any depth below it, drops that
                ' whole subtree, and the scan goes on with the next folder.
                Try
                    ' Subfolders always get OpenDrawingLater True, so only the root opens
                    ' drawings, in one pass over the whole tree.
                    Dim f As New DrawingFolder(Folder, Me, ObjectTypeName, objectnamewildcard, IncludeSubFolders, True, filter)
                    folders.Add(f)
                Catch ex As Exception
                    ' Toegang tot het pad 'F:\Recycle.Bin' is geweigerd.
                End Try
            Next
        End If

        If parent Is Nothing Then
            If Not OpenDrawingLater Then OpenAndFindObjects(False)
        End If
    End Sub

    Public Sub OpenAndFindObjects(ByRef cancel As Boolean)
        Dim root = Parent_Root
        If root Is Nothing Then
            root = Me
        End If
        ' Progress is kept on the root, but the total counts only the unopened drawings under this
        ' folder.
        root.StartOpening(UnOpenDrawings.Count)
        ' fOpenAndFindObjects sets cancel ByRef. FinishOpening still runs after a cancel, so
        ' OpenDrawingsDone fires with the drawings handled before it.
        fOpenAndFindObjects(cancel)
        FinishOpening(cancel, Nothing)
    End Sub


    ''' <summary>
    ''' A drawing counts as unopened while DrawingObjects is Nothing.
    ''' </summary>
    Public Function UnOpenDrawings() As ObjectModel.ReadOnlyCollection(Of DrawingFile)
        Dim allDrwngs = AllDrawings()
        Dim l As New List(Of DrawingFile)
        For Each d As DrawingFile In allDrwngs
            If d.DrawingObjects Is Nothing Then
                l.Add(d)
            End If
        Next
        Return l.AsReadOnly
    End Function

    Protected Friend Sub fOpenAndFindObjects(ByRef cancel As Boolean)
        ' The handler runs before the drawing opens, so a cancel from the handler leaves that
        ' drawing and all later ones unopened.
        For Each dwg As DrawingFile In files
            If dwg.DrawingObjects Is Nothing Then
                HandleDrawing(dwg, cancel)
                If cancel Then
                    _ErrorMessage = StringResources.ReadString55()
                    Exit Sub
                End If
                dwg.OpenAndFindObjects_CallFromFolder()
            End If
        Next

        For Each subfolder As DrawingFolder In folders
            ' Because cancel is ByRef, a cancel set deep in the tree also stops the remaining
            ' siblings at every level above.
            If cancel Then Exit Sub
            subfolder.fOpenAndFindObjects(cancel)
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing for the root itself rather than Me. Callers must fall back to Me, as
    ''' OpenAndFindObjects does.
    ''' </summary>
    Public ReadOnly Property Parent_Root As DrawingFolder
        Get
            If _Parent Is Nothing Then
                Return Nothing
            Else
                Dim root As DrawingFolder = _Parent
                Do
                    If root.Parent Is Nothing Then
                        Exit Do
                    End If
                    root = root.Parent

                Loop
                Return root
            End If
        End Get
    End Property

    Public ReadOnly Property Parent As DrawingFolder
        Get
            Return _Parent
        End Get
    End Property

    ''' <summary>
    ''' Name van het block, blockReference, Textstyle, layer, linetype, etc.
    ''' In this class all DrawingFiles will have the property objectNameWildcard.
    ''' Elke file kan er een andere hebben,
    ''' dit is voor het type object in elke tekening.
    ''' Except ROOT
    ''' </summary>
    ''' <value>The name of the object type.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ObjectTypeName As String
        Get
            ' Upper-cased on every read. On a non-root folder the setter does nothing.
            If Parent Is Nothing Then
                ' ROOT
                Return _ObjectTypeName.ToUpper
            Else
                Return _Parent.ObjectTypeName.ToUpper
            End If
        End Get
        Set(value As String)
            If Parent Is Nothing Then
                ' ROOT
                _ObjectTypeName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Usually, all objects use the same wildcard,
    ''' but this class can also handle a filename as well:
    ''' <example>Find screessands (zandschermen) in the same site as drawing "plattegrond"</example>
    ''' Except ROOT. In default way, all DrawingFiles will have the property objectNameWildcard.
    ''' Elke file kan er een andre naam voordig
    ''' in geval van tekeningbestanden als zoekterm.
    ''' dit is voor de zoeknaam van de gevonden objecten.
    ''' </summary>
    ''' <value>The name of the object name.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ObjectNameWildCard As String
        Get
            If Parent Is Nothing Then
                ' ROOT
                Return _objectnamewildcard.ToUpper
            Else
                Return _Parent.ObjectNameWildCard.ToUpper
            End If
        End Get
        Friend Set(value As String)
            ' The root stores the value, and every folder and file below gets it pushed. A
            ' non-root folder stores nothing. Only the root raises WildCardChanged, once per
            ' change.
            If Parent Is Nothing Then
                ' ROOT
                _objectnamewildcard = value
            End If
            For Each f As DrawingFolder In folders
                f.ObjectNameWildCard = value
            Next
            For Each d As DrawingFile In files
                d.ObjectNameWildCard = value
            Next
            If Parent Is Nothing Then
                RaiseEvent WildCardChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Counts every drawing in the tree, whether it has been opened or not.
    ''' </summary>
    Public Function CountDrawings() As Integer
        CountDrawings = files.Count
        For Each folder As DrawingFolder In folders
            CountDrawings += folder.CountDrawings
        Next
    End Function
    Public Function CountDrawingObjects() As Integer
        CountDrawingObjects = 0
        For Each dwg As DrawingFile In files
            ' This opens any drawing not yet opened, without progress events or a way to cancel.
            If dwg.DrawingObjects Is Nothing Then
                dwg.OpenAndFindObjects_CallFromFolder()
            End If
            CountDrawingObjects += dwg.DrawingObjects.Count
        Next

        For Each folder As DrawingFolder In folders
            CountDrawingObjects += folder.CountDrawingObjects
        Next
    End Function

    Private drwngsAll As ObjectModel.ReadOnlyCollection(Of DrawingFile)


    ''' <summary>
    ''' Built once and cached: this folder's files first, then each subfolder depth-first. Later
    ''' changes to the tree are not reflected.
    ''' </summary>
    Public Function AllDrawings() As ObjectModel.ReadOnlyCollection(Of DrawingFile)
        If drwngsAll Is Nothing Then
            Dim l As New List(Of DrawingFile)
            For Each d As DrawingFile In files
                l.Add(d)
            Next
            For Each f As DrawingFolder In folders
                For Each d As DrawingFile In f.AllDrawings()
                    l.Add(d)
                Next
            Next
            drwngsAll = l.AsReadOnly
        End If
        Return drwngsAll
    End Function

    ''' <summary>
    ''' Has the rootfolder the Drawing or Folder? local path or fullpath only
    ''' </summary>
    ''' <param name="path">local- or fullpath</param>
    ''' <returns>DrawingFolder or DrawingFile or nothing</returns>
    ''' <remarks></remarks>
    Public Function Has(path As String) As Object
        path = path.ToLower
        ' A path matching the resource pattern is treated as a file. Otherwise it is treated as a
        ' folder. Both sides are compared in lower case, and a match needs the whole stored Path
        ' to be equal.
        If path Like StringResources.ReadString58() Then
            ' if path is file: return file or nothing
            For Each file As DrawingFile In AllDrawings()
                If file.Path.ToLower = path Then
                    Return file
                End If
            Next
        Else
            ' if path is folder: return folder or nothing
            If Me.Path.ToLower = path Then
                Return Me
            End If
            For Each sub_f As DrawingFolder In AllSubFolders()
                If sub_f.Path.ToLower = path Then
                    Return sub_f
                End If
            Next
        End If
        Return Nothing
    End Function


    Private _allSubFolders As ObjectModel.ReadOnlyCollection(Of DrawingFolder)

    ''' <summary>
    ''' Pre-order, with each child followed by its descendants. Cached after the first call.
    ''' </summary>
    Public Function AllSubFolders() As ObjectModel.ReadOnlyCollection(Of DrawingFolder)

        If _allSubFolders Is Nothing Then
            Dim l As New List(Of DrawingFolder)
            For Each f As DrawingFolder In folders
                l.Add(f)
                For Each subF As DrawingFolder In f.AllSubFolders
                    l.Add(subF)
                Next
            Next
            _allSubFolders = l.AsReadOnly
        End If

        Return _allSubFolders
    End Function

    Public ReadOnly Property Path As String
        Get
            Return _Path
        End Get
    End Property


    Public ReadOnly Property Name As String
        Get
            Dim z = IO.Path.GetFileName(_Path)
            ' In this case the upper-cased full path becomes the name and is also written back
            ' into _Path.
            If z = StringResources.ReadString5() Then
                _Path = _Path.ToUpper
                z = _Path
            End If
            Return z
        End Get
    End Property

    Public ReadOnly Property SubFolders As ObjectModel.ReadOnlyCollection(Of DrawingFolder)
        Get
            If folders Is Nothing Then
                Return Nothing
            Else
                Return folders.AsReadOnly
            End If
        End Get
    End Property

    Public ReadOnly Property DrawingFiles As ObjectModel.ReadOnlyCollection(Of DrawingFile)
        Get
            Return files.AsReadOnly
        End Get
    End Property

    Public Sub Reload()
        For Each dwg As DrawingFile In files
            dwg.Reload()
        Next
        For Each f As DrawingFolder In folders
            f.Reload()
        Next
    End Sub

End Class ' DrawingFolder

End Namespace
