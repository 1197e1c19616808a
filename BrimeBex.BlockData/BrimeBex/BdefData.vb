' Gathers, for one block definition, the data of its references and the union of their attribute
' tags and prompts, which serve as grid columns. InitBrefs scans either every reference or a given
' selection, builds a BrefData for each one, and passes it to AddBrefData. AddBrefData keeps
' references that have attributes and merges their tags. The list is then sorted by layout, and
' enumerating the object yields the BrefData entries.
Imports System.Collections
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports StringTables

Namespace BrimeBex
Public Class BdefData
   Implements IEnumerable

   Public parent As DwgData
   Public matched As Boolean
   Public handle As Handle
   Public BlockName As String
   Public EffectiveName As String

   ''' <summary>
   ''' Nothing until InitBrefs runs, so InitBrefs must come before enumeration or AddBrefData.
   ''' </summary>
   Public BrefDatas As List(Of BrefData)

   ''' <summary>
   ''' Parallel lists: prompt i belongs to tag i, and the first prompt seen for a tag is kept.
   ''' </summary>
   Public arTags As List(Of String)
   Public arPrompts As List(Of String)
   Public arTags_Synced As List(Of String)
   Public arPrompts_Synced As List(Of String)

   ''' <summary>
   ''' Re-resolves the definition by handle, logs a name change, and refreshes both names.
   ''' </summary>
   Public Sub ReInit(ByVal mDwg As AcadDrawing)
      Dim BlkDef As BlockTableRecord = CType(Commons2.Handent(handle.ToString, mDwg), BlockTableRecord)
      If BlkDef Is Nothing Then Exit Sub
      If BlockName <> BlkDef.Name Then
         parent.LogMessage(StringTable.LookupString91() & BlockName & StringTable.LookupString92() & BlkDef.Name)
      End If
      Dim aBlock As New AcadBlock(BlkDef, mDwg)
      BlockName = aBlock.Block.Name
      EffectiveName = aBlock.EffectiveName()
   End Sub

   Sub New(ByVal bdef As AcadBlock, ByVal dwgD As DwgData)
      ' When dgvAttributesSpreadsheet.be is false the constructor returns at once, leaving parent,
      ' names and handle unset.
      If Not dgvAttributesSpreadsheet.be Then Exit Sub
      BlockName = bdef.Block.Name
      EffectiveName = bdef.EffectiveName()
      parent = dwgD
      handle = bdef.Block.Handle
   End Sub


   ''' <summary>
   ''' ss_ObjIds limits the scan to a selection; without it, every reference to this definition is
   ''' scanned.
   ''' </summary>
   Public Sub InitBrefs(ByVal mDwg As AcadDrawing, Optional ByVal ss_ObjIds As ObjectId() = Nothing)
      arTags = New List(Of String)
      arTags_Synced = New List(Of String)
      arPrompts = New List(Of String)
      arPrompts_Synced = New List(Of String)
      BrefDatas = New List(Of BrefData)
      Dim wBlock As BlockTableRecord
      Dim wBlockTable As BlockTable
      Dim tr = mDwg.Transaction()
      Dim docLock As DocumentLock = Nothing
      ' A lock is taken only when the drawing has a document; it is released after sorting.
      If mDwg.Document <> Nothing Then
         docLock = mDwg.Document.LockDocument()
      End If
      wBlockTable = mDwg.Blocks(OpenMode.ForWrite)
      wBlock = CType(tr.GetObject(wBlockTable(BlockName), OpenMode.ForRead), BlockTableRecord)
      wBlock.UpgradeOpen()
      Dim objectIds As ObjectIdCollection
      If ss_ObjIds Is Nothing Then
         objectIds = wBlock.GetBlockReferenceIds(True, True)
      Else
         objectIds = New ObjectIdCollection(ss_ObjIds)
      End If
      ' Becomes true once any reference has no synced attributes, and stays true for the rest of
      ' the scan.
      Dim bBlkRefDoesntSyncAllAttribs As Boolean = False
      Dim cntThisTimeFirstBlkRef As Integer = 0

      For Each id As ObjectId In objectIds
         ' Selected ids must have the LookupString93 DXF class and, further down, must reference
         ' this definition; references found through the definition are not filtered.
         If ss_ObjIds Is Nothing OrElse id.ObjectClass.DxfName = StringTable.LookupString93() Then
            If dgvAttributesSpreadsheet.Canceled Then Exit For

            Dim bref As BlockReference = CType(tr.GetObject(id, OpenMode.ForRead), BlockReference)
            Dim mBref As New AcadBlockReference(bref, mDwg)
            Dim BrefData As BrefData = Nothing
            If ss_ObjIds IsNot Nothing Then
               If bref.BlockTableRecord = wBlock.Id Then
                  BrefData = New BrefData(Me, mBref, bBlkRefDoesntSyncAllAttribs)
               End If
            Else
               BrefData = New BrefData(Me, mBref, bBlkRefDoesntSyncAllAttribs)
            End If

            If BrefData IsNot Nothing Then
               If BrefData.attDatasSynced.Count = 0 Then
                  bBlkRefDoesntSyncAllAttribs = True
               End If

               ' Quick scan gives up early. Each consecutive reference with no attDatas while the
               ' flag is set adds one to the counter; any other reference sets it to -1, which
               ' stops counting for the rest of the scan. On the tenth such reference the counter
               ' reaches 10, so a message is logged and the loop exits before adding it.
               If parent._quickScan Then
                  If (BrefData.attDatas.Count = 0 AndAlso cntThisTimeFirstBlkRef >= 0) And bBlkRefDoesntSyncAllAttribs Then
                     cntThisTimeFirstBlkRef += 1
                     If cntThisTimeFirstBlkRef < 10 Then
                        ' checking each to make sure that this one has default attributes
                     Else
                        parent.LogMessage(StringTable.LookupString94() & BlockName)
                        parent.LogMessage(objectIds.Count.ToString & StringTable.LookupString95())
                        parent.LogMessage(StringTable.LookupString96())
                        Exit For
                     End If
                  Else
                     cntThisTimeFirstBlkRef = -1
                  End If
               End If

               AddBrefData(BrefData)
            End If
         End If
      Next

      ' References whose layoutTab is -1 sort last.
      BrefDatas.Sort(New BrefLayoutSorting.BrefLayoutComparer)

      If docLock IsNot Nothing Then
         docLock.Dispose()
      End If
   End Sub

   ''' <summary>
   ''' A reference with neither attribute list is skipped, so it adds no row and no columns.
   ''' </summary>
   Friend Sub AddBrefData(mBrefD As BrefData)
      If mBrefD.attDatas.Count > 0 OrElse mBrefD.attDatasSynced.Count > 0 Then
         BrefDatas.Add(mBrefD)
         UpdateTags(mBrefD)
      End If
   End Sub

   ''' <summary>
   ''' New tags are found by a linear search on TagFull for each list.
   ''' </summary>
   Private Sub UpdateTags(bData As BrefData)
      Dim attatts = bData.attDatas
      If attatts IsNot Nothing Then
         For Each at In attatts
            If Not arTags.Contains(at.TagFull) Then
               arTags.Add(at.TagFull)
               arPrompts.Add(at.prompt)
            End If
         Next
      End If

      attatts = bData.attDatasSynced
      If attatts IsNot Nothing Then
         For Each at In attatts
            If Not arTags_Synced.Contains(at.TagFull) Then
               arTags_Synced.Add(at.TagFull)
               arPrompts_Synced.Add(at.prompt)
            End If
         Next
      End If
   End Sub

   Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return BrefDatas.GetEnumerator()
   End Function
End Class

End Namespace
