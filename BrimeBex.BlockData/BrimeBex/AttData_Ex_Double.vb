' Holds a numeric grid column that is not an attribute: the reference's X, Y or Z position or a
' numeric dynamic property. The number lives in mDoubleValue and its display text in mValue,
' formatted by dgvAttributesSpreadsheet.ValueToString for the current Imperial setting. Edits stay
' as text, reformatted to the current units. ChangeApplied parses the text back into the number,
' and Apply then moves the reference or sets the property.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports StringTables

Namespace BrimeBex
Public Class AttData_Ex_Double
   Inherits AttData

   Public mDoubleValue As Double

   Private mImperial As Boolean?
   ''' <summary>
   ''' Changing units reformats both the stored number and any pending edit, so the grid shows one
   ''' consistent unit system.
   ''' </summary>
   Public Overrides Property Imperial() As Boolean?
      Get
         Return mImperial
      End Get
      Set(value As Boolean?)
         mImperial = value
         mValue = dgvAttributesSpreadsheet.ValueToString(mDoubleValue, Me.Imperial)
         ConvertEditedValueToCurrentUOM()
      End Set
   End Property

   Private mIsAngular As Boolean
   Public Property IsAngular() As Boolean
      Get
         Return mIsAngular
      End Get
      Set(value As Boolean)
         mIsAngular = value
      End Set
   End Property


   ''' <summary>
   ''' The edit is parsed with ValX and rewritten in the current units. If parsing or formatting
   ''' throws, the edit stays as typed; status is not checked.
   ''' </summary>
   Private Sub ConvertEditedValueToCurrentUOM()

      Try
         Dim dblval As Double
         Dim status As Boolean = False
         If editedvalue IsNot Nothing Then
            Try
               dblval = Toolbox.Commons4.ValX(editedvalue, status)
               editedvalue = dgvAttributesSpreadsheet.ValueToString(dblval, Me.Imperial)
            Catch
            End Try
         End If

      Catch
         Throw
      End Try
   End Sub


   Private Sub New(clonefrom As AttData_Ex_Double, newparent As BrefData)
      MyBase.New(clonefrom, newparent)
      mDoubleValue = clonefrom.mDoubleValue
      mImperial = clonefrom.mImperial
   End Sub


   Friend Overrides Function CloneWithParent(newparent As BrefData) As AttData
      Return New AttData_Ex_Double(Me, newparent)
   End Function


   ''' <summary>
   ''' Setting Me.Imperial already formats mValue; the next line formats it again with the same
   ''' argument, giving the same text.
   ''' </summary>
   Public Sub New(brefD As BrefData, Value As Double, ColumnHeaderAsTag As String, Optional Imperial As Boolean? = Nothing)
      MyBase.New(brefD)
      mDoubleValue = Value
      Me.Imperial = Imperial
      mValue = dgvAttributesSpreadsheet.ValueToString(mDoubleValue, Imperial)
      tag = ColumnHeaderAsTag
      tagsuffix = StringTable.LookupString3()
      AllowedValues = New List(Of Object)
   End Sub

#Region "to apply changes to DB"
   ''' <summary>
   ''' Parses the edited text, or the stored text when there is no edit, into mDoubleValue and
   ''' reformats it. Unlike the base version, mtextCode is left untouched.
   ''' </summary>
   Public Overrides Sub ChangeApplied()
      Dim status As Boolean = False
      mDoubleValue = Toolbox.Commons4.ValX(Value, status)
      mValue = dgvAttributesSpreadsheet.ValueToString(mDoubleValue, Me.Imperial)
      editedvalue = Nothing
   End Sub
#End Region

   ''' <summary>
   ''' textcode is ignored. Text equal to the stored value cancels the edit. A new, different edit
   ''' is reformatted to the current units and pushed back into the bound cell.
   ''' </summary>
   Public Overrides Sub SetValue(value As String, textcode As String)
      If value Is Nothing Then
         editedvalue = Nothing
         Exit Sub
      End If
      If mValue = value Then
         editedvalue = Nothing
      Else ' allow comparison with mtext or formatted value
         If editedvalue <> value Then
            editedvalue = value
            ConvertEditedValueToCurrentUOM()
            If mCell IsNot Nothing Then mCell.Value = editedvalue
         End If
      End If
   End Sub

#Region "to apply changes to DB"
   ''' <summary>
   ''' ChangeApplied runs first so mDoubleValue holds the new number before it is used. abref2 must
   ''' be supplied, since it is dereferenced unconditionally.
   ''' </summary>
   Public Overrides Sub Apply(att2 As AttData, mDwg As AcadDrawing, unlockL As UnlockLayer, Optional abref2 As AcadBlockReference = Nothing)
      ChangeApplied()
      '---act on the blockreference---
      unlockL.Unlock(abref2.BlockReference, mDwg.Transaction)
      abref2.BlockReference.UpgradeOpen()
      Dim pt As Point3d = abref2.BlockReference.Position
      ' The case is chosen by att2.tag: three tags each replace one coordinate of the position,
      ' and any other tag is sent as a dynamic property named from this entry's tag.
      Select Case att2.tag
         Case StringTable.LookupString99()
            pt = New Point3d(Me.mDoubleValue, pt.Y, pt.Z)
            moveBref(abref2, pt)
         Case StringTable.LookupString98()
            pt = New Point3d(pt.X, Me.mDoubleValue, pt.Z)
            moveBref(abref2, pt)
         Case StringTable.LookupString97()
            pt = New Point3d(pt.X, pt.Y, Me.mDoubleValue)
            moveBref(abref2, pt)
         Case Else
            abref2.GetDynProp(BrefData.TagFromDynamicProp(tag), mDoubleValue)
      End Select

   End Sub
#End Region


   ''' <summary>
   ''' Moves the reference with a displacement from its current position to newPos, rather than by
   ''' assigning Position.
   ''' </summary>
   Private Sub moveBref(ByVal calloutRef As AcadBlockReference,
                        ByVal newPos As Point3d)

      Dim mVector = calloutRef.BlockReference.Position.GetVectorTo(newPos)

      Dim theT As Matrix3d = Matrix3d.Displacement(mVector)
      calloutRef.BlockReference.TransformBy(theT)

   End Sub

End Class
End Namespace
