' Keeps the logbook window's dive-computer display, gauges and profile context menus in step with
' a cursor position on five stacked profile charts, and edits bookmarks and gas switches at that
' position. Mouse, touch and CursorMove events from the charts all lead to RefreshGauges, which
' moves every chart's cursor line to the same X and then fills the gauges and the display box from
' ProfileB through SetDiveComputer. A mouse-down on Profile1 stores the marker under the pointer
' in CurBookmark and the field ProfileIndex, and shows only the menu items that fit that marker.
' The bookmark and gas-switch handlers then act on those two fields, so they rely on that
' mouse-down having run first. Bookmark edits are written to the Bookmarks table, deletions are
' also recorded in DeletedRecords, and afterwards the bookmarks and profiles are reloaded.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

    ''' <summary>
    ''' Written into the LogID column of each new bookmark row that UpdateBookmark creates.
    ''' </summary>
    Private LogID As Long
    ''' <summary>
    ''' Sample index of the marker last clicked on Profile1, or -1 when that click did not hit a
    ''' marker. The gas-switch edit and delete handlers do nothing at -1. RefreshGauges declares a
    ''' local of the same name, so it never changes this field.
    ''' </summary>
    Private ProfileIndex As Integer
    ''' <summary>
    ''' Set to True after a gas switch is removed, to flag that the profile data was modified.
    ''' </summary>
    Private DataChanged As Boolean
    ''' <summary>
    ''' Marker under the pointer at the last Profile1 mouse-down, or Nothing. It decides between
    ''' adding and editing in UpdateBookmark, which marker is deleted, and whether a marker click
    ''' opens a photo.
    ''' </summary>
    Private CurBookmark As Logbook.Bookmark
    ''' <summary>
    ''' Together with TouchMoved, tells a tap from a drag on Profiles 2 to 5.
    ''' </summary>
    Private TouchDownPoint As Point
    ''' <summary>
    ''' Set once the finger moves more than 4 units on either axis, and cleared again only by the
    ''' following touch-up.
    ''' </summary>
    Private TouchMoved As Boolean


#Region "Sub- and Funktions"

    ''' <summary>
    ''' Converts an X position to a sample index using Profile1's scale, applies the same X to all
    ''' five charts, and then reads every displayed value at that index. Only Pos.X is used.
    ''' </summary>
    Private Sub RefreshGauges(ByVal Pos As Point)

        Dim ProfileIndex As Integer = Profile1.GetProfileIndex(Pos.X)
        Dim TankID As Integer
        Dim Tank As New Alrevo.Logbook.Tank

        Profile1.CursorLinePosition = Pos.X
        Profile1.Refresh()

        Profile2.CursorLinePosition = Pos.X
        Profile2.Refresh()

        Profile3.CursorLinePosition = Pos.X
        Profile3.Refresh()

        Profile4.CursorLinePosition = Pos.X
        Profile4.Refresh()

        Profile5.CursorLinePosition = Pos.X
        Profile5.Refresh()

        ' Single-tank pressure is shown only when channel 1 has data and the dive has at most one
        ' tank; every other case uses the combined value from GetPressCalc.
        If ProfileB.MaxPress1 > 0 AndAlso ProfileB.TankList.Count <= 1 Then
            ' Das Manometerdisplay für Tauchgänge mit nur 1 Flasche mit Einzeldruckdaten
            PressureGauge.Pressure = ProfileB.GetPress1(ProfileIndex)
        Else
            ' Das Manometerdisplay für Tauchgänge mit kombinierten Druckdaten
            PressureGauge.Pressure = ProfileB.GetPressCalc(ProfileIndex)
        End If

        ' Depth reads sample index-1, so index 5 shows depth sample 4. At index 0 both depth
        ' values are forced to 0 instead of reading sample -1.
        If ProfileIndex = 0 Then
            DepthGauge.Depth = 0
            DepthGauge.MaxDepth = 0
        Else
            DepthGauge.Depth = ProfileB.GetDepth(ProfileIndex - 1)
            DepthGauge.MaxDepth = ProfileB.GetMaxDepthUntil(ProfileIndex - 1, False)
        End If

        ' Das Kompassdisplay
        CompassGauge.Bearing = ProfileB.GetCompass(ProfileIndex)

        ' Die Werte in der Anzeigebox
        SetDiveComputer("txtDivetime", Math.Floor(Profile1.GetRealValueX(Pos.X)))
        ' Reuses the values just set on the depth gauge, so the box and the gauge always agree.
        SetDiveComputer("txtDepth", DepthGauge.Depth)
        SetDiveComputer("txtMaxDepth", DepthGauge.MaxDepth)

        ' When Profile1's tank list has no entry for this ID, Tank keeps the empty instance
        ' created above. Its gas string and its Rebreather flag then drive the following steps.
        TankID = ProfileB.GetTankID(ProfileIndex)
        If Profile1.TankList.ContainsKey(TankID) Then
            Tank = Profile1.TankList(TankID)
        End If
        SetDiveComputer("txtGas", Tank)

        ' Tank1 oder PPO2 oder Setpoint anzeigen
        Dim PPO2 As Single
        ' Rebreather: the measured PPO2 from sensor 1 is shown with two decimals. If it is 0 or
        ' less, the setpoint is shown with one decimal instead, or a blank if there is none. Both
        ' fallback cases use the "Setpoint" label.
        If Tank.Rebreather Then
            PPO2 = ProfileB.GetPPO2(ProfileIndex, 1)
            If PPO2 > 0 Then
                SetDiveComputer("txtTank", PPO2, "0.00")
                SetDiveComputer("lblTank", "PPO2")
            Else
                PPO2 = ProfileB.GetSetpoint(ProfileIndex)
                If PPO2 > 0 Then
                    SetDiveComputer("txtTank", PPO2, "0.0")
                Else
                    SetDiveComputer("txtTank", "")
                End If
                SetDiveComputer("lblTank", "Setpoint")
            End If
        Else
            ' Open circuit: tank IDs 0, 1 and 2 map to pressure channels 1, 2 and 3. A value is
            ' shown only when that channel has a positive maximum. For example, TankID 1 with
            ' MaxPress2 = 0 gives a blank value and the generic "Tank" label, as any other ID
            ' does.
            Select Case TankID
                Case 0
                    If ProfileB.MaxPress1 > 0 Then
                        SetDiveComputer("txtTank", ProfileB.GetPress1(ProfileIndex))
                        SetDiveComputer("lblTank", "Tank 1")
                    Else
                        SetDiveComputer("txtTank", "")
                        SetDiveComputer("lblTank", "Tank")
                    End If
                Case 1
                    If ProfileB.MaxPress2 > 0 Then
                        SetDiveComputer("txtTank", ProfileB.GetPress2(ProfileIndex))
                        SetDiveComputer("lblTank", "Tank 2")
                    Else
                        SetDiveComputer("txtTank", "")
                        SetDiveComputer("lblTank", "Tank")
                    End If
                Case 2
                    If ProfileB.MaxPress3 > 0 Then
                        SetDiveComputer("txtTank", ProfileB.GetPress3(ProfileIndex))
                        SetDiveComputer("lblTank", "Tank 3")
                    Else
                        SetDiveComputer("txtTank", "")
                        SetDiveComputer("lblTank", "Tank")
                    End If
                Case Else
                    SetDiveComputer("txtTank", "")
                    SetDiveComputer("lblTank", "Tank")
            End Select
        End If

        ' Temperature is shown only when the profile has a positive maximum temperature. The unit
        ' text goes in as the suffix, and no format is given, so the control's Tag format applies.
        If ProfileB.MaxTemp > 0 Then
            SetDiveComputer("txtTemperature", ProfileB.GetTemperature(ProfileIndex), "", "", Calculations.Units.GetTemperatureString(UnitFahrenh))
        Else
            SetDiveComputer("txtTemperature", "")
        End If
        ' TTS is always cleared here.
        SetDiveComputer("txtTTS", "")
        ' With a stop depth the box reads depth, depth unit, a space, then the stop time with an
        ' apostrophe; for example depth 6 and time 3 give "6", the unit, and " 3'". Without a stop
        ' it shows "No Stop" with the value of GetDecoTime.
        Dim DecoStopDepth As Integer = ProfileB.GetStopDepth(ProfileIndex)
        If DecoStopDepth > 0 Then
            SetDiveComputer("lblDecoTime", "Decostop")
            SetDiveComputer("txtDecoTime", DecoStopDepth & Calculations.Units.GetDepthString(UnitFeet) & " " & ProfileB.GetStopTime(ProfileIndex) & "'")
        Else
            SetDiveComputer("lblDecoTime", "No Stop")
            SetDiveComputer("txtDecoTime", ProfileB.GetDecoTime(ProfileIndex))
        End If

    End Sub

    ' Diese Funktion ersetzt die Werte in der Anzeige-Box
    '
    Private Sub SetDiveComputer(ByVal Name As String, ByVal Value As Object, Optional ByVal StringFormat As String = "", Optional ByVal Prefix As String = "", Optional ByVal Suffix As String = "")

        ' Looks up the target by name inside the UserControl hosted in DiveComputerBox. A name
        ' that is not found is ignored without error.
        Dim ctrl As FrameworkElement
        Dim txt As String

        ' DirectCast throws if the box's child is not a UserControl.
        ctrl = DirectCast(DiveComputerBox.Child, UserControl).FindName(Name)
        If ctrl IsNot Nothing Then
            Select Case ctrl.Name
                Case "txtGas"
                    ' For txtGas, Value must be a Logbook.Tank or the cast throws. A Tag of "0"
                    ' selects the numeric gas string plus "%", and any other Tag selects the short
                    ' gas string.
                    If ctrl.Tag = "0" Then
                        txt = DirectCast(Value, Logbook.Tank).ToNumericGasString & "%"
                    Else
                        txt = DirectCast(Value, Logbook.Tank).ToShortGasString
                    End If
                Case Else
                    ' Format order: an explicit StringFormat wins, then the control's Tag used as
                    ' a format string, then plain ToString. Commas become periods, so 1.234 with
                    ' "0.00" under a comma-decimal culture turns "1,23" into "1.23". An empty
                    ' string is not numeric and ends up as the plain prefix and suffix.
                    If IsNumeric(Value) AndAlso StringFormat <> "" Then
                        txt = Prefix & Converter.Format.CommaToPeriod(CDbl(Value).ToString(StringFormat)) & Suffix
                    ElseIf IsNumeric(Value) AndAlso ctrl.Tag IsNot Nothing Then
                        txt = Prefix & Converter.Format.CommaToPeriod(CDbl(Value).ToString(ctrl.Tag.ToString)) & Suffix
                    Else
                        txt = Prefix & Value.ToString & Suffix
                    End If
            End Select

            ' Only digital gauge controls and TextBlocks receive the text; any other element type
            ' found by that name is left unchanged.
            If TypeOf ctrl Is DevExpress.Xpf.Gauges.DigitalGaugeControl Then
                DirectCast(ctrl, DevExpress.Xpf.Gauges.DigitalGaugeControl).Text = txt
            ElseIf TypeOf ctrl Is TextBlock Then
                DirectCast(ctrl, TextBlock).Text = txt
            End If
        End If

    End Sub

    ' Durchschnittsinfo anzeigen
    '
    Private Sub SetAverageInfo()

        ' In measuring mode with a measured average (-1 means none), the rounded average is shown
        ' on a highlighted background. Otherwise the overall average is shown, with -1 displayed
        ' as 0, and the background is cleared.
        If Profile1.ShowMeasuring AndAlso Profile1.AvgMeasValue <> -1 Then
            panProfileInfo.lblAvg.Text = "ø " & Math.Round(Profile1.AvgMeasValue, 2) & " " & Profile1.UnitLabel
            panProfileInfo.lblAvg.Background = New SolidColorBrush(Color.FromArgb(240, 255, 228, 0))
        Else
            If Profile1.AvgValue = -1 Then
                panProfileInfo.lblAvg.Text = "ø " & "0" & " " & Profile1.UnitLabel
            Else
                panProfileInfo.lblAvg.Text = "ø " & Math.Round(Profile1.AvgValue, 2) & " " & Profile1.UnitLabel
            End If
            panProfileInfo.lblAvg.Background = Nothing
        End If

    End Sub

    ''' <summary>
    ''' AddBookmark True creates a bookmark at the cursor line. False edits CurBookmark, and the
    ''' method runs only when that marker is of type Bookmark. ShowCursorLine switches on the
    ''' cursor-line option if it is off; both menu callers pass False.
    ''' </summary>
    Private Sub UpdateBookmark(ByVal AddBookmark As Boolean, ByVal ShowCursorLine As Boolean)

        Dim dlg As New frmBookmark
        Dim Span As TimeSpan
        Dim TableID As Integer = -1
        Dim DBRow As DataRow

        If AddBookmark OrElse (CurBookmark IsNot Nothing AndAlso CurBookmark.BookmarkType = Logbook.Bookmark.eBookmarkType.Bookmark) Then

            ' Wenn das Cursorlinienprofil nicht angezeigt wird, dann anzeigen, denn du willst ja ein Bookmark positionieren!
            If tbbProfileCursor.IsChecked = False Then
                If ShowCursorLine Then
                    tbbProfileCursor.IsChecked = True
                    SetupProfileOptions()
                End If
            End If

            ' A dive must be selected; otherwise a message is shown and nothing changes.
            If lstDives.SelectedItems.Count = 0 Then
                MessageBox.Show(lngDLL.LoadText(18098), lngDLL.LoadText(18332), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                Exit Sub
            End If

            ' A new bookmark needs the cursor inside the profile. Otherwise the cursor is moved to
            ' the chart's horizontal middle, a message is shown, and nothing is saved.
            If AddBookmark AndAlso Not Profile1.IsWithinProfile(Profile1.CursorLinePosition) Then
                RefreshGauges(New Point(Profile1.ActualWidth / 2, 0))
                MessageBox.Show(lngDLL.LoadText(18338), lngDLL.LoadText(18334), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                Exit Sub
            End If

            If AddBookmark Then
                ' GetRealValueX returns minutes, so the title reads m:ss; for example 12.5 gives
                ' "@12:30 min".
                Span = TimeSpan.FromMinutes(Profile1.GetRealValueX(Profile1.CursorLinePosition))
                dlg.Title = lngDLL.LoadText(18334) + " @" + Math.Floor(Span.TotalMinutes).ToString + ":" + Span.Seconds.ToString("00") + " min"
            Else
                If CurBookmark IsNot Nothing Then
                    ' Stored Divetime is in seconds; for example 754 gives "@12:34 min".
                    Span = TimeSpan.FromSeconds(CurBookmark.Divetime)
                    dlg.Title = lngDLL.LoadText(18332) + " @" + Math.Floor(Span.TotalMinutes).ToString + ":" + Span.Seconds.ToString("00") + " min"
                Else
                    dlg.Title = lngDLL.LoadText(18332)
                End If
            End If

            dlg.Owner = Me
            ' When editing, the dialog is prefilled and its delete button is shown. With no
            ' marker, TableID stays -1, so the query below finds no row.
            If CurBookmark IsNot Nothing Then
                dlg.btnDelete.Visibility = Visibility.Visible
                TableID = CurBookmark.ID
                dlg.cmbBookmark.Text = CurBookmark.BookmarkText
                dlg.txtComments.Text = CurBookmark.Comments
            End If

            If dlg.ShowDialog Then

                ' Reloads the row by ID. If no row is found, or a bookmark is being added, a new
                ' row is built with the next ID, this LogID and a new UUID. Its Divetime is the
                ' cursor time in seconds: 12.5 minutes times 60 gives 750.
                LogDB.LoadData("SELECT * FROM Bookmarks WHERE ID=" & TableID, "Bookmarks")
                If LogDB.DBTable.Rows.Count = 0 OrElse AddBookmark Then
                    AddBookmark = True
                    DBRow = LogDB.DBTable.NewRow
                    DBRow("ID") = LogDB.GetNextID("Bookmarks")
                    DBRow("LogID") = LogID
                    DBRow("Divetime") = Math.Round(Profile1.GetRealValueX(Profile1.CursorLinePosition) * 60)
                    DBRow("UUID") = Guid.NewGuid
                Else
                    DBRow = LogDB.DBTable.Rows(0)
                End If
                ' Delete clears the marker at the bookmark's sample index and immediately inserts
                ' a DeletedRecords entry with the row's UUID and the UTC time. The row itself is
                ' only marked deleted, and UpdateData below commits it.
                If dlg.DeleteClicked Then
                    Profile1.SetMarker(CurBookmark.GetProfileIndex(Profile1.ProfileB.Interval), False)
                    LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')", LogDB.GetNextID("DeletedRecords"), DBRow("UUID"), Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
                    DBRow.Delete()
                Else
                    ' Otherwise text, comments and a UTC timestamp are written. A new row is
                    ' attached to the table only on this path.
                    DBRow("Bookmark") = dlg.cmbBookmark.Text
                    DBRow("Comments") = dlg.txtComments.Text
                    DBRow("Updated") = Date.UtcNow
                    If AddBookmark Then
                        LogDB.DBTable.Rows.Add(DBRow)
                    End If
                End If
                ' Saves the table, then reloads bookmarks and redraws the profiles so the markers
                ' match the database.
                LogDB.UpdateData(LogDB.DBTable)
                LoadBookmarks()
                RefreshProfiles()

            End If

        End If

    End Sub

    ''' <summary>
    ''' The clicked item's Tag must name an eProfileType member exactly, or Enum.Parse throws. The
    ''' chart the menu was opened on is passed to ChangeProfileType by its Name.
    ''' </summary>
    Private Sub cmnuProfile_Click(sender As Object, e As RoutedEventArgs)

        With DirectCast(sender, MenuItem)
            ChangeProfileType(DirectCast(DirectCast(.Parent, ContextMenu).PlacementTarget, Controls.Profile).Name, [Enum].Parse(GetType(Controls.Profile.eProfileType), .Tag.ToString))
        End With

    End Sub

#End Region

    ''' <summary>
    ''' Passes False for the cursor-line option, so the option is not switched on from the menu.
    ''' </summary>
    Private Sub cmnuAddBookmark_Click(sender As Object, e As RoutedEventArgs)
        UpdateBookmark(True, False)
    End Sub

    Private Sub cmnuEditBookmark_Click(sender As Object, e As RoutedEventArgs)
        UpdateBookmark(False, False)
    End Sub

    ''' <summary>
    ''' Deletes without a dialog, and only when exactly one Bookmarks row has that ID. The
    ''' DeletedRecords entry is written before the row is removed. The marker is then cleared at the
    ''' index computed from the bookmark's time and the profile interval.
    ''' </summary>
    Private Sub cmnuDeleteBookmark_Click(sender As Object, e As RoutedEventArgs)

        If CurBookmark IsNot Nothing Then
            LogDB.LoadData("SELECT UUID FROM Bookmarks WHERE ID=" & CurBookmark.ID, "Bookmarks")
            If LogDB.DBTable.Rows.Count = 1 Then
                LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')", LogDB.GetNextID("DeletedRecords"), LogDB.DBTable.Rows(0)("UUID"), Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
                LogDB.SQLQuery("DELETE FROM Bookmarks WHERE ID=" & CurBookmark.ID)
                Profile1.SetMarker(CurBookmark.GetProfileIndex(Profile1.ProfileB.Interval), False)
                LoadBookmarks()
                RefreshProfiles()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Passes -1 as the index, unlike the edit handler, which passes the switch nearest the clicked
    ''' marker.
    ''' </summary>
    Private Sub cmnuAddGasSwitch_Click(sender As Object, e As RoutedEventArgs)
        SetGasChange(False, False, -1)
    End Sub

    Private Sub cmnuEditGasSwitch_Click(sender As Object, e As RoutedEventArgs)

        ' -1 means the last Profile1 click was not on a marker.
        If ProfileIndex > -1 Then
            SetGasChange(False, False, ProfileB.GetGasSwitchNear(ProfileIndex))
        End If

    End Sub

    Private Sub cmnuDeleteGasSwitch_Click(sender As Object, e As RoutedEventArgs)

        If ProfileIndex > -1 Then
            ' Removes the nearest gas switch by giving that sample the tank of the sample before
            ' it, so the previous gas continues. For example, a switch at sample 40 from tank 0 to
            ' tank 1 gets tank 0 from sample 39.
            Dim SwitchIndex As Integer = ProfileIndex
            SwitchIndex = ProfileB.GetGasSwitchNear(SwitchIndex)
            Dim OldTank As Integer = ProfileB.GetTankID(SwitchIndex - 1)
            ProfileB.SetTankID(SwitchIndex, OldTank, OldTank)
            ' The rebuilt profile is applied first, and then the data list reloads from ProfileB.
            ApplyProfileBuilder()
            lstProfileData.LoadData(ProfileB)
            DataChanged = True
        End If

    End Sub

    Private Sub cmnuShowProfile34_Click(sender As Object, e As RoutedEventArgs)

        ' Toggles the extra ppO2 line on whichever chart the menu was opened on, then redraws it.
        With DirectCast(DirectCast(DirectCast(sender, MenuItem).Parent, ContextMenu).PlacementTarget, Controls.Profile)
            .ShowLine34 = Not .ShowLine34
            .Refresh()
        End With

    End Sub

    Private Sub popProfile2_Opening(sender As Object, e As CancelEventArgs) Handles popProfile2.Opening

        ' Checks only the popup item whose Tag equals Profile2's current type name.
        For Each bar As DevExpress.Xpf.Bars.BarCheckItem In popProfile2.Items
            If Profile2.ProfileType.ToString = bar.Tag Then
                bar.IsChecked = True
            Else
                bar.IsChecked = False
            End If
        Next

    End Sub

    Private Sub popProfile3_Opening(sender As Object, e As CancelEventArgs) Handles popProfile3.Opening

        ' Same check-mark sync as for Profile2, applied to Profile3's popup.
        For Each bar As DevExpress.Xpf.Bars.BarCheckItem In popProfile3.Items
            If Profile3.ProfileType.ToString = bar.Tag Then
                bar.IsChecked = True
            Else
                bar.IsChecked = False
            End If
        Next

    End Sub

    ''' <summary>
    ''' Menu items are addressed by fixed position 0 to 7. Item 6 is the ppO2 line toggle and item 7
    ''' is a separator. Changing the menu's order in the resources breaks these casts and the
    ''' visibility rules.
    ''' </summary>
    Private Sub Profile1_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Profile1.MouseDown

        Profile1.ContextMenu = Resources("cmnuProfile")
        CheckProfileType(Profile1)
        If Profile1.ProfileType = Controls.Profile.eProfileType.Depth Then

            ' When the click hits a marker, CurBookmark and the field ProfileIndex come from the
            ' marker's point, not the click point. Items 1 and 2 appear only for Bookmark markers,
            ' and items 4 and 5 only for GasSwitch markers.
            If Profile1.IsCursorOverMarker Then
                CurBookmark = Profile1.GetCurrentMarker
                ProfileIndex = Profile1.GetProfileIndex(Profile1.GetMarkerPoint.X)
                DirectCast(Profile1.ContextMenu.Items(0), MenuItem).Visibility = Visibility.Collapsed
                If CurBookmark.BookmarkType = Logbook.Bookmark.eBookmarkType.Bookmark Then
                    DirectCast(Profile1.ContextMenu.Items(1), MenuItem).Visibility = Visibility.Visible
                    DirectCast(Profile1.ContextMenu.Items(2), MenuItem).Visibility = Visibility.Visible
                Else
                    DirectCast(Profile1.ContextMenu.Items(1), MenuItem).Visibility = Visibility.Collapsed
                    DirectCast(Profile1.ContextMenu.Items(2), MenuItem).Visibility = Visibility.Collapsed
                End If
                DirectCast(Profile1.ContextMenu.Items(3), MenuItem).Visibility = Visibility.Collapsed
                If CurBookmark.BookmarkType = Logbook.Bookmark.eBookmarkType.GasSwitch Then
                    DirectCast(Profile1.ContextMenu.Items(4), MenuItem).Visibility = Visibility.Visible
                    DirectCast(Profile1.ContextMenu.Items(5), MenuItem).Visibility = Visibility.Visible
                Else
                    DirectCast(Profile1.ContextMenu.Items(4), MenuItem).Visibility = Visibility.Collapsed
                    DirectCast(Profile1.ContextMenu.Items(5), MenuItem).Visibility = Visibility.Collapsed
                End If
            Else
                ' Reset so the bookmark and gas-switch handlers cannot act on a marker from an
                ' earlier click. Items 0 and 3 show only in this case.
                CurBookmark = Nothing
                ProfileIndex = -1
                DirectCast(Profile1.ContextMenu.Items(0), MenuItem).Visibility = Visibility.Visible
                DirectCast(Profile1.ContextMenu.Items(1), MenuItem).Visibility = Visibility.Collapsed
                DirectCast(Profile1.ContextMenu.Items(2), MenuItem).Visibility = Visibility.Collapsed
                DirectCast(Profile1.ContextMenu.Items(3), MenuItem).Visibility = Visibility.Visible
                DirectCast(Profile1.ContextMenu.Items(4), MenuItem).Visibility = Visibility.Collapsed
                DirectCast(Profile1.ContextMenu.Items(5), MenuItem).Visibility = Visibility.Collapsed
            End If
            DirectCast(Profile1.ContextMenu.Items(6), MenuItem).Visibility = Visibility.Collapsed
            DirectCast(Profile1.ContextMenu.Items(7), Separator).Visibility = Visibility.Visible
        ElseIf Profile1.ProfileType = Controls.Profile.eProfileType.ppO2 Then
            DirectCast(Profile1.ContextMenu.Items(0), MenuItem).Visibility = Visibility.Collapsed
            DirectCast(Profile1.ContextMenu.Items(1), MenuItem).Visibility = Visibility.Collapsed
            DirectCast(Profile1.ContextMenu.Items(2), MenuItem).Visibility = Visibility.Collapsed
            DirectCast(Profile1.ContextMenu.Items(3), MenuItem).Visibility = Visibility.Collapsed
            DirectCast(Profile1.ContextMenu.Items(4), MenuItem).Visibility = Visibility.Collapsed
            DirectCast(Profile1.ContextMenu.Items(5), MenuItem).Visibility = Visibility.Collapsed
            DirectCast(Profile1.ContextMenu.Items(6), MenuItem).Visibility = Visibility.Visible
            DirectCast(Profile1.ContextMenu.Items(6), MenuItem).IsChecked = Profile1.ShowLine34
            DirectCast(Profile1.ContextMenu.Items(7), Separator).Visibility = Visibility.Visible
        Else
            DirectCast(Profile1.ContextMenu.Items(0), MenuItem).Visibility = Visibility.Collapsed
            DirectCast(Profile1.ContextMenu.Items(1), MenuItem).Visibility = Visibility.Collapsed
            DirectCast(Profile1.ContextMenu.Items(2), MenuItem).Visibility = Visibility.Collapsed
            DirectCast(Profile1.ContextMenu.Items(3), MenuItem).Visibility = Visibility.Collapsed
            DirectCast(Profile1.ContextMenu.Items(4), MenuItem).Visibility = Visibility.Collapsed
            DirectCast(Profile1.ContextMenu.Items(5), MenuItem).Visibility = Visibility.Collapsed
            DirectCast(Profile1.ContextMenu.Items(6), MenuItem).Visibility = Visibility.Collapsed
            DirectCast(Profile1.ContextMenu.Items(7), Separator).Visibility = Visibility.Collapsed
        End If

        ' The gauges follow the click point whatever the profile type.
        RefreshGauges(e.GetPosition(sender))

    End Sub

    Private Sub Profile1_MouseMove(sender As Object, e As MouseEventArgs) Handles Profile1.MouseMove

        Dim MousePosition As Point
        Dim TimeSpan As TimeSpan

        MousePosition = e.GetPosition(sender)

        ' The gauges follow the pointer only while the chart has mouse capture or the auto-cursor
        ' option is on. The info panel below always updates.
        If Profile1.IsMouseCaptured OrElse tbbProfileCursorAuto.IsChecked Then
            RefreshGauges(MousePosition)
        End If

        SetAverageInfo()

        TimeSpan = System.TimeSpan.FromMinutes(Profile1.GetRealValueX(MousePosition.X))
        ' "ss" is a custom TimeSpan format that gives two-digit seconds, so 12.5 minutes reads
        ' "12:30 min".
        panProfileInfo.lblCursorX.Text = Math.Floor(TimeSpan.TotalMinutes) & ":" & TimeSpan.ToString("ss") & " min"
        panProfileInfo.lblCursorY.Text = Profile1.GetRealValueY(MousePosition.Y).ToString("0.00") & " " & Profile1.UnitLabel
        panProfileInfo.lblValue.Text = Profile1.GetProfileValue(MousePosition.X).ToString("0.00") & " " & Profile1.UnitLabel

    End Sub

    Private Sub Profile1_BookmarkClick(sender As Object, e As RoutedEventArgs) Handles Profile1.BookmarkClick

        ' Photo markers open the photo in the viewer at size 1000. All other markers go to the
        ' edit handler, which acts only on markers of type Bookmark.
        If Me.CurBookmark IsNot Nothing AndAlso Me.CurBookmark.BookmarkType = Logbook.Bookmark.eBookmarkType.Photo Then
            OpenPhotoInViewer(New Logbook.Photo(CurBookmark.Thumbnail.AbsolutePath, CurBookmark.Thumbnail.GetImageSource(1000)))
        Else
            cmnuEditBookmark_Click(Nothing, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Profiles 2 to 5 never show the bookmark or gas-switch items. They show only the ppO2 toggle
    ''' and separator, and only on ppO2 charts.
    ''' </summary>
    Private Sub Profile2_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Profile4.MouseDown, Profile5.MouseDown, Profile2.MouseDown, Profile3.MouseDown

        Dim p As Controls.Profile = DirectCast(sender, Controls.Profile)

        p.ContextMenu = Resources("cmnuProfile")
        CheckProfileType(p)
        DirectCast(p.ContextMenu.Items(0), MenuItem).Visibility = Visibility.Collapsed
        DirectCast(p.ContextMenu.Items(1), MenuItem).Visibility = Visibility.Collapsed
        DirectCast(p.ContextMenu.Items(2), MenuItem).Visibility = Visibility.Collapsed
        DirectCast(p.ContextMenu.Items(3), MenuItem).Visibility = Visibility.Collapsed
        DirectCast(p.ContextMenu.Items(4), MenuItem).Visibility = Visibility.Collapsed
        DirectCast(p.ContextMenu.Items(5), MenuItem).Visibility = Visibility.Collapsed
        If p.ProfileType = Controls.Profile.eProfileType.ppO2 Then
            DirectCast(p.ContextMenu.Items(6), MenuItem).IsChecked = p.ShowLine34
            DirectCast(p.ContextMenu.Items(6), MenuItem).Visibility = Visibility.Visible
            DirectCast(p.ContextMenu.Items(7), Separator).Visibility = Visibility.Visible
        Else
            DirectCast(p.ContextMenu.Items(6), MenuItem).Visibility = Visibility.Collapsed
            DirectCast(p.ContextMenu.Items(7), Separator).Visibility = Visibility.Collapsed
        End If

        RefreshGauges(e.GetPosition(sender))

    End Sub

    Private Sub Profile2_MouseMove(sender As Object, e As MouseEventArgs) Handles Profile4.MouseMove, Profile5.MouseMove, Profile2.MouseMove, Profile3.MouseMove

        ' Same rule as Profile1: the gauges follow only while captured or in auto-cursor mode.
        If DirectCast(sender, Controls.Profile).IsMouseCaptured OrElse tbbProfileCursorAuto.IsChecked Then
            RefreshGauges(e.GetPosition(sender))
        End If

    End Sub

    ''' <summary>
    ''' Also handles Profile1's cursor moves. Only the X position matters; the Y is set to 0.
    ''' </summary>
    Private Sub Profile2_CursorMove(sender As Object, CursorPos As Double, CursorIdx As Integer) Handles Profile4.CursorMove, Profile5.CursorMove, Profile1.CursorMove, Profile2.CursorMove, Profile3.CursorMove

        Dim CursorPoint As Point

        CursorPoint = New Point(CursorPos, 0)
        RefreshGauges(CursorPoint)

    End Sub

    Private Sub Profile2_TouchDown(sender As Object, e As TouchEventArgs) Handles Profile4.TouchDown, Profile5.TouchDown, Profile2.TouchDown, Profile3.TouchDown

        Dim p As Controls.Profile

        ' Stores the start point for the tap test in the touch-move handler, and keeps the menu
        ' closed while the finger is down.
        TouchDownPoint = e.GetTouchPoint(sender).Position
        p = DirectCast(sender, Controls.Profile)
        p.ContextMenu = Resources("cmnuProfile")
        p.ContextMenu.IsOpen = False

    End Sub

    Private Sub Profile2_TouchMove(sender As Object, e As TouchEventArgs) Handles Profile4.TouchMove, Profile5.TouchMove, Profile2.TouchMove, Profile3.TouchMove

        Dim TouchMovePoint As Point
        Dim DeltaX As Double
        Dim DeltaY As Double

        TouchMovePoint = e.GetTouchPoint(sender).Position
        DeltaX = TouchMovePoint.X - TouchDownPoint.X
        DeltaY = TouchMovePoint.Y - TouchDownPoint.Y

        ' 4 units on either axis is the drag threshold; for example a 5-unit horizontal slide
        ' counts as a drag.
        If Math.Abs(DeltaX) > 4 OrElse Math.Abs(DeltaY) > 4 Then
            TouchMoved = True
        End If

    End Sub

    Private Sub Profile2_TouchUp(sender As Object, e As TouchEventArgs) Handles Profile4.TouchUp, Profile5.TouchUp, Profile2.TouchUp, Profile3.TouchUp

        Dim p As Controls.Profile

        ' A tap opens the chart's context menu. A drag opens nothing and resets the flag for the
        ' next touch.
        If Not TouchMoved Then
            p = DirectCast(sender, Controls.Profile)
            p.ContextMenu = Resources("cmnuProfile")
            p.ContextMenu.IsOpen = True
        Else
            TouchMoved = False
        End If

    End Sub

    Private Sub CheckProfileType(ByVal p As Controls.Profile)

        ' Items that are not MenuItems, such as separators, are skipped. An item is checked only
        ' when its Tag equals the current profile type name, and every other item is unchecked.
        For Each Item As Object In p.ContextMenu.Items
            If TypeOf Item Is MenuItem Then
                If p.ProfileType.ToString = DirectCast(Item, MenuItem).Tag Then
                    DirectCast(Item, MenuItem).IsChecked = True
                Else
                    DirectCast(Item, MenuItem).IsChecked = False
                End If
            End If
        Next

    End Sub

End Class
End Namespace
