' Prints a string in 11-point Calibri inside the page's margin rectangle. HasMorePages is never
' set, so text that does not fit is not carried onto another page.
Imports System.Drawing
Imports System.Drawing.Printing

Namespace Alrevo.Printing
Public Class PrintText
    Inherits Printing.PrintObjectBase

    Private Txt As String

    Sub New(TextToPrint As String)
        MyBase.New
        Txt = TextToPrint
    End Sub

    Private Sub PD_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PD.PrintPage
        Using PrintFont As New Font("Calibri", 11)
            e.Graphics.DrawString(Txt, PrintFont, Brushes.Black, e.MarginBounds)
        End Using
    End Sub
End Class
End Namespace
