' Dialog for a factor and an offset that loads its captions from the language resource, fills in
' defaults and closes through OK or Cancel.
Imports System.Windows
Imports System.Windows.Controls

Namespace Alrevo
Public Class frmProfileAdjust

    Private Sub frmProfileAdjust_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        With Common.lngDLL
            Me.Title = .LoadText(18340)
            Me.lblDescription.Text = .LoadText(18341)
            Me.lblFactor.Text = .LoadText(18342)
            Me.lblOffset.Text = .LoadText(18343)
            Me.btnOK.Content = .LoadText(7065)
            Me.btnCancel.Content = .LoadText(7066)
        End With ' Language


        ' ToString uses the current culture, so the decimal separator may be a comma.
        Me.txtFactor.Text = 1.0.ToString("0.0")
        Me.txtOffset.Text = 0.0.ToString("0.0")   ' One decimal behind the point

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        ' DialogResult may only be set on a window opened with ShowDialog, and setting it closes
        ' the window, so a non-modal window is closed directly.
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal = True Then
            Me.DialogResult = True
        Else
            Me.Close()
        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        ' False reports cancellation to the ShowDialog caller.
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal = True Then
            Me.DialogResult = False
        Else
            Me.Close()
        End If

    End Sub

End Class
End Namespace
