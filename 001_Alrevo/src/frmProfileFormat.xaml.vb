' Localizes a dialog with five numbered profile check boxes in two groups, then closes it from OK
' or Cancel. All captions come from the shared Common.lngDLL when the window loads.
Imports System.Windows

Namespace Alrevo
Public Class frmProfileFormat
    Private Sub frmProfileFormat_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim lngDLL As Language = Common.lngDLL

        GroupBox1.Header = lngDLL.LoadText(12005)
        GroupBox2.Header = lngDLL.LoadText(18245)

        ' Each box shares one looked-up caption, with its number appended to tell them apart.
        chkProfile1.Content = lngDLL.LoadText(18004) & " 1"    ' Profile
        chkProfile2.Content = lngDLL.LoadText(18004) & " 2"
        chkProfile3.Content = lngDLL.LoadText(18004) & " 3"
        chkProfile4.Content = lngDLL.LoadText(18004) & " 4"
        chkProfile5.Content = lngDLL.LoadText(18004) & " 5"
        btnOK.Content = lngDLL.LoadText(7065)         ' OK
        btnCancel.Content = lngDLL.LoadText(7066)     ' Cancel

        ' Only this local reference is cleared; the shared Common.lngDLL stays in use.
        lngDLL = Nothing
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' DialogResult may be set only inside a ShowDialog loop, where it also closes the window,
        ' so a modeless window is closed directly instead.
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
