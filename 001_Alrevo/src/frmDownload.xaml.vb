' Runs a step-by-step wizard that reads dives from a dive computer and writes the ones the user
' picks into the Logbook table. ImportStep holds the position: step 1 picks manufacturer, device
' and port; step 2 runs the download through Downloader or MassStorage, and the DownloadComplete
' handler moves the wizard on; step 3 shows computer info, step 4 the checkable dive list, step 5
' the add-or-update choice, and step 6 imports. LastDiveDate decides which downloaded dives count
' as new, and CheckedItemsCount must track the checked list items because steps 4 to 6 size
' everything from it.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alrevo.Calculations
Imports Alrevo.Controls
Imports Alrevo.Converter
Imports Alrevo.Download
Imports Alrevo.Import
Imports Alrevo.Logbook
Imports Alrevo.Tools
Imports Alrevo.Tools.USB
Imports Microsoft.Win32

Namespace Alrevo
Partial Public Class frmDownload
    ''' <summary>
    ''' Created in the Loaded handler; its serial arrival and removal events rebuild the port list
    ''' through LoadTransports.
    ''' </summary>
    Dim WithEvents DeviceWatcher As DriveDetector
    ''' <summary>
    ''' Points at whichever of clsDownload or clsMassStorage ran the last download; steps 3 to 6 and
    ''' Import read DiveList, SkipComputerInfo and DiveComputerName from it.
    ''' </summary>
    Private CurrentDownload As IDownloader
    ''' <summary>
    ''' Wizard position from 1 to 6. btnNext_Click increments it before its Select Case and
    ''' btnBack_Click decrements it. DownloadComplete steps it back after a failed or dump-only
    ''' download, so the next Next click repeats step 2.
    ''' </summary>
    Private ImportStep As Integer
    ''' <summary>
    ''' Start of the newest logbook dive; ShowDives checks and tags as "new" every downloaded dive
    ''' that starts after it, and it is also handed to the downloader.
    ''' </summary>
    Private LastDiveDate As Date
    ''' <summary>
    ''' End of the previous dive (start plus Divetime minutes); ShowDives carries it forward dive by
    ''' dive to work out surface intervals. It is Nothing when the logbook is empty.
    ''' </summary>
    Private PrevSurfIntDate As Date
    ''' <summary>
    ''' DownloadError is set by either error handler; IgnoreError is set only when the user accepts
    ''' a partial download, and DownloadComplete reads both to choose between continuing and going
    ''' back.
    ''' </summary>
    Private DownloadError, IgnoreError As Boolean
    ''' <summary>
    ''' Logbook IDs that update mode overwrites, consumed from the front in Import, one per checked
    ''' dive.
    ''' </summary>
    Private UpdateIDs As New List(Of Integer)
    ''' <summary>
    ''' Number of checked dives. Each item's CheckedChanged adds or removes one, and the select
    ''' handlers set it outright after their loops; Next is enabled only while it is above zero.
    ''' </summary>
    Private CheckedItemsCount As Integer = 0
    ''' <summary>
    ''' True while LoadUniversal fills the combos: cmbDevice_SelectionChanged then sets the port
    ''' column width directly instead of animating it, and LoadTransports does not try to keep the
    ''' old port.
    ''' </summary>
    Private ListInit As Boolean = True
    ''' <summary>
    ''' ID of the BLE device chosen in frmComputerList, passed to Downloader.Download; reset to an
    ''' empty string when the dialog is cancelled.
    ''' </summary>
    Private SelectedDeviceID As String = ""
    ''' <summary>
    ''' Favourite split on commas into port, manufacturer and device; it is kept only when it has
    ''' exactly three parts.
    ''' </summary>
    Private FavArr As String()
    ''' <summary>
    ''' Stored entries of the Sidebar\Home\Download settings section; CheckFavorite looks up the
    ''' comma-free port, manufacturer and device string in it.
    ''' </summary>
    Private FavList As List(Of String)
    ''' <summary>
    ''' Set only while a BLE scan is started from btnBack_Click; clsDownload_DeviceReceived forwards
    ''' found devices to it.
    ''' </summary>
    Private dlgComputerList As frmComputerList
    ''' <summary>
    ''' Universal is the only value; Import saves the fingerprint only for it.
    ''' </summary>
    Public Enum eDownloadType
        Universal
    End Enum

    ''' <summary>
    ''' Raised once at the end of Import, after the table has been written back, so the owner can
    ''' refresh.
    ''' </summary>
    Public Event DataHasChanged(SourceForm As Window)
    Private WithEvents clsDownload As Downloader
    Private WithEvents clsMassStorage As MassStorage
    Private _DownloadType As eDownloadType
    Private _Favourite As String
    Public Property DownloadType As eDownloadType
        Get
            Return _DownloadType
        End Get
        Set(value As eDownloadType)
            _DownloadType = value
        End Set
    End Property

    ''' <summary>
    ''' A "port,manufacturer,device" string that overrides the saved settings when set before the
    ''' window loads.
    ''' </summary>
    Public Property Favourite As String
        Get
            Return _Favourite
        End Get
        Set(value As String)
            _Favourite = value
        End Set
    End Property

    ''' <summary>
    ''' Order matters: Translate runs before LoadUniversal, which then overwrites some texts such as
    ''' btnNext's, and LoadData runs after GetLastDive, so LogDB.DBTable ends up holding the full
    ''' ordered logbook.
    ''' </summary>
    Private Sub frmDownload_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        DeviceWatcher = New DriveDetector(Me)
        chkSkip.IsChecked = ToBoolean(Settings.GetString("Download", "SkipComputer", "0"))

        ImportStep = 1
        If panStart.Visibility = Visibility.Collapsed Then SelectPanel(panStart)
        ' The same handler serves Checked and Unchecked, so the update controls are refreshed
        ' whenever either option changes state.
        AddHandler optAdd.Checked, AddressOf optAdd_Checked
        AddHandler optAdd.Unchecked, AddressOf optAdd_Checked
        AddHandler optUpdate.Checked, AddressOf optUpdate_Checked
        AddHandler optUpdate.Unchecked, AddressOf optUpdate_Checked

        Translate()
        GetLastDive()
        LoadData()
        LoadUniversal()
    End Sub

    ''' <summary>
    ''' Saves the port, skip option, manufacturer, device, new-dives and BLE options, which Loaded
    ''' and LoadUniversal read back the next time.
    ''' </summary>
    Private Sub frmDownload_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Settings.SaveString("Download", "COM", ToNormalString(cmbPort.SelectedItem))
        Settings.SaveString("Download", "SkipComputer", ToBooleanString(chkSkip.IsChecked, "1", "0"))
        Settings.SaveString("Download", "UniversalManufacturer", cmbManufacturer.SelectedItem.ToString)
        Settings.SaveString("Download", "UniversalDevice", cmbDevice.SelectedItem.ToString)
        Settings.SaveString("Download", "UniversalNewDives", ToBooleanString(chkNewDives.IsChecked, "1", "0"))
        Settings.SaveString("Download", "UnpairRepair", ToBooleanString(chkBLE.IsChecked, "1", "0"))
    End Sub

    ''' <summary>
    ''' Each numeric ID picks a localized text from lngDLL; any extra arguments are passed along
    ''' with the ID.
    ''' </summary>
    Private Sub Translate()
        Dim li As Language = lngDLL
        lblInfo.Text = li.LoadText(20001)
        lblProtocol.Text = li.LoadText(20007)
        lblProgress.Text = li.LoadText(20008, 0, 0)
        lblComplete.Text = li.LoadText(20009)
        btnBack.Content = li.LoadText(20010)
        btnNext.Content = li.LoadText(20011)
        btnClose.Content = li.LoadText(20012)
        mnuSelectNew.Header = li.LoadText(20025)
        mnuSelectAll.Header = li.LoadText(20026)
        mnuSelectNone.Header = li.LoadText(20027)
        mnuSelectInv.Header = li.LoadText(20028)
        tbbSelectNew.ToolTip = li.LoadText(20025)
        tbbSelectAll.ToolTip = li.LoadText(20026)
        tbbSelectNone.ToolTip = li.LoadText(20027)
        tbbSelectInv.ToolTip = li.LoadText(20028)
        chkSkip.Content = li.LoadText(20031)
        btnWrite.Content = li.LoadText(20032)
        panOptions.Header = li.LoadText(20033)
        optAdd.Content = li.LoadText(20071)
        optUpdate.Content = li.LoadText(20072)
        lblUpdateStart.Text = li.LoadText(20073)
        chkOverwrite.Content = li.LoadText(20106)
        chkNewDives.Content = li.LoadText(17507)
        lblPort.Text = li.LoadText(12026, True)
        lblComputer.Text = li.LoadText(17410)
        lblManufacturer.Text = li.LoadText(4547, True)
        col2.Header = li.LoadText(18503)
        col3.Header = li.LoadText(18185)
        col4.Header = li.LoadText(18536)
        col5.Header = li.LoadText(18510)
        col6.Header = li.LoadText(18511)
        chkBluetooth.Content = li.LoadText(20088)
        lnkDriver.Text = li.LoadText(20089)
        lnkErrorLog.Text = li.LoadText(20090)
        btnFavorites.ToolTip = li.LoadText(20105)
        lblNoDives.Text = li.LoadText(20085)
        li = Nothing
    End Sub

    ''' <summary>
    ''' Reads the highest-numbered logbook dive (the ordering puts it in row 0) and derives the time
    ''' after which downloaded dives count as new.
    ''' </summary>
    Private Sub GetLastDive()
        LogDB.LoadData("SELECT Divedate, Entrytime, Divetime FROM Logbook ORDER BY Number DESC, Entrytime DESC", "Logbook")
        If LogDB.DBTable.Rows.Count > 0 Then
            Try
                ' When date and entry time cannot be combined, the fallback keeps the date alone
                ' through ToDateOrNow.
                LastDiveDate = CombineDateTime(LogDB.DBTable.Rows(0)("Divedate"), LogDB.DBTable.Rows(0)("Entrytime"))
            Catch
                LastDiveDate = ToDateOrNow(LogDB.DBTable.Rows(0)("Divedate"))
            End Try
            ' End of that dive: a dive starting 10:00 with Divetime 45 gives 10:45, the base for
            ' the first surface interval in ShowDives.
            PrevSurfIntDate = LastDiveDate.AddMinutes(ToNumericDbl(LogDB.DBTable.Rows(0)("Divetime")))
        Else
            ' With an empty logbook a fixed early date makes every downloaded dive count as new,
            ' and a Nothing PrevSurfIntDate skips the interval for the first dive.
            LastDiveDate = New Date(2000, 1, 1)
            PrevSurfIntDate = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Fills cmbUpdate with one line per logbook row in Number order, so item i matches row i of
    ''' the table Import reloads with the same query.
    ''' </summary>
    Private Sub LoadData()
        LogDB.LoadData("SELECT * FROM Logbook ORDER BY Number", "Logbook")
        cmbUpdate.Items.Clear()
        For Each dr As DataRow In LogDB.DBTable.Rows
            Dim strItem = ToNumericInt(dr("Number")) & " - " & ToDateString(dr("Divedate")) & " " & ToTimeString(dr("Entrytime"))
            strItem += " - " & ToNumericString(dr("Divetime")) & " min"
            strItem += " - " & ToNumericString(dr("Depth")) & " m"
            cmbUpdate.Items.Add(strItem)
        Next
        ' With no logbook rows there is nothing to update, so only adding stays possible;
        ' otherwise the last dive is preselected.
        If cmbUpdate.Items.Count = 0 Then
            optUpdate.IsEnabled = False
        Else
            cmbUpdate.SelectedIndex = cmbUpdate.Items.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' Sets up both download sources and fills the combos. Setting cmbManufacturer.SelectedItem
    ''' fires cmbManufacturer_SelectionChanged, which fills cmbDevice and selects its first item,
    ''' which in turn runs cmbDevice_SelectionChanged and LoadTransports; the device loop below then
    ''' moves the selection to the saved or favourite device.
    ''' </summary>
    Private Sub LoadUniversal()
        clsDownload = New Downloader
        clsMassStorage = New MassStorage

        Title = lngDLL.LoadText(20091)
        picDownload.Source = SystemTools.GetImageFromResource("Download/Images/Header/Downloader.png")

        btnWrite.Visibility = Visibility.Collapsed
        btnNext.Content = lngDLL.LoadText(20013)
        btnBack.Visibility = Visibility.Collapsed
        chkBluetooth.Visibility = Visibility.Visible
        chkBluetooth.IsChecked = False
        chkBLE.IsChecked = ToBoolean(Settings.GetString("Download", "UnpairRepair", "0"), "1")
        chkNewDives.IsChecked = ToBoolean(Settings.GetString("Download", "UniversalNewDives", "1"), "1")
        lnkErrorLog.Visibility = Visibility.Collapsed
        lblWebsite.Visibility = Visibility.Collapsed
        lblWebsite.Text = "Powered by libdivecomputer"
        lnkWebsite.Visibility = Visibility.Visible
        lnkWebsite.Text = "www.libdivecomputer.org"

        ' Read before the combos fill, because their selection handlers call CheckFavorite, which
        ' uses FavList.
        FavList = New List(Of String)(Settings.GetAllStrings("Sidebar\Home\Download"))
        If Favourite <> "" Then
            FavArr = Favourite.Split(",")
            btnFavorites.Fill = Application.Current.Resources("AccentBrush")
            ' A favourite needs exactly three comma-separated parts (port, manufacturer, device);
            ' otherwise it is dropped and the saved settings are used.
            If FavArr IsNot Nothing AndAlso FavArr.Length <> 3 Then
                Favourite = ""
                FavArr = Nothing
            End If
        End If
        ListInit = True
        cmbManufacturer.ItemsSource = clsDownload.GetManufacturerList
        Dim ItemValue As String = Settings.GetString("Download", "UniversalManufacturer", "")
        ' A valid favourite overrides the saved manufacturer; FavArr(2) and FavArr(0) do the same
        ' for device and port.
        If Favourite <> "" Then ItemValue = FavArr(1)
        If cmbManufacturer.Items.Count > 0 Then
            If cmbManufacturer.Items.Contains(ItemValue) Then
                cmbManufacturer.SelectedItem = ItemValue
            Else
                cmbManufacturer.SelectedIndex = 0
            End If
        End If
        ItemValue = Settings.GetString("Download", "UniversalDevice", "")
        If Favourite <> "" Then ItemValue = FavArr(2)
        If cmbDevice.Items.Count > 0 Then
            ' Matches on DeviceName because the setting stores the name as a string, not the
            ' Device object.
            For Each itm As Downloader.Device In cmbDevice.Items
                If itm.DeviceName = ItemValue Then
                    cmbDevice.SelectedItem = itm
                    Exit For
                End If
            Next
        End If
        ListInit = False

        ' Both sources report completion through the same DownloadComplete routine, which tells
        ' them apart through CurrentDownload.
        AddHandler clsDownload.DownloadComplete, Sub() DownloadComplete()
        AddHandler clsMassStorage.DownloadComplete, AddressOf DownloadComplete
    End Sub

    ''' <summary>
    ''' Lists Bluetooth or plain serial ports depending on chkBluetooth, restores the saved COM port
    ''' and falls back to the first port; with no ports it reruns the device handler so btnNext's
    ''' state follows the device.
    ''' </summary>
    Private Sub LoadPorts()
        Dim Ports As String()
        If chkBluetooth.IsChecked Then
            Ports = SystemTools.GetBluetoothPortNames
        Else
            Ports = SystemTools.GetPortNames
        End If
        cmbPort.Items.Clear()
        For i As Integer = 0 To UBound(Ports)
            cmbPort.Items.Add(Ports(i))
        Next
        Try
            cmbPort.SelectedItem = Settings.GetString("Download", "COM", "")
        Catch
        End Try
        If cmbPort.Items.Count > 0 AndAlso cmbPort.SelectedIndex = -1 Then cmbPort.SelectedIndex = 0
        If cmbPort.Items.Count = 0 Then
            cmbDevice_SelectionChanged(Nothing, Nothing)
        Else
            btnNext.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds cmbPort from the selected device's transports. Serial adds the system's Bluetooth
    ''' or plain COM ports depending on chkBluetooth, BLE is added only when BluetoothLE reports
    ''' support, NONE adds nothing, and any other transport is added as its string form, which
    ''' Transport.Parse reads back later.
    ''' </summary>
    Private Sub LoadTransports()
        Dim PortItem As String = ""
        ' Captured before Clear, because clearing the items drops the selection; during ListInit
        ' it stays empty so the saved port wins.
        If ListInit = False Then PortItem = cmbPort.SelectedItem
        cmbPort.Items.Clear()
        ' With no device the list stays empty.
        If cmbDevice.SelectedItem Is Nothing Then Exit Sub

        Dim DeviceInfo As Downloader.Device = cmbDevice.SelectedItem
        If DeviceInfo.Transports IsNot Nothing Then
            For Each Transport As Downloader.Transport In DeviceInfo.Transports
                Select Case Transport.Transport
                    Case Downloader.dc_transport_t.DC_TRANSPORT_SERIAL
                        If chkBluetooth.IsChecked Then
                            For Each itm As String In SystemTools.GetBluetoothPortNames
                                cmbPort.Items.Add(itm)
                            Next
                        Else
                            For Each itm As String In SystemTools.GetPortNames
                                cmbPort.Items.Add(itm)
                            Next
                        End If
                    Case Downloader.dc_transport_t.DC_TRANSPORT_BLE
                        If BluetoothLE.IsSupported() Then cmbPort.Items.Add(Transport.ToString)
                    Case Downloader.dc_transport_t.DC_TRANSPORT_NONE
                        'nothing
                    Case Else
                        cmbPort.Items.Add(Transport.ToString)
                End Select
            Next
        End If
        ' Selection order: the port selected before the rebuild, then the favourite or saved port,
        ' then the first item. For example, if COM3 was selected and is still listed it stays; if
        ' it was unplugged, the saved port is tried next.
        Dim NormalString = Settings.GetString("Download", "COM", "")
        If Favourite <> "" Then NormalString = FavArr(0)
        If cmbPort.Items.Contains(PortItem) Then
            cmbPort.SelectedItem = PortItem
        ElseIf cmbPort.Items.Contains(NormalString) Then
            cmbPort.SelectedItem = NormalString
        ElseIf cmbPort.Items.Count > 0 Then
            cmbPort.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Collapses all five panels before showing the requested one, so only one panel is visible at
    ''' a time.
    ''' </summary>
    Private Sub SelectPanel(Panel As UIElement)
        panStart.Visibility = Visibility.Collapsed
        panComputer.Visibility = Visibility.Collapsed
        panDives.Visibility = Visibility.Collapsed
        panMethod.Visibility = Visibility.Collapsed
        panImport.Visibility = Visibility.Collapsed
        Panel.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Animates a column's pixel width over 150 ms; cmbDevice_SelectionChanged uses it to slide the
    ''' port column between 0 and 100.
    ''' </summary>
    Private Sub AnimateGrid(FromWidth As Double, ToWidth As Double, Col As ColumnDefinition)
        Dim da As New GridLengthAnimation()
        da.GridUnitType = GridUnitType.Pixel
        da.From = New GridLength(FromWidth)
        da.To = New GridLength(ToWidth)
        da.Duration = New Duration(TimeSpan.FromMilliseconds(150))
        Col.BeginAnimation(ColumnDefinition.WidthProperty, da)
    End Sub

    ''' <summary>
    ''' Toggles the current port, manufacturer and device as a favourite. The key is the three
    ''' values joined without commas and the value is the comma-joined form that FavArr later
    ''' parses; for example port P, manufacturer M and device D give key "PMD" and value "P,M,D".
    ''' </summary>
    Private Sub AddFavorite()
        Dim FavouriteString = ToNormalString(cmbPort.SelectedItem) & ","
        FavouriteString += ToNormalString(cmbManufacturer.SelectedItem) & ","
        FavouriteString += ToNormalString(cmbDevice.SelectedItem)

        If Settings.GetString("Sidebar\Home\Download", FavouriteString.Replace(",", "")) <> "" Then
            Settings.DeleteSetting("Sidebar\Home\Download", FavouriteString.Replace(",", ""))
            btnFavorites.Fill = Media.Brushes.Transparent
        Else
            Settings.SaveString("Sidebar\Home\Download", FavouriteString.Replace(",", ""), FavouriteString)
            btnFavorites.Fill = Application.Current.Resources("AccentBrush")
        End If

        ' The home menu is reloaded and FavList is re-read so CheckFavorite sees the change at
        ' once.
        MainForm.LoadHomeMenu()
        FavList = New List(Of String)(Settings.GetAllStrings("Sidebar\Home\Download"))
    End Sub

    ''' <summary>
    ''' Builds the same comma-free key as AddFavorite and highlights the star button when FavList
    ''' holds it.
    ''' </summary>
    Private Sub CheckFavorite()
        Dim FavouriteString = ToNormalString(cmbPort.SelectedItem) &
                ToNormalString(cmbManufacturer.SelectedItem) &
                ToNormalString(cmbDevice.SelectedItem)

        If FavList.Contains(FavouriteString) Then
            btnFavorites.Fill = Application.Current.Resources("AccentBrush")
        Else
            btnFavorites.Fill = Media.Brushes.Transparent
        End If
    End Sub

    ''' <summary>
    ''' For a BLE port, btnBack becomes the scan button that btnBack_Click handles at step 1, and
    ''' the re-pair option replaces the Bluetooth checkbox; for any other port, btnBack goes back to
    ''' its normal text and stays hidden, and chkBluetooth follows the device's Bluetooth flag.
    ''' </summary>
    Private Sub cmbPort_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbPort.SelectionChanged
        If Downloader.Transport.Parse(cmbPort.SelectedItem).Transport = Downloader.dc_transport_t.DC_TRANSPORT_BLE Then
            btnBack.Content = lngDLL.LoadText(2142)
            btnBack.IsEnabled = True
            btnBack.Visibility = Visibility.Visible
            chkBLE.Visibility = Visibility.Visible
            chkBluetooth.Visibility = Visibility.Collapsed
        Else
            btnBack.Content = lngDLL.LoadText(20010)
            btnBack.IsEnabled = False
            btnBack.Visibility = Visibility.Collapsed
            chkBLE.Visibility = Visibility.Collapsed
            chkBluetooth.Visibility = BooleanToVisibility(CType(cmbDevice.SelectedItem, Downloader.Device).Bluetooth)
        End If
        CheckFavorite()
    End Sub

    Private Sub cmbManufacturer_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbManufacturer.SelectionChanged
        ' Clearing the source first forces a full rebind; selecting index 0 then fires
        ' cmbDevice_SelectionChanged for the new manufacturer's first device.
        cmbDevice.ItemsSource = Nothing
        cmbDevice.ItemsSource = clsDownload.GetDeviceList(cmbManufacturer.SelectedItem.ToString)
        If cmbDevice.Items.Count > 0 Then cmbDevice.SelectedIndex = 0
        CheckFavorite()
    End Sub

    ''' <summary>
    ''' Rebuilds the port list for the chosen device and derives the layout from it: port column
    ''' width, Bluetooth options, whether Next is allowed, the log and driver options, the dump
    ''' option and the favourite highlight.
    ''' </summary>
    Private Sub cmbDevice_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbDevice.SelectionChanged
        If cmbDevice.SelectedItem IsNot Nothing Then
            Dim fd As Downloader.Device = cmbDevice.SelectedItem
            lblInfo.Text = lngDLL.LoadText(20000, cmbDevice.SelectedItem.ToString)
            LoadTransports()
            ' The port column is hidden when the device lists no transports, or when it has at
            ' most one transport, needs no port and the list has at most one entry. During
            ' ListInit the width is set directly; afterwards it is animated only when it actually
            ' has to change.
            If fd.Transports Is Nothing OrElse
            (fd.Transports.Count <= 1 AndAlso fd.PortRequired = False AndAlso cmbPort.Items.Count <= 1) Then
                'Port field should be collapsed
                If ListInit Then
                    panStart.ColumnDefinitions(0).Width = New GridLength(0)
                ElseIf panStart.ColumnDefinitions(0).Width.Value > 0 Then
                    AnimateGrid(100, 0, panStart.ColumnDefinitions(0))
                End If
            Else
                If ListInit Then
                    panStart.ColumnDefinitions(0).Width = New GridLength(100)
                ElseIf panStart.ColumnDefinitions(0).Width.Value = 0 Then
                    AnimateGrid(0, 100, panStart.ColumnDefinitions(0))
                End If
            End If
            ' With no port needed and at most one port entry there is nothing to choose, so Next
            ' is allowed at once; otherwise Next needs at least one port.
            If fd.PortRequired = False AndAlso cmbPort.Items.Count <= 1 Then
                chkBluetooth.Visibility = Visibility.Collapsed
                btnNext.IsEnabled = True
            Else
                If fd.Bluetooth Then
                    If Downloader.Transport.Parse(cmbPort.SelectedItem).Transport = Downloader.dc_transport_t.DC_TRANSPORT_BLE Then
                        chkBLE.Visibility = Visibility.Visible
                    Else
                        chkBluetooth.Visibility = Visibility.Visible
                    End If
                Else
                    chkBluetooth.Visibility = Visibility.Collapsed
                    chkBLE.Visibility = Visibility.Collapsed
                End If
                If cmbPort.Items.Count = 0 Then
                    btnNext.IsEnabled = False
                Else
                    btnNext.IsEnabled = True
                End If
            End If

            ' A device without DeviceDesc is downloaded through MassStorage in btnNext_Click, so
            ' the error log and driver link do not apply to it.
            If fd.DeviceDesc Is Nothing Then
                chkErrorLog.Visibility = Visibility.Collapsed
                lnkDriver.Visibility = Visibility.Collapsed
            Else
                chkErrorLog.Visibility = Visibility.Visible
                lnkDriver.Tag = Tools.Web.GetRedirectURL(161)
                lnkDriver.Visibility = Visibility.Visible
            End If
        Else
            btnNext.IsEnabled = False
        End If
        ' Re-evaluated for the new device, because whether a dump is available depends on it.
        chkErrorLog_Checked(Nothing, Nothing)
        CheckFavorite()
    End Sub

    ''' <summary>
    ''' Serves two roles. At step 1 with a BLE port it opens the device picker: old log removed,
    ''' paired devices searched, and on OK the picked ID is stored and the download starts through
    ''' btnNext_Click. Otherwise it steps the wizard back.
    ''' </summary>
    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs) Handles btnBack.Click
        If ImportStep = 1 AndAlso Downloader.Transport.Parse(cmbPort.SelectedItem).Transport = Downloader.dc_transport_t.DC_TRANSPORT_BLE Then
            dlgComputerList = New frmComputerList
            dlgComputerList.Owner = Me
            AddHandler dlgComputerList.PairedChanged, AddressOf dlgComputerList_PairedChanged
            clsDownload.DeleteLogFile()
            ' Found devices arrive through clsDownload_DeviceReceived; the dialog's PairedChanged
            ' event starts or stops the search for unpaired devices.
            clsDownload.BLEFindPaired(cmbDevice.SelectedItem, True)
            Dim Result = dlgComputerList.ShowDialog
            If Result Then
                clsDownload.BLEStopDiscover(cmbDevice.SelectedItem)
                SelectedDeviceID = dlgComputerList.SelectedID
                btnNext_Click(sender, e)
            Else
                clsDownload.BLEStopDiscover(cmbDevice.SelectedItem)
                SelectedDeviceID = ""
            End If
        Else
            ' Going back from step 4 lands on the computer panel (3), and from the method step 5
            ' on the dive list (4). The download step cannot be reached by going back, so Back is
            ' disabled on panel 3.
            ImportStep -= 1
            Select Case ImportStep
                Case 3
                    SelectPanel(panComputer)
                    lblInfo.Text = lngDLL.LoadText(20023)
                    btnBack.IsEnabled = False
                Case 4
                    SelectPanel(panDives)
                    lblInfo.Text = lngDLL.LoadText(16025)
                    btnNext.Content = lngDLL.LoadText(20011)
                    If chkSkip.IsChecked OrElse CurrentDownload.SkipComputerInfo Then btnBack.IsEnabled = False
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Advances the wizard and runs the new step.
    ''' </summary>
    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs) Handles btnNext.Click
        ImportStep += 1
        Select Case ImportStep
            ' Resets the error flags and the checked count, and locks the inputs for the duration
            ' of the download; DownloadComplete unlocks them.
            Case 2
                Dim dev As Downloader.Device = cmbDevice.SelectedItem
                DownloadError = False
                IgnoreError = False
                CheckedItemsCount = 0
                lblStatus.Text = lngDLL.LoadText(20015)
                btnBack.IsEnabled = False
                btnNext.IsEnabled = False
                btnClose.IsEnabled = False
                cmbPort.IsEnabled = False
                cmbManufacturer.IsEnabled = False
                cmbDevice.IsEnabled = False
                panOptions.Visibility = Visibility.Collapsed
                btnFavorites.Visibility = Visibility.Collapsed
                panProgress.Visibility = Visibility.Visible
                ProgressBar1.Value = 0
                ProgressBar1.Visibility = Visibility.Visible
                Me.Cursor = Cursors.Wait
                ' MassStorage handles devices without DeviceDesc and ports that parse as USB OTG;
                ' every other device goes through Downloader, configured from the option
                ' checkboxes first.
                If dev.DeviceDesc Is Nothing OrElse Downloader.Transport.Parse(cmbPort.SelectedItem).Transport = Downloader.dc_transport_t.DC_TRANSPORT_USBOTG Then
                    CurrentDownload = clsMassStorage
                    clsMassStorage.OnlyNewDives = chkNewDives.IsChecked
                    clsMassStorage.Download(dev)
                Else
                    CurrentDownload = clsDownload
                    ' PortName is set only for devices that need a port and only when the typed
                    ' port starts with "COM".
                    If CType(cmbDevice.SelectedItem, Downloader.Device).PortRequired AndAlso
                    cmbPort.Text IsNot Nothing AndAlso
                    cmbPort.Text <> "" AndAlso
                    cmbPort.Text.StartsWith("COM") Then clsDownload.PortName = cmbPort.Text
                    clsDownload.WriteToLogfile = chkErrorLog.IsChecked
                    clsDownload.WriteToBinary = chkDump.IsChecked
                    clsDownload.OnlyNewDives = chkNewDives.IsChecked
                    clsDownload.LastDiveDate = LastDiveDate
                    ' The re-pair checkbox drives both pairing and unpairing.
                    clsDownload.PairBLE = chkBLE.IsChecked
                    clsDownload.UnpairBLE = chkBLE.IsChecked
                    clsDownload.Download(dev, Downloader.Transport.Parse(cmbPort.SelectedItem), SelectedDeviceID, Me)
                End If
            Case 3
                btnBack.Content = lngDLL.LoadText(20010)
                ' When computer info is skipped, this recursive call moves straight on to step 4.
                If chkSkip.IsChecked OrElse CurrentDownload.SkipComputerInfo Then
                    btnNext_Click(Nothing, Nothing)
                Else
                    'Show computer info
                    SelectPanel(panComputer)
                    lblInfo.Text = lngDLL.LoadText(20023)
                End If
            Case 4 ' Show dives
                lblInfo.Text = lngDLL.LoadText(16025)
                SelectPanel(panDives)
                If CurrentDownload.SkipComputerInfo = False Then btnBack.IsEnabled = True
                If CheckedItemsCount = 0 Then
                    btnNext.IsEnabled = False
                End If
            ' Preselects the update start so the last CheckedItemsCount logbook dives are the
            ' targets: 20 entries and 3 checked dives give index 17. With fewer entries than
            ' checked dives it starts at the first entry.
            Case 5
                btnBack.IsEnabled = True
                If cmbUpdate.Items.Count >= CheckedItemsCount Then
                    cmbUpdate.SelectedIndex = cmbUpdate.Items.Count - CheckedItemsCount
                ElseIf cmbUpdate.Items.Count > 0 Then
                    cmbUpdate.SelectedIndex = 0
                End If
                SelectPanel(panMethod)
                lblInfo.Text = lngDLL.LoadText(20070)
                btnNext.Content = lngDLL.LoadText(20017)
                ' Calls the option handlers directly so the description text reflects the current
                ' count.
                If optAdd.IsChecked Then optAdd_Checked(Nothing, Nothing)
                If optUpdate.IsChecked Then optUpdate_Checked(Nothing, Nothing)
            ' Navigation is hidden so the import can only run once; Close stays as the only way
            ' out.
            Case 6
                ' Import
                SelectPanel(panImport)
                lblInfo.Text = lngDLL.LoadText(20019)
                btnClose.Content = lngDLL.LoadText(20020)
                lblProgress.Text = lngDLL.LoadText(20008, 0, CheckedItemsCount.ToString)
                btnNext.Visibility = Visibility.Collapsed
                btnBack.Visibility = Visibility.Collapsed
                Import()
        End Select
    End Sub

    ''' <summary>
    ''' Timeouts get a message naming the device and all other statuses show the raw code. When some
    ''' dives arrived anyway, the user's OK sets IgnoreError so DownloadComplete still shows them;
    ''' DownloadError is set in every case.
    ''' </summary>
    Private Sub clsDownload_DownloadError(ErrNr As Downloader.dc_status_t) Handles clsDownload.DownloadError
        If ErrNr = Downloader.dc_status_t.DC_STATUS_TIMEOUT Then
            lblStatus.Text = lngDLL.LoadText(20045, cmbDevice.SelectedItem.ToString) & " (" & ErrNr.ToString & ")"
        Else
            lblStatus.Text = "Error: " & ErrNr.ToString
        End If

        ' With logging on, the log link is shown and the log opens at once unless a binary dump
        ' was also requested.
        If clsDownload.WriteToLogfile Then
            lnkErrorLog.Visibility = Visibility.Visible
            If clsDownload.WriteToBinary = False Then Tools.File.OpenFile(clsDownload.Logfile)
        End If
        If clsDownload.DiveList.Count > 0 Then
            If MessageBox.Show(String.Format("An error ({0}) happened, but {1} dives were downloaded. Click 'OK' to show the dives.", ErrNr, clsDownload.DiveList.Count), "Download Error", MessageBoxButton.OKCancel, MessageBoxImage.Warning) = MessageBoxResult.OK Then
                IgnoreError = True
            Else
                IgnoreError = False
            End If
        End If
        DownloadError = True
    End Sub

    ''' <summary>
    ''' Mirrors progress on the taskbar; a determinate value of zero hides the taskbar progress
    ''' instead. DeviceDump leaves the status text unchanged.
    ''' </summary>
    Private Sub clsDownload_StatusUpdate(Progress As Integer, Message As Downloader.StatusMessage, IsIndeterminate As Boolean) Handles clsDownload.StatusUpdate
        ProgressBar1.Value = Progress
        ProgressBar1.IsIndeterminate = IsIndeterminate
        If Progress = 0 AndAlso IsIndeterminate = False Then
            SystemTools.TaskbarHideProgress()
        Else
            SystemTools.TaskbarSetProgress(Progress, IsIndeterminate)
        End If
        Select Case Message
            Case Downloader.StatusMessage.DeviceOpen
                lblStatus.Text = lngDLL.LoadText(20092)
            Case Downloader.StatusMessage.DeviceForEach
                lblStatus.Text = lngDLL.LoadText(20093)
            Case Downloader.StatusMessage.DeviceClose
                lblStatus.Text = lngDLL.LoadText(20094)
            Case Downloader.StatusMessage.DeviceSearch
                lblStatus.Text = lngDLL.LoadText(20102)
            Case Downloader.StatusMessage.DeviceDump
        End Select
    End Sub

    ''' <summary>
    ''' Forwarded to the dialog through its Dispatcher; the field is checked again inside the
    ''' delegate because it can change between the outer check and the invoke.
    ''' </summary>
    Private Sub clsDownload_DeviceReceived(Name As String, DeviceID As String, IsPaired As Boolean) Handles clsDownload.BLEDeviceReceived
        If dlgComputerList IsNot Nothing Then
            dlgComputerList.Dispatcher.Invoke(
                Sub()
                    If dlgComputerList IsNot Nothing Then dlgComputerList.AddDevice(Name, DeviceID, IsPaired)
                End Sub)
        End If
    End Sub

    ''' <summary>
    ''' A progress value of zero hides the taskbar progress.
    ''' </summary>
    Private Sub clsMassStorage_StatusUpdate(Progress As Integer, Message As String) Handles clsMassStorage.StatusUpdate
        lblStatus.Text = Message
        ProgressBar1.Value = Progress
        If Progress = 0 Then
            SystemTools.TaskbarHideProgress()
        Else
            SystemTools.TaskbarSetProgress(Progress)
        End If
    End Sub

    ''' <summary>
    ''' No partial-download prompt here, so IgnoreError stays False and DownloadComplete returns to
    ''' step 1.
    ''' </summary>
    Private Sub clsMassStorage_DownloadError(Message As String) Handles clsMassStorage.DownloadError
        lblStatus.Text = "Error: " & Message
        DownloadError = True
    End Sub

    ''' <summary>
    ''' Runs after either source finishes. It fills the dive list, unlocks the inputs and then picks
    ''' the next state: a binary dump saves the dump zip and steps back to 1; success or an accepted
    ''' error advances; any other error steps back to 1 so Next retries.
    ''' </summary>
    Private Sub DownloadComplete()
        If CurrentDownload Is clsDownload AndAlso clsDownload.WriteToLogfile AndAlso DownloadError = False Then
            lnkErrorLog.Visibility = Visibility.Visible
            If clsDownload.WriteToBinary = False Then Tools.File.OpenFile(clsDownload.Logfile)
        End If
        ShowDives()
        ProgressBar1.Value = 0
        ProgressBar1.Visibility = Visibility.Collapsed
        SystemTools.TaskbarHideProgress()
        btnBack.IsEnabled = True
        btnNext.IsEnabled = True
        btnClose.IsEnabled = True
        cmbPort.IsEnabled = True
        cmbManufacturer.IsEnabled = True
        cmbDevice.IsEnabled = True
        Me.Cursor = Nothing
        If CurrentDownload Is clsDownload AndAlso clsDownload.WriteToBinary Then
            ImportStep -= 1
            panOptions.Visibility = Visibility.Visible
            clsDownload.SaveDumpZipFile()
        Else
            ' The button settings after btnNext_Click are applied after it returns, so they
            ' override what steps 3 and 4 set; for example Back ends up disabled even when step 4
            ' enabled it.
            If DownloadError = False OrElse IgnoreError = True Then
                btnNext_Click(Nothing, Nothing)
                btnNext.Content = lngDLL.LoadText(20011)
                btnBack.Visibility = Visibility.Visible
                btnBack.IsEnabled = False
            Else
                ' ImportStep is 2 here, so stepping back to 1 makes the next Next click start the
                ' download again.
                ImportStep -= 1
                panOptions.Visibility = Visibility.Visible
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the dive list from CurrentDownload.DiveList and writes surface intervals into those
    ''' Dive objects, which Import later saves. GetLastDive runs first so "new" is judged against
    ''' the logbook as it is now.
    ''' </summary>
    Private Sub ShowDives()
        GetLastDive()
        lstDives.Items.Clear()
        For Each dv As Dive In CurrentDownload.DiveList
            Dim lvItem As New CheckedListViewItem(dv.Number.ToString("00"))
            ' The handler is attached before IsChecked is set, so dives checked automatically as
            ' new are counted in CheckedItemsCount.
            AddHandler lvItem.CheckedChanged, AddressOf lstDives_ItemChecked
            With lvItem.SubItems
                .Add(dv.Divedate.ToShortDateString)
                If IsNothing(dv.Entrytime) Then
                    lvItem.SubItems.Add("")
                Else
                    .Add(dv.Entrytime.Value.ToShortTimeString)
                End If
                lvItem.SubItems.Add(ToDiveTimeString(dv.Divetime, Common.DiveTimeSeconds))
                If Common.UnitFeet Then
                    lvItem.SubItems.Add(Math.Round(Units.ToFeet(dv.Depth), 1).ToString)
                Else
                    lvItem.SubItems.Add(Math.Round(dv.Depth, 1).ToString)
                End If

                Try
                    ' A dive is new only when it starts at least one whole minute after
                    ' LastDiveDate; dates that cannot be combined leave it unchecked.
                    If DateDiff(DateInterval.Minute, LastDiveDate, CombineDateTime(dv.Divedate, dv.Entrytime)) > 0 Then
                        lvItem.Tag = "new"
                        lvItem.IsChecked = True
                    End If
                Catch ex As Exception
                End Try

                ' Each dive is compared with the one before it in DiveList order, and the first
                ' with the newest logbook dive. A gap above zero and under 36 hours sets Surfint
                ' and marks the dive repetitive: a 3-hour gap qualifies, a 40-hour gap leaves the
                ' dive unchanged.
                If PrevSurfIntDate <> Nothing Then
                    Dim SurfInt As TimeSpan = dv.Divedate.Subtract(PrevSurfIntDate)
                    If SurfInt.Ticks > 0 AndAlso SurfInt.TotalHours < 36 Then
                        dv.Surfint = ToSurfaceInterval(SurfInt)
                        dv.Rep = True
                    End If
                End If
                PrevSurfIntDate = dv.Divedate.AddMinutes(dv.Divetime)

                lstDives.Items.Add(lvItem)
            End With
        Next
        ' Scrolls to the last dive; the empty-list label appears only when nothing was downloaded.
        If lstDives.Items.Count > 0 Then
            lstDives.ScrollIntoView(lstDives.Items(lstDives.Items.Count - 1))
            lblNoDives.Visibility = Visibility.Collapsed
        Else
            lblNoDives.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Writes the checked dives into the Logbook table. Each dive gets the next free number, a date
    ''' without time and the computer name, and either overwrites a queued logbook ID (update mode)
    ''' or is added as a new row.
    ''' </summary>
    Private Sub Import()
        Dim ActDiveNr, DBDiveNr, fr, ActImportNr, AllImportNr As Integer
        Dim ImportDate As DateTime
        Dim CurDive As Dive = Nothing

        'Calculate count of dives and set import values
        ActImportNr = 0
        AllImportNr = CheckedItemsCount
        ImportBase.NextID = LogDB.GetNextID("Logbook")
        ' Reloaded in Number order so row indexes match cmbUpdate's items, which LoadData built
        ' from the same query.
        LogDB.LoadData("SELECT * FROM Logbook ORDER BY Number", "Logbook")
        UpdateIDs.Clear()
        If optUpdate.IsChecked Then
            ' Queues the IDs of every row from the chosen start to the end, oldest first.
            For fr = cmbUpdate.SelectedIndex To LogDB.DBTable.Rows.Count - 1
                UpdateIDs.Add(LogDB.DBTable.Rows(fr)("ID"))
            Next
        End If
        For fr = 0 To CurrentDownload.DiveList.Count - 1
            ' List item fr belongs to DiveList item fr, because ShowDives added exactly one item
            ' per dive in the same order.
            If DirectCast(lstDives.Items(fr), CheckedListViewItem).IsChecked Then
                CurDive = CurrentDownload.DiveList.Item(fr)
                ActDiveNr = CurDive.Number
                ' Computed from the table on every iteration instead of once before the loop.
                DBDiveNr = ImportBase.GetLastDiveNumber(LogDB.DBTable) + 1
                CurDive.Number = DBDiveNr
                ' Strips the time by round-tripping through the short date string, with
                ' ToDateWithoutTime as the fallback.
                If Date.TryParse(CurDive.Divedate.ToShortDateString, ImportDate) Then CurDive.Divedate = ImportDate Else CurDive.Divedate = ToDateWithoutTime(CurDive.Divedate)
                CurDive.Computer = CurrentDownload.DiveComputerName
                ' Once the queue is used up, the remaining dives are added as new rows. For
                ' example, 3 checked dives with 2 queued IDs give 2 overwrites and 1 new row.
                If optUpdate.IsChecked AndAlso UpdateIDs.Count > 0 Then
                    DBDiveNr = ImportBase.AddDiveToTable(CurDive, LogDB.DBTable, UpdateIDs.Item(0), chkOverwrite.IsChecked)
                    UpdateIDs.RemoveAt(0)
                Else
                    DBDiveNr = ImportBase.AddDiveToTable(CurDive, LogDB.DBTable)
                End If
                ActImportNr += 1
                ' Logs the computer's dive number next to the number returned by AddDiveToTable.
                txtProtocol.Text += lngDLL.LoadText(20041, ActDiveNr.ToString, DBDiveNr.ToString) + vbNewLine
                txtProtocol.Focus()
                txtProtocol.CaretIndex = txtProtocol.Text.Length
                txtProtocol.ScrollToEnd()
                lblProgress.Text = lngDLL.LoadText(20008, ActImportNr.ToString, AllImportNr.ToString)
            End If
        Next
        ' Save Fingerprint
        If DownloadType = eDownloadType.Universal AndAlso CurDive IsNot Nothing AndAlso CurDive.Tag IsNot Nothing Then
            clsDownload.SaveFingerprint(CurDive.Tag, "Fingerprint")
            If Settings.GetString("Download", "UniversalNewDives", "") = "" Then
                chkNewDives.IsChecked = True
            End If
        End If
        ' Nothing reaches the database before this single write of the whole table.
        LogDB.UpdateData(LogDB.DBDataSet, "Logbook", LogDB.DBDataAdapterOle)
        lblComplete.Visibility = Visibility.Visible
        btnClose.Focus()
        RaiseEvent DataHasChanged(Me)
    End Sub

    ''' <summary>
    ''' Checks exactly the dives tagged "new" and sets the count to their number after the loop,
    ''' replacing whatever the per-item events added.
    ''' </summary>
    Private Sub SelectNew_Click(sender As Object, e As RoutedEventArgs) Handles mnuSelectNew.Click, tbbSelectNew.Click
        Dim CheckIt As Integer = 0
        For Each itm As CheckedListViewItem In lstDives.Items
            If itm.Tag = "new" Then
                itm.IsChecked = True
                CheckIt += 1
            Else
                itm.IsChecked = False
            End If
        Next
        CheckedItemsCount = CheckIt
        btnNext.IsEnabled = CheckedItemsCount > 0
    End Sub

    ''' <summary>
    ''' Checks every dive and sets the count to the list size.
    ''' </summary>
    Private Sub SelectAll_Click(sender As Object, e As RoutedEventArgs) Handles mnuSelectAll.Click, tbbSelectAll.Click
        Dim CheckIt As Integer = 0
        For Each itm As CheckedListViewItem In lstDives.Items
            itm.IsChecked = True
            CheckIt += 1
        Next
        CheckedItemsCount = CheckIt
        btnNext.IsEnabled = CheckedItemsCount > 0
    End Sub

    ''' <summary>
    ''' Unchecks every dive; Next stays disabled until something is checked again.
    ''' </summary>
    Private Sub SelectNone_Click(sender As Object, e As RoutedEventArgs) Handles mnuSelectNone.Click, tbbSelectNone.Click
        For Each itm As CheckedListViewItem In lstDives.Items
            itm.IsChecked = False
        Next
        btnNext.IsEnabled = False
        CheckedItemsCount = 0
    End Sub

    ''' <summary>
    ''' Flips every checkbox; the new count is the number of dives that were unchecked before.
    ''' </summary>
    Private Sub SelectInv_Click(sender As Object, e As RoutedEventArgs) Handles mnuSelectInv.Click, tbbSelectInv.Click
        Dim CheckIt As Integer = 0
        For Each itm As CheckedListViewItem In lstDives.Items
            If itm.IsChecked Then
                itm.IsChecked = False
            Else
                itm.IsChecked = True
                CheckIt += 1
            End If
        Next
        CheckedItemsCount = CheckIt
        btnNext.IsEnabled = CheckedItemsCount > 0
    End Sub

    ''' <summary>
    ''' Keeps CheckedItemsCount in step with single checkbox clicks and allows Next only while at
    ''' least one dive is checked.
    ''' </summary>
    Private Sub lstDives_ItemChecked(sender As Object)
        If CType(sender, CheckedListViewItem).IsChecked Then
            CheckedItemsCount += 1
        Else
            CheckedItemsCount -= 1
        End If
        If CheckedItemsCount = 0 Then
            btnNext.IsEnabled = False
        Else
            btnNext.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' In add mode no logbook entry is the target, so the start picker is disabled and the
    ''' overwrite option is hidden.
    ''' </summary>
    Private Sub optAdd_Checked(sender As Object, e As RoutedEventArgs)
        cmbUpdate.IsEnabled = False
        lblUpdateStart.IsEnabled = False
        chkOverwrite.Visibility = Visibility.Collapsed
        lblUpdateDesc.Text = lngDLL.LoadText(20074, CheckedItemsCount.ToString)
    End Sub

    ''' <summary>
    ''' Recomputes the description for the currently selected start entry.
    ''' </summary>
    Private Sub optUpdate_Checked(sender As Object, e As RoutedEventArgs)
        cmbUpdate.IsEnabled = True
        lblUpdateStart.IsEnabled = True
        chkOverwrite.Visibility = Visibility.Visible
        cmbUpdate_SelectionChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The entries from the selected one to the end are the overwrite targets, capped at the
    ''' checked count; the rest of the checked dives are added. With 10 entries, index 8 and 5
    ''' checked dives, the values are 2 and 3.
    ''' </summary>
    Private Sub cmbUpdate_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbUpdate.SelectionChanged
        Dim AddCount As Integer = cmbUpdate.Items.Count - cmbUpdate.SelectedIndex
        Dim OverCount As Integer = CheckedItemsCount
        If AddCount > OverCount Then AddCount = OverCount
        OverCount = CheckedItemsCount - AddCount
        lblUpdateDesc.Text = lngDLL.LoadText(20075, AddCount.ToString, OverCount.ToString)
    End Sub

    ''' <summary>
    ''' A serial device plugged in or removed changes the available ports, so the list is rebuilt.
    ''' </summary>
    Private Sub DeviceWatcher_DeviceArrived(sender As Object, e As DriveDetectorEventArgs) Handles DeviceWatcher.DeviceArrived
        If e.DeviceType = DriveDetectorEventArgs.eDeviceType.Serial Then LoadTransports()
    End Sub

    Private Sub DeviceWatcher_DeviceRemoved(sender As Object, e As DriveDetectorEventArgs) Handles DeviceWatcher.DeviceRemoved
        If e.DeviceType = DriveDetectorEventArgs.eDeviceType.Serial Then LoadTransports()
    End Sub

    ''' <summary>
    ''' Switches the port list between Bluetooth and plain serial ports.
    ''' </summary>
    Private Sub chkBluetooth_Checked(sender As Object, e As RoutedEventArgs) Handles chkBluetooth.Checked, chkBluetooth.Unchecked
        LoadTransports()
    End Sub

    ''' <summary>
    ''' The dump option is offered only with logging on, a device selected and a dump available for
    ''' it. Whenever it is hidden it is also unchecked, so WriteToBinary cannot stay on unseen.
    ''' </summary>
    Private Sub chkErrorLog_Checked(sender As Object, e As RoutedEventArgs) Handles chkErrorLog.Checked, chkErrorLog.Unchecked
        If chkErrorLog.IsChecked Then
            If cmbDevice.SelectedItem IsNot Nothing Then
                If clsDownload.DumpAvailable(cmbDevice.SelectedItem) = False Then
                    chkDump.Visibility = Visibility.Collapsed
                    chkDump.IsChecked = False
                Else
                    chkDump.Visibility = Visibility.Visible
                End If
            Else
                chkDump.Visibility = Visibility.Collapsed
                chkDump.IsChecked = False
            End If
        Else
            chkDump.Visibility = Visibility.Collapsed
            chkDump.IsChecked = False
        End If
    End Sub

    Private Sub lnkWebsite_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles lnkWebsite.MouseLeftButtonUp
        Tools.Web.OpenWebsite("https://www.libdivecomputer.org/")
    End Sub

    ''' <summary>
    ''' A right-click shows the version reported by the download library.
    ''' </summary>
    Private Sub lnkWebsite_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles lnkWebsite.MouseRightButtonUp
        MessageBox.Show(clsDownload.GetVersion, "Libdivecomputer Version", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Opens the log file through the shell when it exists.
    ''' </summary>
    Private Sub lnkErrorLog_Click(sender As Object, e As RoutedEventArgs) Handles lnkErrorLog.Click
        If System.IO.File.Exists(clsDownload.Logfile) Then
            System.Diagnostics.Process.Start(clsDownload.Logfile)
        Else
            MessageBox.Show("Logfile not found.", Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' The Tag holds the URL that cmbDevice_SelectionChanged stored for devices with DeviceDesc.
    ''' </summary>
    Private Sub lnkDriver_Click(sender As Object, e As RoutedEventArgs) Handles lnkDriver.Click
        If lnkDriver.Tag IsNot Nothing Then Tools.Web.OpenWebsite(lnkDriver.Tag)
    End Sub

    Private Sub btnFavourites_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles btnFavorites.MouseLeftButtonUp
        AddFavorite()
    End Sub

    ''' <summary>
    ''' Raised by the picker dialog: True starts discovery of unpaired devices, False stops it.
    ''' </summary>
    Private Sub dlgComputerList_PairedChanged(SearchUnpaired As Boolean)
        If SearchUnpaired Then
            clsDownload.BLEStartDiscover(cmbDevice.SelectedItem, False)
        Else
            clsDownload.BLEStopDiscover(cmbDevice.SelectedItem)
        End If
    End Sub

    ''' <summary>
    ''' The favourites button is shown only while the options expander is open.
    ''' </summary>
    Private Sub panOptions_Expanded(sender As Object, e As RoutedEventArgs) Handles panOptions.Expanded
        btnFavorites.Visibility = Visibility.Visible
    End Sub

    Private Sub panOptions_Collapsed(sender As Object, e As RoutedEventArgs) Handles panOptions.Collapsed
        btnFavorites.Visibility = Visibility.Collapsed
    End Sub

End Class
End Namespace
