' Holds a text grid column for a dynamic block property. Edits are kept as text, and Apply passes
' them to the block reference through GetDynProp before folding the edit into the stored value.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports StringTables

Namespace BrimeBex
Public Class AttData_Ex_String
   Inherits AttData

#Region "to edit values"
   Private Sub New(clonefrom As AttData_Ex_String, newparent As BrefData)
      MyBase.New(clonefrom, newparent)
   End Sub


   Friend Overrides Function CloneWithParent(newparent As BrefData) As AttData
      Return New AttData_Ex_String(Me, newparent)
   End Function


   Public Sub New(brefD As BrefData, Value As String, ColumnHeaderAsTag As String)
      MyBase.New(brefD)
      mValue = Value
      tag = ColumnHeaderAsTag
      tagsuffix = StringTable.LookupString3()
      AllowedValues = New List(Of Object)
   End Sub
#End Region

   ''' <summary>
   ''' textcode is ignored. A value equal to the pending edit changes nothing; a value equal to the
   ''' stored text clears the edit.
   ''' </summary>
   Public Overrides Sub SetValue(value As String, textcode As String)
      If value Is Nothing Then
         editedvalue = Nothing
         Exit Sub
      End If
      If editedvalue <> value Then
         If mValue = value Then
            editedvalue = Nothing
         Else ' allow comparison with mtext or formatted value
            editedvalue = value
         End If
      End If
   End Sub

#Region "to apply changes to DB"
   ''' <summary>
   ''' The property is written with Value before ChangeApplied, so the pending edit is what gets
   ''' sent. abref2 must be supplied.
   ''' </summary>
   Public Overrides Sub Apply(att2 As AttData, mDwg As AcadDrawing, unlockL As UnlockLayer, Optional abref2 As AcadBlockReference = Nothing)
      '---act on the blockreference---
      unlockL.Unlock(abref2.BlockReference, mDwg.Transaction)
      abref2.BlockReference.UpgradeOpen()
      abref2.GetDynProp(BrefData.TagFromDynamicProp(tag), Me.Value)

      ChangeApplied()
      If mCell IsNot Nothing Then mCell.Value = Value

   End Sub
#End Region

End Class
End Namespace
