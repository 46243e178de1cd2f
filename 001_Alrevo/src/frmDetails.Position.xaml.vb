' Code-behind for the position part of the place details window, which keeps the location panel,
' the embedded map and several coordinate sources in step. GPX, FlySight and KML imports, GPS
' receiver events and the panel's own edits all feed coordinates into the SetCoordinates
' overloads. Those overloads funnel into the Latitude/Longitude version, which rewrites the panel
' in its current input style between BeginUpdate and EndUpdate. The panel's Lat and Lon strings
' are the shared state that the QR, map and format-change handlers read back. GPS callbacks can
' come from another thread, so they are marshalled onto the window's dispatcher before touching
' controls.
Imports System.Text
Imports System.Environment
Imports GeoFramework
Imports System.Windows.Media.Animation
Imports System.Windows
Imports GMap.NET.MapProviders
Imports System.Data

Namespace Alrevo
Partial Public Class frmDetails
    Inherits System.Windows.Window


    ''' <summary>
    ''' Imports waypoints from a GPX or FlySight file chosen by the user. If one waypoint is picked,
    ''' it fills this form's position and altitude. If several are picked, each becomes a new Place
    ''' row in the database, and the data is then refreshed.
    ''' </summary>
    Private Sub mnuImpGPX_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim objClass As New Import.GPS
        Dim dlg As New Microsoft.Win32.OpenFileDialog

        dlg.Filter = "GPS Exchange Format (*.gpx)|*.gpx|FlySight (*.csv)|*.csv"
        ' The FlySight menu item shares this handler, so its Tag preselects the CSV filter. The
        ' FilterIndex the user ends on then decides the parser format.
        If CType(sender, System.Windows.Controls.MenuItem).Tag = "mnuImpFlySight" Then
            dlg.FilterIndex = 2
        Else
            dlg.FilterIndex = 1
        End If

        If dlg.ShowDialog Then
            Select Case dlg.FilterIndex
                Case 1
                    objClass.FileFormat = Import.GPS.eFileFormat.GPX
                Case 2
                    objClass.FileFormat = Import.GPS.eFileFormat.FlySight
            End Select

            ' The import must run before the list is built, because WayPoints is read straight
            ' afterwards.
            objClass.ImportFile = dlg.FileName
            objClass.Import()

            Dim lvi As Controls.CheckedListViewItem
            Dim dlgListDialog As New frmListDialog
            dlgListDialog.SetTitle("Waypoints")
            dlgListDialog.lblInfo.Text = "Select the waypoint(s) which should be imported:"
            dlgListDialog.Owner = Me
            dlgListDialog.CheckBoxes = False
            dlgListDialog.AutosizeColumns = False
            dlgListDialog.ListView1.Items.Clear()
            ' Extended selection lets the user pick one waypoint to apply to this form or many to
            ' insert as separate places.
            dlgListDialog.ListView1.SelectionMode = System.Windows.Controls.SelectionMode.Extended
            dlgListDialog.grdColumns.Columns.Clear()
            dlgListDialog.grdColumns.Columns.Add(New System.Windows.Controls.GridViewColumn With {.Header = Common.lngDLL.LoadText(18051) & " / " & Common.lngDLL.LoadText(2133), .Width = 120, .DisplayMemberBinding = New System.Windows.Data.Binding("[0]")})
            dlgListDialog.grdColumns.Columns.Add(New System.Windows.Controls.GridViewColumn With {.Header = Common.lngDLL.LoadText(4521, True), .Width = 100, .DisplayMemberBinding = New System.Windows.Data.Binding("[1]")})
            dlgListDialog.grdColumns.Columns.Add(New System.Windows.Controls.GridViewColumn With {.Header = Common.lngDLL.LoadText(4520, True), .Width = 100, .DisplayMemberBinding = New System.Windows.Data.Binding("[2]")})

            For Each objWayPoint As Import.GPS.WayPoint In objClass.WayPoints
                ' In VB, a Nothing name also compares equal to "", so unnamed waypoints are listed
                ' by their timestamp instead.
                If objWayPoint.Name <> "" Then
                    lvi = New Controls.CheckedListViewItem(objWayPoint.Name)
                Else
                    lvi = New Controls.CheckedListViewItem(objWayPoint.Timestamp.ToString)
                End If

                lvi.SubItems.Add(objWayPoint.Lat.ToString)
                lvi.SubItems.Add(objWayPoint.Lon.ToString)

                ' Exactly one list item is added per waypoint, in the same order. This keeps a
                ' list index equal to its index in objClass.WayPoints, which both selection
                ' branches below rely on.
                dlgListDialog.ListView1.Items.Add(lvi)
            Next

            If dlgListDialog.ListView1.Items.Count >= 0 Then
                ' Preselects the newest waypoint and scrolls to it, so confirming straight away
                ' imports the last recorded point.
                dlgListDialog.ListView1.SelectedIndex = dlgListDialog.ListView1.Items.Count - 1
                dlgListDialog.ScrollToLast()
            End If

            If dlgListDialog.ShowDialog Then
                'Import selected items
                If dlgListDialog.ListView1.SelectedItems.Count = 1 Then
                    Dim objWayPoint As Import.GPS.WayPoint = objClass.WayPoints(dlgListDialog.ListView1.SelectedIndex)

                    ' A zero latitude or longitude is treated as "no position", so such a waypoint
                    ' leaves the current coordinates untouched.
                    If objWayPoint.Lat <> 0 AndAlso objWayPoint.Lon <> 0 Then
                        SetCoordinates(objWayPoint.Lat, objWayPoint.Lon)
                    End If

                    ' The form is marked changed even when the coordinates were skipped.
                    DataChanged = True

                    ' Altitude only fills an empty field, and only when the waypoint has a nonzero
                    ' altitude. Math.Round rounds halves to even, so 1523.6 m gives "1524 m" and
                    ' 1522.5 m gives "1522 m". With feet units, the value is converted before
                    ' rounding.
                    If cmbPlaceAltitude.Text = "" AndAlso objWayPoint.Altitude <> 0 Then
                        If Common.UnitFeet Then
                            cmbPlaceAltitude.Text = Math.Round(Calculations.Units.ToFeet(objWayPoint.Altitude)).ToString & " ft"
                        Else
                            cmbPlaceAltitude.Text = Math.Round(objWayPoint.Altitude).ToString & " m"
                        End If
                    End If
                ElseIf dlgListDialog.ListView1.SelectedItems.Count > 1 Then
                    For Each obj As Controls.CheckedListViewItem In dlgListDialog.ListView1.SelectedItems
                        ' IndexOf maps the selected item back to its waypoint through the
                        ' one-to-one order set up while filling the list.
                        Dim objWayPoint As Import.GPS.WayPoint = objClass.WayPoints(dlgListDialog.ListView1.Items.IndexOf(obj))

                        If objWayPoint.Lat <> 0 AndAlso objWayPoint.Lon <> 0 Then
                            ' The place name is the list text, which is the waypoint name or,
                            ' failing that, its timestamp.
                            Dim strPlace As String = obj.Text
                            Dim strLatWG As String = Converter.SQL.ToSQLString(Converter.Geo.DoubleToWG84(objWayPoint.Lat, Converter.Geo.eCoordinateType.Latitude))
                            Dim strLonWG As String = Converter.SQL.ToSQLString(Converter.Geo.DoubleToWG84(objWayPoint.Lon, Converter.Geo.eCoordinateType.Longitude))
                            ' Each row gets the next Place ID, a fresh GUID and the current UTC
                            ' time as Updated. Latitude and longitude are stored as WG84 strings,
                            ' not doubles.
                            Dim strSQL As String = String.Format("INSERT INTO Place (ID, Place, Lat, Lon, UUID, Updated) VALUES ({0}, '{1}', '{2}', '{3}', '{4}', '{5}')",
                                                        Common.LogDB.GetNextID("Place"),
                                                        Converter.SQL.ToSQLString(strPlace),
                                                        strLatWG,
                                                        strLonWG,
                                                        Guid.NewGuid().ToString,
                                                        DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"))

                            Common.LogDB.SQLQuery(strSQL)
                        End If
                    Next

                    ' Reloads the data so the newly inserted places appear, since the inserts went
                    ' straight to the database.
                    RefreshData()
                End If


            End If
        End If
    End Sub

    ''' <summary>
    ''' Imports selected placemarks from a KML file. A preview lists the placemark names, and the
    ''' indices the user checks are handed back to the importer before the actual import runs.
    ''' </summary>
    Private Sub mnuImpGoogleEarth_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim objClass As New Import.GoogleEarth
        Dim dlg As New Microsoft.Win32.OpenFileDialog

        dlg.Filter = "Google Earth (*.kml)|*.kml"

        If dlg.ShowDialog Then
            objClass.ImportFile = dlg.FileName
            objClass.CreatePreview()

            Dim lvi As Controls.CheckedListViewItem
            Dim dlgListDialog As New frmListDialog
            dlgListDialog.Owner = Me
            dlgListDialog.Title = "Placemarks"
            dlgListDialog.lblInfo.Text = "Select the placemarks which should be imported:"
            dlgListDialog.ListView1.Items.Clear()

            ' Removes every column except the first, working backwards so RemoveAt does not shift
            ' the indices still to be removed.
            For i As Integer = dlgListDialog.grdColumns.Columns.Count - 1 To 1 Step -1
                dlgListDialog.grdColumns.Columns.RemoveAt(i)
            Next
            dlgListDialog.grdColumns.Columns.Add(New System.Windows.Controls.GridViewColumn With {.Header = Common.lngDLL.LoadText(18014, True), .Width = 290, .DisplayMemberBinding = New System.Windows.Data.Binding("[0]")})

            For Each strName As String In objClass.PreviewList
                lvi = New Controls.CheckedListViewItem(strName)
                ' Wiring the dialog's CheckedChanged handler lets it track which placemarks are
                ' checked.
                AddHandler lvi.CheckedChanged, AddressOf dlgListDialog.CheckedListViewItem_CheckedChanged
                dlgListDialog.ListView1.Items.Add(lvi)
            Next

            If dlgListDialog.ShowDialog Then
                ' PreviewListSel must be set before Import, because it tells the importer which
                ' preview entries to bring in. Indices match PreviewList order because items were
                ' added in that order.
                objClass.PreviewListSel = New ArrayList(dlgListDialog.SelectedIndices)

                objClass.Import()

                RefreshData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' GPS positions may arrive on a non-UI thread. Dispatcher.Invoke runs PositionReceived
    ''' synchronously on the window's thread; otherwise it is called directly.
    ''' </summary>
    Private Sub clsGPS_PositionChanged(ByVal Pos As Tools.Location.Position) Handles clsGPS.PositionChanged
        If Not Me.Dispatcher.CheckAccess() Then
            Dim d As New DelgPositionReceived(AddressOf PositionReceived)
            Me.Dispatcher.Invoke(d, New Object() {Pos})
        Else
            PositionReceived(Pos)
        End If
    End Sub

    Private Sub PositionReceived(ByVal Pos As Tools.Location.Position)
        ' A Nothing position is ignored, so the panel and map keep their last values.
        If Not Pos Is Nothing Then
            LocPanel.SetAccuracy(Pos.Accuracy)
            SetCoordinates(Pos)
            DataChanged = True
            ' Centres the map on the fix at a fixed zoom of 12, whatever zoom the user had before.
            GMap1.Position = New GMap.NET.PointLatLng(Pos.Latitude, Pos.Longitude)
            GMap1.Zoom = 12
        End If
    End Sub

    ''' <summary>
    ''' Maps a GPS status to a display message and a cancel flag, then forwards both to
    ''' StatusChanged on the UI thread.
    ''' </summary>
    Private Sub clsGPS_StatusChanged(ByVal Status As Tools.Location.Status) Handles clsGPS.StatusChanged
        Dim strMessage As String
        Dim blnCanceled As Boolean

        ' Canceled is True for every status except initializing.
        Select Case Status
            Case Tools.Location.Status.Initializing
                strMessage = "Initializing GPS..."
                blnCanceled = False
            Case Tools.Location.Status.NoData
                strMessage = "No GPS Data"
                blnCanceled = True
            Case Tools.Location.Status.Disabled
                strMessage = "GPS Disabled"
                blnCanceled = True
            Case Tools.Location.Status.NotInitialized
                strMessage = "GPS not initialized"
                blnCanceled = True
            Case Tools.Location.Status.Ready
                strMessage = Common.lngDLL.LoadText(4590)
                blnCanceled = True
            Case Else
                ' Any status not listed falls here, and its numeric enum value is shown in the
                ' message.
                strMessage = "GPS Error: " & CInt(Status)
                blnCanceled = True
        End Select

        If Not Me.Dispatcher.CheckAccess() Then
            Dim d As New DelgStatusChanged(AddressOf StatusChanged)
            Me.Dispatcher.Invoke(d, New Object() {strMessage, blnCanceled})
        Else
            StatusChanged(strMessage, blnCanceled)
        End If
    End Sub

    Private Sub StatusChanged(ByVal Message As String, ByVal Canceled As Boolean)
    End Sub

    ''' <summary>
    ''' Re-renders the coordinates the panel already holds, for example after its input style
    ''' changes. Empty Lat or Lon strings become default, empty values.
    ''' </summary>
    Private Sub SetCoordinates()
        Dim objLat As New Latitude
        Dim objLon As New Longitude

        If LocPanel.Lat <> "" Then
            objLat = New Latitude(Converter.Geo.WG84ToDouble(LocPanel.Lat))
        End If

        If LocPanel.Lon <> "" Then
            objLon = New Longitude(Converter.Geo.WG84ToDouble(LocPanel.Lon))
        End If

        SetCoordinates(objLat, objLon)
    End Sub

    ''' <summary>
    ''' An empty string stands for "no value" and yields a default Latitude or Longitude, which the
    ''' final overload then clears from the panel.
    ''' </summary>
    Private Sub SetCoordinates(ByVal Lat As String, ByVal Lon As String)
        Dim objLat As New Latitude
        Dim objLon As New Longitude

        If Lat <> "" Then
            objLat = New Latitude(Converter.Geo.WG84ToDouble(Lat))
        End If

        If Lon <> "" Then
            objLon = New Longitude(Converter.Geo.WG84ToDouble(Lon))
        End If

        SetCoordinates(objLat, objLon)
    End Sub

    Private Sub SetCoordinates(ByVal Lat As Double, ByVal Lon As Double)
        Dim objLat As New Latitude
        Dim objLon As New Longitude

        ' Zero is treated as "no value" here, so a point exactly on the equator or the prime
        ' meridian is shown as empty.
        If Lat <> 0 Then
            objLat = New Latitude(Lat)
        End If

        If Lon <> 0 Then
            objLon = New Longitude(Lon)
        End If

        SetCoordinates(objLat, objLon)
    End Sub

    Private Sub SetCoordinates(ByVal Pos As Tools.Location.Position)
        SetCoordinates(Pos.Latitude, Pos.Longitude)
    End Sub

    ''' <summary>
    ''' Every other overload ends here. Invalid values are reset to defaults, the canonical WG84
    ''' strings and hemisphere selectors are written, and the text fields are rebuilt for the
    ''' panel's current input style and split setting.
    ''' </summary>
    Private Sub SetCoordinates(ByVal Lat As Latitude, ByVal Lon As Longitude)
        If Lat.IsInvalid Then
            Lat = New Latitude()
        End If

        If Lon.IsInvalid Then
            Lon = New Longitude()
        End If

        ' BeginUpdate and EndUpdate bracket all the field writes below, which would otherwise each
        ' be separate panel changes.
        LocPanel.BeginUpdate()

        LocPanel.Lat = Converter.Geo.DoubleToWG84(Lat.DecimalDegrees, Converter.Geo.eCoordinateType.Latitude)
        LocPanel.Lon = Converter.Geo.DoubleToWG84(Lon.DecimalDegrees, Converter.Geo.eCoordinateType.Longitude)

        ' The hemisphere combo lists follow the enum order, offset by one, so the enum value minus
        ' one is the item index.
        LocPanel.cmbLat.SelectedIndex = (CInt(Lat.Hemisphere) - 1)
        LocPanel.cmbLon.SelectedIndex = (CInt(Lon.Hemisphere) - 1)

        Select Case LocPanel.InputStyle
            Case Controls.LocationPanel.eInputStyle.D
                ' Values are written without sign, because the hemisphere selector carries the
                ' sign. CommaToPeriod keeps a period separator under any culture, so -33.5 is
                ' shown as "33.500000".
                LocPanel.txtLat1.Text = Converter.Format.CommaToPeriod(Math.Abs(Lat.DecimalDegrees).ToString("0.000000"))
                LocPanel.txtLon1.Text = Converter.Format.CommaToPeriod(Math.Abs(Lon.DecimalDegrees).ToString("0.000000"))

                If Not LocPanel.SplitFields Then
                    ' Without split fields, the whole coordinate goes into the first box, with the
                    ' hemisphere item text appended after the degree sign.
                    LocPanel.txtLat1.Text &= "°" & LocPanel.cmbLat.SelectedItem.ToString
                    LocPanel.txtLon1.Text &= "°" & LocPanel.cmbLon.SelectedItem.ToString
                End If
            Case Controls.LocationPanel.eInputStyle.DM
                ' Hours holds the whole-degree part. DecimalMinutes adds the remainder as minutes
                ' with three decimals.
                LocPanel.txtLat1.Text = Math.Abs(Lat.Hours).ToString
                LocPanel.txtLon1.Text = Math.Abs(Lon.Hours).ToString

                LocPanel.txtLat2.Text = Converter.Format.CommaToPeriod(Math.Abs(Lat.DecimalMinutes).ToString("0.000"))
                LocPanel.txtLon2.Text = Converter.Format.CommaToPeriod(Math.Abs(Lon.DecimalMinutes).ToString("0.000"))

                If Not LocPanel.SplitFields Then
                    LocPanel.txtLat1.Text &= "°" & LocPanel.txtLat2.Text & "'" & LocPanel.cmbLat.SelectedItem.ToString
                    LocPanel.txtLon1.Text &= "°" & LocPanel.txtLon2.Text & "'" & LocPanel.cmbLon.SelectedItem.ToString
                End If
            Case Controls.LocationPanel.eInputStyle.DMS
                LocPanel.txtLat1.Text = Math.Abs(Lat.Hours).ToString
                LocPanel.txtLon1.Text = Math.Abs(Lon.Hours).ToString

                LocPanel.txtLat2.Text = Math.Abs(Lat.Minutes).ToString
                LocPanel.txtLon2.Text = Math.Abs(Lon.Minutes).ToString

                ' Seconds are shown with two decimals. Degrees and minutes are shown as whole
                ' numbers.
                LocPanel.txtLat3.Text = Converter.Format.CommaToPeriod(Math.Abs(Lat.Seconds).ToString("0.00"))
                LocPanel.txtLon3.Text = Converter.Format.CommaToPeriod(Math.Abs(Lon.Seconds).ToString("0.00"))

                If Not LocPanel.SplitFields Then
                    LocPanel.txtLat1.Text &= "°" & LocPanel.txtLat2.Text & "'" & LocPanel.txtLat3.Text & """" & LocPanel.cmbLat.SelectedItem.ToString
                    LocPanel.txtLon1.Text &= "°" & LocPanel.txtLon2.Text & "'" & LocPanel.txtLon3.Text & """" & LocPanel.cmbLon.SelectedItem.ToString
                End If
        End Select

        ' Empty values are cleared after formatting, so the default zero digits written above do
        ' not stay visible.
        If Lat.IsEmpty Then LocPanel.ClearLat()
        If Lon.IsEmpty Then LocPanel.ClearLon()

        LocPanel.EndUpdate()
    End Sub

    ''' <summary>
    ''' Shows a QR code for the current location in the popup, with only the map action button
    ''' visible. It does nothing unless both coordinates are set.
    ''' </summary>
    Private Sub LocPanel_QRClicked() Handles LocPanel.QRClicked
        If LocPanel.Lat <> "" AndAlso LocPanel.Lon <> "" Then
            btnQREmail.Visibility = System.Windows.Visibility.Collapsed
            btnQRWebsite.Visibility = System.Windows.Visibility.Collapsed
            btnQRSkype.Visibility = System.Windows.Visibility.Collapsed
            btnQRMap.Visibility = System.Windows.Visibility.Visible

            picQR.Source = Tools.Graphic.Bitmap2BitmapImage(Tools.Graphic.GetQRLocation(LocPanel.Lat, LocPanel.Lon))
            ' The place name travels in the image's Tag so the popup's buttons can use it along
            ' with the image.
            picQR.Tag = txtPlaceName.Text

            popQR.PlacementTarget = LocPanel.btnMenu
            popQR.IsOpen = True
        End If
    End Sub

    ''' <summary>
    ''' Opens the current position in the chosen map target. Both coordinates must be present, and
    ''' they are parsed once from the panel's WG84 strings.
    ''' </summary>
    Private Sub LocPanel_MapClicked(ByVal MapType As Controls.LocationPanel.eMapType) Handles LocPanel.MapClicked
        If LocPanel.Lat <> "" AndAlso LocPanel.Lon <> "" Then
            Dim dblLat As Double = Converter.Geo.WG84ToDouble(LocPanel.Lat)
            Dim dblLon As Double = Converter.Geo.WG84ToDouble(LocPanel.Lon)

            Select Case MapType
                Case Controls.LocationPanel.eMapType.MapWindow
                    Dim dlgMapWindowAdd As New frmMap
                    ' FormIsOpen returns any already open map window, so a second one is not
                    ' created. Only when it returns Nothing is a new window shown.
                    dlgMapWindowAdd = Tools.SystemTools.FormIsOpen(dlgMapWindowAdd.GetType)

                    If dlgMapWindowAdd Is Nothing Then
                        dlgMapWindowAdd = New frmMap
                        dlgMapWindowAdd.Owner = Common.MainForm
                        dlgMapWindowAdd.Show()
                    Else
                        ' A minimized existing window is restored before activation so the zoom is
                        ' visible.
                        If dlgMapWindowAdd.WindowState = System.Windows.WindowState.Minimized Then dlgMapWindowAdd.WindowState = System.Windows.WindowState.Normal
                        dlgMapWindowAdd.Activate()
                    End If

                    dlgMapWindowAdd.ZoomTo(dblLat, dblLon)
                Case Controls.LocationPanel.eMapType.Google
                    ' Google Maps opens at zoom 15 with the place name as label and English as the
                    ' language.
                    Tools.Web.OpenWebsite(Converter.Geo.GetGoogleMapsURL(dblLat, dblLon, 15, txtPlaceName.Text, "en"))
                Case Controls.LocationPanel.eMapType.GoogleEarth
                    ' The Google Earth export does not use the parsed coordinates here.
                    clsGoogleEarth.Export()
                Case Controls.LocationPanel.eMapType.Bing
                    Tools.Web.OpenWebsite(Converter.Geo.GetBingMapsURL(dblLat, dblLon))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' A style or split change only needs a re-render of the stored coordinates in the new layout.
    ''' </summary>
    Private Sub LocPanel_FormatChanged(ByVal Style As Controls.LocationPanel.eInputStyle, ByVal Split As Boolean) Handles LocPanel.FormatChanged
        SetCoordinates()
    End Sub

    ''' <summary>
    ''' Rebuilds coordinate strings from the panel's text fields after a user edit, parses them, and
    ''' writes the result back through SetCoordinates. Parsing only happens when both axes have
    ''' every field of their style filled.
    ''' </summary>
    Private Sub LocPanel_ValueChanged() Handles LocPanel.ValueChanged
        Dim objLat As New Latitude
        Dim objLon As New Longitude
        Dim strLat As String = ""
        Dim strLon As String = ""
        Dim blnLatReturned As Boolean = True
        Dim blnLonReturned As Boolean = True

        If LocPanel.SplitFields Then
            Select Case LocPanel.InputStyle
                Case Controls.LocationPanel.eInputStyle.D
                    If LocPanel.txtLat1.Text = "" Then
                        LocPanel.ClearLat()
                        blnLatReturned = False
                    End If
                    If LocPanel.txtLon1.Text = "" Then
                        LocPanel.ClearLon()
                        blnLonReturned = False
                    End If

                    strLat = LocPanel.txtLat1.Text & "°" & LocPanel.cmbLat.SelectedItem.ToString
                    strLon = LocPanel.txtLon1.Text & "°" & LocPanel.cmbLon.SelectedItem.ToString

                Case Controls.LocationPanel.eInputStyle.DM
                    ' In DM and DMS, a partly filled axis blocks parsing but is only cleared when
                    ' all its fields are empty. For example, degrees "48" with empty minutes
                    ' neither updates nor clears the latitude.
                    If LocPanel.txtLat1.Text = "" OrElse LocPanel.txtLat2.Text = "" Then blnLatReturned = False
                    If LocPanel.txtLon1.Text = "" OrElse LocPanel.txtLon2.Text = "" Then blnLonReturned = False

                    If LocPanel.txtLat1.Text = "" AndAlso LocPanel.txtLat2.Text = "" Then LocPanel.ClearLat()
                    If LocPanel.txtLon1.Text = "" AndAlso LocPanel.txtLon2.Text = "" Then LocPanel.ClearLon()

                    ' The split fields are joined into one degree-minute string with the
                    ' hemisphere item text, so the same Latitude parser handles every style.
                    strLat = LocPanel.txtLat1.Text & "°" & LocPanel.txtLat2.Text & "'" & LocPanel.cmbLat.SelectedItem.ToString
                    strLon = LocPanel.txtLon1.Text & "°" & LocPanel.txtLon2.Text & "'" & LocPanel.cmbLon.SelectedItem.ToString

                Case Controls.LocationPanel.eInputStyle.DMS
                    If LocPanel.txtLat1.Text = "" OrElse LocPanel.txtLat2.Text = "" OrElse LocPanel.txtLat3.Text = "" Then blnLatReturned = False
                    If LocPanel.txtLon1.Text = "" OrElse LocPanel.txtLon2.Text = "" OrElse LocPanel.txtLon3.Text = "" Then blnLonReturned = False

                    If LocPanel.txtLat1.Text = "" AndAlso LocPanel.txtLat2.Text = "" AndAlso LocPanel.txtLat3.Text = "" Then LocPanel.ClearLat()
                    If LocPanel.txtLon1.Text = "" AndAlso LocPanel.txtLon2.Text = "" AndAlso LocPanel.txtLon3.Text = "" Then LocPanel.ClearLon()

                    strLat = LocPanel.txtLat1.Text & "°" & LocPanel.txtLat2.Text & "'" & LocPanel.txtLat3.Text & """" & LocPanel.cmbLat.SelectedItem.ToString
                    strLon = LocPanel.txtLon1.Text & "°" & LocPanel.txtLon2.Text & "'" & LocPanel.txtLon3.Text & """" & LocPanel.cmbLon.SelectedItem.ToString
            End Select
        Else
            If LocPanel.txtLat1.Text = "" Then
                LocPanel.ClearLat()
                blnLatReturned = False
            End If
            If LocPanel.txtLon1.Text = "" Then
                LocPanel.ClearLon()
                blnLonReturned = False
            End If

            ' Without split fields, the single box already holds the complete coordinate text.
            strLat = LocPanel.txtLat1.Text
            strLon = LocPanel.txtLon1.Text
        End If

        If blnLatReturned AndAlso blnLonReturned Then
            Try
                ' Text is passed through ToCommaString before parsing. A parse failure is
                ' swallowed and leaves the default, empty value, which SetCoordinates then clears
                ' from the panel.
                objLat = New Latitude(Converter.Format.ToCommaString(strLat))
            Catch ex As Exception

            End Try
            Try
                objLon = New Longitude(Converter.Format.ToCommaString(strLon))
            Catch ex As Exception

            End Try

            ' Writing back normalizes the user's entry into the panel's canonical format and
            ' stored WG84 strings.
            SetCoordinates(objLat, objLon)
        End If
    End Sub

    ''' <summary>
    ''' Stops the GPS receiver if one exists and turns off position tracking, so no further fixes
    ''' overwrite the coordinates.
    ''' </summary>
    Private Sub LocPanel_StopClicked() Handles LocPanel.StopClicked
        If clsGPS IsNot Nothing Then
            clsGPS.StopGPS()
        End If

        PosTracking = False
    End Sub

    ''' <summary>
    ''' Configures the embedded map's interaction, zoom range, border, tile provider, network
    ''' settings and context menu.
    ''' </summary>
    Private Sub SetupMap()
        GMap1.DragButton = Input.MouseButton.Left 'Linke Maus-Taste zum Verschieben der Karte verwenden
        GMap1.MouseWheelZoomType = GMap.NET.MouseWheelZoomType.MousePositionWithoutCenter 'Bild um Maus-Position zoomen

        GMap1.IgnoreMarkerOnMouseWheel = True

        GMap1.MinZoom = 1
        GMap1.MaxZoom = 20

        GMap1.ShowCenter = False '"Fadenkreuz" in der Mitte der Karte ausblenden

        GMap1.BorderBrush = CType(Application.Current.Resources("Border1"), Media.Brush)
        GMap1.BorderThickness = New Thickness(1)

        Dim MapProviderID As Guid
        ' The provider is stored as a GUID string defaulting to OpenStreetMap's ID. An unparsable
        ' setting also falls back to OpenStreetMap.
        If Guid.TryParse(Settings.GetString("Map", "MapProvider2", GMapProviders.OpenStreetMap.Id.ToString), MapProviderID) Then
            GMap1.MapProvider = GMapProviders.TryGetProvider(MapProviderID)
        Else
            GMap1.MapProvider = GMapProviders.OpenStreetMap
        End If

        ' WebProxy and UserAgent are shared settings on GMapProvider, so they apply to every map
        ' tile request, not only this map's.
        GMapProvider.WebProxy = Tools.Web.GetProxy()
        GMapProvider.UserAgent = Tools.Web.GetUserAgent()

        ' The MapIcon setting defaults to "0" and is converted to a Boolean for AlphaFlag.
        AlphaFlag = Converter.Format.ToBoolean(Settings.GetString("Map", "MapIcon", "0"))

        ' The context menu is moved from the tab to the map itself, so right-clicking the map
        ' shows cMenuMap.
        tpPlace5.ContextMenu = Nothing
        GMap1.ContextMenu = cMenuMap
    End Sub

End Class

End Namespace
