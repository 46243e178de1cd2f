' Event handlers and shared fields for one part of the logbook ribbon window. During
' initialization it applies the theme and restores ribbon state, window size, layout and dive
' computer from the settings store, and picks window chrome by operating system and theme. Loaded
' then wires handlers and builds the controls before filling the dive list. Selecting one dive
' loads it at once and restarts a short timer that loads photos and profile data afterwards. The
' country, city and place combo boxes share one click pattern, and typing a place can fill in
' country and city from earlier dives. Closing saves pending edits and writes the layout, ribbon
' state and window size back, guarded so this happens once.
Imports System.ComponentModel
Imports Alrevo.Converter

Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Events"

#Region "Window Events"

    ''' <summary>
    ''' Runs before Loaded, so the theme, size, chrome and saved layout are in place before any
    ''' controls are set up or filled with data.
    ''' </summary>
    Private Sub frmLogbook_Initialized(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Initialized
        ' Any failure while setting the theme is caught and ignored, so the window still opens
        ' with whatever theme it already has.
        Try
            DevExpress.Xpf.Core.ThemeManager.SetTheme(Me, Common.DevExpressTheme)
        Catch ex As Exception
        End Try

        ' Reads the value that w_Closing writes as "1" or "0" through ToBooleanString; when
        ' nothing is stored yet, the default "0" is passed in.
        Ribbon.IsMinimized = Format.ToBoolean(Settings.GetString("Logbook", "RibbonMinimized", "0"))
        ' The 950 by 650 size and a position centred on the main form are passed as the defaults
        ' for the saved window placement.
        Tools.SystemTools.GetWindowSize(Me, WindowState.Normal, New Size(950, 650), Alrevo.Tools.SystemTools.GetCenterParent(Common.MainForm, Me))
        ' Without Vista or without visual styles, aero chrome is turned off and the ribbon's
        ' effect is removed, whatever theme is set.
        If Not Tools.SystemTools.RunsOnVista OrElse Not Tools.SystemTools.AppIsThemed Then
            Ribbon.Effect = Nothing
            IsAeroMode = False
            BorderEffect = DevExpress.Xpf.Core.BorderEffect.Default
        Else
            ' The Office2010 themes and Seven get aero chrome. Silver and Seven also get the
            ' WindowBackground2 resource behind a white layout area.
            If Common.DevExpressTheme Is DevExpress.Xpf.Core.Theme.Office2010Silver Or Common.DevExpressTheme Is DevExpress.Xpf.Core.Theme.Office2010Blue Or Common.DevExpressTheme Is DevExpress.Xpf.Core.Theme.Office2010Black Or Common.DevExpressTheme Is DevExpress.Xpf.Core.Theme.Seven Then
                IsAeroMode = True
                BorderEffect = DevExpress.Xpf.Core.BorderEffect.Default
                If Common.DevExpressTheme Is DevExpress.Xpf.Core.Theme.Office2010Silver Or Common.DevExpressTheme Is DevExpress.Xpf.Core.Theme.Seven Then
                    Me.Background = Application.Current.Resources.Item("WindowBackground2")
                    LayoutCtrl.Background = Brushes.White
                End If
            ElseIf Common.DevExpressTheme Is DevExpress.Xpf.Core.Theme.Office2013 Or Common.DevExpressTheme Is DevExpress.Xpf.Core.Theme.Office2013LightGray Or Common.DevExpressTheme Is DevExpress.Xpf.Core.Theme.Office2013DarkGray Then
                ' Office2013 themes get aero chrome only before Windows 10. On Windows 10 both
                ' aero and the border effect are off, and the dark gray theme keeps its own
                ' background in every case.
                If Not Tools.SystemTools.RunsOnWin10 Then
                    IsAeroMode = True
                    BorderEffect = DevExpress.Xpf.Core.BorderEffect.Default
                    If Not Common.DevExpressTheme Is DevExpress.Xpf.Core.Theme.Office2013DarkGray Then
                        Me.Background = Application.Current.Resources.Item("WindowBackground2")
                        LayoutCtrl.Background = Brushes.White
                    End If
                Else
                    IsAeroMode = False
                    BorderEffect = DevExpress.Xpf.Core.BorderEffect.None
                End If
            Else
                ' Any other theme gets plain chrome: no ribbon effect, no aero and no border
                ' effect.
                Ribbon.Effect = Nothing
                IsAeroMode = False
                BorderEffect = DevExpress.Xpf.Core.BorderEffect.None
            End If
        End If

        ' The layout name is kept in CurrentLayout so that w_Closing writes back whichever layout
        ' is active when the window closes.
        CurrentLayout = Settings.GetString("Logbook", "LayoutFile", "")
        LoadLayout(CurrentLayout)
        LoadDiveComputer(Settings.GetString("Logbook", "DiveComputer", ""))

        ' The time format setting for statistics is stored in the cumulative dive time box's Tag,
        ' with "0" when none is saved.
        txtCumDivetime.Tag = Settings.GetString("Statistics", "TimeFormat", "0")

        ' The map control is created with the fields and only placed into its layout item here,
        ' after the layout has been loaded.
        liMapControl.Content = GMap1
    End Sub

    ''' <summary>
    ''' MeIsOpen is set only here, so closing logic runs only for a window that finished loading.
    ''' Controls, combo items, ribbon and map are set up before the dive list is filled, which
    ''' triggers dive selection.
    ''' </summary>
    Private Sub frmLogbook_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        MeIsOpen = True
        ' Both are Windows Forms timers, so the intervals are in milliseconds: 500 ms before
        ' deferred loading and 100 ms for the photo timer.
        DelayTimer.Interval = 500
        PhotoTimer.Interval = 100

        ' Cancellation must be enabled before a running photo load can be cancelled through the
        ' worker.
        PhotoWorker.WorkerSupportsCancellation = True

        lstUserdefined.LoadGrid()

        FormLoaded = True

        AddHandlers()
        Translate()

        SetupSignature()
        SetupGauges()
        SetupProfiles()
        SetupMap()

        LoadComboItems()
        LoadRibbon()
        LoadMap()

        SetupDiveList()
        LoadDiveList()
    End Sub

    ''' <summary>
    ''' The size is applied a second time once content is rendered, and keyboard focus goes to the
    ''' list and its selected item so arrow keys move through the dives right away.
    ''' </summary>
    Private Sub frmLogbook_ContentRendered(ByVal sender As Object, ByVal e As EventArgs) Handles Me.ContentRendered
        Tools.SystemTools.GetWindowSize(Me, WindowState.Normal, New Size(950, 650), Alrevo.Tools.SystemTools.GetCenterParent(Common.MainForm, Me))
        lstDives.Focus()
        If lstDives.SelectedItem IsNot Nothing Then CType(lstDives.SelectedItem, Controls.CheckedListViewItem).Focus()
    End Sub

    ''' <summary>
    ''' Clearing MeIsOpen first makes the save, prompt and settings writes run at most once, even if
    ''' Closing is raised again.
    ''' </summary>
    Private Sub w_Closing(sender As Object, e As CancelEventArgs)
        If MeIsOpen Then
            MeIsOpen = False
            ' Pending edits are saved or dropped first, then the layout and size are kept for the
            ' next opening.
            PromptToSave()
            Settings.SaveString("Logbook", "LayoutFile", CurrentLayout)
            Settings.SaveString("Logbook", "RibbonMinimized", Format.ToBooleanString(Ribbon.IsMinimized, "1", "0"))
            Tools.SystemTools.SetWindowSize(Me)
        End If
    End Sub

    ''' <summary>
    ''' Modifiers is compared for equality, so Ctrl+S and Ctrl+N match only with Control alone;
    ''' Ctrl+Shift+S does nothing here.
    ''' </summary>
    Private Sub frmLogbook_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If e.Key = Key.S AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            SaveDive(LogID)
        End If

        If e.Key = Key.N AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            NewDive()
        End If

        If e.Key = Key.F5 Then
            RefreshData(True)
        End If

        ' Delete acts on whichever of the photo thumbnails or the dive list holds keyboard focus.
        ' Marking it handled keeps the key from being processed any further.
        If lstPhotoThumbs.IsKeyboardFocusWithin AndAlso e.Key = Key.Delete Then
            RemovePhotos()
            e.Handled = True
        End If

        If lstDives.IsKeyboardFocusWithin AndAlso e.Key = Key.Delete Then
            DeleteDive()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' PromptToSave runs on every selection change, including empty and multiple selections, so
    ''' edits to the previous dive are settled before LogID can change.
    ''' </summary>
    Private Sub lstDives_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstDives.SelectionChanged
        PromptToSave()

        ' Only a single selection whose Tag is numeric loads a dive. With none or several
        ' selected, LogID and LogIndex keep their previous values.
        If lstDives.SelectedItems.Count = 0 Then Exit Sub
        If lstDives.SelectedItems.Count > 1 Then Exit Sub
        If Not IsNumeric(lstDives.SelectedItem.Tag) Then Exit Sub
        LogID = CLng(lstDives.SelectedItem.Tag)
        LogIndex = lstDives.SelectedIndex
        ' Stopping and restarting the timer makes rapid scrolling fire only one tick, for the last
        ' dive reached. The dive record itself loads immediately below.
        DelayTimer.Stop()
        DelayTimer.Start()
        LoadDive(LogID)
    End Sub

    ''' <summary>
    ''' The timer stops itself, so each restart gives exactly one deferred load of photos and
    ''' profile data.
    ''' </summary>
    Private Sub DelayTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles DelayTimer.Tick
        DelayTimer.Stop()
        LoadPhotos()
        lstProfileData.LoadData(ProfileB)
    End Sub

    ''' <summary>
    ''' ListColumns is spliced into the SELECT list, not the ORDER BY. With the defaults the query
    ''' reads "SELECT ID, Number, Profile&lt;&gt;'' AS Profile, Divedate,Place FROM Logbook WHERE …
    ''' ORDER BY Number", and " DESC" is added after Number when ListDesc is set.
    ''' </summary>
    Private Sub FilterDlg_FilterChanged(WhereSQL As String) Handles FilterDlg.FilterChanged
        Dim SQL As String, Desc As String = "", OrderBy As String = ListColumns
        If ListDesc = True Then Desc = " DESC"
        If OrderBy <> "" AndAlso Not OrderBy.StartsWith(",") Then OrderBy = ", " & OrderBy

        If WhereSQL <> "" Then SQL = String.Format("SELECT ID, Number, Profile<>'' AS Profile{0} FROM Logbook WHERE {1} ORDER BY Number{2}", OrderBy, WhereSQL, Desc) : LoadDiveList(SQL)
        ' An empty filter falls back to the unfiltered list. The dialog is then told how many
        ' items the list holds.
        If WhereSQL = "" Then LoadDiveList()

        If FilterDlg IsNot Nothing Then FilterDlg.Results = lstDives.Items.Count
    End Sub

    ''' <summary>
    ''' Surface interval is the gap between the earlier dive's exit and this dive's entry. The
    ''' earlier dive is the next item when the list is descending and the previous item when
    ''' ascending; the index checks skip the first or last item, which has no earlier neighbour.
    ''' </summary>
    Private Sub txtSurfint_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtSurfint.Click
        If ListDesc Then
            If lstDives.SelectedItems.Count = 1 AndAlso lstDives.SelectedIndex < lstDives.Items.Count - 1 Then
                Dim Time1, Time2 As Date
                Dim SQL As String = String.Format("SELECT Divedate, Entrytime, Divetime FROM Logbook WHERE ID={0}", CType(lstDives.Items(lstDives.SelectedIndex + 1), Controls.CheckedListViewItem).Tag)
                Dim DR As DataRow
                ' The query goes through the shared LogDB.DBTable, and only a single matching row
                ' is used.
                LogDB.LoadData(SQL, "Logbook")

                If LogDB.DBTable.Rows.Count = 1 Then
                    DR = LogDB.DBTable.Rows(0)

                    ' Exit time is the earlier dive's date and entry time plus its dive time in
                    ' minutes: an entry at 10:00 with 45 minutes gives 10:45. An entry at 12:00
                    ' for this dive then gives a 1 h 15 min span.
                    Time1 = CombineDateTime(CDate(DR("Divedate")), ToTimeString(DR("Entrytime")))
                    Time1 = Time1.AddMinutes(ToNumericDbl(DR("Divetime")))

                    ' Uses the date editor and entry time box as shown on screen, so unsaved edits
                    ' to this dive count.
                    Time2 = CombineDateTime(ToDateWithoutTime(CDate(cmbDivedate.EditValue)), txtEntrytime.Text)

                    txtSurfint.Text = ToSurfaceInterval(Time2.Subtract(Time1))
                End If
            End If
        Else
            ' Ascending order: the earlier dive sits one row above, so the first row has none and
            ' is skipped.
            If lstDives.SelectedItems.Count = 1 AndAlso lstDives.SelectedIndex > 0 Then
                Dim Time1, Time2 As Date
                Dim SQL As String = String.Format("SELECT Divedate, Entrytime, Divetime FROM Logbook WHERE ID={0}", CType(lstDives.Items(lstDives.SelectedIndex - 1), Controls.CheckedListViewItem).Tag)
                Dim DR As DataRow
                LogDB.LoadData(SQL, "Logbook")

                If LogDB.DBTable.Rows.Count = 1 Then
                    DR = LogDB.DBTable.Rows(0)

                    Time1 = CombineDateTime(CDate(DR("Divedate")), ToTimeString(DR("Entrytime")))
                    Time1 = Time1.AddMinutes(ToNumericDbl(DR("Divetime")))

                    Time2 = CombineDateTime(ToDateWithoutTime(CDate(cmbDivedate.EditValue)), txtEntrytime.Text)

                    txtSurfint.Text = ToSurfaceInterval(Time2.Subtract(Time1))
                End If
            End If
        End If
    End Sub

    Private Sub cmnuInsertDive_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmnuInsertDive.Click
        NewDive()
    End Sub

    Private Sub cmnuDeleteDive_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmnuDeleteDive.Click
        DeleteDive()
    End Sub

    Private Sub cmnuCopyDive_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmnuCopyDive.Click
        CopyDive()
    End Sub

    Private Sub cmnuMergeDive_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmnuMergeDive.Click
        MergeProfile()
    End Sub

    Private Sub cmnuRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmnuRefresh.Click
        RefreshData(True)
    End Sub

    Private Sub cmnuListColumns_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmnuListColumns.Click
        Common.MainForm.OpenSettingsForm(frmSettings.eListIndex.Divelist)
    End Sub

#End Region

#Region "cmbLocations"

    ''' <summary>
    ''' ID stays -1 when nothing is selected. Typed text that is not a selected item, clicked from
    ''' the combo, opens the shared linking popup tagged "Country". Otherwise the details window
    ''' opens, and a returned ID above -1 reloads the list and selects the entry equal to a new
    ''' Country built from that ID.
    ''' </summary>
    Private Sub cmbCountry_Click(sender As Object, e As RoutedEventArgs) Handles cmbCountry.Click, popCountryDetails.Click
        Dim ID As Integer = -1

        If Not cmbCountry.SelectedItem Is Nothing Then ID = CType(cmbCountry.SelectedItem, Logbook.Country).ID
        If ID = -1 OrElse sender Is popCountryDetails Then
            If Not cmbCountry.Text = "" AndAlso sender Is cmbCountry Then
                brdSignature3.Visibility = Visibility.Collapsed
                mnuLinkedConvertAll.CornerRadius = New CornerRadius(0, 0, 5, 5)
                popLinked.Tag = "Country"
                popLinked.PlacementTarget = cmbCountry.tbbButton
                popLinked.IsOpen = True
            Else
                Dim newID As Integer = Controls.DetailsCountryPopup.OpenDetailsWindow(Me, ID)
                If newID > -1 Then
                    cmbCountry.ItemsSource = Logbook.Collections.GetCountryList
                    cmbCountry.WasEdited = True
                    cmbCountry.SelectedIndex = cmbCountry.Items.IndexOf(New Logbook.Country(newID, "", True))
                End If
            End If
        Else
            ' A selected country shows the details popup at the combo's button, but only if that
            ' popup could load the country's data.
            If popCountryDetails.LoadData(CType(cmbCountry.SelectedItem, Logbook.Country).ID) = True Then
                popCountry.PlacementTarget = cmbCountry.tbbButton
                popCountry.IsOpen = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the country handler, with "City" as the linking popup's tag and the city
    ''' details popup and list.
    ''' </summary>
    Private Sub cmbCity_Click(sender As Object, e As RoutedEventArgs) Handles cmbCity.Click, popCityDetails.Click
        Dim ID As Integer = -1

        If Not cmbCity.SelectedItem Is Nothing Then ID = CType(cmbCity.SelectedItem, Logbook.City).ID
        If ID = -1 OrElse sender Is popCityDetails Then
            If Not cmbCity.Text = "" AndAlso sender Is cmbCity Then
                brdSignature3.Visibility = Visibility.Collapsed
                mnuLinkedConvertAll.CornerRadius = New CornerRadius(0, 0, 5, 5)
                popLinked.Tag = "City"
                popLinked.PlacementTarget = cmbCity.tbbButton
                popLinked.IsOpen = True
            Else
                Dim newID As Integer = Controls.DetailsCityPopup.OpenDetailsWindow(Me, ID)
                If newID > -1 Then
                    cmbCity.ItemsSource = Logbook.Collections.GetCityList
                    cmbCity.WasEdited = True
                    cmbCity.SelectedIndex = cmbCity.Items.IndexOf(New Logbook.City(newID, "", True))
                End If
            End If
        Else
            If popCityDetails.LoadData(CType(cmbCity.SelectedItem, Logbook.City).ID) = True Then
                popCity.PlacementTarget = cmbCity.tbbButton
                popCity.IsOpen = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' While data is being edited, the city list is narrowed to the current country on focus and
    ''' restored to the full list on losing focus. The selection is looked up again with IndexOf and
    ''' becomes -1 if absent from the new list.
    ''' </summary>
    Private Sub cmbCity_ComboGotFocus(sender As Object, e As RoutedEventArgs) Handles cmbCity.ComboGotFocus
        If DataChanged Then
            Dim Location As Logbook.Location = cmbCity.SelectedItem
            cmbCity.ItemsSource = Logbook.Collections.GetCityList(cmbCountry.Text)
            cmbCity.SelectedIndex = cmbCity.Items.IndexOf(Location)
        End If
    End Sub

    Private Sub cmbCity_ComboLostFocus(sender As Object, e As RoutedEventArgs) Handles cmbCity.ComboLostFocus
        If DataChanged Then
            Dim Location As Logbook.Location = cmbCity.SelectedItem
            cmbCity.ItemsSource = Logbook.Collections.GetCityList
            cmbCity.SelectedIndex = cmbCity.Items.IndexOf(Location)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the country handler. When the click comes from the details popup and it
    ''' shows a place other than the combo's selection, that popup's place is opened. A saved place
    ''' also reloads the map before the list.
    ''' </summary>
    Private Sub cmbPlace_Click(sender As Object, e As RoutedEventArgs) Handles cmbPlace.Click, popPlaceDetails.Click
        Dim ID As Integer = -1

        If Not cmbPlace.SelectedItem Is Nothing Then ID = CType(cmbPlace.SelectedItem, Logbook.Place).ID
        If ID = -1 OrElse sender Is popPlaceDetails Then
            If Not cmbPlace.Text = "" AndAlso sender Is cmbPlace Then
                brdSignature3.Visibility = Visibility.Collapsed
                mnuLinkedConvertAll.CornerRadius = New CornerRadius(0, 0, 5, 5)
                popLinked.Tag = "Place"
                popLinked.PlacementTarget = cmbPlace.tbbButton
                popLinked.IsOpen = True
            Else
                Dim newID As Integer

                If sender Is popPlaceDetails AndAlso ID <> popPlaceDetails.ID Then
                    newID = Controls.DetailsPlacePopup.OpenDetailsWindow(Me, popPlaceDetails.ID)
                Else
                    newID = Controls.DetailsPlacePopup.OpenDetailsWindow(Me, ID)
                End If
                If newID > -1 Then
                    LoadMap()
                    cmbPlace.ItemsSource = Logbook.Collections.GetPlaceList
                    cmbPlace.WasEdited = True
                    cmbPlace.SelectedIndex = cmbPlace.Items.IndexOf(New Logbook.Place(newID, "", True))
                End If
            End If
        Else
            If popPlaceDetails.LoadData(CType(cmbPlace.SelectedItem, Logbook.Place).ID) = True Then
                ' The popup is placed to the right, with its offset reset and its layout rebuilt
                ' before it opens.
                popPlace.Placement = Primitives.PlacementMode.Right
                CType(popPlace.Child, Controls.PopupContentControl).Offset = 0
                CType(popPlace.Child, Controls.PopupContentControl).SetupLayout()
                popPlace.PlacementTarget = cmbPlace.tbbButton
                popPlace.IsOpen = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Narrows the place list to the current city while editing, and the lost-focus handler below
    ''' restores the full list; both keep the selection when it is still present.
    ''' </summary>
    Private Sub cmbPlace_ComboGotFocus(sender As Object, e As RoutedEventArgs) Handles cmbPlace.ComboGotFocus
        If DataChanged Then
            Dim Location As Logbook.Location = cmbPlace.SelectedItem
            cmbPlace.ItemsSource = Logbook.Collections.GetPlaceList(cmbCity.Text)
            cmbPlace.SelectedIndex = cmbPlace.Items.IndexOf(Location)
        End If
    End Sub

    Private Sub cmbPlace_ComboLostFocus(sender As Object, e As RoutedEventArgs) Handles cmbPlace.ComboLostFocus
        If DataChanged Then
            Dim Location As Logbook.Location = cmbPlace.SelectedItem
            cmbPlace.ItemsSource = Logbook.Collections.GetPlaceList
            cmbPlace.SelectedIndex = cmbPlace.Items.IndexOf(Location)
        End If
    End Sub

    ''' <summary>
    ''' Country and city are filled in only when the place alone was edited and both are empty with
    ''' their lists loaded. The LAST aggregates take values from the logbook rows with the same
    ''' place, and a linked place with a valid ID is also matched on PlaceID.
    ''' </summary>
    Private Sub cmbPlace_TextChanged(sender As Object, e As TextChangedEventArgs) Handles cmbPlace.TextChanged
        If Not cmbCountry.WasEdited AndAlso Not cmbCity.WasEdited AndAlso cmbPlace.WasEdited AndAlso cmbCountry.Text = "" AndAlso cmbCity.Text = "" AndAlso cmbCountry.ItemsSource IsNot Nothing AndAlso cmbCity.ItemsSource IsNot Nothing Then
            Dim SQL As String = "SELECT LAST(Country) as LCountry, LAST(CountryID) as LCountryID, LAST(City) as LCity, LAST(CityID) as LCityID, LAST(Place) as LPlace, LAST(PlaceID) as LPlaceID "
            If cmbPlace.SelectedItem Is Nothing Then
                SQL &= String.Format("FROM Logbook WHERE Place = '{0}'", Converter.SQL.ToSQLString(cmbPlace.Text))
            Else
                Dim Location As Logbook.Location = cmbPlace.SelectedItem
                If Location.Linked AndAlso Location.ID > -1 Then
                    SQL &= String.Format("FROM Logbook WHERE Place = '{0}' AND PlaceID = {1}", Converter.SQL.ToSQLString(Location.LocationName), Location.ID)
                Else
                    SQL &= String.Format("FROM Logbook WHERE Place = '{0}'", Converter.SQL.ToSQLString(Location.LocationName))
                End If
            End If

            LogDB.LoadData(SQL, "Place")
            If LogDB.DBTable.Rows.Count = 1 Then
                Dim DR As DataRow = LogDB.DBTable.Rows(0)
                Dim Location As Logbook.Location

                ' A null ID yields an unlinked country built from the name alone; otherwise a
                ' linked one with its ID. Any entry not already in the list is added to the source
                ' list before it is selected, and the city below is handled the same way.
                If Format.IsNull(DR("LCountryID")) Then
                    Location = New Logbook.Country(ToNormalString(DR("LCountry")))
                Else
                    Location = New Logbook.Country(CInt(DR("LCountryID")), ToNormalString(DR("LCountry")), True)
                End If
                If Not cmbCountry.Items.Contains(Location) Then CType(cmbCountry.ItemsSource, List(Of Logbook.Country)).Add(Location)
                cmbCountry.SelectedIndex = cmbCountry.Items.IndexOf(Location)

                If Format.IsNull(DR("LCityID")) Then
                    Location = New Logbook.City(ToNormalString(DR("LCity")))
                Else
                    Location = New Logbook.City(CInt(DR("LCityID")), ToNormalString(DR("LCity")), True)
                End If
                If Not cmbCity.Items.Contains(Location) Then CType(cmbCity.ItemsSource, List(Of Logbook.City)).Add(Location)
                cmbCity.SelectedIndex = cmbCity.Items.IndexOf(Location)
            End If
        End If

        ' The map follows the place box on every text change, with -1 when no place item is
        ' selected.
        If cmbPlace.SelectedItem Is Nothing Then
            MapShowPlace(-1)
        Else
            MapShowPlace(CType(cmbPlace.SelectedItem, Logbook.Location).ID)
        End If
    End Sub

#End Region

#End Region

#Region "Properties"

    Public Event DataHasChanged As DataHasChangedEventHandler

    Private WithEvents DelayTimer As New System.Windows.Forms.Timer
    Private WithEvents FilterDlg As frmFilter
    Private WithEvents PhotoWorker As New BackgroundWorker
    Private WithEvents PhotoTimer As New System.Windows.Forms.Timer

    Private WithEvents GMap1 As New GMap.NET.WindowsPresentation.GMapControl

    ''' <summary>
    ''' MeIsOpen guards the closing logic, and FormLoaded is set once Loaded has begun building the
    ''' window.
    ''' </summary>
    Private MeIsOpen As Boolean, FormLoaded As Boolean = False, clsSearch As New Logbook.Search, clsTemplates As New Logbook.Templates, clsStats As New Statistics.General
    Private LogIndex As Integer

    Private ProfileB As New Logbook.ProfileBuilder
    ''' <summary>
    ''' CurrentLayout is the name loaded from and saved to settings, and DefaultLayouts lists five
    ''' built-in layout names.
    ''' </summary>
    Private CurrentLayout As String, DefaultLayouts As New List(Of String)(New String() {"Default", "Empty", "Extended", "Full Console", "List On Top"})
    Private DeletedPhotos As New List(Of Integer)

    ''' <summary>
    ''' ListColumns holds extra SELECT columns for the dive list query; ListDesc sorts by Number in
    ''' descending order when set.
    ''' </summary>
    Private ListColumns As String = "Divedate,Place", ListDesc As Boolean = False

    ''' <summary>
    ''' Built from AppLayoutPath, so that path has to end with a separator for the file name to join
    ''' correctly.
    ''' </summary>
    Private ReadOnly Property DefaultLayoutFile As String
        Get
            Return AppLayoutPath & "Default.lay"
        End Get
    End Property

    Private PushPinDict As New Dictionary(Of Integer, GMap.NET.WindowsPresentation.GMapMarker)
    Private SelectedLayoutItem As FrameworkElement
    Private CurPushPin As GMap.NET.WindowsPresentation.GMapMarker
    Private CurMapPos As GMap.NET.PointLatLng
    Private StartDate As Date
    Private EndDate As Date

#End Region

#Region "Controls"


#End Region
End Class
End Namespace
