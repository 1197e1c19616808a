' Stand-in for the CAD host's API (not the real program): the editor (command-line output).
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.EditorInput

    Public NotInheritable Class Editor

        Friend Sub New()
        End Sub

        ''' <summary>Writes to the text window (the console's standard output); with parameters the message is a format string.</summary>
        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            If parameter IsNot Nothing AndAlso parameter.Length > 0 Then message = String.Format(message, parameter)
            ApplicationServices.Core.Application.WriteText(message)
        End Sub

        ''' <summary>The console shows no view to change.</summary>
        Public Sub SetCurrentView(value As ViewTableRecord)
        End Sub

    End Class

    ''' <summary>Only named in an import alias.</summary>
    Public Class PromptSelectionOptions
    End Class

End Namespace
