' Provides one details window that lists and edits a single kind of record, chosen through
' DataType before the window is shown. On Loaded it restores the size saved for that kind and
' shows the matching tab set, toolbar menus and stored sort choice. It then loads the combos,
' translates, loads the list, attaches handlers and selects the startup item. Changing the list
' selection calls PromptToSave first and then shows the record whose numeric Tag was picked.
' Checked items feed SelectedIDs and GetSelectedIDs. Closing calls PromptToSave again, stores the
' sizes per record kind and, for Place, tears down the map.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alrevo.Converter

Namespace Alrevo
Partial Public Class frmDetails
    Inherits System.Windows.Window


#Region "Declarations"

    ''' <summary>
    ''' Picks the record kind the window edits. It chooses the title, icon, tab control and toolbar
    ''' menus in Loaded, and its name is part of every WindowSizes settings key, so Place reads and
    ''' writes keys such as "frmDetailsPlaceWidth".
    ''' </summary>
    Public Enum eDataType
        Country
        City
        Place
        Buddy
        Shop
        Equipment
        Trip
        Fish
    End Enum

    ''' <summary>
    ''' Created only in the Place branch of Loaded, with its export file in AppDataPath and
    ''' OpenFileAfterExport set. It is declared WithEvents so its events can be handled in this
    ''' class.
    ''' </summary>
    Private WithEvents clsGoogleEarth As Export.GoogleEarth
    ''' <summary>
    ''' Exists only for Place. Loaded creates it and puts it in tpPlace5, and Closing cancels tile
    ''' caching, disposes it and clears the field.
    ''' </summary>
    Private WithEvents GMap1 As GMap.NET.WindowsPresentation.GMapControl

    ''' <summary>
    ''' Defaults to Trip, so a window shown without setting DataType loads trips and uses the Trip
    ''' settings keys.
    ''' </summary>
    Private m_DataType As eDataType = eDataType.Trip
    ''' <summary>
    ''' The default True does not hide btnOK by itself, because only the CloseOnly setter changes
    ''' the button's visibility.
    ''' </summary>
    Private m_CloseOnly As Boolean = True
    Private m_ShowCheckboxes As Boolean = False
    ''' <summary>
    ''' -1 means no single item to select, and Loaded calls SelectItem only when this differs from
    ''' -1. The array is filled by the StartupIDs setter or by ShowDialog(String).
    ''' </summary>
    Private m_StartupID As Integer = -1, m_StartupIDs() As String
    ''' <summary>
    ''' Rebuilt only by the StartupIDs setter. ShowDialog(String) assigns the array alone, so on
    ''' that path this list keeps whatever it held before.
    ''' </summary>
    Private m_StartupIDsList As New List(Of String)
    Private m_StartupIDsDict As New SortedDictionary(Of Integer, Controls.CheckedListViewItem)
    ''' <summary>
    ''' The list behind SelectedIDs and GetSelectedIDs. The setter swaps in the caller's list
    ''' reference rather than copying its items.
    ''' </summary>
    Private m_CheckedItems As New List(Of Controls.CheckedListViewItem)
    Private PushPinDict As New Dictionary(Of Integer, GMap.NET.WindowsPresentation.GMapMarker)

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Properties"

    Public Property DataType As eDataType
        Get
            Return m_DataType
        End Get
        Set(ByVal value As eDataType)
            m_DataType = value
        End Set
    End Property

    ''' <summary>
    ''' Setting True collapses btnOK and setting False shows it, so the window either only closes or
    ''' also offers OK.
    ''' </summary>
    Public Property CloseOnly As Boolean
        Get
            Return m_CloseOnly
        End Get
        Set(bCloseOnly As Boolean)
            m_CloseOnly = bCloseOnly
            If bCloseOnly Then
                btnOK.Visibility = Visibility.Collapsed
            Else
                btnOK.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    Public Property StartupID As Integer
        Get
            Return m_StartupID
        End Get
        Set(ByVal value As Integer)
            m_StartupID = value
        End Set
    End Property

    ''' <summary>
    ''' The setter copies the array into m_StartupIDsList. Assigning Nothing makes the List
    ''' constructor throw ArgumentNullException.
    ''' </summary>
    Public Property StartupIDs As String()
        Get
            Return m_StartupIDs
        End Get
        Set(ByVal value As String())
            m_StartupIDs = value
            m_StartupIDsList = New List(Of String)(m_StartupIDs)
        End Set
    End Property

    ''' <summary>
    ''' Swaps the list's view between the grdCheckColumns and grdColumns resources. Space toggling
    ''' in PreviewKeyDown also depends on this flag.
    ''' </summary>
    Public Property ShowCheckboxes As Boolean
        Get
            Return m_ShowCheckboxes
        End Get
        Set(bShowCheckboxes As Boolean)
            m_ShowCheckboxes = bShowCheckboxes
            If bShowCheckboxes Then
                lstData.View = CType(Me.Resources("grdCheckColumns"), ViewBase)
            Else
                lstData.View = CType(Me.Resources("grdColumns"), ViewBase)
            End If
        End Set
    End Property

    Public Property CheckedItems As List(Of Controls.CheckedListViewItem)
        Get
            Return m_CheckedItems
        End Get
        Set(ByVal lstItems As List(Of Controls.CheckedListViewItem))
            m_CheckedItems = lstItems
        End Set
    End Property

    ''' <summary>
    ''' Returns CurrentID, which SelectionChanged sets only when the selected item's Tag is numeric.
    ''' </summary>
    Public ReadOnly Property SelectedID As Integer
        Get
            Return CurrentID
        End Get
    End Property

    ''' <summary>
    ''' Joins the Tags of the checked items with commas and trims the trailing comma. For example,
    ''' Tags 3 and 7 build "3,7," and return "3,7". An empty list returns "".
    ''' </summary>
    Public ReadOnly Property SelectedIDs As String
        Get
            Dim sIDs As String = ""
            For Each Item As Controls.CheckedListViewItem In CheckedItems
                sIDs += Item.Tag.ToString + ","
            Next
            Return sIDs.TrimEnd(","c)
        End Get
    End Property

    ''' <summary>
    ''' Converts each checked item's Tag with CInt without the IsNumeric check that SelectionChanged
    ''' uses. A Tag that cannot be converted throws.
    ''' </summary>
    Public Function GetSelectedIDs() As List(Of Integer)
        Dim lstIDs As New List(Of Integer)

        For Each Item As Controls.CheckedListViewItem In CheckedItems
            lstIDs.Add(CInt(Item.Tag))
        Next

        Return lstIDs
    End Function

#End Region

#Region "Functions"

    ''' <summary>
    ''' Stores the item to select on Loaded, then shows the window modally and returns the nullable
    ''' dialog result through Value.
    ''' </summary>
    Public Overloads Function ShowDialog(ByVal SelectedItem As Integer) As Boolean
        m_StartupID = SelectedItem
        Return MyBase.ShowDialog().Value
    End Function

    ''' <summary>
    ''' Splits the comma list into m_StartupIDs, so "3,7" gives {"3","7"}, and an empty string gives
    ''' a single empty element. Passing Nothing throws before the dialog opens.
    ''' </summary>
    Public Overloads Function ShowDialog(ByVal SelectedItems As String) As Boolean
        m_StartupIDs = SelectedItems.Split(","c)
        Return MyBase.ShowDialog().Value
    End Function

#End Region

#Region "Form"

    ''' <summary>
    ''' Setup order matters: size and position come first, then the per-kind UI, then
    ''' LoadComboItems, Translate and LoadData. Handlers are attached only after the data is loaded,
    ''' and the startup item is selected last.
    ''' </summary>
    Private Sub frmDetails_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        '*** Window creation
        Tools.WindowCustomizer.SetCanMaximize(Me, False)
        Tools.WindowCustomizer.SetCanMinimize(Me, False)
        ' Reads the width saved under this record kind, with the current width as the fallback.
        ' CInt turns the stored string into a whole number.
        Me.Width = CInt(Settings.GetString("WindowSizes", "frmDetails" + m_DataType.ToString + "Width", Me.Width.ToString))
        Me.Height = CInt(Settings.GetString("WindowSizes", "frmDetails" + m_DataType.ToString + "Height", Me.Height.ToString))
        ' Centering runs after Width and Height are restored because GetCenterParent is given this
        ' window as well as MainForm.
        Me.Left = Tools.SystemTools.GetCenterParent(MainForm, Me).X
        Me.Top = Tools.SystemTools.GetCenterParent(MainForm, Me).Y
        ' Restores the first grid column's width for this record kind, with 190 used when nothing
        ' has been saved.
        grdMain.ColumnDefinitions(0).Width = New GridLength(CInt(Settings.GetString("WindowSizes", "frmDetails" + m_DataType.ToString + "Column", "190")))

        ' Closing checks this flag so its save-and-store block runs only once.
        MeIsOpen = True

        ' Runs ModifyForXP when the system is older than Vista or the application is unthemed.
        If Not Tools.SystemTools.RunsOnVista OrElse Not Tools.SystemTools.AppIsThemed Then ModifyForXP()

        ' All tab controls start collapsed, and the Select Case below makes the active one
        ' visible.
        tabCountry.Visibility = Visibility.Collapsed
        tabCity.Visibility = Visibility.Collapsed
        tabPlace.Visibility = Visibility.Collapsed
        tabBuddy.Visibility = Visibility.Collapsed
        tabEquipment.Visibility = Visibility.Collapsed
        tabTrip.Visibility = Visibility.Collapsed

        ' One shared TabItem comes from Resources, and its ListView becomes lstDives. The branch
        ' below adds it to whichever tab control is active.
        tpDives = CType(Me.Resources("tpDives"), TabItem)
        lstDives = CType(tpDives.Content, ListView)

        Select Case m_DataType
            Case eDataType.Country
                Title = lngDLL.LoadText(4500)
                Icon = Tools.SystemTools.GetImageFromResource("Logbook/Images/Country.ico")
                tabCountry.Visibility = Visibility.Visible
                tabCountry.Items.Add(tpDives)
                TableName = "Country"

                tbbImport.Visibility = Visibility.Visible
                tbbImport.GetMenuItem("mnuImpExchange").Visibility = Visibility.Visible
                tbbExport.Visibility = Visibility.Visible
                tbbExport.GetMenuItem("mnuExpExchange").Visibility = Visibility.Visible
                tbbExport.GetMenuItem("mnuExpShare").Visibility = Visibility.Visible

                lnkInfo.Text = lngDLL.LoadText(4568)

                lnkInfo.Tag = Tools.Web.GetRedirectURL(108)
                lnkInfo.Visibility = Visibility.Visible

                tbbSort.Visibility = Visibility.Collapsed

                cmbCtryGmt.ItemsSource = Tools.DataCollections.GetTimeZoneCollection

            Case eDataType.City
                Title = lngDLL.LoadText(4507)
                Icon = Tools.SystemTools.GetImageFromResource("Images/Main/DetailCity16x16.png")
                tabCity.Visibility = Visibility.Visible
                tabCity.Items.Add(tpDives)
                TableName = "City"

                tbbImport.Visibility = Visibility.Visible
                tbbImport.GetMenuItem("mnuImpExchange").Visibility = Visibility.Visible
                tbbExport.Visibility = Visibility.Visible
                tbbExport.GetMenuItem("mnuExpExchange").Visibility = Visibility.Visible
                tbbExport.GetMenuItem("mnuExpShare").Visibility = Visibility.Visible

                tbbSort.Visibility = Visibility.Visible
                CType(tbbSort.Items(0), MenuItem).Header = lngDLL.LoadText(4508, True)
                CType(tbbSort.Items(1), MenuItem).Header = lngDLL.LoadText(4509, True)

                ' Reads the stored sort index for this table. The range check leaves every sort
                ' item unchecked when the stored value is out of range, for example "5" with two
                ' items or a negative value.
                Dim iSort As Integer = Format.ToNumericInt(Settings.GetString("Details", "Sort" + TableName, "0"))
                If iSort >= 0 AndAlso iSort < tbbSort.Items.Count Then CType(tbbSort.Items(iSort), MenuItem).IsChecked = True

            Case eDataType.Place
                Title = lngDLL.LoadText(4516)
                Icon = Tools.SystemTools.GetImageFromResource("Images/Main/DetailPlace16x16.png")
                tabPlace.Visibility = Visibility.Visible
                tabPlace.Items.Add(tpDives)
                TableName = "Place"

                tbbImport.Visibility = Visibility.Visible
                tbbImport.GetMenuItem("mnuImpExchange").Visibility = Visibility.Visible
                tbbImport.GetMenuItem("mnuImpGPS").Visibility = Visibility.Visible
                tbbImport.GetMenuItem("mnuImpGPX").Visibility = Visibility.Visible
                tbbImport.GetMenuItem("mnuImpGoogleEarth").Visibility = Visibility.Visible

                tbbExport.Visibility = Visibility.Visible
                tbbExport.GetMenuItem("mnuExpExchange").Visibility = Visibility.Visible
                tbbExport.GetMenuItem("mnuExpShare").Visibility = Visibility.Visible

                tbbSort.Visibility = Visibility.Collapsed

                clsGoogleEarth = New Export.GoogleEarth
                clsGoogleEarth.ExportFile = AppDataPath + "Divesite.kml"
                clsGoogleEarth.OpenFileAfterExport = True

                ' The coordinate input layout comes from the Logbook settings, and Closing writes
                ' it back for Place.
                LocPanel.SplitFields = Format.ToBoolean(Settings.GetString("Logbook", "LatLonSplit", "0"))
                ' Enum.Parse throws ArgumentException when the stored LatLonStyle text is not a
                ' member name of eInputStyle.
                LocPanel.InputStyle = CType([Enum].Parse(GetType(Controls.LocationPanel.eInputStyle), Settings.GetString("Logbook", "LatLonStyle", "DMS")), Controls.LocationPanel.eInputStyle)

                'A Google Map
                GMap1 = New GMap.NET.WindowsPresentation.GMapControl
                ' The map control is created in code and hosted in the tab before SetupMap runs on
                ' it.
                tpPlace5.Content = GMap1

                SetupMap()

            Case eDataType.Buddy
                Title = lngDLL.LoadText(4525)
                Icon = Tools.SystemTools.GetImageFromResource("Images/Main/DetailBuddy16x16.png")
                tabBuddy.Visibility = Visibility.Visible
                tabBuddy.Items.Add(tpDives)
                TableName = "Buddy"

                tbbImport.Visibility = Visibility.Visible
                tbbImport.GetMenuItem("mnuImpvCard").Visibility = Visibility.Visible
                tbbExport.Visibility = Visibility.Collapsed

                tbbSort.Visibility = Visibility.Visible
                CType(tbbSort.Items(0), MenuItem).Header = lngDLL.LoadText(4529, True)
                CType(tbbSort.Items(1), MenuItem).Header = lngDLL.LoadText(4530, True)

                Dim iSort As Integer = Format.ToNumericInt(Settings.GetString("Details", "Sort" + TableName, "0"))
                If iSort >= 0 AndAlso iSort < tbbSort.Items.Count Then CType(tbbSort.Items(iSort), MenuItem).IsChecked = True

                txtBuddyLastname.Visibility = Visibility.Visible
                cmbBuddyBirthdate.Visibility = Visibility.Visible
                ratShop.Visibility = Visibility.Collapsed
                cmbShopType.Visibility = Visibility.Collapsed

                picBuddyPhoto.Stretch = Stretch.UniformToFill

            Case eDataType.Equipment
                Title = lngDLL.LoadText(4542)
                Icon = Tools.SystemTools.GetImageFromResource("Images/Main/Equipment16x16.png")
                tabEquipment.Visibility = Visibility.Visible
                tabEquipment.Items.Add(tpDives)
                TableName = "Equipment"

                tbbImport.Visibility = Visibility.Collapsed
                tbbExport.Visibility = Visibility.Collapsed

                tbbSort.Visibility = Visibility.Visible
                CType(tbbSort.Items(0), MenuItem).Header = lngDLL.LoadText(4546, True)
                CType(tbbSort.Items(1), MenuItem).Header = lngDLL.LoadText(4581)

                Dim iSort As Integer = Format.ToNumericInt(Settings.GetString("Details", "Sort" + TableName, "0"))
                If iSort >= 0 AndAlso iSort < tbbSort.Items.Count Then CType(tbbSort.Items(iSort), MenuItem).IsChecked = True

                ' CurrencyPositivePattern 0 and 2 put the symbol before the amount, so the symbol
                ' goes in lblEquipPrice3. Patterns 1 and 3 put it after, so it goes in
                ' lblEquipPrice2. Only one of the two labels is visible at a time.
                Dim NFI As System.Globalization.NumberFormatInfo = System.Globalization.CultureInfo.CurrentCulture.NumberFormat
                If NFI.CurrencyPositivePattern = 0 OrElse NFI.CurrencyPositivePattern = 2 Then
                    lblEquipPrice3.Text = NFI.CurrencySymbol
                    lblEquipPrice3.Visibility = Visibility.Visible
                    lblEquipPrice2.Visibility = Visibility.Collapsed
                Else
                    lblEquipPrice2.Text = NFI.CurrencySymbol
                    lblEquipPrice2.Visibility = Visibility.Visible
                    lblEquipPrice3.Visibility = Visibility.Collapsed
                End If

                lblEquipWeight2.Text = Calculations.Units.GetWeightString(UnitLbs)

                ' For equipment, lnkInfo is a disabled black label, and SelectionChanged later
                ' uses it to show the total weight.
                lnkInfo.Foreground = New SolidColorBrush(Colors.Black)
                lnkInfo.IsEnabled = False

                If EquipmentNotification > 0 Then
                    ' The handler is detached while IsChecked is set from code so
                    ' chkEquipRevision_Checked does not run for this startup state. It is attached
                    ' again straight afterwards.
                    RemoveHandler chkEquipRevision.Checked, AddressOf chkEquipRevision_Checked
                    chkEquipRevision.IsChecked = True
                    AddHandler chkEquipRevision.Checked, AddressOf chkEquipRevision_Checked
                    chkEquipRevision.Content = lngDLL.LoadText(4573, EquipmentNotification.ToString)
                End If

            Case eDataType.Shop
                Title = lngDLL.LoadText(4586)
                Icon = Tools.SystemTools.GetImageFromResource("Images/Main/DetailShop16x16.png")
                ' Shop reuses the Buddy tab set. It hides the last name, birthdate and birthdate
                ' label and shows the rating and shop type instead.
                tabBuddy.Visibility = Visibility.Visible
                tabBuddy.Items.Add(tpDives)
                TableName = "Shop"

                tbbImport.Visibility = Visibility.Collapsed
                tbbExport.Visibility = Visibility.Collapsed

                tbbSort.Visibility = Visibility.Visible
                CType(tbbSort.Items(0), MenuItem).Header = lngDLL.LoadText(4508, True)
                CType(tbbSort.Items(1), MenuItem).Header = lngDLL.LoadText(4509, True)

                Dim iSort As Integer = Format.ToNumericInt(Settings.GetString("Details", "Sort" + TableName, "0"))
                If iSort >= 0 AndAlso iSort < tbbSort.Items.Count Then CType(tbbSort.Items(iSort), MenuItem).IsChecked = True

                txtBuddyLastname.Visibility = Visibility.Collapsed
                cmbBuddyBirthdate.Visibility = Visibility.Collapsed
                ratShop.Visibility = Visibility.Visible
                cmbShopType.Visibility = Visibility.Visible
                lblBuddyBirthdate.Visibility = Visibility.Collapsed
                picBuddyPhoto.Stretch = Stretch.Uniform

            Case eDataType.Trip
                Title = lngDLL.LoadText(4587)
                Icon = Tools.SystemTools.GetImageFromResource("Logbook/Images/Trip.ico")
                tabTrip.Visibility = Visibility.Visible
                tabTrip.Items.Add(tpDives)
                TableName = "Trip"

                tbbImport.Visibility = Visibility.Collapsed
                tbbExport.Visibility = Visibility.Collapsed

                tbbSort.Visibility = Visibility.Visible
                CType(tbbSort.Items(0), MenuItem).Header = lngDLL.LoadText(13043)
                CType(tbbSort.Items(1), MenuItem).Header = lngDLL.LoadText(13042)

                Dim iSort As Integer = Format.ToNumericInt(Settings.GetString("Details", "Sort" + TableName, "0"))
                If iSort >= 0 AndAlso iSort < tbbSort.Items.Count Then CType(tbbSort.Items(iSort), MenuItem).IsChecked = True

                ' Only the Trip kind shows the button for adding dives to a trip.
                tbbTripAddDives.Visibility = Visibility.Visible

            Case eDataType.Fish
                Title = lngDLL.LoadText(4594)
                Icon = Tools.SystemTools.GetImageFromResource("Images/Main/DetailFish16x16.png")
                tabFish.Visibility = Visibility.Visible
                tabFish.Items.Add(tpDives)
                TableName = "Fish"

                tbbImport.Visibility = Visibility.Visible
                tbbImport.GetMenuItem("mnuImpExchange").Visibility = Visibility.Visible
                tbbImport.GetMenuItem("mnuImpEOL").Visibility = Visibility.Visible
                tbbExport.Visibility = Visibility.Visible
                tbbExport.GetMenuItem("mnuExpExchange").Visibility = Visibility.Visible
                tbbExport.GetMenuItem("mnuExpShare").Visibility = Visibility.Visible

                tbbSort.Visibility = Visibility.Visible
                CType(tbbSort.Items(0), MenuItem).Header = lngDLL.LoadText(4595)
                CType(tbbSort.Items(1), MenuItem).Header = lngDLL.LoadText(4596)

                Dim iSort As Integer = Format.ToNumericInt(Settings.GetString("Details", "Sort" + TableName, "0"))
                If iSort >= 0 AndAlso iSort < tbbSort.Items.Count Then CType(tbbSort.Items(iSort), MenuItem).IsChecked = True

        End Select

        LoadComboItems()
        Translate()
        LoadData()

        AddHandlers()

        ' Only a single startup ID is selected here; m_StartupIDs is not used in this handler.
        If m_StartupID <> -1 Then SelectItem(m_StartupID)

        lstData.Focus()
    End Sub

    ''' <summary>
    ''' Handled in Preview so it runs before the list's own key handling. With checkboxes on and
    ''' focus in the list, Space flips the check of every selected item, not just the focused one.
    ''' </summary>
    Private Sub frmDetails_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        If lstData.IsKeyboardFocusWithin AndAlso e.Key = Key.Space AndAlso ShowCheckboxes AndAlso lstData.SelectedItem IsNot Nothing Then
            For Each Itm As Controls.CheckedListViewItem In lstData.SelectedItems
                Itm.IsChecked = Not Itm.IsChecked
            Next
        End If
    End Sub

    ''' <summary>
    ''' Modifiers must equal Control exactly, so Ctrl+Shift+S does not save. Delete acts only while
    ''' focus is inside the list, so pressing Delete in an edit box never removes a record.
    ''' </summary>
    Private Overloads Sub frmDetails_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp
        If e.Key = Key.S AndAlso Keyboard.Modifiers = ModifierKeys.Control Then SaveData()
        If e.Key = Key.N AndAlso Keyboard.Modifiers = ModifierKeys.Control Then AddItem()
        If (e.Key = Key.F AndAlso Keyboard.Modifiers = ModifierKeys.Control) OrElse e.Key = Key.F3 Then txtSearch.Focus()
        If lstData.IsKeyboardFocusWithin AndAlso e.Key = Key.Delete Then DeleteItem()
        If e.Key = Key.F5 Then RefreshData()
    End Sub

    ''' <summary>
    ''' The MeIsOpen guard makes the prompt and the settings writes run once even if Closing fires
    ''' again. PromptToSave runs before the sizes are stored.
    ''' </summary>
    Private Sub frmDetails_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If MeIsOpen Then
            MeIsOpen = False

            PromptToSave()

            Settings.SaveString("WindowSizes", "frmDetails" + m_DataType.ToString + "Width", Me.Width.ToString)
            Settings.SaveString("WindowSizes", "frmDetails" + m_DataType.ToString + "Height", Me.Height.ToString)
            ' Stores the GridLength Value of the first column, which Loaded reads back as the
            ' pixel width of that column.
            Settings.SaveString("WindowSizes", "frmDetails" + m_DataType.ToString + "Column", CStr(grdMain.ColumnDefinitions(0).Width.Value))

            MainForm.Focus()

            Select Case m_DataType
                Case eDataType.Place
                    Settings.SaveString("Logbook", "LatLonSplit", Format.ToBooleanString(LocPanel.SplitFields, "1", "0"))
                    Settings.SaveString("Logbook", "LatLonStyle", LocPanel.InputStyle.ToString)
                    ' Runs only for Place, the only kind that creates GMap1. Tile caching is
                    ' cancelled before Dispose, and the field is cleared afterwards.
                    GMap1.Manager.CancelTileCaching()
                    GMap1.Dispose()
                    GMap1 = Nothing
            End Select
        End If
    End Sub

#End Region

#Region "Data"

    ''' <summary>
    ''' Keeps the new WHERE clause and reloads. The search text is passed only when the box shows
    ''' real text rather than its hint. The resulting item count is then reported back to the filter
    ''' dialog.
    ''' </summary>
    Private Sub FilterDlg_FilterChanged(WhereSQL As String) Handles FilterDlg.FilterChanged
        WhereString = WhereSQL
        If txtSearch.Text <> txtSearch.TextHint Then
            LoadData(txtSearch.Text)
        Else
            LoadData()
        End If
        FilterDlg.Results = lstData.Items.Count
    End Sub

#End Region

    Private Sub lstData_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstData.SelectionChanged
        ' Runs before CurrentID is replaced, so PromptToSave still sees the ID of the record that
        ' was shown until now.
        PromptToSave()

        If lstData.SelectedItem IsNot Nothing Then
            Dim SelectedItem As Controls.CheckedListViewItem = CType(lstData.SelectedItem, Controls.CheckedListViewItem)
            panContent.Header = SelectedItem.Text
            ' When the Tag is not numeric, only the header changes, and CurrentID and the shown
            ' data stay as they were.
            If IsNumeric(SelectedItem.Tag) Then
                CurrentID = CInt(SelectedItem.Tag)
                ShowData(CurrentID)
            End If
        End If

        ' For equipment, sums the Weight of every selected item with one query per item, converts
        ' the total to pounds when UnitLbs is set, and rounds it to 3 decimals. For example, 1.2
        ' and 0.85 show as 2.05. With nothing selected, the label is collapsed.
        If m_DataType = eDataType.Equipment AndAlso lstData.SelectedItems.Count > 0 Then
            Dim dWeight As Double = 0
            For Each Itm As Controls.CheckedListViewItem In lstData.SelectedItems
                If IsNumeric(Itm.Tag) Then dWeight += Format.ToNumericDbl(LogDB.SQLScalar("SELECT First(Weight) FROM Equipment WHERE ID=" + Itm.Tag.ToString, -1))
            Next

            If UnitLbs Then dWeight = Calculations.Units.ToLbs(CSng(dWeight))
            lnkInfo.Text = String.Format("{0} {1} {2}", lngDLL.LoadText(1408), Math.Round(dWeight, 3), Calculations.Units.GetWeightString(UnitLbs))
            lnkInfo.Visibility = Visibility.Visible
        Else
            lnkInfo.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the column widths whenever the list is resized.
    ''' </summary>
    Private Sub lstData_SizeChanged(sender As System.Object, e As System.Windows.SizeChangedEventArgs) Handles lstData.SizeChanged
        UpdateColumnWidth()
    End Sub

End Class
End Namespace
