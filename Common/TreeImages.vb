Imports System.Drawing

Namespace DrawingSelect
''' <summary>Small drawn placeholder images for the drawing tree.</summary>
Public NotInheritable Class TreeImages
    ''' <summary>
    ''' Private, so the class is never instantiated; only its shared images are used.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each image is drawn once, on first use of the class, and every read returns that same
    ''' object.
    ''' </summary>
    Public Shared ReadOnly Property FolderImage As Image = Toolbox.Icons.Draw(
        Sub(g)
            g.FillRectangle(Brushes.Goldenrod, 1, 3, 6, 3)
            g.FillRectangle(Brushes.Goldenrod, 1, 5, 14, 9)
            g.DrawRectangle(Pens.DarkGoldenrod, 1, 5, 14, 9)
        End Sub)

    Public Shared ReadOnly Property FileImage As Image = Toolbox.Icons.Draw(
        Sub(g)
            g.FillRectangle(Brushes.White, 3, 1, 10, 14)
            g.DrawRectangle(Pens.Gray, 3, 1, 10, 14)
            ' y takes 4, 7 and 10, so three text lines are drawn.
            For y As Integer = 4 To 12 Step 3
                g.DrawLine(Pens.SteelBlue, 5, y, 11, y)
            Next
        End Sub)

    Public Shared ReadOnly Property PendingImage As Image = Toolbox.Icons.Draw(
        Sub(g)
            ' x takes 2, 7 and 12, so three dots are drawn.
            For x As Integer = 2 To 12 Step 5
                g.FillEllipse(Brushes.Gray, x, 7, 3, 3)
            Next
        End Sub)
End Class
End Namespace
