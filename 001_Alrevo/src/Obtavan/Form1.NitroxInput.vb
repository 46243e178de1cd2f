' Restricts three Nitrox text boxes to numeric typing and checks the first two when focus leaves.
' Each KeyPress handler lets through only digits, comma, period, Delete and Backspace. On leaving,
' txtNitrox1 is kept as typed but shown in red when outside 1.2 to 1.6, while txtNitrox2 is
' cleared when outside 21 to 100. The second and third boxes enable InputPanel1 when they gain
' focus.
Option Strict Off


Namespace Obtavan
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub txtNitrox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtNitrox1.KeyPress
        Select Case e.KeyChar

            ' Only the cases listed here leave e.Handled False, so the character reaches the box;
            ' comma and period both pass, so either decimal separator can be typed.
            Case "0"c To "9"c
                'ok
            Case ","c
                'ok
            Case "."c
                'ok
            Case ChrW(Keys.Delete)
                'ok
            Case ChrW(Keys.Back)
                'ok
            Case Else
                ' Setting Handled drops the keystroke, so letters and other symbols never enter
                ' the box.
                e.Handled = True
                Exit Sub
        End Select
    End Sub

    Private Sub txtNitrox1_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNitrox1.LostFocus

        Try
            Dim O2Max As Single = 1.6
            Dim O2Min As Single = 1.2
            ' The bounds are inclusive, so 1.4 or 1.6 keep the normal color and 1.7 turns red;
            ' text CSng cannot convert throws and goes to the Catch.
            If CSng(txtNitrox1.Text) > O2Max Or CSng(txtNitrox1.Text) < O2Min Then
                txtNitrox1.ForeColor = Color.Red
            Else
                txtNitrox1.ForeColor = SystemColors.WindowText
            End If
            If txtNitrox1.Text = "" Then
                txtNitrox1.ForeColor = SystemColors.WindowText
            End If
        Catch
            ' Empty text ends up here because CSng fails on it, and it keeps the normal color; any
            ' other text that is not a number is marked red.
            If txtNitrox1.Text = "" Then
                txtNitrox1.ForeColor = SystemColors.WindowText
            Else
                txtNitrox1.ForeColor = Color.Red
            End If
        End Try

    End Sub


    Private Sub txtNitrox2_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNitrox2.GotFocus
        ' Enables InputPanel1 each time this box gains focus.
        InputPanel1.Enabled = True
    End Sub

    Private Sub txtNitrox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtNitrox2.KeyPress
        Select Case e.KeyChar

            Case "0"c To "9"c
                'ok
            Case ","c
                'ok
            Case "."c
                'ok
            Case ChrW(Keys.Delete)
                'ok
            Case ChrW(Keys.Back)
                'ok
            Case Else
                e.Handled = True
                Exit Sub
        End Select
    End Sub

    Private Sub txtNitrox2_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNitrox2.LostFocus
        Try
            Dim O2Max As Single = 100
            Dim O2Min As Single = 21
            ' Here out-of-range or non-numeric text is cleared rather than colored, so 20 is wiped
            ' and 32 is kept.
            If CSng(txtNitrox2.Text) > O2Max Or CSng(txtNitrox2.Text) < O2Min Then
                txtNitrox2.Text = ""
            End If
        Catch
            txtNitrox2.Text = ""
        End Try
    End Sub

    Private Sub txtNitrox3_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNitrox3.GotFocus
        InputPanel1.Enabled = True
    End Sub

    Private Sub txtNitrox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtNitrox3.KeyPress
        Select Case e.KeyChar

            Case "0"c To "9"c
                'ok
            Case ","c
                'ok
            Case "."c
                'ok
            Case ChrW(Keys.Delete)
                'ok
            Case ChrW(Keys.Back)
                'ok
            Case Else
                e.Handled = True
                Exit Sub
        End Select
    End Sub


End Class
End Namespace
