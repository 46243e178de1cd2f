' Runs an input dialog: on load it sets a default information icon and focuses the text box, and
' both buttons end it.
Imports System.Windows
Imports System.Windows.Interop
Imports Alrevo.Tools

Public Class frmInputDialog
    Private Sub frmInputDialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Set icon if it is not set from outside
        If picIcon.Source Is Nothing Then
            picIcon.Source = SystemTools.GetSystemIcon(Drawing.SystemIcons.Information)
        End If

        'Activate TextBox
        If txtInput.Visibility = Visibility.Visible Then
            txtInput.Focus()
            ' Selecting preset text lets typing replace it.
            If txtInput.Text <> "" Then txtInput.SelectAll()
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' Setting DialogResult throws unless the window was opened with ShowDialog, so a modeless
        ' dialog is closed directly instead.
        If ComponentDispatcher.IsThreadModal Then DialogResult = True Else Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        If ComponentDispatcher.IsThreadModal Then DialogResult = False Else Close()
    End Sub
End Class
