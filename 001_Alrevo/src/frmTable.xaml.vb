' Shows one of ten database tables in a grid. It has two modes: a read-only browse mode with a
' fixed column list and converted display values, and an edit mode that selects every column and
' can write rows back. LoadData builds the SELECT from CurData, EditMode and WhereString, binds
' the resulting DataSet table to Grid1, and saves and restores the column layout around the
' rebind. FormatGrid then applies mode-specific editors or widths. Grid events set DataChanged,
' and switching tables, leaving edit mode, refreshing or closing with edits in edit mode first
' offers ApplyChanges, which sends the DataSet back through the stored adapter and raises
' DataHasChanged. The filter dialog supplies WhereString, the search window drives find and
' replace over visible cells, and changing the selected row fills the sidebar with a dive profile,
' an image or comments.
Imports System.ComponentModel
Imports System.Linq
Imports System.Media
Imports System.Text.RegularExpressions
Imports DevExpress.Data
Imports DevExpress.Xpf.Core.Native
Imports DevExpress.Xpf.Grid
Imports Alrevo.Calculations
Imports Alrevo.Controls
Imports Alrevo.Converter
Imports Alrevo.Tools
Imports Microsoft.Win32

Namespace Alrevo

#Region " frmTable - Base Form"

Public Class frmTable

#Region " Declarations"

   ''' <summary>
   ''' Becomes True once the window has loaded. Closing clears it so the save prompt runs only once,
   ''' and sets it back to True when the user cancels the close.
   ''' </summary>
   Private MeIsOpen As Boolean
   ''' <summary>
   ''' One builder reused for every focused Logbook row; the sidebar refills it from the row's
   ''' stored profile text and interval.
   ''' </summary>
   Private ProfileB As New Logbook.ProfileBuilder
   Private CurData As eDataType
   ''' <summary>
   ''' Records the focused row handle on selection change; Integer.MinValue means no row has been
   ''' recorded since the last table switch.
   ''' </summary>
   Private CurRowHandle As Integer = Integer.MinValue
   ''' <summary>
   ''' Empty means the default TableLayout.xml under AppDataPath; otherwise it holds the path of the
   ''' last .tab file opened or saved, which LoadData then saves to and restores from.
   ''' </summary>
   Private CurrentLayout As String
   ''' <summary>
   ''' Mirrors tbbEditMode.IsChecked; it decides which SELECT LoadData builds, how FormatGrid sets
   ''' up columns and which keys PreviewKeyDown handles.
   ''' </summary>
   Private EditMode As Boolean
   ''' <summary>
   ''' Set by cell edits, new rows, pastes and row deletion; cleared after every load and after
   ''' ApplyChanges. The save prompts test it.
   ''' </summary>
   Private DataChanged As Boolean
   ''' <summary>
   ''' Dataset and adapter taken from LogDB after each load; ApplyChanges passes both to UpdateData,
   ''' so they must come from the same load as the rows shown.
   ''' </summary>
   Private DBSet As DataSet
   Private DBAdapt As System.Data.OleDb.OleDbDataAdapter
   ''' <summary>
   ''' Filter condition from the filter dialog, merged into every SELECT by SQL.CombineWhere;
   ''' cleared when another table is chosen.
   ''' </summary>
   Private WhereString As String
   ''' <summary>
   ''' Name of the source table; also the default file name for saved layouts and the table handed
   ''' to the filter dialog.
   ''' </summary>
   Private TableName As String
   ''' <summary>
   ''' Running accumulators for the custom Depth, Watertemp and Airtemp summaries; each group is
   ''' reset at the Start step of its summary pass.
   ''' </summary>
   Private SumDepthMax As Double
   Private SumDepthMin As Double
   Private SumDepthAvg As Double
   Private SumDepthAvgCount As Integer
   Private SumWTempMax As Double
   Private SumWTempMin As Double
   Private SumWTempAvg As Double
   Private SumWTempAvgCount As Integer
   Private SumATempMax As Double
   Private SumATempMin As Double
   Private SumATempAvg As Double
   Private SumATempAvgCount As Integer
   ''' <summary>
   ''' Lookup lists for coded Logbook columns, loaded only for a browse-mode Logbook load and
   ''' indexed by the stored integer in CustomColumnDisplayText.
   ''' </summary>
   Private VisibilityList As List(Of String)
   Private TankTypeList As List(Of String)
   Private SupplyList As List(Of String)
   Private EntryList As List(Of String)
   Private WaterTypeList As List(Of String)
   ''' <summary>
   ''' Created on demand by tbbFilter_Click; its FilterChanged event drives reloads.
   ''' </summary>
   Private WithEvents FilterDlg As frmFilter
   ''' <summary>
   ''' Replaced by a new instance each time tbbReplace_Click opens it; its events run find, replace
   ''' and the switch to edit mode.
   ''' </summary>
   Private WithEvents frmSearch As New frmTableSearch
   Private WithEvents BWorker As New BackgroundWorker
   ''' <summary>
   ''' Every load fills this one DataTable name whatever the source table, so binding, adding rows,
   ''' pasting and updating all use this key.
   ''' </summary>
   Private Const DBTableName As String = "LogTable"

   ''' <summary>
   ''' Menu tags map onto these values; the value picks the SELECT, the sort column, the sidebar
   ''' content and whether Logbook-only commands are enabled.
   ''' </summary>
   Private Enum eDataType As Integer
      Logbook = 0
      Country = 1
      City = 2
      Place = 3
      Buddy = 4
      Equipment = 5
      Shop = 6
      Trip = 7
      Fish = 8
      Brevets = 9
   End Enum

#End Region

#Region " Events"

#Region " Form Events"

   ''' <summary>
   ''' Starts in browse mode: the edit-only commands and the Apply button stay off until tbbEditMode
   ''' is checked. A theme failure is swallowed so the grid keeps its default look.
   ''' </summary>
   Private Sub frmTable_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized

      SetWindowBackground(Me)
      Translate()

      ' Init
      Profile1.ShowGridX = False
      Profile1.ShowGridY = False
      EditMode = False
      tbbApply.Visibility = Visibility.Hidden

      ' Menus
      tbbPaste.IsEnabled = False
      tbbAddRows.IsEnabled = False
      tbbRenumber.IsEnabled = False
      cmnuPaste.IsEnabled = False
      cmnuDelRow.IsEnabled = False
      cmnuRenumber.IsEnabled = False

      Try
         DevExpress.Xpf.Core.ThemeManager.SetTheme(Grid1, DevExpressTheme)
      Catch ex As Exception : End Try

   End Sub

   ''' <summary>
   ''' Restores the saved window size, with 892 by 601 centred on the main window as the default,
   ''' and opens on the Logbook table.
   ''' </summary>
   Private Sub frmTable_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

      MeIsOpen = True
      GetWindowSize(Me, WindowState.Normal, New Size(892, 601), GetCenterParent(MainForm, Me))
      LoadData(eDataType.Logbook)

   End Sub

   ''' <summary>
   ''' These window-level shortcuts apply only while the grid lacks keyboard focus, because
   ''' GridView1_PreviewKeyDown handles them inside the grid. And binds tighter than OrElse, so F3
   ''' toggles the search panel even when the grid has focus.
   ''' </summary>
   Private Sub frmTable_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp

      If e.Key = Key.F AndAlso Keyboard.Modifiers = ModifierKeys.Control AndAlso Not Grid1.IsKeyboardFocusWithin OrElse e.Key = Key.F3 Then
         tbbSearch.PerformClick()
      End If

      If e.Key = Key.G AndAlso Keyboard.Modifiers = ModifierKeys.Control AndAlso Not Grid1.IsKeyboardFocusWithin Then
         tbbGroup.PerformClick()
      End If

      ' Escape closes one panel per press: the search panel first, then the group panel.
      If e.Key = Key.Escape AndAlso Not Grid1.IsKeyboardFocusWithin Then
         If GridView1.ActualShowSearchPanel Then
            tbbSearch.PerformClick()
         ElseIf GridView1.ShowGroupPanel Then
            tbbGroup.PerformClick()
         End If
      End If

      ' F5 reaches here regardless of focus, so a press inside the grid may also run the grid's
      ' own F5 handling.
      If e.Key = Key.F5 Then RefreshData()

   End Sub

   ''' <summary>
   ''' Prompts only when there are unsaved edits in edit mode. Yes applies them, No discards them,
   ''' and Cancel keeps the window open and restores MeIsOpen so the next close prompts again. The
   ''' window size is stored and focus returns to the main window on every pass through this branch.
   ''' </summary>
   Private Sub frmTable_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

      If MeIsOpen Then
         MeIsOpen = False
         If DataChanged And EditMode Then

            Select Case MessageBox.Show(lngDLL.LoadText(18109), Title, MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
               Case MessageBoxResult.Yes
                  ApplyChanges()
                  frmSearch.Close()
               Case MessageBoxResult.Cancel
                  e.Cancel = True
                  MeIsOpen = True
               Case Else
                  frmSearch.Close()
            End Select
         End If

         SetWindowSize(Me)
         MainForm.Focus()
      End If

   End Sub

#End Region

#Region " Menu Events"

   ''' <summary>
   ''' Offers to save pending edits, then marks only the clicked menu item as checked so the menu
   ''' behaves like a radio group, and loads the table named by its Tag.
   ''' </summary>
   Private Sub mnuData_Click(sender As Object, e As RoutedEventArgs) Handles tbbData.MenuItemClick

      If EditMode AndAlso DataChanged Then
         If MessageBox.Show(lngDLL.LoadText(18109), Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            ApplyChanges()
         End If
      End If

      For Each item As MenuItem In tbbData.Items
         item.IsChecked = False
      Next

      Dim mnuData = CType(sender, MenuItem)
      mnuData.IsChecked = True
      ' The filter is cleared because a condition written for one table's columns would not fit
      ' another table.
      WhereString = ""
      Title = lngDLL.LoadText(3000) & " - " & mnuData.Header
      ' No row handle is recorded for the new table until a row is selected.
      CurRowHandle = Integer.MinValue
      ' The Tag selects the table. A tag not listed here leaves CurData and the grid unchanged,
      ' although the title has already been updated above.
      Select Case mnuData.Tag
         Case "mnuLogbook"
            LoadData(eDataType.Logbook)
            If FormIsOpen(FilterDlg) Then FilterDlg.SetTable("Logbook", False)
         Case "mnuCountry"
            LoadData(eDataType.Country)
            If FormIsOpen(FilterDlg) Then FilterDlg.SetTable("Country", False)
         Case "mnuCity"
            LoadData(eDataType.City)
            If FormIsOpen(FilterDlg) Then FilterDlg.SetTable("City", False)
         Case "mnuPlace"
            LoadData(eDataType.Place)
            If FormIsOpen(FilterDlg) Then FilterDlg.SetTable("Place", False)
         Case "mnuBuddy"
            LoadData(eDataType.Buddy)
            If FormIsOpen(FilterDlg) Then FilterDlg.SetTable("Buddy", False)
         Case "mnuEquipment"
            LoadData(eDataType.Equipment)
            If FormIsOpen(FilterDlg) Then FilterDlg.SetTable("Equipment", False)
         Case "mnuShop"
            LoadData(eDataType.Shop)
            If FormIsOpen(FilterDlg) Then FilterDlg.SetTable("Shop", False)
         Case "mnuTrip"
            LoadData(eDataType.Trip)
            If FormIsOpen(FilterDlg) Then FilterDlg.SetTable("Trip", False)
         Case "mnuFish"
            LoadData(eDataType.Fish)
            If FormIsOpen(FilterDlg) Then FilterDlg.SetTable("Fish", False)
         Case "mnuBrevets"
            LoadData(eDataType.Brevets)
            If FormIsOpen(FilterDlg) Then FilterDlg.SetTable("Brevets", False)
      End Select

      ' Done after the load so the open filter dialog shows the row count of the new table under
      ' an empty filter.
      If FormIsOpen(FilterDlg) Then FilterDlg.Results = Grid1.VisibleRowCount

      ' Renumbering writes the Number column, so it is offered only for the Logbook table in edit
      ' mode.
      cmnuRenumber.IsEnabled = tbbEditMode.IsChecked And CurData = eDataType.Logbook
      tbbRenumber.IsEnabled = tbbEditMode.IsChecked And CurData = eDataType.Logbook

      ' Opening a dive in the logbook window needs a Logbook ID, so the button is enabled only for
      ' that table.
      Select Case CurData
         Case eDataType.Logbook
            tbbLogbook.IsEnabled = True
         Case Else
            tbbLogbook.IsEnabled = False
      End Select

   End Sub

#End Region

#Region " Toolbar Events"

#Region " Toolbar: View"

   Private Sub tbbRefresh_Click(sender As Object, e As RoutedEventArgs) Handles tbbRefresh.Click
      RefreshData()
   End Sub

   ''' <summary>
   ''' Opens the main logbook window at the dive whose row holds the first selected cell; nothing
   ''' happens for other tables or with no selection.
   ''' </summary>
   Private Sub tbbLogbook_Click(sender As Object, e As RoutedEventArgs) Handles tbbLogbook.Click
      If CurData <> eDataType.Logbook OrElse GridView1.GetSelectedCells.Count <= 0 Then Exit Sub

      Dim curcell = GridView1.GetSelectedCells()(0)
      Dim LogID As Integer = CInt(CType(Grid1.GetRow(curcell.RowHandle), System.Data.DataRowView)("ID"))

      MainForm.OpenLogbookWindow(LogID)
   End Sub

   ''' <summary>
   ''' Each navigation button clears the selection, moves focus, then reselects either the whole
   ''' focused row or the cell in the current column, matching the selection mode that tbbFullRow
   ''' sets.
   ''' </summary>
   Private Sub tbbFirst_Click(sender As Object, e As RoutedEventArgs) Handles tbbFirst.Click
      Grid1.SelectedItems.Clear()
      GridView1.MoveFirstRow()
      If tbbFullRow.IsChecked Then
         Grid1.SelectedItem = Grid1.GetRow(GridView1.FocusedRowHandle)
      Else
         GridView1.SelectCell(GridView1.FocusedRowHandle, Grid1.CurrentColumn)
      End If
   End Sub

   ''' <summary>
   ''' Same pattern as tbbFirst_Click, moving one row up.
   ''' </summary>
   Private Sub tbbPrevious_Click(sender As Object, e As RoutedEventArgs) Handles tbbPrevious.Click
      Grid1.SelectedItems.Clear()
      GridView1.MovePrevRow()
      If tbbFullRow.IsChecked Then
         Grid1.SelectedItem = Grid1.GetRow(GridView1.FocusedRowHandle)
      Else
         GridView1.SelectCell(GridView1.FocusedRowHandle, Grid1.CurrentColumn)
      End If
   End Sub

   ''' <summary>
   ''' Same pattern as tbbFirst_Click, moving one row down.
   ''' </summary>
   Private Sub tbbNext_Click(sender As Object, e As RoutedEventArgs) Handles tbbNext.Click
      Grid1.SelectedItems.Clear()
      GridView1.MoveNextRow()
      If tbbFullRow.IsChecked Then
         Grid1.SelectedItem = Grid1.GetRow(GridView1.FocusedRowHandle)
      Else
         GridView1.SelectCell(GridView1.FocusedRowHandle, Grid1.CurrentColumn)
      End If
   End Sub

   ''' <summary>
   ''' Same pattern as tbbFirst_Click, moving to the last row.
   ''' </summary>
   Private Sub tbbLast_Click(sender As Object, e As RoutedEventArgs) Handles tbbLast.Click
      Grid1.SelectedItems.Clear()
      GridView1.MoveLastRow()
      If tbbFullRow.IsChecked Then
         Grid1.SelectedItem = Grid1.GetRow(GridView1.FocusedRowHandle)
      Else
         GridView1.SelectCell(GridView1.FocusedRowHandle, Grid1.CurrentColumn)
      End If
   End Sub

#End Region

#Region " Toolbar: Insert"

   Private Sub tbbCopy_Click(sender As Object, e As RoutedEventArgs) Handles tbbCopy.Click
      Grid1.CopyToClipboard()
   End Sub

   ''' <summary>
   ''' Paste writes into the data, so it is refused outside edit mode.
   ''' </summary>
   Private Sub tbbPaste_Click(sender As Object, e As RoutedEventArgs) Handles tbbPaste.Click
      If Not EditMode Then Exit Sub
      PasteData()
   End Sub

   ''' <summary>
   ''' Asks how many blank rows to add, defaulting to 1. Each new row gets an ID, a new UUID and a
   ''' UTC timestamp before it is added, so it is identifiable before the next save.
   ''' </summary>
   Private Sub tbbAddRows_Click(sender As Object, e As RoutedEventArgs) Handles tbbAddRows.Click
      If Not EditMode Then Exit Sub

      ' Show task dialog
      Dim frmTaskDlg As New frmTaskDialog
      frmTaskDlg.Title = lngDLL.LoadText(3042)
      frmTaskDlg.lblHeader.Text = lngDLL.LoadText(3045)
      frmTaskDlg.lblMessage.Text = lngDLL.LoadText(3046)
      frmTaskDlg.txtInput.Text = "1"
      frmTaskDlg.Owner = Me
      frmTaskDlg.ShowDialog()
      Dim result As Boolean? = frmTaskDlg.DialogResult
      ' A dialog closed without a result gives Nothing, which does not pass this test; the
      ' IsNothing check below stops that case instead.
      If Not result Then Exit Sub

      ' Create new blank rows in dataset only when input is a number
      If IsNumeric(frmTaskDlg.txtInput.Text) AndAlso result IsNot Nothing Then
         For i As Integer = 1 To CInt(frmTaskDlg.txtInput.Text)
            Dim DBRow = DBSet.Tables(DBTableName).NewRow
            DBRow("ID") = Common.LogDB.GetNextID(DBSet.Tables(DBTableName))
            DBRow("UUID") = Guid.NewGuid()
            DBRow("Updated") = DateTime.UtcNow
            DBSet.Tables(DBTableName).Rows.Add(DBRow)
         Next
         ' Marks the table dirty so switching tables, refreshing or closing offers to save the new
         ' rows.
         DataChanged = True
      End If

   End Sub

   ''' <summary>
   ''' With no selection, offers to select all rows first. The first selected row's Number is the
   ''' suggested start, and the chosen start is then written to the selected rows in the order the
   ''' grid returns their handles, each one higher. For example, three rows and a start of 10 become
   ''' 10, 11 and 12. Updated is stamped on each.
   ''' </summary>
   Private Sub tbbRenumber_Click(sender As Object, e As RoutedEventArgs) Handles tbbRenumber.Click
      Dim TaskDlg As New frmTaskDialog

      If Grid1.SelectedItems.Count < 1 Then
         If MessageBox.Show(lngDLL.LoadText(3027), Title, MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
            Grid1.SelectAll()
         Else
            Exit Sub
         End If
      End If

      Dim rows As New List(Of Integer)(Grid1.GetSelectedRowHandles())
      Dim startnumber As Integer = Format.ToNumericInt(CType(Grid1.GetRow(rows(0)), System.Data.DataRowView)("Number"))
      ' For an Integer, comparing with Nothing is comparing with 0, so a zero or empty Number
      ' suggests 1.
      If startnumber = Nothing Then startnumber = 1

      ' TaskDialog
      TaskDlg.picIcon.Source = GetImageFromResource("Logbook/Images/Table/Renumber.png")
      TaskDlg.Title = lngDLL.LoadText(3021)
      TaskDlg.lblHeader.Text = lngDLL.LoadText(3023)
      TaskDlg.lblMessage.Text = lngDLL.LoadText(3024, rows.Count.ToString())
      TaskDlg.txtInput.Text = startnumber.ToString()
      TaskDlg.Owner = Me
      TaskDlg.ShowDialog()
      Dim result As Boolean? = TaskDlg.DialogResult
      If Not result Then Exit Sub

      If IsNumeric(TaskDlg.txtInput.Text) AndAlso result IsNot Nothing Then
         Dim newnumber As Integer = CInt(TaskDlg.txtInput.Text)
         For Each row As Integer In rows
            CType(Grid1.GetRow(row), System.Data.DataRowView)("Number") = newnumber
            CType(Grid1.GetRow(row), System.Data.DataRowView)("Updated") = Date.UtcNow
            newnumber += 1
         Next
      End If

   End Sub

#End Region

#Region " Toolbar: Layout"

   ''' <summary>
   ''' Stores the chosen path before restoring it, so later loads save to and restore from this
   ''' file. On failure, CurrentLayout falls back to the default layout file.
   ''' </summary>
   Private Sub tbbLayoutOpen_Click(sender As Object, e As RoutedEventArgs) Handles tbbLayoutOpen.Click
      Dim dlgFileOpen As New OpenFileDialog
      dlgFileOpen.Filter = "Table Layout (*.tab)|*.tab"
      dlgFileOpen.InitialDirectory = AppLayoutPath

      If dlgFileOpen.ShowDialog() Then
         Try
            CurrentLayout = dlgFileOpen.FileName
            Grid1.RestoreLayoutFromXml(CurrentLayout)
         Catch ex As Exception
            CurrentLayout = ""
            MessageBox.Show(ex.Message, "Load Layout", MessageBoxButton.OK, MessageBoxImage.Error)
         End Try
      End If

   End Sub

   ''' <summary>
   ''' Suggests the current table name as the file name; after saving, later loads keep using this
   ''' file.
   ''' </summary>
   Private Sub tbbLayoutSave_Click(sender As Object, e As RoutedEventArgs) Handles tbbLayoutSave.Click
      Dim dlgFileSave As New SaveFileDialog
      dlgFileSave.Filter = "Table Layout (*.tab)|*.tab"
      dlgFileSave.InitialDirectory = AppLayoutPath
      dlgFileSave.FileName = TableName

      If dlgFileSave.ShowDialog Then
         Try
            CurrentLayout = dlgFileSave.FileName
            Grid1.SaveLayoutToXml(dlgFileSave.FileName)
         Catch ex As Exception
            CurrentLayout = ""
            MessageBox.Show(ex.Message, "Save Layout", MessageBoxButton.OK, MessageBoxImage.Error)
         End Try
      End If

   End Sub

   ''' <summary>
   ''' Deletes the default layout file and clears CurrentLayout, then reloads without saving or
   ''' restoring a layout, so columns come back as FormatGrid sets them.
   ''' </summary>
   Private Sub tbbLayoutRestore_Click(sender As Object, e As RoutedEventArgs) Handles tbbLayoutRestore.Click
      If IO.File.Exists(AppDataPath & "TableLayout.xml") Then
         IO.File.Delete(AppDataPath & "TableLayout.xml")
      End If
      CurrentLayout = ""
      RefreshData(False)
   End Sub

#End Region

#Region " Toolbar: Tools"

   Private Sub tbbColumnSize_Click(sender As Object, e As RoutedEventArgs) Handles tbbColumnSize.Click
      Cursor = Cursors.Wait
      GridView1.BestFitColumns()
      Cursor = Nothing
   End Sub

   ''' <summary>
   ''' The navigation buttons read this state to decide whether to reselect a whole row or a single
   ''' cell.
   ''' </summary>
   Private Sub tbbFullRow_Click(sender As Object, e As RoutedEventArgs) Handles tbbFullRow.Click
      If tbbFullRow.IsChecked Then
         Grid1.SelectionMode = MultiSelectMode.Row
      Else
         Grid1.SelectionMode = MultiSelectMode.Cell
      End If
   End Sub

   Private Sub tbbZebra_Click(sender As Object, e As RoutedEventArgs) Handles tbbZebra.Click
      If tbbZebra.IsChecked Then
         GridView1.AlternateRowBackground = Brushes.WhiteSmoke
      Else
         GridView1.AlternateRowBackground = Nothing
      End If
   End Sub

   ''' <summary>
   ''' While the sidebar is hidden, its column width is kept in panSidebar.Tag, with 200 on first
   ''' show. For example, if the column was widened to 260 and then hidden, showing it again
   ''' restores 260.
   ''' </summary>
   Private Sub tbbSidebar_Click(sender As Object, e As RoutedEventArgs) Handles tbbSidebar.Click
      If tbbSidebar.IsChecked Then
         If panSidebar.Tag Is Nothing Then panSidebar.Tag = 200
         panSidebar.Visibility = Visibility.Visible
         grdMain.ColumnDefinitions(1).Width = New GridLength(CDbl(panSidebar.Tag))
      Else
         panSidebar.Visibility = Visibility.Hidden
         panSidebar.Tag = grdMain.ColumnDefinitions(1).Width.Value
         grdMain.ColumnDefinitions(1).Width = New GridLength(0)
      End If
   End Sub

#End Region

#Region " Toolbar: Find"

   ''' <summary>
   ''' The summary items are added once, on the first enable; later clicks only show or hide them.
   ''' Feet and Fahrenheit use Custom items so Grid1_CustomSummary can convert units; metric values
   ''' use the built-in Max, Min and Average items on the stored numbers.
   ''' </summary>
   Private Sub tbbSummary_Click(sender As Object, e As RoutedEventArgs) Handles tbbSummary.Click
      GridView1.ShowTotalSummary = tbbSummary.IsChecked

      If Grid1.TotalSummary.Count = 0 AndAlso tbbSummary.IsChecked Then
         Grid1.TotalSummary.Add(SummaryItemType.Count, "Number")
         Grid1.TotalSummary.Add(SummaryItemType.Max, "Divetime")
         Grid1.TotalSummary.Add(SummaryItemType.Min, "Divetime")
         Grid1.TotalSummary.Add(SummaryItemType.Average, "Divetime")
         ' In a single-line If, every colon-separated statement after Else belongs to the Else
         ' branch, so the three metric Depth items are added only when UnitFeet is off.
         If UnitFeet Then Grid1.TotalSummary.Add(SummaryItemType.Custom, "Depth") Else Grid1.TotalSummary.Add(SummaryItemType.Max, "Depth") : Grid1.TotalSummary.Add(SummaryItemType.Min, "Depth") : Grid1.TotalSummary.Add(SummaryItemType.Average, "Depth")
         If UnitFahrenh Then
            Grid1.TotalSummary.Add(SummaryItemType.Custom, "Watertemp")
            Grid1.TotalSummary.Add(SummaryItemType.Custom, "Airtemp")
         Else
            Grid1.TotalSummary.Add(SummaryItemType.Max, "Watertemp") : Grid1.TotalSummary.Add(SummaryItemType.Min, "Watertemp") : Grid1.TotalSummary.Add(SummaryItemType.Average, "Watertemp")
            Grid1.TotalSummary.Add(SummaryItemType.Max, "Airtemp") : Grid1.TotalSummary.Add(SummaryItemType.Min, "Airtemp") : Grid1.TotalSummary.Add(SummaryItemType.Average, "Airtemp")
         End If
      End If
   End Sub

   Private Sub tbbGroup_Click(sender As Object, e As RoutedEventArgs) Handles tbbGroup.Click
      GridView1.ShowGroupPanel = Not GridView1.ShowGroupPanel
   End Sub

   Private Sub tbbSearch_Click(sender As Object, e As RoutedEventArgs) Handles tbbSearch.Click
      If GridView1.ActualShowSearchPanel Then
         GridView1.HideSearchPanel()
      Else
         GridView1.ShowSearchPanel(True)
      End If
   End Sub

   ''' <summary>
   ''' Opens at most one non-modal search window at a time, and only when the grid has rows and
   ''' columns. The location list offers the table name and the column of the first selected cell,
   ''' or the first visible column when nothing is selected.
   ''' </summary>
   Private Sub tbbReplace_Click(sender As Object, e As RoutedEventArgs) Handles tbbReplace.Click
      If FormIsOpen(frmSearch) Then Exit Sub
      If Grid1.VisibleRowCount <= 0 OrElse GridView1.VisibleColumns.Count <= 0 Then Exit Sub

      frmSearch = New frmTableSearch
      ' Fill location combobox
      frmSearch.cmbLocation.Items.Clear()
      frmSearch.cmbLocation.Items.Add(CurData.ToString())
      If GridView1.GetSelectedCells().Count > 0 Then
         frmSearch.cmbLocation.Items.Add(GridView1.GetSelectedCells()(0).Column.HeaderCaption)
      Else
         frmSearch.cmbLocation.Items.Add(GridView1.VisibleColumns(0).HeaderCaption)
      End If
      ' Set start page in edit mode, e.g. search only is enabled
      If EditMode Then
         frmSearch.StartWithReplace = True
      Else
         frmSearch.StartWithReplace = False
      End If
      frmSearch.ReplaceEnabled = tbbEditMode.IsChecked
      frmSearch.Owner = Me
      frmSearch.Show()

   End Sub

   ''' <summary>
   ''' At most one filter dialog is open at a time; it is non-modal and placed next to this window,
   ''' and its FilterChanged event reloads the table below.
   ''' </summary>
   Private Sub tbbFilter_Click(sender As Object, e As RoutedEventArgs) Handles tbbFilter.Click
      If FormIsOpen(FilterDlg) Then Exit Sub

      FilterDlg = New frmFilter(TableName)
      FilterDlg.ShowResults = True
      FilterDlg.Results = Grid1.VisibleRowCount
      Logbook.Filter.SetWindowPosition(Me, FilterDlg)
      FilterDlg.Owner = Me
      FilterDlg.Show()
   End Sub

#End Region

#Region " Toolbar: Edit Mode"

   ''' <summary>
   ''' CancelUnregistered can refuse edit mode, in which case the button is unchecked again.
   ''' Otherwise the edit-only commands follow the check state. When leaving edit mode with unsaved
   ''' changes, the user is asked to apply them before the reload, so answering No discards them.
   ''' </summary>
   Private Sub tbbEditMode_Click(sender As Object, e As RoutedEventArgs) Handles tbbEditMode.Click
      If CancelUnregistered() Then
         tbbEditMode.IsChecked = False
         Exit Sub
      End If

      EditMode = tbbEditMode.IsChecked
      tbbApply.Visibility = BooleanToVisibility(tbbEditMode.IsChecked)

      ' Menus
      tbbAddRows.IsEnabled = tbbEditMode.IsChecked
      tbbRenumber.IsEnabled = tbbEditMode.IsChecked And CurData = eDataType.Logbook
      tbbPaste.IsEnabled = tbbEditMode.IsChecked
      cmnuPaste.IsEnabled = tbbEditMode.IsChecked
      cmnuDelRow.IsEnabled = tbbEditMode.IsChecked
      cmnuRenumber.IsEnabled = tbbEditMode.IsChecked And CurData = eDataType.Logbook

      ' Keeps an open search window's replace option in step with edit mode.
      If frmSearch.Visibility = Visibility.Visible Then
         frmSearch.ReplaceEnabled = tbbEditMode.IsChecked
      End If
      If Not tbbEditMode.IsChecked AndAlso DataChanged Then
         If MessageBox.Show(lngDLL.LoadText(18109), Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            ApplyChanges()
         End If
      End If
      ' The reload is needed because edit mode selects every column and uses different grid
      ' settings than browse mode.
      LoadData()

   End Sub

   ''' <summary>
   ''' Saves only after confirmation; pending edits otherwise stay in the DataSet.
   ''' </summary>
   Private Sub tbbApply_Click(sender As Object, e As RoutedEventArgs) Handles tbbApply.Click
      If MessageBox.Show(lngDLL.LoadText(18109), Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
         ApplyChanges()
      End If
   End Sub

#End Region

#End Region

#Region " Data Changed Event"

   ''' <summary>
   ''' Raised after each ApplyChanges with this window as the source.
   ''' </summary>
   Public Event DataHasChanged(ByVal SourceForm As Window)

#End Region

#End Region

#Region " Subs and Functions"

   ''' <summary>
   ''' Data menu headers are set by position, so the order of items in tbbData must match the order
   ''' of texts here.
   ''' </summary>
   Private Sub Translate()
      With lngDLL
         Title = .LoadText(3000) & " - " & .LoadText(2114)
         CType(tbbData.Items(0), MenuItem).Header = .LoadText(2114)
         CType(tbbData.Items(1), MenuItem).Header = .LoadText(2123)
         CType(tbbData.Items(2), MenuItem).Header = .LoadText(2124)
         CType(tbbData.Items(3), MenuItem).Header = .LoadText(2125)
         CType(tbbData.Items(4), MenuItem).Header = .LoadText(2126)
         CType(tbbData.Items(5), MenuItem).Header = .LoadText(2066)
         CType(tbbData.Items(6), MenuItem).Header = .LoadText(4586)
         CType(tbbData.Items(7), MenuItem).Header = .LoadText(4587)
         CType(tbbData.Items(8), MenuItem).Header = .LoadText(4594)
         CType(tbbData.Items(9), MenuItem).Header = .LoadText(13033)
         cmnuCopy.Header = .LoadText(18096)
         cmnuPaste.Header = .LoadText(18232)
         cmnuSelRow.Header = .LoadText(3018)
         cmnuSelCol.Header = .LoadText(3019)
         cmnuSelectAll.Header = .LoadText(18289)
         cmnuDelRow.Header = .LoadText(3020)
         cmnuRenumber.Header = .LoadText(3021)
         tbbData.Text = .LoadText(3009)
         tbbRefresh.Text = .LoadText(5203)
         tbbRefresh.ToolTip = GetShortcutString(.LoadText(5203), System.Windows.Forms.Shortcut.F5)
         tbbLogbook.ToolTip = .LoadText(11057)
         tbbFirst.ToolTip = .LoadText(3010)
         tbbPrevious.ToolTip = .LoadText(3011)
         tbbNext.ToolTip = .LoadText(3012)
         tbbLast.ToolTip = .LoadText(3013)
         tbbCopy.ToolTip = .LoadText(18096)
         tbbPaste.ToolTip = .LoadText(18232)
         tbbAddRows.ToolTip = .LoadText(3042)
         tbbRenumber.ToolTip = .LoadText(3021)
         tbbLayoutOpen.ToolTip = .LoadText(18239) & ": " & .LoadText(4557)
         tbbLayoutSave.ToolTip = .LoadText(18239) & ": " & .LoadText(4555)
         tbbLayoutRestore.ToolTip = .LoadText(18239) & ": " & .LoadText(18236)
         tbbFullRow.ToolTip = .LoadText(3004)
         tbbZebra.ToolTip = .LoadText(3007)
         tbbSidebar.Text = .LoadText(3014)
         tbbColumnSize.ToolTip = .LoadText(3008)
         tbbGroup.ToolTip = GetShortcutString(.LoadText(3043), System.Windows.Forms.Shortcut.CtrlG)
         tbbSearch.ToolTip = GetShortcutString(.LoadText(2072), System.Windows.Forms.Shortcut.CtrlF)
         tbbReplace.ToolTip = .LoadText(3015)
         tbbSummary.ToolTip = .LoadText(3044)
         tbbFilter.ToolTip = .LoadText(21121, True)
         tbbEditMode.Text = .LoadText(3016)
         tbbApply.Text = .LoadText(3017)
      End With
   End Sub

   ''' <summary>
   ''' Offers to save unsaved edits before reloading; tbbLayoutRestore passes False so no layout
   ''' file is written or read.
   ''' </summary>
   Public Sub RefreshData(Optional SaveLayout As Boolean = True)
      If EditMode AndAlso DataChanged AndAlso MessageBox.Show(lngDLL.LoadText(18109), Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
         ApplyChanges()
      End If
      LoadData(SaveLayout)
   End Sub

   ''' <summary>
   ''' In edit mode the query selects every column of the source table; in browse mode it selects a
   ''' fixed list. Every query gets the filter from SQL.CombineWhere and a sort on the table's name
   ''' column; Brevets sorts by a user setting with "CertDate DESC" as the default.
   ''' </summary>
   Private Sub LoadData(Optional SaveLayout As Boolean = True)

      Dim SqlText As String = ""

      ' Get SQL Statement
      Cursor = Cursors.Wait
      Select Case CurData
         Case eDataType.Logbook
            TableName = "Logbook"
            If EditMode Then
               SqlText = "SELECT * FROM Logbook" & SQL.CombineWhere(WhereString) & " ORDER BY Number"
            Else
               ' Loaded here, before binding, because browse-mode display text maps the coded
               ' Logbook values through these lists.
               VisibilityList = Logbook.Collections.GetVisibilityList
               TankTypeList = Logbook.Collections.GetTankTypeList
               SupplyList = Logbook.Collections.GetSupplyList
               EntryList = Logbook.Collections.GetEntryList
               WaterTypeList = Logbook.Collections.GetWaterTypeList
               SqlText = "SELECT ID, Number, Divedate, Entrytime, Surfint, Country, City, Place, Divetime, Depth, " &
                     "Buddy, Water, Entry, SupplyType, Tanktype, Tanksize, PresS, PresE, PresW, O2, He, DblTank, " &
                     "MinPPO2, MaxPPO2, Gas, Weather, UWCurrent, Surface, Visibility, VisHor, VisVer, " &
                     "Airtemp, Watertemp, Weight, Deco, Decostops, Rep, Altitude, Divesuit, " &
                     "Computer, DepthAvg, RepNumber, CNS, PGStart, PGEnd, Divemaster, Boat, Rating, " &
                     "DesaturationTime, NoFlyTime, ScrubberTime " &
                     "FROM Logbook" & SQL.CombineWhere(WhereString) & " ORDER BY Number"
            End If

         Case eDataType.Country
            TableName = "Country"
            If EditMode Then
               SqlText = "SELECT * FROM Country" & SQL.CombineWhere(WhereString) & " ORDER BY Country"
            Else
               SqlText = "SELECT ID, Country, Gmt, Currency, CurFactor, Comments, FlagPath FROM Country" & SQL.CombineWhere(WhereString) & " ORDER By Country"
            End If

         Case eDataType.City
            TableName = "City"
            If EditMode Then
               SqlText = "SELECT * FROM City" & SQL.CombineWhere(WhereString) & " ORDER BY City"
            Else
               SqlText = "SELECT ID, City, Type, Comments, MapPath FROM City" & SQL.CombineWhere(WhereString) & " ORDER BY City"
            End If

         Case eDataType.Place
            TableName = "Place"
            If EditMode Then
               SqlText = "SELECT * FROM Place" & SQL.CombineWhere(WhereString) & " ORDER BY Place"
            Else
               SqlText = "SELECT ID, Place, Lat, Lon, Rating, MaxDepth, Water, Altitude, WaterName, Difficulty, Comments, MapPath FROM Place" & SQL.CombineWhere(WhereString) & " ORDER BY Place"
            End If

         Case eDataType.Buddy
            TableName = "Buddy"
            If EditMode Then
               SqlText = "SELECT * FROM Buddy" & SQL.CombineWhere(WhereString) & " ORDER BY FirstName"
            Else
               SqlText = "SELECT ID, FirstName, LastName, Street, Address2, Zip, City, State, Country, Phone, Mobile, Fax, Email, URL, " &
                     "Birthdate, Comments, PhotoPath " &
                     "FROM Buddy" & SQL.CombineWhere(WhereString) & " ORDER BY FirstName"
            End If

         Case eDataType.Equipment
            TableName = "Equipment"
            If EditMode Then
               SqlText = "SELECT * FROM Equipment" & SQL.CombineWhere(WhereString) & " ORDER BY Object"
            Else
               SqlText = "SELECT ID, Object, Manufacturer, Serial, DateP, DateR, DateRN, O2ServiceDate, Warranty, Shop, Price, " &
                     "Weight, Inactive, Comments, PhotoPath FROM Equipment" & SQL.CombineWhere(WhereString) & " ORDER BY Object"
            End If

         Case eDataType.Shop
            TableName = "Shop"
            If EditMode Then
               SqlText = "SELECT * FROM Shop" & SQL.CombineWhere(WhereString) & " ORDER BY ShopName"
            Else
               SqlText = "SELECT ID, ShopName, ShopType, Street, Address2, Zip, City, State, Country, Phone, Mobile, Fax, Email, URL, " &
                     "Comments, PhotoPath, Rating " &
                     "FROM Shop" & SQL.CombineWhere(WhereString) & " ORDER BY ShopName"
            End If

         Case eDataType.Trip
            TableName = "Trip"
            If EditMode Then
               SqlText = "SELECT * FROM Trip" & SQL.CombineWhere(WhereString) & " ORDER BY TripName"
            Else
               SqlText = "SELECT ID, TripName, StartDate, EndDate, PhotoPath, Comments, Rating FROM Trip" & SQL.CombineWhere(WhereString) & " ORDER BY TripName"
            End If

         Case eDataType.Fish
            TableName = "Fish"
            If EditMode Then
               SqlText = "SELECT * FROM Fish" & SQL.CombineWhere(WhereString) & " ORDER BY CommonName"
            Else
               SqlText = "SELECT ID, CommonName, CommonCat, ScientificName, Kingdom, Phylum, Class, Ord, Family, Genus, " &
                     "URL, PhotoPath, Comments FROM Fish" & SQL.CombineWhere(WhereString) & " ORDER BY CommonName"
            End If

         Case eDataType.Brevets
            TableName = "Brevets"
            If EditMode Then
               ' The Brevets sort clause comes from settings and is appended to the query text as
               ' it stands.
               SqlText = "SELECT * FROM Brevets" & SQL.CombineWhere(WhereString) & " ORDER BY " & Settings.GetString("User", "BrevetSort", "CertDate DESC")
            Else
               SqlText = "SELECT ID, Brevet, Org, CertDate, Number, Instructor, InstructorNo, Scan1Path, Scan2Path FROM Brevets" & SQL.CombineWhere(WhereString) & " ORDER BY " & Settings.GetString("User", "BrevetSort", "CertDate DESC")
            End If

      End Select

      ' Load Data
      If Not SqlText = "" Then
         LogDB.LoadData(SqlText, DBTableName)
         DBSet = LogDB.DBDataSet
         DBAdapt = LogDB.DBDataAdapterOle

         ' The current layout is saved before the rebind and restored after it, so the user's
         ' column order and sizes carry over. When switching tables, the layout saved from the
         ' previous table is the one restored onto the new table.
         If SaveLayout Then
            If CurrentLayout = "" Then
               Grid1.SaveLayoutToXml(AppDataPath & "TableLayout.xml")
            Else
               Grid1.SaveLayoutToXml(CurrentLayout)
            End If
         End If

         ' ItemsSource is cleared and rebound inside Begin/EndDataUpdate, and FormatGrid runs
         ' before EndDataUpdate so its settings land on the new columns in the same update.
         Grid1.BeginDataUpdate()
         Grid1.ItemsSource = Nothing
         Grid1.ItemsSource = DBSet.Tables(DBTableName)

         FormatGrid()

         Grid1.EndDataUpdate()

         If SaveLayout Then
            If CurrentLayout = "" Then
               Grid1.RestoreLayoutFromXml(AppDataPath & "TableLayout.xml")
            Else
               Grid1.RestoreLayoutFromXml(CurrentLayout)
            End If
         End If

         ' The sidebar is cleared because no row of the new data has been selected yet.
         Profile1.Visibility = Visibility.Hidden
         picSidebarBorder.Visibility = Visibility.Hidden
         txtSidebar.Text = ""
      Else
         Grid1.ItemsSource = Nothing
      End If

      ' Reset all things
      DataChanged = False
      Cursor = Nothing
   End Sub

   ''' <summary>
   ''' Sets the table to show and reloads with layout saving on.
   ''' </summary>
   Private Sub LoadData(DataType As eDataType)
      CurData = DataType
      LoadData()
   End Sub

   ''' <summary>
   ''' Does nothing when the grid has no columns. In edit mode it turns on editing with a new-item
   ''' row at the bottom and sets editors for Updated, Comments and the Logbook time and profile
   ''' columns. In browse mode it hides ID, makes the grid read-only and sets Logbook column widths.
   ''' </summary>
   Private Sub FormatGrid()

      If Grid1.Columns.Count = 0 Then Exit Sub

      If EditMode Then
         ' Basic formats for all columns
         GridView1.AllowEditing = True
         GridView1.NewItemRowPosition = NewItemRowPosition.Bottom
         GridView1.EditorButtonShowMode = EditorButtonShowMode.ShowOnlyInEditor
         GridView1.EditorShowMode = DevExpress.Xpf.Core.EditorShowMode.Default

         ' Basic columns (Updated)
         Dim settings = New DevExpress.Xpf.Editors.Settings.DateEditSettings()
         ' The "G" mask shows Updated as a general date and time in both display and editing.
         settings.Mask = "G"
         settings.MaskUseAsDisplayFormat = True
         Grid1.Columns("Updated").EditSettings = settings

         ' Basic columns (Comments)
         Dim settingsmemo As DevExpress.Xpf.Editors.Settings.MemoEditSettings = Nothing
         ' "Is Nothing = False" means the table has a Comments column; tables without one skip
         ' this.
         If Grid1.Columns("Comments") Is Nothing = False Then
            settingsmemo = New DevExpress.Xpf.Editors.Settings.MemoEditSettings()
            settingsmemo.MemoVerticalScrollBarVisibility = ScrollBarVisibility.Auto
            settingsmemo.MemoHorizontalScrollBarVisibility = ScrollBarVisibility.Auto
            settingsmemo.MemoAcceptsReturn = True
            settingsmemo.MemoAcceptsTab = True
            settingsmemo.ShowIcon = False
            Grid1.Columns("Comments").EditSettings = settingsmemo
         End If

         Select Case CurData
            Case eDataType.Logbook
               ' Entrytime
               Dim settings2 = New DevExpress.Xpf.Editors.Settings.DateEditSettings()
               ' Entrytime is edited as a short time value.
               settings2.Mask = "t"
               settings2.MaskUseAsDisplayFormat = True
               Grid1.Columns("Entrytime").EditSettings = settings2

               ' Profile
               Dim settingsProfile = New DevExpress.Xpf.Editors.Settings.MemoEditSettings()
               settingsProfile.MemoVerticalScrollBarVisibility = ScrollBarVisibility.Auto
               settingsProfile.MemoHorizontalScrollBarVisibility = ScrollBarVisibility.Auto
               settingsProfile.MemoAcceptsReturn = False
               settingsProfile.MemoAcceptsTab = False
               settingsProfile.ShowIcon = True
               settingsProfile.MemoTextWrapping = TextWrapping.Wrap
               settingsProfile.PopupWidth = 400.0
               settingsProfile.PopupHeight = 250.0
               Grid1.Columns("Profile").EditSettings = settingsProfile
               Grid1.Columns("Profile2").EditSettings = settingsProfile
               Grid1.Columns("Profile3").EditSettings = settingsProfile
               Grid1.Columns("Profile4").EditSettings = settingsProfile
               Grid1.Columns("Profile5").EditSettings = settingsProfile

         End Select

      Else
         ' Basic formats for all columns
         Grid1.Columns("ID").Visible = False
         ' ShowGroupPanel is set again further down; False is the value that stays.
         GridView1.ShowGroupPanel = True
         GridView1.AllowEditing = False
         GridView1.NewItemRowPosition = NewItemRowPosition.None
         GridView1.AllowScrollAnimation = False
         GridView1.AllowPerPixelScrolling = True
         GridView1.AllowCascadeUpdate = False
         GridView1.AllowHorizontalScrollingVirtualization = True
         GridView1.ScrollAnimationMode = ScrollAnimationMode.EaseOut
         GridView1.ShowAutoFilterRow = False
         GridView1.ShowFixedTotalSummary = False
         GridView1.ShowGroupPanel = False
         GridView1.BestFitMode = DevExpress.Xpf.Core.BestFitMode.VisibleRows

         ' Basic columns (Comments)
         Dim settingsmemo As DevExpress.Xpf.Editors.Settings.MemoEditSettings = Nothing
         If Grid1.Columns("Comments") Is Nothing = False Then
            settingsmemo = New DevExpress.Xpf.Editors.Settings.MemoEditSettings
            settingsmemo.ShowIcon = False
            Grid1.Columns("Comments").EditSettings = settingsmemo
         End If

         Select Case CurData
            Case eDataType.Logbook
               Grid1.Columns("Number").Width = 55.0
               Grid1.Columns("Divedate").Width = 75.0
               Grid1.Columns("Entrytime").Width = 60.0
               Grid1.Columns("Surfint").Width = 50.0
               Grid1.Columns("Divetime").Width = 60.0
               Grid1.Columns("Depth").Width = 50.0
               Grid1.Columns("Water").Width = 80.0
               Grid1.Columns("Entry").Width = 80.0
               Grid1.Columns("SupplyType").Width = 80.0
               Grid1.Columns("Tanktype").Width = 80.0
               Grid1.Columns("Tanksize").Width = 55.0
               Grid1.Columns("PresS").Width = 55.0
               Grid1.Columns("PresE").Width = 55.0
               Grid1.Columns("PresW").Width = 55.0
               Grid1.Columns("O2").Width = 45.0
               Grid1.Columns("He").Width = 45.0
               Grid1.Columns("DblTank").Width = 60.0
               Grid1.Columns("MinPPO2").Width = 65.0
               Grid1.Columns("MaxPPO2").Width = 65.0
               Grid1.Columns("Airtemp").Width = 55.0
               Grid1.Columns("Watertemp").Width = 70.0
               Grid1.Columns("Weight").Width = 50.0
               Grid1.Columns("Deco").Width = 45.0
               Grid1.Columns("Decostops").Width = 50.0
               Grid1.Columns("Rep").Width = 45.0
               Grid1.Columns("DepthAvg").Width = 65.0
               Grid1.Columns("RepNumber").Width = 50.0
               Grid1.Columns("CNS").Width = 50.0
               Grid1.Columns("PGStart").Width = 55.0
               Grid1.Columns("PGEnd").Width = 50.0
               Grid1.Columns("Rating").Width = 50.0
               Grid1.Columns("DesaturationTime").Width = 50.0
               Grid1.Columns("NoFlyTime").Width = 50.0
               Grid1.Columns("ScrubberTime").Width = 50.0

               'EditSettings
               Grid1.Columns("Tanktype").EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.HorizontalContentAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default}
               Grid1.Columns("SupplyType").EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.HorizontalContentAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default}
               Grid1.Columns("Visibility").EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.HorizontalContentAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default}
               Grid1.Columns("Water").EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.HorizontalContentAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default}
               Grid1.Columns("Entry").EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.HorizontalContentAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Default}

         End Select

      End If

   End Sub

   ''' <summary>
   ''' Two cases. When one clipboard value and several selected cells are present, that value goes
   ''' into every selected cell. Otherwise the clipboard block is laid out tab by tab and line by
   ''' line from the top-left selected cell. For example, "a&lt;Tab&gt;b" and "c&lt;Tab&gt;d" pasted
   ''' at visible row 2, column 1 put a and b into row 2, columns 1 and 2, and c and d into row 3.
   ''' </summary>
   Private Sub PasteData()

      Dim CurSingleRow As String()
      Dim CopiedColumns As String()
      Dim x, i, colidx As Integer
      Dim copy_colstart, copy_rowstart, paste_colstart As Integer
      Dim cols As New Dictionary(Of Integer, String)

      ' Windows Paste in selected multible Cells
      Dim CopiedRows As String() = System.Windows.Clipboard.GetText.Trim.Split(System.Environment.NewLine)
      CopiedColumns = CopiedRows(0).Split(Microsoft.VisualBasic.vbTab)
      If GridView1.GetSelectedCells.Count > 1 And CopiedRows.Length = 1 And CopiedColumns.Length = 1 Then
         For Each cell As GridCell In GridView1.GetSelectedCells
            Try
               Grid1.SetCellValue(cell.RowHandle, cell.Column.FieldName, CopiedRows(0))
            Catch ex As Exception :   End Try
         Next
      Else
         ' Look for selected start point
         If GridView1.GetSelectedCells.Count >= 1 Then
            ' Starting at the maximum row and column lets the loop keep the smallest visible
            ' indices, the top-left of the selection. With no selection both stay 0, so pasting
            ' starts at the first row and column.
            copy_rowstart = Grid1.VisibleRowCount
            copy_colstart = GridView1.VisibleColumns.Count
            For Each cell As GridCell In GridView1.GetSelectedCells()
               x = Grid1.GetRowVisibleIndexByHandle(cell.RowHandle) ' Get Visible Index
               If x < copy_rowstart Then copy_rowstart = x
               If cell.Column.VisibleIndex < copy_colstart Then copy_colstart = cell.Column.VisibleIndex
            Next
         End If

         ' Paste at the end if last row is selected
         If GridView1.FocusedRowHandle = GridControl.NewItemRowHandle Then
            copy_rowstart = Grid1.GetRowHandleByVisibleIndex(Grid1.VisibleRowCount - 2) + 1
         End If

         ' Fill Colname dictionary with displayed columns
         For Each gvColumn As GridColumn In GridView1.VisibleColumns
            cols.Add(gvColumn.VisibleIndex, gvColumn.FieldName)
         Next

         ' Start copy from selected or top left first
         For i = 0 To CopiedRows.Length - 1
            ' Empty lines, such as one left by a trailing newline, are skipped without advancing
            ' the target row.
            If CopiedRows(i) <> "" Then   ' We got row by row from copy buffer, check if something is there to copy
               CurSingleRow = CopiedRows(i).Split(Microsoft.VisualBasic.vbTab) ' Put this row individually cell by cell into a collection
               paste_colstart = copy_colstart
               For colidx = 0 To CurSingleRow.Length - 1
                  ' Values beyond the last visible column are dropped.
                  If paste_colstart > GridView1.VisibleColumns.Count - 1 Then
                     Exit For
                  End If
                  Try
                     ' A value that cannot be stored in its column is skipped and the rest of the
                     ' paste continues; leading whitespace is trimmed from each value.
                     Grid1.SetCellValue(Grid1.GetRowHandleByVisibleIndex(copy_rowstart), cols(paste_colstart), CurSingleRow(colidx).TrimStart())
                  Catch ex As Exception : End Try
                  paste_colstart += 1
               Next
               ' Pasting stops once the target row reaches visible index VisibleRowCount - 2, so
               ' extra clipboard lines beyond that are ignored.
               If copy_rowstart >= Grid1.VisibleRowCount - 2 Then
                  Exit For
               Else
                  copy_rowstart += 1
               End If
            End If
         Next
      End If

      Grid1.RefreshData()

   End Sub

   ''' <summary>
   ''' A quick backup is taken before writing. The active editor is committed first so a value still
   ''' being typed is part of the rows sent to UpdateData. Listeners are notified afterwards and the
   ''' table is marked clean.
   ''' </summary>
   Private Sub ApplyChanges()
      Backup.QuickBackup()

      GridView1.CommitEditing()
      Common.LogDB.UpdateData(DBSet, DBTableName, DBAdapt)

      RaiseEvent DataHasChanged(Me)
      DataChanged = False
   End Sub

   ''' <summary>
   ''' Deletes whole rows only when every visible cell of each selected row is selected, meaning the
   ''' selected cell count equals rows times visible columns. For example, 2 rows with 5 columns
   ''' deletes at 10 selected cells; at 7 it only clears those cells. Rows are deleted from last to
   ''' first so the remaining handles stay valid.
   ''' </summary>
   Private Sub DeleteSelectedRows()

      ' Get all selected RowHandles
      Dim rows As New List(Of Integer)(Grid1.GetSelectedRowHandles)
      Dim i As Integer
      Dim SelectedCount As Integer = GridView1.GetSelectedCells().Count

      ' Delete only when all cells in a row are selected
      If SelectedCount = rows.Count * GridView1.VisibleColumns.Count Then
         GridView1.Grid.BeginDataUpdate()
         For i = rows.Count - 1 To 0 Step -1
            GridView1.DeleteRow(rows.Item(i))
         Next
         GridView1.Grid.EndDataUpdate()
         DataChanged = True
         Exit Sub
      End If

      ' Otherwise delete only the selected cells
      If SelectedCount > 0 Then
         For Each cell As GridCell In GridView1.GetSelectedCells()
            Try
               Select Case Type.GetTypeCode(cell.Column.FieldType)
                  Case TypeCode.Boolean
                     Grid1.SetCellValue(cell.RowHandle, cell.Column.FieldName, False)
                  Case TypeCode.String : Grid1.SetCellValue(cell.RowHandle, cell.Column.FieldName, "")
                  Case Else
                     Grid1.SetCellValue(cell.RowHandle, cell.Column.FieldName, DBNull.Value)
               End Select
            Catch ex As Exception : End Try
         Next
      End If

   End Sub

#End Region

#Region "        Grid: Diverlog"

   ''' <summary>
   ''' Fills the sidebar for the focused row: a dive profile and comments for Logbook, and for the
   ''' other tables an image from the row's path column together with its comments.
   ''' </summary>
   Private Sub Grid1_SelectedItemChanged(sender As Object, e As SelectedItemChangedEventArgs) Handles Grid1.SelectedItemChanged

      If Grid1.VisibleRowCount = 0 OrElse GridView1.VisibleColumns.Count = 0 Then Exit Sub
      picSidebar.Source = Nothing
      CurRowHandle = GridView1.FocusedRowHandle

      Select Case CurData
         Case eDataType.Logbook
            Profile1.Visibility = Visibility.Visible
            picSidebarBorder.Visibility = Visibility.Hidden
            Try
               If Grid1.GetFocusedRowCellValue("ID") Is Nothing Then Exit Sub
               ' Comments and profile data are not in the browse column list, so they are read by
               ' ID in a separate query. Any failure leaves an empty profile and no comments.
               LogDB.LoadData("SELECT Comments, ProfileInt, Profile FROM Logbook WHERE ID=" & Grid1.GetFocusedRowCellValue("ID").ToString(), "Logbook")
               ' The stored profile text goes into index 1 of the builder, with the stored
               ' interval, before values are calculated for the chart.
               ProfileB(1) = Format.ToNormalString(LogDB.DBTable.Rows(0)("Profile"))
               ProfileB.Interval = Format.ToNumericInt(LogDB.DBTable.Rows(0)("ProfileInt"))
               ProfileB.CalcValues()
               Profile1.ProfileB = ProfileB
               Profile1.Refresh(True)
               txtSidebar.Text = RTF.ToText(Format.ToNormalString(LogDB.DBTable.Rows(0)("Comments")))
            Catch ex As Exception
               ProfileB.Clear()
               ProfileB.CalcValues()
               Profile1.ProfileB = ProfileB
               txtSidebar.Text = ""
            End Try

         Case eDataType.Country
            Try
               Profile1.Visibility = Visibility.Hidden
               picSidebarBorder.Visibility = Visibility.Visible
               ' When either the path or the comments is Nothing the handler exits early, leaving
               ' no image and the cursor unchanged.
               If Grid1.GetFocusedRowCellValue("FlagPath") Is Nothing OrElse Grid1.GetFocusedRowCellValue("Comments") Is Nothing Then Exit Sub
               picSidebar.Source = GetImageFromFile(Grid1.GetFocusedRowCellValue("FlagPath").ToString())
               txtSidebar.Text = Grid1.GetFocusedRowCellValue("Comments").ToString()
            Catch ex As Exception : End Try

         Case eDataType.City, eDataType.Place
            Try
               Profile1.Visibility = Visibility.Hidden
               picSidebarBorder.Visibility = Visibility.Visible
               If Grid1.GetFocusedRowCellValue("MapPath") Is Nothing OrElse Grid1.GetFocusedRowCellValue("Comments") Is Nothing Then Exit Sub
               picSidebar.Source = GetImageFromFile(Grid1.GetFocusedRowCellValue("MapPath").ToString())
               txtSidebar.Text = Grid1.GetFocusedRowCellValue("Comments").ToString()
            Catch ex As Exception : End Try

         Case eDataType.Buddy, eDataType.Equipment, eDataType.Shop, eDataType.Trip, eDataType.Fish
            Try
               Profile1.Visibility = Visibility.Hidden
               picSidebarBorder.Visibility = Visibility.Visible
               If Grid1.GetFocusedRowCellValue("PhotoPath") Is Nothing OrElse Grid1.GetFocusedRowCellValue("Comments") Is Nothing Then Exit Sub
               picSidebar.Source = GetImageFromFile(Grid1.GetFocusedRowCellValue("PhotoPath").ToString())
               txtSidebar.Text = Grid1.GetFocusedRowCellValue("Comments").ToString()
            Catch ex As Exception : End Try

         ' Brevets show only the first scan and no text.
         Case eDataType.Brevets
            Try
               Profile1.Visibility = Visibility.Hidden
               picSidebarBorder.Visibility = Visibility.Visible
               If Grid1.GetFocusedRowCellValue("Scan1Path") Is Nothing Then Exit Sub
               picSidebar.Source = GetImageFromFile(Grid1.GetFocusedRowCellValue("Scan1Path").ToString())
               txtSidebar.Text = ""
            Catch ex As Exception : End Try
      End Select

      ' Set Cursor relative to image visiblility
      If Not picSidebar.Source Is Nothing Then
         picSidebarBorder.Cursor = GetCursor("Tools/Resources/Magnifier.ico")
      Else
         picSidebarBorder.Cursor = Nothing
      End If

   End Sub

   ''' <summary>
   ''' Only the display text changes; the stored values stay in base units, so sorting, editing and
   ''' saving work on raw numbers. Null and DBNull keep the default text. In edit mode only
   ''' Entrytime is reformatted; in browse mode the Logbook columns follow the unit settings.
   ''' </summary>
   Private Sub Grid1_CustomColumnDisplayText(sender As Object, e As CustomColumnDisplayTextEventArgs) Handles Grid1.CustomColumnDisplayText

      If IsNothing(e.Value) OrElse IsDBNull(e.Value) Then Exit Sub

      If EditMode Then
         Select Case CurData
            Case eDataType.Logbook
               Select Case e.Column.FieldName
                  Case "Entrytime" : If IsDate(e.Value) Then e.DisplayText = CDate(e.Value).ToShortTimeString
               End Select
         End Select
      Else
         Select Case CurData
            Case eDataType.Logbook
               Select Case e.Column.FieldName
                  Case "Divedate" : If IsDate(e.Value) Then e.DisplayText = CDate(e.Value).ToShortDateString
                  Case "Entrytime" : If IsDate(e.Value) Then e.DisplayText = CDate(e.Value).ToShortTimeString
                  Case "Divetime" : e.DisplayText = ToDiveTimeString(e.Value, DiveTimeSeconds)
                  ' Metric values are rounded for display, for example a depth of 12.34 shows as
                  ' "12.3"; in feet they are converted and shown without decimals.
                  Case "Depth", "DepthAvg" : If UnitFeet Then e.DisplayText = CStr(Math.Round(Units.ToFeet(CSng(e.Value)), 0)) Else e.DisplayText = CStr(Math.Round(CSng(e.Value), 1))
                  Case "PresS", "PresE", "PresW" : If UnitPSI Then e.DisplayText = CStr(Math.Round(Units.ToPSI(CSng(e.Value)), 0)) Else e.DisplayText = CStr(Math.Round(CSng(e.Value), 0))
                  Case "Watertemp", "Airtemp" : If UnitFahrenh Then e.DisplayText = CStr(Math.Round(Units.ToFahrenheit(CSng(e.Value)), 1)) Else e.DisplayText = CStr(Math.Round(CSng(e.Value), 1))
                  ' Cubic feet use the same row's working pressure when it is numeric; in metric
                  ' the default text stays.
                  Case "Tanksize"
                     If UnitCuft Then
                        Dim presW = Grid1.GetCellValue(e.RowHandle, "PresW")
                        If IsNumeric(presW) Then
                           e.DisplayText = CStr(Math.Round(Units.ToCuFt(CSng(e.Value), CSng(presW)), 0))
                        Else
                           e.DisplayText = CStr(Math.Round(Units.ToCuFt(CSng(e.Value)), 0))
                        End If
                     End If
                  Case "Weight" : If UnitLbs Then e.DisplayText = CStr(Math.Round(Units.ToLbs(CSng(e.Value)), 0)) Else e.DisplayText = CStr(Math.Round(CSng(e.Value), 0))
                  ' A coded value in range shows the list entry at that index, for example
                  ' Tanktype 2 shows the third list name; a value out of range keeps its number.
                  Case "Tanktype" : If e.Value >= 0 AndAlso e.Value < TankTypeList.Count Then e.DisplayText = TankTypeList(CInt(e.Value))
                  Case "SupplyType" : If e.Value >= 0 AndAlso e.Value < SupplyList.Count Then e.DisplayText = SupplyList(CInt(e.Value))
                  Case "Visibility" : If e.Value >= 0 AndAlso e.Value < VisibilityList.Count Then e.DisplayText = VisibilityList(CInt(e.Value))
                  Case "Water" : If e.Value >= 0 AndAlso e.Value < WaterTypeList.Count Then e.DisplayText = WaterTypeList(CInt(e.Value))
                  Case "Entry" : If e.Value >= 0 AndAlso e.Value < EntryList.Count Then e.DisplayText = EntryList(CInt(e.Value))
                  ' The stored minutes become a TimeSpan, so 90 is formatted as one hour thirty.
                  Case "DesaturationTime", "NoFlyTime", "ScrubberTime" : e.DisplayText = ToSurfaceInterval(TimeSpan.FromMinutes(CDbl(e.Value)))
               End Select
         End Select
      End If

      ' Convert any bool field to 'true' or 'false'
      If e.Column.FieldType Is GetType(Boolean) Then
         e.DisplayText = e.Value.ToString
      End If

   End Sub


#End Region

#Region "       Grid: Summary"

   ''' <summary>
   ''' Runs only for the Custom items that tbbSummary_Click adds in feet or Fahrenheit mode, so
   ''' values are converted here. Start resets the accumulators and each Calculate step rewrites
   ''' TotalValue, so the last step leaves the text for all rows. For example, converted values 60
   ''' and 90 give Max=90.0, Min=60.0 and Avg=75.0.
   ''' </summary>
   Private Sub Grid1_CustomSummary(sender As Object, e As CustomSummaryEventArgs) Handles Grid1.CustomSummary

      Dim value As Double

      Select Case CType(e.Item, GridSummaryItem).FieldName
         Case "Depth"

            'Init
            If e.SummaryProcess = CustomSummaryProcess.Start Then
               SumDepthMax = 0
               SumDepthMin = Double.MaxValue
               SumDepthAvg = 0
               SumDepthAvgCount = 0
            End If

            'Calculate
            If e.SummaryProcess = CustomSummaryProcess.Calculate Then
               ' Empty values are skipped and are not counted in the average.
               If CType(e.FieldValue, Double?).HasValue Then
                  value = Units.ToFeet(CSng(e.FieldValue))
                  If value > SumDepthMax Then SumDepthMax = value
                  If value < SumDepthMin Then SumDepthMin = value
                  SumDepthAvg += value
                  SumDepthAvgCount += 1
               End If
               e.TotalValue = "Max=" & SumDepthMax.ToString("0.0") & vbNewLine
               e.TotalValue &= "Min=" & SumDepthMin.ToString("0.0") & vbNewLine
               e.TotalValue &= "Avg=" & (SumDepthAvg / SumDepthAvgCount).ToString("0.0")
            End If


         ' Same Start and Calculate pattern as Depth, converting to Fahrenheit.
         Case "Watertemp"

            'Init
            If e.SummaryProcess = CustomSummaryProcess.Start Then
               SumWTempMax = 0
               SumWTempMin = Double.MaxValue
               SumWTempAvg = 0
               SumWTempAvgCount = 0
            End If

            'Calculate
            If e.SummaryProcess = CustomSummaryProcess.Calculate Then
               If CType(e.FieldValue, Double?).HasValue Then
                  value = Units.ToFahrenheit(CSng(e.FieldValue))
                  If value > SumWTempMax Then SumWTempMax = value
                  If value < SumWTempMin Then SumWTempMin = value
                  SumWTempAvg += value
                  SumWTempAvgCount += 1
               End If
               e.TotalValue = "Max=" & SumWTempMax.ToString("0.0") & vbNewLine
               e.TotalValue &= "Min=" & SumWTempMin.ToString("0.0") & vbNewLine
               e.TotalValue &= "Avg=" & (SumWTempAvg / SumWTempAvgCount).ToString("0.0")
            End If

         ' Same Start and Calculate pattern as Watertemp, for air temperature.
         Case "Airtemp"

            'Init
            If e.SummaryProcess = CustomSummaryProcess.Start Then
               SumATempMax = 0
               SumATempMin = Double.MaxValue
               SumATempAvg = 0
               SumATempAvgCount = 0
            End If

            'Calculate
            If e.SummaryProcess = CustomSummaryProcess.Calculate Then
               If CType(e.FieldValue, Double?).HasValue Then
                  value = Units.ToFahrenheit(CSng(e.FieldValue))
                  If value > SumATempMax Then SumATempMax = value
                  If value < SumATempMin Then SumATempMin = value
                  SumATempAvg += value
                  SumATempAvgCount += 1
               End If
               e.TotalValue = "Max=" & SumATempMax.ToString("0.0") & vbNewLine
               e.TotalValue &= "Min=" & SumATempMin.ToString("0.0") & vbNewLine
               e.TotalValue &= "Avg=" & (SumATempAvg / SumATempAvgCount).ToString("0.0")
            End If

      End Select
   End Sub

#End Region

#Region " Grid: GridView1"

   ''' <summary>
   ''' Only edits in edit mode count. The edited row gets a UTC timestamp, and rows from the
   ''' new-item row get a UUID and an ID if they lack them.
   ''' </summary>
   Private Sub GridView1_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles GridView1.CellValueChanged
      If Not EditMode OrElse e.Row Is Nothing Then Exit Sub
      Dim row As System.Data.DataRowView = CType(e.Row, System.Data.DataRowView)

      DataChanged = True
      Try
         row("Updated") = DateTime.UtcNow
         If row("UUID") Is DBNull.Value Then row("UUID") = Guid.NewGuid()
         If row("ID") Is DBNull.Value Then row("ID") = Common.LogDB.GetNextID(DBSet.Tables(DBTableName))
         Grid1.RefreshRow(e.RowHandle)
      Catch ex As Exception : End Try

      'Multiupdate: Update all other selected rows
      If GridView1.GetSelectedCells.Count > 1 Then
         For Each cell As GridCell In GridView1.GetSelectedCells
            Try
               CType(Grid1.GetRow(cell.RowHandle), System.Data.DataRowView)(cell.Column.FieldName) = e.Value
               CType(Grid1.GetRow(cell.RowHandle), System.Data.DataRowView)("Updated") = Date.UtcNow
            Catch ex As Exception : End Try
         Next
      End If
   End Sub

   ''' <summary>
   ''' A row started in the new-item row also marks the table dirty.
   ''' </summary>
   Private Sub GridView1_InitNewRow(sender As Object, e As InitNewRowEventArgs) Handles GridView1.InitNewRow
      If Not EditMode Then Exit Sub
      DataChanged = True
   End Sub

   Private Sub GridView1_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles GridView1.PreviewKeyDown
      ' Keys are left alone while a cell editor is active, so typing reaches the editor.
      If GridView1.ActiveEditor IsNot Nothing AndAlso GridView1.ActiveEditor.IsEditorActive Then Exit Sub

      If Not EditMode Then
         ' KEYS for NON EDIT MODE
         ' CTRL-F: Search
         If e.Key = Key.F AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            tbbSearch.PerformClick()
            e.Handled = True
            Exit Sub
         End If
         ' CTRL-G: Group
         If e.Key = Key.G AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            tbbGroup.PerformClick()
            e.Handled = True
            Exit Sub
         End If
         ' Escape: Break Group or Search
         If e.Key = Key.Escape Then
            If GridView1.ActualShowSearchPanel Then
               tbbSearch.PerformClick()
            ElseIf GridView1.ShowGroupPanel Then
               tbbGroup.PerformClick()
            End If
            e.Handled = True
            Exit Sub
         End If
         ' F5: Reload data
         If e.Key = Key.F5 Then
            tbbRefresh.PerformClick()
         End If

      Else
         'KEYS for EDIT MODE
         ' CTRL-V: Paste
         If e.Key = Key.V AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            PasteData()
            e.Handled = True
            Exit Sub
         End If
         ' Del: Delete selected or row
         If e.Key = Key.Delete Then
            DeleteSelectedRows()
            Exit Sub
         End If
         ' F5: Reload data
         If e.Key = Key.F5 Then
            tbbRefresh.PerformClick()
         End If

      End If
   End Sub

   ''' <summary>
   ''' In edit mode, pressing on a Boolean cell opens its editor at once so the button-up handler
   ''' can flip it with one click. Pressing the indicator column header selects all rows.
   ''' </summary>
   Private Sub GridView1_PreviewMouseLeftButtonDown(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles GridView1.PreviewMouseLeftButtonDown
      If EditMode Then
         Dim hitInfo As TableViewHitInfo = GridView1.CalcHitInfo(TryCast(e.OriginalSource, DependencyObject))
         If hitInfo.InRowCell AndAlso hitInfo.Column.FieldType Is GetType(Boolean) Then
            hitInfo.Column.Focus()
            GridView1.ShowEditor()
         End If
      End If

      ' DevExpress Fix DXPRM-127
      If TypeOf e.OriginalSource Is System.Windows.Media.Visual Then
         If Not LayoutHelper.FindParentObject(Of IndicatorColumnHeader)(TryCast(e.OriginalSource, DependencyObject)) Is Nothing Then
            Grid1.SelectAll()
         End If
      End If
   End Sub

   ''' <summary>
   ''' Inverts the open Boolean editor's value and closes the editor, which stores the new value.
   ''' </summary>
   Private Sub GridView1_PreviewMouseLeftButtonUp(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles GridView1.PreviewMouseLeftButtonUp
      If EditMode Then
         If Grid1.CurrentColumn.FieldType Is GetType(Boolean) AndAlso GridView1.ActiveEditor IsNot Nothing Then
            GridView1.ActiveEditor.EditValue = Not CBool(GridView1.ActiveEditor.EditValue)
            GridView1.CloseEditor()
         End If
      End If
   End Sub

#End Region

#Region " Grid: GridView1 ContextMenu"

   ''' <summary>
   ''' Copy and paste go through the toolbar buttons so their edit-mode checks apply.
   ''' </summary>
   Private Sub cmnuCopy_Click(sender As Object, e As RoutedEventArgs) Handles cmnuCopy.Click
      tbbCopy.PerformClick()
   End Sub

   Private Sub cmnuPaste_Click(sender As Object, e As RoutedEventArgs) Handles cmnuPaste.Click
      tbbPaste.PerformClick()
   End Sub

   ''' <summary>
   ''' Selects the focused row from the first to the last visible column.
   ''' </summary>
   Private Sub cmnuSelRow_Click(sender As Object, e As RoutedEventArgs) Handles cmnuSelRow.Click
      Grid1.SelectedItems.Clear()
      GridView1.SelectCells(GridView1.FocusedRowHandle, GridView1.VisibleColumns(0), GridView1.FocusedRowHandle, GridView1.VisibleColumns(GridView1.VisibleColumns.Count - 1))
   End Sub

   ''' <summary>
   ''' Selects the current column in every visible row.
   ''' </summary>
   Private Sub cmnuSelCol_Click(sender As Object, e As RoutedEventArgs) Handles cmnuSelCol.Click
      Grid1.SelectedItems.Clear()
      GridView1.SelectCells(Grid1.GetRowHandleByVisibleIndex(0), Grid1.CurrentColumn, Grid1.GetRowHandleByVisibleIndex(Grid1.VisibleRowCount - 1), Grid1.CurrentColumn)
   End Sub

   Private Sub cmnuSelectAll_Click(sender As Object, e As RoutedEventArgs) Handles cmnuSelectAll.Click
      Grid1.SelectAll()
   End Sub

   ''' <summary>
   ''' The confirmation shows the count of selected items; DeleteSelectedRows then decides between
   ''' deleting rows and clearing cells.
   ''' </summary>
   Private Sub cmnuDelRow_Click(sender As Object, e As RoutedEventArgs) Handles cmnuDelRow.Click
      If Not EditMode Then Exit Sub
      If MessageBox.Show(lngDLL.LoadText(3022, Grid1.SelectedItems.Count.ToString()), Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
         DeleteSelectedRows()
      End If
   End Sub

   Private Sub cmnuRenumber_Click(sender As Object, e As RoutedEventArgs) Handles cmnuRenumber.Click
      tbbRenumber.PerformClick()
   End Sub

#End Region

#Region " Sidebar"

   ''' <summary>
   ''' The image source is cast to BitmapImage to read its original path for the viewer.
   ''' </summary>
   Private Sub picSidebarBorder_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles picSidebarBorder.MouseLeftButtonUp
      If Not picSidebar.Source Is Nothing Then
         Dim ImgViewer As New frmImageViewer
         ImgViewer.SetCurrentImage(New Logbook.Photo(CType(picSidebar.Source, System.Windows.Media.Imaging.BitmapImage).UriSource.OriginalString, picSidebar.Source))
         ImgViewer.Show()
      End If
   End Sub

#End Region

#Region " Search / Filter"

   ''' <summary>
   ''' Searches forward from the cell after the current one and does not wrap to the top. In column
   ''' mode it starts on the next row in the same column. In table mode it starts on the next column
   ''' of the current row, then scans from column 0 on later rows. For example, with row 4, column 2
   ''' focused and 6 columns, it checks row 4 columns 3 to 5, then row 5 onward columns 0 to 5.
   ''' Boolean columns are skipped.
   ''' </summary>
   Private Sub frmSearch_SearchClicked(e As frmTableSearch.SearchEventArgs) Handles frmSearch.SearchClicked
      Cursor = Cursors.Wait

      If Grid1.VisibleRowCount = 0 OrElse GridView1.VisibleColumns.Count = 0 Then Cursor = Nothing : frmSearch.SearchEnded() : Exit Sub

      'Search for text data only:
      Dim r As Integer
      Dim c As Integer
      Dim sr As Integer
      Dim sc As Integer
      Dim ec As Integer
      Dim rowcount As Integer
      Dim curstring As String
      Dim found As Boolean = False
      Dim replacecount As Integer = 0
      rowcount = Grid1.VisibleRowCount

      ' Init Search Box field
      sr = Grid1.GetRowVisibleIndexByHandle(GridView1.FocusedRowHandle)
      sc = Grid1.CurrentColumn.VisibleIndex

      If e.SearchIn = frmTableSearch.SearchEventArgs.eSearchIn.Column Then
         sr += 1
         ec = sc
      Else
         sc += 1
         ec = GridView1.VisibleColumns.Count - 1
      End If

      For r = sr To rowcount - 1
         Dim CurRowCellHandle As Integer = Grid1.GetRowHandleByVisibleIndex(r)
         ' Group rows (negative handles) and the new-item row have no data row to compare.
         If CurRowCellHandle >= 0 AndAlso CurRowCellHandle <> GridControl.InvalidRowHandle AndAlso CurRowCellHandle <> GridControl.NewItemRowHandle Then

            For c = sc To ec
               found = False
               If Not GridView1.VisibleColumns(c).FieldType Is GetType(Boolean) Then
                  curstring = Format.ToNormalString(CType(Grid1.GetRow(CurRowCellHandle), System.Data.DataRowView)(GridView1.VisibleColumns(c).FieldName))
                  Select Case e.SearchComparer
                     Case frmTableSearch.SearchEventArgs.eSearchComparer.Contains
                        If e.CaseSensitive Then found = curstring.Contains(e.SearchString) Else found = curstring.ToLower.Contains(e.SearchString.ToLower)
                     Case frmTableSearch.SearchEventArgs.eSearchComparer.ExactMatch
                        If e.CaseSensitive Then found = curstring = e.SearchString Else found = curstring.ToLower = e.SearchString.ToLower
                     Case frmTableSearch.SearchEventArgs.eSearchComparer.StartsWith
                        If e.CaseSensitive Then found = curstring.StartsWith(e.SearchString) Else found = curstring.ToLower.StartsWith(e.SearchString.ToLower)
                     Case frmTableSearch.SearchEventArgs.eSearchComparer.EndsWith
                        If e.CaseSensitive Then found = curstring.EndsWith(e.SearchString) Else found = curstring.ToLower.EndsWith(e.SearchString.ToLower)
                  End Select

               End If

               ' A match becomes the selected, focused cell. With replace-all in edit mode, the
               ' whole cell value is set to the replacement and the search continues; otherwise it
               ' stops at the first match.
               If found Then
                  'Select CurCell:
                  Grid1.SelectedItems.Clear()
                  GridView1.SelectCell(CurRowCellHandle, GridView1.VisibleColumns(c))
                  GridView1.FocusedRowHandle = CurRowCellHandle
                  Grid1.CurrentColumn = GridView1.VisibleColumns(c)
                  If e.ReplaceAll And EditMode Then
                     ' Only replace when table is in edit mode and decide if it's a replace all command
                     Grid1.SetFocusedRowCellValue(Grid1.CurrentColumn, e.ReplaceString)
                     replacecount += 1
                  Else
                     Exit For
                  End If
               End If
            Next

         End If
         If e.SearchIn = frmTableSearch.SearchEventArgs.eSearchIn.Table Then
            sc = 0
         End If
         ' found holds the result for the last column checked, so outside replace-all the outer
         ' loop stops right after a match.
         If found And Not e.ReplaceAll Then
            Exit For
         End If
      Next

      'Show Stay or Last Found
      Cursor = Nothing
      frmSearch.SearchEnded()
      ' The not-found message appears only for a plain search; replace-all instead reports its
      ' count after refreshing the grid.
      If Not found AndAlso Not e.ReplaceAll Then MessageBox.Show(lngDLL.LoadText(3025), frmSearch.Title, MessageBoxButton.OK, MessageBoxImage.Information)

      ' Show replace information
      If e.ReplaceAll Then
         Grid1.RefreshData()
         MessageBox.Show(lngDLL.LoadText(3026, replacecount.ToString), frmSearch.Title, MessageBoxButton.OK, MessageBoxImage.Information)
      End If
   End Sub

   ''' <summary>
   ''' Replaces every occurrence of the search text inside the focused cell only. Without case
   ''' sensitivity, an escaped regex is used and "$" is doubled so the replacement is literal; for
   ''' example, "Reef REEF" with "reef" replaced by "Wall" becomes "Wall Wall".
   ''' </summary>
   Private Sub frmSearch_ReplaceClicked(e As frmTableSearch.SearchEventArgs) Handles frmSearch.ReplaceClicked
      If Not EditMode Then Exit Sub
      Dim oldstring As String = Format.ToNormalString(Grid1.GetFocusedRowCellValue(Grid1.CurrentColumn))

      If e.CaseSensitive Then
         oldstring = oldstring.Replace(e.SearchString, e.ReplaceString)
      Else
         oldstring = Regex.Replace(oldstring, Regex.Escape(e.SearchString), e.ReplaceString.Replace("$", "$$"), RegexOptions.IgnoreCase)
      End If

      Grid1.SetFocusedRowCellValue(Grid1.CurrentColumn, oldstring)
      Grid1.RefreshData()
   End Sub

   ''' <summary>
   ''' Requested by the search window; sets the check state and then runs the edit-mode button's
   ''' click path so the edit-mode setup and reload follow.
   ''' </summary>
   Private Sub frmSearch_EnableEditMode() Handles frmSearch.EnableEditMode
      tbbEditMode.IsChecked = True
      tbbEditMode.PerformClick()
   End Sub

   ''' <summary>
   ''' Stores the new condition, reloads the current table with it and reports the resulting row
   ''' count to the dialog.
   ''' </summary>
   Private Sub FilterDlg_FilterChanged(WhereSQL As String) Handles FilterDlg.FilterChanged
      WhereString = WhereSQL
      LoadData()
      FilterDlg.Results = Grid1.VisibleRowCount
   End Sub

#End Region

End Class

#End Region

End Namespace
