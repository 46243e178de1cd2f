' Drives a print window where the user picks one of eleven report kinds from a navigation list,
' chooses a layout file for it, and then previews, prints, exports or designs it. Selecting an
' entry points SelectedPrintClass at one of four printing objects, clears its filter and loads its
' data. The detail object is reused with a different data kind for several entries. The logbook
' and detail objects raise DataAvailable or NoDataAvailable to enable or disable the toolbar. Each
' toolbar action first copies the form's options into the selected object through PrintOptions.
' Layout paths live in ReportFiles, in step with the list order, and are read from settings on
' load and written back on close.
Imports System.Windows.Input
Imports Alrevo

Namespace Alrevo
Class frmPrint

#Region "Variables"

    ''' <summary>
    ''' Declared WithEvents, so every instance assigned here has its FilterChanged event routed to
    ''' FilterDlg_FilterChanged.
    ''' </summary>
    Private WithEvents FilterDlg As frmFilter

    ''' <summary>
    ''' Set in Loaded and cleared by the first Closing pass, so the settings are saved only once per
    ''' open.
    ''' </summary>
    Private MeIsOpen As Boolean
    ''' <summary>
    ''' Each report kind keeps its own printing object for the life of the window;
    ''' SelectedPrintClass only points at one of them.
    ''' </summary>
    Private clsPrintLogbook As New Printing.ListLabelLogbook
    Private clsPrintDetail As New Printing.ListLabelDetail
    Private clsPrintUser As New Printing.ListLabelUser
    Private clsPrintStats As New Printing.ListLabelStatistics
    ''' <summary>
    ''' Supplies FirstDive and LastDive for the range boxes once GenerateFirstLast has run.
    ''' </summary>
    Private clsStats As New Statistics.General

    ''' <summary>
    ''' Target of every toolbar action and filter change; it stays Nothing until the first list
    ''' selection.
    ''' </summary>
    Private SelectedPrintClass As Printing.IListLabel

    ''' <summary>
    ''' Layout file path per list entry; index i matches the i-th item added in LoadMenu and Case i
    ''' in lstNav_SelectionChanged, so the three must stay in the same order.
    ''' </summary>
    Private ReportFiles() As String
    ''' <summary>
    ''' Filter table for the selected entry; it is empty for User and Statistics, which leaves an
    ''' open filter window on its previous table.
    ''' </summary>
    Private TableName As String
    Private m_SelectedIndex As Integer = 0

#End Region

    ''' <summary>
    ''' Initial entry to select; it only takes effect in Loaded, so set it before the window is
    ''' shown.
    ''' </summary>
    Public Property SelectedIndex() As Integer
        Get
            Return m_SelectedIndex
        End Get
        Set(ByVal value As Integer)
            m_SelectedIndex = value
        End Set
    End Property

#Region "Events"

    Private Sub frmPrint_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        MeIsOpen = True

        ' Must run before the range boxes below read FirstDive and LastDive.
        clsStats.GenerateFirstLast()

        ' Only the logbook and detail objects report data availability; for User and Statistics
        ' the toolbar keeps the enabled state set in SelectionChanged.
        AddHandler clsPrintLogbook.NoDataAvailable, AddressOf NoDataAvailable
        AddHandler clsPrintDetail.NoDataAvailable, AddressOf NoDataAvailable

        AddHandler clsPrintLogbook.DataAvailable, AddressOf DataAvailable
        AddHandler clsPrintDetail.DataAvailable, AddressOf DataAvailable

        ' LoadMenu must run before LoadLastReports, whose array size comes from the item count;
        ' both must precede the SelectedIndex assignment below, which raises SelectionChanged and
        ' reads ReportFiles.
        LoadMenu()
        LoadLastReports()
        Translate()

        ' Both boxes span first to last dive and start at the widest range, e.g. first 1 and last
        ' 250 gives From 1 and To 250.
        txtFrom.Minimum = clsStats.FirstDive
        txtFrom.Maximum = clsStats.LastDive
        txtFrom.Value = clsStats.FirstDive
        txtTo.Minimum = clsStats.FirstDive
        txtTo.Maximum = clsStats.LastDive
        txtTo.Value = clsStats.LastDive

        ' The stored flags default to "1", so on first use compatibility, reverse order and duplex
        ' start checked; duplex is then unchecked by SetLinkLabel if the layout does not allow it.
        tbbTools.GetMenuItem("mnuCompatibility").IsChecked = Converter.Format.ToBoolean(Settings.GetString("Reports", "CompatibilityDL40", "1"))
        chkReverse.IsChecked = Converter.Format.ToBoolean(Settings.GetString("Reports", "ReverseOrder", "1"))
        chkDuplex.IsChecked = Converter.Format.ToBoolean(Settings.GetString("Reports", "Duplex", "1"))

        ' Raises SelectionChanged, which picks the printing object and loads data for the initial
        ' page.
        lstNav.SelectedIndex = m_SelectedIndex
    End Sub

    Private Sub frmPrint_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        ' Escape closes the window, which runs the Closing handler and its saves.
        If e.Key = Key.Escape Then Me.Close()
    End Sub

    Private Sub frmPrint_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Guards against a second Closing pass saving the settings again.
        If MeIsOpen Then
            MeIsOpen = False
            SaveLastReports()

            ' Options are stored as 1 or 0 strings, the same form Loaded reads back.
            Settings.SaveString("Reports", "CompatibilityDL40", Converter.Format.ToBooleanInt(tbbTools.GetMenuItem("mnuCompatibility").IsChecked).ToString)
            Settings.SaveString("Reports", "ReverseOrder", Converter.Format.ToBooleanInt(chkReverse.IsChecked).ToString)
            Settings.SaveString("Reports", "Duplex", Converter.Format.ToBooleanInt(chkDuplex.IsChecked).ToString)

            '// Clear cache to release the locks, when the GC clean up :) //
            Common.ClearCache()
            Common.MainForm.Focus()
        End If
    End Sub

#End Region

#Region "Routines"

    Private Sub LoadLastReports()
        Dim DefaultPath As String = Common.AppReportPath
        ' Sized to the number of navigation entries, 11 after LoadMenu, giving indices 0 to 10.
        ReDim ReportFiles(lstNav.Items.Count - 1)

        ' Each entry falls back to a default layout in the application report folder when no
        ' setting exists.
        ReportFiles(0) = Settings.GetString("Reports", "Logbook", DefaultPath & "Logbook.crd")
        ReportFiles(1) = Settings.GetString("Reports", "DetailCountry", DefaultPath & "Country.lst")
        ReportFiles(2) = Settings.GetString("Reports", "DetailCity", DefaultPath & "CityIsland.lst")
        ReportFiles(3) = Settings.GetString("Reports", "DetailPlace", DefaultPath & "Place.lst")
        ReportFiles(4) = Settings.GetString("Reports", "DetailBuddy", DefaultPath & "Buddy.lst")
        ReportFiles(5) = Settings.GetString("Reports", "User", DefaultPath & "User.lst")
        ReportFiles(6) = Settings.GetString("Reports", "Equipment", DefaultPath & "Equipment.lst")
        ReportFiles(7) = Settings.GetString("Reports", "Statistics", DefaultPath & "Statistics.crd")
        ReportFiles(8) = Settings.GetString("Reports", "DetailShop", DefaultPath & "Shop.lst")
        ReportFiles(9) = Settings.GetString("Reports", "DetailTrip", DefaultPath & "Trip.lst")
        ReportFiles(10) = Settings.GetString("Reports", "DetailFish", DefaultPath & "Fish.crd")

        ' A stored statistics layout ending in Statistics.lst is switched to the .crd file of the
        ' same name, e.g. ...\Statistics.lst becomes ...\Statistics.crd; any other name is kept.
        If ReportFiles(7).EndsWith("Statistics.lst") Then
            ReportFiles(7) = System.IO.Path.ChangeExtension(ReportFiles(7), "crd")
        End If
    End Sub

    ''' <summary>
    ''' Writes the paths back under the same keys and indices that LoadLastReports reads, including
    ''' any chosen through Open or New.
    ''' </summary>
    Private Sub SaveLastReports()
        Settings.SaveString("Reports", "Logbook", ReportFiles(0))
        Settings.SaveString("Reports", "DetailCountry", ReportFiles(1))
        Settings.SaveString("Reports", "DetailCity", ReportFiles(2))
        Settings.SaveString("Reports", "DetailPlace", ReportFiles(3))
        Settings.SaveString("Reports", "DetailBuddy", ReportFiles(4))
        Settings.SaveString("Reports", "User", ReportFiles(5))
        Settings.SaveString("Reports", "Equipment", ReportFiles(6))
        Settings.SaveString("Reports", "Statistics", ReportFiles(7))
        Settings.SaveString("Reports", "DetailShop", ReportFiles(8))
        Settings.SaveString("Reports", "DetailTrip", ReportFiles(9))
        Settings.SaveString("Reports", "DetailFish", ReportFiles(10))
    End Sub

    Private Sub LoadMenu()
        ' If an entry was selected, clearing the list raises SelectionChanged with index -1, which
        ' the handler ignores.
        lstNav.Items.Clear()
        lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Images/Main/Logbook16x16.png"), Common.lngDLL.LoadText(15012)))
        lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Images/Main/DetailCountry16x16.png"), Common.lngDLL.LoadText(4500)))
        lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Images/Main/DetailCity16x16.png"), Common.lngDLL.LoadText(4507)))
        lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Images/Main/DetailPlace16x16.png"), Common.lngDLL.LoadText(4516)))
        lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Images/Main/DetailBuddy16x16.png"), Common.lngDLL.LoadText(4525)))
        lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Images/Main/User16x16.png"), Common.lngDLL.LoadText(13000)))
        lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Images/Main/Equipment16x16.png"), Common.lngDLL.LoadText(4542)))
        lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Images/Main/Statistics16x16.png"), Common.lngDLL.LoadText(2004)))
        lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Images/Main/DetailShop16x16.png"), Common.lngDLL.LoadText(4586)))
        lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Images/Main/DetailTrip16x16.png"), Common.lngDLL.LoadText(4587)))
        lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Images/Main/DetailFish16x16.png"), Common.lngDLL.LoadText(4594)))
    End Sub

    Private Sub Translate()
        With Common.lngDLL
            Me.Title = .LoadText(15000)
            tbbPreview.Text = .LoadText(15002)
            tbbPrint.Text = .LoadText(15003)
            tbbDesigner.Text = .LoadText(15004)
            tbbExport.Text = .LoadText(15005)
            tbbOpen.ToolTip = .LoadText(15011, True)
            tbbNewList.ToolTip = .LoadText(15006)
            tbbNewDetail.ToolTip = .LoadText(15007)

            tbbFilter.ToolTip = .LoadText(21121, True)

            lblFrom.Text = .LoadText(15009)
            lblTo.Text = .LoadText(15010)
            lblNoData.Text = .LoadText(15015)

            lnkReport.Text = .LoadText(2142)
            chkReverse.Content = .LoadText(13260)
            ' This caption is fixed text rather than a language text.
            chkDuplex.Content = "Duplex"
        End With
    End Sub

    ''' <summary>
    ''' Enables every report action and hides the no-data notice; NoDataAvailable below is its exact
    ''' reverse.
    ''' </summary>
    Private Sub DataAvailable()
        tbbPreview.IsEnabled = True
        tbbPrint.IsEnabled = True
        tbbExport.IsEnabled = True
        tbbDesigner.IsEnabled = True
        tbbNewDetail.IsEnabled = True
        tbbNewList.IsEnabled = True
        lblNoData.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub NoDataAvailable()
        tbbPreview.IsEnabled = False
        tbbPrint.IsEnabled = False
        tbbExport.IsEnabled = False
        tbbDesigner.IsEnabled = False
        tbbNewDetail.IsEnabled = False
        tbbNewList.IsEnabled = False
        lblNoData.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Copies the form's current options into the selected printing object; every toolbar action
    ''' calls it first, outside its Try block.
    ''' </summary>
    Private Sub PrintOptions()
        ' Logbook only
        clsPrintLogbook.StartNumber = txtFrom.Value.Value
        clsPrintLogbook.EndNumber = txtTo.Value.Value
        clsPrintLogbook.Duplex = chkDuplex.IsChecked.Value

        clsPrintLogbook.Owner = Me

        ' The layout path comes from lnkReport.Tag, which SetLinkLabel and the Open and New
        ' handlers keep in step with ReportFiles.
        SelectedPrintClass.CompatibilityDL40 = tbbTools.GetMenuItem("mnuCompatibility").IsChecked
        SelectedPrintClass.ReportFile = CStr(lnkReport.Tag)
        SelectedPrintClass.ReverseOrder = chkReverse.IsChecked.Value

        ' Stores the upper bound of the range as the last printed dive, whichever report is run.
        Settings.SaveString("Reports", "LastPrintedDive", txtTo.Value.ToString)
    End Sub

    ''' <summary>
    ''' Shows the chosen layout path on the link and keeps it in Tag for PrintOptions and the Open
    ''' dialog.
    ''' </summary>
    Private Sub SetLinkLabel(ByVal ReportFile As String)
        lnkReport.Tag = ReportFile
        lnkReport.Text = ReportFile
        lnkReport.ToolTip = Common.lngDLL.LoadText(15011) & ControlChars.CrLf & ReportFile

        ' Only logbook has the Duplex option
        chkDuplex.IsEnabled = clsPrintLogbook.DuplexAvailble(ReportFile)
        ' A duplex option that is unavailable is also unchecked, so PrintOptions never passes
        ' Duplex True for a layout that does not offer it.
        If Not chkDuplex.IsEnabled Then chkDuplex.IsChecked = False
    End Sub

#End Region

#Region "List Events"

    Private Sub lstNav_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstNav.SelectionChanged

        ' Nothing is selected, so the current page stays as it is
        If lstNav.SelectedIndex < 0 Then Exit Sub

        ' Hides the logbook-only range and duplex controls and resets the toolbar to enabled; the
        ' Select Case shows those controls again only for the logbook.
        lblFrom.Visibility = Windows.Visibility.Collapsed
        lblTo.Visibility = Windows.Visibility.Collapsed
        txtFrom.Visibility = Windows.Visibility.Collapsed
        txtTo.Visibility = Windows.Visibility.Collapsed
        chkDuplex.Visibility = Windows.Visibility.Collapsed
        lblNoData.Visibility = Windows.Visibility.Collapsed
        DataAvailable()

        ' The detail object serves eight entries, so its DetailedData must be set here before
        ' LoadData reads it.
        Select Case lstNav.SelectedIndex
            Case 0 ' Logbook
                SelectedPrintClass = clsPrintLogbook
                lblFrom.Visibility = Windows.Visibility.Visible
                lblTo.Visibility = Windows.Visibility.Visible
                txtFrom.Visibility = Windows.Visibility.Visible
                txtTo.Visibility = Windows.Visibility.Visible
                chkDuplex.Visibility = Windows.Visibility.Visible
                TableName = "Logbook"
            Case 1 ' Country
                clsPrintDetail.DetailedData = Printing.ListLabelDetail.eDetailedData.Country
                SelectedPrintClass = clsPrintDetail
                TableName = "Country"
            Case 2 ' City / Island
                clsPrintDetail.DetailedData = Printing.ListLabelDetail.eDetailedData.City
                SelectedPrintClass = clsPrintDetail
                TableName = "City"
            Case 3 ' Place / Site
                clsPrintDetail.DetailedData = Printing.ListLabelDetail.eDetailedData.Place
                SelectedPrintClass = clsPrintDetail
                TableName = "Place"
            Case 4 ' Buddy
                clsPrintDetail.DetailedData = Printing.ListLabelDetail.eDetailedData.Buddy
                SelectedPrintClass = clsPrintDetail
                TableName = "Buddy"
            Case 5 ' User
                SelectedPrintClass = clsPrintUser
                TableName = ""
            Case 6 ' Equipment
                clsPrintDetail.DetailedData = Printing.ListLabelDetail.eDetailedData.Equipment
                SelectedPrintClass = clsPrintDetail
                TableName = "Equipment"
            Case 7 ' Statistics
                SelectedPrintClass = clsPrintStats
                TableName = ""
            Case 8 ' Shop
                clsPrintDetail.DetailedData = Printing.ListLabelDetail.eDetailedData.Shop
                SelectedPrintClass = clsPrintDetail
                TableName = "Shop"
            Case 9 ' Trip
                clsPrintDetail.DetailedData = Printing.ListLabelDetail.eDetailedData.Trip
                SelectedPrintClass = clsPrintDetail
                TableName = "Trip"
            Case 10 ' Fish
                clsPrintDetail.DetailedData = Printing.ListLabelDetail.eDetailedData.Fish
                SelectedPrintClass = clsPrintDetail
                TableName = "Fish"
        End Select

        ' Clears any filter left from the previous entry, which may belong to another table.
        SelectedPrintClass.WhereSQL = ""

        ' Set the new field structures
        If Tools.SystemTools.FormIsOpen(FilterDlg) AndAlso TableName <> "" Then
            FilterDlg.SetTable(TableName, False)
        End If

        ' ReportFiles is indexed by the same selected position used in the Select Case.
        SetLinkLabel(ReportFiles(lstNav.SelectedIndex))
        panContent.Header = CType(lstNav.SelectedItem, Controls.NavListBoxItem).Label
        ' Loaded last, so a NoDataAvailable raised here overrides the DataAvailable reset above.
        SelectedPrintClass.LoadData()
    End Sub

    Private Sub FilterDlg_FilterChanged(ByVal WhereSQL As String) Handles FilterDlg.FilterChanged
        ' Only stores the WHERE text on the selected object; no data is reloaded here.
        SelectedPrintClass.WhereSQL = WhereSQL
    End Sub

#End Region

#Region "Toolbar Events"

    ''' <summary>
    ''' Each specific engine error shows its own language text as a warning, a user abort is silent,
    ''' and anything else shows its message. The specific catches must stay above the general one.
    ''' </summary>
    Private Sub tbbPreview_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles tbbPreview.Click
        PrintOptions()
        Try
            SelectedPrintClass.PrintPreview()
        Catch exp As combit.ListLabel15.LL_No_Printer_Exception
            Windows.MessageBox.Show(Common.lngDLL.LoadText(15001), "Printing", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Warning)
        Catch exp As combit.ListLabel15.LL_CfgNotFound_Exception
            Windows.MessageBox.Show(Common.lngDLL.LoadText(15019), "Printing", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Warning)
        Catch exp As combit.ListLabel15.LL_Expression_Exception
            Windows.MessageBox.Show(Common.lngDLL.LoadText(15020), "Printing", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Warning)
        Catch exp As combit.ListLabel15.LL_User_Aborted_Exception
            ' Do nothing
        Catch exp As Exception
            Windows.MessageBox.Show(exp.Message, "Printing", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same option copy and error handling as preview, but sends the report to the printer.
    ''' </summary>
    Private Sub tbbPrint_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles tbbPrint.Click
        PrintOptions()
        Try
            SelectedPrintClass.Print()
        Catch exp As combit.ListLabel15.LL_No_Printer_Exception
            Windows.MessageBox.Show(Common.lngDLL.LoadText(15001), "Printing", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Warning)
        Catch exp As combit.ListLabel15.LL_CfgNotFound_Exception
            Windows.MessageBox.Show(Common.lngDLL.LoadText(15019), "Printing", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Warning)
        Catch exp As combit.ListLabel15.LL_Expression_Exception
            Windows.MessageBox.Show(Common.lngDLL.LoadText(15020), "Printing", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Warning)
        Catch exp As combit.ListLabel15.LL_User_Aborted_Exception
            ' Do nothing
        Catch exp As Exception
            Windows.MessageBox.Show(exp.Message, "Printing", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same option copy and error handling as preview, but runs the export.
    ''' </summary>
    Private Sub tbbExport_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles tbbExport.Click
        PrintOptions()
        Try
            SelectedPrintClass.Export()
        Catch exp As combit.ListLabel15.LL_No_Printer_Exception
            Windows.MessageBox.Show(Common.lngDLL.LoadText(15001), "Printing", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Warning)
        Catch exp As combit.ListLabel15.LL_CfgNotFound_Exception
            Windows.MessageBox.Show(Common.lngDLL.LoadText(15019), "Printing", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Warning)
        Catch exp As combit.ListLabel15.LL_Expression_Exception
            Windows.MessageBox.Show(Common.lngDLL.LoadText(15020), "Printing", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Warning)
        Catch exp As combit.ListLabel15.LL_User_Aborted_Exception
            ' Do nothing
        Catch exp As Exception
            Windows.MessageBox.Show(exp.Message, "Printing", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Has no Try, so errors from the designer are not turned into messages as in the other
    ''' actions.
    ''' </summary>
    Private Sub tbbDesigner_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles tbbDesigner.Click
        PrintOptions()
        SelectedPrintClass.Design()
    End Sub

    Private Sub tbbOpen_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles tbbOpen.Click
        Dim dlg As New Microsoft.Win32.OpenFileDialog
        Dim InitalDirectory As String

        ' GetDirectoryName can throw for an empty or malformed path. A failure falls back to an
        ' empty folder, which the Exists test below sends to the application report path.
        Try
            InitalDirectory = System.IO.Path.GetDirectoryName(CStr(lnkReport.Tag))
        Catch exp As Exception
            InitalDirectory = ""
        End Try

        If System.IO.Directory.Exists(InitalDirectory) Then
            dlg.InitialDirectory = System.IO.Path.GetDirectoryName(CStr(lnkReport.Tag))
        Else
            dlg.InitialDirectory = Common.AppReportPath
        End If

        ' Preselects the current layout's file name in the dialog.
        dlg.FileName = System.IO.Path.GetFileName(CStr(lnkReport.Tag))
        dlg.Filter = "Reports (*.lst;*.crd)|*.lst;*.crd"

        ' ShowDialog returns a nullable Boolean; only True stores the new path, which is then
        ' saved on close.
        If dlg.ShowDialog Then
            SetLinkLabel(dlg.FileName)
            ReportFiles(lstNav.SelectedIndex) = dlg.FileName
        End If
    End Sub

    ''' <summary>
    ''' Handles both New buttons; the sender's name picks a .lst list layout or a .crd detailed
    ''' layout.
    ''' </summary>
    Private Sub tbbNewReport_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles tbbNewList.Click, tbbNewDetail.Click
        Dim dlg As New Microsoft.Win32.SaveFileDialog

        ' Starts in the Reports folder under the application directory, not the configured report
        ' path used by Open.
        dlg.InitialDirectory = My.Application.Info.DirectoryPath & "\Reports"
        dlg.FileName = "NewReport"

        If CType(sender, Controls.ToolbarButton).Name = "tbbNewList" Then
            dlg.Filter = "List Report (*.lst)|*.lst"
        Else
            dlg.Filter = "Detailed Report (*.crd)|*.crd"
        End If

        If dlg.ShowDialog Then
            SetLinkLabel(dlg.FileName)
            ReportFiles(lstNav.SelectedIndex) = dlg.FileName
            ' Opens the designer on the new file, because PrintOptions now reads the updated Tag.
            tbbDesigner.PerformClick()
        End If
    End Sub


#End Region

    Private Sub tbbFilter_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles tbbFilter.Click
        ' Reuses an open filter window. A new one starts on the current TableName and, being
        ' WithEvents, is wired to FilterChanged when assigned.
        If Not Tools.SystemTools.FormIsOpen(FilterDlg) Then
            FilterDlg = New frmFilter(TableName)
            FilterDlg.Owner = Me
            Logbook.Filter.SetWindowPosition(Me, FilterDlg)
            FilterDlg.Show()
        End If
    End Sub

    Private Sub tbbTools_MenuItemClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles tbbTools.MenuItemClick
        ' Menu items are told apart by their Tag text.
        Select Case DirectCast(sender, Windows.Controls.MenuItem).Tag.ToString
            Case "mnuDownload"
                ' German gets one redirect link and every other language gets another.
                If Common.lngDLL.SelectedLanguage = Alrevo.Language.eLanguages.German Then
                    Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(100))
                Else
                    Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(101))
                End If
            Case "mnuCompatibility"
                ' Applied at once to the logbook object only; whichever object is selected also
                ' receives the flag in PrintOptions.
                clsPrintLogbook.CompatibilityDL40 = tbbTools.GetMenuItem("mnuCompatibility").IsChecked
            Case "mnuVersion"
                ' Shows the engine version reported by the logbook object.
                Windows.MessageBox.Show(String.Format("Report-/Print engine List & Label ® Version {0}: Copyright combit® GmbH 1991-2011", clsPrintLogbook.GetVersion), "Combit List & Label", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information)
        End Select
    End Sub

    Private Sub lnkReport_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles lnkReport.Click
        ' Clicking the path link behaves exactly like the Open button.
        tbbOpen.PerformClick()
    End Sub

End Class

End Namespace
