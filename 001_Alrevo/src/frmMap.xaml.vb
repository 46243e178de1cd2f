' Shows the logbook's dive places as pins on a GMap.NET map and lets the user add, edit, delete
' and search places, draw trip overlays, run web place searches and follow a GPS position. On load
' the steps run in a fixed order: Translate, then SetupMap, then LoadData, then LoadTrips.
' SetupMap restores the icon, no-dives and overlay settings that LoadData and LoadDiveTrip read,
' and Closing saves them again. Pins, web results, trip overlays, the radar and the GPS marker all
' share GMap1.Markers and are told apart by Tag and ZIndex. Mouse handlers, the context menu and
' the place popup share the selection state CurPos, CurPlaceID, CurMarkerLabel and LockCurPos.
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports GeoFramework
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsPresentation
Imports Alrevo.Converter
Imports Alrevo.Controls
Imports Alrevo.Tools
Imports Alrevo.Sync
Imports Alrevo.Calculations

Namespace Alrevo
''' <summary>
''' Window that owns the map control and every marker on it; the search, filter, trip and GPS
''' results all end up as entries in GMap1.Markers.
''' </summary>
Public Class frmMap
#Region "Properties"
    ''' <summary>
    ''' Created here and not in XAML, so the constructor must insert it into the grid; Closing
    ''' disposes it and sets it to Nothing.
    ''' </summary>
    Private WithEvents GMap1 As New GMap.NET.WindowsPresentation.GMapControl
    ''' <summary>
    ''' Guards Closing so that settings are saved and the map is disposed only once per opening.
    ''' </summary>
    Private MeIsOpen As Boolean

    ''' <summary>
    ''' Map coordinate under the mouse, or of the clicked pin. Add, Set, Zoom and Find nearby all
    ''' use it.
    ''' </summary>
    Private CurPos As GMap.NET.PointLatLng
    ''' <summary>
    ''' ID of the place pin the user acted on, or -1 when none is. cMenu1_Opened uses this to choose
    ''' between the place menu and the empty-map menu.
    ''' </summary>
    Private CurPlaceID As Integer = -1
    ''' <summary>
    ''' While True, mouse moves no longer overwrite CurPos, so a menu action uses the point where
    ''' the menu was opened.
    ''' </summary>
    Private LockCurPos As Boolean = False
    ''' <summary>
    ''' Name of the pin last clicked. It fills the Add dialog, the delete prompt and the navigation
    ''' target.
    ''' </summary>
    Private CurMarkerLabel As String
    ''' <summary>
    ''' Extra SQL condition that the filter dialog supplies; LoadData merges it into every Place
    ''' query with CombineWhere.
    ''' </summary>
    Private WhereString As String 'Sql Where string from Filter

    ''' <summary>
    ''' Which groups of tile providers fill cmbProvider. Each value includes the groups of the
    ''' values before it, and All lists every provider the library offers.
    ''' </summary>
    Enum eProviderSet
        Osm
        OsmBing
        OsmBingGoogle
        All
    End Enum

    ''' <summary>
    ''' Overwritten in SetupMap from the stored MapProviderSet setting.
    ''' </summary>
    Private ProviderSet As eProviderSet = eProviderSet.OsmBing

    ''' <summary>
    ''' Radar animation shown at the Find nearby point until both web searches have reported back.
    ''' </summary>
    Private RadarMarker As GMapMarker
    Private RadarControl As Alrevo.Controls.RadarMarker

    ''' <summary>
    ''' GPS position marker. It is added to the map only when the first position arrives.
    ''' </summary>
    Private PositionMarker As GMapMarker
    Private PositionControl As Alrevo.Controls.PositionMarker
    ''' <summary>
    ''' Set when "zoom to position" starts the GPS, so that the first fix centers the map at zoom 17
    ''' once and then clears the flag.
    ''' </summary>
    Private ZoomPos As Boolean = False
    ''' <summary>
    ''' When True, each GPS fix recenters the map on the position marker.
    ''' </summary>
    Private FollowPos As Boolean = False
    ''' <summary>
    ''' Last GPS fix. UpdateNavPanel does nothing while this is Nothing.
    ''' </summary>
    Private CurrentPos As Location.Position
    ''' <summary>
    ''' Coordinate of the last pin clicked with the left button, used as the navigation target for
    ''' distance, time and bearing.
    ''' </summary>
    Private PlacePos As GMap.NET.PointLatLng

    ''' <summary>
    ''' Read once when the window is created. A change to the speed unit setting takes effect only
    ''' in a new window.
    ''' </summary>
    Private UnitSpeed As Units.eSpeedUnit = GetString("Start", "UnitSpeed", "0")

    ''' <summary>
    ''' Stored in each pin's Tag so that ClearMarkers can remove database pins (Local) or search
    ''' results (Web) without touching overlays, the radar or the GPS marker.
    ''' </summary>
    Enum eMarkerType
        Local
        Web
    End Enum

    ''' <summary>
    ''' Counts how many of the two web searches have finished or failed; the radar stops when it
    ''' reaches 2.
    ''' </summary>
    Private SearchCount As Integer

    ''' <summary>
    ''' Selects the alternative pin image set. Saved as "1" or "0".
    ''' </summary>
    Private AlphaFlag As Boolean = False

    ''' <summary>
    ''' How pins of places without dives, or outside the selected trip, are drawn: unchanged, at 25%
    ''' opacity, or with the second pin image.
    ''' </summary>
    Enum eNoDivesFlag
        Standard
        Transparent
        Yellow
    End Enum

    Private NoDivesFlag As eNoDivesFlag = eNoDivesFlag.Standard

    ''' <summary>
    ''' Shape drawn for the selected trip: a convex hull polygon, a route through the dives in date
    ''' order, or nothing.
    ''' </summary>
    Enum eTripOverlay
        ConvexHull
        Chronological
        NoOverlay
    End Enum

    Private TripOverlay As eTripOverlay = eTripOverlay.ConvexHull
    ''' <summary>
    ''' Place IDs visited on the selected trip. An empty list means no trip is selected, so no pin
    ''' is treated as outside a trip.
    ''' </summary>
    Private TripPlaceIDs As New List(Of Integer)

    ''' <summary>
    ''' Checks connectivity in the background so the window can open without waiting for DNS.
    ''' </summary>
    Private WithEvents BWorker As New ComponentModel.BackgroundWorker
    Private WithEvents FilterDlg As frmFilter
    Private WithEvents clsDiveboard As Diveboard
    Private WithEvents clsObtavans As Obtavans
    Private WithEvents clsGPS As Tools.Location
#End Region

#Region "Form Control"
    ''' <summary>
    ''' The map is inserted at child index 0 so the other grid children draw above it, and it goes
    ''' in row 1 below the toolbar. The context menu moves from the grid to the map, so
    ''' right-clicking the toolbar or status areas no longer opens it.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        GMap1.Margin = New Thickness(0, -2, 0, 0)

        grdMain.Children.Insert(0, GMap1)
        Grid.SetRow(GMap1, 1)
        grdMain.ContextMenu = Nothing
        GMap1.ContextMenu = cMenu1
    End Sub

    ''' <summary>
    ''' SetupMap must run before LoadData, because LoadData reads AlphaFlag and NoDivesFlag, which
    ''' SetupMap restores. The window size defaults to 892 x 601, centered on the main form.
    ''' </summary>
    Private Sub frmMap_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        'Enable TLS 1.2, important for the Map
        If RunsOnVista() Then
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        End If

        MeIsOpen = True
        Translate()
        SetupMap()
        LoadData()
        LoadTrips()
        GetWindowSize(Me, WindowState.Normal, New Size(892, 601), GetCenterParent(MainForm, Me))
    End Sub

    ''' <summary>
    ''' Ctrl+F or F3 focuses the search box, Ctrl+A zooms to all markers and F5 reloads. All of
    ''' these go through the toolbar buttons, so they behave exactly like clicks.
    ''' </summary>
    Private Sub frmMap_KeyUp(sender As Object, e As KeyEventArgs) Handles MyBase.KeyUp
        If (e.Key = Key.F AndAlso Keyboard.Modifiers = ModifierKeys.Control) OrElse e.Key = Key.F3 Then txtSearch.Focus()
        If e.Key = Key.A AndAlso Keyboard.Modifiers = ModifierKeys.Control Then tbbZoomMarkers.PerformClick()
        If e.Key = Key.F5 Then tbbRefresh.PerformClick()

        ' Accepts both the numeric keypad keys and the main keyboard plus and minus keys.
        ' While the search box has focus, these keys are typed text and do not zoom.
        If txtSearch.IsKeyboardFocusWithin Then Exit Sub
        If e.Key = Key.Add OrElse e.Key = Key.OemPlus Then tbbZoomIn.PerformClick()
        If e.Key = Key.Subtract OrElse e.Key = Key.OemMinus Then tbbZoomOut.PerformClick()
    End Sub

    ''' <summary>
    ''' Stops the GPS and cancels tile caching before the map is disposed. GMap1 is Nothing
    ''' afterwards, and MeIsOpen blocks a second run of this block.
    ''' </summary>
    Private Sub frmMap_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If MeIsOpen Then
            MeIsOpen = False
            SaveString("Map", "MapProvider", cmbProvider.SelectedIndex)
            SaveString("Map", "MapIcon", Format.ToBooleanString(AlphaFlag, "1", "0"))
            SaveString("Map", "NoDivesFlag", NoDivesFlag)
            SaveString("Map", "TripOverlay", TripOverlay)
            If clsGPS IsNot Nothing Then clsGPS.StopGPS()
            GMap1.Manager.CancelTileCaching()
            GMap1.Dispose()
            GMap1 = Nothing
            SetWindowSize(Me)
            If Owner IsNot Nothing Then Owner.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Public entry point for other windows: centers on the given point at the highest zoom, which
    ''' SetupMap sets to 20.
    ''' </summary>
    Public Sub ZoomTo(ByVal Lat As Double, ByVal Lon As Double)
        GMap1.Position = New GMap.NET.PointLatLng(Lat, Lon)
        GMap1.Zoom = GMap1.MaxZoom
    End Sub

    ''' <summary>
    ''' Fills the captions and tooltips from the language texts. Menu items are found by index or by
    ''' name, so the item order in the XAML must match the indexes used here.
    ''' </summary>
    Private Sub Translate()
        With lngDLL
            Title = .LoadText(21112)
            panNav.Translate()

            cmbProvider.ToolTip = .LoadText(5310)
            cmbZoom.ToolTip = .LoadText(5309)
            cmbTrip.ToolTip = .LoadText(4587)

            tbbSave.ToolTip = .LoadText(4555)
            tbbPrint.ToolTip = .LoadText(15003)
            tbbCopy.ToolTip = .LoadText(18096)
            tbbRefresh.ToolTip = .LoadText(5203)
            tbbFilter.ToolTip = .LoadText(21121, True)

            tbbRefresh.ToolTip = GetShortcutString(.LoadText(5203), Forms.Shortcut.F5)
            tbbZoomMarkers.ToolTip = GetShortcutString(.LoadText(5303), Forms.Shortcut.CtrlA)
            tbbClearWebMarkers.Text = .LoadText(4558)

            txtSearch.ToolTip = GetShortcutString(.LoadText(2072), Forms.Shortcut.CtrlF)
            txtSearch.TextHint = .LoadText(2072)
            tbbSearchWeb.Text = .LoadText(5306)

            tbbZoomIn.ToolTip = .LoadText(5307)
            tbbZoomOut.ToolTip = .LoadText(5308)
            tbbLabels.ToolTip = .LoadText(18284)
            tbbPosition.ToolTip = .LoadText(5312)
            tbbFollow.ToolTip = .LoadText(5322)
            tbbNav.ToolTip = .LoadText(5316)

            cmnuAdd.Header = .LoadText(5301)
            cmnuEdit.Header = .LoadText(5302)
            cmnuZoom.Header = .LoadText(5304)
            cmnuDelete.Header = .LoadText(2060)
            cmnuFindNearby.Header = .LoadText(21105)
            cmnuZoomPosition.Header = .LoadText(5319)
            cmnuZoomMarkers.Header = .LoadText(5303)
            cmnuShowDives.Header = .LoadText(11118)

            tbbIcon.ToolTip = .LoadText(4506)
            tbbIcon.GetMenuItem(0).Header = .LoadText(5337)
            tbbIcon.GetMenuItem(1).Header = "Alpha"
            tbbIcon.GetMenuItem(3).Header = .LoadText(5338)
            DirectCast(tbbIcon.GetMenuItem("mnuIcon3").Items(0), MenuItem).Header = .LoadText(5339)
            DirectCast(tbbIcon.GetMenuItem("mnuIcon3").Items(1), MenuItem).Header = .LoadText(5340)
            DirectCast(tbbIcon.GetMenuItem("mnuIcon3").Items(2), MenuItem).Header = .LoadText(5341)

            tbbTrip.ToolTip = .LoadText(4587)
            tbbTrip.GetMenuItem(0).Header = .LoadText(16612, True)
            tbbTrip.GetMenuItem(1).Header = .LoadText(14004)
            tbbTrip.GetMenuItem(2).Header = .LoadText(5342)
        End With
    End Sub

    ''' <summary>
    ''' Starts the connectivity check, restores the saved settings, builds the provider list,
    ''' configures the map control, and creates the radar and position markers, hidden and not yet
    ''' on the map.
    ''' </summary>
    Private Sub SetupMap()
        If Not BWorker.IsBusy Then BWorker.RunWorkerAsync()

        'Setting the map provider, set the combobox to selected index and invork the provider changed event

        AlphaFlag = Format.ToBoolean(GetString("Map", "MapIcon", "0"))
        ' The toolbar icon takes the image of menu item 1 (the Alpha item) so the button shows
        ' which pin style is active.
        If AlphaFlag Then tbbIcon.Icon = DirectCast(tbbIcon.GetMenuItem(1).Icon, Image).Source

        ' The stored number is converted to the enum. Values outside the three cases leave all the
        ' menu items unchecked.
        NoDivesFlag = Format.ToNumericInt(GetString("Map", "NoDivesFlag", "0"))
        Select Case NoDivesFlag
            Case eNoDivesFlag.Standard
                DirectCast(tbbIcon.GetMenuItem("mnuIcon3").Items(0), MenuItem).IsChecked = True
            Case eNoDivesFlag.Transparent
                DirectCast(tbbIcon.GetMenuItem("mnuIcon3").Items(1), MenuItem).IsChecked = True
            Case eNoDivesFlag.Yellow
                DirectCast(tbbIcon.GetMenuItem("mnuIcon3").Items(2), MenuItem).IsChecked = True
        End Select

        TripOverlay = Format.ToNumericInt(GetString("Map", "TripOverlay", "0"))
        Select Case TripOverlay
            Case eTripOverlay.ConvexHull
                tbbTrip.GetMenuItem("mnuConvexHull").IsChecked = True
            Case eTripOverlay.Chronological
                tbbTrip.GetMenuItem("mnuChronological").IsChecked = True
            Case eTripOverlay.NoOverlay
                tbbTrip.GetMenuItem("mnuNoOverlay").IsChecked = True
        End Select

        ' A stored "1" is raised to "2", so Osm+Bing becomes Osm+Bing+Google. Only the values 0 to
        ' 3 are accepted; any other value keeps the default OsmBing. The result is written back,
        ' so the setting is normalized on every start.
        Dim strProviderSet As String = GetString("Map", "MapProviderSet", "2")
        If strProviderSet = "1" Then strProviderSet = "2"
        If IsNumeric(strProviderSet) AndAlso strProviderSet >= 0 AndAlso strProviderSet <= 3 Then ProviderSet = CInt(strProviderSet)
        SaveString("Map", "MapProviderSet", ProviderSet)

        ' Example: ProviderSet 2 (OsmBingGoogle) adds three OpenStreetMap, three Bing and three
        ' Google providers, 9 entries in all. ProviderSet 0 adds only the first three.
        If ProviderSet = eProviderSet.All Then
            For Each Provider In GMapProviders.List
                cmbProvider.Items.Add(Provider)
            Next
        Else
            If ProviderSet = eProviderSet.Osm OrElse
               ProviderSet = eProviderSet.OsmBing OrElse
               ProviderSet = eProviderSet.OsmBingGoogle Then
                cmbProvider.Items.Add(GMapProviders.OpenStreetMap)
                cmbProvider.Items.Add(GMapProviders.OpenSeaMapHybrid)
                cmbProvider.Items.Add(GMapProviders.OpenCycleMap)
            End If

            If ProviderSet = eProviderSet.OsmBing OrElse
               ProviderSet = eProviderSet.OsmBingGoogle Then
                cmbProvider.Items.Add(GMapProviders.BingMap)
                cmbProvider.Items.Add(GMapProviders.BingSatelliteMap)
                cmbProvider.Items.Add(GMapProviders.BingHybridMap)
            End If

            If ProviderSet = eProviderSet.OsmBingGoogle Then
                cmbProvider.Items.Add(GMapProviders.GoogleMap)
                cmbProvider.Items.Add(GMapProviders.GoogleSatelliteMap)
                cmbProvider.Items.Add(GMapProviders.GoogleHybridMap)
            End If
        End If

        ' The saved index is used only if it is in range for the list just built. With 3
        ' providers, a stored 5 falls back to index 0. Setting SelectedIndex raises
        ' cmbProvider_SelectionChanged, and that handler assigns the map provider.
        Dim TempSetting As String = GetString("Map", "MapProvider", "0")
        If IsNumeric(TempSetting) AndAlso TempSetting >= 0 AndAlso TempSetting < cmbProvider.Items.Count Then
            cmbProvider.SelectedIndex = TempSetting
        Else
            cmbProvider.SelectedIndex = 0
        End If

        GMap1.DragButton = MouseButton.Left
        ' Wheel zoom keeps the point under the mouse fixed instead of recentering, and marker
        ' shapes do not swallow wheel events.
        GMap1.MouseWheelZoomType = GMap.NET.MouseWheelZoomType.MousePositionWithoutCenter
        GMap1.IgnoreMarkerOnMouseWheel = True
        GMap1.MinZoom = 1
        GMap1.MaxZoom = 20
        GMap1.ShowCenter = False

        ' Tile downloads use the application's proxy and user agent.
        GMapProvider.WebProxy = Tools.Web.GetProxy
        GMapProvider.UserAgent = Tools.Web.GetUserAgent

        GMap1.MultiTouchEnabled = True

        'Setup Radar
        RadarControl = New Alrevo.Controls.RadarMarker With {.Visibility = Visibility.Collapsed}
        ' The negative offset of half the control size centers the shape on its coordinate instead
        ' of placing its top-left corner there. ZIndex 3 keeps the radar and GPS markers above
        ' pins (1), web results (2) and trip overlays (0).
        RadarMarker = New GMapMarker(New GMap.NET.PointLatLng(0, 0)) With {
            .Shape = RadarControl,
            .Offset = New Point(-RadarControl.DefaultSize.Width / 2, -RadarControl.DefaultSize.Height / 2),
            .ZIndex = 3}

        'Setup Position
        PositionControl = New Alrevo.Controls.PositionMarker With {.Visibility = Visibility.Collapsed}
        PositionMarker = New GMapMarker(New GMap.NET.PointLatLng(0, 0)) With {
                .Shape = PositionControl,
                .Offset = New Point(-PositionControl.DefaultSize.Width / 2, -PositionControl.DefaultSize.Height / 2),
                .ZIndex = 3}

        'Setup Zoom
        For i = GMap1.MinZoom To GMap1.MaxZoom
            cmbZoom.Items.Add(i)
        Next
        cmbZoom.SelectedItem = 2
    End Sub

    ''' <summary>
    ''' Reloads all places with no search text. The filter from WhereString still applies.
    ''' </summary>
    Private Sub LoadData()
        LoadData("")
    End Sub

    ''' <summary>
    ''' Rebuilds the database pins. Places without Lat or Lon are skipped, and the rest are narrowed
    ''' by the filter and, if given, by a LIKE match on the name. Web result pins stay, because only
    ''' Local markers are removed.
    ''' </summary>
    Private Sub LoadData(SearchString As String)
        Dim SQL As String = ""
        Dim Img As Image
        Dim sp As StackPanel
        Dim TextBlockLabel As TextBlock
        Dim AlphaSource As BitmapImage
        Dim AlphaSourceTrans As BitmapImage
        Dim Pin As GMapMarker
        Dim MarkerType As eMarkerType = eMarkerType.Local

        ' Each style has a normal image and a second image; the second one marks places without
        ' dives or outside the trip when NoDivesFlag is Yellow.
        If AlphaFlag Then
            AlphaSource = GetImageFromResource("Logbook/Images/Map/MapPinPlace3.png")
            AlphaSourceTrans = GetImageFromResource("Logbook/Images/Map/MapPinPlace4.png")
        Else
            AlphaSource = GetImageFromResource("Logbook/Images/Map/MapPinPlace.png")
            AlphaSourceTrans = GetImageFromResource("Logbook/Images/Map/MapPinPlace2.png")
        End If

        If SearchString.Length > 0 Then
            ' The search text goes through ToSQLString before it is put inside the LIKE pattern.
            ' Example: searching for "reef" yields Place LIKE '%reef%' combined with the filter.
            SQL = String.Format("SELECT ID, Place, Lat, Lon FROM Place WHERE " & CombineWhere("Lat <> '' AND Lon <> '' AND Place LIKE '%{0}%'", WhereString) & " ORDER BY Place", ToSQLString(SearchString))
        Else
            SQL = "SELECT ID, Place, Lat, Lon FROM Place WHERE " & CombineWhere("Lat <> '' and Lon <> ''", WhereString) & " ORDER BY Place"
        End If

        ClearMarkers(eMarkerType.Local)

        LogDB.LoadData(SQL, "Place")
        ' The count shows the rows returned by the query, before any pin is built.
        lblCount.Text = LogDB.DBTable.Rows.Count.ToString & " " & lngDLL.LoadText(2125)
        For Each DBRow As DataRow In LogDB.DBTable.Rows
            Dim strLat As Double = WG84ToDouble(ToNormalString(DBRow.Item("Lat")))
            Dim strLon As Double = WG84ToDouble(ToNormalString(DBRow.Item("Lon")))
            Dim p As New GMap.NET.PointLatLng(strLat, strLon)
            ' One extra count query runs per place to find how many logbook dives refer to it.
            Dim DiveCount As Integer = LogDB.SQLScalar("SELECT Count(ID) AS DiveCount FROM Logbook WHERE PlaceID=" & DBRow.Item("ID"), 0)
            ' The Place object is stored in the image's Tag, and its Tag holds the map point; the
            ' flag click handlers read both.
            Dim Place As New Logbook.Place(DBRow.Item("ID"), ToNormalString(DBRow.Item("Place")), True) With {
                .Lat = ToNormalString(DBRow.Item("Lat")),
                .Lon = ToNormalString(DBRow.Item("Lon")),
                .Tag = p}

            Dim NoTrip As Boolean
            ' A place counts as outside the trip only while a trip is selected (TripPlaceIDs is
            ' not empty) and the place is not in that trip's list.
            If TripPlaceIDs.Count > 0 AndAlso Not TripPlaceIDs.Contains(Place.ID) Then NoTrip = True Else NoTrip = False

            ' Example: with NoDivesFlag Transparent, a place with 0 dives gets opacity 0.25 and
            ' the normal image. With Yellow it gets the second image at full opacity. With
            ' Standard, every pin looks the same.
            Img = New Image With {
                .Stretch = Stretch.None,
                .Source = IIf((DiveCount = 0 Or NoTrip) And NoDivesFlag = eNoDivesFlag.Yellow, AlphaSourceTrans, AlphaSource),
                .ToolTip = Place.LocationName,
                .Tag = Place,
                .Cursor = Cursors.Hand,
                .Opacity = IIf((DiveCount = 0 Or NoTrip) And NoDivesFlag = eNoDivesFlag.Transparent, 0.25, 1)}
            AddHandler Img.MouseLeftButtonUp, AddressOf Flag_MouseLeftButtonUp
            AddHandler Img.MouseRightButtonUp, AddressOf Flag_MouseRightButtonUp

            ' The label is hidden or shown from the Labels button state when the pin is built.
            ' That is why toggling the button reloads the pins.
            TextBlockLabel = New TextBlock With {
                .Text = Place.LocationName,
                .Opacity = 0.5,
                .Background = Brushes.Black,
                .Foreground = Brushes.White,
                .Padding = New Thickness(2, 1, 2, 1),
                .VerticalAlignment = VerticalAlignment.Top,
                .Visibility = Format.BooleanToVisibility(tbbLabels.IsChecked),
                .IsHitTestVisible = False}

            ' The image comes first in the stack panel; LoadDiveTrip relies on Children(0) being
            ' the pin image.
            sp = New StackPanel With {
                .Orientation = Orientation.Horizontal}
            sp.Children.Add(Img)
            sp.Children.Add(TextBlockLabel)

            ' The offset lifts the shape 32 pixels above the coordinate. Tag marks the pin as
            ' Local for ClearMarkers, and ZIndex 1 keeps it above the trip overlays.
            Pin = New GMapMarker(p) With {
                .Shape = sp,
                .Offset = New Point(0, -32),
                .Tag = MarkerType,
                .ZIndex = 1}

            GMap1.Markers.Add(Pin)
        Next
    End Sub

    ''' <summary>
    ''' Lists only trips that have at least one dive, plus the entry with ID -1 whatever its dive
    ''' count.
    ''' </summary>
    Private Sub LoadTrips()
        Dim TripList As List(Of Logbook.Trip) = Logbook.Collections.GetTripList(True)
        cmbTrip.Items.Clear()
        For Each Trip In TripList
            If LogDB.SQLScalar("SELECT Count(ID) AS DiveCount FROM Logbook WHERE TripID=" & Trip.ID, 0) > 0 OrElse Trip.ID = -1 Then
                cmbTrip.Items.Add(Trip)
            End If
        Next

        ' When only one entry is left, its name is replaced with a "No Trips found" text.
        If cmbTrip.Items.Count = 1 Then
            DirectCast(cmbTrip.Items(0), Logbook.Trip).TripName = "No Trips found"
        End If
    End Sub

    ''' <summary>
    ''' Loads the places of a trip's dives in dive date and entry time order, records their IDs in
    ''' TripPlaceIDs, draws the chosen overlay tagged with the trip ID, and fits the view to the
    ''' places. A place visited several times appears several times, so the route returns to it.
    ''' </summary>
    Private Sub LoadDiveTrip(TripID As Integer)
        Dim SQL As String
        Dim DBTable As DataTable
        Dim PlaceList As New List(Of GMap.NET.PointLatLng)
        Dim PlaceID As Integer

        ' The query result is kept in a local variable before the loop, because each
        ' LogDB.LoadData call inside the loop replaces LogDB.DBTable.
        LogDB.LoadData("SELECT ID, Place, PlaceID FROM Logbook WHERE TripID=" & TripID & " ORDER BY Divedate, Entrytime", "Logbook")
        DBTable = LogDB.DBTable

        TripPlaceIDs.Clear()
        For Each DBRow As DataRow In DBTable.Rows
            PlaceID = ToNumericInt(DBRow("PlaceID"))
            ' Dives without a place, or whose place has no coordinates, add nothing to the list.
            If PlaceID > 0 Then
                SQL = "SELECT ID, Place, Lat, Lon FROM Place WHERE Lat <> '' AND Lon <> '' AND ID=" & PlaceID
                LogDB.LoadData(SQL, "Place")
                If LogDB.DBTable.Rows.Count = 1 Then
                    With LogDB.DBTable.Rows(0)
                        Dim strLat As Double = WG84ToDouble(ToNormalString(.Item("Lat")))
                        Dim strLon As Double = WG84ToDouble(ToNormalString(.Item("Lon")))
                        Dim p As New GMap.NET.PointLatLng(strLat, strLon)
                        PlaceList.Add(p)

                        TripPlaceIDs.Add(PlaceID)
                    End With
                End If
            End If
        Next

        ' The bounding rectangle is given by its top-left corner (largest latitude, smallest
        ' longitude), its width in longitude and its height in latitude. Example: places at (10,
        ' 20) and (12, 25) give a top-left of (12, 20), width 5 and height 2.
        If PlaceList.Count > 0 Then
            Dim Max = PlaceList.Max(Function(item) item.Lat)
            Dim Min = PlaceList.Min(Function(item) item.Lng)
            Dim ZoomHeight = Max - PlaceList.Min(Function(item) item.Lat)
            Dim ZoomWidth = PlaceList.Max(Function(item) item.Lng) - Min

            Dim Rect As New GMap.NET.RectLatLng(Max, Min, ZoomWidth, ZoomHeight)
            Dim Overlay As GMapMarker, StrokeShape As Path

            If TripOverlay <> eTripOverlay.NoOverlay Then
                If TripOverlay = eTripOverlay.Chronological Then
                    'Chronological Route
                    Dim Route As New GMap.NET.WindowsPresentation.GMapRoute(PlaceList)
                    ' RegenerateShape creates the route's WPF path so it can be styled just below.
                    GMap1.RegenerateShape(Route)
                    Overlay = Route
                    StrokeShape = DirectCast(Route, GMapMarker).Shape
                Else
                    'Convex Hull
                    PlaceList = Calculations.GeoCalc.ConvexHull(PlaceList)
                    Dim Hull As New GMap.NET.WindowsPresentation.GMapPolygon(PlaceList)
                    GMap1.RegenerateShape(Hull)
                    Overlay = Hull
                    StrokeShape = DirectCast(Hull, GMapMarker).Shape
                End If
                If StrokeShape IsNot Nothing Then
                    StrokeShape.Fill = Application.Current.Resources("AccentBrushTransparent2")
                    StrokeShape.Stroke = Application.Current.Resources("AccentBrushTransparent4")
                    StrokeShape.StrokeThickness = 3
                    StrokeShape.Opacity = 1
                    StrokeShape.Effect = Nothing
                End If
                ' The Tag holds the trip ID so ClearTripPolygon can remove this overlay when
                ' another trip is chosen. ZIndex 0 keeps it below all pins.
                Overlay.Tag = TripID
                Overlay.ZIndex = 0
                GMap1.Markers.Add(Overlay)
            End If

            ' SetZoomToFitRect picks the largest zoom at which the rectangle fits the view.
            GMap1.Position = Rect.LocationMiddle
            GMap1.SetZoomToFitRect(Rect)
        End If
        ' ID -1 matches no trip, so the list above is empty, TripPlaceIDs is cleared and the full
        ' reload restores normal pin styling.
        If TripID = -1 Then
            tbbRefresh.PerformClick()
            Exit Sub
        End If

        ' Instead of reloading from the database, the existing Local pins (Tag value 0) are
        ' restyled in place against the new trip list. This step is needed only when pins outside
        ' the trip should look different.
        If NoDivesFlag <> eNoDivesFlag.Standard Then
            'Update Alpha Icons without dives.
            Dim AlphaStandard, AlphaTransparent As BitmapImage

            If AlphaFlag Then
                AlphaStandard = GetImageFromResource("Logbook/Images/Map/MapPinPlace3.png")
                AlphaTransparent = GetImageFromResource("Logbook/Images/Map/MapPinPlace4.png")
            Else
                AlphaStandard = GetImageFromResource("Logbook/Images/Map/MapPinPlace.png")
                AlphaTransparent = GetImageFromResource("Logbook/Images/Map/MapPinPlace2.png")
            End If

            For Each Marker In GMap1.Markers
                If TypeOf Marker Is GMapMarker AndAlso Marker.Tag IsNot Nothing AndAlso CInt(Marker.Tag) = 0 Then
                    Dim Img = DirectCast(DirectCast(Marker.Shape, StackPanel).Children(0), Image)
                    Dim NoTrip As Boolean = Not TripPlaceIDs.Contains(DirectCast(Img.Tag, Logbook.Place).ID) And TripPlaceIDs.Count > 0
                    Img.Source = IIf(NoTrip And NoDivesFlag = eNoDivesFlag.Yellow, AlphaTransparent, AlphaStandard)
                    Img.Opacity = IIf(NoTrip And NoDivesFlag = eNoDivesFlag.Transparent, 0.25, 1)
                End If
            Next
        End If
    End Sub

    Private Sub LoadShop(Address As String)
        Dim Status As GMap.NET.GeoCoderStatusCode
        Dim Latlng = GMapProviders.OpenStreetMap.GetPoint(Address, Status)
        If Latlng.HasValue Then
            Dim strStatus = Status
        End If
    End Sub

    ''' <summary>
    ''' Removes every marker, including overlays and the radar and GPS markers.
    ''' </summary>
    Private Sub ClearMarkers()
        GMap1.Markers.Clear()
    End Sub

    ''' <summary>
    ''' Walks backwards so that removing a marker does not shift the index of markers still to be
    ''' checked. Markers whose Tag is not an eMarkerType (trip overlays tagged with an Integer,
    ''' radar and GPS markers with no tag) are never removed here.
    ''' </summary>
    Private Sub ClearMarkers(MarkerType As eMarkerType)
        For i = GMap1.Markers.Count - 1 To 0 Step -1
            Dim marker = GMap1.Markers(i)
            If TypeOf marker.Tag Is eMarkerType AndAlso CType(marker.Tag, eMarkerType) = MarkerType Then GMap1.Markers.Remove(marker)
        Next
    End Sub

    ''' <summary>
    ''' Clears the trip place list first, so a reload right after this treats every pin as inside no
    ''' trip. Then it removes only the polygon or route overlays tagged with this trip ID.
    ''' </summary>
    Private Sub ClearTripPolygon(TripID As Integer)
        TripPlaceIDs.Clear()
        For i = GMap1.Markers.Count - 1 To 0 Step -1
            Dim marker = GMap1.Markers(i)
            If TypeOf marker Is GMapPolygon OrElse TypeOf marker Is GMapRoute Then
                If marker.Tag = TripID Then GMap1.Markers.Remove(marker)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The combo box holds whole levels, so the map's zoom is rounded with CInt first. Selecting it
    ''' raises cmbZoom_SelectionChanged, which writes that whole level back to the map.
    ''' </summary>
    Private Sub GMap1_OnMapZoomChanged() Handles GMap1.OnMapZoomChanged
        'Setting go between Map and Combobox
        If cmbZoom.Items.Contains(CInt(GMap1.Zoom)) Then cmbZoom.SelectedItem = CInt(GMap1.Zoom)
    End Sub

    ''' <summary>
    ''' A press on the map clears the selected place. A pin's button-up handler runs after this and
    ''' sets it again, so only clicks on empty map leave it at -1.
    ''' </summary>
    Private Sub GMap1_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles GMap1.MouseDown
        CurPlaceID = -1
        GMap1.Focus()
    End Sub

    ''' <summary>
    ''' Converts the mouse point to latitude and longitude and shows it in the status bar, unless a
    ''' menu or pin has locked CurPos.
    ''' </summary>
    Private Sub GMap1_MouseMove(sender As Object, e As MouseEventArgs) Handles GMap1.MouseMove
        If LockCurPos = False Then
            Dim p = e.GetPosition(GMap1)
            CurPos = GMap1.FromLocalToLatLng(p.X, p.Y)
            lblLat.Text = "Lat: " & Geo.DoubleToWG84(CurPos.Lat, Geo.eCoordinateType.Latitude)
            lblLon.Text = "Lon: " & Geo.DoubleToWG84(CurPos.Lng, Geo.eCoordinateType.Longitude)
        End If
    End Sub

    ''' <summary>
    ''' Clears the pin name for a right click on empty map. Flag_MouseRightButtonUp marks its event
    ''' handled, so a right click on a pin keeps its name.
    ''' </summary>
    Private Sub GMap1_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles GMap1.MouseRightButtonUp
        CurMarkerLabel = ""
    End Sub

    ''' <summary>
    ''' Centers on the clicked point and zooms in one level through the zoom button, which stops at
    ''' the combo box's last entry.
    ''' </summary>
    Private Sub GMap1_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles GMap1.MouseDoubleClick
        GMap1.Position = CurPos
        tbbZoomIn.PerformClick()
    End Sub

    ''' <summary>
    ''' Shows a wait cursor while the map switches tile provider.
    ''' </summary>
    Private Sub cmbProvider_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbProvider.SelectionChanged
        Cursor = Cursors.Wait
        If cmbProvider.SelectedItem IsNot Nothing Then GMap1.MapProvider = DirectCast(cmbProvider.SelectedItem, GMapProvider)
        GMap1.Focus()
        Cursor = Nothing
    End Sub

    ''' <summary>
    ''' The selected item is the Integer zoom level added in SetupMap.
    ''' </summary>
    Private Sub cmbZoom_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbZoom.SelectionChanged
        If cmbZoom.SelectedItem IsNot Nothing Then GMap1.Zoom = cmbZoom.SelectedItem
    End Sub

    ''' <summary>
    ''' RemovedItems holds the previously selected trip, whose overlay has to go before the new trip
    ''' is drawn. Otherwise both overlays would stay on the map.
    ''' </summary>
    Private Sub cmbTrip_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbTrip.SelectionChanged
        If e.RemovedItems.Count > 0 Then ClearTripPolygon(DirectCast(e.RemovedItems(0), Logbook.Trip).ID)
        If cmbTrip.SelectedItem IsNot Nothing Then LoadDiveTrip(DirectCast(cmbTrip.SelectedItem, Logbook.Trip).ID)
    End Sub

    ''' <summary>
    ''' Stores the new filter and reloads the pins. The search text is kept when the box holds typed
    ''' text rather than its hint.
    ''' </summary>
    Private Sub FilterDlg_FilterChanged(WhereSQL As String) Handles FilterDlg.FilterChanged
        WhereString = WhereSQL
        If txtSearch.Text <> txtSearch.TextHint Then
            LoadData(txtSearch.Text)
        Else
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Saves, prints or copies the currently visible map view as an image.
    ''' </summary>
    Private Sub tbbSave_Click(sender As Object, e As RoutedEventArgs) Handles tbbSave.Click
        Tools.Graphic.SaveImage(GMap1.ToImageSource, lngDLL.LoadText(21112), 3)
    End Sub

    Private Sub tbbPrint_Click(sender As Object, e As RoutedEventArgs) Handles tbbPrint.Click
        Printing.Print.Image(Tools.Graphic.BitmapSourceToBitmap(GMap1.ToImageSource), lngDLL.LoadText(21112))
    End Sub

    Private Sub tbbCopy_Click(sender As Object, e As RoutedEventArgs) Handles tbbCopy.Click
        Clipboard.SetImage(GMap1.ToImageSource)
    End Sub

    ''' <summary>
    ''' Rebuilds the database pins with the current search text and then reloads the map tiles.
    ''' Other handlers call this button to apply changed display settings.
    ''' </summary>
    Private Sub tbbRefresh_Click(sender As Object, e As RoutedEventArgs) Handles tbbRefresh.Click
        If txtSearch.Text <> txtSearch.TextHint Then
            LoadData(txtSearch.Text)
        Else
            LoadData()
        End If
        GMap1.ReloadMap()
    End Sub

    ''' <summary>
    ''' Allows only one filter window at a time; the window reports its result through
    ''' FilterChanged.
    ''' </summary>
    Private Sub tbbFilter_Click(sender As Object, e As RoutedEventArgs) Handles tbbFilter.Click
        If Not FormIsOpen(FilterDlg) Then
            FilterDlg = New frmFilter("Place")
            FilterDlg.Owner = Me
            Alrevo.Logbook.Filter.SetWindowPosition(Me, FilterDlg)
            FilterDlg.Show()
        End If
    End Sub

    Private Sub tbbLabels_Click(sender As Object, e As RoutedEventArgs) Handles tbbLabels.Click
        tbbRefresh.PerformClick()
    End Sub

    ''' <summary>
    ''' The menu item's Tag selects the action. The three no-dives items work like radio buttons, so
    ''' exactly one of them is checked. The closing refresh rebuilds the pins with the new images or
    ''' opacity.
    ''' </summary>
    Private Sub tbbIcon_MenuItemClick(sender As Object, e As RoutedEventArgs) Handles tbbIcon.MenuItemClick
        Dim ClickedItem As MenuItem = DirectCast(sender, MenuItem)
        Select Case ClickedItem.Tag.ToString
            Case "mnuIcon1"
                'Default Icon
                tbbIcon.Icon = DirectCast(ClickedItem.Icon, Image).Source
                AlphaFlag = False
            Case "mnuIcon2"
                'Alpha Icon
                tbbIcon.Icon = DirectCast(ClickedItem.Icon, Image).Source
                AlphaFlag = True
            Case "mnuIconDefault"
                NoDivesFlag = eNoDivesFlag.Standard
                DirectCast(tbbIcon.GetMenuItem("mnuIcon3").Items(0), MenuItem).IsChecked = True
                DirectCast(tbbIcon.GetMenuItem("mnuIcon3").Items(1), MenuItem).IsChecked = False
                DirectCast(tbbIcon.GetMenuItem("mnuIcon3").Items(2), MenuItem).IsChecked = False
            Case "mnuIconTransparent"
                NoDivesFlag = eNoDivesFlag.Transparent
                DirectCast(tbbIcon.GetMenuItem("mnuIcon3").Items(0), MenuItem).IsChecked = False
                DirectCast(tbbIcon.GetMenuItem("mnuIcon3").Items(1), MenuItem).IsChecked = True
                DirectCast(tbbIcon.GetMenuItem("mnuIcon3").Items(2), MenuItem).IsChecked = False
            Case "mnuIconYellow"
                NoDivesFlag = eNoDivesFlag.Yellow
                DirectCast(tbbIcon.GetMenuItem("mnuIcon3").Items(0), MenuItem).IsChecked = False
                DirectCast(tbbIcon.GetMenuItem("mnuIcon3").Items(1), MenuItem).IsChecked = False
                DirectCast(tbbIcon.GetMenuItem("mnuIcon3").Items(2), MenuItem).IsChecked = True
        End Select
        tbbRefresh.PerformClick()
    End Sub

    ''' <summary>
    ''' Switches the overlay style and, when a trip is selected, removes its old overlay and draws
    ''' it again in the new style.
    ''' </summary>
    Private Sub tbbTrip_MenuItemClick(sender As Object, e As RoutedEventArgs) Handles tbbTrip.MenuItemClick
        Dim ClickedItem As MenuItem = DirectCast(sender, MenuItem)
        Select Case ClickedItem.Tag.ToString
            Case "mnuConvexHull"
                TripOverlay = eTripOverlay.ConvexHull
                tbbTrip.GetMenuItem("mnuConvexHull").IsChecked = True
                tbbTrip.GetMenuItem("mnuChronological").IsChecked = False
                tbbTrip.GetMenuItem("mnuNoOverlay").IsChecked = False
            Case "mnuChronological"
                TripOverlay = eTripOverlay.Chronological
                tbbTrip.GetMenuItem("mnuConvexHull").IsChecked = False
                tbbTrip.GetMenuItem("mnuChronological").IsChecked = True
                tbbTrip.GetMenuItem("mnuNoOverlay").IsChecked = False
            Case "mnuNoOverlay"
                TripOverlay = eTripOverlay.NoOverlay
                tbbTrip.GetMenuItem("mnuConvexHull").IsChecked = False
                tbbTrip.GetMenuItem("mnuChronological").IsChecked = False
                tbbTrip.GetMenuItem("mnuNoOverlay").IsChecked = True
        End Select
        If cmbTrip.SelectedItem IsNot Nothing Then
            ClearTripPolygon(DirectCast(cmbTrip.SelectedItem, Logbook.Trip).ID)
            LoadDiveTrip(DirectCast(cmbTrip.SelectedItem, Logbook.Trip).ID)
        End If
    End Sub

    ''' <summary>
    ''' Fits the view around the map's markers; the argument is passed on to the GMap.NET call.
    ''' </summary>
    Private Sub tbbZoomMarkers_Click(sender As Object, e As RoutedEventArgs) Handles tbbZoomMarkers.Click, cmnuZoomMarkers.Click
        GMap1.ZoomAndCenterMarkers(1)
    End Sub

    ''' <summary>
    ''' Steps through the combo box rather than the map, so zoom stays in the range 1 to 20 and the
    ''' combo box shows the current level.
    ''' </summary>
    Private Sub tbbZoomIn_Click(ByVal sender As Object, e As RoutedEventArgs) Handles tbbZoomIn.Click
        If cmbZoom.SelectedIndex < cmbZoom.Items.Count - 1 Then
            cmbZoom.SelectedIndex += 1
        End If
    End Sub

    Private Sub tbbZoomOut_Click(ByVal sender As Object, e As RoutedEventArgs) Handles tbbZoomOut.Click
        If cmbZoom.SelectedIndex > 0 Then
            cmbZoom.SelectedIndex -= 1
        End If
    End Sub

    ''' <summary>
    ''' Removes only the search result pins and hides the result counts and the button itself until
    ''' the next search.
    ''' </summary>
    Private Sub tbbtbbClearWebMarkers_Click(sender As Object, e As RoutedEventArgs) Handles tbbClearWebMarkers.Click
        ClearMarkers(eMarkerType.Web)
        tbbClearWebMarkers.Visibility = Visibility.Collapsed
        Sep3.Visibility = Visibility.Collapsed
        stkWebResult1.Visibility = Visibility.Collapsed
        stkWebResult2.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Clears old results and resets the counter, then starts both searches by name. Their results
    ''' arrive later through the SearchComplete and ErrorOccurred events.
    ''' </summary>
    Private Sub tbbSearchWeb_Click(sender As Object, e As RoutedEventArgs) Handles tbbSearchWeb.Click
        ClearMarkers(eMarkerType.Web)

        SearchCount = 0

        If clsDiveboard Is Nothing Then clsDiveboard = New Diveboard
        clsDiveboard.SearchPlace(txtSearch.Text)

        If clsObtavans Is Nothing Then clsObtavans = New Obtavans
        clsObtavans.SearchPlace(txtSearch.Text)
    End Sub

    ''' <summary>
    ''' Toggles GPS tracking. PositionControl.IsActive is the on/off state. The marker is hidden
    ''' when tracking stops but stays in the marker list.
    ''' </summary>
    Private Sub tbbPosition_Click(sender As Object, e As RoutedEventArgs) Handles tbbPosition.Click
        If Tools.Location.IsSupported Then
            If Not PositionControl.IsActive Then
                tbbPosition.IsChecked = True

                If clsGPS Is Nothing Then clsGPS = New Tools.Location
                PositionControl.IsActive = True
                clsGPS.StartGPS(10)
            Else
                tbbPosition.IsChecked = False

                If clsGPS IsNot Nothing Then clsGPS.StopGPS()
                PositionControl.IsActive = False
                PositionControl.Visibility = Visibility.Collapsed
            End If
        Else
            MessageBox.Show("GPS is only supported on Windows 8 or higher.", "GPS", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Toggles recentering on each GPS fix; the tooltip switches to the text for the opposite
    ''' action.
    ''' </summary>
    Private Sub tbbFollow_Click(sender As Object, e As RoutedEventArgs) Handles tbbFollow.Click
        If FollowPos Then
            tbbFollow.IsChecked = False
            FollowPos = False
            tbbFollow.ToolTip = lngDLL.LoadText(5322)
        Else
            tbbFollow.IsChecked = True
            FollowPos = True
            tbbFollow.ToolTip = lngDLL.LoadText(5323)
        End If
    End Sub

    ''' <summary>
    ''' Slides the navigation panel in or out with the window's storyboards. The panel's current
    ''' visibility decides which one runs.
    ''' </summary>
    Private Sub tbbNav_Click(sender As Object, e As RoutedEventArgs) Handles tbbNav.Click
        If panNav.Visibility = Visibility.Visible Then
            tbbNav.IsChecked = False
            DirectCast(Resources("HideNav"), Storyboard).Begin()
        Else
            tbbNav.IsChecked = True
            DirectCast(Resources("ShowNav"), Storyboard).Begin()
        End If
    End Sub

    ''' <summary>
    ''' Enter starts the web search, but only for real text, not the hint or an empty box.
    ''' </summary>
    Private Sub txtSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyUp
        If e.Key = Key.Enter AndAlso txtSearch.Text <> txtSearch.TextHint AndAlso txtSearch.Text <> "" Then _
            tbbSearchWeb_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Every change of typed text filters the local pins at once. The web search button is enabled
    ''' only while there is text to send.
    ''' </summary>
    Private Sub txtSearch_SearchTextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.SearchTextChanged
        If txtSearch.Text <> txtSearch.TextHint Then
            LoadData(txtSearch.Text)
            If txtSearch.Text <> "" Then tbbSearchWeb.IsEnabled = True Else tbbSearchWeb.IsEnabled = False
        End If
    End Sub

    Private Sub txtSearch_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtSearch.LostFocus
        If txtSearch.Text = "" Then tbbSearchWeb.IsEnabled = False
    End Sub
#End Region

#Region "ContextMenu"
    ''' <summary>
    ''' Locks CurPos so moving to a menu item does not change the target point. A selected place
    ''' shows Show dives, Delete and an Edit item. Empty map shows Add and a Set item, which gives
    ''' coordinates to an existing place. The Tag tells cmnuEdit_Click which mode to use.
    ''' </summary>
    Private Sub cMenu1_Opened(sender As Object, e As RoutedEventArgs) Handles cMenu1.Opened
        LockCurPos = True
        If CurPlaceID > -1 Then
            cmnuShowDives.Visibility = Visibility.Visible
            cmnuDelete.Visibility = Visibility.Visible
            cmnuAdd.Visibility = Visibility.Collapsed
            cmnuEdit.Header = lngDLL.LoadText(2058)
            cmnuEdit.Tag = "Edit"
        Else
            cmnuShowDives.Visibility = Visibility.Collapsed
            cmnuDelete.Visibility = Visibility.Collapsed
            cmnuAdd.Visibility = Visibility.Visible
            cmnuEdit.Header = lngDLL.LoadText(5302)
            cmnuEdit.Tag = "Set"
        End If
    End Sub

    ''' <summary>
    ''' Releases the coordinate lock and clears the selection when the menu goes away.
    ''' </summary>
    Private Sub cMenu1_Closed(sender As Object, e As RoutedEventArgs) Handles cMenu1.Closed
        LockCurPos = False
        CurPlaceID = -1
    End Sub

    ''' <summary>
    ''' Asks for a name, prefilled with the clicked pin's name, and inserts a new Place row at
    ''' CurPos. The row gets the next free ID, a fresh GUID and a UTC timestamp. An empty name or a
    ''' cancelled dialog adds nothing.
    ''' </summary>
    Private Sub cmnuAdd_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs) Handles cmnuAdd.Click
        Dim Taskdlg As New frmTaskDialog
        Dim DBLat As String, DBLon As String
        Dim SQL As String
        Taskdlg.Owner = Me
        Taskdlg.Title = lngDLL.LoadText(21123)
        Taskdlg.picIcon.Source = GetImageFromResource("Logbook/Images/Map/MapPinPlace.png")
        Taskdlg.lblHeader.Text = lngDLL.LoadText(21123)
        Taskdlg.lblMessage.Text = lngDLL.LoadText(5300)
        Taskdlg.txtInput.Text = CurMarkerLabel
        If Taskdlg.ShowDialog Then
            If Taskdlg.txtInput.Text <> "" Then
                ' Coordinates are stored as WG84 text, the same format LoadData parses back with
                ' WG84ToDouble.
                DBLat = ToSQLString(Geo.DoubleToWG84(CurPos.Lat, Geo.eCoordinateType.Latitude))
                DBLon = ToSQLString(Geo.DoubleToWG84(CurPos.Lng, Geo.eCoordinateType.Longitude))
                SQL = String.Format("INSERT INTO Place (ID, Place, Lat, Lon, UUID, Updated) VALUES ({0}, '{1}', '{2}', '{3}', '{4}', '{5}')", LogDB.GetNextID("Place"), ToSQLString(Taskdlg.txtInput.Text), DBLat, DBLon, Guid.NewGuid, Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"))
                LogDB.SQLQuery(SQL)
                LoadData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' In Edit mode it opens the details of the selected place. In Set mode the dialog is used to
    ''' pick a place, whose coordinates are then replaced with CurPos. A successful dialog is
    ''' followed by a pin reload.
    ''' </summary>
    Private Sub cmnuEdit_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs) Handles cmnuEdit.Click
        Dim NewPlace As New frmDetails With {
            .Owner = Me,
            .DataType = frmDetails.eDataType.Place,
            .CloseOnly = False}
        If cmnuEdit.Tag = "Edit" Then
            If NewPlace.ShowDialog(CurPlaceID) Then LoadData()
        Else
            If NewPlace.ShowDialog Then
                Dim DBLat As String, DBLon As String, SQL As String
                DBLat = ToSQLString(Geo.DoubleToWG84(CurPos.Lat, Geo.eCoordinateType.Latitude))
                DBLon = ToSQLString(Geo.DoubleToWG84(CurPos.Lng, Geo.eCoordinateType.Longitude))
                SQL = String.Format("UPDATE Place SET Lat='{0}', Lon='{1}', Updated='{2}' WHERE ID={3}", DBLat, DBLon, Date.UtcNow, NewPlace.SelectedID)
                LogDB.SQLQuery(SQL)
                LoadData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The ID and name are copied to locals before the confirmation box. Deleting writes the
    ''' place's UUID to DeletedRecords, removes the row, and sets PlaceID to Null on the dives that
    ''' referred to it, stamping them as updated.
    ''' </summary>
    Private Sub cmnuDelete_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs) Handles cmnuDelete.Click
        Dim PlaceID As Integer = CurPlaceID
        Dim PlaceName As String = CurMarkerLabel

        If PlaceID > -1 AndAlso MessageBox.Show(PlaceName & ControlChars.NewLine & lngDLL.LoadText(4562), lngDLL.LoadText(18506), MessageBoxButton.YesNo, MessageBoxImage.Error) = MessageBoxResult.Yes Then
            LogDB.LoadData("SELECT UUID FROM Place WHERE ID=" & PlaceID, "Place")
            If LogDB.DBTable.Rows.Count = 1 Then
                LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')", LogDB.GetNextID("DeletedRecords"), LogDB.DBTable.Rows(0).Item("UUID"), Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
            End If
            LogDB.SQLQuery("DELETE FROM Place WHERE ID=" & PlaceID)
            LogDB.SQLQuery(String.Format("UPDATE Logbook SET PlaceID=Null, Updated='{0}' WHERE PlaceID={1}", Date.UtcNow, PlaceID))
            If txtSearch.Text <> txtSearch.TextHint Then
                LoadData(txtSearch.Text)
            Else
                LoadData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Zooms in 5 levels on the point, capped at the maximum. Example: at zoom 12 it goes to 17; at
    ''' zoom 18 it goes to 20 instead of 23.
    ''' </summary>
    Private Sub cmnuZoom_Click(sender As Object, e As RoutedEventArgs) Handles cmnuZoom.Click
        GMap1.Position = CurPos
        If GMap1.Zoom <= GMap1.MaxZoom - 5 Then
            GMap1.Zoom = GMap1.Zoom + 5
        Else
            GMap1.Zoom = GMap1.MaxZoom
        End If
    End Sub

    ''' <summary>
    ''' If tracking is off, it starts the GPS and sets ZoomPos so the first fix zooms in. If
    ''' tracking is on, it zooms to the known position at once. Without location support it does
    ''' nothing.
    ''' </summary>
    Private Sub cmnuZoomPosition_Click(sender As Object, e As RoutedEventArgs) Handles cmnuZoomPosition.Click
        If Tools.Location.IsSupported Then
            If Not PositionControl.IsActive Then
                tbbPosition.IsChecked = True
                If clsGPS Is Nothing Then clsGPS = New Tools.Location
                PositionControl.IsActive = True
                ZoomPos = True
                clsGPS.StartGPS(10)
            Else
                GMap1.Position = PositionMarker.Position
                GMap1.Zoom = 17
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the radar at the clicked point, adding its marker only once, and starts both web
    ''' searches by coordinate. The radar runs until both searches have reported back.
    ''' </summary>
    Private Sub cmnuFindNearby_Click(ByVal sender As System.Object, e As RoutedEventArgs) Handles cmnuFindNearby.Click
        RadarMarker.Position = CurPos
        If Not GMap1.Markers.Contains(RadarMarker) Then GMap1.Markers.Add(RadarMarker)
        RadarControl.Visibility = Visibility.Visible
        RadarControl.StartRadar()

        ClearMarkers(eMarkerType.Web)

        SearchCount = 0

        If clsDiveboard Is Nothing Then clsDiveboard = New Diveboard
        clsDiveboard.SearchPlace(CurPos.Lat, CurPos.Lng)

        If clsObtavans Is Nothing Then clsObtavans = New Obtavans
        clsObtavans.SearchPlace(CurPos.Lat, CurPos.Lng, 50)
    End Sub

    ''' <summary>
    ''' Opens the logbook window filtered to the dives that use the selected place and moves to the
    ''' first one.
    ''' </summary>
    Private Sub cmnuShowDives_Click(sender As Object, e As RoutedEventArgs) Handles cmnuShowDives.Click
        Dim Filter = "PlaceID=" & CurPlaceID
        MainForm.OpenLogbookWindow()
        MainForm.frmLog.LoadDives(Filter)
        MainForm.frmLog.NavigateFirst()
    End Sub
#End Region

#Region "Marker"
    ''' <summary>
    ''' Shared by database pins and web result pins. It stores the pin as the selection and as the
    ''' navigation target. A place ID of 0 or more opens the details popup if its data loads. A
    ''' negative ID instead opens the context menu locked on the pin, so Add can store it as a new
    ''' place.
    ''' </summary>
    Private Sub Flag_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim Img As Image = DirectCast(sender, Image)
        Dim Place As Logbook.Place = DirectCast(Img.Tag, Logbook.Place)

        CurPlaceID = Place.ID
        PlacePos = CType(Place.Tag, GMap.NET.PointLatLng)
        CurMarkerLabel = Img.ToolTip

        If Place.ID > -1 Then
            If popPlaceDetails.LoadData(Place.ID) Then
                popPlace.PlacementTarget = Img
                popPlace.IsOpen = True
            End If
        Else
            LockCurPos = True
            CurPos = CType(Place.Tag, GMap.NET.PointLatLng)
            cMenu1.IsOpen = True
        End If

        UpdateNavPanel()
    End Sub

    ''' <summary>
    ''' Selects the pin and opens the context menu at its coordinate. Marking the event handled
    ''' keeps the map's own right-button handler from clearing CurMarkerLabel.
    ''' </summary>
    Private Sub Flag_MouseRightButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim Img As Image = DirectCast(sender, Image)
        Dim Place As Logbook.Place = DirectCast(Img.Tag, Logbook.Place)

        LockCurPos = True
        CurPos = CType(Place.Tag, GMap.NET.PointLatLng)
        CurMarkerLabel = Img.ToolTip
        CurPlaceID = Place.ID
        cMenu1.IsOpen = True
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Clicking the popup opens the edit dialog for the selected place by forcing Edit mode.
    ''' </summary>
    Private Sub popPlace_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles popPlace.MouseLeftButtonUp
        cmnuEdit.Tag = "Edit"
        cmnuEdit_Click(Nothing, Nothing)
    End Sub

    Private Sub popPlace_Closed(sender As Object, e As EventArgs) Handles popPlace.Closed
        CurPlaceID = -1
    End Sub
#End Region

#Region "Web"
    ''' <summary>
    ''' Resolves a host name only to find out whether a network is there. Any exception counts as
    ''' offline.
    ''' </summary>
    Private Sub BWorker_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
        Try
            Dns.GetHostEntry("www.google.com")
            e.Result = True
        Catch ex As Exception
            e.Result = False
        End Try
    End Sub

    ''' <summary>
    ''' When offline, the map switches to cached tiles only and the user gets a warning.
    ''' </summary>
    Private Sub BWorker_RunWorkerCompleted(sender As Object, e As ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        If Not CBool(e.Result) Then
            GMap1.Manager.Mode = GMap.NET.AccessMode.CacheOnly
            MessageBox.Show(lngDLL.LoadText(5305), Title, MessageBoxButton.OK, MessageBoxImage.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Adds one pin per result at ZIndex 2 and stores the map point in each Place's Tag for the
    ''' click handlers. A result that throws while being converted or added is skipped. Counting
    ''' this search toward SearchCount stops the radar once the second search has also ended.
    ''' </summary>
    Private Sub clsDiveboard_SearchComplete() Handles clsDiveboard.SearchComplete
        Const MarkerType As eMarkerType = eMarkerType.Web
        lblWebResult1.Text = clsDiveboard.PlaceList.Count & " " & lngDLL.LoadText(2125) & " (diveboard.com)"
        stkWebResult1.Visibility = Visibility.Visible
        tbbClearWebMarkers.Visibility = Visibility.Visible
        Sep3.Visibility = Visibility.Visible

        For Each Place In clsDiveboard.PlaceList
            Try
                Dim strLat As Double = WG84ToDouble(Place.Lat)
                Dim strLon As Double = WG84ToDouble(Place.Lon)
                Dim p As New GMap.NET.PointLatLng(strLat, strLon)
                Place.Tag = p

                Dim Img As New Image With {
                    .Stretch = Stretch.None,
                    .Source = GetImageFromResource("Logbook/Images/Map/MapPinSearch1.png"),
                    .ToolTip = ToNormalString(Place.LocationName),
                    .Tag = Place,
                    .Cursor = Cursors.Hand}
                AddHandler Img.MouseLeftButtonUp, AddressOf Flag_MouseLeftButtonUp
                AddHandler Img.MouseRightButtonUp, AddressOf Flag_MouseRightButtonUp

                Dim Pin As New GMapMarker(p) With {
                    .Shape = Img,
                    .Offset = New Point(0, -24),
                    .Tag = MarkerType,
                    .ZIndex = 2}

                GMap1.Markers.Add(Pin)
            Catch ex As Exception
            End Try
        Next
        SearchCount += 1
        If SearchCount = 2 Then
            RadarControl.Visibility = Visibility.Collapsed
            RadarControl.StopRadar()
        End If
    End Sub

    ''' <summary>
    ''' A failed search still shows its count and still counts toward SearchCount, so the radar
    ''' stops even when this search fails.
    ''' </summary>
    Private Sub clsDiveboard_ErrorOccurred(Result As String) Handles clsDiveboard.ErrorOccurred
        lblWebResult1.Text = clsDiveboard.PlaceList.Count & " " & lngDLL.LoadText(2125) & " (diveboard.com)"
        stkWebResult1.Visibility = Visibility.Visible
        tbbClearWebMarkers.Visibility = Visibility.Visible
        Sep3.Visibility = Visibility.Visible

        SearchCount += 1
        If SearchCount = 2 Then
            RadarControl.Visibility = Visibility.Collapsed
            RadarControl.StopRadar()
        End If
    End Sub

    ''' <summary>
    ''' Same steps as for the first search, with its own pin image, label and result list.
    ''' </summary>
    Private Sub clsObtavans_SearchComplete() Handles clsObtavans.SearchComplete
        Const MarkerType As eMarkerType = eMarkerType.Web
        lblWebResult2.Text = clsObtavans.PlaceList.Count & " " & lngDLL.LoadText(2125) & " (obtavans.de)"
        stkWebResult2.Visibility = Visibility.Visible
        tbbClearWebMarkers.Visibility = Visibility.Visible
        Sep3.Visibility = Visibility.Visible

        For Each Place In clsObtavans.PlaceList
            Try
                Dim strLat As Double = WG84ToDouble(Place.Lat)
                Dim strLon As Double = WG84ToDouble(Place.Lon)
                Dim p As New GMap.NET.PointLatLng(strLat, strLon)
                Place.Tag = p

                Dim Img As New Image With {
                    .Stretch = Stretch.None,
                    .Source = GetImageFromResource("Logbook/Images/Map/MapPinSearch2.png"),
                    .ToolTip = ToNormalString(Place.LocationName),
                    .Tag = Place,
                    .Cursor = Cursors.Hand}
                AddHandler Img.MouseLeftButtonUp, AddressOf Flag_MouseLeftButtonUp
                AddHandler Img.MouseRightButtonUp, AddressOf Flag_MouseRightButtonUp

                Dim Pin As New GMapMarker(p) With {
                    .Shape = Img,
                    .Offset = New Point(0, -24),
                    .Tag = MarkerType,
                    .ZIndex = 2}

                GMap1.Markers.Add(Pin)
            Catch ex As Exception
            End Try
        Next
        SearchCount += 1
        If SearchCount = 2 Then
            RadarControl.Visibility = Visibility.Collapsed
            RadarControl.StopRadar()
        End If
    End Sub

    ''' <summary>
    ''' Counts toward SearchCount like a completed search, then shows the error text returned.
    ''' </summary>
    Private Sub clsObtavans_ErrorOccurred(Result As String) Handles clsObtavans.ErrorOccurred
        lblWebResult2.Text = clsObtavans.PlaceList.Count & " " & lngDLL.LoadText(2125) & " (obtavans.de)"
        stkWebResult2.Visibility = Visibility.Visible
        tbbClearWebMarkers.Visibility = Visibility.Visible
        Sep3.Visibility = Visibility.Visible

        SearchCount += 1
        If SearchCount = 2 Then
            RadarControl.Visibility = Visibility.Collapsed
            RadarControl.StopRadar()
        End If
        MessageBox.Show(Result, "Obtavans.de", MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    ''' <summary>
    ''' Opens the website of the source whose result count was clicked.
    ''' </summary>
    Private Sub lblWebResult1_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs) Handles lblWebResult1.Click
        Tools.Web.OpenWebsite(clsDiveboard.Website)
    End Sub

    Private Sub lblWebResult2_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs) Handles lblWebResult2.Click
        Tools.Web.OpenWebsite(clsObtavans.Website)
    End Sub
#End Region

#Region "GPS"
    ''' <summary>
    ''' Position events may arrive on another thread, so the update is sent to the UI thread through
    ''' the dispatcher before any control is touched.
    ''' </summary>
    Private Sub clsGPS_PositionChanged(Pos As Tools.Location.Position) Handles clsGPS.PositionChanged
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.Invoke(New DelgPositionReceived(AddressOf PositionReceived), Pos)
        Else
            PositionReceived(Pos)
        End If
    End Sub

    Public Delegate Sub DelgPositionReceived(Pos As Tools.Location.Position)

    ''' <summary>
    ''' Moves the position marker and adds it on the first fix, stores the fix for the navigation
    ''' panel, then recenters or zooms if following or a one-shot zoom is pending.
    ''' </summary>
    Private Sub PositionReceived(Pos As Tools.Location.Position)
        If Pos IsNot Nothing Then
            PositionMarker.Position = New GMap.NET.PointLatLng(Pos.Latitude, Pos.Longitude)
            If Not GMap1.Markers.Contains(PositionMarker) Then GMap1.Markers.Add(PositionMarker)
            PositionControl.Visibility = Visibility.Visible

            CurrentPos = Pos
            UpdateNavPanel()

            If FollowPos Then GMap1.Position = PositionMarker.Position

            If ZoomPos Then
                ZoomPos = False
                GMap1.Position = PositionMarker.Position
                GMap1.Zoom = 17
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps the GPS status to a message and a cancel flag, where only Initializing leaves the flag
    ''' False, and passes both to StatusChanged on the UI thread.
    ''' </summary>
    Private Sub clsGPS_StatusChanged(Status As Alrevo.Tools.Location.Status) Handles clsGPS.StatusChanged
        Dim Message As String
        Dim Cancel As Boolean
        Select Case Status
            Case Location.Status.Initializing
                Message = "Initializing GPS..."
                Cancel = False
            Case Location.Status.NoData
                Message = "No GPS Data"
                Cancel = True
            Case Location.Status.Disabled
                Message = "GPS Disabled"
                Cancel = True
            Case Location.Status.NotInitialized
                Message = "GPS not initialized"
                Cancel = True
            Case Location.Status.Ready
                Message = lngDLL.LoadText(4590)
                Cancel = True
            Case Else
                Message = "GPS Error: " & CType(Status, Integer)
                Cancel = True
        End Select

        If Not Dispatcher.CheckAccess() Then
            Dispatcher.Invoke(New DelgStatusChanged(AddressOf StatusChanged), Message, Cancel)
        Else
            StatusChanged(Message, Cancel)
        End If
    End Sub

    Public Delegate Sub DelgStatusChanged(Message As String, Canceled As Boolean)

    Private Sub StatusChanged(Message As String, Canceled As Boolean)

    End Sub

    ''' <summary>
    ''' Fills the navigation panel from the last GPS fix: position, distance and bearing to the last
    ''' left-clicked pin, speed, time to target, ETA, altitude and heading. It does nothing before
    ''' the first fix. The target fields stay empty while PlacePos still holds its default value.
    ''' </summary>
    Private Sub UpdateNavPanel()
        Dim DistanceV As Double
        Dim Pos2 As Position
        If CurrentPos IsNot Nothing Then
            Dim Pos1 As New Position(New Latitude(CurrentPos.Latitude), New Longitude(CurrentPos.Longitude))
            panNav.Lat = Geo.DoubleToWG84(CurrentPos.Latitude, Geo.eCoordinateType.Latitude)
            panNav.Lon = Geo.DoubleToWG84(CurrentPos.Longitude, Geo.eCoordinateType.Longitude)

            If PlacePos <> Nothing Then
                Pos2 = New Position(New Latitude(PlacePos.Lat), New Longitude(PlacePos.Lng))
                panNav.Target = "⮞ " & CurMarkerLabel
                ' The distance comes from GeoFramework in meters. Example: 2500 m is shown as "2.5
                ' km", and 850 m as "850 m". With feet units, the kilometer value is converted to
                ' miles, or the meter value to feet.
                Dim Distance = Pos1.DistanceTo(Pos2).ToMeters
                DistanceV = Distance.Value
                If DistanceV >= 1000.0 Then
                    If UnitFeet Then
                        panNav.Dist = Math.Round(Units.ToMiles(CSng(DistanceV / 1000.0)), 1).ToString & " mi"
                    Else
                        panNav.Dist = Math.Round(DistanceV / 1000.0, 1).ToString & " km"
                    End If
                Else
                    If UnitFeet Then
                        panNav.Dist = Math.Round(Units.ToFeet(CSng(DistanceV))).ToString & " ft"
                    Else
                        panNav.Dist = Math.Round(DistanceV).ToString & " m"
                    End If
                End If
            Else
                panNav.Target = ""
                panNav.Dist = ""
            End If

            ' Speed is shown only if it is present, a number and above 0, because the time to
            ' target divides by it. A unit not listed here falls back to m/s.
            If CurrentPos.Speed.HasValue AndAlso
               Not Double.IsNaN(CurrentPos.Speed.Value) AndAlso
               CurrentPos.Speed > 0 Then
                Select Case UnitSpeed
                    Case Units.eSpeedUnit.FeetPerSecond
                        panNav.Speed = Math.Round(Units.MpsToFeetPerSecond(CurrentPos.Speed.Value), 1) & " ft/s"
                    Case Units.eSpeedUnit.KilometerPerHour
                        panNav.Speed = Math.Round(Units.MpsToKilometerPerHour(CurrentPos.Speed.Value), 1) & " km/h"
                    Case Units.eSpeedUnit.Knots
                        panNav.Speed = Math.Round(Units.MpsToKnots(CurrentPos.Speed.Value), 1) & " kn"
                    Case Units.eSpeedUnit.MilesPerHour
                        panNav.Speed = Math.Round(Units.MpsToMilesPerHour(CurrentPos.Speed.Value), 1) & " mph"
                    Case Else
                        panNav.Speed = Math.Round(CurrentPos.Speed.Value, 1) & " m/s"
                End Select

                ' DistanceV stays 0 without a target, which leaves time and ETA empty. Example:
                ' 1800 m at 2 m/s gives 900 s, shown as "00:15". 100000 s is over a day, so it is
                ' shown as days, hours and minutes, "1:03:46", with the full date in the ETA.
                If DistanceV > 0 Then
                    Dim H As Integer = 0, M As Integer = 0
                    Dim S As Double = DistanceV / CDbl(CurrentPos.Speed)
                    Dim TTT As New TimeSpan(H, M, Math.Round(S))
                    Dim ETA As Date = Date.Now.Add(TTT)

                    If TTT.TotalHours < 24 Then
                        panNav.TimeToTarget = TTT.Hours.ToString("00") & ":" & TTT.Minutes.ToString("00")
                        panNav.ETA = ToShortTimeString(ETA)
                    Else
                        panNav.TimeToTarget = Math.Round(Math.Floor(TTT.TotalDays)) & ":" & TTT.Hours.ToString("00") & ":" & TTT.Minutes.ToString("00")
                        panNav.ETA = ETA.ToShortDateString & " " & ToShortTimeString(ETA)
                    End If
                Else
                    panNav.TimeToTarget = ""
                    panNav.ETA = ""
                End If
            Else
                panNav.Speed = ""
                panNav.TimeToTarget = ""
                panNav.ETA = ""
            End If

            ' An altitude of NaN means the fix has no altitude, so the field is left empty.
            If Not Double.IsNaN(CurrentPos.Altitude) Then
                If UnitFeet Then
                    panNav.Alt = Math.Round(Units.ToFeet(CSng(CurrentPos.Altitude))).ToString & " ft"
                Else
                    panNav.Alt = Math.Round(CurrentPos.Altitude).ToString & " m"
                End If
            Else
                panNav.Alt = ""
            End If

            ' With a heading, the course shows the heading and, if a target is set, the bearing to
            ' it. Without a heading, only the bearing to the target is shown.
            If CurrentPos.Heading.HasValue AndAlso Not Double.IsNaN(CurrentPos.Heading.Value) Then
                panNav.Course = "⮝ " & Math.Round(CurrentPos.Heading.Value) & "°"

                If PlacePos <> Nothing Then
                    panNav.Course = panNav.Course & " ⮞ " & Math.Round(Pos1.BearingTo(Pos2).DecimalDegrees) & "°"
                End If
            Else
                If PlacePos <> Nothing Then
                    Dim bea = Pos1.BearingTo(Pos2).DecimalDegrees
                    panNav.Course = "⮞ " & Math.Round(bea).ToString & "°"
                Else
                    panNav.Course = ""
                End If
            End If
        End If
    End Sub
#End Region


End Class
End Namespace
