' Dialog that asks for an IP address and a port. It marks a bad entry with a red background when
' its field loses focus, and it will not close with a positive result until both fields pass. The
' two validity flags hold the outcome of the last check. The Closing handler runs a check again
' only while its flag is still False. Button captions come from the shared language object, and OK
' or Cancel set DialogResult when the window is shown modally or just close it otherwise.
Imports System.ComponentModel
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports DevExpress.Xpf.Core
Imports Alrevo.Tools.Web

Namespace Alrevo
Partial Public Class frmConnect
    ''' <summary>
    ''' Set only by ValidateIP; it becomes True for empty text or for text that parses as an
    ''' IPAddress.
    ''' </summary>
    Private IPValid As Boolean = False
    Private PortValid As Boolean = False

    Private Sub frmConnect_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim lng As Language = Common.lngDLL

        btnOK.Content = lng.LoadText(4559)
        btnCancel.Content = lng.LoadText(20047)

        lng = Nothing
    End Sub
    Private Sub frmConnect_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Only an accepting close is validated; Cancel, the title-bar close and non-modal closes
        ' leave DialogResult other than True and skip these checks.
        If Me.DialogResult = True Then
            If Me.IPValid = False Then Me.ValidateIP()
            If Me.IPValid = False Then
                MessageBox.Show("No valid IP address.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                ' Cancelling the close keeps the dialog open so the entry can be corrected.
                e.Cancel = True
                Exit Sub
            End If

            If Me.PortValid = False Then Me.ValidatePort()
            If Me.PortValid = False Then
                MessageBox.Show("No valid Port.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                e.Cancel = True
                Exit Sub
            End If
        End If
    End Sub

    Private Sub ValidateIP()
        Dim Result As New Net.IPAddress(0)
        ' Empty text counts as valid and is not parsed; text such as "abc" fails the parse and
        ' turns the box red.
        If Me.txtIP.Text.Length > 0 AndAlso Not Net.IPAddress.TryParse(Me.txtIP.Text, Result) Then
            Me.txtIP.Background = New SolidColorBrush(Colors.Red)
            Me.IPValid = False
            Exit Sub
        End If

        Me.txtIP.ClearValue(Control.BackgroundProperty)
        If Me.txtIP.Text <> "" Then Me.txtIP.Text = Result.ToString
        Me.IPValid = True
    End Sub
    Private Sub txtIP_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtIP.LostFocus
        Me.ValidateIP()
    End Sub

    Private Sub ValidatePort()
        ' Only numeric form is checked, and empty text is allowed; "8080" passes while "80a" turns
        ' the box red.
        If Me.txtPort.Text.Length > 0 AndAlso Not IsNumeric(Me.txtPort.Text) Then
            Me.txtPort.Background = New SolidColorBrush(Colors.Red)
            Me.PortValid = False
            Exit Sub
        End If

        Me.txtPort.ClearValue(Control.BackgroundProperty)
        Me.PortValid = True
    End Sub
    Private Sub txtPort_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtPort.LostFocus
        Me.ValidatePort()
    End Sub

    Private Sub lnkInfo_Click(sender As Object, e As RoutedEventArgs) Handles lnkInfo.Click
        OpenWebsite(GetRedirectURL(132))
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' Under ShowDialog the thread is modal, and setting DialogResult closes the window; after
        ' a plain Show, setting it would throw, so Close is used instead.
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal = True Then
            Me.DialogResult = True
        Else
            Me.Close()
        End If
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal = True Then
            ' A False result makes the Closing handler skip both validations.
            Me.DialogResult = False
        Else
            Me.Close()
        End If
    End Sub
End Class
End Namespace
