' Fills an import-choice dialog with localized captions, inserting DiveCount into the header, and
' draws a grey separator line just above Panel1.
Namespace Alrevo
Public Class frmDilogsImport

    ''' <summary>
    ''' Must be set before the form is shown, because Load reads it into the header text.
    ''' </summary>
    Public DiveCount As Integer
    Private Sub frmDilogsImport_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim lngDLL As Language = Common.lngDLL
        Me.Text = lngDLL.LoadText(16028)
        lblHeader.Text = lngDLL.LoadText(21131, CStr(DiveCount))
        optMerge.Text = lngDLL.LoadText(20072)
        lblMessage.Text = lngDLL.LoadText(21132)
        optAdd.Text = lngDLL.LoadText(21133)
        btnOK.Text = lngDLL.LoadText(4559)
        btnCancel.Text = lngDLL.LoadText(20047)
        lngDLL = Nothing

    End Sub

    Private Sub frmDilogsImport_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Dim DrawColor As Color = Color.FromArgb(255, 223, 223, 223)
        Dim gra As Graphics = e.Graphics
        Using DrawPen As Pen = New Pen(DrawColor)
            ' The line sits one pixel above Panel1 and spans the full form width.
            gra.DrawLine(DrawPen, 0, Panel1.Location.Y - 1, Me.Width, Panel1.Location.Y - 1)
        End Using
    End Sub

End Class
End Namespace
