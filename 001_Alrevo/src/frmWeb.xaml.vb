Imports Alrevo.Converter
Imports Alrevo.Sync
Imports Alrevo.Tools
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data

Namespace Alrevo
Partial Public Class frmWeb

    ''' <summary>
    ''' Raised after a download completes or fails, and after the Obtavans download dialog closes,
    ''' so the owning window can reload its data; the form itself is passed as SourceForm.
    ''' </summary>
    Public Event DataHasChanged(ByVal SourceForm As System.Windows.Window)
    ''' <summary>
    ''' Height in pixels of the glass strip at the top of the window. ModifyForXP and ModifyFor10
    ''' shrink the window by this value and then set it to 0.
    ''' </summary>
    Private GlassSizeTop As Integer = 30
    ''' <summary>
    ''' True once credentials exist or a cloud sync client was found. lnkLogin_Click uses it to
    ''' choose between opening the account menu and showing the login dialog.
    ''' </summary>
    Private LoggedIn As Boolean
    ''' <summary>
    ''' Whether the target supports this direction at all. HideStatus and ShowLoginForm re-enable a
    ''' button only when its flag is True, so Uemis and Deepblu keep upload disabled and DAN keeps
    ''' download disabled.
    ''' </summary>
    Private UploadAvailable As Boolean = True
    ''' <summary>
    ''' For folder-based cloud targets, HideStatus and clsDropbox_SyncInfoChanged recompute this
    ''' from the client's SyncInfo, so its value changes at run time.
    ''' </summary>
    Private DownloadAvailable As Boolean = True
    ''' <summary>
    ''' Stored on each button click. The asynchronous list, error and completion handlers read it to
    ''' decide between the download dialog and the upload form, and whether to raise DataHasChanged.
    ''' </summary>
    Private SyncDirection As eSycnDirection
    Private CurrentWebApi As IWebApi
    ''' <summary>
    ''' Set when a button is clicked and cleared by TransferComplete or ErrorOccurred. While it is
    ''' True, sync-info changes from the cloud client leave the progress text in lblStatus alone.
    ''' </summary>
    Private SyncInProgress As Boolean = False
    ''' <summary>
    ''' Read once at load for cloud targets. If the local logbook is empty, download imports a .sql
    ''' file from the sync folder and stays enabled even when no sync info exists.
    ''' </summary>
    Private IsEmptyDB As Boolean = False
    ''' <summary>
    ''' Only the field matching SyncType is created in frmWeb_Loaded. The Handles clauses bind
    ''' DiveListComplete and SyncInfoChanged; progress, error and completion events are attached
    ''' with AddHandler instead.
    ''' </summary>
    Private WithEvents clsObtavans As Obtavans
    Private WithEvents clsDropbox As Dropbox
    Private WithEvents clsOneDrive As OneDrive
    Private WithEvents clsUemis As Uemis
    Private WithEvents clsDiveboard As Diveboard
    Private WithEvents clsDan As Sync.DAN.DAN
    Private WithEvents clsDeepblu As Deepblu
    ''' <summary>
    ''' One-shot delay for hiding the status label: frmWeb_Loaded sets the interval,
    ''' HideStatus(True) starts it, and its own Tick stops it again.
    ''' </summary>
    Private WithEvents StatusTimer As New Forms.Timer
    ''' <summary>
    ''' Must be set before the window loads, because frmWeb_Loaded, Translate and every handler
    ''' branch on it. It defaults to DAN.
    ''' </summary>
    Public Property SyncType As eSyncType = eSyncType.DAN

#Region " Form Events "

    ''' <summary>
    ''' SourceInitialized fires before Loaded, so the glass is extended with the initial top margin
    ''' whenever desktop composition is on.
    ''' </summary>
    Private Sub frmWeb_SourceInitialized(ByVal sender As Object, ByVal e As EventArgs) Handles Me.SourceInitialized
        If AeroGlass.IsCompositionEnabled Then AeroGlass.ExtendGlass(Me, New Thickness(0, GlassSizeTop, 0, 0))
    End Sub

    ''' <summary>
    ''' Swaps the background between active and inactive caption brushes; ModifyForAeroBasic does
    ''' this only under Aero Basic conditions.
    ''' </summary>
    Private Sub frmWeb_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
        Me.ModifyForAeroBasic(True)
    End Sub

    Private Sub frmWeb_Deactivated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivated
        Me.ModifyForAeroBasic(False)
    End Sub

    ''' <summary>
    ''' Builds the form for the current SyncType. It picks the logo, creates one client and routes
    ''' its events into the shared ProgressChanged, ErrorOccurred and TransferComplete handlers. It
    ''' then stores the client as CurrentWebApi, loads stored credentials, and sets login state and
    ''' button enabling. lnkSelectFolder_Click calls it again after a folder is chosen.
    ''' </summary>
    Private Sub frmWeb_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        StatusTimer.Enabled = False
        ' Delay in milliseconds before a delayed HideStatus collapses the status label (3
        ' seconds).
        StatusTimer.Interval = 3000
        ' The Uemis options start hidden; only the Uemis branch below makes them visible.
        chkKeepDiveNumbers.Visibility = Visibility.Collapsed
        chkUpdateDives.Visibility = Visibility.Collapsed

        ' On pre-Vista or unthemed systems the glass header row is removed and the window shrunk.
        ' A themed Windows 10 system gets the same row removal with a smaller width cut.
        If Not SystemTools.RunsOnVista() OrElse Not SystemTools.AppIsThemed Then ModifyForXP()
        If SystemTools.RunsOnWin10 AndAlso SystemTools.AppIsThemed Then ModifyFor10()

        Select Case SyncType
            Case eSyncType.Obtavans
                imgSync.Source = SystemTools.GetImageFromResource("Sync\Images\Obtavans.png")
                btnInfo.Visibility = Visibility.Collapsed
                clsObtavans = New Obtavans
                AddHandler clsObtavans.ProgressChanged, AddressOf ProgressChanged
                AddHandler clsObtavans.ErrorOccurred, AddressOf ErrorOccurred
                AddHandler clsObtavans.TransferComplete, AddressOf TransferComplete
                CurrentWebApi = clsObtavans
                ' The localized title template contains the literal "iPhone", which is replaced by
                ' the client's WebsiteName; every branch builds its title this way.
                Title = lngDLL.LoadText(12302).Replace("iPhone", CurrentWebApi.WebsiteName)
                lnkInfo.Text = CurrentWebApi.Website.Replace("http://", "")
                ' Credentials come from the "Sync" settings section, with "" when none is stored.
                ' The check below treats an empty user name as logged out.
                clsObtavans.Username = Settings.GetString("Sync", "ObtavansUser", "")
                clsObtavans.Password = Settings.GetString("Sync", "ObtavansPw", "")
                ' Must run after the client is created, because LoadProxySettings writes to
                ' clsObtavans or clsDiveboard directly.
                LoadProxySettings()

                ' No stored user: show the sign-in text, hide the account-menu arrow and disable
                ' both directions. ShowLoginForm enables them again.
                If clsObtavans.Username = "" Then
                    lnkLogin.Text = lngDLL.LoadText(21119)
                    DropdownArrow.Visibility = Visibility.Collapsed
                    LoggedIn = False
                    cmdUpload.IsEnabled = False
                    cmdDownload.IsEnabled = False
                Else
                    lnkLogin.Text = clsObtavans.Username
                    LoggedIn = True
                End If
            ' All five folder-based cloud targets share the clsDropbox field. Later code tells
            ' them apart by SyncType, not by the object's runtime type.
            Case eSyncType.Dropbox, eSyncType.OneDrive, eSyncType.GDrive, eSyncType.iCloud, eSyncType.OwnCloud
                If SyncType = eSyncType.OneDrive Then
                    imgSync.Source = SystemTools.GetImageFromResource("Sync\Images\OneDrive.png")
                    clsDropbox = New OneDrive
                    ' The offline-folder help link appears only when the OneDrive client reports
                    ' FolderIsOffline as False.
                    If CType(clsDropbox, OneDrive).FolderIsOffline = False Then lnkFolderOffline.Visibility = Visibility.Visible
                ElseIf SyncType = eSyncType.OwnCloud Then
                    imgSync.Source = SystemTools.GetImageFromResource("Sync\Images\OwnCloud.png")
                    clsDropbox = New OwnCloud
                ElseIf SyncType = eSyncType.GDrive Then
                    imgSync.Source = SystemTools.GetImageFromResource("Sync\Images\GDrive.png")
                    clsDropbox = New Alrevo.Sync.GDrive
                ElseIf SyncType = eSyncType.iCloud Then
                    imgSync.Source = SystemTools.GetImageFromResource("Sync\Images\iCloud.png")
                    clsDropbox = New iCloud
                Else
                    imgSync.Source = SystemTools.GetImageFromResource("Sync\Images\Dropbox.png")
                    clsDropbox = New Dropbox
                End If

                btnInfo.Visibility = Visibility.Collapsed
                ' Cached once here. HideStatus and cmdDownload_Click use this value, so an import
                ' does not change it until frmWeb_Loaded runs again.
                IsEmptyDB = LogDB.IsEmptyDB
                AddHandler clsDropbox.ProgressChanged, AddressOf ProgressChanged
                AddHandler clsDropbox.ErrorOccurred, AddressOf ErrorOccurred
                AddHandler clsDropbox.TransferComplete, AddressOf TransferComplete
                CurrentWebApi = clsDropbox
                Title = lngDLL.LoadText(12302).Replace("iPhone", CurrentWebApi.WebsiteName)
                lnkInfo.Text = CurrentWebApi.Website.Replace("http://", "")
                ' Cloud targets have no account login in this form: both menu items are disabled
                ' and any user name is only displayed.
                mnuLogin.IsEnabled = False
                mnuLogout.IsEnabled = False

                If clsDropbox.Username = "" Then
                    lnkLogin.Visibility = Visibility.Collapsed
                    lnkLogin.Text = ""
                    DropdownArrow.Visibility = Visibility.Collapsed
                Else
                    lnkLogin.Text = clsDropbox.Username
                End If

                ' Without a detected sync client both buttons are disabled. The select-folder link
                ' with the settings icon lets the user pick the folder; picking one saves it and
                ' reloads the form.
                If Not clsDropbox.SyncClientInstalled Then
                    LoggedIn = False
                    cmdUpload.IsEnabled = False
                    cmdDownload.IsEnabled = False
                    lblStatus.Visibility = Visibility.Visible
                    lblStatus.Text = lngDLL.LoadText(21512, CurrentWebApi.WebsiteName)
                    lnkSelectFolder.Visibility = Visibility.Visible
                    tbbSelectFolder.Visibility = Visibility.Collapsed
                    imgLogin.Source = SystemTools.GetImageFromResource("\Images\Main\Settings24x24.png")
                    imgLogin.Visibility = Visibility.Visible
                Else
                    LoggedIn = True
                    lblStatus.Visibility = Visibility.Visible
                    lnkSelectFolder.Visibility = Visibility.Collapsed
                    imgLogin.Visibility = Visibility.Collapsed
                    tbbSelectFolder.Visibility = Visibility.Visible
                    ' An immediate hide fills the label from the last SyncInfo and sets the
                    ' download button from SyncInfo.Available, or always enables it when IsEmptyDB
                    ' is set.
                    HideStatus(False)
                End If
            ' Uemis is download-only: UploadAvailable is cleared, so no later HideStatus or login
            ' enables cmdUpload.
            Case eSyncType.Uemis
                imgSync.Source = SystemTools.GetImageFromResource("Sync\Images\Uemis.png")
                btnInfo.Visibility = Visibility.Collapsed
                UploadAvailable = False
                cmdUpload.IsEnabled = False
                cmdUpload.Description = lngDLL.LoadText(21515)
                clsUemis = New Uemis
                grdUpdate.Visibility = Visibility.Visible
                chkKeepDiveNumbers.Visibility = Visibility.Visible
                ' The checkboxes start from the client's current options; their Checked and
                ' Unchecked handlers write changes back to clsUemis.
                chkKeepDiveNumbers.IsChecked = clsUemis.KeepDiveNumbers
                chkUpdateDives.Visibility = Visibility.Visible
                chkUpdateDives.IsChecked = clsUemis.UpdateDives
                chkOnlyNewDives.Visibility = Visibility.Visible
                chkOnlyNewDives.IsChecked = clsUemis.OnlyNewDives
                AddHandler clsUemis.ProgressChanged, AddressOf ProgressChanged
                AddHandler clsUemis.ErrorOccurred, AddressOf ErrorOccurred
                AddHandler clsUemis.TransferComplete, AddressOf TransferComplete
                CurrentWebApi = clsUemis
                Title = lngDLL.LoadText(12302).Replace("iPhone", CurrentWebApi.WebsiteName)
                lnkInfo.Text = CurrentWebApi.Website.Replace("http://", "")
                clsUemis.Username = Settings.GetString("Sync", "UemisUsername", "")
                clsUemis.Password = Settings.GetString("Sync", "UemisPassword", "")
                LoadProxySettings()
                Dim strDisplay As String
                cmbUpdate.Items.Clear()
                ' Fills the update start combo from the logbook ordered by Number. An entry reads
                ' like "12 - <date> <time> - 45 min - 18 m". cmdDownload_Click re-runs the same
                ' query so that SelectedIndex maps to the same row.
                LogDB.LoadData("SELECT * FROM Logbook ORDER BY Number", "Logbook")

                For Each Row As DataRow In LogDB.DBTable.Rows
                    strDisplay = Format.ToNumericInt(Row.Item("Number"))
                    strDisplay = strDisplay & " - " & Format.ToDateString(Row.Item("Divedate")) & " " & Format.ToTimeString(Row.Item("Entrytime"))
                    strDisplay = strDisplay & " - " & Format.ToNumericString(Row.Item("Divetime")) & " min"
                    strDisplay = strDisplay & " - " & Format.ToNumericString(Row.Item("Depth")) & " m"
                    cmbUpdate.Items.Add(strDisplay)
                Next

                ' An empty logbook has nothing to update, so the option is disabled; otherwise the
                ' last, highest-numbered dive is preselected.
                If cmbUpdate.Items.Count = 0 Then
                    chkUpdateDives.IsEnabled = False
                Else
                    cmbUpdate.SelectedIndex = cmbUpdate.Items.Count - 1
                End If

                If clsUemis.Username = "" Then
                    lnkLogin.Text = "Sign in"
                    DropdownArrow.Visibility = Visibility.Collapsed
                    LoggedIn = False
                    cmdUpload.IsEnabled = False
                    cmdDownload.IsEnabled = False
                Else
                    lnkLogin.Text = clsUemis.Username
                    LoggedIn = True
                End If
            ' Diveboard also raises ProfileComplete, which replaces the login image with the
            ' account's profile picture.
            Case eSyncType.Diveboard
                imgSync.Source = SystemTools.GetImageFromResource("Sync\Images\Diveboard.png")
                btnInfo.Visibility = Visibility.Collapsed
                clsDiveboard = New Diveboard
                AddHandler clsDiveboard.ProgressChanged, AddressOf ProgressChanged
                AddHandler clsDiveboard.ErrorOccurred, AddressOf ErrorOccurred
                AddHandler clsDiveboard.TransferComplete, AddressOf TransferComplete
                AddHandler clsDiveboard.ProfileComplete, AddressOf ProfileComplete
                CurrentWebApi = clsDiveboard
                Title = lngDLL.LoadText(12302).Replace("iPhone", CurrentWebApi.WebsiteName)
                lnkInfo.Text = CurrentWebApi.Website.Replace("http://", "")
                clsDiveboard.Username = Settings.GetString("Sync", "DiveboardUser", "")
                clsDiveboard.Password = Settings.GetString("Sync", "DiveboardPw", "")
                LoadProxySettings()

                If clsDiveboard.Username = "" Then
                    lnkLogin.Text = lngDLL.LoadText(21119)
                    DropdownArrow.Visibility = Visibility.Collapsed
                    LoggedIn = False
                    cmdUpload.IsEnabled = False
                    cmdDownload.IsEnabled = False
                Else
                    lnkLogin.Text = clsDiveboard.Username
                    LoggedIn = True
                    ' With a stored user, the profile image the client already holds is shown at
                    ' once.
                    imgLogin.Source = Tools.Graphic.Bitmap2BitmapImage(clsDiveboard.ProfileImage)
                End If
            ' DAN is upload-only: DownloadAvailable is cleared, so cmdDownload stays disabled for
            ' the life of the form.
            Case eSyncType.DAN
                imgSync.Source = SystemTools.GetImageFromResource("Sync\Images\DAN.png")
                btnInfo.Visibility = Visibility.Collapsed
                DownloadAvailable = False
                cmdDownload.IsEnabled = False
                cmdDownload.Description = lngDLL.LoadText(21515)
                clsDan = New Sync.DAN.DAN
                AddHandler clsDan.ProgressChanged, AddressOf ProgressChanged
                AddHandler clsDan.ErrorOccurred, AddressOf ErrorOccurred
                AddHandler clsDan.TransferComplete, AddressOf TransferComplete
                CurrentWebApi = clsDan
                ' " [DEBUG]" is appended to the title when the DAN client runs in debug mode.
                Title = lngDLL.LoadText(12302).Replace("iPhone", CurrentWebApi.WebsiteName) & IIf(clsDan.DebugMode, " [DEBUG]", "")
                lnkInfo.Text = CurrentWebApi.Website.Replace("http://", "")
                clsDan.Username = Settings.GetString("Sync", "DANUser", "")
                clsDan.Password = Settings.GetString("Sync", "DANPw", "")
                LoadProxySettings()

                If clsDan.Username = "" Then
                    lnkLogin.Text = lngDLL.LoadText(21119)
                    DropdownArrow.Visibility = Visibility.Collapsed
                    LoggedIn = False
                    cmdUpload.IsEnabled = False
                    cmdDownload.IsEnabled = False
                Else
                    ' The DAN user name is shown with a "DAN ID " prefix; ShowLoginForm applies
                    ' the same prefix after a login.
                    lnkLogin.Text = "DAN ID " & clsDan.Username
                    LoggedIn = True
                End If
            ' Deepblu is download-only and has a new-dives-only option.
            Case eSyncType.Deepblu
                imgSync.Source = SystemTools.GetImageFromResource("Sync\Images\Deepblu.png")
                btnInfo.Visibility = Visibility.Collapsed
                UploadAvailable = False
                cmdUpload.IsEnabled = False
                cmdUpload.Description = lngDLL.LoadText(21515)
                clsDeepblu = New Deepblu
                ' The option is stored as "1" or "0" by SaveSettings; with no stored value the
                ' default "1" is used.
                chkNewDives.IsChecked = Format.ToBoolean(Settings.GetString("Sync", "DeepbluNewDives", "1"), "1")
                chkNewDives.Visibility = Visibility.Visible
                AddHandler clsDeepblu.ProgressChanged, AddressOf ProgressChanged
                AddHandler clsDeepblu.ErrorOccurred, AddressOf ErrorOccurred
                AddHandler clsDeepblu.TransferComplete, AddressOf TransferComplete
                CurrentWebApi = clsDeepblu
                Title = lngDLL.LoadText(12302).Replace("iPhone", CurrentWebApi.WebsiteName)
                lnkInfo.Text = CurrentWebApi.Website.Replace("http://", "")
                clsDeepblu.Username = Settings.GetString("Sync", "DeepbluUser", "")
                clsDeepblu.Password = Settings.GetString("Sync", "DeepbluPw", "")
                LoadProxySettings()

                If clsDeepblu.Username = "" Then
                    lnkLogin.Text = lngDLL.LoadText(21119)
                    DropdownArrow.Visibility = Visibility.Collapsed
                    LoggedIn = False
                    cmdUpload.IsEnabled = False
                    cmdDownload.IsEnabled = False
                Else
                    lnkLogin.Text = clsDeepblu.Username
                    LoggedIn = True
                End If
        End Select

        ' Runs last because the cloud descriptions insert CurrentWebApi.WebsiteName, which is only
        ' set inside the branches above.
        Call Translate()
    End Sub

#End Region

    ''' <summary>
    ''' Drags the window only when the click lands on the window element named "frmWeb" itself, not
    ''' on a child control.
    ''' </summary>
    Private Sub frmWeb_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        If TypeOf e.Source Is Window And e.Source.Name = "frmWeb" Then Me.DragMove()
    End Sub

    ''' <summary>
    ''' Credentials are written back on every close; for cloud targets SaveSettings writes nothing.
    ''' </summary>
    Private Sub frmWeb_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        Call SaveSettings()
    End Sub

    ''' <summary>
    ''' Removes the glass header row and shrinks the window. With the default 30, height drops by 30
    ''' and width by 45 (30 × 1.5). Size is captured before GlassSizeTop is zeroed.
    ''' </summary>
    Private Sub ModifyForXP()
        Dim Size As Integer = GlassSizeTop
        GlassSizeTop = 0

        grdMain.RowDefinitions.Item(0).Height = New GridLength(0)
        Me.Height -= Size
        Me.Width -= Size * 1.5
    End Sub

    ''' <summary>
    ''' Same as ModifyForXP, except that the width drops by the glass height alone, e.g. 30 instead
    ''' of 45.
    ''' </summary>
    Private Sub ModifyFor10()
        Dim Size As Integer = GlassSizeTop
        GlassSizeTop = 0

        grdMain.RowDefinitions.Item(0).Height = New GridLength(0)
        Me.Height -= Size
        Me.Width -= Size
    End Sub

    ''' <summary>
    ''' Applies only when composition is off but the app is themed on Vista or later; the background
    ''' then follows the window's focus state.
    ''' </summary>
    Private Sub ModifyForAeroBasic(ByVal HasFocus As Boolean)
        If AeroGlass.IsCompositionEnabled = False AndAlso SystemTools.AppIsThemed AndAlso SystemTools.RunsOnVista() Then
            If HasFocus Then
                Me.Background = Windows.SystemColors.GradientActiveCaptionBrush
            Else
                Me.Background = Windows.SystemColors.GradientInactiveCaptionBrush
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the localized captions. The "..." of the folder-select text is removed for both the
    ''' link and the toolbar tooltip.
    ''' </summary>
    Private Sub Translate()
        With lngDLL
            btnClose.Content = .LoadText(12301)
            btnInfo.Content = .LoadText(14002)
            mnuProfile.Header = .LoadText(21108)
            mnuRegister.Header = .LoadText(21114)
            lblUpdateStart.Text = .LoadText(20073)
            lnkSelectFolder.Text = .LoadText(3202).Replace("...", "")
            tbbSelectFolder.ToolTip = .LoadText(3202).Replace("...", "")
            chkNewDives.Content = .LoadText(17507)

            ' Cloud targets get button descriptions with the service name inserted; all other
            ' targets use fixed texts.
            Select Case SyncType
                Case eSyncType.Dropbox, eSyncType.OneDrive, eSyncType.GDrive, eSyncType.iCloud, eSyncType.OwnCloud
                    cmdUpload.Description = .LoadText(21509, CurrentWebApi.WebsiteName)
                    cmdDownload.Description = .LoadText(21510, CurrentWebApi.WebsiteName)
                Case Else
                    cmdUpload.Description = .LoadText(21513)
                    cmdDownload.Description = .LoadText(21514)
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Reads the proxy values from the "Sync" section. Missing numbers become 0 through
    ''' ToNumericInt, so with nothing stored the proxy setting is 0 and the port is 0.
    ''' </summary>
    Private Sub LoadProxySettings()
        Dim ProxySetting As WebAPI.eProxySetting = Format.ToNumericInt(Settings.GetString("Sync", "ProxySetting", "0"))
        Dim ProxyHost As String = Settings.GetString("Sync", "ProxyHost", "")
        Dim ProxyPort As Integer = Format.ToNumericInt(Settings.GetString("Sync", "ProxyPort", "0"))
        Dim ProxyUsername As String = Settings.GetString("Sync", "ProxyUsername", "")
        Dim ProxyPassword As String = Settings.GetString("Sync", "ProxyPassword", "")

        ' Only the Obtavans and Diveboard clients receive proxy values; for every other SyncType
        ' this method reads the settings and assigns nothing.
        Select Case SyncType
            Case eSyncType.Obtavans
                clsObtavans.ProxySetting = ProxySetting
                clsObtavans.ProxyHost = ProxyHost
                clsObtavans.ProxyPort = ProxyPort
                clsObtavans.ProxyUsername = ProxyUsername
                clsObtavans.ProxyPassword = ProxyPassword
            Case eSyncType.Diveboard
                clsDiveboard.ProxySetting = ProxySetting
                clsDiveboard.ProxyHost = ProxyHost
                clsDiveboard.ProxyPort = ProxyPort
                clsDiveboard.ProxyUsername = ProxyUsername
                clsDiveboard.ProxyPassword = ProxyPassword
        End Select

    End Sub

    ''' <summary>
    ''' Starts an upload: ShowStatus disables both buttons, then missing UUIDs are filled before any
    ''' dives are sent.
    ''' </summary>
    Private Sub cmdUpload_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdUpload.Click
        SyncDirection = eSycnDirection.Upload
        SyncInProgress = True
        Call ShowStatus()
        Tools.Database.FillUUIDs()

        ' Obtavans and Diveboard first fetch the remote dive list; their DiveListComplete handler
        ' sees Upload and opens ShowUploadForm. DAN goes straight to the upload form.
        Select Case SyncType
            Case eSyncType.Obtavans
                clsObtavans.DownloadDiveList()
            Case eSyncType.Dropbox, eSyncType.OneDrive, eSyncType.GDrive, eSyncType.iCloud, eSyncType.OwnCloud
                clsDropbox.UploadToCloud()
            Case eSyncType.DAN
                ShowUploadForm()
            Case eSyncType.Diveboard
                clsDiveboard.DownloadDiveList()
        End Select
    End Sub

    ''' <summary>
    ''' Starts a download. QuickBackup runs before any client writes to the logbook.
    ''' </summary>
    Private Sub cmdDownload_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDownload.Click
        SyncDirection = eSycnDirection.Download
        SyncInProgress = True
        Call ShowStatus()
        Tools.Database.FillUUIDs()
        Tools.Backup.QuickBackup()

        Select Case SyncType
            Case eSyncType.Obtavans
                clsObtavans.DownloadDiveList()
            Case eSyncType.Dropbox, eSyncType.OneDrive, eSyncType.GDrive, eSyncType.iCloud, eSyncType.OwnCloud
                ' When the logbook is empty, the client imports a .sql file from the sync folder.
                ' With no file a message is shown and the status reset; with one file it is
                ' imported directly; with several the user picks one.
                If IsEmptyDB Then
                    Dim Files() As String = IO.Directory.GetFiles(clsDropbox.ObtavanFolder, "*.sql")

                    If Files.Length = 0 Then
                        MessageBox.Show("No sync logbook found.", "Dropbox", MessageBoxButton.OK, MessageBoxImage.Information)
                        HideStatus(False)
                    ElseIf Files.Length = 1 Then
                        clsDropbox.ImportFromCloud(Files(0))
                    Else
                        Dim OfD As New Microsoft.Win32.OpenFileDialog
                        Dim Result As Boolean?

                        OfD.InitialDirectory = clsDropbox.ObtavanFolder
                        OfD.Filter = "Diving Log (*.sql)|*.sql"
                        Result = OfD.ShowDialog
                        ' ShowDialog returns a Boolean?; a cancelled or closed dialog does not
                        ' count as True, so the status is reset without importing.
                        If Result Then clsDropbox.ImportFromCloud(OfD.FileName) Else HideStatus(False)
                    End If
                Else
                    ' With existing data the client imports from its own default source.
                    clsDropbox.ImportFromCloud()
                End If
            Case eSyncType.Uemis

                clsUemis.OnlyNewDives = chkOnlyNewDives.IsChecked
                clsUemis.UpdateDives = chkUpdateDives.IsChecked
                clsUemis.UpdateIDs.Clear()
                ' Queues every local dive from the chosen start row to the end. For example, with
                ' 10 rows and SelectedIndex 7, the IDs of rows 7, 8 and 9 are added.
                If chkUpdateDives.IsChecked Then
                    Dim intStart As Integer
                    ' Reloaded with the same ORDER BY as the combo fill, so the combo index and
                    ' the row index match.
                    LogDB.LoadData("SELECT * FROM Logbook ORDER BY Number", "Logbook")
                    intStart = cmbUpdate.SelectedIndex
                    For intDive As Integer = intStart To LogDB.DBTable.Rows.Count - 1
                        clsUemis.UpdateIDs.Add(LogDB.DBTable.Rows(intDive).Item("ID"))
                    Next
                End If

                clsUemis.DownloadDiveList()
            Case eSyncType.Diveboard
                clsDiveboard.DownloadDiveList()
            ' DAN has no download; its button is disabled at load.
            Case eSyncType.DAN
            Case eSyncType.Deepblu
                ' Deepblu downloads directly with the option from the checkbox, without a
                ' selection dialog.
                clsDeepblu.OnlyNewDives = chkNewDives.IsChecked
                clsDeepblu.DownloadDives()
        End Select

    End Sub

    ''' <summary>
    ''' Shared progress callback for every client. It mirrors the bar into the taskbar and, unlike
    ''' ErrorOccurred, updates the controls directly.
    ''' </summary>
    Private Sub ProgressChanged(ByVal Percentage As Integer, ByVal Status As String, ByVal IsIndeterminate As Boolean)
        ProgressBar1.Value = Percentage
        ProgressBar1.IsIndeterminate = IsIndeterminate
        lblStatus.Text = Status
        SystemTools.TaskbarSetProgress(Percentage, IsIndeterminate)
    End Sub

    ''' <summary>
    ''' Matches ErrorOccurred's signature so the call can be re-invoked on the UI thread.
    ''' </summary>
    Public Delegate Sub DelgErrorOccurred(ByVal strMsg As String)
    Private Sub ErrorOccurred(ByVal Result As String)
        ' A call from a worker thread is re-sent synchronously through the Dispatcher, and this
        ' call exits, so the UI code below runs once, on the UI thread.
        If Me.Dispatcher.CheckAccess = False Then ' Called from a different thread
            Dim SendToThread As New DelgErrorOccurred(AddressOf ErrorOccurred)
            Call Me.Dispatcher.Invoke(SendToThread, Result)
            Exit Sub
        End If

        SyncInProgress = False
        lblStatus.Text = Result
        ' WithError keeps the error text in place for cloud targets; for the other targets the
        ' label is hidden after the timer delay.
        HideStatus(True, True)  ' Use a delayed hide to avoid flickering
        ' Only Diveboard offers the error log link; lnkErrorLog_Click opens the file the client
        ' reports.
        If SyncType = eSyncType.Diveboard Then lnkErrorLog.Visibility = Visibility.Visible
        ' A download that ends in an error still raises DataHasChanged, so the owner reloads
        ' either way.
        If SyncDirection = eSycnDirection.Download Then RaiseEvent DataHasChanged(Me)

    End Sub

    ''' <summary>
    ''' Success path for every client. For cloud targets HideStatus replaces the label with fresh
    ''' sync info; for other targets it hides the label after the timer.
    ''' </summary>
    Private Sub TransferComplete()
        SyncInProgress = False
        HideStatus(True)  ' Use a delayed hide to avoid flickering
        If SyncDirection = eSycnDirection.Download Then RaiseEvent DataHasChanged(Me)
    End Sub

    ''' <summary>
    ''' Attached only for Diveboard; it shows the profile image through CurrentWebApi.
    ''' </summary>
    Private Sub ProfileComplete()
        imgLogin.Source = Tools.Graphic.Bitmap2BitmapImage(CurrentWebApi.ProfileImage)
    End Sub

#Region " Obtavans "

    ''' <summary>
    ''' Reached after DownloadDiveList on Obtavans. For a download it lists the remote dives,
    ''' pre-checking those that DiveIsNew reports for their date, and sends the checked IDs. For an
    ''' upload it opens ShowUploadForm instead.
    ''' </summary>
    Private Sub clsObtavans_DiveListComplete(ByVal ResultText As String) Handles clsObtavans.DiveListComplete
        Dim frm As New frmListDialog
        Dim CheckedItem As Controls.CheckedListViewItem
        Dim lstDiveIDs As String

        If SyncDirection = eSycnDirection.Download Then ' Get download list and download
            frm.Owner = Me
            frm.Title = lngDLL.LoadText(16025)
            frm.lblInfo.Text = lngDLL.LoadText(20016).Replace(vbNewLine, " ")
            frm.ListView1.Items.Clear()
            ' Remove columns
            For intCol = frm.grdColumns.Columns.Count - 1 To 1 Step -1
                frm.grdColumns.Columns.RemoveAt(intCol)
            Next
            ' Add columns
            frm.grdColumns.Columns.Add(New System.Windows.Controls.GridViewColumn() With {.Header = lngDLL.LoadText(18184), .Width = 75, .DisplayMemberBinding = New Binding("[0]")})
            frm.grdColumns.Columns.Add(New System.Windows.Controls.GridViewColumn() With {.Header = lngDLL.LoadText(18185), .Width = 125, .DisplayMemberBinding = New Binding("[1]")})
            frm.grdColumns.Columns.Add(New System.Windows.Controls.GridViewColumn() With {.Header = lngDLL.LoadText(18009, True), .Width = 125, .DisplayMemberBinding = New Binding("[2]")})

            ' Fill list
            For Each Dive As Logbook.Dive In clsObtavans.DiveList
                CheckedItem = New Controls.CheckedListViewItem(Dive.Number.ToString)
                ' The remote dive ID is kept in Tag as text and joined into the download list
                ' after the dialog.
                CheckedItem.Tag = Dive.ID.ToString
                CheckedItem.SubItems.Add(Dive.Divedate.ToShortDateString)
                CheckedItem.SubItems.Add(Format.ToShortTimeString(Dive.Divedate))
                CheckedItem.IsChecked = Alrevo.Import.ImportBase.DiveIsNew(Dive.Divedate)
                AddHandler CheckedItem.CheckedChanged, AddressOf frm.CheckedListViewItem_CheckedChanged
                frm.ListView1.Items.Add(CheckedItem)
            Next

            ' Scrolls to the newest entry and hides taskbar progress while the modal list is open.
            frm.ScrollToLast()
            SystemTools.TaskbarHideProgress()
            Dim Result As Boolean? = frm.ShowDialog
            If Result Then
                lstDiveIDs = ""
                ' Joins the checked Tags with commas. For example, tags 5, 9 and 12 give "5,9,12"
                ' after TrimEnd removes the trailing comma.
                For Each CheckedItem In frm.ListView1.Items
                    If CheckedItem.IsChecked Then lstDiveIDs &= CheckedItem.Tag.ToString & ","
                Next

                lstDiveIDs = lstDiveIDs.TrimEnd(",")

                ' Nothing checked: a message is shown, the status hidden after a delay, and no
                ' download starts.
                If lstDiveIDs.Length = 0 Then
                    lblStatus.Text = lngDLL.LoadText(16029)
                    HideStatus(True)
                Else
                    clsObtavans.DownloadDives(lstDiveIDs)
                End If
            Else
                HideStatus(False)
            End If

            ' Raised whether the dialog was confirmed, emptied or cancelled.
            RaiseEvent DataHasChanged(Me)
        Else ' Sync direction is upload -> get upload list
            ShowUploadForm()
        End If
    End Sub

#End Region

#Region " Dropbox "

    ''' <summary>
    ''' The cloud client can raise this from another thread. It is ignored while a transfer runs, so
    ''' the progress text is not overwritten.
    ''' </summary>
    Private Sub clsDropbox_SyncInfoChanged() Handles clsDropbox.SyncInfoChanged
        ' One-element Object array so Dispatcher.Invoke can pass it as the argument list matching
        ' DelgUpdateStatus.
        Dim strUpdate(0) As Object

        If Not SyncInProgress Then
            ' Download availability follows whether sync info exists. UpdateStatus applies it to
            ' the button on the UI thread.
            DownloadAvailable = clsDropbox.SyncInfo.Available
            If clsDropbox.SyncInfo.Available Then
                strUpdate(0) = lngDLL.LoadText(21511, clsDropbox.SyncInfo.DeviceName, clsDropbox.SyncInfo.Updated)
            Else
                strUpdate(0) = ""
            End If

            If Me.Dispatcher.CheckAccess = False Then ' Called from a different thread
                Dim SendToThread As New DelgUpdateStatus(AddressOf UpdateStatus)
                Call Me.Dispatcher.Invoke(SendToThread, strUpdate)
                Exit Sub
            Else
                UpdateStatus(strUpdate(0))
            End If
        End If

    End Sub

#End Region

#Region " Uemis "

    ''' <summary>
    ''' Same dialog flow as Obtavans, but the checked IDs are collected as a List(Of Long), and
    ''' there is no upload branch because Uemis upload is disabled.
    ''' </summary>
    Private Sub clsUemis_DiveListComplete(ByVal ResultText As String) Handles clsUemis.DiveListComplete
        Dim frm As New frmListDialog
        Dim CheckedItem As Controls.CheckedListViewItem
        Dim lstDiveIDs As New List(Of Long)

        If SyncDirection = eSycnDirection.Download Then ' Get download list and download
            frm.Owner = Me
            frm.Title = lngDLL.LoadText(16025)
            frm.lblInfo.Text = lngDLL.LoadText(20016).Replace(vbNewLine, " ")
            frm.ListView1.Items.Clear()
            ' Remove columns
            For intCol = frm.grdColumns.Columns.Count - 1 To 1 Step -1
                frm.grdColumns.Columns.RemoveAt(intCol)
            Next
            ' Add columns
            frm.grdColumns.Columns.Add(New System.Windows.Controls.GridViewColumn() With {.Header = lngDLL.LoadText(18184), .Width = 75, .DisplayMemberBinding = New Binding("[0]")})
            frm.grdColumns.Columns.Add(New System.Windows.Controls.GridViewColumn() With {.Header = lngDLL.LoadText(18185), .Width = 125, .DisplayMemberBinding = New Binding("[1]")})
            frm.grdColumns.Columns.Add(New System.Windows.Controls.GridViewColumn() With {.Header = lngDLL.LoadText(18009, True), .Width = 125, .DisplayMemberBinding = New Binding("[2]")})

            ' Fill list
            For Each Dive As Logbook.Dive In clsUemis.DiveList
                CheckedItem = New Controls.CheckedListViewItem(Dive.Number.ToString)
                CheckedItem.Tag = Dive.ID.ToString
                CheckedItem.SubItems.Add(Dive.Divedate.ToShortDateString)
                CheckedItem.SubItems.Add(Format.ToShortTimeString(Dive.Divedate))
                CheckedItem.IsChecked = Alrevo.Import.ImportBase.DiveIsNew(Dive.Divedate)
                AddHandler CheckedItem.CheckedChanged, AddressOf frm.CheckedListViewItem_CheckedChanged
                frm.ListView1.Items.Add(CheckedItem)
            Next

            frm.ScrollToLast()
            SystemTools.TaskbarHideProgress()
            Dim Result As Boolean? = frm.ShowDialog
            If Result Then
                For Each CheckedItem In frm.ListView1.Items
                    ' The Tag text is converted to Long implicitly when it is added.
                    If CheckedItem.IsChecked Then lstDiveIDs.Add(CheckedItem.Tag)
                Next

                If lstDiveIDs.Count = 0 Then
                    lblStatus.Text = lngDLL.LoadText(16029)
                    HideStatus(True)
                Else
                    clsUemis.DownloadDives(lstDiveIDs)
                End If
            Else
                HideStatus(False)
            End If
        End If
    End Sub

#End Region

#Region " Diveboard "

    ''' <summary>
    ''' Same dialog flow as Obtavans; checked Tags go through CLng into the ID list. In the upload
    ''' direction it opens ShowUploadForm.
    ''' </summary>
    Private Sub clsDiveboard_DiveListComplete(ByVal ResultText As String) Handles clsDiveboard.DiveListComplete
        Dim frm As New frmListDialog
        Dim CheckedItem As Controls.CheckedListViewItem
        Dim lstDiveIDs As New List(Of Integer)

        If SyncDirection = eSycnDirection.Download Then ' Get download list and download
            frm.Owner = Me
            frm.Title = lngDLL.LoadText(16025)
            frm.lblInfo.Text = lngDLL.LoadText(20016).Replace(vbNewLine, " ")
            frm.ListView1.Items.Clear()
            ' Remove columns
            For intCol = frm.grdColumns.Columns.Count - 1 To 1 Step -1
                frm.grdColumns.Columns.RemoveAt(intCol)
            Next
            ' Add columns
            frm.grdColumns.Columns.Add(New System.Windows.Controls.GridViewColumn() With {.Header = lngDLL.LoadText(18184), .Width = 75, .DisplayMemberBinding = New Binding("[0]")})
            frm.grdColumns.Columns.Add(New System.Windows.Controls.GridViewColumn() With {.Header = lngDLL.LoadText(18185), .Width = 125, .DisplayMemberBinding = New Binding("[1]")})
            frm.grdColumns.Columns.Add(New System.Windows.Controls.GridViewColumn() With {.Header = lngDLL.LoadText(18009, True), .Width = 125, .DisplayMemberBinding = New Binding("[2]")})

            ' Fill list
            For Each Dive As Logbook.Dive In clsDiveboard.DiveList
                CheckedItem = New Controls.CheckedListViewItem(Dive.Number.ToString)
                CheckedItem.Tag = Dive.ID.ToString
                CheckedItem.SubItems.Add(Dive.Divedate.ToShortDateString)
                ' This list formats the time with DateTime.ToShortTimeString, while the other
                ' lists use Format.ToShortTimeString.
                CheckedItem.SubItems.Add(Dive.Divedate.ToShortTimeString)
                CheckedItem.IsChecked = Alrevo.Import.ImportBase.DiveIsNew(Dive.Divedate)
                AddHandler CheckedItem.CheckedChanged, AddressOf frm.CheckedListViewItem_CheckedChanged
                frm.ListView1.Items.Add(CheckedItem)
            Next

            frm.ScrollToLast()
            SystemTools.TaskbarHideProgress()
            Dim Result As Boolean? = frm.ShowDialog
            If Result Then
                For Each CheckedItem In frm.ListView1.Items
                    If CheckedItem.IsChecked Then lstDiveIDs.Add(CLng(CheckedItem.Tag))
                Next

                If lstDiveIDs.Count = 0 Then
                    lblStatus.Text = lngDLL.LoadText(16029)
                    HideStatus(True)
                Else
                    clsDiveboard.DownloadDives(lstDiveIDs)
                End If
            Else
                HideStatus(False)
            End If
        Else ' Sync direction is upload -> get upload list
            ShowUploadForm()
        End If
    End Sub

#End Region

#Region " Settings "

    ''' <summary>
    ''' Persists the credentials of the current target. Cloud targets store nothing here; their
    ''' folder is saved in lnkSelectFolder_Click. Diveboard and Deepblu also keep the profile URL,
    ''' and Deepblu its checkbox as "1" or "0".
    ''' </summary>
    Private Sub SaveSettings()
        Select Case SyncType
            Case eSyncType.Obtavans
                Settings.SaveString("Sync", "ObtavansUser", clsObtavans.Username)
                Settings.SaveString("Sync", "ObtavansPw", clsObtavans.Password)
            Case eSyncType.Uemis
                Settings.SaveString("Sync", "UemisUsername", clsUemis.Username)
                Settings.SaveString("Sync", "UemisPassword", clsUemis.Password)
            Case eSyncType.Diveboard
                Settings.SaveString("Sync", "DiveboardUser", clsDiveboard.Username)
                Settings.SaveString("Sync", "DiveboardPw", clsDiveboard.Password)
                Settings.SaveString("Sync", "DiveboardUserUrl", clsDiveboard.ProfileUrl)
            Case eSyncType.DAN
                Settings.SaveString("Sync", "DANUser", clsDan.Username)
                Settings.SaveString("Sync", "DANPw", clsDan.Password)
            Case eSyncType.Deepblu
                Settings.SaveString("Sync", "DeepbluUser", clsDeepblu.Username)
                Settings.SaveString("Sync", "DeepbluPw", clsDeepblu.Password)
                Settings.SaveString("Sync", "DeepbluUserUrl", clsDeepblu.ProfileUrl)
                Settings.SaveString("Sync", "DeepbluNewDives", Format.ToBooleanString(chkNewDives.IsChecked, "1", "0"))
        End Select
    End Sub

#End Region

#Region " Upload form "

    '   Source absolut wichtig! Kein Filter!
    Private Sub ShowUploadForm()
        ' Lists the whole local logbook for upload. Each row's database ID goes into Tag and the
        ' checked IDs are sent to the current client.
        Dim frm As New frmListDialog
        Dim CheckedItem As Controls.CheckedListViewItem
        Dim lstDiveIDs As New List(Of Integer)

        frm.Owner = Me
        frm.Title = lngDLL.LoadText(16025)
        frm.lblInfo.Text = lngDLL.LoadText(21501)
        frm.ListView1.Items.Clear()
        ' Remove columns
        For intCol = frm.grdColumns.Columns.Count - 1 To 1 Step -1
            frm.grdColumns.Columns.RemoveAt(intCol)
        Next
        ' Add columns
        frm.grdColumns.Columns.Add(New System.Windows.Controls.GridViewColumn() With {.Header = lngDLL.LoadText(18184), .Width = 75, .DisplayMemberBinding = New Binding("[0]")})
        frm.grdColumns.Columns.Add(New System.Windows.Controls.GridViewColumn() With {.Header = lngDLL.LoadText(18185), .Width = 125, .DisplayMemberBinding = New Binding("[1]")})
        frm.grdColumns.Columns.Add(New System.Windows.Controls.GridViewColumn() With {.Header = lngDLL.LoadText(18009, True), .Width = 125, .DisplayMemberBinding = New Binding("[2]")})

        ' Fill list
        Dim strSQL As String
        ' Loads only the columns this list needs, ordered by Number so the newest dive is last,
        ' where ScrollToLast lands.
        strSQL = "SELECT ID, Number, Divedate, Entrytime, UUID, Updated FROM Logbook ORDER BY Number"
        LogDB.LoadData(strSQL, "Logbook")

        For Each Row As DataRow In LogDB.DBTable.Rows
            CheckedItem = New Controls.CheckedListViewItem(Row.Item("Number").ToString)
            CheckedItem.Tag = Row.Item("ID")
            CheckedItem.SubItems.Add(Format.ToDateString(Row.Item("Divedate")))
            CheckedItem.SubItems.Add(Format.ToTimeString(Row.Item("Entrytime")))

            Select Case SyncType
                Case eSyncType.Obtavans
                    ' A local dive is pre-checked only if its combined date and entry time are not
                    ' among the remote IndexList values. A dive already on the server therefore
                    ' starts unchecked; DAN rows are not pre-checked.
                    CheckedItem.IsChecked = Not clsObtavans.IndexList.ContainsValue(Format.CombineDateTime(Row.Item("Divedate"), Row.Item("Entrytime")))
                Case eSyncType.Diveboard
                    CheckedItem.IsChecked = Not clsDiveboard.IndexList.ContainsValue(Format.CombineDateTime(Row.Item("Divedate"), Row.Item("Entrytime")))
                Case Else
                    ' Do nothing
            End Select

            AddHandler CheckedItem.CheckedChanged, AddressOf frm.CheckedListViewItem_CheckedChanged
            frm.ListView1.Items.Add(CheckedItem)
        Next

        frm.ScrollToLast()
        SystemTools.TaskbarHideProgress()
        Dim Result As Boolean? = frm.ShowDialog
        If Result Then
            For Each CheckedItem In frm.ListView1.Items
                ' Tag holds the ID value from the DataRow; it is converted to Integer when added.
                If CheckedItem.IsChecked Then lstDiveIDs.Add(CheckedItem.Tag)
            Next

            ' Nothing checked: the message is shown and the status hidden after a delay, without
            ' an upload.
            If lstDiveIDs.Count = 0 Then
                lblStatus.Text = lngDLL.LoadText(16029)
                lblStatus.Visibility = Visibility.Visible   ' Bug in Dropbox client
                HideStatus(True)

            Else
                ' Only Obtavans, Diveboard and DAN have an upload call here.
                Select Case SyncType
                    Case eSyncType.Obtavans
                        clsObtavans.UploadDives(lstDiveIDs)
                    Case eSyncType.Diveboard
                        clsDiveboard.UploadDives(lstDiveIDs)
                    Case eSyncType.DAN
                        clsDan.UploadDives(lstDiveIDs)
                    Case eSyncType.Uemis, eSyncType.MySQL
                        ' Not available
                End Select

            End If
        Else
            HideStatus(False)
        End If

    End Sub

#End Region

#Region "Control toggling "

    ''' <summary>
    ''' Shows the login dialog pre-filled with the current credentials. OK stores them on
    ''' CurrentWebApi, without persisting them until SaveSettings runs, and enables only the
    ''' directions that are available. Returns True on OK; cancel or close returns False.
    ''' </summary>
    Private Function ShowLoginForm() As Boolean
        Dim frm As New frmLogin
        Dim Result As Boolean?

        frm.lblHeader.Text = lngDLL.LoadText(21503, CurrentWebApi.WebsiteName)
        frm.txtUsername.Text = CurrentWebApi.Username
        frm.Owner = Me
        frm.txtPassword.Password = CurrentWebApi.Password
        frm.AccountLink = CurrentWebApi.RegisterUrl
        Result = frm.ShowDialog

        If Result Then
            lnkLogin.Text = frm.txtUsername.Text
            DropdownArrow.Visibility = Visibility.Visible
            CurrentWebApi.Username = frm.txtUsername.Text
            CurrentWebApi.Password = frm.txtPassword.Password
            LoggedIn = True
            If UploadAvailable Then cmdUpload.IsEnabled = True
            If DownloadAvailable Then cmdDownload.IsEnabled = True
            ' Runs after Username is set above, so the DAN prefix is applied to the newly entered
            ' ID.
            If SyncType = eSyncType.DAN Then lnkLogin.Text = "DAN ID " & clsDan.Username
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Prepares the UI for a transfer: clears and shows the label, resets the bar, hides the
    ''' Deepblu option and disables both buttons until HideStatus runs.
    ''' </summary>
    Private Sub ShowStatus()
        lblStatus.Text = ""
        lblStatus.Visibility = Visibility.Visible
        lnkErrorLog.Visibility = Visibility.Collapsed
        ProgressBar1.Value = 0
        ProgressBar1.IsIndeterminate = False
        ProgressBar1.Visibility = Visibility.Visible
        chkNewDives.Visibility = Visibility.Collapsed
        SystemTools.TaskbarHideProgress()
        cmdUpload.IsEnabled = False
        cmdDownload.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Shorthand for a hide that is not an error.
    ''' </summary>
    Private Sub HideStatus(ByVal DelayedStatus As Boolean)
        HideStatus(DelayedStatus, False)
    End Sub

    ''' <summary>
    ''' Ends a transfer's UI state. It re-enables the available buttons and hides the progress bar,
    ''' then shows sync info for cloud targets or hides the label for the others.
    ''' </summary>
    Private Sub HideStatus(ByVal DelayedStatus As Boolean, ByVal WithError As Boolean)
        If UploadAvailable Then cmdUpload.IsEnabled = True
        If DownloadAvailable Then cmdDownload.IsEnabled = True
        ProgressBar1.Value = 0
        ProgressBar1.Visibility = Visibility.Collapsed
        SystemTools.TaskbarHideProgress()

        ' Cloud targets keep the label visible: unless reporting an error, it shows the last sync
        ' device and time. Download is allowed whenever the logbook is empty; otherwise it follows
        ' SyncInfo.Available.
        If SyncType = eSyncType.Dropbox OrElse SyncType = eSyncType.OneDrive OrElse SyncType = eSyncType.OwnCloud OrElse SyncType = eSyncType.GDrive OrElse SyncType = eSyncType.iCloud Then
            If Not WithError Then
                If clsDropbox.SyncInfo.Available Then
                    lblStatus.Text = lngDLL.LoadText(21511, clsDropbox.SyncInfo.DeviceName, clsDropbox.SyncInfo.Updated)
                Else
                    lblStatus.Text = ""
                End If
            End If
            If IsEmptyDB Then
                DownloadAvailable = True
            Else
                DownloadAvailable = clsDropbox.SyncInfo.Available
            End If

            ' Overrides the enabling done at the top for cloud targets, so a target with no sync
            ' info and existing data ends up with download disabled.
            cmdDownload.IsEnabled = DownloadAvailable
        Else
            ' Delayed hide: the label keeps its result text until StatusTimer_Tick collapses it 3
            ' seconds later.
            If DelayedStatus Then
                StatusTimer.Enabled = True
            Else
                lblStatus.Visibility = Visibility.Collapsed
                If SyncType = eSyncType.Deepblu Then chkNewDives.Visibility = Visibility.Visible
            End If
        End If

    End Sub

    Public Delegate Sub DelgUpdateStatus(ByVal strMsg As String)
    ''' <summary>
    ''' UI-thread target of clsDropbox_SyncInfoChanged. For cloud targets it also applies the
    ''' DownloadAvailable value computed there.
    ''' </summary>
    Private Sub UpdateStatus(ByVal strMsg As String)
        lblStatus.Text = strMsg
        If SyncType = eSyncType.Dropbox OrElse SyncType = eSyncType.OneDrive OrElse SyncType = eSyncType.OwnCloud OrElse SyncType = eSyncType.GDrive OrElse SyncType = eSyncType.iCloud Then cmdDownload.IsEnabled = DownloadAvailable
    End Sub

    ''' <summary>
    ''' Collapses the label, restores the Deepblu option and stops the timer, so each
    ''' HideStatus(True) produces one tick.
    ''' </summary>
    Private Sub StatusTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles StatusTimer.Tick
        lblStatus.Visibility = Visibility.Collapsed
        If SyncType = eSyncType.Deepblu Then chkNewDives.Visibility = Visibility.Visible
        StatusTimer.Enabled = False
    End Sub

    Private Sub lnkInfo_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles lnkInfo.Click
        Call Tools.Web.OpenWebsite(CurrentWebApi.Website)
    End Sub

    ''' <summary>
    ''' When logged in, the account menu opens anchored to stkLogin; otherwise the login dialog is
    ''' shown.
    ''' </summary>
    Private Sub lnkLogin_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles lnkLogin.Click
        If LoggedIn Then
            stkLogin.ContextMenu.PlacementTarget = stkLogin
            stkLogin.ContextMenu.IsOpen = True
        Else
            Call ShowLoginForm()
        End If
    End Sub

    Private Sub lnkErrorLog_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles lnkErrorLog.Click
        ' Process.Start opens the log file path with the shell's default handler.
        If IO.File.Exists(CurrentWebApi.ErrorLog) Then
            Call Process.Start(CurrentWebApi.ErrorLog)
        Else
            MessageBox.Show("Logfile not found.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub mnuProfile_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuProfile.Click
        Tools.Web.OpenWebsite(CurrentWebApi.ProfileUrl)
    End Sub

    Private Sub mnuLogin_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuLogin.Click
        Call ShowLoginForm()
    End Sub

    Private Sub mnuRegister_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuRegister.Click
        Tools.Web.OpenWebsite(CurrentWebApi.RegisterUrl)
    End Sub

    ''' <summary>
    ''' Clears the credentials and persists the empty values immediately through SaveSettings, then
    ''' resets the UI to the logged-out state frmWeb_Loaded uses.
    ''' </summary>
    Private Sub mnuLogout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuLogout.Click
        CurrentWebApi.Username = ""
        CurrentWebApi.Password = ""
        SaveSettings()
        imgLogin.Source = Nothing
        lnkLogin.Text = lngDLL.LoadText(21119)
        DropdownArrow.Visibility = Windows.Visibility.Collapsed
        LoggedIn = False
        cmdUpload.IsEnabled = False
        cmdDownload.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Handles both Checked and Unchecked, so the Uemis client always holds the checkbox's current
    ''' state.
    ''' </summary>
    Private Sub chkKeepDiveNumbers_Checked(sender As Object, e As RoutedEventArgs) Handles chkKeepDiveNumbers.Checked, chkKeepDiveNumbers.Unchecked
        clsUemis.KeepDiveNumbers = chkKeepDiveNumbers.IsChecked
    End Sub

    ''' <summary>
    ''' Also shows the start label and combo only while updating is checked.
    ''' </summary>
    Private Sub chkUpdateDives_Checked(sender As Object, e As RoutedEventArgs) Handles chkUpdateDives.Checked, chkUpdateDives.Unchecked
        clsUemis.UpdateDives = chkUpdateDives.IsChecked
        lblUpdateStart.Visibility = Format.BooleanToVisibility(chkUpdateDives.IsChecked)
        cmbUpdate.Visibility = Format.BooleanToVisibility(chkUpdateDives.IsChecked)
    End Sub

    ''' <summary>
    ''' For Uemis, the options are hidden while the status label is visible and restored when it is
    ''' hidden. The start label and combo return only if updating is checked.
    ''' </summary>
    Private Sub lblStatus_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles lblStatus.IsVisibleChanged
        If SyncType = eSyncType.Uemis Then
            If lblStatus.Visibility = Visibility.Visible Then
                chkKeepDiveNumbers.Visibility = Visibility.Collapsed
                chkUpdateDives.Visibility = Visibility.Collapsed
                chkOnlyNewDives.Visibility = Visibility.Collapsed
                lblUpdateStart.Visibility = Visibility.Collapsed
                cmbUpdate.Visibility = Visibility.Collapsed
            Else
                chkKeepDiveNumbers.Visibility = Visibility.Visible
                chkUpdateDives.Visibility = Visibility.Visible
                chkOnlyNewDives.Visibility = Visibility.Visible
                lblUpdateStart.Visibility = Format.BooleanToVisibility(chkUpdateDives.IsChecked)
                cmbUpdate.Visibility = Format.BooleanToVisibility(chkUpdateDives.IsChecked)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens a help page whose address comes from Tools.Web.GetRedirectURL.
    ''' </summary>
    Private Sub lnkFolderOffline_Click(ByVal sender As Object, e As RoutedEventArgs) Handles lnkFolderOffline.Click
        Call Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(154))
    End Sub

    ''' <summary>
    ''' Shared by the link and the toolbar button. The browser starts in the current sync folder if
    ''' it exists, else in the user profile.
    ''' </summary>
    Private Sub lnkSelectFolder_Click(sender As Object, e As RoutedEventArgs) Handles lnkSelectFolder.Click, tbbSelectFolder.Click
        Dim frm As New Forms.FolderBrowserDialog
        Dim Folder As String

        frm.Description = lngDLL.LoadText(21516, SyncType.ToString)
        If IO.Directory.Exists(clsDropbox.ObtavanFolder) Then
            frm.SelectedPath = clsDropbox.ObtavanFolder
        Else
            frm.SelectedPath = Tools.File.GetSpecialFolder(Environment.SpecialFolder.UserProfile)
        End If

        If frm.ShowDialog = Forms.DialogResult.OK Then
            Folder = frm.SelectedPath
            ' If the chosen folder ends in "Obtavan", its parent is stored instead; for example
            ' "D:\Cloud\Obtavan" becomes "D:\Cloud".
            If Folder.EndsWith("Obtavan") Then Folder = Folder.Substring(0, Folder.LastIndexOf("\"))
            Select Case SyncType
                Case eSyncType.Dropbox
                    Settings.SaveString("Sync", "FolderDropbox", Folder)
                Case eSyncType.OneDrive
                    Settings.SaveString("Sync", "FolderOneDrive", Folder)
                Case eSyncType.GDrive
                    Settings.SaveString("Sync", "FolderGDrive", Folder)
                Case eSyncType.OwnCloud
                    Settings.SaveString("Sync", "FolderOwnCloud", Folder)
                Case eSyncType.iCloud
                    Settings.SaveString("Sync", "FolderiCloud", Folder)
            End Select
            ' Re-runs the Loaded handler so the client is rebuilt with the newly saved folder and
            ' the status is refreshed.
            frmWeb_Loaded(Nothing, Nothing)
        End If

    End Sub

#End Region

End Class
End Namespace
