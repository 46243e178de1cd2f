' Drives the ribbon of the logbook window: dive-list navigation, new dives, templates, searching,
' filtering, time-zone shifts and the application menu. Ribbon buttons and edit boxes call the
' Navigate*, NewDive, RefreshData and search handlers, and all of these act on lstDives and its
' selection. Many actions go through MainForm, which owns the open logbook, the import and details
' sources and the other windows. Actions that reload or rewrite dives call PromptToSave first so
' pending form edits are handled before the list is rebuilt. Bulk writes call
' Tools.Backup.QuickBackup before changing any rows.
Imports Alrevo.Logbook
Imports Alrevo.Controls
Imports Alrevo.Internet
Imports Alrevo.MainModule
Imports System.IO
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Gauges
Imports DevExpress.Xpf.ProgressBar
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Ribbon
Imports System.Printing
Imports DevExpress.Xpf.Charts
Imports DevExpress.XtraCharts
Imports GMap.NET.WindowsPresentation
Imports GMap.NET
Imports Alrevo.Tools.Graphic.Geometry
Imports DevExpress.Xpf.Editors.Settings
Imports Alrevo.My

Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

#Region "Declarations"

#End Region

#Region "Database related Methods"
#Region "Explicit Methods"
    ''' <summary>
    ''' Applies the chosen template to every selected dive after three checks, in this order:
    ''' templates exist, one is chosen, and dives are selected. Each failed check shows its own
    ''' message and stops.
    ''' </summary>
    Private Sub ApplyDiveTemplate()
        Dim strTemplateName As String
        Dim strMessage As String
        Dim objListItem As System.Windows.Controls.ListViewItem

        If clsTemplates.GetTemplates.Count = 0 Then
            MessageBox.Show(lngDLL.LoadText(18204), lngDLL.LoadText(18203), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        strTemplateName = Converter.Format.ToNormalString(cmbTemplates.EditValue)
        If strTemplateName = "" Then
            MessageBox.Show(lngDLL.LoadText(18205), lngDLL.LoadText(18203), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        If lstDives.SelectedItems.Count = 0 Then
            MessageBox.Show(lngDLL.LoadText(18098), lngDLL.LoadText(18203), MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Exit Sub
        End If
        ' The template is loaded before the confirmation text is built, because FieldCount and
        ' Description come from the loaded template.
        clsTemplates.LoadTemplate(strTemplateName)

        strMessage = lngDLL.LoadText(18206, strTemplateName) & vbNewLine & vbNewLine
        strMessage = strMessage & lngDLL.LoadText(18207) & " " & lstDives.SelectedItems.Count.ToString & vbNewLine
        strMessage = strMessage & lngDLL.LoadText(18208) & " " & clsTemplates.FieldCount.ToString & vbNewLine & vbNewLine
        strMessage = strMessage & clsTemplates.Description
        If MessageBox.Show(strMessage, lngDLL.LoadText(18203), MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
            ' A backup is taken once, before any dive is changed. The dive ID comes from each list
            ' item's Tag. RefreshData(True) then reloads the list and keeps the current selection.
            Tools.Backup.QuickBackup()
            For Each objListItem In lstDives.SelectedItems
                clsTemplates.ApplyTemplate(CInt(objListItem.Tag))
            Next
            RefreshData(True)
        End If
    End Sub

    ''' <summary>
    ''' Adds an unsaved placeholder row to the list and enables the form for input. The row becomes
    ''' a real dive only when it is saved.
    ''' </summary>
    Public Sub NewDive()
        Dim intCount As Integer
        Dim objListItem As CheckedListViewItem

        ' Stops at once for unregistered copies. Otherwise pending edits on the current dive are
        ' offered for saving before the form is reused.
        If CancelUnregistered() = True Then Exit Sub
        PromptToSave()

        'Erstellen und Positionieren des Listeneintrags
        LoadDive()
        ' The item is labelled with the dive number that LoadDive left in txtNumber.
        objListItem = New CheckedListViewItem(txtNumber.Text)

        objListItem.Icon = Tools.SystemTools.GetImageFromResource("/Controls/Images/ListNew.png")
        'Neue Listeneinträge sollen auch neue Tauchgänge sein
        objListItem.Tag = -1

        'Leere Felder auffüllen
        For intCount = 1 To grdDives.Columns.Count - 1
            ' Adds one blank sub-item per grid column after the first, so the new row has as many
            ' cells as the columns show.
            objListItem.SubItems.Add("")
        Next
        ' The row is placed where the current sort order would put the newest dive: at the top for
        ' descending order, at the bottom for ascending order. It is then selected.
        If ListDesc = True Then
            CType(lstDives.ItemsSource, System.Collections.ObjectModel.ObservableCollection(Of CheckedListViewItem)).Insert(0, objListItem)
            'Listeneintrag markieren
            NavigateFirst()
        Else
            CType(lstDives.ItemsSource, System.Collections.ObjectModel.ObservableCollection(Of CheckedListViewItem)).Add(objListItem)
            'Listeneintrag markieren
            NavigateLast()
        End If
        'Formular aktivieren
        LayoutCtrl.IsEnabled = True
        'Tauchgang als neu registrieren
        DataChanged = True
        ' Both flags are set only after the new row is selected and the form is enabled.
        NewDiveAdded = True
    End Sub

    ''' <summary>
    ''' PromptToSave runs first, so unsaved edits are handled before the combo lists, the map and
    ''' the dive list are reloaded. With PreserveSelectedDive False, the selection is cleared before
    ''' reloading.
    ''' </summary>
    Public Sub RefreshData(ByVal PreserveSelectedDive As Boolean)
        PromptToSave()

        If PreserveSelectedDive = False Then lstDives.SelectedItem = Nothing
        LoadComboItems()
        LoadMap()
        LoadDiveList()
    End Sub

    ''' <summary>
    ''' Every Navigate* method first clears SelectedItems, so a multi-selection collapses to the one
    ''' target item. The item is then scrolled into view. On an empty list nothing happens.
    ''' </summary>
    Public Sub NavigateFirst()
        If lstDives.Items.Count > 0 Then
            lstDives.SelectedItems.Clear()
            lstDives.SelectedItem = lstDives.Items(0)
            lstDives.ScrollIntoView(lstDives.Items(0))
        End If
    End Sub

    Public Sub NavigateLast()
        If lstDives.Items.Count > 0 Then
            lstDives.SelectedItems.Clear()
            lstDives.SelectedItem = lstDives.Items(lstDives.Items.Count - 1)
            lstDives.ScrollIntoView(lstDives.Items(lstDives.Items.Count - 1))
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when nothing is selected or the selection is already the last row. For a
    ''' multi-selection, SelectedIndex gives the starting point.
    ''' </summary>
    Public Sub NavigateNext()
        Dim intIndex As Integer

        If lstDives.SelectedItems.Count > 0 Then
            'Wählt den nachfolgenden Eintrag aus
            intIndex = lstDives.SelectedIndex
            If intIndex < lstDives.Items.Count - 1 Then
                lstDives.SelectedItems.Clear()
                lstDives.SelectedItem = lstDives.Items(intIndex + 1)
                lstDives.ScrollIntoView(lstDives.Items(intIndex + 1))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of NavigateNext. It stops at index 0.
    ''' </summary>
    Public Sub NavigatePrevious()
        Dim intIndex As Integer

        If lstDives.SelectedItems.Count > 0 Then
            'Wählt den vorhergehenden Eintrag aus
            intIndex = lstDives.SelectedIndex
            If intIndex > 0 Then
                lstDives.SelectedItems.Clear()
                lstDives.SelectedItem = lstDives.Items(intIndex - 1)
                lstDives.ScrollIntoView(lstDives.Items(intIndex - 1))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compares the item's text with the number's string form. The loop does not stop at a match,
    ''' so if several rows show the same number, the last one stays selected.
    ''' </summary>
    Public Sub NavigateToNumber(ByVal DiveNumber As Integer)
        Dim objListItem As CheckedListViewItem

        If lstDives.Items.Count > 0 Then
            For Each objListItem In lstDives.Items
                'Sucht einen Eintrag aufgrund der Tauchgangsnummer
                If objListItem.Text = DiveNumber.ToString Then
                    lstDives.SelectedItems.Clear()
                    lstDives.SelectedItem = objListItem
                    lstDives.ScrollIntoView(objListItem)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Compares the item's Tag (the dive ID) with DiveID. A new, unsaved row has Tag -1, so it is
    ''' found only with -1. As in NavigateToNumber, the last match wins.
    ''' </summary>
    Public Sub NavigateToID(ByVal DiveID As Integer)
        Dim objListItem As CheckedListViewItem

        If lstDives.Items.Count > 0 Then
            For Each objListItem In lstDives.Items
                'Sucht einen Eintrag aufgrund der Tauchgangs-ID
                If objListItem.Tag = DiveID Then
                    lstDives.SelectedItems.Clear()
                    lstDives.SelectedItem = objListItem
                    lstDives.ScrollIntoView(objListItem)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' An index outside 0 to Count-1 is ignored silently.
    ''' </summary>
    Public Sub NavigateToIndex(ByVal ListIndex As Integer)
        If lstDives.Items.Count > 0 Then
            If ListIndex >= 0 AndAlso ListIndex < lstDives.Items.Count Then
                lstDives.SelectedItems.Clear()
                lstDives.SelectedItem = lstDives.Items(ListIndex)
                lstDives.ScrollIntoView(lstDives.Items(ListIndex))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loading with an optional WHERE clause goes through the filter dialog's change handler, so
    ''' direct loads and filter changes share one path. An empty string is passed when no clause is
    ''' given.
    ''' </summary>
    Public Sub LoadDives(Optional ByVal WhereSQL As String = "")
        FilterDlg_FilterChanged(WhereSQL)
    End Sub

    ''' <summary>
    ''' Builds quick-jump buttons spread over the logbook's dive numbers. The step grows with the
    ''' span between the first and last dive.
    ''' </summary>
    Private Sub LoadJumplist()
        Dim objControl As System.Windows.Controls.Button
        Dim intCount As Integer
        Dim intIncrement As Integer
        Dim intFirst As Integer = Logbook.Info.FirstDive
        Dim intLast As Integer = Logbook.Info.LastDive
        Dim intDiveCount As Integer = intLast - intFirst + 1

        ' Select Case True takes the first case that holds. Example: first 1, last 250 gives a
        ' span of 250 and a step of 20, so the buttons are 1, 21, 41, ... 241. A span of 6000
        ' fails the 5400 limit and falls to the next case, giving a step of 300.
        Select Case True
            Case intDiveCount <= 100 : intIncrement = 10
            Case intDiveCount > 100 And intDiveCount <= 500 : intIncrement = 20
            Case intDiveCount > 500 And intDiveCount <= 1200 : intIncrement = 50
            Case intDiveCount > 1200 And intDiveCount <= 2600 : intIncrement = 100
            Case intDiveCount > 2600 And intDiveCount <= 5400 : intIncrement = 200
            Case intDiveCount > 2600 And intDiveCount <= 8100 : intIncrement = 300
            Case intDiveCount > 8100 : intIncrement = 500
        End Select
        panJump.Children.Clear()
        For intCount = intFirst To intLast Step intIncrement
            objControl = New System.Windows.Controls.Button
            objControl.Content = intCount
            objControl.Margin = New Thickness(2)
            objControl.Padding = New Thickness(0)
            AddHandler objControl.Click, AddressOf JumpItem_Click
            panJump.Children.Add(objControl)
        Next
        ' A final button for the last dive number is always added, because the stepped loop
        ' usually stops short of it. Its Content is a string, while the stepped buttons hold
        ' integers.
        objControl = New System.Windows.Controls.Button
        objControl.Content = intLast.ToString
        objControl.Margin = New Thickness(2)
        objControl.Padding = New Thickness(0)
        AddHandler objControl.Click, AddressOf JumpItem_Click
        panJump.Children.Add(objControl)
    End Sub
#End Region

#Region "Initializing Methods"
    ''' <summary>
    ''' Rebuilds the application menu's recent-file list and the import and details submenus from
    ''' the current settings and MainForm.
    ''' </summary>
    Private Sub LoadAppMenu()
        Dim objListItem As CheckedListItem
        Dim objButton As BarButtonItem
        Dim objButtonPanel As ToolbarButton
        Dim objMenuItem As System.Windows.Controls.MenuItem
        Dim strFile As String
        Dim intCount As Integer

        lstHistory.Items.Clear()
        'Clears both sidebar menus
        mnuImport.Items.Clear()
        mnuDetails.Items.Clear()

        'Fill history list
        For intCount = 1 To 5
            ' History entries use the keys History01 to History05 under the Start section. Paths
            ' whose files no longer exist are skipped, so the list may hold fewer than five items.
            strFile = Settings.GetString("Start", "History" & intCount.ToString("00"), "")
            If IO.File.Exists(strFile) Then
                objListItem = New CheckedListItem
                objListItem.Text1 = IO.Path.GetFileName(strFile)
                objListItem.Tag = strFile
                objListItem.Icon = Tools.Graphic.ExtractAssociatedIcon(strFile)
                lstHistory.Items.Add(objListItem)
            End If
        Next

        'Fill sidebar import menu
        If Not MainForm Is Nothing Then
            ' Mirrors each import button from MainForm's sidebar, copying its icon, text and Tag.
            ' The Tag is what tbbImport_ItemClick passes to the import form.
            For Each objButtonPanel In MainForm.stkMyImports.Children
                objButton = New BarButtonItem
                AddHandler objButton.ItemClick, AddressOf tbbImport_ItemClick
                objButton.Glyph = objButtonPanel.Icon
                objButton.Content = objButtonPanel.Text
                objButton.Tag = objButtonPanel.Tag
                mnuImport.Items.Add(objButton)
            Next
        End If
        ' With no imports configured, one entry with no Tag is added. tbbImport_ItemClick treats a
        ' missing Tag as a request to open the sidebar import settings.
        If mnuImport.Items.Count = 0 Then
            objButton = New BarButtonItem
            AddHandler objButton.ItemClick, AddressOf tbbImport_ItemClick
            objButton.Content = lngDLL.LoadText(2142) & "..."
            mnuImport.Items.Add(objButton)
        End If

        'Füllt die Bestandteile im Menü Zeigen
        If Not MainForm Is Nothing Then
            ' Mirrors MainForm's details menu. Each item's Icon must be an Image control, because
            ' its Source is read directly. The Tag is copied for tbbDetails_ItemClick to parse.
            For Each objMenuItem In MainForm.tbbDetails.Items
                objButton = New BarButtonItem
                AddHandler objButton.ItemClick, AddressOf tbbDetails_ItemClick
                objButton.Glyph = CType(objMenuItem.Icon, System.Windows.Controls.Image).Source
                objButton.Content = objMenuItem.Header
                objButton.Tag = objMenuItem.Tag
                mnuDetails.Items.Add(objButton)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills the application menu and the lists of the ribbon's edit items.
    ''' </summary>
    Private Sub LoadRibbon()
        LoadAppMenu()
        CType(cmbSearchField.EditSettings, ComboBoxEditSettings).ItemsSource = clsSearch.GetFieldList
        cmbSearchField.EditValue = clsSearch.Field
        CType(cmbTemplates.EditSettings, ComboBoxEditSettings).ItemsSource = clsTemplates.GetTemplateNames(True)
        CType(cmbFontfamily.EditSettings, ComboBoxEditSettings).ItemsSource = Fonts.SystemFontFamilies
        ' Fixed list of point sizes offered in the font-size box.
        CType(cmbFontsize.EditSettings, ComboBoxEditSettings).ItemsSource = New Double() {8, 9, 10, 11, 12, 14, 16, 18, 20, 24, 28, 36, 48, 72}
        LoadLayouts()
    End Sub

    ''' <summary>
    ''' Fills the layout gallery from the *.lay files in the application layout path. The file name
    ''' without extension serves both as hint and as lookup key.
    ''' </summary>
    Private Sub LoadLayouts()
        Dim strFile As String
        Dim objGalleryItem As GalleryItem
        Dim objPageHided As GalleryItem = Nothing

        ' Layout names with a built-in icon. Other layouts use a PNG of the same base name next to
        ' the .lay file, or the generic custom icon if none exists.
        Dim colIcons As New Dictionary(Of String, String)
        colIcons.Add("Default", "Logbook\Images\Ribbon\Layouts\Default.png")
        colIcons.Add("Empty", "Logbook\Images\Ribbon\Layouts\Empty.png")
        colIcons.Add("Extended", "Logbook\Images\Ribbon\Layouts\Extended.png")
        colIcons.Add("Full Console", "Logbook\Images\Ribbon\Layouts\FullConsole.png")
        colIcons.Add("List On Top", "Logbook\Images\Ribbon\Layouts\ListOnTop.png")

        LayoutItems.Items.Clear()
        For Each strFile In Directory.GetFiles(Common.AppLayoutPath, "*.lay")
            objGalleryItem = New GalleryItem
            objGalleryItem.Hint = Tools.File.FileOnly(strFile, True)
            objGalleryItem.Tag = strFile
            'If New Layout Control then set given icon
            If colIcons.ContainsKey(objGalleryItem.Hint) Then
                objGalleryItem.Glyph = Tools.SystemTools.GetImageFromResource(colIcons(objGalleryItem.Hint))
            Else
                'If Layout Control already exists, search for a custom image
                Dim strImage As String = IO.Path.ChangeExtension(strFile, ".png")
                If IO.File.Exists(strImage) Then
                    objGalleryItem.Glyph = Tools.SystemTools.GetImageFromFile(strImage)
                Else
                    objGalleryItem.Glyph = Tools.SystemTools.GetImageFromResource("Logbook\Images\Ribbon\Layouts\Custom.png")
                End If
            End If
            AddHandler objGalleryItem.Click, AddressOf LayoutItem_Click

            ' The "Empty" layout is held back and appended after the loop, so it always sits at
            ' the end of the gallery whatever the file order.
            If objGalleryItem.Hint = "Empty" Then objPageHided = objGalleryItem Else LayoutItems.Items.Add(objGalleryItem)
        Next

        If Not objPageHided Is Nothing Then LayoutItems.Items.Add(objPageHided)
    End Sub
#End Region
#End Region

#Region "Ribbon Menu"
#Region "Explicit Methods"
    ''' <summary>
    ''' Keeps the form's tab group in step with the ribbon: choosing the comments, photo or profile
    ''' page selects the matching tab, if that tab is present in tabgMain.
    ''' </summary>
    Private Sub Ribbon_SelectedPageChanged(ByVal sender As Object, ByVal e As RibbonPropertyChangedEventArgs) Handles Ribbon.SelectedPageChanged
        Dim strName As String

        ' A change with no old page, or no new page, is ignored.
        If e.OldValue Is Nothing OrElse e.NewValue Is Nothing Then Exit Sub

        strName = CType(e.NewValue, RibbonPage).Name
        Select Case strName
            Case "RibbonCommentsTab"
                If tabgMain.Children.Contains(tabComments) = False Then Exit Sub
                tabgMain.SelectTab(tabComments)
            Case "RibbonPhotoTab"
                If tabgMain.Children.Contains(tabPhotos) = False Then Exit Sub
                tabgMain.SelectTab(tabPhotos)
            Case "RibbonProfileTab"
                If tabgMain.Children.Contains(tabProfile) Then tabgMain.SelectTab(tabProfile)
        End Select
    End Sub

    ''' <summary>
    ''' Opens the clicked recent file. LogFile is set before MainForm.OpenLogFile reads it. The dive
    ''' selection is cleared first.
    ''' </summary>
    Private Sub lstHistory_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lstHistory.MouseLeftButtonUp
        If lstHistory.SelectedItem Is Nothing Then Exit Sub
        Ribbon.CloseApplicationMenu()
        lstDives.SelectedItem = Nothing
        LogFile = CType(lstHistory.SelectedItem, CheckedListItem).Tag
        MainForm.OpenLogFile()
        ' Resetting the selection lets the same entry be clicked again later.
        lstHistory.SelectedItem = Nothing
    End Sub

    Private Sub tbbOpen_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbOpen.ItemClick
        MainForm.mnuLogbookOpen_Click(tbbOpen, Nothing)
    End Sub

    Private Sub tbbPrint_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbPrint.ItemClick
        MainForm.mnuPrint_Click(tbbPrint, Nothing)
    End Sub

    Private Sub tbbDetails_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs)
        ' The Tag must hold the name of a frmDetails.eDataType member. Enum.Parse throws on any other
        ' text.
        MainForm.OpenDetailsWindow(Me, DirectCast([Enum].Parse(GetType(frmDetails.eDataType), CType(sender, BarButtonItem).Tag), frmDetails.eDataType))
    End Sub

    Private Sub tbbStatistics_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbStatistics.ItemClick
        MainForm.mnuStatGeneral_Click(tbbStatistics, Nothing)
    End Sub

    Private Sub tbbMap_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbMap.ItemClick
        MainForm.mnuMap_Click(tbbMap, Nothing)
    End Sub

    Private Sub tbbDownload_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbDownload.ItemClick
        MainForm.OpenDownloadForm("", "")
    End Sub

    ''' <summary>
    ''' A Tag of Nothing marks the fallback entry from LoadAppMenu. Any other Tag is passed through
    ''' to the import form.
    ''' </summary>
    Private Sub tbbImport_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs)
        If CType(sender, BarButtonItem).Tag Is Nothing Then
            MainForm.OpenSettingsForm(frmSettings.eListIndex.Sidebar, "Import")
        Else
            MainForm.OpenImportForm(CType(sender, BarButtonItem).Tag)
        End If
    End Sub

    Private Sub tbbSettings_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbSettings.ItemClick
        MainForm.OpenSettingsForm()
    End Sub

    Private Sub tbbClose_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbClose.ItemClick
        Me.Close()
    End Sub

    ''' <summary>
    ''' Jumps as the user types. Empty or non-numeric input is ignored. A number that matches no
    ''' dive leaves the selection unchanged.
    ''' </summary>
    Private Sub txtJump_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles txtJump.EditValueChanged
        Dim intNumber As Integer

        If txtJump.EditValue Is Nothing Then Exit Sub
        If Not IsNumeric(txtJump.EditValue) Then Exit Sub
        intNumber = txtJump.EditValue
        NavigateToNumber(intNumber)
    End Sub

    Private Sub JumpItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        tbbDiveJump.PopupControl.ClosePopup()
        ' Content is an integer for the stepped buttons and a string for the last one. Both reach
        ' NavigateToNumber through implicit conversion.
        NavigateToNumber(CType(sender, System.Windows.Controls.Button).Content)
        ' Focus is moved to the selected row so keyboard navigation continues from there. The four
        ' first/previous/next/last handlers below do the same.
        If lstDives.SelectedItem Is Nothing = False Then CType(lstDives.SelectedItem, CheckedListViewItem).Focus()
    End Sub

    Private Sub tbbDiveFirst_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbDiveFirst.ItemClick
        NavigateFirst()
        If lstDives.SelectedItem Is Nothing = False Then CType(lstDives.SelectedItem, CheckedListViewItem).Focus()
    End Sub

    Private Sub tbbDivePrevious_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbDivePrevious.ItemClick
        NavigatePrevious()
        If lstDives.SelectedItem Is Nothing = False Then CType(lstDives.SelectedItem, CheckedListViewItem).Focus()
    End Sub

    Private Sub tbbDiveNext_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbDiveNext.ItemClick
        NavigateNext()
        If lstDives.SelectedItem Is Nothing = False Then CType(lstDives.SelectedItem, CheckedListViewItem).Focus()
    End Sub

    Private Sub tbbDiveLast_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbDiveLast.ItemClick
        NavigateLast()
        If lstDives.SelectedItem Is Nothing = False Then CType(lstDives.SelectedItem, CheckedListViewItem).Focus()
    End Sub

    Private Sub tbbDiveRefresh_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbDiveRefresh.ItemClick
        RefreshData(True)
    End Sub

    Private Sub tbbDiveNew_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbDiveNew.ItemClick
        NewDive()
    End Sub

    Private Sub tbbDiveSave_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbDiveSave.ItemClick
        ' Saves the dive currently loaded in the form, identified by LogID.
        SaveDive(LogID)
    End Sub

    Private Sub tbbDiveCopy_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbDiveCopy.ItemClick
        CopyDive()
    End Sub

    Private Sub tbbDiveDelete_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbDiveDelete.ItemClick
        DeleteDive()
    End Sub

    ''' <summary>
    ''' The sort dialog reports changes through DataHasChanged, which is wired to
    ''' MainForm.RefreshData so every open view reloads.
    ''' </summary>
    Private Sub tbbDiveSort_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbDiveSort.ItemClick
        Dim objDlg As frmSort

        If CancelNoOpenLogbook() Then Exit Sub
        objDlg = New frmSort
        objDlg.Owner = Me
        AddHandler objDlg.DataHasChanged, AddressOf MainForm.RefreshData
        objDlg.ShowDialog()
    End Sub

    ''' <summary>
    ''' Shifts date and time by the dialog's adjustment. With one dive selected, only the form
    ''' fields change, and the change takes effect when the dive is saved. With several selected,
    ''' each row is rewritten in the database at once.
    ''' </summary>
    Private Sub tbbDiveTimezone_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbDiveTimezone.ItemClick
        Dim objDlg As frmTimezone
        Dim objRow As DataRow
        Dim objListItem As CheckedListViewItem
        Dim datTemp As DateTime

        objDlg = New frmTimezone
        objDlg.Owner = Me
        If lstDives.SelectedItems.Count = 0 Then
            MessageBox.Show(lngDLL.LoadText(18098), lngDLL.LoadText(18008, True) & " & " & lngDLL.LoadText(18009, True), MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Exit Sub
        End If
        If lstDives.SelectedItems.Count = 1 Then
            If objDlg.ShowDialog Then
                ' Example: 2020-05-10 at 23:30 with an adjustment of +2 hours becomes 2020-05-11
                ' at 01:30, so both the date box and the time text are updated.
                datTemp = Converter.Format.CombineDateTime(cmbDivedate.EditValue, txtEntrytime.Text)
                datTemp = datTemp.Add(objDlg.TimeAdjustment)
                cmbDivedate.EditValue = datTemp
                txtEntrytime.Text = Converter.Format.ToTimeString(datTemp)
            End If
        ElseIf lstDives.SelectedItems.Count > 1 Then
            If objDlg.ShowDialog Then
                ' Pending edits are handled and a backup is taken before any row is rewritten.
                PromptToSave()
                Tools.Backup.QuickBackup()
                For Each objListItem In lstDives.SelectedItems
                    ' Loads only the columns that are changed, one dive at a time, by the ID in
                    ' the item's Tag. A dive whose ID returns no row is skipped.
                    LogDB.LoadData("SELECT ID, Divedate, Entrytime, Updated FROM Logbook WHERE ID=" & CInt(objListItem.Tag).ToString, "Logbook")
                    If LogDB.DBTable.Rows.Count = 1 Then
                        objRow = LogDB.DBTable.Rows(0)
                        datTemp = Converter.Format.CombineDateTime(objRow("Divedate"), objRow("Entrytime"))
                        datTemp = datTemp.Add(objDlg.TimeAdjustment)
                        objRow("Divedate") = Converter.Format.ToDBNullOrDate(datTemp)
                        objRow("Entrytime") = Converter.Format.ToDBNullOrTime(datTemp)
                        ' The Updated stamp is written in UTC.
                        objRow("Updated") = DateTime.UtcNow
                        LogDB.UpdateData(LogDB.DBTable)
                    End If
                Next
                ' After all rows are written, the list is reloaded with the selection kept, and
                ' listeners are told that data changed.
                RefreshData(True)
                RaiseEvent DataHasChanged(Me)
            End If
        End If
    End Sub

    Private Sub tbbTemplateApply_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles tbbTemplateApply.ItemClick
        ApplyDiveTemplate()
    End Sub

    ''' <summary>
    ''' Saves fields of the current dive as a template and lists it in the template box.
    ''' </summary>
    Private Sub tbbTemplateSave_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles tbbTemplateSave.ItemClick
        Dim objTemplateManager As New frmTemplateManager

        ' Pending edits are offered for saving first, since the manager reads the dive from the
        ' database.
        PromptToSave()
        objTemplateManager.Owner = Me
        objTemplateManager.SaveDialog = True
        ' LogID is the dive loaded in the form. The current template name is the default file name
        ' in the save dialog.
        objTemplateManager.DiveID = CInt(LogID)
        objTemplateManager.Filename = Converter.Format.ToNormalString(cmbTemplates.EditValue)
        If objTemplateManager.ShowDialog() = True Then
            ' After a confirmed save, the name list is reloaded so a new template appears, and
            ' that template is selected.
            CType(cmbTemplates.EditSettings, ComboBoxEditSettings).ItemsSource = clsTemplates.GetTemplateNames(True)
            cmbTemplates.EditValue = objTemplateManager.Filename
        End If
    End Sub

    ''' <summary>
    ''' The caption button of this ribbon group opens the template manager in normal mode, not save
    ''' mode.
    ''' </summary>
    Private Sub RibbonHomeGroup3_CaptionButtonClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Ribbon.RibbonCaptionButtonClickEventArgs) Handles RibbonHomeGroup3.CaptionButtonClick
        Dim objTemplateManager As New frmTemplateManager

        objTemplateManager.Owner = Me
        objTemplateManager.ShowDialog()
    End Sub

    ''' <summary>
    ''' A new search field offers its own parameters; the first is taken, which runs the search
    ''' again through cmbSearchParameter_EditValueChanged.
    ''' </summary>
    Private Sub cmbSearchField_EditValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmbSearchField.EditValueChanged
        If cmbSearchField.EditValue Is Nothing Then Exit Sub
        clsSearch.Field = cmbSearchField.EditValue
        Dim Parameters As List(Of Logbook.Search.SearchParameter) = clsSearch.GetParameterList(clsSearch.Field)
        CType(cmbSearchParameter.EditSettings, ComboBoxEditSettings).ItemsSource = Parameters
        If Parameters.Count > 0 Then cmbSearchParameter.EditValue = Parameters(0)
    End Sub

    ''' <summary>
    ''' Stores the chosen parameter and the list's sort order and columns in clsSearch. A new query
    ''' runs only when a search string is already set, so choosing a parameter with an empty value
    ''' box does not reload the list.
    ''' </summary>
    Private Sub cmbSearchParameter_EditValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmbSearchParameter.EditValueChanged
        Dim objParameter As Logbook.Search.SearchParameter
        If cmbSearchParameter.EditValue Is Nothing Then Exit Sub
        objParameter = cmbSearchParameter.EditValue
        clsSearch.Parameter = objParameter
        clsSearch.SortOrder = CType(IIf(ListDesc, Search.eSortOrder.Descending, Search.eSortOrder.Ascending), Search.eSortOrder)
        clsSearch.Columns = ListColumns
        If clsSearch.SearchString = "" Then Exit Sub
        LoadDiveList(clsSearch.GetSQL)
    End Sub

    ''' <summary>
    ''' Clearing the value box reloads the unfiltered list. Any other value rebuilds the SQL from
    ''' the current field, parameter, sort order and columns.
    ''' </summary>
    Private Sub txtSearchValue_EditValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtSearchValue.EditValueChanged
        Dim strSQL As String

        If txtSearchValue.EditValue Is Nothing Then
            LoadDiveList()
        Else
            clsSearch.SortOrder = CType(IIf(ListDesc, Search.eSortOrder.Descending, Search.eSortOrder.Ascending), Search.eSortOrder)
            clsSearch.Columns = ListColumns
            strSQL = clsSearch.GetSQL(txtSearchValue.EditValue.ToString)
            LoadDiveList(strSQL)
        End If
    End Sub

    ''' <summary>
    ''' Only one filter dialog can be open at a time. It opens without blocking, starts with the
    ''' current row count as its result, and is placed relative to this window.
    ''' </summary>
    Private Sub tbbFilter_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles tbbFilter.ItemClick
        If Tools.SystemTools.FormIsOpen(FilterDlg) Then Exit Sub
        FilterDlg = New frmFilter("Logbook")
        FilterDlg.ShowResults = True
        FilterDlg.Results = lstDives.Items.Count
        FilterDlg.ResultLabel = lngDLL.LoadText(2114)
        FilterDlg.Owner = Me
        Alrevo.Logbook.Filter.SetWindowPosition(Me, FilterDlg)
        FilterDlg.Show()
    End Sub
#End Region
#End Region

End Class
End Namespace
