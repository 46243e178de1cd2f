' A dialog that shows a QR image given through SetCode and can copy, save or print it. Button
' captions come from the localized text source, looked up by numeric id when the form loads. Each
' action checks for an image first, so it does nothing until SetCode has supplied one.
Imports System.Drawing
Imports Alrevo.Printing

Namespace Alrevo
Public Class frmQRCode
    ''' <summary>
    ''' Holds the description from SetCode, which is used as the caption when printing.
    ''' </summary>
    Private strDesc As String

    Private Sub frmQRCode_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        With Common.lngDLL
            btnCopy.Text = .LoadText(18096)
            btnSave.Text = .LoadText(4555)
            btnPrint.Text = .LoadText(2061)
            btnClose.Text = .LoadText(4560)
        End With
    End Sub

    Public Sub SetCode(ByVal QRCode As Image, ByVal Description As String)
        picQR.Image = QRCode
        strDesc = Description

        ' A description of "Room 4" gives the title "QR Code - Room 4".
        Me.Text = "QR Code - " & Description
    End Sub

    Private Sub btnCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy.Click
        If Not picQR.Image Is Nothing Then
            Clipboard.SetImage(picQR.Image)
        End If
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        If Not picQR.Image Is Nothing Then
            Tools.Graphic.SaveImage(picQR.Image, "QR-Code", 3)
        End If
    End Sub

    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        If Not picQR.Image Is Nothing Then
            Printing.Print.Image(picQR.Image, strDesc)
        End If
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class
End Namespace
