' Lets the user move logbook data between this program and one of three targets, chosen by
' SyncType before the window loads: iPhone over the network, Android through an exchange file, or
' Touch through a local app data folder. Loaded shows the matching panel and creates only the
' matching sync object. That object's events (device lists, resolution, progress, errors,
' completion) then drive the buttons, labels and progress bars. Every transfer starts by setting
' SyncDirection, clearing ErrorHappened and disabling its buttons; the matching TransferComplete
' handler turns them back on and, for a receive with no error, raises DataHasChanged. StatusTimer
' hides the status label three seconds after a result or error.
Imports System.ComponentModel
Imports System.Net
Imports System.Windows
Imports System.Windows.Media
Imports Alrevo.Controls
Imports Alrevo.Sync
Imports Alrevo.Tools

Namespace Alrevo
''' <summary>
''' Controls used here by name, such as panTouch, cmbDevice and the cmd buttons, come from the
''' window's markup. Most handlers branch on SyncType because the three panels share this one class.
''' </summary>
Public Class frmSync

#Region "Declarations"

    ''' <summary>
    ''' Raised by the three TransferComplete handlers only when SyncDirection is Receive and
    ''' ErrorHappened is False. It passes this window, so a listener can tell where the changed data
    ''' came from.
    ''' </summary>
    Event DataHasChanged(SourceForm As Window)
    ''' <summary>
    ''' Matches the signature of UpdateStatus, so the iPhone error handlers can marshal it onto the
    ''' UI thread with Dispatcher.Invoke when an event arrives from another thread.
    ''' </summary>
    Delegate Sub DelgUpdateStatus(strMsg As String)
    ''' <summary>
    ''' Set at the start of each send or receive and read later by the TransferComplete handlers to
    ''' choose the result text and decide whether to raise DataHasChanged.
    ''' </summary>
    Enum eSycnDirection
        Send
        Receive
    End Enum
    ''' <summary>
    ''' Touch is the first member, so its value is 0, and it is what SyncType holds if the caller
    ''' never assigns it.
    ''' </summary>
    Enum eSyncType
        Touch
        iPhone
        Android
    End Enum

    ''' <summary>
    ''' Height of the glass band at the top of the window. SourceInitialized extends the frame by
    ''' this amount, and ModifyForXP and ModifyFor10 set it to 0 after shrinking the window by it.
    ''' </summary>
    Private GlassSizeTop As Integer = 30
    ''' <summary>
    ''' Empty means no device is chosen. For iPhone it holds a DeviceList key, or "iPhone" after a
    ''' manual address is entered, and it doubles as the settings key under Sync\iPhone that stores
    ''' that device's pair code. For Touch it is set in Loaded only when the app is installed.
    ''' </summary>
    Private strDeviceName As String = ""
    ''' <summary>
    ''' Fallback message that RefreshPanels shows when strDeviceName is empty; Loaded and
    ''' SetAnroidFormat set it per mode.
    ''' </summary>
    Private strInfo As String = ""
    ''' <summary>
    ''' Cleared at the start of each transfer and set by the error handlers, so the later
    ''' TransferComplete shows no success text and raises no DataHasChanged.
    ''' </summary>
    Private ErrorHappened As Boolean
    Private SyncDirection As eSycnDirection

    ''' <summary>
    ''' Loaded sets the interval to 3000 ms. Each end of a transfer or error enables the timer, and
    ''' its first Tick hides the status label and disables it again, so it fires once per enabling.
    ''' </summary>
    Private WithEvents StatusTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Only the sync object matching SyncType is created in Loaded; the other two stay Nothing for
    ''' the life of the window, so code that uses one of them has to run on a path of its own mode.
    ''' </summary>
    Private WithEvents iPhoneSync As Sync.iPhone
    Private WithEvents AndroidSync As Sync.Android
    Private WithEvents clsTouch As Sync.Touch
    ''' <summary>
    ''' One-shot delay for the notice shown when BonjourAvailable is False; the Tick stops the timer
    ''' before showing the message box.
    ''' </summary>
    Private WithEvents MessageBoxTimer As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Must be set before the window is shown, because Loaded, ContentRendered, Closing and most
    ''' handlers branch on it.
    ''' </summary>
    Public Property SyncType As eSyncType

#End Region
#Region "Window"

    ''' <summary>
    ''' Prepares the window for the chosen SyncType. Translate runs before the Select so that the
    ''' Touch branch can overwrite the btnCopy and btnConfigure captions it set. For iPhone and
    ''' Touch the panel message is refreshed here; Android waits for ContentRendered, where the
    ''' device search starts and the format texts are applied.
    ''' </summary>
    Private Sub frmSync_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        StatusTimer.Enabled = False
        ' 3000 ms is how long a result or error stays visible before StatusTimer_Tick hides it.
        StatusTimer.Interval = 3000

        ' Modify for Screens below Vista
        If SystemTools.RunsOnVista = False OrElse SystemTools.AppIsThemed = False Then ModifyForXP()

        ' Modify for Windows 10 and Visual Styles
        If SystemTools.RunsOnWin10 AndAlso SystemTools.AppIsThemed Then ModifyFor10()

        If Common.IsRegistered = False Then lblInfo.Visibility = Visibility.Visible
        Database.FillUUIDs()
        Translate()

        ' Run an action based on the sync type
        paniPhone.Visibility = Visibility.Collapsed
        ' All four panels are collapsed first so that only the one chosen below is shown; panInfo
        ' opens later through btnInfo.
        panAndroid.Visibility = Visibility.Collapsed
        panTouch.Visibility = Visibility.Collapsed
        panInfo.Visibility = Visibility.Collapsed

        Select Case SyncType
            Case eSyncType.iPhone
                ' When BonjourAvailable is False the window still opens and starts its search;
                ' only a notice is queued.
                If Sync.iPhone.BonjourAvailable = False Then
                    ' Make sure the message box is visible even before the window is initialized
                    MessageBoxTimer.Interval = 500
                    MessageBoxTimer.Start()
                End If
                paniPhone.Visibility = Visibility.Visible
                ' The title reuses one language text and swaps the word "iPhone" for the target of
                ' each mode; the Android and Touch branches do the same.
                Title = Common.lngDLL.LoadText(12302).Replace("iPhone", "iOS")
                piciPhone.Source = SystemTools.GetImageFromResource("Sync\Images\iPhone1.png")
                lnkWebsite.Text = "www.moremobilesoftware.com"
                lnkWebsite.Visibility = Visibility.Visible
                lnkInfo2.Visibility = Visibility.Visible
                ' Send, receive, backup and restore stay disabled until DeviceResolved, or a
                ' manual address in btnConfigure_Click, enables them.
                cmdSendiPhone.IsEnabled = False
                cmdReceiveiPhone.IsEnabled = False
                btnBackup.IsEnabled = False
                btnRestore.IsEnabled = False
                btnConfigure.Visibility = Visibility.Visible
                btnBackup.Visibility = Visibility.Visible
                btnRestore.Visibility = Visibility.Visible
                strInfo = Common.lngDLL.LoadText(12303)
                iPhoneSync = New Sync.iPhone
                ' This default database path is replaced before every transfer: send and receive
                ' set SQLiteDB to an empty string, and backup and restore set it to the chosen
                ' file.
                iPhoneSync.SQLiteDB = Common.AppDataPath & File.FileOnly(Common.LogFile, True) & ".sql"
                ' Starts the device search and hands over the window's Dispatcher; results arrive
                ' through DeviceListUpdated.
                iPhoneSync.GetDevices(Dispatcher)
                ' No device is known yet, so the panel shows strInfo.
                RefreshPanels()

            Case eSyncType.Android
                panAndroid.Visibility = Visibility.Visible
                Title = Common.lngDLL.LoadText(12302).Replace("iPhone", "Android")
                lnkWebsite.Text = "Download from Google Play Store"
                strInfo = "Save the file to the SD card on your device"
                lnkWebsite.Visibility = Visibility.Visible
                btnConfigure.Visibility = Visibility.Collapsed
                ' Unlike the other two, the Android object receives this window in its
                ' constructor. Its device search starts in ContentRendered, not here.
                AndroidSync = New Sync.Android(Me)
                ' Falls back to "AlreVo" when the key is absent. Any stored value other than
                ' the four names saved by the mnu handlers becomes None, which SetAnroidFormat
                ' shows with no format checked.
                Select Case Settings.GetString("Sync", "AndroidFormat", "AlreVo")
                    Case "AlreVo"
                        AndroidSync.AndroidFormat = Sync.Android.eAndroidFormat.AlreVo
                    Case "ObtaVan"
                        AndroidSync.AndroidFormat = Sync.Android.eAndroidFormat.ObtaVan
                    Case "ScubaLog"
                        AndroidSync.AndroidFormat = Sync.Android.eAndroidFormat.ScubaLog
                    Case "DiveMate"
                        AndroidSync.AndroidFormat = Sync.Android.eAndroidFormat.DiveMate
                    Case Else
                        AndroidSync.AndroidFormat = Sync.Android.eAndroidFormat.None
                End Select

            Case eSyncType.Touch
                panTouch.Visibility = Visibility.Visible
                Title = Common.lngDLL.LoadText(12302).Replace("iPhone", "Diving Log Touch")
                lnkWebsite.Text = "Download from Windows Store"
                lnkWebsite.Visibility = Visibility.Visible
                btnConfigure.Visibility = Visibility.Collapsed
                clsTouch = New Sync.Touch
                ' With the app installed, exports and imports go straight to its data and the
                ' logbook list is offered. Without it, every export and import goes through a file
                ' dialog, so import stays enabled.
                If clsTouch.IsAppInstalled Then
                    btnExportTouch.Visibility = Visibility.Visible
                    btnImportTouch.Visibility = Visibility.Visible
                    strInfo = Common.lngDLL.LoadText(12333)
                    strDeviceName = "Diving Log"
                    picTouch.Cursor = System.Windows.Input.Cursors.Hand
                    btnInfo.Visibility = Visibility.Visible
                    lstLogbook.Visibility = Visibility.Visible
                    txtInfo.Visibility = Visibility.Collapsed
                    btnCopy.Content = Common.lngDLL.LoadText(4556)
                    btnConfigure.Content = Common.lngDLL.LoadText(12337)
                    btnConfigure.Visibility = Visibility.Visible
                    ' Import is offered only when the app's local file exists;
                    ' TouchSync_TransferComplete and the cancelled-dialog paths repeat this rule.
                    cmdImportTouch.IsEnabled = clsTouch.LocalFileExists
                Else
                    btnExportTouch.Visibility = Visibility.Collapsed
                    btnImportTouch.Visibility = Visibility.Collapsed
                    strInfo = Common.lngDLL.LoadText(12334)
                    strDeviceName = ""
                    picTouch.Cursor = Nothing
                    btnInfo.Visibility = Visibility.Collapsed
                    cmdImportTouch.IsEnabled = True
                End If
                RefreshPanels()

        End Select

    End Sub
    ''' <summary>
    ''' Runs after the first render, so the Android device search and the format texts start once
    ''' the window is visible. SetAnroidFormat relies on AndroidFormat having been set in Loaded.
    ''' Example: a stored "ScubaLog" checks mnuScubaLog and loads its info text.
    ''' </summary>
    Private Sub frmSync_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        Select Case SyncType
            Case eSyncType.Android
                AndroidSync.GetDevices()
                SetAnroidFormat()
        End Select
    End Sub
    ''' <summary>
    ''' Extends the glass frame GlassSizeTop down from the top, and does so only while desktop
    ''' composition is on.
    ''' </summary>
    Private Sub frmSync_SourceInitialized(sender As Object, e As EventArgs) Handles Me.SourceInitialized
        If Tools.AeroGlass.IsCompositionEnabled Then
            Tools.AeroGlass.ExtendGlass(Me, New Thickness(0, GlassSizeTop, 0, 0))
        End If
    End Sub
    ''' <summary>
    ''' Activated and Deactivated swap the background between the active and inactive caption
    ''' gradients. ModifyForAeroBasic ignores both unless composition is off on a themed Vista or
    ''' later system.
    ''' </summary>
    Private Sub frmSync_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ModifyForAeroBasic(True)
    End Sub
    Private Sub frmSync_Deactivated(sender As Object, e As EventArgs) Handles Me.Deactivated
        ModifyForAeroBasic(False)
    End Sub
    ''' <summary>
    ''' DragMove runs only when the click's source is the window named frmSync itself, so clicks on
    ''' child controls keep their own behavior.
    ''' </summary>
    Private Sub frmSync_MouseLeftButtonDown(ByVal sender As Object, _
                         ByVal e As System.Windows.Input.MouseButtonEventArgs) _
                         Handles Me.MouseLeftButtonDown
        'Allows Moving the window when there is no titlebar
        If TypeOf e.Source Is Window And e.Source.Name = "frmSync" Then DragMove()
    End Sub
    ''' <summary>
    ''' Ends the device search of the active mode before closing. The iPhone call sits in an empty
    ''' Try, so an exception from it still lets the window close. Touch has no search to stop.
    ''' </summary>
    Private Sub frmSync_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Select Case SyncType
            Case eSyncType.iPhone
                Try
                    iPhoneSync.StopSearch()
                Catch ex As Exception

                End Try
            Case eSyncType.Android
                AndroidSync.StopSearch()
        End Select
    End Sub

#End Region
#Region "Sub & Functions"

    ''' <summary>
    ''' Removes the glass row and shrinks the window by the band height. Example with the starting
    ''' GlassSizeTop of 30: Height drops by 30 and Width by 30 * 1.5 = 45. Because GlassSizeTop
    ''' becomes 0, a later call to either Modify method shrinks nothing further.
    ''' </summary>
    Private Sub ModifyForXP()

        Dim OldGlassSize As Integer

        OldGlassSize = GlassSizeTop
        GlassSizeTop = 0
        grdMain.RowDefinitions(0).Height = New GridLength(0)
        Height -= OldGlassSize
        Width -= (OldGlassSize * 1.5)

    End Sub
    ''' <summary>
    ''' Same as ModifyForXP, except that Width shrinks by the band height alone; with 30, both
    ''' Height and Width drop by 30.
    ''' </summary>
    Private Sub ModifyFor10()

        Dim OldGlassSize As Integer

        OldGlassSize = GlassSizeTop
        GlassSizeTop = 0
        grdMain.RowDefinitions(0).Height = New GridLength(0)
        Height -= OldGlassSize
        Width -= (OldGlassSize)

    End Sub
    ''' <summary>
    ''' Applies only when glass is off but the app is themed on Vista or later. The caption gradient
    ''' brushes then give the background its color, one for the focused window and one for the
    ''' unfocused.
    ''' </summary>
    Private Sub ModifyForAeroBasic(HasFocus As Boolean)

        If Tools.AeroGlass.IsCompositionEnabled = False _
            AndAlso SystemTools.AppIsThemed AndAlso SystemTools.RunsOnVista Then

            If HasFocus Then
                Background = SystemColors.GradientActiveCaptionBrush
            Else
                Background = SystemColors.GradientInactiveCaptionBrush
            End If

        End If

    End Sub
    ''' <summary>
    ''' Captions the shared buttons and the command links of all three panels regardless of
    ''' SyncType. Only the Touch branch of Loaded overrides two of these afterwards.
    ''' </summary>
    Private Sub Translate()

        Dim lngDLL As Language = Common.lngDLL

        btnClose.Content = lngDLL.LoadText(12301)
        btnInfo.Content = lngDLL.LoadText(2113)
        btnCopy.Content = lngDLL.LoadText(18096)
        btnRefresh.Content = lngDLL.LoadText(5203)
        btnConfigure.Content = lngDLL.LoadText(12329)
        cmdSendiPhone.Text = lngDLL.LoadText(12304)
        cmdSendiPhone.Description = lngDLL.LoadText(12305)
        cmdReceiveiPhone.Text = lngDLL.LoadText(12306)
        cmdReceiveiPhone.Description = lngDLL.LoadText(12307)
        cmdSendAndroid.Text = lngDLL.LoadText(12321)
        cmdSendAndroid.Description = lngDLL.LoadText(12322)
        cmdReceiveAndroid.Text = lngDLL.LoadText(12323)
        cmdReceiveAndroid.Description = lngDLL.LoadText(12324)
        cmdExportTouch.Text = lngDLL.LoadText(2018)
        cmdExportTouch.Description = lngDLL.LoadText(12335)
        cmdImportTouch.Text = lngDLL.LoadText(2012)
        cmdImportTouch.Description = lngDLL.LoadText(12336)

        lngDLL = Nothing
    End Sub
    ''' <summary>
    ''' Writes the panel message for the current mode from strDeviceName and strInfo. For iPhone
    ''' there are three cases. One device with the combo hidden shows its name at 18 pt. Several
    ''' devices with the combo visible show a fixed language text at 14 pt. No device shows strInfo
    ''' at 14 pt.
    ''' </summary>
    Private Sub RefreshPanels()

        Select Case SyncType
            Case eSyncType.iPhone
                If strDeviceName <> "" And cmbDevice.Visibility = Visibility.Collapsed Then
                    lblMessageiPhone.FontSize = 18
                    lblMessageiPhone.Text = strDeviceName
                ElseIf strDeviceName <> "" And cmbDevice.Visibility = Visibility.Visible Then
                    lblMessageiPhone.FontSize = 14
                    lblMessageiPhone.Text = Common.lngDLL.LoadText(12308)
                Else
                    lblMessageiPhone.FontSize = 14
                    lblMessageiPhone.Text = strInfo
                End If
            Case eSyncType.Android
                If strDeviceName <> "" Then
                    lblMessageAndroid.FontSize = 18
                    lblMessageAndroid.Text = strDeviceName
                Else
                    lblMessageAndroid.FontSize = 14
                    lblMessageAndroid.Text = strInfo
                End If
                ' For Android, more than one device replaces the message with cmbAndroidDevice.
                ' Example: three devices fill items 0 to 2 and select index 2, the last. The send
                ' and receive handlers treat a selection at index 0 as a case that needs a file
                ' dialog.
                If AndroidSync.DeviceList.Count > 1 Then
                    cmbAndroidDevice.Items.Clear()
                    For Each dev In AndroidSync.DeviceList
                        cmbAndroidDevice.Items.Add(dev)
                    Next
                    cmbAndroidDevice.SelectedIndex = cmbAndroidDevice.Items.Count - 1
                    lblMessageAndroid.Visibility = Visibility.Collapsed
                    cmbAndroidDevice.Visibility = Visibility.Visible
                Else
                    lblMessageAndroid.Visibility = Visibility.Visible
                    cmbAndroidDevice.Visibility = Visibility.Collapsed
                End If
            ' Touch always shows strInfo at 14 pt.
            Case eSyncType.Touch
                lblMessageTouch.FontSize = 14
                lblMessageTouch.Text = strInfo
        End Select

    End Sub

#End Region
#Region "iPhone"

    ''' <summary>
    ''' Starts an iPhone send. A device name or at least one combo entry is required; otherwise a
    ''' stop message appears and nothing else changes.
    ''' </summary>
    Private Sub cmdSendiPhone_Click(sender As Object, e As RoutedEventArgs) Handles cmdSendiPhone.Click

        SyncDirection = eSycnDirection.Send

        ' A manual address from btnConfigure_Click sets strDeviceName to "iPhone", so this check
        ' passes without discovery.
        If strDeviceName = "" And cmbDevice.Items.Count = 0 Then
            MessageBox.Show(Common.lngDLL.LoadText(12316), Title,
                            MessageBoxButton.OK, MessageBoxImage.Stop)
            Exit Sub
        End If

        If Common.IsRegistered = False Then lblInfo.Visibility = Visibility.Visible
        Database.FillUUIDs()

        ' Get the last code that the user entered
        Dim PairCode As String = Settings.GetString("Sync\iPhone", strDeviceName, "0000")
        ' GetString already falls back to "0000" for an absent entry; this line also covers a
        ' Nothing result.
        If IsNothing(PairCode) Then PairCode = "0000"
        ' An empty path is the default file beside the logbook, not one chosen for a backup or restore.
        iPhoneSync.SQLiteDB = ""
        iPhoneSync.DeleteSQLiteDB = False
        ' The code is read per device name. PairingRequired stores a newly entered code under the
        ' same strDeviceName key and retries the command.
        iPhoneSync.PairCode = PairCode

        ' Set the form settings before sending
        lblStatusiPhone.Text = ""
        lblStatusiPhone.Visibility = Visibility.Visible
        ProgressiPhone.Value = 0
        ProgressiPhone.IsIndeterminate = False
        ProgressiPhone.Visibility = Visibility.Visible
        ' Cleared so that an error from a previous run cannot suppress this run's result.
        ErrorHappened = False
        ' All four iPhone buttons stay disabled until iPhoneSync_TransferComplete re-enables them
        ' for a device that is still chosen.
        cmdSendiPhone.IsEnabled = False
        cmdReceiveiPhone.IsEnabled = False
        btnBackup.IsEnabled = False
        btnRestore.IsEnabled = False

        ' Start sending the file
        iPhoneSync.SendToDevice()

    End Sub
    ''' <summary>
    ''' Same preparation as cmdSendiPhone_Click plus a quick backup. SyncDirection Receive makes
    ''' TransferComplete raise DataHasChanged when no error was reported.
    ''' </summary>
    Private Sub cmdReceiveiPhone_Click(sender As Object, e As RoutedEventArgs) Handles cmdReceiveiPhone.Click

        SyncDirection = eSycnDirection.Receive

        If strDeviceName = "" And cmbDevice.Items.Count = 0 Then
            MessageBox.Show(Common.lngDLL.LoadText(12316), Title,
                            MessageBoxButton.OK, MessageBoxImage.Stop)
            Exit Sub
        End If

        If Common.IsRegistered = False Then lblInfo.Visibility = Visibility.Visible
        Database.FillUUIDs()

        ' Always backup before doing the sync
        Backup.QuickBackup()

        ' Get the last code that the user entered
        Dim PairCode As String = Settings.GetString("Sync\iPhone", strDeviceName, "0000")
        If IsNothing(PairCode) Then PairCode = "0000"
        iPhoneSync.SQLiteDB = ""
        iPhoneSync.DeleteSQLiteDB = False
        iPhoneSync.PairCode = PairCode

        ' Set the form settings before receiving
        lblStatusiPhone.Text = ""
        lblStatusiPhone.Visibility = Visibility.Visible
        ProgressiPhone.Value = 0
        ProgressiPhone.IsIndeterminate = False
        ProgressiPhone.Visibility = Visibility.Visible
        ErrorHappened = False
        cmdSendiPhone.IsEnabled = False
        cmdReceiveiPhone.IsEnabled = False
        btnBackup.IsEnabled = False
        btnRestore.IsEnabled = False

        ' Start receiving the file
        iPhoneSync.ReceiveFromDevice()

    End Sub

#End Region
#Region "Android"

    ''' <summary>
    ''' Starts an Android send. The file dialog appears only when no device is connected or when the
    ''' combo shows index 0. A cancelled dialog returns before any control is changed.
    ''' </summary>
    Private Sub cmdSendAndroid_Click(sender As Object, e As RoutedEventArgs) Handles cmdSendAndroid.Click

        ' Make sure the user selects a device if more than one is connected
        SyncDirection = eSycnDirection.Send
        If cmbAndroidDevice.Visibility = Visibility.Visible AndAlso cmbAndroidDevice.Items.Count > 0 Then
            ' With several devices, the chosen combo entry becomes the target before
            ' DeviceIsConnected is checked.
            AndroidSync.SelectedDevice = cmbAndroidDevice.SelectedItem
        End If

        ' Get the file from the user if necessary
        If AndroidSync.DeviceIsConnected = False OrElse _
            (cmbAndroidDevice.Visibility = Visibility.Visible AndAlso cmbAndroidDevice.SelectedIndex = 0) Then
            Dim SFD As New Microsoft.Win32.SaveFileDialog
            ' Suggests ObtaVanFile as the name and starts in the last folder stored under
            ' AndroidPath.
            SFD.FileName = AndroidSync.ObtaVanFile
            SFD.InitialDirectory = Settings.GetString("Sync", "AndroidPath", "")
            SFD.Filter = AndroidSync.FileFilter
            If SFD.ShowDialog <> True Then Exit Sub
            ' The chosen path becomes the exchange file, and its folder is stored in AndroidPath.
            ' The save dialog, the open dialog and lnkAndroid_Click all start from that folder.
            AndroidSync.ExchangeFile = SFD.FileName
            Settings.SaveString("Sync", "AndroidPath", File.PathOnly(SFD.FileName))
        End If

        ' Show the registration info if necessary
        If Common.IsRegistered = False Then lblInfo.Visibility = Visibility.Visible

        ' Set the form settings before sending
        lblStatusAndroid.Text = ""
        lblStatusAndroid.Visibility = Visibility.Visible
        ProgressAndroid.Value = 0
        ProgressAndroid.IsIndeterminate = False
        ProgressAndroid.Visibility = Visibility.Visible
        ErrorHappened = False
        ' Both Android buttons stay off until TransferComplete or ConnectionError sets them from
        ' ExportAvailable and ImportAvailable.
        cmdSendAndroid.IsEnabled = False
        cmdReceiveAndroid.IsEnabled = False

        ' Start sending the file
        AndroidSync.SendToDevice()

    End Sub
    ''' <summary>
    ''' Like cmdSendAndroid_Click, but the dialog appears when DeviceFileExists is False. The quick
    ''' backup runs only after a file is settled, so a cancelled dialog makes no backup.
    ''' </summary>
    Private Sub cmdReceiveAndroid_Click(sender As Object, e As RoutedEventArgs) Handles cmdReceiveAndroid.Click

        ' Make sure the user selects a device if more than one is connected
        SyncDirection = eSycnDirection.Receive
        If cmbAndroidDevice.Visibility = Visibility.Visible AndAlso cmbAndroidDevice.Items.Count > 0 Then
            AndroidSync.SelectedDevice = cmbAndroidDevice.SelectedItem
        End If

        ' Get the file from the user if necessary
        If AndroidSync.DeviceFileExists = False OrElse
            (cmbAndroidDevice.Visibility = Visibility.Visible AndAlso cmbAndroidDevice.SelectedIndex = 0) Then
            Dim OFD As New Microsoft.Win32.OpenFileDialog
            OFD.Filter = AndroidSync.FileFilter
            OFD.FileName = AndroidSync.ObtaVanFile
            OFD.InitialDirectory = Settings.GetString("Sync", "AndroidPath", "")
            If OFD.ShowDialog <> True Then Exit Sub
            AndroidSync.ExchangeFile = OFD.FileName
            Settings.SaveString("Sync", "AndroidPath", File.PathOnly(OFD.FileName))
        End If

        ' Always backup before doing the sync
        Backup.QuickBackup()

        ' Set the form settings before receiving
        lblStatusAndroid.Text = ""
        lblStatusAndroid.Visibility = Visibility.Visible
        ProgressAndroid.Value = 0
        ProgressAndroid.IsIndeterminate = False
        ProgressAndroid.Visibility = Visibility.Visible
        ErrorHappened = False
        cmdSendAndroid.IsEnabled = False
        cmdReceiveAndroid.IsEnabled = False

        ' Start receiving the file
        AndroidSync.ReceiveFromDevice()

    End Sub

#End Region
#Region "Touch"

    ''' <summary>
    ''' With the app installed the export goes straight to its data; otherwise ExportTouch(True)
    ''' asks for a target file.
    ''' </summary>
    Private Sub cmdExportTouch_Click(sender As Object, e As RoutedEventArgs) Handles cmdExportTouch.Click

        If clsTouch.IsAppInstalled Then
            ExportTouch()
        Else
            ExportTouch(True)
        End If

    End Sub
    Private Sub cmdImportTouch_Click(sender As Object, e As RoutedEventArgs) Handles cmdImportTouch.Click

        If clsTouch.IsAppInstalled Then
            ImportTouch()
        Else
            ImportTouch(True)
        End If

    End Sub
    ''' <summary>
    ''' Shared by cmdExportTouch_Click and btnExportTouch_Click. Controls are reset before the
    ''' branch, so the cancel path restores them by hand; a cancelled dialog starts no export and so
    ''' gets no TransferComplete.
    ''' </summary>
    Private Sub ExportTouch(Optional SelectFolder As Boolean = False)

        SyncDirection = eSycnDirection.Send
        If Common.IsRegistered = False Then lblInfo.Visibility = Visibility.Visible

        lblStatusTouch.Text = ""
        lblStatusTouch.Visibility = Visibility.Visible
        ProgressTouch.Value = 0
        ProgressTouch.IsIndeterminate = False
        ProgressTouch.Visibility = Visibility.Visible
        ErrorHappened = False
        cmdExportTouch.IsEnabled = False
        cmdImportTouch.IsEnabled = False
        ' The shortcut buttons stay hidden through the transfer. StatusTimer_Tick shows them again
        ' after the result has been displayed.
        btnExportTouch.Visibility = Visibility.Collapsed
        btnImportTouch.Visibility = Visibility.Collapsed

        If SelectFolder = False Then
            ' CloseApp runs before Export writes into the app's data; btnCopy_Click does the same
            ' before deleting a logbook file.
            clsTouch.CloseApp()
            clsTouch.Export()
        Else
            Dim SFD As New Microsoft.Win32.SaveFileDialog
            SFD.Filter = "Diving Log Touch (*.sql)|*.sql"
            ' Suggests the current logbook's name without its extension, and the filter supplies
            ' .sql. Example: for a logbook file C:\Data\Dives.log the suggestion is Dives.
            SFD.FileName = IO.Path.GetFileNameWithoutExtension(Common.LogFile)
            If SFD.ShowDialog = True Then
                clsTouch.Export(SFD.FileName)
            Else
                ' Restores the state Loaded set up: export is enabled, and import and the shortcut
                ' buttons follow the installed-app rule.
                cmdExportTouch.IsEnabled = True
                If clsTouch.IsAppInstalled Then
                    btnExportTouch.Visibility = Visibility.Visible
                    btnImportTouch.Visibility = Visibility.Visible
                    cmdImportTouch.IsEnabled = clsTouch.LocalFileExists
                Else
                    cmdImportTouch.IsEnabled = True
                End If
                ProgressTouch.Visibility = Visibility.Collapsed
            End If
        End If

    End Sub
    ''' <summary>
    ''' Shared by cmdImportTouch_Click and btnImportTouch_Click. The quick backup runs first, before
    ''' the file dialog, so a cancelled dialog still leaves a backup behind.
    ''' </summary>
    Private Sub ImportTouch(Optional SelectFolder As Boolean = False)

        SyncDirection = eSycnDirection.Receive

        ' Always backup before doing the sync
        Backup.QuickBackup()

        lblStatusTouch.Text = ""
        lblStatusTouch.Visibility = Visibility.Visible
        ProgressTouch.Value = 0
        ProgressTouch.IsIndeterminate = False
        ProgressTouch.Visibility = Visibility.Visible
        ErrorHappened = False
        cmdExportTouch.IsEnabled = False
        cmdImportTouch.IsEnabled = False
        btnExportTouch.Visibility = Visibility.Collapsed
        btnImportTouch.Visibility = Visibility.Collapsed

        If SelectFolder = False Then
            ' Without a file argument, Import reads from the app's own data.
            clsTouch.Import()
        Else
            Dim OFD As New Microsoft.Win32.OpenFileDialog
            OFD.Filter = "Diving Log Touch (*.sql)|*.sql"
            OFD.FileName = IO.Path.GetFileNameWithoutExtension(Common.LogFile)
            If OFD.ShowDialog = True Then
                clsTouch.Import(OFD.FileName)
            Else
                cmdExportTouch.IsEnabled = True
                If clsTouch.IsAppInstalled Then
                    btnExportTouch.Visibility = Visibility.Visible
                    btnImportTouch.Visibility = Visibility.Visible
                    cmdImportTouch.IsEnabled = clsTouch.LocalFileExists
                Else
                    cmdImportTouch.IsEnabled = True
                End If
                ProgressTouch.Visibility = Visibility.Collapsed
            End If
        End If

    End Sub

#End Region
#Region "Others"

    ''' <summary>
    ''' Toggles panInfo, using Tag as the state flag. Tag starts as Nothing, which VB compares as
    ''' unequal to "Info", so the first call opens the panel. Other handlers call this with Nothing
    ''' arguments and get the same toggle: if the panel was open, their call closes it.
    ''' </summary>
    Private Sub btnInfo_Click(sender As Object, e As RoutedEventArgs) Handles btnInfo.Click

        If btnInfo.Tag = "Info" Then
            panInfo.Visibility = Visibility.Collapsed
            btnInfo.Content = Common.lngDLL.LoadText(2113)
            btnInfo.Tag = ""
        Else
            panInfo.Visibility = Visibility.Visible
            btnInfo.Content = Common.lngDLL.LoadText(16002)
            btnInfo.Tag = "Info"
            ' Opening the panel refreshes its content through btnRefresh_Click: analytics text for
            ' iPhone and Android, the logbook list for Touch.
            btnRefresh_Click(Nothing, Nothing)
        End If

    End Sub
    ''' <summary>
    ''' One button with two jobs by mode. In Touch it deletes a logbook file; in the other modes it
    ''' copies the info text to the clipboard. Loaded relabels it for Touch.
    ''' </summary>
    Private Sub btnCopy_Click(sender As Object, e As RoutedEventArgs) Handles btnCopy.Click

        Select Case SyncType
            Case eSyncType.Touch
                ' Delete selected logbooks
                If lstLogbook.SelectedItems.Count > 0 Then
                    ' Only the first selected item is deleted; its Tag holds the full path set in
                    ' LoadLogbooks.
                    Dim LI As CheckedListViewItem = lstLogbook.SelectedItems(0)
                    ' Yes is passed as the dialog's default result.
                    If MessageBox.Show("Do you want to delete this logbook?" & vbCrLf & vbCrLf & LI.Text,
                                       "Delete Logbook",
                                       MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.Yes) _
                                        = MessageBoxResult.Yes Then
                        clsTouch.CloseApp()
                        System.IO.File.Delete(LI.Tag)
                        ' Reloading clears and refills the list; a new selection decides whether
                        ' btnCopy is enabled.
                        LoadLogbooks()
                    End If
                End If
            Case Else
                ' Copy info text to clipboard
                My.Computer.Clipboard.SetText(txtInfo.Text)
        End Select

    End Sub
    ''' <summary>
    ''' For Touch, opens the app's data folder. For iPhone, lets the user enter an address and port
    ''' by hand instead of relying on discovery.
    ''' </summary>
    Private Sub btnConfigure_Click(sender As Object, e As RoutedEventArgs) Handles btnConfigure.Click

        Select Case SyncType
            Case eSyncType.Touch
                clsTouch.OpenDataFolder()
            Case eSyncType.iPhone
                ' Choose a network device
                Dim frm As New frmConnect()
                frm.Owner = Me
                frm.txtIP.Text = Settings.GetString("Sync", "ManualIP", "")
                frm.txtPort.Text = Settings.GetString("Sync", "ManualPort", "")
                ' Valid input takes over the connection. OK with an unparsable address or a
                ' non-numeric port clears the stored address and restarts the search. Cancel
                ' changes nothing.
                If frm.ShowDialog = True Then
                    Dim IP As New IPAddress(0)
                    ' TryParse only checks the address; Parse runs again below to assign it.
                    If IPAddress.TryParse(frm.txtIP.Text, IP) AndAlso
                        IsNumeric(frm.txtPort.Text) Then
                        iPhoneSync.StopSearch()
                        iPhoneSync.Address = IPAddress.Parse(frm.txtIP.Text)
                        ' Port is assigned from the text through VB's implicit conversion, so
                        ' IsNumeric must hold first; example "8080".
                        iPhoneSync.Port = frm.txtPort.Text
                        ' The saved values prefill the dialog the next time it opens.
                        Settings.SaveString("Sync", "ManualIP", iPhoneSync.Address.ToString)
                        Settings.SaveString("Sync", "ManualPort", iPhoneSync.Port.ToString)
                        ' Populate device in UI
                        strDeviceName = "iPhone"
                        ' The fixed name "iPhone" marks the manual device, and
                        ' iPhoneSync_DeviceDisconnected recognises it and keeps the device chosen.
                        cmbDevice.Items.Add("iPhone")
                        cmdSendiPhone.IsEnabled = True
                        cmdReceiveiPhone.IsEnabled = True
                        ' Toggles the info panel (see btnInfo_Click), which refreshes the
                        ' analytics when it opens.
                        btnInfo_Click(Nothing, Nothing)
                    Else
                        ' Cancel connection to network device
                        iPhoneSync.Address = Nothing
                        iPhoneSync.Port = Nothing
                        ' Clearing the stored values leaves the dialog fields empty next time.
                        Settings.SaveString("Sync", "ManualIP", "")
                        Settings.SaveString("Sync", "ManualPort", "")
                        strDeviceName = ""
                        cmbDevice.Items.Clear()
                        cmdSendiPhone.IsEnabled = False
                        cmdReceiveiPhone.IsEnabled = False
                        ' Discovery resumes, and DeviceListUpdated rebuilds the device state.
                        iPhoneSync.GetDevices(Dispatcher)
                        btnInfo_Click(Nothing, Nothing)
                    End If
                End If
        End Select

    End Sub
    ''' <summary>
    ''' Saves the device's data into a file of the user's choice through DebugReceiveFromDevice. The
    ''' file dialog comes first, and cancelling it leaves everything untouched.
    ''' </summary>
    Private Sub btnBackup_Click(sender As Object, e As RoutedEventArgs) Handles btnBackup.Click

        ' Get the file from the user
        Dim SFD As New Microsoft.Win32.SaveFileDialog
        SFD.Filter = "SQLite (*.sql;*.sqlite;*.db3)|*.sql;*.sqlite;*.db3"
        SFD.FileName = "Backup.sql"
        If SFD.ShowDialog() = True Then

            btnInfo_Click(Nothing, Nothing)
            cmdSendiPhone.IsEnabled = False
            cmdReceiveiPhone.IsEnabled = False
            btnBackup.IsEnabled = False
            btnRestore.IsEnabled = False

            ' Get the last code that the user entered
            Dim PairCode As String = Settings.GetString("Sync\iPhone", strDeviceName, "0000")

            If IsNothing(PairCode) Then PairCode = "0000"
            iPhoneSync.PairCode = PairCode

            lblStatusiPhone.Text = ""
            lblStatusiPhone.Visibility = Visibility.Visible
            ProgressiPhone.Value = 0
            ProgressiPhone.IsIndeterminate = False
            ProgressiPhone.Visibility = Visibility.Visible
            ErrorHappened = False

            ' The chosen file replaces the default SQLiteDB path for this run only; the next send
            ' or receive sets it back to an empty string.
            iPhoneSync.SQLiteDB = SFD.FileName
            iPhoneSync.DeleteSQLiteDB = False
            iPhoneSync.DebugReceiveFromDevice()

        End If

    End Sub
    ''' <summary>
    ''' Mirror of btnBackup_Click: the chosen file is sent to the device with DebugSendToDevice.
    ''' </summary>
    Private Sub btnRestore_Click(sender As Object, e As RoutedEventArgs) Handles btnRestore.Click

        ' Get the file from the user
        Dim OFD As New Microsoft.Win32.OpenFileDialog
        OFD.Filter = "SQLite (*.sql;*.sqlite;*.db3)|*.sql;*.sqlite;*.db3"
        OFD.FileName = "Backup.sql"
        If OFD.ShowDialog = True Then

            btnInfo_Click(Nothing, Nothing)
            cmdSendiPhone.IsEnabled = False
            cmdReceiveiPhone.IsEnabled = False
            btnBackup.IsEnabled = False
            btnRestore.IsEnabled = False

            ' Get the last code that the user entered
            Dim PairCode As String = Settings.GetString("Sync\iPhone", strDeviceName, "0000")
            If IsNothing(PairCode) Then PairCode = "0000"
            iPhoneSync.PairCode = PairCode

            lblStatusiPhone.Text = ""
            lblStatusiPhone.Visibility = Visibility.Visible
            ProgressiPhone.Value = 0
            ProgressiPhone.IsIndeterminate = False
            ProgressiPhone.Visibility = Visibility.Visible
            ErrorHappened = False

            iPhoneSync.SQLiteDB = OFD.FileName
            iPhoneSync.DeleteSQLiteDB = False
            iPhoneSync.DebugSendToDevice()

        End If

    End Sub
    ''' <summary>
    ''' Fills the info panel with analytics text from the active sync object for iPhone and Android,
    ''' and with the logbook file list for Touch.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs) Handles btnRefresh.Click

        Select Case SyncType
            Case eSyncType.iPhone
                txtInfo.Text = iPhoneSync.GetAnalytics
            Case eSyncType.Android
                txtInfo.Text = AndroidSync.GetAnalytics
            Case eSyncType.Touch
                LoadLogbooks()
        End Select

    End Sub
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Close()
    End Sub

#End Region
#Region "iPhone Sync"

    ''' <summary>
    ''' Reacts to discovery results. With no devices and no open connection the form is reset; while
    ''' iPhoneSync reports Connected, an empty list changes nothing. One device is chosen and
    ''' resolved at once with the combo hidden. Several devices fill the visible combo, and setting
    ''' SelectedIndex to 0 raises cmbDevice_SelectionChanged, which resolves the first.
    ''' </summary>
    Private Sub iPhoneSync_DeviceListUpdated() Handles iPhoneSync.DeviceListUpdated

        If iPhoneSync.DeviceList.Count = 0 Then

            If iPhoneSync.Connected = False Then
                ' No device available, Reset the form and show no devices
                cmdSendiPhone.IsEnabled = False
                cmdReceiveiPhone.IsEnabled = False
                btnBackup.IsEnabled = False
                btnRestore.IsEnabled = False
                strDeviceName = ""
                piciPhone.Source = SystemTools.GetImageFromResource("Sync\Images\iPhone1.png")
                cmbDevice.Items.Clear()
                cmbDevice.Visibility = Visibility.Collapsed
                RefreshPanels()
            End If

        Else

            If iPhoneSync.DeviceList.Count = 1 Then
                ' Only a single device available, capture the device and call ResolveDevice
                cmbDevice.Items.Clear()
                ' With one key the loop runs once, so strDeviceName ends as that key.
                For Each strKey As String In iPhoneSync.DeviceList.Keys
                    strDeviceName = strKey
                    cmbDevice.Items.Add(strKey)
                Next
                piciPhone.Source = SystemTools.GetImageFromResource("Sync\Images\iPhone2.png")
                ' A hidden combo plus a name makes RefreshPanels show the name at 18 pt.
                cmbDevice.Visibility = Visibility.Collapsed
                RefreshPanels()
                ' Called directly because adding an item to the combo does not select it, so
                ' cmbDevice_SelectionChanged would never resolve it.
                iPhoneSync.ResolveDevice(strDeviceName)
            Else
                ' Update the combobox with devices
                cmbDevice.Items.Clear()
                For Each strKey As String In iPhoneSync.DeviceList.Keys
                    ' Example with keys A and B: the loop leaves strDeviceName as B. Setting
                    ' SelectedIndex to 0 then runs cmbDevice_SelectionChanged, which sets it back
                    ' to A and resolves A.
                    strDeviceName = strKey
                    cmbDevice.Items.Add(strKey)
                Next
                piciPhone.Source = SystemTools.GetImageFromResource("Sync\Images\iPhone2.png")
                cmbDevice.SelectedIndex = 0
                cmbDevice.Visibility = Visibility.Visible
                ' With the combo visible, RefreshPanels shows the prompt text rather than a device
                ' name.
                RefreshPanels()
            End If

        End If

    End Sub
    ''' <summary>
    ''' Resolution makes the device usable, so all four buttons are enabled. When there is more than
    ''' one endpoint the user picks one. The rows are added in IPList order, so the selected row
    ''' index maps straight back into IPList.
    ''' </summary>
    Private Sub iPhoneSync_DeviceResolved(IPList As List(Of Net.IPEndPoint)) Handles iPhoneSync.DeviceResolved

        ' Enable buttons
        cmdSendiPhone.IsEnabled = True
        cmdReceiveiPhone.IsEnabled = True
        btnBackup.IsEnabled = True
        btnRestore.IsEnabled = True

        If IPList.Count > 1 Then
            Dim frm As New frmIPSelection
            For Each EndPoint As Net.IPEndPoint In IPList
                Dim LI As New CheckedListViewItem(EndPoint.Address.ToString)
                LI.SubItems.Add(EndPoint.Port.ToString)
                frm.ListView1.Items.Add(LI)
            Next
            frm.Owner = Me
            frm.ListView1.SelectedIndex = 0
            frm.ShowDialog()
            ' Only a confirmed dialog with exactly one selected row changes Address and Port;
            ' otherwise they keep whatever iPhoneSync already had.
            If frm.DialogResult = True AndAlso frm.ListView1.SelectedItems.Count = 1 Then
                Dim i As Integer = frm.ListView1.SelectedIndex
                iPhoneSync.Address = IPList(i).Address
                iPhoneSync.Port = IPList(i).Port
            End If
        End If

    End Sub
    Private Sub iPhoneSync_DeviceConnected() Handles iPhoneSync.DeviceConnected

        lblStatusiPhone.Text = Common.lngDLL.LoadText(12309)

    End Sub
    Private Sub iPhoneSync_DeviceDisconnected() Handles iPhoneSync.DeviceDisconnected

        ' Device disconnected, Reset the form
        cmdSendiPhone.IsEnabled = False
        cmdReceiveiPhone.IsEnabled = False
        btnBackup.IsEnabled = False
        btnRestore.IsEnabled = False
        ' The connection is closed at the end of each transfer. A device that Bonjour still lists,
        ' or the address entered through btnConfigure, stays chosen, and TransferComplete enables
        ' the buttons again. Only a device that left while connected is taken off the form.
        If iPhoneSync.DeviceList.ContainsKey(strDeviceName) OrElse strDeviceName = "iPhone" Then Exit Sub
        strDeviceName = ""
        piciPhone.Source = SystemTools.GetImageFromResource("Sync\Images\iPhone1.png")
        cmbDevice.Items.Clear()
        cmbDevice.Visibility = Visibility.Collapsed
        RefreshPanels()

    End Sub
    ''' <summary>
    ''' Asks for a new pair code when the device requests one. A non-empty entry of any length other
    ''' than four becomes "0000": "12345" is stored as "0000", while four characters of any kind,
    ''' such as "ab12", are kept as typed. Cancel or an empty entry disconnects instead.
    ''' </summary>
    Private Sub iPhoneSync_PairingRequired() Handles iPhoneSync.PairingRequired

        Dim strNewPassword As String

        ' Show the dialog
        Dim frm As New frmTaskDialog
        frm.picIcon.Source = SystemTools.GetImageFromResource("Sync\Images\Sync32x32.png")
        frm.Title = Common.lngDLL.LoadText(12310)
        frm.lblHeader.Text = Common.lngDLL.LoadText(12311)
        frm.lblMessage.Text = Common.lngDLL.LoadText(12312)
        frm.Owner = Me
        frm.ShowDialog()

        ' Assign the code to the iPhoneSync object
        If frm.DialogResult = True AndAlso frm.txtInput.Text <> "" Then

            strNewPassword = frm.txtInput.Text
            If strNewPassword.Length <> 4 Then strNewPassword = "0000"

            ' Save the password for the current device
            Settings.SaveString("Sync\iPhone", strDeviceName, strNewPassword)

            ' Set the password for this instance
            iPhoneSync.PairCode = strNewPassword

            ' Redo the last command
            iPhoneSync.RedoCommand()

        Else

            ' Cancel the syncing operation
            iPhoneSync.DisconnectDevice()

        End If

    End Sub
    ''' <summary>
    ''' Ends an iPhone operation of any kind. The buttons come back only while strDeviceName is
    ''' non-empty, so a device removed during the transfer leaves them off. The success text and
    ''' DataHasChanged depend on ErrorHappened, and StatusTimer starts either way, so an error text
    ''' is hidden too.
    ''' </summary>
    Private Sub iPhoneSync_TransferComplete() Handles iPhoneSync.TransferComplete

        ' Set the form settings
        cmdSendiPhone.IsEnabled = strDeviceName <> ""
        cmdReceiveiPhone.IsEnabled = strDeviceName <> ""
        btnBackup.IsEnabled = strDeviceName <> ""
        btnRestore.IsEnabled = strDeviceName <> ""
        ProgressiPhone.Value = 0
        ProgressiPhone.Visibility = Visibility.Collapsed
        SystemTools.TaskbarHideProgress()

        If ErrorHappened = False Then

            If SyncDirection = eSycnDirection.Receive Then
                lblStatusiPhone.Text = Common.lngDLL.LoadText(12313)
                RaiseEvent DataHasChanged(Me)
            Else
                lblStatusiPhone.Text = Common.lngDLL.LoadText(12314)
            End If

        End If
        StatusTimer.Enabled = True

    End Sub
    ''' <summary>
    ''' Can be raised off the UI thread. From another thread, the message is packed into a
    ''' one-element array and UpdateStatus runs through Dispatcher.Invoke, which waits for it to
    ''' finish. On the UI thread, UpdateStatus is called directly.
    ''' </summary>
    Private Sub iPhoneSync_ConnectionError(ErrMessage As String) Handles iPhoneSync.ConnectionError

        Dim args(0) As Object

        If Dispatcher.CheckAccess = False Then
            args(0) = ErrMessage
            Dispatcher.Invoke(New DelgUpdateStatus(AddressOf UpdateStatus), args)
        Else
            UpdateStatus(ErrMessage)
        End If

        ' Set the form settings
        ErrorHappened = True
        StatusTimer.Enabled = True

    End Sub
    ''' <summary>
    ''' Uses the same marshalling as the connection error, but with a fixed language text instead of
    ''' a message from the sync object.
    ''' </summary>
    Private Sub iPhoneSync_FileError() Handles iPhoneSync.FileError

        Dim args(0) As Object

        If Dispatcher.CheckAccess = False Then
            args(0) = Common.lngDLL.LoadText(12315)
            Dispatcher.Invoke(New DelgUpdateStatus(AddressOf UpdateStatus), args)
        Else
            UpdateStatus(Common.lngDLL.LoadText(12315))
        End If

        ' Set the form settings
        ErrorHappened = True
        StatusTimer.Enabled = True

    End Sub
    ''' <summary>
    ''' The literal message "Sending" switches the bar and the taskbar to indeterminate. Any other
    ''' message sets both to Progress and shows the message.
    ''' </summary>
    Private Sub iPhoneSync_ProgressChanged(Progress As Integer, Message As String) Handles iPhoneSync.ProgressChanged

        Select Case Message
            Case "Sending"
                ' This is the result from accepting the file
                ProgressiPhone.IsIndeterminate = True
                lblStatusiPhone.Text = Message
                SystemTools.TaskbarIndeterminate()
            Case Else
                ProgressiPhone.IsIndeterminate = False
                ProgressiPhone.Value = Progress
                lblStatusiPhone.Text = Message
                SystemTools.TaskbarSetProgress(Progress)
        End Select

    End Sub

#End Region
#Region "Android Sync"

    ''' <summary>
    ''' A connection change only re-evaluates the two buttons from ExportAvailable and
    ''' ImportAvailable, then rebuilds the message and device combo through RefreshPanels.
    ''' lnkAndroid_Click also calls this after a folder is chosen.
    ''' </summary>
    Private Sub AndroidSync_DeviceConnected() Handles AndroidSync.DeviceConnected

        cmdSendAndroid.IsEnabled = AndroidSync.ExportAvailable
        cmdReceiveAndroid.IsEnabled = AndroidSync.ImportAvailable
        RefreshPanels()

    End Sub
    Private Sub AndroidSync_DeviceDisconnected() Handles AndroidSync.DeviceDisconnected

        cmdSendAndroid.IsEnabled = AndroidSync.ExportAvailable
        cmdReceiveAndroid.IsEnabled = AndroidSync.ImportAvailable
        RefreshPanels()

    End Sub
    ''' <summary>
    ''' The bar, the label and the taskbar all take the same values; Android has no indeterminate
    ''' phase here.
    ''' </summary>
    Private Sub AndroidSync_ProgressChanged(Progress As Integer, Message As String) Handles AndroidSync.ProgressChanged

        ' Set the progress bar and percentage
        ProgressAndroid.Value = Progress
        lblStatusAndroid.Text = Message
        SystemTools.TaskbarSetProgress(Progress)

    End Sub
    ''' <summary>
    ''' Unlike the iPhone handler, this one ends the operation itself: the buttons are recalculated,
    ''' the bar is hidden and the taskbar progress is cleared.
    ''' </summary>
    Private Sub AndroidSync_ConnectionError(ErrMessage As String) Handles AndroidSync.ConnectionError

        ' Show error message
        UpdateStatus(ErrMessage)

        ' Set the form settings
        cmdSendAndroid.IsEnabled = AndroidSync.ExportAvailable
        cmdReceiveAndroid.IsEnabled = AndroidSync.ImportAvailable
        ErrorHappened = True
        ProgressAndroid.Value = 0
        ProgressAndroid.Visibility = Visibility.Collapsed
        StatusTimer.Enabled = True
        SystemTools.TaskbarHideProgress()

    End Sub
    ''' <summary>
    ''' Mirrors iPhoneSync_TransferComplete, but the buttons follow ExportAvailable and
    ''' ImportAvailable rather than a device name.
    ''' </summary>
    Private Sub AndroidSync_TransferComplete() Handles AndroidSync.TransferComplete

        ' Set the form settings
        cmdSendAndroid.IsEnabled = AndroidSync.ExportAvailable
        cmdReceiveAndroid.IsEnabled = AndroidSync.ImportAvailable
        ProgressAndroid.Value = 0
        ProgressAndroid.Visibility = Visibility.Collapsed
        SystemTools.TaskbarHideProgress()

        ' Show the result of the operation
        If ErrorHappened = False Then
            If SyncDirection = eSycnDirection.Receive Then
                lblStatusAndroid.Text = Common.lngDLL.LoadText(12313)
                RaiseEvent DataHasChanged(Me)
            Else
                lblStatusAndroid.Text = Common.lngDLL.LoadText(12314)
            End If
        End If
        StatusTimer.Enabled = True

    End Sub

#End Region
#Region "Diving Log Touch"

    ''' <summary>
    ''' The shortcut buttons always go through a file dialog, even when the app is installed.
    ''' </summary>
    Private Sub btnExportTouch_Click(sender As Object, e As RoutedEventArgs) Handles btnExportTouch.Click

        ExportTouch(True)

    End Sub
    Private Sub btnImportTouch_Click(sender As Object, e As RoutedEventArgs) Handles btnImportTouch.Click

        ImportTouch(True)

    End Sub
    ''' <summary>
    ''' TransferComplete follows, and ErrorHappened keeps it from showing success.
    ''' </summary>
    Private Sub TouchSync_ConnectionError(ErrMessage As String) Handles clsTouch.ConnectionError

        ' Show error message
        lblStatusTouch.Text = ErrMessage
        ErrorHappened = True

    End Sub
    ''' <summary>
    ''' The bar, the label and the taskbar are set from the same values.
    ''' </summary>
    Private Sub TouchSync_ProgressChanged(Progress As Integer, Message As String) Handles clsTouch.ProgressChanged

        ' Set the progress bar and percentage
        ProgressTouch.Value = Progress
        lblStatusTouch.Text = Message
        SystemTools.TaskbarSetProgress(Progress)

    End Sub
    ''' <summary>
    ''' Ends a Touch export or import. The shortcut buttons stay hidden here and reappear in
    ''' StatusTimer_Tick three seconds later. Import follows the same installed-app rule as Loaded.
    ''' </summary>
    Private Sub TouchSync_TransferComplete() Handles clsTouch.TransferComplete

        ' Set the form settings
        cmdExportTouch.IsEnabled = True
        If clsTouch.IsAppInstalled Then
            cmdImportTouch.IsEnabled = clsTouch.LocalFileExists
        Else
            cmdImportTouch.IsEnabled = True
        End If
        ProgressTouch.Value = 0
        ProgressTouch.Visibility = Visibility.Collapsed
        SystemTools.TaskbarHideProgress()

        ' Show the result of the operation
        If ErrorHappened = False Then
            If SyncDirection = eSycnDirection.Receive Then
                lblStatusTouch.Text = Common.lngDLL.LoadText(12313)
                RaiseEvent DataHasChanged(Me)
            Else
                lblStatusTouch.Text = Common.lngDLL.LoadText(12314)
            End If
        End If
        StatusTimer.Enabled = True

    End Sub
    Private Sub picTouch_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles picTouch.MouseLeftButtonUp

        clsTouch.LaunchAppWithLogbook()

    End Sub
    ''' <summary>
    ''' Rebuilds the Touch logbook list from clsTouch.GetLogbookFiles. Each row shows the file name,
    ''' last write time and formatted size, and keeps the full path in Tag for deletion. The row
    ''' whose name matches the open logbook, compared by FileOnly with True on both sides, is
    ''' selected, which enables btnCopy through SelectionChanged; with no match, nothing is
    ''' selected.
    ''' </summary>
    Private Sub LoadLogbooks()

        Dim LI As CheckedListViewItem
        Dim strPath As String

        ' Get the list of files in the DL Touch folder
        lstLogbook.Items.Clear()
        For Each strFile As String In clsTouch.GetLogbookFiles()
            strPath = strFile
            LI = New CheckedListViewItem(File.FileOnly(strFile))
            LI.Tag = strPath
            LI.SubItems.Add(System.IO.File.GetLastWriteTime(strPath).ToString)
            LI.SubItems.Add(File.FormatFileSize(File.GetFileSize(strPath)))
            lstLogbook.Items.Add(LI)
            If File.FileOnly(strFile, True) = File.FileOnly(Common.LogFile, True) Then lstLogbook.SelectedItem = LI
        Next

    End Sub
    ''' <summary>
    ''' In Touch mode btnCopy deletes the selected logbook, so it is enabled only while a row is
    ''' selected.
    ''' </summary>
    Private Sub lstLogbook_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstLogbook.SelectionChanged

        If lstLogbook.SelectedItems.Count = 0 Then btnCopy.IsEnabled = False Else btnCopy.IsEnabled = True

    End Sub

#End Region
#Region "Status"

    ''' <summary>
    ''' Handles only the iPhone and Android labels; the Touch error handler writes lblStatusTouch
    ''' itself.
    ''' </summary>
    Private Sub UpdateStatus(strMsg As String)

        Select Case SyncType
            Case eSyncType.iPhone
                lblStatusiPhone.Text = strMsg
            Case eSyncType.Android
                lblStatusAndroid.Text = strMsg
        End Select

    End Sub
    ''' <summary>
    ''' Hides the status label three seconds after a result or error. For Touch, the shortcut
    ''' buttons hidden by ExportTouch and ImportTouch come back here, and only when the app is
    ''' installed. Disabling the timer at the end makes each enabling produce one Tick.
    ''' </summary>
    Private Sub StatusTimer_Tick(sender As Object, e As EventArgs) Handles StatusTimer.Tick

        ' Reset the status text 
        ' NOTE Sync status is reset when a user starts a new sync operation

        Select Case SyncType
            Case eSyncType.iPhone
                lblStatusiPhone.Visibility = Visibility.Collapsed
            Case eSyncType.Android
                lblStatusAndroid.Visibility = Visibility.Collapsed
            Case eSyncType.Touch
                lblStatusTouch.Visibility = Visibility.Collapsed
                If clsTouch.IsAppInstalled Then
                    btnExportTouch.Visibility = Visibility.Visible
                    btnImportTouch.Visibility = Visibility.Visible
                End If
        End Select

        ' Stop the timer
        StatusTimer.Enabled = False

    End Sub
    ''' <summary>
    ''' Every selection change, including the one from Items.Clear, disables the buttons.
    ''' DeviceResolved turns them back on for the chosen device, and so does the end of a transfer.
    ''' </summary>
    Private Sub cmbDevice_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbDevice.SelectionChanged

        ' Disable the buttons
        cmdSendiPhone.IsEnabled = False
        cmdReceiveiPhone.IsEnabled = False
        btnBackup.IsEnabled = False
        btnRestore.IsEnabled = False

        ' Nothing to resolve when the list was cleared
        If cmbDevice.SelectedItem Is Nothing Then Exit Sub

        ' Save the current device name
        strDeviceName = cmbDevice.SelectedItem.ToString

        ' NOTE When a single device is available, ResolveDevice is
        ' called directly. This handler only handles multiple devices.
        iPhoneSync.ResolveDevice(strDeviceName)

    End Sub

#End Region
#Region "Links"

    ''' <summary>
    ''' Opens help by language and mode: German and other languages get different redirect ids.
    ''' Android has no entry, so the click does nothing there.
    ''' </summary>
    Private Sub lnkInfo_Click(sender As Object, e As RoutedEventArgs) Handles lnkInfo.Click

        If Common.lngDLL.SelectedLanguage = Alrevo.Language.eLanguages.German Then
            Select Case SyncType
                Case eSyncType.Touch
                    Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(149))
                Case eSyncType.iPhone
                    Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(126))
            End Select
        Else
            Select Case SyncType
                Case eSyncType.Touch
                    Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(150))
                Case eSyncType.iPhone
                    Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(127))
            End Select
        End If

    End Sub
    ''' <summary>
    ''' Only the iPhone mode has a target for this link.
    ''' </summary>
    Private Sub lnkInfo2_Click(sender As Object, e As RoutedEventArgs) Handles lnkInfo2.Click

        Select Case SyncType
            Case eSyncType.iPhone
                Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(162))
        End Select

    End Sub
    ''' <summary>
    ''' Android opens AndroidSync.Website, the same value SetAnroidFormat shows as link text for
    ''' DiveMate. Touch launches the store app when RunsOnWin8 is True and otherwise opens the store
    ''' website.
    ''' </summary>
    Private Sub lnkWebsite_Click(sender As Object, e As RoutedEventArgs) Handles lnkWebsite.Click

        Select Case SyncType
            Case eSyncType.iPhone
                Tools.Web.OpenWebsite("http://www.moremobilesoftware.com/")
            Case eSyncType.Android
                Tools.Web.OpenWebsite(AndroidSync.Website)
            Case eSyncType.Touch
                If SystemTools.RunsOnWin8 Then clsTouch.LaunchStoreApp() Else clsTouch.LaunchStoreWebsite()
        End Select

    End Sub
    ''' <summary>
    ''' The chosen folder plus ObtaVanFile becomes the exchange file. Example: folder E:\ObtaVan
    ''' becomes E:\ObtaVan\ followed by the file name.
    ''' </summary>
    Private Sub lnkAndroid_Click(sender As Object, e As RoutedEventArgs) Handles lnkAndroid.Click

        Dim FBD As New System.Windows.Forms.FolderBrowserDialog
        FBD.Description = "Select the ObtaVan folder on your Android phone"
        ' Starts at the AndroidPath folder shared with the send and receive dialogs.
        FBD.SelectedPath = Settings.GetString("Sync", "AndroidPath", "")
        If FBD.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            AndroidSync.ExchangeFile = FBD.SelectedPath & "\" & AndroidSync.ObtaVanFile
            Settings.SaveString("Sync", "AndroidPath", FBD.SelectedPath)
            AndroidSync_DeviceConnected() ' Update device to enable/disable export and import buttons
        End If

    End Sub
    ''' <summary>
    ''' Each of the four format handlers sets AndroidFormat, stores the name that Loaded reads back
    ''' next time, refreshes the menu and texts, and then reads ExportAvailable and ImportAvailable
    ''' again for the new format.
    ''' </summary>
    Private Sub mnuAlreVo_Click(sender As Object, e As RoutedEventArgs) Handles mnuAlreVo.Click

        AndroidSync.AndroidFormat = Sync.Android.eAndroidFormat.AlreVo
        ' This string must match a Case in Loaded; any other spelling would be read back as None.
        Settings.SaveString("Sync", "AndroidFormat", "AlreVo")
        SetAnroidFormat()
        cmdSendAndroid.IsEnabled = AndroidSync.ExportAvailable
        cmdReceiveAndroid.IsEnabled = AndroidSync.ImportAvailable

    End Sub
    Private Sub mnuObtaVan_Click(sender As Object, e As RoutedEventArgs) Handles mnuObtaVan.Click

        AndroidSync.AndroidFormat = Sync.Android.eAndroidFormat.ObtaVan
        Settings.SaveString("Sync", "AndroidFormat", "ObtaVan")
        SetAnroidFormat()
        cmdSendAndroid.IsEnabled = AndroidSync.ExportAvailable
        cmdReceiveAndroid.IsEnabled = AndroidSync.ImportAvailable

    End Sub
    Private Sub mnuScubaLog_Click(sender As Object, e As RoutedEventArgs) Handles mnuScubaLog.Click

        AndroidSync.AndroidFormat = Sync.Android.eAndroidFormat.ScubaLog
        Settings.SaveString("Sync", "AndroidFormat", "ScubaLog")
        SetAnroidFormat()
        cmdSendAndroid.IsEnabled = AndroidSync.ExportAvailable
        cmdReceiveAndroid.IsEnabled = AndroidSync.ImportAvailable

    End Sub
    Private Sub mnuDiveMate_Click(sender As Object, e As RoutedEventArgs) Handles mnuDiveMate.Click

        AndroidSync.AndroidFormat = Sync.Android.eAndroidFormat.DiveMate
        Settings.SaveString("Sync", "AndroidFormat", "DiveMate")
        SetAnroidFormat()
        cmdSendAndroid.IsEnabled = AndroidSync.ExportAvailable
        cmdReceiveAndroid.IsEnabled = AndroidSync.ImportAvailable

    End Sub
    ''' <summary>
    ''' Keeps the four menu checks exclusive and sets the info text, link texts and images for the
    ''' format. It then calls RefreshPanels, so the panel message shows the new strInfo at once.
    ''' None clears the checks, strInfo and the lnkWebsite text.
    ''' </summary>
    Private Sub SetAnroidFormat()

        ' Set the information based on the selected format
        Select Case AndroidSync.AndroidFormat
            Case Sync.Android.eAndroidFormat.None
                mnuAlreVo.IsChecked = False
                mnuObtaVan.IsChecked = False
                mnuScubaLog.IsChecked = False
                mnuDiveMate.IsChecked = False
                strInfo = ""
                lnkAndroidFormat.Text = Common.lngDLL.LoadText(12340)
                lnkWebsite.Text = ""
                imgAndroidFormat.Source = Nothing
                picAndroid.Source = SystemTools.GetImageFromResource("Sync\Images\Android.jpg")
                RefreshPanels()
            Case Sync.Android.eAndroidFormat.AlreVo
                mnuAlreVo.IsChecked = True
                mnuObtaVan.IsChecked = False
                mnuScubaLog.IsChecked = False
                mnuDiveMate.IsChecked = False
                ' The AlreVo text takes its folder from AndroidSync.ObtaVanFolder, while ObtaVan
                ' and DiveMate pass fixed folder names to the same language text.
                strInfo = Common.lngDLL.LoadText(12338, AndroidSync.ObtaVanFolder)
                lnkAndroidFormat.Text = "Diving Log"
                lnkWebsite.Text = "Download Diving Log from Google Play Store"
                imgAndroidFormat.Source = SystemTools.GetImageFromResource("Sync\Images\AlreVoIcon.png")
                picAndroid.Source = SystemTools.GetImageFromResource("Sync\Images\Android.jpg")
                RefreshPanels()
            Case Sync.Android.eAndroidFormat.ObtaVan
                mnuAlreVo.IsChecked = False
                mnuObtaVan.IsChecked = True
                mnuScubaLog.IsChecked = False
                mnuDiveMate.IsChecked = False
                strInfo = Common.lngDLL.LoadText(12338, "'ObtaVan'")
                lnkAndroidFormat.Text = "Dive Log"
                lnkWebsite.Text = "Download Dive Log from Google Play Store"
                imgAndroidFormat.Source = SystemTools.GetImageFromResource("Sync\Images\AndroidDL.png")
                picAndroid.Source = SystemTools.GetImageFromResource("Sync\Images\Android.jpg")
                RefreshPanels()
            Case Sync.Android.eAndroidFormat.ScubaLog
                mnuAlreVo.IsChecked = False
                mnuObtaVan.IsChecked = False
                mnuScubaLog.IsChecked = True
                mnuDiveMate.IsChecked = False
                strInfo = Common.lngDLL.LoadText(12339)
                lnkAndroidFormat.Text = "SCUBALog"
                lnkWebsite.Text = "Download SCUBALog from Google Play Store"
                imgAndroidFormat.Source = SystemTools.GetImageFromResource("Sync\Images\AndroidSL.png")
                picAndroid.Source = SystemTools.GetImageFromResource("Sync\Images\Android.jpg")
                RefreshPanels()
            Case Sync.Android.eAndroidFormat.DiveMate
                mnuAlreVo.IsChecked = False
                mnuObtaVan.IsChecked = False
                mnuScubaLog.IsChecked = False
                mnuDiveMate.IsChecked = True
                strInfo = Common.lngDLL.LoadText(12338, "'DiveMate\AlreVo'")
                lnkAndroidFormat.Text = "DiveMate"
                lnkWebsite.Text = AndroidSync.Website
                imgAndroidFormat.Source = SystemTools.GetImageFromResource("Sync\Images\DiveMateIcon.png")
                picAndroid.Source = SystemTools.GetImageFromResource("Sync\Images\Android.jpg")
                RefreshPanels()
        End Select

    End Sub
    ''' <summary>
    ''' Opens the context menu of stkAndroidFormat, placed on that panel.
    ''' </summary>
    Private Sub lnkAndroidFormat_Click(sender As Object, e As RoutedEventArgs) Handles lnkAndroidFormat.Click

        stkAndroidFormat.ContextMenu.PlacementTarget = stkAndroidFormat
        stkAndroidFormat.ContextMenu.IsOpen = True

    End Sub
    Private Sub btnDebug_Click(sender As Object, e As RoutedEventArgs) Handles btnDebug.Click

    End Sub
    ''' <summary>
    ''' Shown once: the timer stops before the message box, whose modal loop would otherwise let the
    ''' 500 ms timer tick again. Yes opens a redirect page.
    ''' </summary>
    Private Sub MessageBoxTimer_Tick(sender As Object, e As EventArgs) Handles MessageBoxTimer.Tick

        MessageBoxTimer.Stop()
        If MessageBox.Show(Common.lngDLL.LoadText(12317) & vbCrLf & vbCrLf &
                           "https://support.apple.com/kb/DL999" & vbCrLf & vbCrLf &
                           Common.lngDLL.LoadText(12318), Title,
                           MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
            Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(167))
        End If

    End Sub

#End Region

End Class
End Namespace
