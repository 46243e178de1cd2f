' A WPF dialog lets the user sign in to Facebook, write a message, pick photos and post a
' generated preview image. A Sync.Facebook instance does the service work and raises ShowLogin,
' ShowError and MessageSent, which this window handles. Login runs in a separate browser window,
' and its navigation event passes the redirect URI back to ParseLoginURL. The caller sets Photos
' and Profiles; Photos is bound to the list once, on load, while Profiles is read on each preview
' refresh. RefreshStatus switches between the login panel and the user panel, and sending is
' enabled only while logged in.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation

Namespace Alrevo
Public Class FacebookForm

#Region "Variables"

    ''' <summary>
    ''' A new browser window is created on each ShowBrowser call, replacing this reference, so
    ''' BrowserNavigated is handled only for the newest window.
    ''' </summary>
    Private WithEvents WebBrowser As frmBrowser

    Private WithEvents clsFacebook As Sync.Facebook

    Public Property Profiles As List(Of Controls.Profile)
    Public Property Photos As ObjectModel.ObservableCollection(Of Logbook.Photo)

#End Region

#Region "Form"

    Private Sub frmFacebook_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Tools.WindowCustomizer.SetCanMaximize(Me, False)
        Tools.WindowCustomizer.SetCanMinimize(Me, False)

        'Init FB Object
        clsFacebook = New Sync.Facebook

        'Translate
        Me.Translate()

        'First time refresh
        Me.RefreshStatus()
        ' The preview is built here before the list has its ItemsSource, so the first preview
        ' always uses an empty photo list.
        Me.RefreshPreview()

        'List of Photos
        lstPhotos.ItemsSource = Photos
    End Sub

    Private Sub Translate()
        With Common.lngDLL
            Me.Title = .LoadText(18313)
            lblMessage.Text = .LoadText(18314)
            lblPreview.Text = .LoadText(7010) & ":"
            lblPhotos.Text = .LoadText(18242)
            btnCancel.Content = .LoadText(20047)
            btnSend.Content = .LoadText(18315)
            lnkLogout.Text = .LoadText(18316)
            lblLogin.Text = .LoadText(18317)
        End With
    End Sub

    Private Sub ShowBrowser()
        WebBrowser = New frmBrowser
        With WebBrowser
            .Title = "Facebook"
            .Icon = Me.Icon
            .Owner = Me
            ' ShowDialog blocks until the browser closes, which BrowserNavigated does after the
            ' login success page.
            .WebBrowser.Navigate(clsFacebook.GetLoginURL())
            .ShowDialog()
        End With
    End Sub

    Private Sub RefreshStatus()
        If clsFacebook.LoggedIn Then
            'Change Navigation
            lblName.Text = clsFacebook.UserName
            imgUser.Source = clsFacebook.UserImage
            txtMessage.IsEnabled = True
            txtMessage.Focus()
            btnSend.IsEnabled = True

            'Hide login panel
            LoginBackground.Visibility = Visibility.Collapsed
            panLogin.Visibility = Visibility.Collapsed

            'Show user panel
            stkUser.Visibility = Visibility.Visible
            lnkLogout.Visibility = Visibility.Visible
        Else
            'Show login panel
            LoginBackground.Visibility = Visibility.Visible
            panLogin.Visibility = Visibility.Visible

            'Hide user panel
            stkUser.Visibility = Visibility.Collapsed
            lnkLogout.Visibility = Visibility.Collapsed

            'Disable Navigation
            txtMessage.IsEnabled = False
            btnSend.IsEnabled = False
        End If
    End Sub

    Private Sub RefreshPreview()
        Dim lstStrPhotos As New List(Of String)
        ' Only the paths of the currently selected photos reach GetPreview; with no selection, an
        ' empty list is passed.
        For Each Photo As Logbook.Photo In lstPhotos.SelectedItems
            lstStrPhotos.Add(Photo.Path)
        Next

        imgPreview.Source = clsFacebook.GetPreview(Profiles, lstStrPhotos)
    End Sub

#End Region

#Region "Facebook"

    Private Sub clsFacebook_ShowLogin() Handles clsFacebook.ShowLogin
        'Show Facebook Login
        Me.ShowBrowser()
    End Sub

    Private Sub clsFacebook_ShowError(Message As String) Handles clsFacebook.ShowError
        MessageBox.Show(Message, "Facebook Error", MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Private Sub clsFacebook_MessageSent() Handles clsFacebook.MessageSent
        ' IsThreadModal is true when the window was opened with ShowDialog; DialogResult can be
        ' set only on a modal window, so a modeless window is closed directly instead.
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
            Me.DialogResult = True
        Else
            Me.Close()
        End If
    End Sub

#End Region

#Region "Events"

    Private Sub btnLogin_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles btnLogin.MouseLeftButtonUp
        Me.ShowBrowser()
    End Sub

    Private Sub lnkLogout_Click(sender As Object, e As RoutedEventArgs) Handles lnkLogout.Click
        clsFacebook.Logout()

        'Empty Data
        txtMessage.Text = ""
        ' Clearing the selection raises SelectionChanged, which rebuilds the preview without
        ' photos.
        lstPhotos.SelectedItems.Clear()

        'Refresh
        Me.RefreshStatus()
    End Sub

    Private Sub stkUser_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles stkUser.MouseEnter
        ' This is a hover highlight that MouseLeave resets to transparent.
        stkUser.Background = New Media.SolidColorBrush(Media.Color.FromRgb(53, 80, 137))
    End Sub

    Private Sub stkUser_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles stkUser.MouseLeave
        stkUser.Background = Media.Brushes.Transparent
    End Sub

    Private Sub stkUser_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles stkUser.MouseLeftButtonUp
        Tools.Web.OpenWebsite(clsFacebook.UserTimeline)
    End Sub

    Private Sub btnSend_Click(sender As Object, e As RoutedEventArgs) Handles btnSend.Click
        'Disable the buttons and set it to a wait cursor
        Me.Cursor = Input.Cursors.Wait
        txtMessage.IsEnabled = False
        btnSend.IsEnabled = False

        'Post the Message
        clsFacebook.PostMessage(txtMessage.Text, imgPreview.Source)

        'Enable the buttons and set it back to normal
        txtMessage.IsEnabled = True
        btnSend.IsEnabled = True
        ' Setting Nothing restores the default cursor.
        Me.Cursor = Nothing
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
            Me.DialogResult = False
        Else
            Me.Close()
        End If
    End Sub

    Private Sub lstPhotos_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstPhotos.SelectionChanged
        Me.RefreshPreview()
    End Sub

    Private Sub WebBrowser_BrowserNavigated(e As NavigationEventArgs) Handles WebBrowser.BrowserNavigated
        ' Only the login success redirect is handled; every other page, such as the login form
        ' itself, leaves the browser open.
        If e.Uri.AbsoluteUri.StartsWith("https://www.facebook.com/connect/login_success.html") Then
            'Get the data from the response and close the browser
            If clsFacebook.ParseLoginURL(e.Uri) Then Me.RefreshStatus()
            WebBrowser.Close()
        End If
    End Sub

#End Region

End Class
End Namespace
