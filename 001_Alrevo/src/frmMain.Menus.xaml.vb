' Builds the main window's import, export and external-tool menus and the sidebar buttons, manages
' the home-screen widgets stored as a comma list, and routes menu and toolbar clicks to the
' logbook, download, import and export dialogs. Each import or export entry carries its key in
' Tag, and the click handlers pass that key to OpenImportForm or OpenExportForm. Those methods
' parse the key as a frmImport.eImportType or frmExport.eExportType member, except the import keys
' "Alrevo", "ObtavanManager" and "Scubase", which are handled separately. dicImport and dicExport
' are shared state: LoadMenus fills them before LoadHomeMenu looks up favourite captions in them.
' RemoveWidget deletes the saved widget entry at the control's panel index, so it relies on
' panWidgets lining up with the saved list.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Alrevo.Converter
Imports Alrevo.Tools

Namespace Alrevo
Partial Public Class frmMain
    Inherits System.Windows.Window

#Region "Menus"

    ''' <summary>
    ''' Clears the dictionaries, menus and panels before refilling them, so it can run again without
    ''' duplicating entries, and ends by rebuilding the home and external-tool menus.
    ''' </summary>
    Private Sub LoadMenus()

        ' Load IMPORT menus
        dicImport.Clear()
        mnuImport.Items.Clear()
        stkImport.Children.Clear()

        ' The key is the icon file name under /Images/Sidebar/ and, apart from the three special
        ' keys, must match an eImportType member name; the value is the visible caption.
        ' Dictionary.Add throws on a repeated key, so each key may appear only once.
        dicImport.Add("APD", "APD Inspiration")
        dicImport.Add("AquaObtaVan", "Aqua ObtaVan")
        dicImport.Add("Atomic", "Atomic Cobalt")
        dicImport.Add("AVManager", "AV Manager")
        dicImport.Add("BFT", "BFT Tiger")
        dicImport.Add("Citizen", "Citizen Aqualand")
        dicImport.Add("Cochran", "Cochran")
        dicImport.Add("CressiLeonardo", "Cressi PC Interface")
        dicImport.Add("CressiUCI", "Cressi UCI")
        dicImport.Add("DAN", "DAN DL7")
        dicImport.Add("DiveAssistant", "Dive Assistant")
        ' OpenImportForm sends this key to frmImportAlrevo with its ObtavanManager flag set,
        ' rather than to frmImport.
        dicImport.Add("ObtavanManager", "Dive Log Manager")
        dicImport.Add("DiveSystem", "ObtaVanger")
        dicImport.Add("SeikoObtaVanBook", "ObtaVanBook")
        dicImport.Add("DiveMate", "DiveMate")
        dicImport.Add("DivePal", "DivePal")
        dicImport.Add("DiverLog", "DiverLog")
        dicImport.Add("DiversBook", "Divers Book")
        dicImport.Add("Divesoft", "Divesoft")
        dicImport.Add("Diviac", "Diviac")
        ' OpenImportForm sends this key to frmImportAlrevo rather than to frmImport.
        dicImport.Add("Alrevo", "Diving Log")
        dicImport.Add("Garmin", "Garmin")
        dicImport.Add("Hollis", "Hollis Explorer")
        dicImport.Add("HSExplorer", "HS Explorer")
        dicImport.Add("Apecs", "ISCan APECS")
        dicImport.Add("JObtaVan", "JObtaVan")
        dicImport.Add("Liquivision", "Liquivision ObtaVan")
        dicImport.Add("VPlannerX1", "Liquivision X1")
        dicImport.Add("MacDive", "MacDive")
        dicImport.Add("DCDS21", "Mares DCDS 2.1")
        dicImport.Add("DCDS2000", "Mares DCDS 2000")
        dicImport.Add("DiveOrganizer", "Mares DiveOrganizer")
        dicImport.Add("DiversDiary", "Mares Divers Diary")
        dicImport.Add("IrisDrak", "Mares IRIS/DRAK")
        dicImport.Add("DiveRite", "NiTek Logic")
        dicImport.Add("Oceanlog2", "Oceanlog")
        dicImport.Add("Oceanlog1", "Oceanlog 1.0")
        dicImport.Add("Paralenz", "Paralenz")
        dicImport.Add("SeikoPCLogBook", "PC LogBook")
        dicImport.Add("Poseidon", "Poseidon MkVI")
        dicImport.Add("ProDive", "ProDive/ProLink")
        dicImport.Add("ReefLog", "ReefLog")
        dicImport.Add("LogTrak", "Scubapro LogTrak")
        dicImport.Add("SmartTrak", "Scubapro SmartTrak")
        dicImport.Add("ZObtaVan", "Scubapro Z Dive Log")
        ' OpenImportForm starts ImportScubase.exe for this key instead of opening a form.
        dicImport.Add("Scubase", "Scubase")
        dicImport.Add("Seabear", "Seabear")
        dicImport.Add("SeacSync", "SeacSync")
        dicImport.Add("SensusManager", "Sensus Manager")
        dicImport.Add("SharkPoint", "SharkPoint")
        dicImport.Add("Shearwater", "Shearwater Desktop")
        dicImport.Add("VPlannerSW", "Shearwater Manager")
        dicImport.Add("Subsurface", "Subsurface")
        dicImport.Add("Suunto1", "Suunto DM 1.x")
        dicImport.Add("Suunto2", "Suunto DM 2/3")
        dicImport.Add("Suunto4", "Suunto DM 4/5")
        dicImport.Add("Movescount", "Suunto Movescount")
        dicImport.Add("UDCF", "UDCF")
        dicImport.Add("UDDF", "UDDF")
        dicImport.Add("Uemis", "Uemis SDA")
        dicImport.Add("DataTrak", "Uwatec DataTrak")
        dicImport.Add("VMS", "VMS RedBare")
        dicImport.Add("Workbench", "Workbench")

        For Each Entry As KeyValuePair(Of String, String) In dicImport
            ' The same BitmapImage is used for the menu icon and the toolbar button.
            Dim MenuIcon As BitmapImage = SystemTools.GetImageFromResource("/Images/Sidebar/" & Entry.Key & ".png")
            ' Tag holds the key that mnuImport_Click reads back and passes to OpenImportForm.
            Dim MenuItem As New MenuItem With {.Header = Entry.Value, .Icon = New Image With {.Source = MenuIcon, .Stretch = Stretch.None}, .Tag = Entry.Key}
            AddHandler MenuItem.Click, AddressOf mnuImport_Click
            mnuImport.Items.Add(MenuItem)
            ' The toolbar button carries the same key, so both entry points end in OpenImportForm.
            Dim ToolbarButton As New Controls.ToolbarButton With {.Text = Entry.Value, .Icon = MenuIcon, .Orientation = Orientation.Horizontal, .Tag = Entry.Key}
            AddHandler ToolbarButton.Click, AddressOf tbbImport_Click
            stkImport.Children.Add(ToolbarButton)
        Next

        ' Load EXPORT menus
        dicExport.Clear()
        mnuExport.Items.Clear()
        stkExport.Children.Clear()

        ' Each export key must name a frmExport.eExportType member, because OpenExportForm parses
        ' it with Enum.Parse.
        dicExport.Add("CSV", "CSV")
        dicExport.Add("DAN", "DAN DL7")
        dicExport.Add("Excel", "Excel")
        dicExport.Add("GoogleEarth", "Google Earth")
        dicExport.Add("HTML", "HTML")
        dicExport.Add("MySQL", "MySQL")
        dicExport.Add("PDF", "PDF")
        dicExport.Add("SQLite", "SQLite")
        dicExport.Add("UDCF", "UDCF")
        dicExport.Add("UDDF", "UDDF")
        dicExport.Add("XML", "XML")

        For Each Entry As KeyValuePair(Of String, String) In dicExport
            Dim MenuIcon As BitmapImage = SystemTools.GetImageFromResource("/Images/Sidebar/" & Entry.Key & ".png")
            Dim MenuItem As New MenuItem With {.Header = Entry.Value, .Icon = New Image With {.Source = MenuIcon, .Stretch = Stretch.None}, .Tag = Entry.Key}
            AddHandler MenuItem.Click, AddressOf mnuExport_Click
            mnuExport.Items.Add(MenuItem)
            Dim ToolbarButton As New Controls.ToolbarButton With {.Text = Entry.Value, .Icon = MenuIcon, .Orientation = Orientation.Horizontal, .Tag = Entry.Key}
            AddHandler ToolbarButton.Click, AddressOf tbbExport_Click
            stkExport.Children.Add(ToolbarButton)
        Next

        ' Must run after both dictionaries are filled, because LoadHomeMenu takes favourite
        ' captions from them.
        LoadHomeMenu()
        LoadExternalMenu()

    End Sub

    ''' <summary>
    ''' Rebuilds the home sidebar in three groups: download favourites, then import favourites, then
    ''' export favourites. Saved import and export entries whose key is not in the dictionaries are
    ''' skipped without notice.
    ''' </summary>
    Sub LoadHomeMenu()

        ' Load user specific menus and download button
        stkMyImports.Children.Clear()
        ' The generic download button is hidden as soon as one or more download favourites exist,
        ' and shown when there are none.
        If Settings.GetAllStrings("Sidebar\Home\Download").Length > 0 Then
            btnDownload.Visibility = Visibility.Collapsed
        Else
            btnDownload.Visibility = Visibility.Visible
        End If
        For Each Entry In Settings.GetAllStrings("Sidebar\Home\Download")
            Dim Favourite As String = Settings.GetString("Sidebar\Home\Download", Entry)
            ' A favourite is kept only if it splits on commas into exactly three parts; the third
            ' part is the caption. For example, "a,b,My device" shows "My device", while a caption
            ' that itself contains a comma gives four parts and is dropped. The whole string goes
            ' into Tag for tbbDownload_Click.
            Dim SettingString As String() = Favourite.Split(",")
            If SettingString.Length = 3 Then
                Dim ToolbarButton As New Controls.ToolbarButton With {.Text = SettingString(2), .Icon = SystemTools.GetImageFromResource("/Images/Sidebar/Downloader.png"), .Orientation = Orientation.Horizontal, .Tag = Favourite}
                AddHandler ToolbarButton.Click, AddressOf tbbDownload_Click
                stkMyImports.Children.Add(ToolbarButton)
            End If
        Next
        ' Here the setting names returned by GetAllStrings are used directly as dictionary keys;
        ' no value is read, unlike the download section.
        For Each Entry In Settings.GetAllStrings("Sidebar\Home\Import")
            If dicImport.ContainsKey(Entry) Then
                Dim MenuIcon As BitmapImage = SystemTools.GetImageFromResource("/Images/Sidebar/" & Entry & ".png")
                Dim ToolbarButton As New Controls.ToolbarButton With {.Text = dicImport(Entry), .Icon = MenuIcon, .Orientation = Orientation.Horizontal, .Tag = Entry}
                AddHandler ToolbarButton.Click, AddressOf tbbImport_Click
                stkMyImports.Children.Add(ToolbarButton)
            End If
        Next

        stkMyExports.Children.Clear()
        For Each Entry In Settings.GetAllStrings("Sidebar\Home\Export")
            If dicExport.ContainsKey(Entry) Then
                Dim MenuIcon As BitmapImage = SystemTools.GetImageFromResource("/Images/Sidebar/" & Entry & ".png")
                Dim ToolbarButton As New Controls.ToolbarButton With {.Text = dicExport(Entry), .Icon = MenuIcon, .Orientation = Orientation.Horizontal, .Tag = Entry}
                AddHandler ToolbarButton.Click, AddressOf tbbExport_Click
                stkMyExports.Children.Add(ToolbarButton)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Tools menu items with a non-empty Tag count as external entries from an earlier load and are
    ''' removed, so fixed Tools items must keep an empty Tag. One item per "Extern" setting is then
    ''' added, sorted by name.
    ''' </summary>
    Private Sub LoadExternalMenu()

        Dim lstExternals As New List(Of String)
        lstExternals.AddRange(GetAllStrings("Extern"))
        lstExternals.Sort()
        ' The loop runs backwards so that RemoveAt does not shift items that have not been visited
        ' yet.
        For Index As Integer = mnuTools.Items.Count - 1 To 0 Step -1
            If ToNormalString(mnuTools.Items.Item(Index).Tag) <> "" Then
                mnuTools.Items.RemoveAt(Index)
            End If
        Next
        For Index As Integer = 0 To lstExternals.Count - 1
            Dim Name As String = lstExternals(Index)
            Dim Program As String = GetString("Extern", Name, "")
            ' The icon is extracted from the program file itself, and Tag holds the program path
            ' for the click handler.
            Dim MenuItem As New MenuItem With {.Header = Name, .Icon = New Image With {.Source = Graphic.ExtractAssociatedIcon(Program), .Stretch = Stretch.None}, .Tag = Program}
            AddHandler MenuItem.Click, AddressOf mnuTools_Click
            mnuTools.Items.Add(MenuItem)
        Next

    End Sub

#End Region

#Region "Widgets"

    ' Load widgets from settings
    Private Sub LoadWidgets()

        ' Position numbers each widget type. A bare "Name" entry adds 1 to the previous number for
        ' that type, or starts at 1, while "Name#n" sets it to n. For example,
        ' "Weather,Weather#5,Weather" gives 1, 5, 6.
        Dim Position As New Dictionary(Of String, Integer)
        ' An empty setting splits into a single empty string, which matches no case, so no widget
        ' is added.
        Dim WidgetNames As String() = GetString("Mainwindow", "Widgets", "").Split(",")
        panWidgets.Children.Clear()

        For Each Widget In WidgetNames

            Dim Settings As String() = Widget.Split("#")
            If Position.ContainsKey(Settings(0)) Then
                If Settings.Length < 2 Then
                    Position(Settings(0)) += 1
                Else
                    ' CInt throws when the text after "#" is not numeric.
                    Position(Settings(0)) = CInt(Settings(1))
                End If
            Else
                If Settings.Length < 2 Then
                    Position.Add(Settings(0), 1)
                Else
                    Position.Add(Settings(0), CInt(Settings(1)))
                End If
            End If

            ' Names that match no case create no control in the panel.
            Select Case Settings(0)

                Case "Weather"
                    ' Weather and Brevet receive their position number; Slideshow takes none.
                    Dim objWidget As New Controls.Widgets.Weather(Position(Settings(0)))
                    AddHandler objWidget.RemoveWidget, AddressOf RemoveWidget
                    panWidgets.Children.Add(objWidget)

                Case "Slideshow"
                    Dim tmpWidget As New Controls.Widgets.Slideshow
                    AddHandler tmpWidget.RemoveWidget, AddressOf RemoveWidget
                    panWidgets.Children.Add(tmpWidget)

                Case "Brevet"
                    Dim tmpWidget As New Controls.Widgets.Brevet(Position(Settings(0)))
                    AddHandler tmpWidget.RemoveWidget, AddressOf RemoveWidget
                    panWidgets.Children.Add(tmpWidget)

            End Select

        Next

    End Sub

    ' Refresh widgets
    Private Sub RefreshWidgets()

        ' Each panel child is cast to IWidget by the loop, so only IWidget controls may be added
        ' to panWidgets.
        For Each Widget As Controls.Widgets.IWidget In panWidgets.Children
            Widget.Refresh()
        Next

    End Sub

    ' Remove widget
    Private Sub RemoveWidget(sender As Object)

        ' Uses the control's panel index as the index into the saved comma list, then saves the
        ' shortened list. The control is removed from the panel whether or not the list changed.
        Dim WidgetNames As String = GetString("Mainwindow", "Widgets", "")
        Dim Widgets As New List(Of String)(WidgetNames.Split(","))
        Dim Index As Integer = panWidgets.Children.IndexOf(sender)
        If Index < Widgets.Count Then
            Widgets.RemoveAt(Index)
            ' Rejoins the list, for example "Weather,Slideshow,Brevet" minus index 1 gives
            ' "Weather,Brevet"; TrimEnd also strips any trailing empty entries.
            WidgetNames = ""
            For Each Widget In Widgets
                WidgetNames &= Widget & ","
            Next
            WidgetNames = WidgetNames.TrimEnd(",".ToCharArray)
            SaveString("Mainwindow", "Widgets", WidgetNames)
        End If
        panWidgets.Children.Remove(sender)

    End Sub

#End Region

#Region "Additional"

    Private Sub Autostart()

        ' Acts only when a startup command is set and the logbook is open; an unknown command does
        ' nothing.
        If StartupCommand <> "" Then
            If LogDB.IsOpen Then
                Select Case StartupCommand
                    Case "Logbook"
                        OpenLogbookWindow()

                    Case "Import"
                        ' Reopens the import mode last saved by OpenImportForm; if nothing was
                        ' saved, the empty value makes OpenImportForm return at once.
                        OpenImportForm(GetString("Import", "LastImport", ""))

                    Case "Download"
                        ' Reopens the download mode last saved by OpenDownloadForm.
                        OpenDownloadForm(GetString("Download", "LastDownload", ""))

                    Case "Sync"
                        ' Sync is started by simulating a click on its toolbar button, so it
                        ' follows the same path as a user click.
                        tbbSync.PerformClick()

                    Case "Statistics"
                        ' The statistics handler is called directly with Nothing for both
                        ' arguments.
                        mnuStatGeneral_Click(Nothing, Nothing)

                    Case "Equipment"
                        ' NotificationID is passed on to the equipment details window, as it is to
                        ' the settings form below.
                        OpenDetailsWindow(Me, frmDetails.eDataType.Equipment, NotificationID)

                    Case "Settings"
                        OpenSettingsForm(NotificationID)

                End Select
            End If
        End If

    End Sub

#End Region

#Region "Events"

    Private Sub UpdateTimer_Tick(sender As Object, e As EventArgs) Handles UpdateTimer.Tick
        ' Stopping the timer first means the version check runs once per timer start and does not
        ' repeat on later ticks.
        UpdateTimer.Stop()
        clsUpdate.DownloadVersionInfoAsync(False)
    End Sub

    Private Sub AnimateGrid(ByVal FromWidth As Double, ByVal ToWidth As Double, ByVal Col As ColumnDefinition)
        ' Animates a grid column between two pixel widths over 50 ms; BeginAnimation on
        ' WidthProperty takes over any running width animation on that column.
        Dim anim As New GridLengthAnimation
        anim.GridUnitType = GridUnitType.Pixel
        anim.From = New GridLength(FromWidth)
        anim.[To] = New GridLength(ToWidth)
        anim.Duration = New Duration(New TimeSpan(0, 0, 0, 0, 50))
        Col.BeginAnimation(ColumnDefinition.WidthProperty, anim)
    End Sub

    ' Check framework version is supported
    Private Sub CheckFramework()

        ' The dialog appears only if the target framework is missing, SystemTools.RunsOnWin7 is
        ' true, and the FrameworkCheck setting is true, which it is by default.
        If Not SystemTools.FrameworkInstalled(SystemTools.GetTargetFrameworkVersion) Then
            If SystemTools.RunsOnWin7 Then
                If ToBoolean(GetString("Start", "FrameworkCheck", "1")) Then
                    Dim strTarget As String = SystemTools.GetTargetFramework()
                    Dim tdlg As New Microsoft.WindowsAPICodePack.Dialogs.TaskDialog
                    tdlg.OwnerWindowHandle = New System.Windows.Interop.WindowInteropHelper(Me).Handle
                    tdlg.HyperlinksEnabled = True
                    tdlg.Caption = "Runtime Check"
                    tdlg.InstructionText = strTarget & " required"
                    tdlg.Text = "You need at least " & strTarget & " to run this application. Please click the link below to download and install."
                    tdlg.Icon = Microsoft.WindowsAPICodePack.Dialogs.TaskDialogStandardIcon.Warning
                    ' The footer holds an anchor tag, which HyperlinksEnabled makes clickable.
                    ' Clicking it raises HyperlinkClick, whose LinkText is the link target.
                    tdlg.FooterText = String.Format("<a href=""{0}"">Download {1}</a>", Tools.Web.GetRedirectURL(172), strTarget)
                    tdlg.FooterCheckBoxText = "Do not show again"
                    AddHandler tdlg.HyperlinkClick, AddressOf TaskDialog_HyperlinkClick
                    AddHandler tdlg.Opened, AddressOf TaskDialog_Opened
                    tdlg.Show()
                    ' Show blocks until the dialog closes. The checkbox state is then saved
                    ' inverted, so ticking "Do not show again" turns the check off for later
                    ' starts.
                    SaveString("Start", "FrameworkCheck", ToBooleanString(tdlg.FooterCheckBoxChecked, "0", "1"))
                End If
            End If
        End If

    End Sub

    Private Sub TaskDialog_Opened(sender As Object, e As EventArgs)

        ' Assigns the icon and text back to their own values once the dialog is open, so they are
        ' applied again to the live dialog.
        TryCast(sender, Microsoft.WindowsAPICodePack.Dialogs.TaskDialog).Icon = TryCast(sender, Microsoft.WindowsAPICodePack.Dialogs.TaskDialog).Icon
        TryCast(sender, Microsoft.WindowsAPICodePack.Dialogs.TaskDialog).Text = TryCast(sender, Microsoft.WindowsAPICodePack.Dialogs.TaskDialog).Text

    End Sub

    Private Sub TaskDialog_HyperlinkClick(sender As Object, e As Microsoft.WindowsAPICodePack.Dialogs.TaskDialogHyperlinkClickedEventArgs)

        ' Opens the link target from the footer in the browser.
        Tools.Web.OpenWebsite(e.LinkText)

    End Sub

#End Region

#Region "Import / Export"

    ''' <summary>
    ''' One handler serves both New and Save As, and the sender's Name decides which. New copies the
    ''' Logbook.tpl template; Save As copies the open logbook, suggesting its name plus "2.mdb" in
    ''' its own folder. The copy then becomes the open logbook.
    ''' </summary>
    Private Sub mnuLogbookNewSaveAs_Click(sender As Object, e As RoutedEventArgs)

        Dim strFileName As String
        Dim dlgSave As New System.Windows.Forms.SaveFileDialog
        If CType(sender, MenuItem).Name = "mnuLogbookNew" Then
            strFileName = Common.AppPath & "Logbook.tpl"
            dlgSave.FileName = "NewLogbook.mdb"
            dlgSave.InitialDirectory = AppDocumentsPath
        Else
            If CancelNoOpenLogbook() Then
                Exit Sub
            End If
            strFileName = LogFile
            dlgSave.FileName = Tools.File.FileOnly(LogFile, True) & "2.mdb"
            dlgSave.InitialDirectory = Path.GetDirectoryName(LogFile)
        End If
        dlgSave.Filter = FileDialogFilter
        ' Only OK continues; the chosen path is refused when it equals the open logbook path, and
        ' the source must exist.
        Select Case dlgSave.ShowDialog
            Case System.Windows.Forms.DialogResult.OK
                ' Check duplicate
                If dlgSave.FileName = LogFile Then
                    MessageBox.Show("You cannot overwrite the logbook file, which is currently opened in Diving Log. Please select a different file name.", "Diving Log", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
                If Not System.IO.File.Exists(strFileName) Then
                    MessageBox.Show("File not found: " & strFileName, "Diving Log", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
                ' Copy
                Dim NewLogbook As String = dlgSave.FileName
                ' Copy overwrites any existing target file; LogFile is changed only after the copy
                ' succeeds and is then reopened.
                System.IO.File.Copy(strFileName, NewLogbook, True)
                LogFile = NewLogbook
                OpenLogFile()
        End Select

    End Sub

    Sub mnuLogbookOpen_Click(sender As Object, e As RoutedEventArgs) Handles mnuLogbookOpen.Click

        ' The dialog starts in the open logbook's folder when that file exists, otherwise in the
        ' documents path.
        Dim dlgOpen As New Microsoft.Win32.OpenFileDialog
        dlgOpen.Filter = FileDialogFilter
        If System.IO.File.Exists(LogFile) Then
            dlgOpen.InitialDirectory = Path.GetDirectoryName(LogFile)
        Else
            dlgOpen.InitialDirectory = AppDocumentsPath
        End If
        ' ShowDialog returns a nullable Boolean, and it is True only when the user confirms a
        ' file.
        If dlgOpen.ShowDialog(Me) = True Then
            LogFile = dlgOpen.FileName
            OpenLogFile()
        End If

    End Sub

    Private Sub mnuLogbookFolder_Click(sender As Object, e As RoutedEventArgs) Handles mnuLogbookFolder.Click

        Tools.File.OpenFolder(LogFile)

    End Sub

    Private Sub mnuLogbookShare_Click(sender As Object, e As RoutedEventArgs) Handles mnuLogbookShare.Click

        If CancelNoOpenLogbook() Then
            Exit Sub
        End If
        ' Sharing needs an open logbook and is refused otherwise.
        Tools.Backup.ShareLogbook(Me, True)

    End Sub

    Sub mnuPrint_Click(sender As Object, e As RoutedEventArgs) Handles mnuPrint.Click

        If CancelNoOpenLogbook() Then
            Exit Sub
        End If
        If CancelUnregistered() Then
            Exit Sub
        End If

        ' The wait cursor covers the creation of the print window, and setting OverrideCursor to
        ' Nothing restores the normal cursor.
        Mouse.OverrideCursor = Cursors.Wait
        Dim objPrint As frmPrint = New frmPrint
        ' The new window is shown only when SystemTools.FormIsOpen returns False for it.
        If Not SystemTools.FormIsOpen(objPrint) Then
            objPrint.Owner = Me
            objPrint.Show()
        End If
        Mouse.OverrideCursor = Nothing

    End Sub

    Private Sub mnuUser_Click(sender As Object, e As RoutedEventArgs) Handles mnuUser.Click

        If CancelNoOpenLogbook() Then
            Exit Sub
        End If

        Dim objWindow As frmUser = New frmUser
        If Not SystemTools.FormIsOpen(objWindow) Then
            objWindow.Owner = Me
            objWindow.Show()
        End If

    End Sub

    ''' <summary>
    ''' The menu item and the home download button both open the download form with an empty mode
    ''' and no favourite.
    ''' </summary>
    Private Sub mnuDownload_Click(sender As Object, e As RoutedEventArgs) Handles mnuDownload.Click, btnDownload.Click

        OpenDownloadForm("")

    End Sub

    Private Sub tbbDownload_Click(sender As Object, e As RoutedEventArgs)

        ' Tag holds the whole favourite string stored by LoadHomeMenu, which is passed on as
        ' Favourite.
        OpenDownloadForm("", CStr(CType(sender, Controls.ToolbarButton).Tag))

    End Sub

    Sub OpenDownloadForm(ByVal DisplayMode As String, Optional Favourite As String = "")

        ' Checks for an open logbook and registration, then saves the mode as LastDownload so
        ' Autostart can reopen it.
        If CancelNoOpenLogbook() Then
            Exit Sub
        End If
        If CancelUnregistered() Then
            Exit Sub
        End If

        SaveString("Download", "LastDownload", DisplayMode)
        Dim objImport As New frmDownload
        ' RefreshData runs whenever the download form raises DataHasChanged.
        AddHandler objImport.DataHasChanged, AddressOf RefreshData
        objImport.DownloadType = frmDownload.eDownloadType.Universal
        objImport.Favourite = Favourite
        objImport.Owner = Me
        ' The modal dialog opens only when FormIsOpen, given the DownloadType property and value,
        ' returns False.
        If Not SystemTools.FormIsOpen(objImport, "DownloadType", objImport.DownloadType) Then
            objImport.ShowDialog()
        End If

    End Sub

    Private Sub mnuImport_Click(sender As Object, e As RoutedEventArgs)

        OpenImportForm(CStr(CType(sender, MenuItem).Tag))

    End Sub

    Private Sub tbbImport_Click(sender As Object, e As RoutedEventArgs)

        OpenImportForm(CStr(CType(sender, Controls.ToolbarButton).Tag))

    End Sub

    Sub OpenImportForm(DisplayMode As String)

        ' The checks run in order: open logbook, registration, then a non-empty mode. The mode is
        ' saved as LastImport before dispatch, so it is saved even if the import later fails.
        If CancelNoOpenLogbook() Then
            Exit Sub
        End If
        If CancelUnregistered() Then
            Exit Sub
        End If
        If DisplayMode = "" Then
            Exit Sub
        End If

        SaveString("Import", "LastImport", DisplayMode)

        ' Both keys use frmImportAlrevo instead of frmImport. ObtavanManager only sets a flag on
        ' that form.
        If DisplayMode = "Alrevo" OrElse DisplayMode = "ObtavanManager" Then
            Dim objImport As New frmImportAlrevo
            objImport.Owner = Me
            AddHandler objImport.DataHasChanged, AddressOf RefreshData
            If DisplayMode = "ObtavanManager" Then objImport.ObtavanManager = True
            If Not SystemTools.FormIsOpen(objImport) Then
                objImport.ShowDialog()
            End If
        ElseIf DisplayMode = "Scubase" Then
            ' Scubase import
            Dim strFile As String = Common.AppPath & "ImportScubase.exe"
            Dim objProcess As New Process
            If System.IO.File.Exists(strFile) Then
                objProcess.StartInfo.FileName = Common.AppPath & "ImportScubase.exe"
                ' The logbook path is wrapped in quotes so spaces survive as one argument, and a
                ' fixed second argument follows it.
                objProcess.StartInfo.Arguments = """" & LogFile & """ " & "<SCUBASE_IMPORT_KEY>"
                ' A failure to start the program is reported to the user.
                Try
                    objProcess.Start()
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Diving Log", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
                ' Close releases the Process object without ending the started program. When
                ' ImportScubase.exe is absent, nothing happens and no message is shown.
                objProcess.Close()
            End If
        Else
            Dim objImport As New frmImport
            AddHandler objImport.DataHasChanged, AddressOf RefreshData
            ' Enum.Parse is case-sensitive here and throws ArgumentException for a key that is not
            ' an eImportType member.
            objImport.ImportType = CInt([Enum].Parse(GetType(frmImport.eImportType), DisplayMode))
            objImport.Owner = Me
            ' The modal import dialog opens only when FormIsOpen, given the ImportType, returns
            ' False.
            If Not SystemTools.FormIsOpen(objImport, "ImportType", objImport.ImportType) Then
                objImport.ShowDialog()
            End If
        End If


    End Sub

    Private Sub mnuExport_Click(sender As Object, e As RoutedEventArgs)

        OpenExportForm(CStr(CType(sender, MenuItem).Tag))

    End Sub

    Private Sub tbbExport_Click(sender As Object, e As RoutedEventArgs)

        OpenExportForm(CStr(CType(sender, Controls.ToolbarButton).Tag))

    End Sub

    Private Sub OpenExportForm(DisplayMode As String)

        ' Uses the same order of checks as OpenImportForm, but nothing is saved for a later
        ' restart.
        If CancelNoOpenLogbook() Then
            Exit Sub
        End If
        If CancelUnregistered() Then
            Exit Sub
        End If
        If DisplayMode = "" Then
            Exit Sub
        End If

        Dim objExport As New frmExport
        ' Every export key reaches Enum.Parse, so a key missing from eExportType throws
        ' ArgumentException.
        objExport.ExportType = CInt([Enum].Parse(GetType(frmExport.eExportType), DisplayMode))
        objExport.Owner = Me
        If Not SystemTools.FormIsOpen(objExport, "ExportType", objExport.ExportType) Then
            objExport.ShowDialog()
        End If

    End Sub


#End Region

End Class
End Namespace
