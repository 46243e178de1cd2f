' Code-behind for the logbook window, covering three areas: a shared signature, a map of saved
' places, and five linked dive-profile charts. The map work starts with SetupMap, which configures
' the GMap control and provider. LoadMap fills the markers and PushPinDict from the Place table.
' MapShowPlace then highlights one marker through CurPushPin, and a right-click stores CurMapPos
' so the context menu can insert a new place there. The profile methods push one tank list, one
' set of toolbar toggles and one shared ProfileB object into Profile1 to Profile5, then refresh
' all of them.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsPresentation
Imports Alrevo.Controls
Imports Alrevo.Logbook

Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

#Region "Declarations"

    ' Mouse Coordinates

#End Region

#Region "Form"

    ''' <summary>
    ''' Whichever of the three signature controls is clicked, the dialog is seeded from Signature1.
    ''' On OK the result is written into all three, so they always show the same signature.
    ''' DataChanged is set only when the dialog returns True.
    ''' </summary>
    Private Sub Signature_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Signature1.Click, Signature2.Click, Signature3.Click

        Dim frmSig As New frmSignature
        frmSig.Owner = Me
        frmSig.SignatureString = Signature1.SignatureString
        frmSig.SignatureStringHighRes = Signature1.SignatureStringHighRes
        If frmSig.ShowDialog Then
            Signature1.SignatureString = frmSig.SignatureString
            Signature1.SignatureStringHighRes = frmSig.SignatureStringHighRes
            ' The "sign here" hint shows only when both the normal and the high-res strings are
            ' empty.
            Signature1.ShowSignHere = (Signature1.SignatureString = "" AndAlso Signature1.SignatureStringHighRes = "")
            Signature1.Refresh()
            Signature2.SignatureString = frmSig.SignatureString
            Signature2.SignatureStringHighRes = frmSig.SignatureStringHighRes
            Signature2.ShowSignHere = (Signature2.SignatureString = "" AndAlso Signature2.SignatureStringHighRes = "")
            Signature2.Refresh()
            Signature3.SignatureString = frmSig.SignatureString
            Signature3.SignatureStringHighRes = frmSig.SignatureStringHighRes
            Signature3.ShowSignHere = (Signature3.SignatureString = "" AndAlso Signature3.SignatureStringHighRes = "")
            Signature3.Refresh()
            DataChanged = True
        End If

    End Sub

#End Region

#Region "Map"

    ''' <summary>
    ''' Applies fixed map behaviour and restores the provider saved by cmnuMapProvider_Click. Call
    ''' it before LoadMap.
    ''' </summary>
    Private Sub SetupMap()

        ' Left-drag pans the map. Wheel zoom centres on the mouse without re-centring the map, and
        ' zoom is clamped to levels 1 to 20.
        GMap1.DragButton = Input.MouseButton.Left
        GMap1.MouseWheelZoomType = MouseWheelZoomType.MousePositionWithoutCenter
        GMap1.IgnoreMarkerOnMouseWheel = True
        GMap1.MinZoom = 1
        GMap1.MaxZoom = 20
        GMap1.ShowCenter = False
        GMap1.BorderBrush = CType(Application.Current.Resources("Border1"), Brush)
        GMap1.BorderThickness = New Thickness(1)

        Dim g As Guid
        ' The saved value is a provider Guid string, defaulting to the OpenStreetMap id. If it
        ' does not parse as a Guid, OpenStreetMap is used directly.
        If Guid.TryParse(Settings.GetString("Map", "MapProvider2", GMapProviders.OpenStreetMap.Id.ToString), g) Then
            GMap1.MapProvider = GMapProviders.TryGetProvider(g)
        Else
            GMap1.MapProvider = GMapProviders.OpenStreetMap
        End If

        ' WebProxy and UserAgent are static on GMapProvider, so they apply to every provider, not
        ' just the current one.
        GMap.NET.MapProviders.GMapProvider.WebProxy = Tools.Web.GetProxy()
        GMap.NET.MapProviders.GMapProvider.UserAgent = Tools.Web.GetUserAgent()

        ' The container's menu is removed so that right-clicking the map opens only cMenuMap,
        ' whose Add item relies on CurMapPos.
        liMapControl.ContextMenu = Nothing
        GMap1.ContextMenu = cMenuMap

    End Sub

    ''' <summary>
    ''' Rebuilds every place marker from the database and keeps PushPinDict, keyed by place ID, in
    ''' step with GMap1.Markers. MapShowPlace finds markers through that dictionary.
    ''' </summary>
    Private Sub LoadMap()

        Dim NewMarker As GMapMarker
        Dim Shape As Image
        Dim Place As Place
        Dim Lat, Lon As Double
        Dim Location As PointLatLng
        Dim LocationRow As DataRow
        Dim PushIcon As BitmapImage

        ' The MapIcon setting picks between two pin image sets. MapShowPlace makes the same
        ' choice, using 3/4 for the selected pin and plain/2 for the others.
        If Converter.Format.ToBoolean(Settings.GetString("Map", "MapIcon", "0")) Then
            PushIcon = Tools.SystemTools.GetImageFromResource("Logbook/Images/Map/MapPinPlace4.png")
        Else
            PushIcon = Tools.SystemTools.GetImageFromResource("Logbook/Images/Map/MapPinPlace2.png")
        End If

        ' Markers and the dictionary are cleared together, so no stale ID can point at a removed
        ' marker.
        GMap1.Markers.Clear()
        PushPinDict.Clear()

        ' Only places with both Lat and Lon filled in are loaded. Places without coordinates never
        ' get a pin.
        Common.LogDB.LoadData("SELECT ID, Place, Lat, Lon FROM Place WHERE Lat <> '' AND Lon <> '' ORDER BY Place", "Place")

        ' With no mappable places the map zooms fully out to level 1.
        If Common.LogDB.DBTable.Rows.Count = 0 Then
            GMap1.Zoom = 1
        Else

            For Each LocationRow In Common.LogDB.DBTable.Rows

                ' Lat/Lon are stored as WG84 text and converted to doubles for positioning. The
                ' original text is also kept on the Place object.
                Lat = Converter.Geo.WG84ToDouble(Converter.Format.ToNormalString(LocationRow("Lat")))
                Lon = Converter.Geo.WG84ToDouble(Converter.Format.ToNormalString(LocationRow("Lon")))
                Location = New PointLatLng(Lat, Lon)

                ' The Place is stored in Shape.Tag so that Flag_MouseLeftButtonUp can recover it
                ' from the clicked image.
                Place = New Place(LocationRow("ID"), Converter.Format.ToNormalString(LocationRow("Place")), True)
                Place.Lat = Converter.Format.ToNormalString(LocationRow("Lat"))
                Place.Lon = Converter.Format.ToNormalString(LocationRow("Lon"))
                Place.Tag = Location

                Shape = New Image
                Shape.Stretch = Stretch.None
                Shape.Source = PushIcon
                Shape.ToolTip = Place.LocationName
                Shape.Tag = Place
                Shape.Cursor = Cursors.Hand
                AddHandler Shape.MouseLeftButtonUp, AddressOf Flag_MouseLeftButtonUp

                NewMarker = New GMapMarker(Location)
                NewMarker.Shape = Shape
                ' Shifts the pin image up 32 pixels so it is drawn above the coordinate rather
                ' than hanging below it.
                NewMarker.Offset = New Point(0, -32)
                GMap1.Markers.Add(NewMarker)
                ' Dictionary.Add throws on a repeated key, so this relies on place IDs being
                ' unique in the query result.
                PushPinDict.Add(LocationRow("ID"), NewMarker)

            Next

        End If

    End Sub

    ''' <summary>
    ''' Moves the highlight to the pin for PlaceID and centres the map on it. If the ID has no pin,
    ''' the old highlight is still cleared and the map does not move.
    ''' </summary>
    Private Sub MapShowPlace(ByVal PlaceID As Integer)

        Dim Retina As Boolean = Converter.Format.ToBoolean(Settings.GetString("Map", "MapIcon", "0"))

        If Not CurPushPin Is Nothing Then
            If Retina Then
                CType(CurPushPin.Shape, Image).Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Map/MapPinPlace4.png")
            Else
                CType(CurPushPin.Shape, Image).Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Map/MapPinPlace2.png")
            End If
            ' The previous pin goes back to the normal icon and layer 0 before a new one is
            ' chosen.
            CurPushPin.ZIndex = 0
            CurPushPin = Nothing
        End If

        If PushPinDict.ContainsKey(PlaceID) Then
            ' A position of exactly (0,0) is treated as "not yet placed", so the map zooms in to
            ' level 12 before centring.
            If GMap1.Position = New PointLatLng(0, 0) Then GMap1.Zoom = 12
            CurPushPin = PushPinDict(PlaceID)
            If Retina Then
                CType(CurPushPin.Shape, Image).Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Map/MapPinPlace3.png")
            Else
                CType(CurPushPin.Shape, Image).Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Map/MapPinPlace.png")
            End If
            ' Count + 1 lifts the selected pin above all others, which sit at 0. For example, with
            ' 40 pins it gets ZIndex 41.
            CurPushPin.ZIndex = PushPinDict.Count + 1
            GMap1.Position = CurPushPin.Position
        End If

    End Sub

    ''' <summary>
    ''' Records the geographic point under the right-click so cmnuMapAdd_Click can create a place
    ''' there. The local pixel position is converted to lat/lng by the map.
    ''' </summary>
    Private Sub GMap1_MouseRightButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles GMap1.MouseRightButtonDown

        Dim RelativePosition As Point = e.GetPosition(GMap1)
        CurMapPos = GMap1.FromLocalToLatLng(RelativePosition.X, RelativePosition.Y)

    End Sub

    ''' <summary>
    ''' Because wheel zoom follows the mouse, this re-centres on the selected pin after each zoom so
    ''' it stays in view.
    ''' </summary>
    Private Sub GMap1_OnMapZoomChanged() Handles GMap1.OnMapZoomChanged

        If Not CurPushPin Is Nothing Then
            GMap1.Position = CurPushPin.Position
        End If

    End Sub

    Private Sub Flag_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim Item As Image = sender
        Dim Place As Place = Item.Tag

        ' The popup opens only for a real ID (greater than -1) and only when the details control
        ' reports a successful load.
        If Place.ID > -1 AndAlso popPlaceDetails.LoadData(Place.ID) Then
            popPlace.Placement = Primitives.PlacementMode.Top
            CType(popPlace.Child, PopupContentControl).Offset = -3
            CType(popPlace.Child, PopupContentControl).SetupLayout()
            ' The popup is anchored to the clicked pin image and placed above it.
            popPlace.PlacementTarget = Item
            popPlace.IsOpen = True
        End If

    End Sub

    Private Sub cmnuMapAdd_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmnuMapAdd.Click

        ' Inserts a new place at the last right-clicked point, using a name typed into a task
        ' dialog, then reloads the pins and the place list.
        Dim frmSWT As New frmTaskDialog

        ' Does nothing when no right-click position has been stored, that is, while CurMapPos
        ' still equals its default value.
        If Not CurMapPos = Nothing Then

            frmSWT.Owner = Me
            frmSWT.Title = lngDLL.LoadText(21123)
            frmSWT.picIcon.Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Map/MapPinPlace.png")
            frmSWT.lblHeader.Text = lngDLL.LoadText(21123)
            frmSWT.lblMessage.Text = lngDLL.LoadText(5300)
            ' The name box is prefilled with whatever text the place combo currently holds.
            frmSWT.txtInput.Text = cmbPlace.Text

            If frmSWT.ShowDialog Then
                ' An empty name cancels the insert, even when the dialog was confirmed.
                If Not frmSWT.txtInput.Text = "" Then
                    Dim SQLQuery As String
                    ' Coordinates are written in the same WG84 text format that LoadMap parses
                    ' back with WG84ToDouble.
                    Dim Lat As String = Converter.SQL.ToSQLString(Converter.Geo.DoubleToWG84(CurMapPos.Lat, Converter.Geo.eCoordinateType.Latitude))
                    Dim Lon As String = Converter.SQL.ToSQLString(Converter.Geo.DoubleToWG84(CurMapPos.Lng, Converter.Geo.eCoordinateType.Longitude))
                    Dim PlaceID As Integer = Common.LogDB.GetNextID("Place")
                    ' The argument order must match the placeholders {0} to {5} in the INSERT.
                    ' Updated is stored as UTC in yyyy-MM-dd HH:mm:ss form.
                    Dim args() As Object = {PlaceID, Converter.SQL.ToSQLString(frmSWT.txtInput.Text), Lat, Lon, Guid.NewGuid(), Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")}
                    SQLQuery = String.Format("INSERT INTO Place (ID, Place, Lat, Lon, UUID, Updated) VALUES ({0}, '{1}', '{2}', '{3}', '{4}', '{5}')", args)
                    Common.LogDB.SQLQuery(SQLQuery)
                    ' LoadMap runs after the insert so the new place gets a pin. The combo is then
                    ' rebuilt so it contains the new entry.
                    LoadMap()
                    cmbPlace.ItemsSource = Logbook.Collections.GetPlaceList()
                    cmbPlace.WasEdited = True
                    ' The lookup uses a Place carrying only the new ID, so it finds the entry only
                    ' if Place equality compares by ID.
                    cmbPlace.SelectedIndex = cmbPlace.Items.IndexOf(New Place(PlaceID, "", True))
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' One handler serves all seven provider items. All checks are cleared, then only the item
    ''' matching the sender's Name is checked and its provider applied.
    ''' </summary>
    Private Sub cmnuMapProvider_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmnuMapProviderOSM.Click, cmnuMapProviderBingStr.Click, cmnuMapProviderBingSat.Click, cmnuMapProviderBingHyb.Click, cmnuMapProviderGoogleStr.Click, cmnuMapProviderGoogleSat.Click, cmnuMapProviderGoogleHyb.Click

        cmnuMapProviderOSM.IsChecked = False
        cmnuMapProviderBingStr.IsChecked = False
        cmnuMapProviderBingSat.IsChecked = False
        cmnuMapProviderBingHyb.IsChecked = False
        cmnuMapProviderGoogleStr.IsChecked = False
        cmnuMapProviderGoogleSat.IsChecked = False
        cmnuMapProviderGoogleHyb.IsChecked = False

        Select Case CType(sender, MenuItem).Name
            Case "cmnuMapProviderOSM"
                GMap1.MapProvider = GMapProviders.OpenStreetMap
                cmnuMapProviderOSM.IsChecked = True
            Case "cmnuMapProviderBingStr"
                GMap1.MapProvider = GMapProviders.BingMap
                cmnuMapProviderBingStr.IsChecked = True
            Case "cmnuMapProviderBingSat"
                GMap1.MapProvider = GMapProviders.BingSatelliteMap
                cmnuMapProviderBingSat.IsChecked = True
            Case "cmnuMapProviderBingHyb"
                GMap1.MapProvider = GMapProviders.BingHybridMap
                cmnuMapProviderBingHyb.IsChecked = True
            Case "cmnuMapProviderGoogleStr"
                GMap1.MapProvider = GMapProviders.GoogleMap
                cmnuMapProviderGoogleStr.IsChecked = True
            Case "cmnuMapProviderGoogleSat"
                GMap1.MapProvider = GMapProviders.GoogleSatelliteMap
                cmnuMapProviderGoogleSat.IsChecked = True
            Case "cmnuMapProviderGoogleHyb"
                GMap1.MapProvider = GMapProviders.GoogleHybridMap
                cmnuMapProviderGoogleHyb.IsChecked = True
        End Select

        ' The provider Id is saved under Map/MapProvider2, the key that SetupMap reads on the next
        ' start.
        Settings.SaveString("Map", "MapProvider2", GMap1.MapProvider.Id.ToString)

    End Sub

#End Region

#Region "Profiles"

    ''' <summary>
    ''' Reloads the tanks for LogID into all five profiles. The same tank objects and the same
    ''' rebreather flag are shared by every chart.
    ''' </summary>
    Private Sub RefreshTankList()

        Dim TempTank As Alrevo.Logbook.Tank
        Dim TankList As List(Of Alrevo.Logbook.Tank) = Alrevo.Logbook.Collections.GetTankList(LogID)

        Profile1.TankList.Clear()
        Profile2.TankList.Clear()
        Profile3.TankList.Clear()
        Profile4.TankList.Clear()
        Profile5.TankList.Clear()

        ' The rebreather flag is computed once from the tank list and copied to the other
        ' profiles.
        Profile1.IsRebreather = Logbook.Dive.IsRebreatherDive(TankList)
        Profile2.IsRebreather = Profile1.IsRebreather
        Profile3.IsRebreather = Profile1.IsRebreather
        Profile4.IsRebreather = Profile1.IsRebreather
        Profile5.IsRebreather = Profile1.IsRebreather

        For Each TempTank In TankList
            ' Profile1's dictionary acts as the duplicate check. A tank ID seen twice is added
            ' only once, to ProfileB and to each profile, because Dictionary.Add would throw on
            ' the repeat.
            If (Not Profile1.TankList.ContainsKey(TempTank.ID)) Then
                ProfileB.TankList.Add(TempTank)
                Profile1.TankList.Add(TempTank.ID, TempTank)
                Profile2.TankList.Add(TempTank.ID, TempTank)
                Profile3.TankList.Add(TempTank.ID, TempTank)
                Profile4.TankList.Add(TempTank.ID, TempTank)
                Profile5.TankList.Add(TempTank.ID, TempTank)
            End If
        Next

        lstTank.LoadData(LogID)

    End Sub

    ''' <summary>
    ''' Bookmarks are loaded into the shared ProfileB, but only Profile1 gets visible markers for
    ''' them.
    ''' </summary>
    Private Sub LoadBookmarks()

        Dim Bookmark As Alrevo.Logbook.Bookmark

        ProfileB.BookmarkList = Alrevo.Logbook.Collections.GetBookmarkList(LogID)

        For Each Bookmark In ProfileB.BookmarkList
            Profile1.SetMarker(Bookmark)
        Next

    End Sub

    Private Sub SetupProfiles()

        ' Fill Profile 1 (Extended)
        Profile1.NoProfileText = lngDLL.LoadText(18092)
        ' Profile2, 4 and 5 copy this ShowLine34 value, so the Profile34 setting drives all of
        ' them. Profile3 is not set here.
        Profile1.ShowLine34 = Converter.Format.ToBoolean(Settings.GetString("Logbook", "Profile34", "0"))
        Profile1.IsKeyboardEnabled = True
        Profile1.MarkerType = Controls.Profile.eMarkerType.Dot
        Profile1.MarkerColor = Colors.Goldenrod

        ' Fill Profile 2 (Temperature)
        Profile2.FontSize = 9
        Profile2.NoProfileFontSize = 12
        Profile2.InnerMargin = New Thickness(25, 5, 15, 5)
        Profile2.ShowScaleX = False
        Profile2.IsFixedTickCount = True
        Profile2.ShowLine34 = Profile1.ShowLine34
        Profile2.NoProfileText = lngDLL.LoadText(18092)
        Profile2.IsKeyboardEnabled = True

        ' Fill Profile 3 (Gas)
        Profile3.NoProfileText = lngDLL.LoadText(18092)
        Profile3.ShowScaleX = False
        Profile3.ShowGridX = False
        Profile3.IsKeyboardEnabled = True

        ' Load Profile Options
        Dim ProfileType As Controls.Profile.eProfileType
        Dim strProfileType As String = Settings.GetString("Logbook", "Profile2", "Temperature")
        ' Enum.Parse throws if the stored setting is not an eProfileType member name. The defaults
        ' (Temperature, Gas, Depth) are only used when the setting is absent.
        ProfileType = CType([Enum].Parse(GetType(Controls.Profile.eProfileType), strProfileType), Controls.Profile.eProfileType)
        SetProfileType(Profile2, ProfileType)
        strProfileType = Settings.GetString("Logbook", "Profile3", "Gas")
        ProfileType = CType([Enum].Parse(GetType(Controls.Profile.eProfileType), strProfileType), Controls.Profile.eProfileType)
        SetProfileType(Profile3, ProfileType)
        ' This margin is set after SetProfileType, matching the value given to Profile2 earlier.
        Profile3.InnerMargin = New Thickness(25, 5, 15, 5)
        strProfileType = Settings.GetString("Logbook", "Profile4", "Depth")
        ProfileType = CType([Enum].Parse(GetType(Controls.Profile.eProfileType), strProfileType), Controls.Profile.eProfileType)
        SetProfileType(Profile4, ProfileType)
        strProfileType = Settings.GetString("Logbook", "Profile5", "Depth")
        ProfileType = CType([Enum].Parse(GetType(Controls.Profile.eProfileType), strProfileType), Controls.Profile.eProfileType)
        SetProfileType(Profile5, ProfileType)

        ' Fill Profile 4 (User 1)
        Profile4.NoProfileText = lngDLL.LoadText(18092)
        Profile4.ShowLine34 = Profile1.ShowLine34
        Profile4.IsKeyboardEnabled = True

        ' Fill Profile 5 (User 2)
        Profile5.NoProfileText = lngDLL.LoadText(18092)
        Profile5.ShowLine34 = Profile1.ShowLine34
        Profile5.IsKeyboardEnabled = True

        ' Refresh Profiles
        Profile1.Refresh(True)
        Profile2.Refresh(True)
        Profile3.Refresh(True)
        Profile4.Refresh(True)
        Profile5.Refresh(True)

    End Sub

    ''' <summary>
    ''' Copies the ribbon toggle states into the charts. Profile1 receives every option; the others
    ''' receive only grid, cursor, average and fill.
    ''' </summary>
    Private Sub SetupProfileOptions()

        ' Copy settings to profile 1
        Profile1.ShowCrosshair = tbbProfileCrosshair.IsChecked.Value
        Profile1.ShowAverage = tbbProfileAverage.IsChecked.Value
        Profile1.ShowGridX = tbbProfileGrid.IsChecked.Value
        Profile1.ShowGridY = tbbProfileGrid.IsChecked.Value
        Profile1.ShowCursorLine = tbbProfileCursor.IsChecked.Value
        Profile1.AutoMoveCursorLine = tbbProfileCursorAuto.IsChecked.Value
        Profile1.ShowDecoCeiling = tbbProfileDeco.IsChecked.Value
        Profile1.ShowAllGasLabels = tbbProfileLabels.IsChecked.Value
        Profile1.ShowMeasuring = tbbProfileMeasure.IsChecked.Value
        Profile1.ShowGasColors = tbbProfileGasColors.IsChecked.Value
        Profile1.ShowPhotos = tbbProfilePhotos.IsChecked.Value
        Profile1.FillProfile = tbbProfileFill.IsChecked.Value
        ' Copy settings to profile 2
        Profile2.ShowGridX = tbbProfileGrid.IsChecked.Value
        Profile2.ShowGridY = tbbProfileGrid.IsChecked.Value
        Profile2.ShowCursorLine = tbbProfileCursor.IsChecked.Value
        Profile2.AutoMoveCursorLine = tbbProfileCursorAuto.IsChecked.Value
        Profile2.ShowAverage = tbbProfileAverage.IsChecked.Value
        Profile2.FillProfile = tbbProfileFill.IsChecked.Value
        ' Copy settings to profile 3
        Profile3.ShowGridX = tbbProfileGrid.IsChecked.Value
        Profile3.ShowCursorLine = tbbProfileCursor.IsChecked.Value
        Profile3.AutoMoveCursorLine = tbbProfileCursorAuto.IsChecked.Value
        Profile3.ShowAverage = tbbProfileAverage.IsChecked.Value
        Profile3.FillProfile = tbbProfileFill.IsChecked.Value
        ' Copy settings to profile 4
        Profile4.ShowGridX = tbbProfileGrid.IsChecked.Value
        Profile4.ShowGridY = tbbProfileGrid.IsChecked.Value
        Profile4.ShowCursorLine = tbbProfileCursor.IsChecked.Value
        Profile4.AutoMoveCursorLine = tbbProfileCursorAuto.IsChecked.Value
        Profile4.ShowAverage = tbbProfileAverage.IsChecked.Value
        Profile4.FillProfile = tbbProfileFill.IsChecked.Value
        ' Copy settings to profile 5
        Profile5.ShowGridX = tbbProfileGrid.IsChecked.Value
        Profile5.ShowGridY = tbbProfileGrid.IsChecked.Value
        Profile5.ShowCursorLine = tbbProfileCursor.IsChecked.Value
        Profile5.AutoMoveCursorLine = tbbProfileCursorAuto.IsChecked.Value
        Profile5.ShowAverage = tbbProfileAverage.IsChecked.Value
        Profile5.FillProfile = tbbProfileFill.IsChecked.Value

        Profile1.Refresh()
        Profile2.Refresh()
        Profile3.Refresh()
        Profile4.Refresh()
        Profile5.Refresh()

        ' The average info is updated after the redraw so it reflects the new ShowAverage values.
        SetAverageInfo()

    End Sub

    Private Sub SetupGauges()

        ' The gauges use metric units unless the corresponding feet or psi unit flag is set.
        DepthGauge.Metric = Not UnitFeet
        PressureGauge.Metric = Not UnitPsi

    End Sub

    ''' <summary>
    ''' Switches a chart to another data series and sets a localized title for it. Types with no
    ''' case get an empty title.
    ''' </summary>
    Private Sub SetProfileType(profile As Controls.Profile, profileType As Controls.Profile.eProfileType)

        Dim profileTitle As String
        ' The cursor line position is saved before the type changes and restored afterwards, so
        ' switching series keeps the cursor at the same spot.
        Dim TempProfileY As Double = profile.CursorLinePosition

        Select Case profileType
            Case Controls.Profile.eProfileType.AscentRate
                profileTitle = lngDLL.LoadText(18214)  ' Ascent Rate
            Case Controls.Profile.eProfileType.Temperature
                profileTitle = lngDLL.LoadText(18215)  ' Temperature
            Case Controls.Profile.eProfileType.Pressure1
                ' The pressure variants share one text and differ only by suffix. For example,
                ' Pressure2 gives that text followed by " 2", and PressureComb gives " 1-3".
                profileTitle = lngDLL.LoadText(18216) & " 1"  ' Pressure
            Case Controls.Profile.eProfileType.Pressure2
                profileTitle = lngDLL.LoadText(18216) & " 2"  ' Pressure
            Case Controls.Profile.eProfileType.Pressure3
                profileTitle = lngDLL.LoadText(18216) & " 3"  ' Pressure
            Case Controls.Profile.eProfileType.PressureComb
                profileTitle = lngDLL.LoadText(18216) & " 1-3"  ' Pressure
            Case Controls.Profile.eProfileType.PressureCalc
                profileTitle = lngDLL.LoadText(18216) & " (" & lngDLL.LoadText(18318) & ")"  ' Pressure
            Case Controls.Profile.eProfileType.RBT
                profileTitle = lngDLL.LoadText(18217)  ' RBT
            Case Controls.Profile.eProfileType.HeartRate
                profileTitle = lngDLL.LoadText(18218)  ' Heart Rate
            Case Controls.Profile.eProfileType.ppO2
                profileTitle = "ppO2"
            Case Controls.Profile.eProfileType.DecoTime
                profileTitle = lngDLL.LoadText(18264)  ' Deco
            Case Controls.Profile.eProfileType.OTU
                profileTitle = "OTU"
            Case Controls.Profile.eProfileType.CNS
                profileTitle = "CNS"
            Case Controls.Profile.eProfileType.SAC
                profileTitle = lngDLL.LoadText(18160)  ' SAC
            Case Else
                profileTitle = ""
        End Select

        profile.ProfileType = profileType
        profile.ProfileTitleText = profileTitle
        profile.CursorLinePosition = TempProfileY
        ' Runs on every type change. During SetupProfiles this means four calls, one per
        ' configurable chart.
        SetAverageInfo()

    End Sub

    ''' <summary>
    ''' All five charts get the same ProfileB instance, so they draw from one shared data set. They
    ''' are then redrawn.
    ''' </summary>
    Private Sub ApplyProfileBuilder()

        Profile1.ProfileB = ProfileB
        Profile2.ProfileB = ProfileB
        Profile3.ProfileB = ProfileB
        Profile4.ProfileB = ProfileB
        Profile5.ProfileB = ProfileB

        RefreshProfiles()

    End Sub

    Private Sub RefreshProfiles()

        Profile1.Refresh()
        Profile2.Refresh()
        Profile3.Refresh()
        Profile4.Refresh()
        Profile5.Refresh()

    End Sub

#End Region

End Class
End Namespace
