' Main application window: on load it applies settings, background, translation and menus, opens
' the current logbook, shows the welcome center or registration form when needed, and may start a
' backup and an update check. Opening a logbook, whether from a single dropped .mdb file or at
' start, runs through OpenLogFile. OpenLogFile closes child forms, opens the database named by
' Common.LogFile, rewrites the five "Start/HistoryNN" settings and refreshes the labels and the
' logbook form. RefreshData lets a child form that changed the logbook update the main window and
' the other open data forms. Closing saves the window size, closes every child form and the
' database, may back up, then shuts the application down.
Imports System.ComponentModel
Imports System.IO
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports DevExpress.Xpf.Ribbon
Imports Alrevo.Tools
Imports Microsoft.Win32
Namespace Alrevo
Partial Public Class frmMain
    Inherits System.Windows.Window

    ''' <summary>
    ''' Name-to-value maps for import and export entries; they are only declared here.
    ''' </summary>
    Private dicImport As New Dictionary(Of String, String)
    Private dicExport As New Dictionary(Of String, String)
    ''' <summary>
    ''' Settings page to preselect when the settings form opens; it starts on the units page.
    ''' </summary>
    Private SettingsIndex As frmSettings.eListIndex = frmSettings.eListIndex.Units
    ''' <summary>
    ''' WithEvents so this class can handle events raised by the update helper and by the timer that
    ''' delays the update check.
    ''' </summary>
    Private WithEvents clsUpdate As New Update
    Private WithEvents UpdateTimer As New System.Windows.Forms.Timer

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Initialize the mainform after loading
    ''' </summary>
    Private Sub frmMain_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Registered first, so every later step in this handler can already reach this window
        ' through Common.MainForm.
        Common.MainForm = Me
        ' Restores the saved window size, using Maximized as the fallback state.
        SystemTools.GetWindowSize(Me, WindowState.Maximized)
        SetBackground()
        LoadSettings()
        AddHandlers()
        Translate()
        OpenLogFile()
        LoadMenus()
        InitSidebar()
        SystemTools.TaskbarAddTasks()
        LoadWidgets()
        Autostart()
        CheckFramework()
        ' The start dialog opens when the copy is unregistered, when "Start/Welcomecenter" is on
        ' (default "1"), or when equipment revisions are due on a system that is not Windows 10.
        If Not Common.IsRegistered OrElse Converter.Format.ToBoolean(Settings.GetString("Start", "Welcomecenter", "1")) OrElse (Logbook.Equipment.GetRevisionWarning AndAlso Not SystemTools.RunsOnWin10) Then
            ' After an update the registration form takes the place of the welcome center.
            If Common.IsUpdated Then
                OpenRegForm()
            Else
                OpenWelcomeCenter()
            End If
        End If
        ' A registered copy hides the order and register entries. On Vista a different help-menu
        ' separator is shown so that no separator sits beside the hidden items.
        If Common.IsRegistered Then
            mnuOrder.Visibility = Visibility.Collapsed
            mnuRegister.Visibility = Visibility.Collapsed
            If SystemTools.RunsOnVista Then
                SepHelp1.Visibility = Visibility.Visible
                SepHelp2.Visibility = Visibility.Collapsed
            End If
        Else
            If SystemTools.RunsOnVista Then
                SepHelp1.Visibility = Visibility.Collapsed
                SepHelp2.Visibility = Visibility.Visible
            End If
        End If
        ' "Backup/OnStart" defaults to "0", so no backup runs at start unless it is switched on.
        If Converter.Format.ToBoolean(Settings.GetString("Backup", "OnStart", "0")) Then Backup.PerformBackup()
        ' The update helper gets its owner window before any download, since both calls below may
        ' need to show dialogs over this window.
        clsUpdate.OwnerForm = Me
        clsUpdate.DownloadDocuments()
        If clsUpdate.CheckRequired Then
            ' When the program was started with a command, the version check waits for the timer
            ' (5000 ms) so it does not compete with that command. Otherwise the check starts at
            ' once.
            If Common.StartupCommand <> "" Then
                UpdateTimer.Interval = 5000
                UpdateTimer.Start()
            Else
                clsUpdate.DownloadVersionInfoAsync(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Accepts a drag only for exactly one existing file ending in ".mdb", compared
    ''' case-insensitively through ToLower.
    ''' </summary>
    Private Sub frmMain_DragOver(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.DragOver
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim Files As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
            If Files IsNot Nothing AndAlso Files.Length = 1 Then
                Dim FileSelected As String = Files(0)
                If FileSelected.ToLower.EndsWith(".mdb") Then
                    ' Returning here keeps the default drag effect, so the drop is allowed.
                    If IO.File.Exists(FileSelected) Then Return
                End If
            End If
        End If

        ' Every other payload, such as two files, a folder or a ".txt", is refused with no drop
        ' cursor.
        e.Effects = DragDropEffects.None
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Repeats the DragOver checks, because the file can vanish between hovering and dropping.
    ''' </summary>
    Private Sub frmMain_Drop(sender As Object, e As System.Windows.DragEventArgs) Handles Me.Drop
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim Files As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
            If Files IsNot Nothing AndAlso Files.Length = 1 Then
                Dim FileSelected As String = Files(0)
                If FileSelected.ToLower.EndsWith(".mdb") Then
                    If IO.File.Exists(FileSelected) Then
                        ' OpenLogFile reads the file name from Common.LogFile, so it must be set
                        ' before the call.
                        Common.LogFile = FileSelected
                        OpenLogFile()
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub frmMain_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Order matters: the size is saved while the window is still intact, child forms close
        ' before the cache and database go away, and the optional backup runs after the database
        ' is closed.
        SystemTools.SetWindowSize(Me)
        ' True also closes the logbook form; filter and profile compare windows stay open here.
        CloseAllForms(True)
        Common.ClearCache()
        ' Errors while closing the database are swallowed so that shutdown and the backup still
        ' run.
        Try
            Common.LogDB.CloseDB()
        Catch ex As Exception
        End Try
        If Converter.Format.ToBoolean(Settings.GetString("Backup", "OnClose", "0")) Then Backup.PerformBackup()
    End Sub

    Private Sub frmMain_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Shutdown is required because CloseAllForms leaves the filter and profile compare windows
        ' open, and they would otherwise keep the application running.
        Application.Current.Shutdown()
    End Sub

    Protected Overrides Sub OnSourceInitialized(ByVal e As EventArgs)
        MyBase.OnSourceInitialized(e)
        ' The HwndSource exists only once the source is initialized, so the hook is attached here
        ' and not in the constructor.
        Dim mainWindowPresentationSource As System.Windows.Interop.HwndSource = TryCast(PresentationSource.FromVisual(Me), System.Windows.Interop.HwndSource)
        ' Every window message now also passes through Touch.WndProc.
        mainWindowPresentationSource.AddHook(New System.Windows.Interop.HwndSourceHook(AddressOf Touch.WndProc))
    End Sub

    ''' <summary>
    ''' Read application settings and load connected forms
    ''' </summary>
    Private Sub LoadSettings()
        ' Common.ReadSettings runs before the accent colour and toolbar values below are read.
        Common.ReadSettings()
        ' The accent colour chosen in Settings; the application resources hold its default.
        Dim AccentColor As String = Settings.GetString("Mainwindow", "AccentColor", "")
        ' The stored value is a signed ARGB integer written as text; CInt fails if it is not
        ' numeric.
        If AccentColor <> "" Then Common.SetAccentColor(Graphic.ColorFromArgb(CInt(AccentColor)))
        ' Each toolbar button keeps its stored choice in Tag, and the matching Update call runs
        ' right after with False.
        tbbSync.Tag = Settings.GetString("Mainwindow", "ToolbarSync")
        UpdateSyncButton(False)
        tbbWeb.Tag = Settings.GetString("Mainwindow", "ToolbarWeb")
        UpdateWebButton(False)
        tbbDetails.Tag = Settings.GetString("Mainwindow", "ToolbarDetails")
        UpdateDetailsButton(False)
        clsUpdate.SetupProxy()
    End Sub

    ''' <summary>
    ''' Set background image
    ''' </summary>
    Private Sub SetBackground()
        ' Background modes: 1 solid colour, 2 two-colour gradient, 3 built-in image, 4 user image
        ' file, and any other number transparent.
        Dim BackgroundType As Integer = CInt(Settings.GetString("Mainwindow", "Background", "0"))
        ' Both colours default to the ARGB text of LightGray, so mode 2 without saved colours
        ' gives a flat grey gradient.
        Dim BackgroundColor1 As Color = Graphic.ColorFromArgb(CInt(Settings.GetString("Mainwindow", "BackgroundColor1", Graphic.ColorToArgb(Colors.LightGray).ToString)))
        Dim BackgroundColor2 As Color = Graphic.ColorFromArgb(CInt(Settings.GetString("Mainwindow", "BackgroundColor2", Graphic.ColorToArgb(Colors.LightGray).ToString)))
        Dim BackgroundFile As String = Settings.GetString("Mainwindow", "BackgroundImage", "")
        Select Case BackgroundType
            Case 1
                brdBackground.Background = New SolidColorBrush(BackgroundColor1)
            Case 2
                ' Angle 90 runs the gradient from top (colour 1) to bottom (colour 2).
                brdBackground.Background = New LinearGradientBrush(BackgroundColor1, BackgroundColor2, 90)
            Case 3
                Dim DefaultImage As New ImageBrush(SystemTools.GetImageFromResource("Images/Background.jpg"))
                ' UniformToFill keeps the image proportions and crops the overflow rather than
                ' stretching it.
                DefaultImage.Stretch = Stretch.UniformToFill
                brdBackground.Background = DefaultImage
            Case 4
                If IO.File.Exists(BackgroundFile) Then
                    Dim SelectedImage As New ImageBrush(New BitmapImage(New Uri(BackgroundFile)))
                    SelectedImage.Stretch = Stretch.UniformToFill
                    brdBackground.Background = SelectedImage
                Else
                    ' A missing user image leaves no background brush at all, which differs from
                    ' the transparent brush in the default case.
                    brdBackground.Background = Nothing
                End If
            Case Else
                brdBackground.Background = New SolidColorBrush(Colors.Transparent)
        End Select
    End Sub

    ''' <summary>
    ''' Add click handlers to menu items that share one handler
    ''' </summary>
    Private Sub AddHandlers()
        ' Several items share one handler, so each shared handler must tell its items apart by the
        ' sender.
        AddHandler mnuLogbookNew.Click, AddressOf mnuLogbookNewSaveAs_Click
        AddHandler mnuLogbookSave.Click, AddressOf mnuLogbookNewSaveAs_Click
        AddHandler mnuHistoryLog1.Click, AddressOf mnuHistoryLog_Click
        AddHandler mnuHistoryLog2.Click, AddressOf mnuHistoryLog_Click
        AddHandler mnuHistoryLog3.Click, AddressOf mnuHistoryLog_Click
        AddHandler mnuHistoryLog4.Click, AddressOf mnuHistoryLog_Click
        AddHandler mnuHistoryLog5.Click, AddressOf mnuHistoryLog_Click
        AddHandler mnuSynciPhone.Click, AddressOf mnuSync_Click
        AddHandler mnuSyncAndroid.Click, AddressOf mnuSync_Click
        AddHandler mnuSyncTouch.Click, AddressOf mnuSync_Click
        AddHandler mnuWebObtavans.Click, AddressOf mnuWeb_Click
        AddHandler mnuWebDropbox.Click, AddressOf mnuWeb_Click
        AddHandler mnuWebOneDrive.Click, AddressOf mnuWeb_Click
        AddHandler mnuWebDiveboard.Click, AddressOf mnuWeb_Click
        AddHandler mnuWebGDrive.Click, AddressOf mnuWeb_Click
        AddHandler mnuWebiCloud.Click, AddressOf mnuWeb_Click
        AddHandler mnuWebOwnCloud.Click, AddressOf mnuWeb_Click
        AddHandler mnuLogCountry.Click, AddressOf mnuLogDetails_Click
        AddHandler mnuLogCity.Click, AddressOf mnuLogDetails_Click
        AddHandler mnuLogPlace.Click, AddressOf mnuLogDetails_Click
        AddHandler mnuLogBuddy.Click, AddressOf mnuLogDetails_Click
        AddHandler mnuEquipment.Click, AddressOf mnuLogDetails_Click
        AddHandler mnuLogShop.Click, AddressOf mnuLogDetails_Click
        AddHandler mnuLogTrip.Click, AddressOf mnuLogDetails_Click
        AddHandler mnuLogFish.Click, AddressOf mnuLogDetails_Click
        AddHandler mnuStatLocations.Click, AddressOf mnuStatTree_Click
        AddHandler mnuStatBuddies.Click, AddressOf mnuStatTree_Click
        AddHandler mnuStatDivetype.Click, AddressOf mnuStatTree_Click
        AddHandler mnuStatDate.Click, AddressOf mnuStatTree_Click
        AddHandler mnuStatEquipment.Click, AddressOf mnuStatTree_Click
        AddHandler mnuStatTrips.Click, AddressOf mnuStatTree_Click
        AddHandler mnuStatFish.Click, AddressOf mnuStatTree_Click
        AddHandler mnuCalcUnits.Click, AddressOf mnuCalculator_Click
        AddHandler mnuCalcTools.Click, AddressOf mnuCalculator_Click
        AddHandler mnuWebsite.Click, AddressOf mnuWebsite_Click
        AddHandler mnuForum.Click, AddressOf mnuWebsite_Click
        AddHandler mnuSupport.Click, AddressOf mnuWebsite_Click
        AddHandler mnuOrder.Click, AddressOf mnuWebsite_Click
        AddHandler mnuBlog.Click, AddressOf mnuWebsite_Click
        AddHandler mnuFacebook.Click, AddressOf mnuWebsite_Click
        AddHandler mnuTwitter.Click, AddressOf mnuWebsite_Click
        AddHandler mnuTOC.Click, AddressOf mnuWebsite_Click
        AddHandler mnuPrivacy.Click, AddressOf mnuWebsite_Click
    End Sub

    ''' <summary>
    ''' Open the selected logfile and UI elements
    ''' </summary>
    Public Sub OpenLogFile()
        ' False keeps the logbook form open so it can be refreshed with the new data at the end of
        ' this method.
        CloseAllForms(False)
        Dim frmForm As Window
        If Common.OpenLogbook() Then
            Dim logbookUser As String = Logbook.Info.LogbookUser
            If logbookUser <> "" Then
                ' The title is text 2000 followed by the logbook user, for example a prefix plus
                ' "Smith". Without a user the plain program title is shown.
                Title = Common.lngDLL.LoadText(2000) & logbookUser
            Else
                Title = Common.ProgramTitle
            End If
        Else
            ' A failed open clears the file name, so the history gets an empty slot 1, which
            ' LoadHistory hides because it is not an existing file.
            Common.LogFile = ""
        End If
        ' The history must be updated after Common.LogFile has its final value, because slot 1 is
        ' taken from it.
        UpdateHistory()
        RefreshLogInfo()
        RefreshWidgets()
        frmForm = SystemTools.FormIsOpen(GetType(frmLogbook))
        ' The logbook form is kept open, so it is refreshed with False here.
        If frmForm IsNot Nothing Then DirectCast(frmForm, frmLogbook).RefreshData(False)
    End Sub

    ''' <summary>
    ''' Update UI if the logbook is changed in another form
    ''' </summary>
    Public Sub RefreshData(ByVal SourceForm As Window)
        ' SourceForm is the form that reported the change; it is skipped so it does not reload its
        ' own data.
        RefreshLogInfo()
        Dim frmForm As Window = SystemTools.FormIsOpen(GetType(frmLogbook))
        If frmForm IsNot SourceForm AndAlso frmForm IsNot Nothing Then DirectCast(frmForm, frmLogbook).RefreshData(True)
        frmForm = SystemTools.FormIsOpen(GetType(frmTable))
        If frmForm IsNot SourceForm AndAlso frmForm IsNot Nothing Then DirectCast(frmForm, frmTable).RefreshData(True)
        frmForm = SystemTools.FormIsOpen(GetType(frmStatistics))
        If frmForm IsNot SourceForm AndAlso frmForm IsNot Nothing Then DirectCast(frmForm, frmStatistics).RefreshData()
    End Sub

    ''' <summary>
    ''' Update logfile status on UI
    ''' </summary>
    Private Sub RefreshLogInfo()
        ' With no open database the dives label shows text 2151 and the size, change and backup
        ' lines are collapsed.
        If Common.LogDB.IsOpen Then
            lblInfoLogFile.Text = Logbook.Info.LogFileOnly
            lblInfoDives.Text = Common.lngDLL.LoadText(2114) & ": " & Logbook.Info.DiveCount.ToString
            lblInfoSize.Text = Common.lngDLL.LoadText(2115) & ": " & Logbook.Info.FileSizeString
            lblInfoChanged.Text = Common.lngDLL.LoadText(2116) & ": " & Logbook.Info.LastModified.ToString
            lblInfoBackup.Text = Common.lngDLL.LoadText(2117) & ": " & Logbook.Info.LastBackupString
            lblInfoSize.Visibility = Visibility.Visible
            lblInfoChanged.Visibility = Visibility.Visible
            lblInfoBackup.Visibility = Visibility.Visible
        Else
            lblInfoLogFile.Text = ""
            lblInfoDives.Text = Common.lngDLL.LoadText(2151)
            lblInfoSize.Visibility = Visibility.Collapsed
            lblInfoChanged.Visibility = Visibility.Collapsed
            lblInfoBackup.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Close all open forms except mainwindow, filter, profile compare and optionally logbook
    ''' </summary>
    Private Sub CloseAllForms(ByVal IncludeLogbook As Boolean)
        ' Forms are matched by their Name property, not by type, so a window whose Name is not set
        ' is always closed.
        Dim lstMainForms As New List(Of String)({"frmMain", "frmFilter", "frmProfileCompare"})
        If Not IncludeLogbook Then lstMainForms.Add("frmLogbook")
        For Each objChildForm As Window In Application.Current.Windows
            Try
                ' Each Close is wrapped separately so that one window failing to close does not
                ' stop the rest.
                If Not lstMainForms.Contains(objChildForm.Name) Then objChildForm.Close()
            Catch ex As Exception
            End Try
        Next
        ' When the logbook form is closed too, the frmLog reference is cleared with it.
        If IncludeLogbook Then frmLog = Nothing
    End Sub

    ''' <summary>
    ''' Load history of last five logfiles into the menu
    ''' </summary>
    Private Sub LoadHistory()
        ' Index maps the n-th menu item to setting "HistoryNN" (1 gives "History01"). Every item
        ' in mnuHistory must be a MenuItem, because the loop casts each one.
        Dim Index As Integer = 1
        Dim i As Integer = 0
        For Each itmHistory As MenuItem In mnuHistory.Items
            Dim Logfile As String = Settings.GetString("Start", "History" & Index.ToString("00"), "")
            ' Entries whose file no longer exists stay in the settings but are hidden from the
            ' menu.
            If IO.File.Exists(Logfile) Then
                itmHistory.Header = Path.GetFileName(Logfile)
                itmHistory.Icon = New System.Windows.Controls.Image With {.Source = Graphic.ExtractAssociatedIcon(Logfile), .Stretch = Stretch.None}
                itmHistory.Tag = Logfile
                itmHistory.Visibility = Visibility.Visible
                i += 1
            Else
                itmHistory.Visibility = Visibility.Collapsed
            End If
            Index += 1
        Next
        ' i counts the visible entries; with none the whole history menu is disabled.
        If i = 0 Then mnuHistory.IsEnabled = False Else mnuHistory.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Update history of logfiles
    ''' </summary>
    Private Sub UpdateHistory()
        ' Six slots (0 to 5): slot 0 holds the current file and slots 1 to 5 take older entries in
        ' order. Only slots 0 to 4 are saved, so the oldest entry drops off.
        Dim lstHistory(5) As String
        ' The literal name "Null" is never placed at the top of the history.
        If Common.LogFile <> "Null" Then lstHistory(0) = Common.LogFile
        Dim NewHistory As Integer = 1
        For ListIndex As Integer = 1 To 5
            Dim FileSelected As String = Settings.GetString("Start", "History" & ListIndex.ToString("00"), "")
            ' Entries that no longer exist on disk are dropped, so later ones move up.
            If IO.File.Exists(FileSelected) Then
                Dim ExistsInHistory As Boolean = False
                ' Duplicates are skipped. Example: current C, stored A, C, B gives C, A, B, with
                ' History04 and History05 saved as Nothing.
                For ItemIndex As Integer = 0 To 4
                    If FileSelected = lstHistory(ItemIndex) Then
                        ExistsInHistory = True
                    End If
                Next
                If ExistsInHistory Then Continue For
                lstHistory(NewHistory) = FileSelected
                NewHistory += 1
            Else
                Continue For
            End If
        Next
        For ItemIndex As Integer = 0 To 4
            Settings.SaveString("Start", "History" & (ItemIndex + 1).ToString("00"), lstHistory(ItemIndex))
        Next
        ' Reloads the menu from the settings just written.
        LoadHistory()
    End Sub

    ''' <summary>
    ''' Translate Ribbon bar
    ''' </summary>
    Private Sub Translate()
        ' Every caption is fetched by a numeric text ID from the language library; menus with the
        ' same meaning reuse the same ID.
        With Common.lngDLL
            'File menu
            mnuFile.Header = .LoadText(2001)
            mnuLogbookNew.Header = .LoadText(2118)
            mnuLogbookOpen.Header = .LoadText(2119)
            mnuLogbookSave.Header = .LoadText(2120)
            mnuLogbookFolder.Header = .LoadText(21005)
            mnuLogbookShare.Header = .LoadText(18312)
            mnuPrint.Header = .LoadText(2008)
            mnuUser.Header = .LoadText(2010)
            mnuEquipment.Header = .LoadText(2011)
            mnuImport.Header = .LoadText(2012)
            mnuExport.Header = .LoadText(2018)
            mnuSync.Header = .LoadText(12300)
            mnuMaintenance.Header = .LoadText(2137)
            mnuBackup.Header = .LoadText(13220)
            mnuSort.Header = .LoadText(2024)
            mnuCompress.Header = .LoadText(13200)
            mnuSettings.Header = .LoadText(2025)
            mnuHistory.Header = .LoadText(2138)
            mnuClose.Header = .LoadText(2026)
            'Logbook menu
            mnuLogbook.Header = .LoadText(2003)
            mnuViewLogbook.Header = .LoadText(2031)
            mnuLogbookTable.Header = .LoadText(2032)
            mnuPhotoManager.Header = .LoadText(21000)
            mnuMap.Header = .LoadText(21112)
            mnuTemplates.Header = .LoadText(13250)
            mnuLogCountry.Header = .LoadText(2123)
            mnuLogCity.Header = .LoadText(2124)
            mnuLogPlace.Header = .LoadText(2125)
            mnuLogBuddy.Header = .LoadText(2126)
            mnuLogShop.Header = .LoadText(4586)
            mnuLogTrip.Header = .LoadText(4587)
            mnuLogFish.Header = .LoadText(4594)
            'Statistics menu
            mnuStatistics.Header = .LoadText(2004)
            mnuStatGeneral.Header = .LoadText(2004)
            mnuStatLocations.Header = .LoadText(9000)
            mnuStatBuddies.Header = .LoadText(2038)
            mnuStatDivetype.Header = .LoadText(11065)
            mnuStatDate.Header = .LoadText(18185)
            mnuStatEquipment.Header = .LoadText(2011)
            mnuStatTrips.Header = .LoadText(4587)
            mnuStatFish.Header = .LoadText(4594)
            'Tools menu
            mnuTools.Header = .LoadText(2005)
            mnuCalcUnits.Header = .LoadText(2039)
            mnuCalcTools.Header = .LoadText(2040)
            mnuExternalTools.Header = .LoadText(2132)
            'Window menu
            mnuWindow.Header = .LoadText(2006)
            mnuSidebarShow.Header = .LoadText(2143)
            mnuSidebarMin.Header = .LoadText(2144)
            mnuSidebarHide.Header = .LoadText(2145)
            mnuWindowClose.Header = .LoadText(2127)
            mnuWindowReset.Header = .LoadText(18236)
            'Help menu
            mnuHelp.Header = .LoadText(2007)
            mnuWelcomecenter.Header = .LoadText(2046)
            mnuTOC.Header = .LoadText(2148)
            mnuWebsite.Header = .LoadText(2047)
            mnuPrivacy.Header = .LoadText(2155)
            mnuRegister.Header = .LoadText(6101)
            mnuOrder.Header = .LoadText(2048)
            mnuUpdate.Header = .LoadText(3100)
            mnuInfo.Header = .LoadText(2049)
            'Context menus
            cmnuSidebarShow.Header = .LoadText(2143)
            cmnuSidebarShow2.Header = .LoadText(2143)
            cmnuSidebarMin.Header = .LoadText(2144)
            cmnuSidebarMin2.Header = .LoadText(2144)
            cmnuSidebarHide.Header = .LoadText(2145)
            cmnuSidebarHide2.Header = .LoadText(2145)
            cmnuWidgets.Header = .LoadText(2146)
            mnuWidgets.Header = .LoadText(2146)
            cmnuBackground.Header = .LoadText(2147)
            mnuBackground.Header = .LoadText(2147)
            'Toolbar
            tbbOpen.ToolTip = .LoadText(2119)
            tbbOpen.Text = .LoadText(4557)
            tbbPrint.ToolTip = .LoadText(2061)
            tbbPrint.Text = .LoadText(2062)
            tbbSync.ToolTip = .LoadText(12300)
            tbbSync.Text = .LoadText(2149)
            tbbDetails.ToolTip = .LoadText(2121)
            tbbDetails.Text = .LoadText(2121)
            ' tbbDetails sub-items are set by position 0 to 6 and use the same IDs as the country
            ' to fish detail menus, so their order in the markup must stay the same.
            CType(tbbDetails.Items(0), MenuItem).Header = .LoadText(2123)
            CType(tbbDetails.Items(1), MenuItem).Header = .LoadText(2124)
            CType(tbbDetails.Items(2), MenuItem).Header = .LoadText(2125)
            CType(tbbDetails.Items(3), MenuItem).Header = .LoadText(2126)
            CType(tbbDetails.Items(4), MenuItem).Header = .LoadText(4586)
            CType(tbbDetails.Items(5), MenuItem).Header = .LoadText(4587)
            CType(tbbDetails.Items(6), MenuItem).Header = .LoadText(4594)
            tbbUser.ToolTip = .LoadText(2063)
            tbbUser.Text = .LoadText(2064)
            tbbEquipment.ToolTip = .LoadText(2065)
            tbbEquipment.Text = .LoadText(2066)
            tbbLogbook.ToolTip = .LoadText(2067)
            tbbLogbook.Text = .LoadText(2068)
            tbbTable.ToolTip = .LoadText(2069)
            tbbTable.Text = .LoadText(2070)
            tbbMap.Text = .LoadText(21112)
            tbbMap.ToolTip = .LoadText(4518)
            tbbStatistics.Text = .LoadText(2004)
            tbbStatistics.ToolTip = .LoadText(11000)
            ' Uses Common.lngDLL in full, which is the same object as the With block.
            tbbTree.ToolTip = Common.lngDLL.LoadText(11099)
            tbbTree.Text = Common.lngDLL.LoadText(2150)
            tbbCalcUnits.ToolTip = .LoadText(2077)
            tbbCalcUnits.Text = .LoadText(2078)
            tbbCalcTools.ToolTip = .LoadText(2079)
            tbbCalcTools.Text = .LoadText(2080)
            'Home tab
            lblImport.Text = .LoadText(2140)
            lblExport.Text = .LoadText(2141)
            btnHome.Text = .LoadText(5204)
            btnImport.Text = .LoadText(2012)
            btnExport.Text = .LoadText(2018)
            ' Both "my imports" and "my exports" links use text 2142 followed by an ellipsis.
            lnkMyImports.Text = .LoadText(2142) & "..."
            lnkMyExports.Text = .LoadText(2142) & "..."
        End With
    End Sub
End Class
End Namespace
