''' <summary>
''' Supplies the fixed texts that DrawingSelectionForm uses for its caption, wildcard label and
''' folder status. An ObjectTypeName equal to SelectForm_DefaultName_AllObjects gets the all-objects
''' caption and hides wildcard editing. The Shown handler also skips the first folder scan when
''' FolderPath equals that name.
''' </summary>
Friend Module Controls_Text
    Public ReadOnly Property SelectForm_DefaultName_AllObjects As String = "" ' "all objects" type that callers put in ObjectTypeName (twin's ReadString5, 004 Commons.vb:28; tested as "" at 004 DrawingSelectForm.vb:35,94)
    Public ReadOnly Property SelectForm_Caption_AllObjects As String = "SelectForm_Caption_AllObjects"
    Public ReadOnly Property SelectForm_Caption_Prefix As String = "SelectForm_Caption_Prefix"
    Public ReadOnly Property SelectForm_WildcardLabel_Prefix As String = "SelectForm_WildcardLabel_Prefix"
    Public ReadOnly Property SelectForm_WildcardLabel_Suffix As String = "SelectForm_WildcardLabel_Suffix"
    Public ReadOnly Property SelectForm_Caption_MultiSelect_Suffix As String = "SelectForm_Caption_MultiSelect_Suffix"
    Public ReadOnly Property SelectForm_Status_FolderNotExist As String = "SelectForm_Status_FolderNotExist"
End Module
