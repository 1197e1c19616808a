' Holds one attribute of one block reference for the spreadsheet grid. The stored pair (mValue,
' mtextCode) reflects the drawing, and the pending pair (editedvalue, editedmtextcode) holds the
' user's edits. LoadFromAttribute fills the stored pair and clears the pending edit. SetValue and
' LoadFromCell record edits, and LoadToCell binds the entry to a grid cell. Apply writes the
' pending text into the AttributeReference inside the drawing's transaction, reloads from it, then
' calls ChangeApplied so stored and pending agree again. Subclasses override SetValue, Apply and
' ChangeApplied for columns that are not backed by an attribute object.
Imports Bricscad.ApplicationServices
Imports System.Windows.Forms
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports StringTables

Namespace BrimeBex
Public Class AttData

   ''' <summary>
   ''' The owning reference's data; Evaluate walks three parent levels up from here to reach
   ''' dwgPath.
   ''' </summary>
   Public parent As BrefData
   Public tag As String ' Key, value
   Public prompt As String
   Public tagsuffix As String
   Protected mValue As String
   Protected mtextCode As String
   ''' <summary>
   ''' Nothing means there is no pending edit; IsModified and Value depend only on this field.
   ''' </summary>
   Protected editedvalue As String
   ''' <summary>
   ''' The text code to write back; it is left Nothing when the text has no fields or formatting, so
   ''' Apply then writes Value instead.
   ''' </summary>
   Public editedmtextcode As String
   ''' <summary>
   ''' Set by LoadToCell so that Apply and the subclass SetValue can push the new text back into the
   ''' grid.
   ''' </summary>
   Protected Friend mCell As DataGridViewCell
   Public isMultilines As Boolean
   Public handle As Handle
   Public hasFields As Boolean
   Public hasformat As Boolean

   Public AllowedValues As List(Of Object)

   ''' <summary>
   ''' Copy constructor used by CloneWithParent; AllowedValues is copied into a new list so the
   ''' clone's list can change independently, and mCell is not carried over.
   ''' </summary>
   Protected Sub New(clonefrom As AttData, newparent As BrefData)
      parent = newparent
      tag = clonefrom.tag
      tagsuffix = clonefrom.tagsuffix
      prompt = clonefrom.prompt
      mValue = clonefrom.mValue
      mtextCode = clonefrom.mtextCode
      editedvalue = clonefrom.editedvalue
      editedmtextcode = clonefrom.editedmtextcode
      handle = clonefrom.handle
      isMultilines = clonefrom.isMultilines
      hasformat = clonefrom.hasformat
      hasFields = clonefrom.hasFields
      If clonefrom.AllowedValues IsNot Nothing Then
         AllowedValues = New List(Of Object)
         AllowedValues.AddRange(clonefrom.AllowedValues.ToArray)
      End If
   End Sub

   Friend Overridable Function CloneWithParent(newparent As BrefData) As AttData
      Return New AttData(Me, newparent)
   End Function


   ''' <summary>
   ''' The base entry has no unit system: it reports Nothing and ignores sets. AttData_Ex_Double
   ''' overrides this to reformat its number.
   ''' </summary>
   Public Overridable Property Imperial() As Boolean?
      Get
         Return Nothing
      End Get
      Set(value As Boolean?)
         ' do nothing
      End Set
   End Property

   ''' <summary>
   ''' Entries built through New(brefD) never assign handle, so it keeps its default value; this
   ''' separates position and dynamic-property columns from real attributes.
   ''' </summary>
   Public ReadOnly Property IsPositionOrDynProp As Boolean
      Get
         Return Me.handle.Value = 0
      End Get
   End Property


   ''' <summary>
   ''' The uppercased tag plus suffix is the column key; BdefData.UpdateTags deduplicates on it, and
   ''' the suffix keeps repeated tags apart.
   ''' </summary>
   Public Function TagFull() As String
      Return (tag & tagsuffix).ToUpper
   End Function

   Public ReadOnly Property Value() As String
      Get
         If IsModified Then
            Return editedvalue
         Else
            Return mValue
         End If
      End Get
   End Property

   Friend Sub SetRawValue(value As String)
      mValue = value
   End Sub

   Public Overridable Sub LoadFromCell(cell As DataGridViewCell)
      Dim cellval As String
      ' An empty cell is read as StringTable.LookupString3(); the current editedmtextcode is
      ' passed as the code, so a formatted or field code survives a plain cell edit.
      If cell.Value Is Nothing Then cellval = StringTable.LookupString3() Else cellval = cell.Value.ToString
      SetValue(cellval, editedmtextcode)
   End Sub

   Public Overridable Sub LoadToCell(cell As DataGridViewCell,
                           style_cellhasformatorfield As DataGridViewCellStyle)
      ' Tag holds this entry so grid handlers can find it from the cell.
      cell.Value = Value
      cell.Tag = Me
      mCell = cell
      If editedmtextcode IsNot Nothing Then
         cell.Style = style_cellhasformatorfield
         cell.ToolTipText = StringTable.LookupString86()
         ' enough: when changes are reported, the attData will know that this values has been edited but not the true val
      End If
   End Sub

   ''' <summary>
   ''' Passing Nothing for both arguments cancels the edit and restores the stored code.
   ''' </summary>
   Public Overridable Sub SetValue(value As String, textcode As String)
      If value Is Nothing AndAlso textcode Is Nothing Then
         editedvalue = Nothing
         editedmtextcode = mtextCode
         Exit Sub
      End If

      If value Is Nothing Then value = StringTable.LookupString3()

      ' Without a code the value itself is tested for fields or format. For example, plain "12"
      ' keeps no code, so when mValue is "12" and mtextCode is Nothing the edit is dropped;
      ' otherwise "12" becomes editedvalue.
      If String.IsNullOrEmpty(textcode) Then textcode = value
      Dim isField = AcadAttributeCommons.TextStringHasFields(textcode)
      Dim isFormat = AcadAttributeCommons.TextStringHasFormat(textcode)
      If Not (isField Or isFormat) Then textcode = Nothing
      editedmtextcode = textcode ' Can be changed into nothing if unchanged from mtextcode: conflicts

      ' Both the value and the code must match the stored pair for the entry to count as
      ' unmodified; editedmtextcode has already been set either way.
      If mValue = value AndAlso textcode = mtextCode Then
         editedvalue = Nothing
         Exit Sub
      End If

      ' The display value is stored without formatting, while the formatted code stays in
      ' editedmtextcode for Apply.
      editedvalue = AcadAttributeCommons.TextStringWithoutFormat(value)
   End Sub

   ''' <summary>
   ''' An unchanged code returns the stored value without evaluation. Any failure while evaluating
   ''' is swallowed and LookupString87 is returned.
   ''' </summary>
   Public Function Evaluate(ByVal textcode As String) As String
      If textcode = mtextCode Then Return mValue
      Try
         Return EvaluateFieldInFile(Me.parent.parent.parent.dwgPath, textcode)
      Catch
      End Try
      Return StringTable.LookupString87()
   End Function


   ''' <summary>
   ''' Returns LookupString87 whatever the arguments are, which is the same text as Evaluate's
   ''' failure path.
   ''' </summary>
   Public Function EvaluateFieldInFile(ByVal dwgPath As String, ByVal fieldCode As String) As String
      Return StringTable.LookupString87()
   End Function

   ''' <summary>
   ''' Reads a DWG into a database that has no document. CloseInput(True) finishes reading before
   ''' the database is returned. On failure the database is disposed and the error rethrown; on
   ''' success the caller owns the result and must dispose it.
   ''' </summary>
   Public Function LoadDatabaseFromFile(filePath As String) As Database
      Dim db As New Database(False, True)
      Try
         db.ReadDwgFile(filePath, FileOpenMode.OpenForReadAndAllShare, False, "")
         db.CloseInput(True)
      Catch
         db.Dispose()
         Throw
      End Try
      Return db


   End Function

#Region "to apply changes to DB"
   ''' <summary>
   ''' The attribute is opened through att2's handle, not Me's. Its layer is unlocked before
   ''' UpgradeOpen so that the write is allowed.
   ''' </summary>
   Public Overridable Sub Apply(att2 As AttData, mDwg As AcadDrawing, unlockL As UnlockLayer, Optional abref2 As AcadBlockReference = Nothing)
      Dim tr As Transaction = mDwg.Transaction
      Dim att As AttributeReference = CType(Commons2.Handent(att2.handle.ToString, mDwg), AttributeReference)
      unlockL.Unlock(att, tr)
      att.UpgradeOpen()
      Dim val As String = Me.Value

      If editedmtextcode IsNot Nothing Then
         val = editedmtextcode
      End If

      ' Only multi-line attributes convert separators. The LookupString5 form is checked first, so
      ' LookupString4 is replaced only when LookupString5 is absent; LoadFromAttribute converts
      ' LookupString10 back to LookupString5.
      If isMultilines Then
         If val.Contains(StringTable.LookupString5()) Then
            val = val.Replace(StringTable.LookupString5(), StringTable.LookupString10())
         ElseIf val.Contains(StringTable.LookupString4()) Then
            val = val.Replace(StringTable.LookupString4(), StringTable.LookupString10())
         End If
      End If

      AcadAttributeCommons.SetTextForAttribute(att, val, tr, False)
      ' Reloading captures what the drawing actually stored, including evaluated fields. It also
      ' clears editedvalue, so the ChangeApplied that follows keeps the reloaded mValue.
      Me.LoadFromAttribute(att, mDwg)

      ChangeApplied()
      If mCell IsNot Nothing Then mCell.Value = Value

   End Sub
#End Region

#Region "to apply changes to DB"
   ''' <summary>
   ''' Value must be read before editedvalue is cleared, because afterwards Value returns mValue.
   ''' </summary>
   Public Overridable Sub ChangeApplied()
      mValue = Value
      mtextCode = editedmtextcode ' shouldn't be nothing, just same as mtextCode... this is important to account for text command unformatting similar to invoked from mtext editor
      editedvalue = Nothing
   End Sub
#End Region

#Region "is something changed"
   Public Overridable ReadOnly Property IsModified As Boolean
      Get
         Return editedvalue IsNot Nothing
      End Get
   End Property
#End Region

#Region "new from db"
   ''' <summary>
   ''' Bare constructor for subclasses; they set tag and mValue themselves and leave handle at its
   ''' default.
   ''' </summary>
   Friend Sub New(brefD As BrefData)
      parent = brefD
   End Sub

   ''' <summary>
   ''' Fills the stored pair from the drawing. Field codes and values are read in a separate
   ''' transaction that is aborted because it is only used for reading. If the field id is invalid,
   ''' mtextCode and mValue keep their earlier contents.
   ''' </summary>
   Private Sub LoadFromAttribute(attref As AttributeReference, mDwg As AcadDrawing)

      If attref.IsMTextAttribute Then
         Me.isMultilines = True
         If Not attref.HasFields Then
            mtextCode = attref.MTextAttribute.Contents ' temp only
            hasFields = AcadAttributeCommons.TextStringHasFields(mtextCode)
            mValue = mtextCode
         Else
            Dim FieldId As ObjectId = attref.GetField
            If FieldId.IsValid Then
               Using tr = mDwg.Database.TransactionManager.StartTransaction
                  Dim fld As Field = TryCast(tr.GetObject(FieldId, OpenMode.ForRead), Field)
                  mtextCode = fld.GetFieldCode ' MField.Contents
                  mValue = fld.GetStringValue
                  tr.Abort()
               End Using
            End If
            hasFields = True
         End If
         mValue = mValue.Replace(StringTable.LookupString10(), StringTable.LookupString5())
         hasformat = AcadAttributeCommons.TextStringHasFormat(attref.MTextAttribute.Contents)
      Else ' not mtext but text
         mtextCode = attref.TextString
         Dim attribtext = CType(attref, DBText)
         If attref.HasFields Then
            Dim FieldId As ObjectId = attref.GetField
            If FieldId.IsValid Then
               Using tr = mDwg.Database.TransactionManager.StartTransaction
                  Dim fld As Field = TryCast(tr.GetObject(FieldId, OpenMode.ForRead), Field)
                  mtextCode = fld.GetFieldCode ' MField.Contents
                  mValue = fld.GetStringValue
                  tr.Abort()
               End Using
            End If
            hasFields = True
         Else
            hasFields = AcadAttributeCommons.TextStringHasFields(mtextCode)
            mValue = attribtext.TextString
         End If

         ' When the text equals LookupString88, the field is converted to plain text and re-read;
         ' if that fails, the current value is kept.
         If mValue = StringTable.LookupString88() Then
            Try
               attref.UpgradeOpen()
               attref.ConvertFieldToText()
               mValue = attribtext.TextString()
            Catch
            End Try
         End If
      End If

      ' Dropping the code for plain text matches SetValue, which also drops it. This lets the
      ' comparison in SetValue treat an untouched plain value as unmodified.
      If Not hasFields AndAlso Not hasformat Then
         mtextCode = Nothing
      End If
      Me.handle = attref.Handle
      ' Resets the pending state to mirror what was just loaded.
      editedmtextcode = mtextCode
      editedvalue = Nothing
   End Sub

   ''' <summary>
   ''' counttags is the occurrence number of this tag in the reference; from the second occurrence
   ''' on, a numbered suffix makes TagFull unique.
   ''' </summary>
   Sub New(ByVal attref As AttributeReference, brefD As BrefData, counttags As Integer, attdefprompt As String, mDwg As AcadDrawing)
      parent = brefD
      prompt = attdefprompt

      tag = attref.Tag ' Key, value
      LoadFromAttribute(attref, mDwg)

      If counttags > 1 Then tagsuffix = StringTable.LookupString89() & counttags.ToString & StringTable.LookupString90()
   End Sub

   ''' <summary>
   ''' Builds an entry from a definition and given text. mtextCode is kept only when
   ''' TextStringHasFormat finds formatting in it.
   ''' </summary>
   Sub New(ByVal attdef As AttributeDefinition, brefD As BrefData, counttags As Integer, textstring As String, textcodestring As String)
      parent = brefD
      tag = attdef.Tag ' Key, value
      prompt = attdef.Prompt
      mValue = textstring
      mtextCode = textcodestring
      hasFields = AcadAttributeCommons.TextStringHasFormat(mtextCode)
      If Not hasFields Then mtextCode = Nothing
      editedmtextcode = mtextCode
      Me.handle = attdef.Handle

      If counttags > 1 Then tagsuffix = StringTable.LookupString89() & counttags.ToString & StringTable.LookupString90()
   End Sub
#End Region

End Class
End Namespace
