' Keeps a shared registry of drawings, keyed by path, whose block definitions, block references
' and attribute values are held in memory, shown in a spreadsheet grid, read back from it and
' written into the drawing files. LoadDrawing creates or reuses an entry. Load then marks which
' definitions match the user's name patterns and opens the drawing. On a first load it builds the
' definitions with LoadAllBlockDef, and it builds each matched definition's references, including
' multileader content, in one transaction before closing. LoadFromSpreadSheet copies grid cells
' back into the attribute data. Apply reopens the drawing, writes the modified values, runs a
' capture, blank and restore pass over attribute text, and saves on Close. Open and Close share
' mDwg, acadDoc, doclocker and reuseOpenDwg, and Option Compare Text makes the =, <> and Like
' comparisons in this file ignore case.
Option Compare Text
Imports System.IO
Imports System.Windows.Forms
Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.BoundaryRepresentation
Imports Teigha.GraphicsInterface
Imports StringTables

Namespace BrimeBex
''' <summary>
''' One instance per drawing path. Enumerating an instance yields its BdefData values.
''' </summary>
Public Class DwgData
    Implements IEnumerable
    ''' <summary>
    ''' Signature for log messages; critical marks a message the handler should treat as important.
    ''' </summary>
    Public Delegate Sub Logging(ByVal logtext As String, critical As Boolean)
    Public Delegate Sub LogSumOnDwg(dwgpath As String, msg As String)
    ''' <summary>
    ''' Shared events, so a handler attached once receives messages from every instance.
    ''' </summary>
    Public Shared Event Log As Logging
    Public Shared Event LogSumOnDrawing As LogSumOnDwg

    ''' <summary>
    ''' Pushes grid edits into every registered drawing. It passes visibleonly explicitly, so the
    ''' instance method's own default of True is never used from here.
    ''' </summary>
    Public Shared Sub LoadFromSpreadSheet(dgv As dgvAttributesSpreadsheet, Optional visibleonly As Boolean = False)
        For Each dwg In DwgDataCollection.Values
            dwg.LoadFromSpreadSheetInstance(dgv, visibleonly)
        Next
    End Sub


    ''' <summary>
    ''' For each reference of a matched definition, this finds the reference's grid row in mRows and
    ''' loads every attribute, in both the normal and the synced list, from the cell whose column is
    ''' named by the attribute's TagFull.
    ''' </summary>
    Private Sub LoadFromSpreadSheetInstance(dgv As dgvAttributesSpreadsheet, Optional visibleonly As Boolean = True)
        ' Drawings that failed to open or are only registered have no loaded data and are skipped.
        If Me.errorOpen OrElse Me.BdefDataCollection Is Nothing Then Exit Sub

        For Each bdef As BdefData In Me.BdefDataCollection.Values
            If bdef.matched AndAlso Not bdef.BrefDatas Is Nothing AndAlso bdef.BrefDatas.Count > 0 Then
                For Each bref As BrefData In bdef.BrefDatas
                    Dim dgvRow As DataGridViewRow = Nothing
                    ' Linear scan of the drawing's rows for each reference, so cost grows with
                    ' rows times references. Row index 0 is the header and is skipped.
                    For Each spreadsheetRow As DataGridViewRow In mRows
                        If spreadsheetRow.Index > 0 Then
                            'Not header row
                            If Not visibleonly OrElse spreadsheetRow.Visible Then
                                Dim rowHandle As String = spreadsheetRow.Cells(StringTable.LookupString13()).Value.ToString
                                ' A cloned reference still carries its original's handle, so its
                                ' row is found by object identity of the handle cell's Tag rather
                                ' than by handle text.
                                If bref.HasOriginal() Then
                                    If spreadsheetRow.Cells(StringTable.LookupString13()).Tag Is bref Then
                                        dgvRow = spreadsheetRow
                                        Exit For
                                    End If
                                Else
                                    ' A plain reference matches on handle text plus the path
                                    ' stored in the second cell's Tag. Under Option Compare Text
                                    ' both comparisons ignore case, so a cell holding "1a3f"
                                    ' matches handle "1A3F".
                                    If rowHandle = bref.handle.ToString AndAlso spreadsheetRow.Cells(1).Tag.ToString = Me.dwgPath Then
                                        dgvRow = spreadsheetRow
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next

                    If Not dgvRow Is Nothing Then
                        ' Both lists are filled, so whichever list Apply later picks by ATTSYNC
                        ' has the grid values. They are held as Object and cast back by the For
                        ' Each.
                        Dim attdats As New List(Of Object)
                        attdats.Add(bref.attDatas)
                        attdats.Add(bref.attDatasSynced)
                        For Each L As List(Of AttData) In attdats
                            For Each att As AttData In L
                                Try
                                    ' Cells(name) throws when no column has that name. The empty
                                    ' Catch below then skips that attribute and leaves its data
                                    ' unchanged.
                                    Dim idcell As DataGridViewCell = dgvRow.Cells(att.TagFull)
                                    ' When only visible content counts, an attribute in a hidden
                                    ' column is reset with SetValue(Nothing, Nothing) instead of
                                    ' being read from the cell.
                                    If Not (dgv.DataGridView.Columns(idcell.ColumnIndex).Visible) And visibleonly Then
                                        att.SetValue(Nothing, Nothing)
                                    Else
                                        att.LoadFromCell(idcell)
                                    End If
                                Catch
                                End Try
                            Next
                        Next
                    Else
                        ' No row was found for this reference, for example because the row is
                        ' filtered out. In visible-only mode every attribute of the reference is
                        ' reset. Otherwise its data is left as it was.
                        If visibleonly Then
                            Dim attdats As New List(Of Object)
                            attdats.Add(bref.attDatas)
                            attdats.Add(bref.attDatasSynced)
                            For Each L As List(Of AttData) In attdats
                                For Each att As AttData In L
                                    att.SetValue(Nothing, Nothing)
                                Next
                            Next
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reports whether Apply has anything to write. Any cloned reference counts as a change because
    ''' it still has to be created in the drawing. Otherwise the result is True only when an
    ''' attribute in the list chosen by ATTSYNC reports IsModified. It expects BdefDataCollection to
    ''' be loaded.
    ''' </summary>
    Public Function IsModified(ByVal ATTSYNC As Boolean) As Boolean
        If Me.errorOpen Then Return False
        For Each bdef As BdefData In Me.BdefDataCollection.Values
            If bdef.matched AndAlso Not bdef.BrefDatas Is Nothing Then
                For Each bref As BrefData In bdef.BrefDatas
                    If bref.HasOriginal() Then Return True
                    Dim attdats As List(Of AttData)
                    If ATTSYNC Then
                        attdats = bref.attDatasSynced
                    Else
                        attdats = bref.attDatas
                    End If
                    For Each att As AttData In attdats
                        If att.IsModified Then
                            Return True
                        End If
                    Next
                Next
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Dictionary.Remove returns False for an unknown key. The Try swallows the exception a null
    ''' path raises. Unlike Clear, this does not call ClearMemory on the removed entry.
    ''' </summary>
    Public Shared Sub Remove(dwgPath As String)
        Try
            DwgDataCollection.Remove(dwgPath)
        Catch
        End Try
    End Sub

    Public Shared Sub Remove(dwglist As List(Of String))
        For Each dwgpath As String In dwglist
            Remove(dwgpath)
        Next
    End Sub

    ''' <summary>
    ''' Removing first makes LoadDrawing construct fresh instances instead of returning cached ones.
    ''' A fresh instance also drops a stuck errorOpen state. The optional scan settings revert to
    ''' LoadDrawing's defaults.
    ''' </summary>
    Public Shared Sub ReLoadDrawings(dwglist As List(Of String), wcbnames() As String)
        Remove(dwglist)
        For Each file In dwglist
            LoadDrawing(file, wcbnames)
        Next
    End Sub

    ''' <summary>
    ''' Releases each drawing's cached rows and collections before emptying the registry.
    ''' </summary>
    Public Shared Sub Clear()
        For Each dwnData In DwgDataCollection.Values
            dwnData.ClearMemory()
        Next
        DwgDataCollection.Clear()
    End Sub

    Public Shared Function Contains(dwgPath As String) As Boolean
        Return DwgDataCollection.ContainsKey(dwgPath)
    End Function

    ''' <summary>
    ''' Returns the cached instance for a path or creates one. quickScan and reuseDwg are
    ''' overwritten on every call, so a call without reuseDwg clears an earlier one. The multileader
    ''' options only take effect when the instance is created. A null wcbnames only registers the
    ''' drawing without loading anything.
    ''' </summary>
    Public Shared Function LoadDrawing(idwgPath As String, wcbnames() As String, Optional quickScan As Boolean = True, Optional searchMleader As Boolean = False, Optional MleaderAll As Boolean = False, Optional ss_objIds() As ObjectId = Nothing, Optional reuseDwg As AcadDrawing = Nothing) As DwgData
        Dim dwg As DwgData
        If DwgDataCollection.ContainsKey(idwgPath) Then
            dwg = DwgDataCollection(idwgPath)
        Else
            ' If the grid layout is not finished, the constructor returns before registering, so
            ' this object has no path and is not in DwgDataCollection.
            dwg = New DwgData(idwgPath, searchMleader, MleaderAll)
        End If
        dwg._quickScan = quickScan
        dwg.reuseOpenDwg = reuseDwg
        If Not wcbnames Is Nothing Then dwg.Load(wcbnames, ss_objIds)
        Return dwg
    End Function

    ''' <summary>
    ''' Grid rows belonging to this drawing, searched by LoadFromSpreadSheetInstance. ClearMemory
    ''' sets the field to Nothing.
    ''' </summary>
    Public mRows As New List(Of DataGridViewRow) 'Used to retrieve all the attributes data from one drawing
    ''' <summary>
    ''' Private, so instances come only from LoadDrawing, which checks ContainsKey first.
    ''' Dictionary.Add would throw on a duplicate path.
    ''' </summary>
    Private Sub New(dwgPath As String, Optional searchMleader As Boolean = False, Optional MleaderAll As Boolean = False)
        If Not dgvAttributesSpreadsheet.TableLayoutDone Then Exit Sub
        Me.dwgPath = dwgPath
        DwgDataCollection.Add(Me.dwgPath, Me)
        ' reg is shared, so the handlers are attached to the shared events once per process rather
        ' than once per instance.
        If Not reg Then
            AddHandler DwgData.Log, AddressOf OnLog
            AddHandler DwgData.LogSumOnDrawing, AddressOf OnLogSumOnDrawing
            reg = True
        End If
        Me._searchMleader = searchMleader
        Me._mleaderAll = MleaderAll
    End Sub
    Private Shared Sub OnLog(ByVal logtext As String, critical As Boolean)
    End Sub
    Private Shared Sub OnLogSumOnDrawing(dwgpath As String, msg As String)
    End Sub

    ''' <summary>
    ''' Registry of loaded drawings. A Dictionary uses its default case-sensitive key comparer,
    ''' which Option Compare Text does not change, so paths that differ only in case give separate
    ''' entries.
    ''' </summary>
    Public Shared DwgDataCollection As New Dictionary(Of String, DwgData)
    Private Shared reg As Boolean = False
    ''' <summary>
    ''' Set by Open when the drawing cannot be opened. Nothing in this class resets it, so Load,
    ''' Apply and the counters bail out until the entry is replaced.
    ''' </summary>
    Public errorOpen As Boolean
    Public errorOpenMsg As String
    ''' <summary>
    ''' Nothing until the first full load. It then holds every eligible definition in the drawing,
    ''' keyed by block name, with matched marking the ones the user's patterns select.
    ''' </summary>
    Public BdefDataCollection As Dictionary(Of String, BdefData)
    Public dwgPath As String
    ''' <summary>
    ''' When definitions already exist, this first re-evaluates matched against the patterns and
    ''' opens the drawing only if some matched definition still lacks references. On a first load it
    ''' opens straight away. loadBrefs records that need, and found records whether any definition
    ''' matched.
    ''' </summary>
    Private Sub Load(wcbnames() As String, Optional ss_objIds() As ObjectId = Nothing)
        If Me.errorOpen Then Exit Sub
        Dim found As Boolean = False
        Dim loadBrefs As Boolean = False
        If Not BdefDataCollection Is Nothing Then
            For Each bdef As BdefData In Me.BdefDataCollection.Values
                For Each wcbName As String In wcbnames
                    ' A pattern containing the marker string is a wildcard. After the marker is
                    ' replaced, the rest is trimmed, upper-cased and tested as a substring of the
                    ' upper-cased effective name.
                    If wcbName.Contains(StringTable.LookupString45()) Then
                        'It is a "wildcard matchname" option defined by user
                        Dim m As String = wcbName.Replace(StringTable.LookupString45(), StringTable.LookupString3()).ToUpper.Trim
                        If bdef.EffectiveName.ToUpper.Trim.Contains(m) Then
                            found = True
                            bdef.matched = True
                            ' The inner loop exits at the first matching pattern, so matched ends
                            ' True if any pattern matches and False otherwise. A definition whose
                            ' references are already loaded does not set loadBrefs.
                            If Not bdef.BrefDatas Is Nothing Then Exit For
                            loadBrefs = True
                            Exit For
                        Else
                            bdef.matched = False
                        End If
                    Else
                        'It is an exact matchname option defined by user
                        If bdef.EffectiveName.Equals(wcbName, StringComparison.InvariantCultureIgnoreCase) Then
                            'https://stackoverflow.com/questions/3235707/comparing-2-strings-ignore-case-in-c-sharp
                            found = True
                            bdef.matched = True
                            If Not bdef.BrefDatas Is Nothing Then Exit For
                            loadBrefs = True
                            Exit For
                        Else
                            bdef.matched = False
                        End If
                    End If
                Next
            Next
            ' If no definition matched and the first pattern is exactly the marker, every
            ' definition is selected. Only those still without references force a load.
            If Not found Then
                If wcbnames.First.Equals(StringTable.LookupString45()) Then
                    found = True
                    For Each bdef As BdefData In Me.BdefDataCollection.Values
                        bdef.matched = True
                        If bdef.BrefDatas Is Nothing Then loadBrefs = True
                    Next
                Else
                    Exit Sub
                End If
            Else
                ' Something matched, but every matched definition already has references, so the
                ' drawing is not opened.
                If Not loadBrefs Then Exit Sub
            End If
        End If

        Open()
        If Me.errorOpen Then Exit Sub
        ' Runs only on the first load, and it sets matched through its own Like test.
        If Me.BdefDataCollection Is Nothing Then Me.LoadAllBlockDef(wcbnames)
        LogMessage(StringTable.LookupString102())
        LogMessage(StringTable.LookupString103())
        LogMessage(StringTable.LookupString102())
        ' One transaction serves the whole reference scan. Multileaders are gathered once per
        ' instance, in their own transaction, before definitions are visited.
        Dim t As Transaction = Commons1.NewTrans(mDwg)
        Using t
            Dim AD As New AcadDrawing(mDwg, t)
            If _searchMleader AndAlso moMleaders Is Nothing Then LoadsMleaders(ss_objIds)
            For Each block As BdefData In Me.BdefDataCollection.Values
                ' On cancel, the remaining matched definitions keep BrefDatas as Nothing. A later
                ' Load then sees loadBrefs as True and resumes them.
                If dgvAttributesSpreadsheet.Canceled = True Then
                    Exit For
                End If
                If block.matched AndAlso block.BrefDatas Is Nothing Then
                    Try
                        'foreach block Def find all blockRefs
                        block.InitBrefs(AD, ss_objIds)
                        If _searchMleader Then
                            For Each mlref As BrefData In moMleaders
                                ' Multileader references are attached to the definition whose
                                ' block they display.
                                If mlref.parent Is block Then block.AddBrefData(mlref)
                            Next
                        End If
                    Catch ex As System.Exception
                        LogEvent.Invoke(StringTable.LookupString104() & block.EffectiveName, False)
                    End Try
                End If
            Next
        End Using
        ' Closes without saving. The standalone database is disposed, and an open document only
        ' gets its lock released.
        Close(StringTable.LookupString3())
    End Sub
    ''' <summary>
    ''' Multileader-backed references found in the drawing, built once and then split among
    ''' definitions by parent.
    ''' </summary>
    Private moMleaders As List(Of BrefData)
    ''' <summary>
    ''' With a selection, only the selected objects are examined. Without one, layout records are
    ''' scanned. When _mleaderAll is set, non-external, non-overlay records whose name passes the
    ''' prefix test are scanned as well.
    ''' </summary>
    Private Sub LoadsMleaders(Optional ss_objIds() As ObjectId = Nothing)
        moMleaders = New List(Of BrefData)
        Dim t As Transaction = Commons1.NewTrans(mDwg)
        LogEvent.Invoke(StringTable.LookupString105(), True)
        Using t
            Dim AD As New AcadDrawing(mDwg, t)
            Dim bt As BlockTable = AD.Blocks(OpenMode.ForRead)

            If Not ss_objIds Is Nothing Then
                For Each objId In ss_objIds
                    If dgvAttributesSpreadsheet.Canceled = True Then
                        Exit For
                    End If
                    ' TryCast leaves non-multileader objects as Nothing, so they are skipped.
                    Dim leader As MLeader = TryCast(t.GetObject(objId, OpenMode.ForRead), MLeader)
                    If Not leader Is Nothing Then AnalyzeMLtr(leader, t)
                Next
            Else
                'Filter X-ref and overlay blocks
                For Each oId In bt
                    If dgvAttributesSpreadsheet.Canceled = True Then
                        Exit For
                    End If
                    Dim btr As BlockTableRecord = t.GetObject(oId, OpenMode.ForRead)
                    Dim check As Boolean = False
                    check = btr.IsLayout
                    If Not check Then
                        If _mleaderAll AndAlso Not btr.IsFromExternalReference AndAlso Not btr.IsFromOverlayReference Then
                            ' A one-character name is accepted here because Substring(0, 2) would
                            ' throw on it. Longer names are accepted when their first two
                            ' characters differ from the table string, a comparison that ignores
                            ' case under Option Compare Text.
                            If btr.Name.Length = 1 Then
                                check = True
                            ElseIf btr.Name.Substring(0, 2) <> StringTable.LookupString106() Then
                                check = True
                            End If
                        End If
                    End If
                    If check Then
                        For Each objId In btr
                            If dgvAttributesSpreadsheet.Canceled = True Then
                                Exit For
                            End If
                            Dim leader As MLeader = TryCast(t.GetObject(objId, OpenMode.ForRead), MLeader)
                            If Not leader Is Nothing Then AnalyzeMLtr(leader, t)
                        Next
                    End If
                Next
            End If
        End Using
        LogEvent.Invoke(StringTable.LookupString107(), True)
    End Sub
    Private Sub AnalyzeMLtr(leader As MLeader, t As Transaction)
        Dim textstrings As New List(Of String)
        Dim textcodestrings As New List(Of String)
        Dim blkId As ObjectId = ObjectId.Null
        ' GetMLeaderAttributes returns the attribute ids and fills blkId and the two text lists
        ' through its ByRef arguments.
        Dim ids As List(Of ObjectId) = AcadAttributeCommons.GetMLeaderAttributes(leader, t, blkId, textstrings, textcodestrings)
        If Not ids Is Nothing AndAlso ids.Count > 0 Then
            Dim blkD As BlockTableRecord = TryCast(t.GetObject(blkId, OpenMode.ForRead), BlockTableRecord)
            ' The content block is looked up by name in BdefDataCollection. Load builds that
            ' collection before it calls LoadsMleaders.
            Dim bref As New BrefData(Me.BdefDataCollection(blkD.Name), leader, ids, textstrings, t, textcodestrings)
            moMleaders.Add(bref)
        End If
    End Sub
    ''' <summary>
    ''' Database in use between Open and Close. It is Nothing while closed.
    ''' </summary>
    Dim mDwg As Database
    Private acadDoc As Document
    ''' <summary>
    ''' Lock taken on an open document in Open and disposed in Close.
    ''' </summary>
    Private doclocker As DocumentLock
    Friend _quickScan As Boolean
    Friend _searchMleader As Boolean
    Friend _mleaderAll As Boolean
    ''' <summary>
    ''' Drawing supplied by the caller that is already open. Open borrows its database and document,
    ''' and Close only drops the references without disposing or saving.
    ''' </summary>
    Private reuseOpenDwg As AcadDrawing
    ''' <summary>
    ''' If the borrowed database has been disposed, the borrowed drawing is forgotten and the file
    ''' is opened by path instead. A second Open without a Close in between returns at once because
    ''' mDwg is still set.
    ''' </summary>
    Private Sub Open()
        If Not reuseOpenDwg Is Nothing Then
            mDwg = reuseOpenDwg.Database
            acadDoc = reuseOpenDwg.Document
            If mDwg.IsDisposed Then
                mDwg = Nothing
                acadDoc = Nothing
                reuseOpenDwg = Nothing
            End If
        End If
        If Not mDwg Is Nothing Then Exit Sub

        Try
            ' acadDoc comes back through the ByRef argument. When it is set, the drawing belongs
            ' to a document that must be locked. Otherwise the database is a standalone file that
            ' Close disposes.
            mDwg = Commons1.OpenDwgAsHiddenDatabase(dwgPath, acadDoc)
            mDwg.RetainOriginalThumbnailBitmap = True 'Avoid errors when saving as newer version
            If Not acadDoc Is Nothing Then
                doclocker = acadDoc.LockDocument
                LogEvent.Invoke(StringTable.LookupString108(), True)
            Else
                LogEvent.Invoke(StringTable.LookupString109(), True)
            End If
            'https://www.theswamp.org/index.php?topic=44309.0
            HostApplicationServices.WorkingDatabase = mDwg
        Catch e As System.Exception
            ' The message is kept for callers, and mDwg may stay Nothing.
            Me.errorOpen = True
            Me.errorOpenMsg = e.Message
        End Try
    End Sub
    ''' <summary>
    ''' Drops the grid rows and empties the collections. BdefDataCollection is emptied rather than
    ''' set to Nothing.
    ''' </summary>
    Public Sub ClearMemory()
        mRows = Nothing  'Used to load from spreadsheet in the apply stage from full layout
        If Not BdefDataCollection Is Nothing Then BdefDataCollection.Clear()
        If Not moMleaders Is Nothing Then moMleaders.Clear()
    End Sub
    ''' <summary>
    ''' errMsg is ByRef so a save failure is appended to the caller's message text. Saving happens
    ''' only for standalone files, and only when save is True.
    ''' </summary>
    Private Sub Close(ByRef errMsg As String, Optional save As Boolean = False)
        If mDwg Is Nothing Then Exit Sub
        If Not reuseOpenDwg Is Nothing Then
            mDwg = Nothing
            acadDoc = Nothing
            doclocker = Nothing
        Else
            ' Restores the host's own database as working database. A failure there is ignored so
            ' the close still completes.
            Dim actdwg As Database = HostApplicationServices.WorkingDatabase
            Try
                HostApplicationServices.WorkingDatabase = Commons1.ThisDatabase()
            Catch
            End Try
            If acadDoc Is Nothing Then
                Try
                    If save Then
                        Try
                            ' Files older than AC1021 are written as AC1021. Newer files keep
                            ' their original version, and the file is saved in place at dwgPath.
                            If mDwg.OriginalFileVersion < DwgVersion.AC1021 Then
                                mDwg.SaveAs(dwgPath, DwgVersion.AC1021, True)
                            Else
                                mDwg.SaveAs(dwgPath, mDwg.OriginalFileVersion, True)
                            End If
                        Catch ex As System.AccessViolationException
                            ' The access violation is rewrapped into a plain System.Exception
                            ' carrying its message, which the enclosing Catch then logs and
                            ' appends to errMsg.
                            Throw New System.Exception(ex.Message)
                        End Try
                    End If
                Catch ex As System.Exception
                    Dim msg As String = StringTable.LookupString110() & dwgPath & Environment.NewLine & StringTable.LookupString30() & ex.Message
                    errMsg = errMsg & Environment.NewLine & msg
                    LogEvent.Invoke(msg, True)
                End Try
                ' The standalone database is disposed whether or not the save succeeded.
                mDwg.Dispose()
                LogEvent.Invoke(StringTable.LookupString111(), True)
            ElseIf Not doclocker Is Nothing Then
                ' Drawings open in a document are never saved here. Only the lock taken in Open is
                ' released.
                doclocker.Dispose()
                doclocker = Nothing
            End If
            mDwg = Nothing
            acadDoc = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Builds the definition collection. Every eligible definition is added, matched or not, so
    ''' later Loads can re-match without reopening. The outer pattern loop re-walks the table, but
    ''' ContainsKey makes each later pass add nothing new, because match already tests all patterns.
    ''' </summary>
    Private Sub LoadAllBlockDef(wcbnames As String())
        Dim t As Transaction = Commons1.NewTrans(mDwg)
        BdefDataCollection = New Dictionary(Of String, BdefData)

        Dim bt As BlockTable
        Dim btr As BlockTableRecord
        Using t
            'Filter X-ref and overlay blocks
            Dim acadDwg As New AcadDrawing(mDwg, t)
            bt = acadDwg.Blocks(OpenMode.ForRead)
            For Each blockName As String In wcbnames
                For Each oId In bt
                    btr = t.GetObject(oId, OpenMode.ForRead)
                    If dgvAttributesSpreadsheet.Canceled = True Then
                        Exit For
                    End If
                    ' Anonymous, layout, xref and overlay records never become definitions here,
                    ' although anonymous blocks can still enter through the linked-block list
                    ' below.
                    If btr.IsAnonymous OrElse btr.IsLayout OrElse btr.IsFromExternalReference OrElse btr.IsFromOverlayReference Then Continue For
                    If btr.Name = StringTable.LookupString3() Then Continue For
                    If btr.Name.Substring(0, 1) = StringTable.LookupString45() Then Continue For
                    If BdefDataCollection.ContainsKey(btr.Name) Then Continue For
                    ' Like honours *, ?, # and bracket classes, and ignores case here. For
                    ' example, "GATE_VALVE" Like "*VALVE*" is True.
                    Dim match As Boolean = wcbnames.Any(Function(n) btr.Name.ToUpper Like n.Trim)
                    If match Then LogEvent.Invoke(StringTable.LookupString112() & btr.Name, False)
                    Dim AB As New AcadBlock(btr, acadDwg)
                    Dim bdef As New BdefData(AB, Me)
                    BdefDataCollection.Add(bdef.BlockName, bdef) 'List of block definitions
                    bdef.matched = match
                    'Important: if there is at least one block matching with condition
                    'all blocks with the same name will be passed even if not match with condition
                    Dim blknames As List(Of String) = AB.AllLinkedUnnamedBlocks(Nothing)
                    ' Count is used as a Boolean, so any non-zero count counts as True.
                    If Not blknames Is Nothing AndAlso blknames.Count Then
                        For Each lBlk In blknames
                            btr = t.GetObject(bt(lBlk), OpenMode.ForRead)
                            bdef = New BdefData(New AcadBlock(btr, acadDwg), Me)
                            bdef.matched = match
                            BdefDataCollection.Add(bdef.BlockName, bdef)
                        Next lBlk
                    End If
                Next oId
            Next blockName
        End Using
    End Sub

    ''' <summary>
    ''' Grid rows for cloned references carry a prefix in front of the handle. The prefix is
    ''' stripped, the handle is searched as text, and a fresh CreateCopy is returned on each such
    ''' call. It returns Nothing when no reference has that handle.
    ''' </summary>
    Public Function GetBrefData(handle As String) As BrefData
        Dim isClonedData As Boolean = False
        If handle.StartsWith(dgvAttributesSpreadsheet.prefix_for_clonedBrefData) Then
            isClonedData = True
            handle = handle.Substring(dgvAttributesSpreadsheet.prefix_for_clonedBrefData.Length)
        End If
        For Each bdef As BdefData In Me.BdefDataCollection.Values
            If Not bdef.BrefDatas Is Nothing Then
                For Each bref As BrefData In bdef.BrefDatas
                    If bref.handle.ToString = handle Then
                        If isClonedData Then
                            Return bref.CreateCopy()
                        Else
                            Return bref
                        End If
                    End If
                Next
            End If
        Next
        Return Nothing
    End Function

    Friend Sub LogMessage(c As String)
        LogEvent.Invoke(c, True)
    End Sub
    ''' <summary>
    ''' Order: check for edits, open, collect the ids of modified references, write every matched
    ''' reference in one transaction, run the capture, blank and restore pass, queue a command for
    ''' an open document, then close with save. With ATTSYNC the work goes on even when nothing was
    ''' edited, so references still get synced.
    ''' </summary>
    Public Sub Apply(ByVal ATTSYNC As Boolean, ByRef errMsg As String, Optional fixBlocks As Boolean = False)
        If Not Me.IsModified(ATTSYNC) Then
            LogEvent.Invoke(StringTable.LookupString113() & Path.GetFileName(dwgPath), False)
            If ATTSYNC Then
                LogEvent.Invoke(StringTable.LookupString114(), False)
            Else
                Exit Sub
            End If
        Else
            LogEvent.Invoke(StringTable.LookupString115() & Path.GetFileName(dwgPath) & StringTable.LookupString116(), False)
        End If

        Me.Open()
        If Me.errorOpen Then Exit Sub
        Dim unlockL As New UnlockLayer
        ' The ids come from the in-memory flags before any write, and multileaders are excluded.
        Dim changedLoopBrefIds As List(Of ObjectId) = GetModifiedBrefIds(ATTSYNC)

        'Load the temporary data only in those block references where the attributes have been modified.
        Dim t1 As Transaction = Commons1.NewTrans(mDwg)
        Using t1
            Dim AD As New AcadDrawing(mDwg, t1)
            For Each block As BdefData In Me.BdefDataCollection.Values
                If block.matched AndAlso Not block.BrefDatas Is Nothing AndAlso block.BrefDatas.Count > 0 Then
                    Try
                        Try
                            ' If a definition cannot be re-initialised, the whole write loop
                            ' stops. The transaction below still commits what earlier definitions
                            ' wrote.
                            block.ReInit(AD)
                        Catch
                            LogEvent.Invoke(StringTable.LookupString117(), True)
                            Exit For
                        End Try
                        For Each br In block.BrefDatas
                            ApplyBRef(br, ATTSYNC, AD, t1, unlockL)
                        Next
                    Catch
                        LogEvent.Invoke(StringTable.LookupString118(), True)
                    End Try
                End If
            Next
            ' Layers unlocked by ApplyBRef are relocked before the commit.
            unlockL.Restore()
            t1.Commit()
        End Using
        ' fixBlocks or ATTSYNC widens the pass to references in every block table record.
        ' Otherwise only the references collected above are rewritten.
        If fixBlocks Or ATTSYNC Then
            SaveTemporaryAttributesToAllBlockDefinitions(changedLoopBrefIds)
        Else
            SaveTemporaryAttributesToChangedSyncedBrefs(changedLoopBrefIds)
        End If
        ' The command string is queued on the document and runs after this method returns, not
        ' inside it.
        If Not acadDoc Is Nothing Then acadDoc.SendStringToExecute(StringTable.LookupString119(), False, True, True)
        Me.Close(errMsg, True)
    End Sub

    ''' <summary>
    ''' Ids of every block table record, layouts included, so references in model and paper space
    ''' are reached by the pass.
    ''' </summary>
    Public Function GetAllBlocks() As List(Of ObjectId)
        Dim t1 As Transaction = Commons1.NewTrans(mDwg)
        Dim allBlocks As New List(Of ObjectId)
        Using t1
            Dim AD As New AcadDrawing(mDwg, t1)
            Dim bt As BlockTable = AD.Blocks(OpenMode.ForRead)
            For Each block As ObjectId In bt
                allBlocks.Add(block)
            Next
            t1.Commit()
        End Using
        Return allBlocks
    End Function
    Private Function GetModifiedBrefIds(ByVal ATTSYNC As Boolean) As List(Of ObjectId)
        Dim changedBrefIds As New List(Of ObjectId)
        Dim t1 As Transaction = Commons1.NewTrans(mDwg)
        Using t1
            Dim AD As New AcadDrawing(mDwg, t1)
            For Each block As BdefData In Me.BdefDataCollection.Values
                If block.matched AndAlso Not block.BrefDatas Is Nothing AndAlso block.BrefDatas.Count > 0 Then
                    For Each bref As BrefData In block.BrefDatas
                        Dim attdats As List(Of AttData)
                        If ATTSYNC Then
                            attdats = bref.attDatasSynced
                        Else
                            attdats = bref.attDatas
                        End If
                        If attdats.Count > 0 Then
                            If attdats.Any(Function(y) y.IsModified) Then
                                Dim brf As Entity = Nothing
                                ' The reference is resolved from its stored handle. If no entity
                                ' is found there, the reference is left out of the list.
                                brf = TryCast(Commons2.Handent(bref.handle.ToString, AD), Entity)
                                If Not brf Is Nothing AndAlso Not bref.isLeader Then
                                    changedBrefIds.Add(brf.Id)
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            t1.Commit()
        End Using
        Return changedBrefIds
    End Function

    ''' <summary>
    ''' Captures text from references that have an erased attribute id or were modified, blanks it
    ''' in one transaction, then writes it back in a second.
    ''' </summary>
    Private Sub SaveTemporaryAttributesToAllBlockDefinitions(changedLoopBrefIds As List(Of ObjectId))
        Dim allblocks As List(Of ObjectId) = GetAllBlocks()
        Dim blocksInfo As List(Of BlockInfo) = GetBlockAttributeValuesSetTempValues(allblocks, changedLoopBrefIds)
        SetAttributesValues(blocksInfo)
    End Sub


    Private Sub SaveTemporaryAttributesToChangedSyncedBrefs(changedLoopBrefIds As List(Of ObjectId))
        ' Nothing is opened when no reference was modified.
        If Not changedLoopBrefIds Is Nothing AndAlso changedLoopBrefIds.Count > 0 Then
            Dim blocksInfo As List(Of BlockInfo) = GetBlockAttributeValuesSetTempValuesFromBlockRef(changedLoopBrefIds)
            SetAttributesValues(blocksInfo)
        End If
    End Sub
    ' Function to get attribute values, set them to empty strings, and return a list of BlockInfo objects
    Public Function GetBlockAttributeValuesSetTempValuesFromBlockRef(blockIds As List(Of ObjectId)) As List(Of BlockInfo)
        Dim blockInfoList As New List(Of BlockInfo)

        Try
            Using trx As Transaction = mDwg.TransactionManager.StartOpenCloseTransaction()
                Dim unlockL As New UnlockLayer
                For Each blockId As ObjectId In blockIds
                    Dim blk As DBObject = trx.GetObject(blockId, OpenMode.ForRead)
                    If TypeOf blk Is BlockReference Then
                        Dim info As New BlockInfo
                        info.BlockId = blockId
                        Dim br As BlockReference = blk
                        If Not br.AttributeCollection Is Nothing AndAlso br.AttributeCollection.Count > 0 Then
                            For Each attId As ObjectId In br.AttributeCollection
                                If Not attId.IsErased Then
                                    Dim attRef As AttributeReference = TryCast(trx.GetObject(attId, OpenMode.ForRead), AttributeReference)
                                    If attRef Is Nothing Then Continue For
                                    If TextFieldsOrMtextsWithCode(attRef) Then Continue For
                                    unlockL.Unlock(attRef, trx)
                                    attRef.UpgradeOpen()
                                    If Not attRef.IsWriteEnabled Then Continue For
                                    ' Keys are handle strings, which lets SetAttributesValues find
                                    ' the same attribute again. A duplicate key would make Add
                                    ' throw.
                                    info.Attributes.Add(attRef.Handle.ToString, attRef.TextString)
                                    attRef.TextString = String.Empty
                                End If
                            Next
                            blockInfoList.Add(info)
                        End If
                    End If
                Next
                unlockL.Restore()
                trx.Commit()
            End Using
        Catch ex As System.Exception
            LogEvent.Invoke(StringTable.LookupString120() & ex.Message, True)
        End Try

        Return blockInfoList
    End Function
    ''' <summary>
    ''' Walks every entity of every given record. Only references with an erased attribute id or
    ''' listed in modifiedBlockIds are captured. Contains is a linear search per reference.
    ''' </summary>
    Public Function GetBlockAttributeValuesSetTempValues(blockIds As List(Of ObjectId), modifiedBlockIds As List(Of ObjectId)) As List(Of BlockInfo)
        Dim blockInfoList As New List(Of BlockInfo)
        Try
            Using trx As Transaction = mDwg.TransactionManager.StartOpenCloseTransaction()
                Dim unlockL As New UnlockLayer
                For Each blockId As ObjectId In blockIds
                    Dim btr As BlockTableRecord = trx.GetObject(blockId, OpenMode.ForWrite)
                    For Each bref In btr
                        Dim blk As DBObject = trx.GetObject(bref, OpenMode.ForRead)
                        If TypeOf blk Is BlockReference Then
                            Dim info As New BlockInfo
                            info.BlockId = bref
                            Dim br As BlockReference = blk
                            If Not br.AttributeCollection Is Nothing AndAlso br.AttributeCollection.Count > 0 Then
                                If AttrCollHasErased(br.AttributeCollection) OrElse modifiedBlockIds.Contains(bref) Then
                                    For Each attId As ObjectId In br.AttributeCollection
                                        If Not attId.IsErased Then
                                            Dim attRef As AttributeReference = TryCast(trx.GetObject(attId, OpenMode.ForRead), AttributeReference)
                                            If attRef Is Nothing Then Continue For
                                            If TextFieldsOrMtextsWithCode(attRef) Then Continue For
                                            unlockL.Unlock(attRef, trx)
                                            attRef.UpgradeOpen()
                                            If Not attRef.IsWriteEnabled Then Continue For
                                            info.Attributes.Add(attRef.Handle.ToString, attRef.TextString)
                                            attRef.TextString = String.Empty
                                        End If
                                    Next
                                    blockInfoList.Add(info)
                                End If
                            End If
                        End If
                    Next
                Next
                unlockL.Restore()
                trx.Commit()
            End Using
        Catch ex As System.Exception
            LogEvent.Invoke(StringTable.LookupString120() & ex.Message, True)
        End Try
        Return blockInfoList
    End Function

    ''' <summary>
    ''' True as soon as one id in the collection refers to an erased attribute.
    ''' </summary>
    Private Function AttrCollHasErased(attrCol As AttributeCollection) As Boolean
        Dim ret As Boolean = False
        For Each aId As ObjectId In attrCol
            If aId.IsErased Then
                ret = True
                Exit For
            End If
        Next
        Return ret
    End Function
    ''' <summary>
    ''' Returns True for any attribute with fields and for every multiline attribute, since lMtext
    ''' is Or-ed in. Or does not short-circuit, so TextStringHasFields still runs.
    ''' </summary>
    Private Function TextFieldsOrMtextsWithCode(attRef As AttributeReference) As Boolean
        Dim strText As String = String.Empty
        Dim lMtext As Boolean = False
        If attRef.IsMTextAttribute Then
            If attRef.HasFields Then Return True
            strText = attRef.MTextAttribute.Contents
            lMtext = True
        Else
            If attRef.HasFields Then Return True
        End If
        Return AcadAttributeCommons.TextStringHasFields(strText) Or lMtext
    End Function
    ''' <summary>
    ''' Unlike the capture step, this uses a full transaction. An exception means no commit, so
    ''' disposing it aborts every restore in this run, and the error is logged.
    ''' </summary>
    Public Sub SetAttributesValues(blockInfos As List(Of BlockInfo))
        Try
            Using trx As Transaction = mDwg.TransactionManager.StartTransaction()
                Dim unlockL As New UnlockLayer
                For Each info In blockInfos
                    Dim blockRef As BlockReference = trx.GetObject(info.BlockId, OpenMode.ForRead)
                    If info.Attributes.Count > 0 Then
                        For Each attId As ObjectId In blockRef.AttributeCollection
                            If Not attId.IsErased Then
                                Dim attRef = TryCast(trx.GetObject(attId, OpenMode.ForRead), AttributeReference)
                                ' Values are restored by handle, and an attribute that was not
                                ' captured keeps its current text.
                                If Not attRef Is Nothing AndAlso info.Attributes.ContainsKey(attRef.Handle.ToString) Then
                                    unlockL.Unlock(attRef, trx)
                                    attRef.UpgradeOpen()
                                    attRef.TextString = info.Attributes(attRef.Handle.ToString)
                                End If
                            End If
                        Next
                    End If
                Next
                unlockL.Restore()
                trx.Commit()
            End Using
        Catch ex As System.Exception
            LogEvent.Invoke(StringTable.LookupString120() + ex.Message, True)
        End Try
    End Sub


    ''' <summary>
    ''' Writes one reference's edited attributes into the drawing inside the caller's transaction
    ''' and layer unlocker.
    ''' </summary>
    Private Sub ApplyBRef(brData As BrefData, ByVal ATTSYNC As Boolean, AD As AcadDrawing, t As Transaction, ByVal unlockL As UnlockLayer)
        Dim B As BdefData = brData.parent
        Dim attDatas As List(Of AttData)
        If ATTSYNC Then
            attDatas = brData.attDatasSynced
        Else
            attDatas = brData.attDatas
        End If
        Dim bref As BlockReference = Nothing
        Dim mldr As MLeader = Nothing
        Dim blockOfClonedData As Boolean = False
        If attDatas.Count > 0 Then
            Try
                Dim rEnt As Entity = Nothing
                Dim handlent As Handle
                ' A cloned reference is created now by cloning its original into the same owner
                ' record and registering the clone with the transaction. The BrefData then takes
                ' the clone's new handle.
                If brData.HasOriginal() Then
                    blockOfClonedData = True
                    handlent = brData.GetOriginal().handle
                    rEnt = TryCast(Commons2.Handent(handlent.ToString, AD), Entity)
                    Dim inddbtr As BlockTableRecord = TryCast(AD.Transaction.GetObject(rEnt.BlockId, OpenMode.ForWrite), BlockTableRecord)
                    rEnt = TryCast(rEnt.Clone, Entity)
                    inddbtr.AppendEntity(rEnt)
                    AD.Transaction.AddNewlyCreatedDBObject(rEnt, True)
                    brData.AssignHandle(rEnt.Handle)
                Else
                    handlent = brData.handle
                    rEnt = TryCast(Commons2.Handent(handlent.ToString, AD), Entity)
                End If
                If brData.isLeader Then
                    ' CType throws when the entity is not of the expected type. The Catch logs it,
                    ' and with both targets still Nothing the final Else logs again.
                    mldr = CType(rEnt, MLeader)
                Else
                    bref = CType(rEnt, BlockReference)
                End If
            Catch
                LogEvent.Invoke(StringTable.LookupString121(), True)
            End Try
        End If
        If Not bref Is Nothing Then
            Dim acBlkRef As New AcadBlockReference(bref, AD)
            Dim currentBrefData As New BrefData(B, acBlkRef, True)
            If ATTSYNC Then
                ' After syncing with the definition, the BrefData is rebuilt so that currentBrefData.attDatas
                ' lists the attributes the reference now has.
                unlockL.Unlock(bref, t)
                AcadAttributeCommons.AttributesSYNC(t.GetObject(AD.Blocks(OpenMode.ForRead)(bref.Name), OpenMode.ForWrite), bref, t, False)
                currentBrefData = New BrefData(B, New AcadBlockReference(bref, AD), True)
            End If
            Dim modifiedDynProp As Boolean = False
            For Each att As AttData In attDatas
                ' A clone starts as a copy of its original, so every attribute is applied to it,
                ' not only the edited ones. Each is matched to the live reference's attribute by
                ' TagFull.
                If att.IsModified Or blockOfClonedData Then
                    For Each signAttdat As AttData In currentBrefData.attDatas
                        If signAttdat.TagFull = att.TagFull Then
                            Dim num As Double
                            ' Angular values are edited in degrees and stored in radians. For
                            ' example, "90" becomes 90 × π / 180, which is about 1.5708.
                            If TypeOf att Is AttData_Ex_Double AndAlso CType(att, AttData_Ex_Double).IsAngular AndAlso Double.TryParse(att.Value, num) Then
                                att.SetValue((num * Math.PI / 180).ToString, att.editedmtextcode)
                            End If
                            att.Apply(signAttdat, AD, unlockL, acBlkRef)
                            ' Changing a dynamic property can move other properties, so all
                            ' dynamic-property attributes are re-read once every edit is applied.
                            If att.IsPositionOrDynProp AndAlso BrefData.IsDynPropTag(att.tag) Then
                                modifiedDynProp = True
                            End If
                            Exit For
                        End If
                    Next
                End If
            Next
            If modifiedDynProp Then
                For Each att As AttData In attDatas
                    If att.IsPositionOrDynProp AndAlso BrefData.IsDynPropTag(att.tag) Then
                        Dim value As String = acBlkRef.GetDynProp(BrefData.TagFromDynamicProp(att.tag), Nothing).ToString
                        Dim hasChanged As Boolean = False
                        Dim num As Double
                        If TypeOf att Is AttData_Ex_Double AndAlso CType(att, AttData_Ex_Double).IsAngular AndAlso Double.TryParse(value, num) Then
                            ' Radians are shown as whole degrees again, so 1.5708 rounds back to
                            ' 90.
                            value = Math.Round(num * 180 / Math.PI).ToString
                            hasChanged = True
                        End If
                        att.SetValue(value, Nothing)
                        If hasChanged Then
                            att.ChangeApplied()
                        Else
                            ' Other values are put back in the data only. A string attribute with
                            ' a bound cell also has its grid cell updated directly.
                            If att.GetType Is GetType(AttData_Ex_String) AndAlso Not att.mCell Is Nothing Then
                                att.mCell.Value = att.Value
                            End If
                        End If
                    End If
                Next
            End If
        ElseIf Not mldr Is Nothing Then
            ' The leader's layer is unlocked before writing. Apply calls unlockL.Restore before
            ' committing.
            unlockL.Unlock(mldr, t)
            For Each att As AttData In attDatas
                If att.IsModified Then
                    ' The attribute definition is resolved from the attribute's stored handle. The
                    ' edited text is set on the leader's block attribute, which is then stored
                    ' back into the leader.
                    Dim attRefdef As AttributeDefinition = CType(Commons2.Handent(att.handle.ToString, AD), AttributeDefinition)
                    mldr = CType(t.GetObject(mldr.ObjectId, OpenMode.ForWrite), MLeader)
                    Dim attRef As AttributeReference = mldr.GetBlockAttribute(attRefdef.ObjectId)
                    AcadAttributeCommons.SetTextForAttribute(attRef, att.Value, t, True)
                    mldr.SetBlockAttribute(attRefdef.ObjectId, attRef)
                    att.ChangeApplied()
                End If
            Next
        Else
            LogEvent.Invoke(StringTable.LookupString121(), True)
        End If
    End Sub

    ''' <summary>
    ''' Counts matched definitions, leaving out names that start with the marker string.
    ''' </summary>
    Public Function BdefCount() As Integer
        Dim count As Integer = 0
        For Each bdef As BdefData In Me.BdefDataCollection.Values
            If bdef.matched AndAlso bdef.BlockName.Substring(0, 1) <> StringTable.LookupString45() Then count += 1
        Next
        Return count
    End Function
    ''' <summary>
    ''' Counts matched references that have at least one attribute. With ATTSYNC the synced list is
    ''' used, except for clones, which are counted by their normal list.
    ''' </summary>
    Public Function BrefCount(ATTSYNC As Boolean) As Integer
        If Me.errorOpen Then Return 0
        Dim count As Integer = 0
        For Each bdef As BdefData In Me.BdefDataCollection.Values
            If bdef.matched AndAlso Not bdef.BrefDatas Is Nothing Then
                For Each bref As BrefData In bdef.BrefDatas
                    If ATTSYNC AndAlso Not bref.HasOriginal() Then
                        If bref.attDatasSynced.Count > 0 Then count += 1
                    Else
                        If bref.attDatas.Count > 0 Then count += 1
                    End If
                Next
            End If
        Next
        Return count
    End Function
    ''' <summary>
    ''' Names are upper-cased before the Contains check, because List.Contains compares exactly and
    ''' would otherwise list "Valve" and "VALVE" separately.
    ''' </summary>
    Public Shared Function AllMatchedBdefNames() As List(Of String)
        Dim bdefnames As New List(Of String)
        Dim s As String
        For Each dwg As DwgData In DwgDataCollection.Values
            If dwg.BdefDataCollection Is Nothing Then Continue For
            For Each bdef As BdefData In dwg.BdefDataCollection.Values
                If bdef.matched AndAlso bdef.BlockName.Substring(0, 1) <> StringTable.LookupString45() Then
                    s = bdef.EffectiveName.ToUpper
                    If Not bdefnames.Contains(s) Then bdefnames.Add(s)
                End If
            Next
        Next
        Return bdefnames
    End Function
    Public Shared Function GetDwgPaths() As List(Of String)
        Dim dp As New List(Of String)
        For Each dwg As DwgData In DwgDataCollection.Values
            dp.Add(dwg.dwgPath)
        Next
        Return dp
    End Function
    ''' <summary>
    ''' Replaces the caller's lists, so the first column is always the fixed tag with its paired
    ''' prompt, and earlier contents are discarded.
    ''' </summary>
    Private Shared Sub InitCollTagsPrompts(ByRef arTags As List(Of String), ByRef arPrompts As List(Of String))
        arTags = New List(Of String) From {StringTable.LookupString25()}
        arPrompts = New List(Of String) From {StringTable.LookupString3()}
    End Sub
    ''' <summary>
    ''' Builds the union of tags from matched, loaded definitions across drawings in first-seen
    ''' order. The prompt list runs parallel to it, and each prompt comes from the definition that
    ''' introduced the tag. List.Contains is case-sensitive, so "PART" and "part" become two
    ''' columns.
    ''' </summary>
    Public Shared Sub GetColumnNames(ByRef tags As List(Of String), ByRef prompts As List(Of String), ByVal ATTSYNC As Boolean)
        InitCollTagsPrompts(tags, prompts)
        For Each dwg As DwgData In DwgDataCollection.Values
            If Not dwg.errorOpen AndAlso Not dwg.BdefDataCollection Is Nothing Then
                For Each bdef As BdefData In dwg.BdefDataCollection.Values
                    If bdef.matched Then
                        If bdef.BrefDatas Is Nothing Then Continue For
                        Dim bdeftags As List(Of String)
                        If ATTSYNC Then
                            bdeftags = bdef.arTags_Synced
                        Else
                            bdeftags = bdef.arTags
                        End If
                        Dim bdefprompts As List(Of String)
                        If ATTSYNC Then
                            bdefprompts = bdef.arPrompts_Synced
                        Else
                            bdefprompts = bdef.arPrompts
                        End If
                        Dim I As Integer = 0
                        For Each tg As String In bdeftags
                            ' Prompts are taken by position, so each definition's prompt list must
                            ' be at least as long as its tag list.
                            Dim P As String = bdefprompts.Item(I)
                            If Not tags.Contains(tg) Then
                                tags.Add(tg)
                                prompts.Add(P)
                            End If
                            I += 1
                        Next
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same union, built from the given references' normal attribute lists using TagFull and each
    ''' attribute's prompt.
    ''' </summary>
    Public Shared Sub GetColumnNames(ByRef tags As List(Of String), ByRef prompts As List(Of String), brefDatas As List(Of BrefData))
        InitCollTagsPrompts(tags, prompts)
        Dim l As List(Of AttData)
        For Each brdat As BrefData In brefDatas
            l = brdat.attDatas
            If Not l Is Nothing Then
                For Each att As AttData In l
                    If Not tags.Contains(att.TagFull) Then
                        tags.Add(att.TagFull)
                        prompts.Add(att.prompt)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Yields the definitions in dictionary order. It needs BdefDataCollection to be loaded.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return BdefDataCollection.Values.GetEnumerator()
    End Function

End Class

End Namespace
