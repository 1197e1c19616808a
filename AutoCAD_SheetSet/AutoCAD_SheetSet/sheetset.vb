' Loads a sheet-set DST file by converting it with DSTvsXML into an XML file in the temp folder,
' builds an object model over the XmlDocument, and converts the edited XML back to DST on Save.
' Initialize reads the SubSet tree, project properties, file references and selection sets from
' one document, and each wrapper keeps the XmlNode it was read from. Edits live in public fields
' until Save pushes them back into those nodes, serializes the document and converts it. ReMap
' rewrites stored paths either by find/replace or by resolving them near the DST's location, and
' shared TreeView helpers display the model.
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml

Namespace AutoCAD_SheetSet
Public Class SheetSet
  Implements IDisposable
  Public Tag As String
  ''' <summary>
  ''' Shared gate checked by Initialize: until Activate succeeds, no SheetSet reads anything from
  ''' its document.
  ''' </summary>
  Friend Shared IsActivated As Boolean
  ''' <summary>
  ''' Shared title, replaced by Activate only when a title other than ResourceStrings.E() is passed.
  ''' </summary>
  Friend Shared MessageBoxTitle As String = ResourceStrings.i_()
  ''' <summary>
  ''' Sets IsActivated only when Password equals ResourceStrings.J(). A wrong password changes
  ''' nothing, including the title.
  ''' </summary>
  Public Shared Sub Activate(ByVal Password As String, Optional ByVal MsgBoxTitle As String = "")
    If Password = ResourceStrings.J() Then
      IsActivated = True
      If MsgBoxTitle <> ResourceStrings.E() Then
        MessageBoxTitle = MsgBoxTitle
      End If
    End If
  End Sub
  Private _root As SubSet
  Private _path As String
  Private _xmlPath As String
  Private _dstName As String
  ''' <summary>
  ''' Filled while the root SubSet is built. It stays Nothing when Initialize exits early, which is
  ''' why the count methods guard against Nothing.
  ''' </summary>
  Friend _allItems As Dictionary(Of String, Object)
  Public ReadOnly Property AllItems As Dictionary(Of String, Object)
    Get
      Return _allItems
    End Get
  End Property
  ''' <summary>
  ''' Counts by runtime type name, so an item counts only when TypeName returns exactly
  ''' ResourceStrings.I(). Returns 0 before initialization.
  ''' </summary>
  Public Function SheetsCount() As Integer
    Dim sc As Integer = 0
    If _allItems Is Nothing Then Return 0
    For Each item As Object In AllItems.Values
      If TypeName(item) = ResourceStrings.I() Then sc += 1
    Next
    Return sc
  End Function
  ''' <summary>
  ''' Same scan as SheetsCount, but matches the type name ResourceStrings.j_().
  ''' </summary>
  Public Function SubSetsCount() As Integer
    Dim sc As Integer = 0
    If _allItems Is Nothing Then Return 0
    For Each item As Object In AllItems.Values
      If TypeName(item) = ResourceStrings.j_() Then sc += 1
    Next
    Return sc
  End Function
  Private _xmlDoc As XmlDocument
  Public ReadOnly Property Path As String
    Get
      Return _path
    End Get
  End Property
  Public ReadOnly Property Root As SubSet
    Get
      Return _root
    End Get
  End Property
  ''' <summary>
  ''' Name and Description forward to the root SubSet, so both need a successful Initialize.
  ''' Otherwise _root is Nothing.
  ''' </summary>
  Public Property Name As String
    Get
      Return _root.Name
    End Get
    Set(ByVal value As String)
      _root.Name = value
    End Set
  End Property
  Public Property Description As String
    Get
      Return _root.Description
    End Get
    Set(ByVal value As String)
      _root.Description = value
    End Set
  End Property
  Private _selSetsNode As XmlNode
  Public ReadOnly Property DstName As String
    Get
      Return _dstName
    End Get
  End Property
  ''' <summary>
  ''' Filled by ReadSelectionSets. Repeated initialization would append to it, since it is created
  ''' only once per instance.
  ''' </summary>
  Public SelSets As New List(Of SheetSelSet)
  ''' <summary>
  ''' Converts the DST to a temp XML file and loads it. _xmlPath keeps that temp path, because
  ''' Initialize deletes the file and Save later rewrites and reconverts at the same path.
  ''' </summary>
  Public Sub New(ByVal dstPath As String)
    _path = dstPath
    _dstName = IO.Path.GetFileNameWithoutExtension(_path)
    ' On conversion failure the message from ConvertDstToXml becomes the exception text, and no
    ' document is loaded.
    If Not ConvertDstToXml(dstPath, _xmlPath, merrMsg) Then Throw New Exception(merrMsg)
    _xmlDoc = New XmlDocument
    _xmlDoc.Load(_xmlPath)
    Initialize(_xmlDoc)
  End Sub
  ''' <summary>
  ''' Wraps a document already in memory. _xmlPath stays unset here, so this instance has no temp
  ''' file of its own for Save to write.
  ''' </summary>
  Public Sub New(ByVal xmlDoc As XmlDocument, Optional ByVal dstPath As String = "")
    _path = dstPath
    _dstName = IO.Path.GetFileNameWithoutExtension(_path)
    Initialize(xmlDoc)
  End Sub
  ''' <summary>
  ''' Order matters. _allItems must exist before the root SubSet is built with Me, and selection
  ''' sets are read last so their lookups into AllItems see the items that construction added.
  ''' </summary>
  Private Sub Initialize(ByVal doc As XmlDocument)
    ' Without activation, _root and _allItems stay Nothing and no temp file is deleted.
    If Not SheetSet.IsActivated Then Exit Sub
    _xmlDoc = doc
    Dim n As XmlNode = _xmlDoc.SelectSingleNode(ResourceStrings.K())
    _allItems = New Dictionary(Of String, Object)
    _root = New SubSet(n, Nothing, Me)
    ReadProperties()
    ReadFileReferences()
    ReadSelectionSets()
    ' Delete failures are swallowed. The document is already in memory, and Save recreates the
    ' file anyway.
    Try
      If _xmlPath <> ResourceStrings.E() Then
        File.Delete(_xmlPath)
      End If
    Catch
    End Try
  End Sub
  ''' <summary>
  ''' Delegates to the root SubSet, which builds the NewSheetInfo for the set.
  ''' </summary>
  Public Function NewSheetCreation() As NewSheetInfo
    Return _root.NewSheetCreation
  End Function
  ''' <summary>
  ''' Matches each property child by its ResourceStrings.L() attribute. Children with other
  ''' attribute values are ignored, and a project field keeps Nothing if its child is absent.
  ''' </summary>
  Private Sub ReadProperties()
    Dim nl As XmlNodeList = _root.GetXmlNode().SelectNodes(ResourceStrings.k_()), i As XmlNode
    For Each i In nl
      Select Case i.Attributes(ResourceStrings.L()).Value
        Case ResourceStrings.l_()
          ProjectMilestone = i.InnerText
        Case ResourceStrings.M()
          ProjectName = i.InnerText
        Case ResourceStrings.m_()
          ProjectNumber = i.InnerText
        Case ResourceStrings.N()
          ProjectPhase = i.InnerText
      End Select
    Next
    ' The custom-property dictionaries come from CustomProp.LoadFromNode. WriteProperties later
    ' saves each entry in both dictionaries back to its own node.
    SheetCustomProps = CustomProp.LoadFromNode(_root.GetXmlNode(), SheetSetCustomProps)
    ' Only the first matching node is examined. Its FileReference is parsed just to take FilePath,
    ' so the resolved fallback path from that constructor may be what OutputFolderPath receives.
    nl = _root.GetXmlNode().SelectNodes(ResourceStrings.n_())
    If nl IsNot Nothing AndAlso nl.Count > 0 Then
      Dim nod As XmlNode = nl.Item(0).SelectSingleNode(ResourceStrings.O()), ofl As FileReference
      If nod IsNot Nothing Then
        ofl = New FileReference(Me, nod, False)
        OutputFolderPath = ofl.FilePath
      End If
    End If
  End Sub
  ''' <summary>
  ''' Mirror of ReadProperties, pushing the four project fields back into the same attribute-matched
  ''' children. OutputFolderPath is not written back.
  ''' </summary>
  Private Sub WriteProperties()
    Dim nl As XmlNodeList = _root.GetXmlNode().SelectNodes(ResourceStrings.k_()), i As XmlNode
    For Each i In nl
      Select Case i.Attributes(ResourceStrings.L()).Value
        Case ResourceStrings.l_()
          i.InnerText = ProjectMilestone
        Case ResourceStrings.M()
          i.InnerText = ProjectName
        Case ResourceStrings.m_()
          i.InnerText = ProjectNumber
        Case ResourceStrings.N()
          i.InnerText = ProjectPhase
      End Select
    Next
    For Each sc As CustomProp In SheetCustomProps.Values
      sc.SaveToNode()
    Next
    For Each ssc As CustomProp In SheetSetCustomProps.Values
      ssc.SaveToNode()
    Next
  End Sub
  ''' <summary>
  ''' A missing selection-set container leaves SelSets empty and _selSetsNode Nothing.
  ''' </summary>
  Private Sub ReadSelectionSets()
    _selSetsNode = _root.GetXmlNode().SelectSingleNode(ResourceStrings.o_())
    If _selSetsNode Is Nothing Then Exit Sub
    Dim nl As XmlNodeList = _selSetsNode.SelectNodes(ResourceStrings.P())
    For Each c As XmlNode In nl
      Dim ss As New SheetSelSet(Me, c)
      SelSets.Add(ss)
    Next
  End Sub
  ''' <summary>
  ''' Holds the last error from construction or Save. Save appends with &amp;= after a backup
  ''' failure, so one message can describe both failures.
  ''' </summary>
  Public merrMsg As String
  Public ProjectName As String
  Public ProjectPhase As String
  Public ProjectMilestone As String
  Public ProjectNumber As String
  Public SheetSetCustomProps As Dictionary(Of String, CustomProp)
  Public SheetCustomProps As Dictionary(Of String, CustomProp)
  Public OutputFolderPath As String
  Private _calloutsNode As XmlNode
  Private _modelViewsNode As XmlNode
  Public LabelView As FileReference
  Public PageSetupOverride As FileReference
  Public Callouts As List(Of FileReference)
  Public ModelViews As List(Of FileReference)
  ''' <summary>
  ''' Callouts and ModelViews are created only when their container nodes exist, so either list may
  ''' stay Nothing. Save and remap code check for that.
  ''' </summary>
  Private Sub ReadFileReferences()
    _calloutsNode = _root.GetXmlNode().SelectSingleNode(ResourceStrings.p_())
    If _calloutsNode IsNot Nothing Then
      Callouts = New List(Of FileReference)
      Dim nl As XmlNodeList = _calloutsNode.SelectNodes(ResourceStrings.Q())
      For Each i As XmlNode In nl
        Dim co As New FileReference(Me, i, False)
        Callouts.Add(co)
      Next
    End If
    ' Model views are located through a named-property node rather than a fixed path.
    ' SelectSingleNodeWithPropName returns the first child whose L() attribute matches
    ' ResourceStrings.R(), ignoring case.
    _modelViewsNode = SelectSingleNodeWithPropName(_root.GetXmlNode(), ResourceStrings.q_(), ResourceStrings.R())
    If _modelViewsNode IsNot Nothing Then
      ModelViews = New List(Of FileReference)
      Dim nl As XmlNodeList = _modelViewsNode.SelectNodes(ResourceStrings.r_())
      For Each i As XmlNode In nl
        Dim mv As New FileReference(Me, i, False)
        ModelViews.Add(mv)
      Next
    End If
    ' LabelView and PageSetupOverride come from searches among the ResourceStrings.Q() and
    ' ResourceStrings.r_() nodes respectively, and stay Nothing when no name matches.
    Dim LabelViewNode As XmlLinkedNode = SelectSingleNodeWithPropName(_root.GetXmlNode(), ResourceStrings.Q(), ResourceStrings.S())
    If LabelViewNode IsNot Nothing Then
      LabelView = New FileReference(Me, LabelViewNode, False)
    End If
    Dim PageSetupOverrideNode As XmlNode = SelectSingleNodeWithPropName(_root.GetXmlNode(), ResourceStrings.r_(), ResourceStrings.s_())
    If PageSetupOverrideNode IsNot Nothing Then
      PageSetupOverride = New FileReference(Me, PageSetupOverrideNode, False)
    End If
  End Sub
  ''' <summary>
  ''' Each FileReference writes its fields back into the node it was read from. The lists are saved
  ''' in the same order they are remapped.
  ''' </summary>
  Private Sub SaveFileReferences()
    If LabelView IsNot Nothing Then LabelView.Save()
    If PageSetupOverride IsNot Nothing Then PageSetupOverride.Save()
    If Callouts IsNot Nothing Then
      For Each co As FileReference In Callouts
        co.Save()
      Next
    End If
    If ModelViews IsNot Nothing Then
      For Each mv As FileReference In ModelViews
        mv.Save()
      Next
    End If
  End Sub

  ''' <summary>
  ''' Logs a header to RemapLog before the group and before each list, then remaps LabelView,
  ''' PageSetupOverride, Callouts and ModelViews in that order.
  ''' </summary>
  Private Sub RemapFileReferences(Optional ByVal Clone As Boolean = False, _
                Optional ByVal find As String = Nothing, _
                Optional ByVal replace As String = Nothing)
    If RemapLog IsNot Nothing Then RemapLog.Add(ResourceStrings.T())
    If LabelView IsNot Nothing Then LabelView.Remap(Clone, find, replace)
    If PageSetupOverride IsNot Nothing Then PageSetupOverride.Remap(Clone, find, replace)
    If Callouts IsNot Nothing Then
      If RemapLog IsNot Nothing Then RemapLog.Add(ResourceStrings.t_())
      For Each co As FileReference In Callouts
        co.Remap(Clone, find, replace)
      Next
    End If
    If ModelViews IsNot Nothing Then
      If RemapLog IsNot Nothing Then RemapLog.Add(ResourceStrings.U())
      For Each mv As FileReference In ModelViews
        mv.Remap(Clone, find, replace)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Steps run in a fixed order: fields go into the XML nodes first, then the XML is written to
  ''' _xmlPath, the old DST is backed up, XMLtoDST overwrites the target, and the temp XML is
  ''' deleted. Returns False with merrMsg set on a write or conversion failure.
  ''' </summary>
  Public Function Save(Optional ByVal nobackup As Boolean = False, Optional ByVal newdstpath As String = Nothing) As Boolean
    ' Must run before serializing, because the public fields are not linked to the XML until these
    ' calls copy them in.
    WriteProperties()
    SaveFileReferences()
    _root.SaveAll()
    ' The document is written unindented and without an XML declaration. Any write error returns
    ' False before the DST file is touched.
    Try
      Dim xws As New XmlWriterSettings
      xws.Indent = False
      xws.OmitXmlDeclaration = True
      xws.NewLineOnAttributes = False
      Using xw As XmlWriter = XmlWriter.Create(_xmlPath, xws)
        _xmlDoc.Save(xw)
      End Using
    Catch ex As Exception
      merrMsg = ResourceStrings.u_() & FileIO.FileSystem.GetName(_xmlPath)
      Return False
    End Try
    ' A failed backup only records a message. Saving continues, and the DST is still overwritten.
    If Not nobackup AndAlso _path <> ResourceStrings.E() Then
      Dim bak As String = _path & ResourceStrings.V()
      Try
        FileIO.FileSystem.CopyFile(_path, bak, True)
      Catch ex As Exception
        merrMsg = ResourceStrings.v_() & FileIO.FileSystem.GetName(bak) & ResourceStrings.W()
      End Try
    End If
    Try
      ' Passing newdstpath retargets this instance, so later saves and path resolution use the new
      ' file.
      If newdstpath <> ResourceStrings.E() Then _path = newdstpath
      ' XMLtoDST returns a message string. A result equal to ResourceStrings.E() is treated as
      ' success, and anything else is appended to merrMsg.
      Dim r As String = DSTvsXML.XMLtoDST(_xmlPath, _path)
      Try
        File.Delete(_xmlPath)
      Catch
      End Try
      If r <> ResourceStrings.E() Then
        merrMsg &= ResourceStrings.w_() & r
        Return False
      Else
        Return True
      End If
    Catch ex As Exception
      merrMsg &= ResourceStrings.w_() & Err.Description
      Try
        File.Delete(_xmlPath)
      Catch
      End Try
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Set by ReMap for the duration of a remap. FileReference and NewSheetInfo append to it through
  ''' Owner, mostly in before/after pairs.
  ''' </summary>
  Friend RemapLog As List(Of String)
  ''' <summary>
  ''' Two modes exist. With find given, paths are rewritten by string replacement. Otherwise each
  ''' path is resolved near the DST and, when Clone is True, the found file is copied.
  ''' </summary>
  Public Sub ReMap(ByVal Optional logs As List(Of String) = Nothing, _
                   ByVal Optional Clone As Boolean = False, _
                   ByVal Optional find As String = Nothing, _
                   ByVal Optional replace As String = Nothing)

    RemapLog = logs
    ' Find/replace mode never copies files, so Clone is forced off when find differs from
    ' ResourceStrings.E().
    If find <> ResourceStrings.E() Then Clone = False
    RemapFileReferences(Clone, find, replace)
    _root.RemapPaths(Clone, find, replace)
  End Sub
  ''' <summary>
  ''' Returns the first node under fromnode matching the TagName XPath whose ResourceStrings.L()
  ''' attribute equals PropName, ignoring case, or Nothing if none matches.
  ''' </summary>
  Public Shared Function SelectSingleNodeWithPropName(ByVal fromnode As XmlNode, ByVal TagName As String, ByVal PropName As String) As XmlNode
    Dim nl As XmlNodeList = fromnode.SelectNodes(TagName), n As XmlNode = Nothing
    ' Both sides are upper-cased, so for example a PropName in any casing matches an attribute
    ' spelled with other casing.
    PropName = PropName.ToUpper
    For Each tn As XmlNode In nl
      ' A node lacking the attribute makes .Value throw on Nothing. The catch skips that node
      ' instead of aborting the search.
      Try
        If tn.Attributes(ResourceStrings.L()).Value.ToUpper = PropName Then
          n = tn
          Exit For
        End If
      Catch
      End Try
    Next
    Return n
  End Function
  ''' <summary>
  ''' Succeeds only when XMLtoDST returns ResourceStrings.E(). An exception replaces the message
  ''' with ResourceStrings.X() and returns False.
  ''' </summary>
  Private Shared Function ConvertXmlToDst(ByVal srcPath As String, ByVal dstPath As String, Optional ByRef retErrMsg As String = "") As Boolean
    Try
      retErrMsg = DSTvsXML.XMLtoDST(srcPath, dstPath)
      Return retErrMsg = ResourceStrings.E()
    Catch ex As Exception
      retErrMsg = ResourceStrings.X()
    End Try
    Return False
  End Function
  ''' <summary>
  ''' Works on a copy so the source DST is never opened by the converter. On success OutXmlPath
  ''' names an existing XML file that the caller owns.
  ''' </summary>
  Private Shared Function ConvertDstToXml(ByVal DstPath As String, _
                Optional ByRef OutXmlPath As String = "", _
                Optional ByRef ErrMsg As String = "") As Boolean

    DSTvsXML.InitLookup()
    If Not FileIO.FileSystem.FileExists(DstPath) Then
      ErrMsg = ResourceStrings.x_() & DstPath
      Return False
    End If
    ' Probes numbered names until both the XML name and the copy name are free. For example, if
    ' name 1 of either kind exists, i moves to 2 and both names are rebuilt with 2.
    Dim tmpfol As String = IO.Path.GetTempPath(), tmpFileName As String, i As Integer
    Do
      i += 1
      OutXmlPath = IO.Path.Combine(tmpfol, ResourceStrings.Y() & i.ToString & ResourceStrings.y_())
      tmpFileName = IO.Path.Combine(tmpfol, ResourceStrings.Y() & i.ToString & ResourceStrings.Z())
    Loop While FileIO.FileSystem.FileExists(OutXmlPath) OrElse FileIO.FileSystem.FileExists(tmpFileName)
    ' Without an overwrite flag this copy would fail on an existing file, which the probe loop
    ' above prevents.
    FileIO.FileSystem.CopyFile(DstPath, tmpFileName)
    Dim finfo As New FileInfo(tmpFileName)
    ' A copy keeps the source's read-only attribute, and clearing it lets the later DeleteFile of
    ' the copy succeed.
    If finfo.IsReadOnly Then finfo.IsReadOnly = False
    ' OutXmlPath receives the XML output path, and is left for the caller to load
    ' and delete. Only the copied input is deleted here.
    Dim r As String = DSTvsXML.DSTtoXML(tmpFileName, OutXmlPath)
    ' Failure is either a missing output file or a non-matching message. Either way the copy is
    ' deleted, and any partial XML output is left in place.
    If Not FileIO.FileSystem.FileExists(OutXmlPath) OrElse r <> ResourceStrings.E() Then
      ErrMsg = ResourceStrings.z_() & DstPath & ResourceStrings.aA() & OutXmlPath
      FileIO.FileSystem.DeleteFile(tmpFileName)
      Return False
    Else
      FileIO.FileSystem.DeleteFile(tmpFileName)
      Return True
    End If
  End Function
  ''' <summary>
  ''' Creates a new property node by cloning the first ResourceStrings.k_() child, renaming its L()
  ''' attribute and clearing its text, then inserting it after the last such child. fromnode needs
  ''' at least one such child, or nl(0) fails.
  ''' </summary>
  Friend Shared Function CloneSheetNode(ByVal fromnode As XmlNode, ByVal propname As String) As XmlNode
    Dim nodDoc As XmlDocument = fromnode.OwnerDocument
    Dim nodNewCustomProp As XmlNode, nl As XmlNodeList = fromnode.SelectNodes(ResourceStrings.k_())
    nodNewCustomProp = nl(0).Clone
    nodNewCustomProp.Attributes(ResourceStrings.L()).Value = propname
    nodNewCustomProp.InnerText = ResourceStrings.E()
    nodDoc.ImportNode(nodNewCustomProp, True)
    fromnode.InsertAfter(nodNewCustomProp, nl(nl.Count - 1))
    Return nodNewCustomProp
  End Function
  ''' <summary>
  ''' Same pattern for ResourceStrings.aa_() children. It also clears the text of the clone's second
  ''' k_() child, so each cloned node needs at least two of them.
  ''' </summary>
  Friend Shared Function CloneSubSetNode(ByVal fromnode As XmlNode, ByVal propname As String) As XmlNode
    Dim nodDoc As XmlDocument = fromnode.OwnerDocument
    Dim nodNewSubSetProp As XmlNode, nl As XmlNodeList = fromnode.SelectNodes(ResourceStrings.aa_())
    nodNewSubSetProp = nl(0).Clone
    nodNewSubSetProp.Attributes(ResourceStrings.L()).Value = propname
    nodNewSubSetProp.SelectNodes(ResourceStrings.k_()).Item(1).InnerText = ResourceStrings.E()
    nodDoc.ImportNode(nodNewSubSetProp, True)
    fromnode.InsertAfter(nodNewSubSetProp, nl(nl.Count - 1))
    Return nodNewSubSetProp
  End Function
  ''' <summary>
  ''' Holds no resources beyond the flag. Repeated calls return at once.
  ''' </summary>
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If disposed Then Return
    disposed = True
  End Sub
  Private disposed As Boolean
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
  End Sub
  ''' <summary>
  ''' The three icons come from SheetSetResources.ImageResources. SheetSetIcon uses the alternate
  ''' sheet icon.
  ''' </summary>
  Public Shared ReadOnly Property SheetIcon As System.Drawing.Image
    Get
      Return SheetSetResources.ImageResources.GetSheetIcon()
    End Get
  End Property
  Public Shared ReadOnly Property SheetSetIcon As System.Drawing.Image
    Get
      Return SheetSetResources.ImageResources.GetSheetIconAlternate()
    End Get
  End Property
  Public Shared ReadOnly Property SubSetIcon As System.Drawing.Image
    Get
      Return SheetSetResources.ImageResources.GetSubSetIcon()
    End Get
  End Property
  ''' <summary>
  ''' Registers each icon under its key only if missing, so repeated calls on the same TreeView
  ''' never add duplicate images.
  ''' </summary>
  Friend Shared Sub PrepareTreeView(ByVal tv As TreeView, _
                       Optional ByVal singleselect As Boolean = False, _
                       Optional ByVal clear As Boolean = False)
    If clear Then tv.Nodes.Clear()
    ' An existing ImageList is kept, and only the missing keys are added to it.
    If tv.ImageList Is Nothing Then tv.ImageList = New ImageList
    If Not tv.ImageList.Images.ContainsKey(ResourceStrings.I()) Then tv.ImageList.Images.Add(ResourceStrings.I(), SheetIcon)
    If Not tv.ImageList.Images.ContainsKey(ResourceStrings.j_()) Then tv.ImageList.Images.Add(ResourceStrings.j_(), SubSetIcon)
    If Not tv.ImageList.Images.ContainsKey(ResourceStrings.b()) Then tv.ImageList.Images.Add(ResourceStrings.b(), SheetSetIcon)
    If Not tv.ImageList.Images.ContainsKey(ResourceStrings.H()) Then tv.ImageList.Images.Add(ResourceStrings.H(), dsdSet.dsdIcon)
    If Not tv.ImageList.Images.ContainsKey(ResourceStrings.h_()) Then tv.ImageList.Images.Add(ResourceStrings.h_(), dsdSet.dwgIcon)
    ' Check boxes show for multi-select use and are hidden when singleselect is True.
    tv.CheckBoxes = Not singleselect
  End Sub
  ''' <summary>
  ''' Adds one top node tagged with the SheetSet, then one node per AllItems entry tagged with the
  ''' item, so nodes can be mapped back to objects with GetNodeFromObject.
  ''' </summary>
  Public Shared Sub ShowOnTreeView(ByVal sheetset As SheetSet, _
                  ByVal tv As TreeView, _
                  ByVal Optional singleSelect As Boolean = False, _
                  ByVal Optional clearTreeView As Boolean = False, _
                  ByVal Optional Expand As Boolean = True)

    PrepareTreeView(tv, singleSelect, clearTreeView)
    Dim iKey As String = ResourceStrings.b()
    Dim ssNode As TreeNode = tv.Nodes.Add(sheetset.Root.Title)
    ssNode.ImageKey = iKey
    ssNode.SelectedImageKey = iKey
    ssNode.Tag = sheetset
    Dim currentSheet As Sheet, ssh As SubSet
    ' Dictionary order decides nesting. An item is placed under its parent's node only if that
    ' node was added earlier. Otherwise, including when the parent is the root SubSet, which no
    ' node is tagged with, it goes under the top node.
    For Each item As Object In sheetset.AllItems.Values
      Dim p As TreeNode = Nothing
      If item IsNot sheetset.Root Then
        ' item is Object, so Parent is resolved late-bound at run time.
        ssh = item.Parent
        ' Any failure finding the parent node falls back to the top node rather than stopping the
        ' whole tree build.
        Try
          p = GetNodeFromItem(ssh, tv)
        Catch
          p = Nothing
        End Try
      End If
      If TypeName(item) = ResourceStrings.I() Then
        iKey = ResourceStrings.I()
        currentSheet = CType(item, Sheet)
      Else
        iKey = ResourceStrings.j_()
        ssh = CType(item, SubSet)
        currentSheet = Nothing
      End If
      Dim n As TreeNode
      ' Title is read late-bound on the Object, the same way as Parent.
      If p Is Nothing Then
        n = ssNode.Nodes.Add(item.Title)
      Else
        n = p.Nodes.Add(item.Title)
      End If
      n.ImageKey = iKey
      n.SelectedImageKey = iKey
      n.Tag = item
      If currentSheet IsNot Nothing Then
        n.ToolTipText = currentSheet.FoundFilePath(True)
      End If
    Next
    If Expand Then ssNode.Expand()
  End Sub
  ''' <summary>
  ''' Depth-first, pre-order search comparing Tag by reference. Returns the first match or Nothing,
  ''' and it walks the whole tree on a miss.
  ''' </summary>
  Public Shared Function GetNodeFromObject(ByVal obj As Object, ByVal Nods As TreeNodeCollection) As TreeNode
    For Each n As TreeNode In Nods
      If n.Tag Is obj Then
        Return n
      Else
        Dim tn As TreeNode = GetNodeFromObject(obj, n.Nodes)
        If tn IsNot Nothing Then
          Return tn
        End If
      End If
    Next
    Return Nothing
  End Function
  ''' <summary>
  ''' These overloads differ only in parameter type and all search every node of tv.
  ''' </summary>
  Public Shared Function GetNodeFromItem(ByVal sheetset As SheetSet, ByVal tv As TreeView) As TreeNode
    Return GetNodeFromObject(sheetset, tv.Nodes)
  End Function
  Public Shared Function GetNodeFromItem(ByVal subset As SubSet, ByVal tv As TreeView) As TreeNode
    Return GetNodeFromObject(subset, tv.Nodes)
  End Function
  Public Shared Function GetNodeFromItem(ByVal sheet As Sheet, ByVal tv As TreeView) As TreeNode
    Return GetNodeFromObject(sheet, tv.Nodes)
  End Function
  ''' <summary>
  ''' Named selection of sheets and subsets, read once from its XML node. Entries resolve to objects
  ''' already in the owner's AllItems.
  ''' </summary>
  Public Class SheetSelSet
    Private _owner As SheetSet
    Public ReadOnly Property Owner As SheetSet
      Get
        Return _owner
      End Get
    End Property
    Private _node As XmlNode
    Public ReadOnly Property Node As XmlNode
      Get
        Return _node
      End Get
    End Property

    Public Name As String
    Public Desc As String
    Public SelSet As List(Of Object) = New List(Of Object)
    ''' <summary>
    ''' Takes Name and Desc from the attribute-matched property children, then reads one AllItems
    ''' key from each ResourceStrings.Be() entry.
    ''' </summary>
    Public Sub New(ByVal iOwner As SheetSet, ByVal nod As XmlNode)
      _owner = iOwner
      _node = nod
      Dim nl As XmlNodeList = _node.SelectNodes(ResourceStrings.k_()), i As XmlNode
      For Each i In nl
        Select Case i.Attributes(ResourceStrings.L()).Value
          Case ResourceStrings.aI()
            Desc = i.InnerText
          Case ResourceStrings.ah()
            Name = i.InnerText
        End Select
      Next
      ' Each entry is resolved through AllItems, so the owner must be fully initialized before a
      ' SheetSelSet is built.
      Dim nls As XmlNodeList = _node.SelectNodes(ResourceStrings.Be())
      For Each ss As XmlNode In nls
        nl = ss.SelectNodes(ResourceStrings.k_())
        For Each i In nl
          Select Case i.Attributes(ResourceStrings.L()).Value
            Case ResourceStrings.BF()
              Dim st As String = i.InnerText
              ' A key missing from AllItems throws KeyNotFoundException, and the empty catch drops
              ' that entry silently.
              Try
                Dim o As Object = _owner.AllItems(st)
                If o IsNot Nothing Then
                  SelSet.Add(o)
                End If
              Catch ex As Exception

              End Try
              ' Only the first ResourceStrings.BF() property of each entry is used.
              Exit For
          End Select
        Next
      Next
    End Sub
    ''' <summary>
    ''' Expands selected subsets through AllSheets and keeps directly selected sheets. The result is
    ''' not deduplicated, so a sheet selected both alone and through its subset appears twice.
    ''' </summary>
    Public Function AllSelectedSheets() As List(Of Sheet)
      Dim shs As New List(Of Sheet)
      For Each o As Object In SelSet
        Dim sht As Sheet = TryCast(o, Sheet)
        Dim ssh As SubSet = TryCast(o, SubSet)
        If sht IsNot Nothing Then
          shs.Add(sht)
        ElseIf ssh IsNot Nothing Then
          shs.AddRange(ssh.AllSheets())
        End If
      Next
      Return shs
    End Function
  End Class
  ''' <summary>
  ''' Wraps one file-reference node. It reads handle, name and three path forms, and can fall back
  ''' to alternative stored paths when the absolute path is missing.
  ''' </summary>
  Public Class FileReference
    Private _owner As SheetSet
    Public ReadOnly Property Owner As SheetSet
      Get
        Return _owner
      End Get
    End Property
    Private _node As XmlNode
    Public ReadOnly Property Node As XmlNode
      Get
        Return _node
      End Get
    End Property
    Public Handle As String
    Public Name As String
    Public FilePath As String, FilePath_Relative As String, FilePath_UNC As String

    ''' <summary>
    ''' With forWrite True the node is only attached, and all fields stay Nothing until the caller
    ''' sets them before Save.
    ''' </summary>
    Public Sub New(ByVal iOwner As SheetSet, ByVal nod As XmlNode, Optional ByVal forWrite As Boolean = False)
      _owner = iOwner
      _node = nod
      ' Write-only instances skip both the parsing and the file-existence fallback.
      If forWrite Then Exit Sub
      Dim nl As XmlNodeList = _node.SelectNodes(ResourceStrings.k_()), st As String = ResourceStrings.E(), st2 As String = ResourceStrings.E()
      For Each de As XmlNode In nl
        Select Case de.Attributes(ResourceStrings.L()).Value
          Case ResourceStrings.Bf_()
            Handle = de.InnerText
          Case ResourceStrings.ah()
            Name = de.InnerText
          Case ResourceStrings.BG()
            FilePath = de.InnerText
          Case ResourceStrings.Bg_()
            FilePath_Relative = de.InnerText
          Case ResourceStrings.BH()
            FilePath_UNC = de.InnerText
          Case ResourceStrings.Bh_()
            st = de.InnerText
          Case ResourceStrings.BI()
            st2 = de.InnerText
        End Select
      Next
      ' File.Exists returns False for Nothing, so a reference without an absolute path also tries
      ' the fallbacks. The st2 value is tried first and st second, so when both exist st wins.
      If Not IO.File.Exists(FilePath) Then
        If st2 <> ResourceStrings.E() Then
          ' Folder tokens in st2 are replaced with the current user's Documents and Program Files
          ' folders before the existence test.
          st2 = st2.Replace(ResourceStrings.Bi_(), System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments))
          st2 = st2.Replace(ResourceStrings.BJ(), System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles))
          If IO.File.Exists(st2) Then
            FilePath = st2
          End If
        End If
        ' Each token in st is replaced by that same token after environment-variable expansion.
        If st <> ResourceStrings.E() Then
          st = st.Replace(ResourceStrings.Bj_(), Environment.ExpandEnvironmentVariables(ResourceStrings.Bj_()))
          st = st.Replace(ResourceStrings.BK(), Environment.ExpandEnvironmentVariables(ResourceStrings.BK()))
          st = st.Replace(ResourceStrings.Bk_(), Environment.ExpandEnvironmentVariables(ResourceStrings.Bk_()))
          If IO.File.Exists(st) Then
            FilePath = st
          End If
        End If
      End If
    End Sub
    ''' <summary>
    ''' Rewrites or resolves this reference's paths and logs before/after pairs to the owner's
    ''' RemapLog. It does nothing when both FilePath and FilePath_Relative equal
    ''' ResourceStrings.E().
    ''' </summary>
    Public Sub Remap(Optional ByVal Clone As Boolean = False, Optional ByVal find As String = Nothing, _
                     Optional ByVal replace As String = Nothing)
      If FilePath = ResourceStrings.E() AndAlso FilePath_Relative = ResourceStrings.E() Then Exit Sub
      ' Find/replace mode edits the stored strings without checking the disk. String.Replace with
      ' a Nothing replacement removes each occurrence of find.
      If find <> ResourceStrings.E() Then
        If FilePath_Relative <> ResourceStrings.E() Then
          If Owner.RemapLog IsNot Nothing Then Owner.RemapLog.Add(FilePath_Relative)
          FilePath_Relative = FilePath_Relative.Replace(find, replace)
          If Owner.RemapLog IsNot Nothing Then Owner.RemapLog.Add(FilePath_Relative)
        End If
        If FilePath <> ResourceStrings.E() Then
          If Owner.RemapLog IsNot Nothing Then Owner.RemapLog.Add(FilePath)
          FilePath = FilePath.Replace(find, replace)
          If Owner.RemapLog IsNot Nothing Then Owner.RemapLog.Add(FilePath)
        Else
          Dim r As String = ResolveFilePath(FilePath, FilePath_Relative, Owner.Path)
          If r <> ResourceStrings.E() Then
            If Owner.RemapLog IsNot Nothing Then
              Owner.RemapLog.Add(FilePath)
              Owner.RemapLog.Add(r)
            End If
          End If
        End If
      Else
        ' Resolve mode looks up the file near the owner's DST. The relative form is tried first,
        ' as ResolveFilePath does.
        Dim found As String = ResolveFilePath(FilePath, FilePath_Relative, Owner.Path)
        If found <> ResourceStrings.E() Then
          If Owner.RemapLog IsNot Nothing Then
            Owner.RemapLog.Add(FilePath)
            Owner.RemapLog.Add(found)
          End If
          ' The copy happens before FilePath changes, so TryCopyPath still gets the old location
          ' as its source.
          If Clone Then SheetSetResources.PathHelper.TryCopyPath(FilePath, found)
          FilePath = found
        Else
          ' An unresolved path is logged as a single marked line paired with a ResourceStrings.E()
          ' entry, keeping the log in pairs, and FilePath is left unchanged.
          If FilePath <> ResourceStrings.E() Then
            If Owner.RemapLog IsNot Nothing Then
              Owner.RemapLog.Add(FilePath & ResourceStrings.ar() & FilePath_Relative & ResourceStrings.W())
              Owner.RemapLog.Add(ResourceStrings.E())
            End If
          End If
        End If
      End If
    End Sub
    ''' <summary>
    ''' Returns ResolveNearestPath of the relative path if that file exists. Otherwise, or when no
    ''' relative path is stored, it returns the result for the absolute path, which is not
    ''' existence-checked here.
    ''' </summary>
    Friend Shared Function ResolveFilePath(ByVal AbsPath As String, ByVal RelPath As String, ByVal DstPath As String) As String
      Dim pf As String
      If RelPath <> ResourceStrings.E() Then
        pf = SheetSetResources.PathHelper.ResolveNearestPath(RelPath, DstPath)
        If Not File.Exists(pf) Then pf = SheetSetResources.PathHelper.ResolveNearestPath(AbsPath, DstPath)
      Else
        pf = SheetSetResources.PathHelper.ResolveNearestPath(AbsPath, DstPath)
      End If
      Return pf
    End Function
    ''' <summary>
    ''' Writes back only the five mapped fields. The fallback path values read in the constructor
    ''' are never written.
    ''' </summary>
    Public Sub Save()
      If _node Is Nothing Then Exit Sub
      Dim nl As XmlNodeList = _node.SelectNodes(ResourceStrings.k_())
      For Each de As XmlNode In nl
        Select Case de.Attributes(ResourceStrings.L()).Value
          Case ResourceStrings.Bf_()
            de.InnerText = Handle
          Case ResourceStrings.ah()
            de.InnerText = Name
          Case ResourceStrings.BG()
            de.InnerText = FilePath
          Case ResourceStrings.Bg_()
            de.InnerText = FilePath_Relative
          Case ResourceStrings.BH()
            de.InnerText = FilePath_UNC
        End Select
      Next
    End Sub
  End Class
  ''' <summary>
  ''' Snapshot of the set's new-sheet settings, with the template reference and the new-file
  ''' location copied out of two FileReference nodes into plain fields.
  ''' </summary>
  Public Class NewSheetInfo

    Public Owner As SheetSet
    Public handle As String = ResourceStrings.E()
    Public sheetname As String = ResourceStrings.E()
    Public newsheet_node As XmlNode
    Public newfile_node As XmlNode
    Public templatefilepath As String
    Public templatefilepath_relative As String
    Public templatefilepath_unc As String
    Public filelocation As String
    Public filelocation_relative As String
    Public filelocation_unc As String
    ''' <summary>
    ''' Either node may be Nothing, and the matching fields then keep their initial values.
    ''' </summary>
    Public Sub New(ByVal iOwner As SheetSet, _
                   ByVal iNewsheetnode As XmlNode, _
                   ByVal iNewfilenode As XmlNode)
      Owner = iOwner
      newsheet_node = iNewsheetnode
      newfile_node = iNewfilenode
      If newsheet_node IsNot Nothing Then
        Dim ns As New FileReference(Owner, newsheet_node, False)
        handle = ns.Handle
        sheetname = ns.Name
        templatefilepath = ns.FilePath
        templatefilepath_relative = ns.FilePath_Relative
        templatefilepath_unc = ns.FilePath_UNC
      End If
      If newfile_node IsNot Nothing Then
        Dim f As New FileReference(Owner, newfile_node, False)
        filelocation = f.FilePath
        filelocation_relative = f.FilePath_Relative
        filelocation_unc = f.FilePath_UNC
      End If
    End Sub
    ''' <summary>
    ''' Same two modes as FileReference.Remap, applied to the template and location path pairs.
    ''' </summary>
    Public Sub ReMap(Optional ByVal Clone As Boolean = False, _
                      Optional ByVal find As String = Nothing, _
                      Optional ByVal replace As String = Nothing)
      ' All four stored strings are replaced independently. Empty ones are skipped, and each
      ' change is logged old then new.
      If find <> ResourceStrings.E() Then
        Dim n As String
        If filelocation_relative <> ResourceStrings.E() Then
          n = filelocation_relative.Replace(find, replace)
          If Owner.RemapLog IsNot Nothing Then
            Owner.RemapLog.Add(filelocation_relative)
            Owner.RemapLog.Add(n)
          End If
          filelocation_relative = n
        End If
        If filelocation <> ResourceStrings.E() Then
          n = filelocation.Replace(find, replace)
          If Owner.RemapLog IsNot Nothing Then
            Owner.RemapLog.Add(filelocation)
            Owner.RemapLog.Add(n)
          End If
          filelocation = n
        End If
        If templatefilepath_relative <> ResourceStrings.E() Then
          n = templatefilepath_relative.Replace(find, replace)
          If Owner.RemapLog IsNot Nothing Then
            Owner.RemapLog.Add(templatefilepath_relative)
            Owner.RemapLog.Add(n)
          End If
          templatefilepath_relative = n
        End If
        If templatefilepath <> ResourceStrings.E() Then
          n = templatefilepath.Replace(find, replace)
          If Owner.RemapLog IsNot Nothing Then
            Owner.RemapLog.Add(templatefilepath)
            Owner.RemapLog.Add(n)
          End If
          templatefilepath = n
        End If
      Else
        ' Both paths are resolved before either field changes, so the two lookups are independent.
        Dim n As String = FoundFileLocation()
        Dim t As String = FoundTemplateFilePath()
        If n <> ResourceStrings.E() Then
          If Clone Then SheetSetResources.PathHelper.TryCopyPath(filelocation, n)
          If Owner.RemapLog IsNot Nothing Then
            Owner.RemapLog.Add(filelocation)
            Owner.RemapLog.Add(n)
          End If
          filelocation = n
        ElseIf filelocation <> ResourceStrings.E() Then
          If Owner.RemapLog IsNot Nothing Then
            Owner.RemapLog.Add(filelocation & ResourceStrings.ar() & filelocation_relative & ResourceStrings.W())
            Owner.RemapLog.Add(ResourceStrings.E())
          End If
        End If
        If t <> ResourceStrings.E() Then
          If Owner.RemapLog IsNot Nothing Then
            Owner.RemapLog.Add(templatefilepath)
            Owner.RemapLog.Add(t)
          End If
          If Clone Then SheetSetResources.PathHelper.TryCopyPath(templatefilepath, t)
          templatefilepath = t
        ElseIf templatefilepath <> ResourceStrings.E() Then
          If Owner.RemapLog IsNot Nothing Then
            Owner.RemapLog.Add(templatefilepath & ResourceStrings.ar() & templatefilepath_relative & ResourceStrings.W())
            Owner.RemapLog.Add(ResourceStrings.E())
          End If
        End If
      End If
    End Sub
    ''' <summary>
    ''' Returns ResourceStrings.E() when the absolute template path equals it, even if a relative
    ''' path is stored. FoundFileLocation instead needs both forms to equal it.
    ''' </summary>
    Public Function FoundTemplateFilePath() As String
      If templatefilepath = ResourceStrings.E() Then Return ResourceStrings.E()
      Return FileReference.ResolveFilePath(templatefilepath, templatefilepath_relative, Owner.Path)
    End Function
    ''' <summary>
    ''' Resolves against the owner's Path, so a SheetSet built from an XmlDocument without dstPath
    ''' has no DST location to search near.
    ''' </summary>
    Public Function FoundFileLocation() As String
      If filelocation = ResourceStrings.E() AndAlso filelocation_relative = ResourceStrings.E() Then Return ResourceStrings.E()
      Return FileReference.ResolveFilePath(filelocation, filelocation_relative, Owner.Path)
    End Function
    ''' <summary>
    ''' Pushes the fields back through write-only FileReference instances. Template fields go to
    ''' newsheet_node and location fields to newfile_node.
    ''' </summary>
    Public Sub Save()
      If newsheet_node IsNot Nothing Then
        ' forWrite True skips reparsing the node, so the With values are what Save writes.
        Dim newsheetFR As New FileReference(Owner, newsheet_node, True) With {.Handle = handle, .Name = sheetname, _
                                      .FilePath = templatefilepath, .FilePath_Relative = templatefilepath_relative, _
                                      .FilePath_UNC = templatefilepath_unc}
        newsheetFR.Save()
      End If
      If newfile_node IsNot Nothing Then
        Dim newfileFR As New FileReference(Owner, newfile_node, True) With {.FilePath = filelocation, .FilePath_Relative = filelocation_relative, _
                                    .FilePath_UNC = filelocation_unc}
        newfileFR.Save()
      End If
    End Sub
  End Class
End Class
End Namespace
