' Lets the user enter or check a registration name and code, or turn an older-version code into a
' current one through Tools.Reg. On load it reads the stored code and uses its prefix to choose
' which tab to fill. Typing on the first tab re-checks name and code and updates a tick icon. The
' Update button sends the old code, plus an email address if the server asked for one, and the
' returned status decides which controls are shown. A settings counter limits repeated failed
' attempts.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Alrevo
Public Class frmReg
    ''' <summary>
    ''' Loaded once from resources in frmReg_Loaded and reused by the update results, so the
    ''' handlers must not run before Loaded.
    ''' </summary>
    Private ImgValid As ImageSource
    Private ImgInvalid As ImageSource
    Private Sub frmReg_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim ActCode As String
        Translate()
        ImgValid = Tools.SystemTools.GetImageFromResource("Logbook/Images/Table/Apply16x16.png")
        ImgInvalid = Tools.SystemTools.GetImageFromResource("Logbook/Images/Ribbon/Remove16x16.png")
        ' The prefix picks the tab. "DL6.0…" fills the first tab, "DL5.0…" goes to the update tab,
        ' and anything else, including an empty string, is treated as a new registration.
        ActCode = Tools.Reg.GetRegCode
        If ActCode.StartsWith("DL6.0") Then
            ' Setting these texts raises txtNameCode_TextChanged, so a stored valid code shows its
            ' tick right away.
            txtName1.Text = Tools.Reg.GetRegName
            txtCode1.Text = ActCode
        ElseIf ActCode.StartsWith("DL5.0") Then
            tabCtrl.SelectedIndex = 1
            ' This raises txtCode2_TextChanged, which enables Update because the prefix matches.
            txtCode2.Text = ActCode
        Else
            'Neue Registrierung
            txtName1.Focus()
        End If

    End Sub

    'All labels, button contents, etc. from language file
    Private Sub Translate()
        With Common.lngDLL
            lblMessage1.Text = .LoadText(6100)    'Pleaes insert your name and the registration code you received from us.
            Me.Title = .LoadText(6101)            'Register Dive Log
            btnOK.Content = .LoadText(4559)       'OK
            btnCancel.Content = .LoadText(20047)  'Cancel
            lblName1.Text = .LoadText(6103) & ":" 'Name
            tabCode60.Header = .LoadText(6104)    'Code 6.0
            btnUpdate.Content = .LoadText(16003)  'Update
            lnkInfo.Text = .LoadText(6106)        'More Information
            lblMessage2.Text = .LoadText(6107)    'You have a code of older version. Enter the code and press Update to get a code for version 6.
            tabCode50.Header = .LoadText(6108)    'Code 5.0
            lblCode1.Text = .LoadText(6109) & ":" 'Code
        End With
    End Sub

    Private Sub txtNameCode_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtName1.TextChanged, txtCode1.TextChanged
        ' Clearing both boxes removes the icon without calling CheckCode60. An invalid pair also
        ' shows no icon, so ImgInvalid is never used on this tab.
        If txtName1.Text = "" AndAlso txtCode1.Text = "" Then
            imgCode1.Source = Nothing
            Return
        End If

        If Not Tools.Reg.CheckCode60(txtName1.Text, txtCode1.Text) Then
            'Code invalid
            imgCode1.Source = Nothing
        Else
            'Code Valid
            imgCode1.Source = ImgValid
        End If
    End Sub

    ''' <summary>
    ''' Any edit to the old code resets every result control from a previous Update, so stale
    ''' payment links or email prompts never stay on screen.
    ''' </summary>
    Private Sub txtCode2_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtCode2.TextChanged
        'Code für Version 6 eingeben
        imgCode2.Source = Nothing
        lblStatus2.Text = ""
        btnUpdate.Visibility = Visibility.Visible
        btnPayPal.Visibility = Visibility.Hidden
        btnShareIt.Visibility = Visibility.Hidden
        lblPrice.Visibility = Visibility.Hidden
        grdEmail.Visibility = Visibility.Hidden
        ' Clearing the email raises txtEmail_TextChanged while the grid is hidden, which enables
        ' Update. The prefix check below runs afterwards and has the final say, so it must stay
        ' last.
        txtEmail.Text = ""
        If txtCode2.Text.StartsWith("DL5.0") Then
            'Bearbeitung starten -> Enabled with code 5
            btnUpdate.IsEnabled = True
        Else
            'Disable Button if not code 5
            btnUpdate.IsEnabled = False
        End If
    End Sub

    Private Sub txtEmail_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtEmail.TextChanged
        'Update enabled if email is entered
        If grdEmail.Visibility = Visibility.Visible AndAlso txtEmail.Text = "" Then
            btnUpdate.IsEnabled = False
        Else
            btnUpdate.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Makes Enter press Update instead of OK while the focus is in the old-code or email box. The
    ''' LostFocus handler below gives the default back to OK.
    ''' </summary>
    Private Sub txtCode2_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtCode2.GotFocus, txtEmail.GotFocus
        btnOK.IsDefault = False
        btnUpdate.IsDefault = True 'Enter startet Update
    End Sub

    Private Sub txtCode2_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtCode2.LostFocus, txtEmail.LostFocus
        btnOK.IsDefault = True
        btnUpdate.IsDefault = False
    End Sub

    Private Sub lnkInfo_Click(sender As Object, e As RoutedEventArgs) Handles lnkInfo.Click
        ' The redirect id passed to GetRedirectURL depends only on whether the interface language
        ' is English.
        If Common.lngDLL.SelectedLanguage = Global.Alrevo.Language.eLanguages.English Then
            Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(159))
        Else
            Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(160))
        End If
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As RoutedEventArgs) Handles btnUpdate.Click
        'Starte Prüfung und Update des Codes
        Dim Res As Tools.Reg.UpdateResult
        Dim Retry As Integer
        ' Stops at ten counted failures before any request is made. For example, a stored count of
        ' 9 plus one counted failure saves 10, and the next click shows this message and returns.
        If CInt(Settings.GetString("Update", "CheckCnt", "0")) >= 10 Then
            Dim sMsg As String = "Too many retries, please contact support."
            MessageBox.Show(sMsg, "Update", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' UpdateFrom50 runs on the UI thread, so the wait cursor shows while the window is
        ' blocked. Setting it to Nothing afterwards restores the inherited cursor.
        Cursor = Input.Cursors.Wait
        If grdEmail.Visibility = Visibility.Visible AndAlso txtEmail.Text <> "" Then
            ' The address sent is the typed text with the selected cmbEmail item appended, and
            ' that item comes from Res.Emails in the 777 branch.
            Res = Tools.Reg.UpdateFrom50(txtCode2.Text, txtEmail.Text & cmbEmail.SelectedItem)
        Else
            Res = Tools.Reg.UpdateFrom50(txtCode2.Text, "")
        End If
        Cursor = Nothing
        ' Res.Status picks the next UI state. 888 shows the payment buttons and price, 777 asks
        ' for an email, 999 stores the new registration, and any other value is an error.
        Select Case Res.Status
            Case 888
                'Update successful and pay for new code
                lblStatus2.Text = Res.Message
                lblStatus2.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromRgb(4, 147, 30))
                imgCode2.Source = ImgValid
                btnUpdate.Visibility = Visibility.Hidden
                ' The payment URLs are kept in the buttons' Tag so the MouseUp handlers can open
                ' them later. Each button is shown only if its flag is set.
                btnPayPal.Tag = Res.PayPalUrl
                btnShareIt.Tag = Res.ShareItUrl
                If Res.PayPal Then btnPayPal.Visibility = Visibility.Visible
                If Res.ShareIt Then btnShareIt.Visibility = Visibility.Visible
                ' The price is formatted with two decimals followed by a euro sign.
                lblPrice.Text = Res.Price.ToString("0.00 €")
                lblPrice.Visibility = Visibility.Visible
                grdEmail.Visibility = Visibility.Hidden

            Case 777
                'Update successful but email must be entered
                lblStatus2.Text = Res.Message
                lblStatus2.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromRgb(4, 147, 30))
                imgCode2.Source = ImgValid
                ' Clearing txtEmail only raises TextChanged if it had text, so the button is
                ' disabled here explicitly. The email handler enables it again once an address is
                ' typed.
                btnUpdate.IsEnabled = False '25.10.2019
                btnUpdate.Visibility = Visibility.Visible
                btnPayPal.Visibility = Visibility.Hidden
                btnShareIt.Visibility = Visibility.Hidden
                lblPrice.Visibility = Visibility.Hidden
                cmbEmail.ItemsSource = Res.Emails
                cmbEmail.SelectedIndex = 0
                grdEmail.Visibility = Visibility.Visible
                txtEmail.Text = ""

            Case 999
                'Update successful and already paid - final result
                txtName1.Text = Res.Regname
                txtCode1.Text = Res.Code60
                ' The new name and code are saved at once, before OK is pressed. The text
                ' assignments above also run the validity check on the first tab.
                Tools.Reg.SetRegistration(Res.Regname, Res.Code60)
                lblStatus1.Text = Res.Message
                lblStatus2.Text = Res.Message

                lblStatus1.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromRgb(4, 147, 30))
                lblStatus2.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromRgb(4, 147, 30))
                imgCode2.Source = ImgValid
                btnUpdate.Visibility = Visibility.Visible
                btnPayPal.Visibility = Visibility.Hidden
                btnShareIt.Visibility = Visibility.Hidden
                lblPrice.Visibility = Visibility.Hidden
                grdEmail.Visibility = Visibility.Hidden
                tabCtrl.SelectedIndex = 0

            Case Else
                'Error occurred during update
                lblStatus2.Text = Res.Message
                lblStatus2.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromRgb(199, 0, 0))
                imgCode2.Source = ImgInvalid
                btnUpdate.Visibility = Visibility.Visible
                btnPayPal.Visibility = Visibility.Hidden
                btnShareIt.Visibility = Visibility.Hidden
                lblPrice.Visibility = Visibility.Hidden
                grdEmail.Visibility = Visibility.Hidden
                ' Only statuses 1, 2 and 3 count toward the retry limit, and other error statuses
                ' leave the counter unchanged.
                If Res.Status = 1 OrElse Res.Status = 2 OrElse Res.Status = 3 Then
                    Retry = CInt(Settings.GetString("Update", "CheckCnt", "0"))
                    Settings.SaveString("Update", "CheckCnt", CStr(Retry + 1))
                End If
        End Select
    End Sub

    Private Sub btnPayPal_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles btnPayPal.MouseUp
        Tools.Web.OpenWebsite(CStr(btnPayPal.Tag))
    End Sub

    Private Sub btnShareIt_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles btnShareIt.MouseUp
        Tools.Web.OpenWebsite(CStr(btnShareIt.Tag))
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' Stores whatever name and code are currently in the first tab's boxes.
        Tools.Reg.SetRegistration(txtName1.Text, txtCode1.Text)
        ' DialogResult can only be set on a window opened with ShowDialog, where setting it also
        ' closes the window. A non-modal window is closed directly instead.
        If Interop.ComponentDispatcher.IsThreadModal Then
            DialogResult = True
        Else
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        If Interop.ComponentDispatcher.IsThreadModal Then
            DialogResult = False
        Else
            Me.Close()
        End If
    End Sub

End Class
End Namespace
