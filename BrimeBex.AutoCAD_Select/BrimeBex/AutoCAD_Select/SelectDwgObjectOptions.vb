Namespace BrimeBex.AutoCAD_Select
	''' <summary>
	''' Options for SelectDwgObject function.
	''' </summary>
	Public Structure SelectDwgObjectOptions
		''' <summary>
		''' The folder that holds the dwg file.
		''' </summary>
		Dim FolderPath As String
		''' <summary>
		''' The name of the type of object.
		''' </summary>
		Dim ObjectTypeName As String
		''' <summary>
		''' The wildcard of the name of the object.
		''' </summary>
		Dim ObjectNameWildCard As String
		''' <summary>
		''' True if you want to select multiple objects.
		''' </summary>
		Dim MultiSelect As Boolean
		''' <summary>
		''' If True then the search will not include sub folders.
		''' </summary>
		Dim NoSubFolder As Boolean
		''' <summary>
		''' If True then there would be error message when there is no qualified item.
		''' </summary>
		Dim NoEmptyFolder As Boolean
		''' <summary>
		''' True if the selection of dwg file would be opened.
		''' </summary>
		Dim OpenDrawingLater As Boolean
		''' <summary>
		''' True if users are not allowed to browse other folder other than the given folder.
		''' </summary>
		Dim NoBrowseOtherFolder As Boolean
		''' <summary>
		''' True if users can not type in wildcard in textbox.
		''' </summary>
		Dim NoEditWildcard As Boolean
		''' <summary>
		''' True if list only show unique name.
		''' </summary>
		Dim NoDuplication As Boolean
		''' <summary>
		''' The image key for the dialog box.
		''' </summary>
		Dim ObjectImageKey As String
	End Structure
End Namespace
