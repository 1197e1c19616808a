''' <summary>
''' Holds settings as public fields with no logic, defaults or validation, so callers fill and read
''' them directly.
''' </summary>
Public Class clsRunData
  ''' <summary>
  ''' Never created here, so it stays Nothing until a caller assigns a list.
  ''' </summary>
  Public FilesAndFolders As List(Of String)
  Public PageSetupDrawing As String
  Public PageSetup As String
  Public AltPlotter As String
  Public AltPlotStyle As String
  Public AltPaperSize As String
  Public FilenameFormula As String
  Public OutputFolder As String
  ''' <summary>
  ''' Like the other Boolean fields, this starts as False until set.
  ''' </summary>
  Public createSubSetFolder As Boolean
  Public mergePDF As Boolean
  Public op1PDF As Boolean
  Public op1PDFName As String
  Public groupSheetUnderSheetSet As Boolean
  Public groupSheetUnderSubSet As Boolean
  Public groupLayoutUnderFolder As Boolean
  Public TitleBlockName As String
  Public PlotTitleBlocks As Boolean
  Public PreviousLog As String
  Public PlotInBackGround As Boolean
  Public plotStamp As Boolean
  Public lispfilepath As String
  Public treeviewFileList As String
  ''' <summary>
  ''' Stays Nothing until a caller assigns a clsRun.
  ''' </summary>
  Public Run As clsRun
  
End Class
