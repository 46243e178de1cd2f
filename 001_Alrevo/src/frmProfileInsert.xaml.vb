' Dialog with a unit chooser offering Minutes or Rows, defaulting to Minutes, plus localized OK
' and Cancel buttons whose handlers end the dialog.
Imports System.Windows

Namespace Alrevo
Public Class frmProfileInsert
    Private Sub frmProfileInsert_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Clearing first keeps the two entries from doubling if Loaded fires more than once.
        cmbUnit.Items.Clear()
        cmbUnit.Items.Add("Minutes")
        cmbUnit.Items.Add("Rows")
        cmbUnit.SelectedIndex = 0

        Dim lngDLL As Language = Common.lngDLL

        btnOK.Content = lngDLL.LoadText(4559)
        btnCancel.Content = lngDLL.LoadText(20047)

        lngDLL = Nothing
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' DialogResult is set only inside a ShowDialog loop, where it also closes the window;
        ' otherwise Close is called.
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
            Me.DialogResult = True
        Else
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
            Me.DialogResult = False
        Else
            Me.Close()
        End If
    End Sub
End Class
End Namespace
