' Dialog that shows a list of choices with OK and Cancel captions taken from the shared language
' object. Double-clicking a selected list entry works like pressing OK. Both buttons set
' DialogResult when the window is shown modally and otherwise just close it.
Imports System.Windows
Imports DevExpress.Xpf.Core

Namespace Alrevo
Partial Public Class frmIPSelection
    Private Sub frmIPSelection_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim lng As Language = Common.lngDLL

        btnOK.Content = lng.LoadText(4559)
        btnCancel.Content = lng.LoadText(20047)

        lng = Nothing
    End Sub

    Private Sub ListView1_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles ListView1.MouseDoubleClick
        ' A double-click with nothing selected is ignored, so a double-click never accepts the
        ' dialog without a selection.
        If (ListView1.SelectedItem IsNot Nothing) Then
            btnOK_Click(ListView1, Nothing)
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal = True Then
            Me.DialogResult = True
        Else
            Me.Close()
        End If
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal = True Then
            Me.DialogResult = False
        Else
            Me.Close()
        End If
    End Sub
End Class
End Namespace
