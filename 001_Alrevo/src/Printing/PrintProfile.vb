' Prints one page with the document name as a centred 14-point title at the top margin, and the
' profile drawn 60 units lower into a box as wide as the margin area.
Imports System.Drawing
Imports System.Drawing.Printing

Namespace Alrevo.Printing
Public Class PrintProfile
    Inherits Printing.PrintObjectBase
    Private clsProfile As Logbook.Profile

    Sub New(ByVal ProfileToPrint As Logbook.Profile)
        MyBase.New()
        clsProfile = ProfileToPrint
    End Sub

    Private Sub PD_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PD.PrintPage
        Dim r As Rectangle
        Dim f As Font
        Dim pi As PointF
        ' The height is the width divided by 1.6, so a 650-wide margin area gives a 650 by 406
        ' box.
        r = New Rectangle(e.MarginBounds.X, e.MarginBounds.Y + 60, e.MarginBounds.Width, e.MarginBounds.Width / 1.6)

        f = New Font(SystemFonts.MessageBoxFont.FontFamily, 14)
        ' Centres the title by subtracting half its measured width from the horizontal middle of
        ' the margin area.
        pi = New Point((e.MarginBounds.X + (e.MarginBounds.Width / 2)) _
                       - (e.Graphics.MeasureString(PD.DocumentName, f).Width / 2), _
                        e.MarginBounds.Y)

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawString(PD.DocumentName, f, Brushes.Black, pi)
        f.Dispose()
        clsProfile.DrawProfile(e.Graphics, r)

    End Sub
End Class
End Namespace
