' Lets the user open a logbook database, an SQL file or an exchange file, choose which tables and
' rows to bring in, and import them into the current logbook. Opening a file fills lstTables
' through LoadTables. Selecting a table fills lstRows through LoadItems or LoadExchangeItems.
' Every check change writes the flag back to the data (the ImportSelected column or
' ExchangeItem.IsChecked) and then rebuilds both lists from that data. The ExchangeF field picks
' the mode: when it is set, all loading and checking use the exchange file, otherwise
' clsAlrevo.LogbookSet. An import takes one of three paths (a background worker running clsSQLite,
' a loop over exchange items, or clsAlrevo.Import), and each successful path ends by raising
' DataHasChanged.
Option Explicit On

Imports System.ComponentModel
Imports Alrevo.Controls
Imports Alrevo.Converter
Imports Alrevo.Import
Imports Alrevo.Sync
Imports Alrevo.Sync.Exchange
Imports Alrevo.Tools
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input

Namespace Alrevo
Public Class frmImportAlrevo

#Region " Properties "

    ''' <summary>
    ''' Raised with this window when an import finishes without error; the exchange path,
    ''' ImportComplete and a successful worker run all raise it.
    ''' </summary>
    Public Event DataHasChanged(ByVal SourceForm As Window)

    ''' <summary>
    ''' Read only by Translate during Loaded, so it has to be set before the window is shown; when
    ''' True, one phrase in the loaded title is replaced by another.
    ''' </summary>
    Public ObtavanManager As Boolean = False

    ''' <summary>
    ''' Holds the previewed DataSet (LogbookSet) whose ImportSelected column stores the row
    ''' selections, and runs the non-merge database import.
    ''' </summary>
    Private WithEvents clsAlrevo As New Alrevo.Import.AlrevoLogbook
    ''' <summary>
    ''' Runs the merge import inside BWorker_DoWork, so its events arrive on the worker thread.
    ''' </summary>
    Private WithEvents clsSQLite As New Alrevo.Import.SQLite
    Private WithEvents BWorker As New BackgroundWorker

    ''' <summary>
    ''' Non-Nothing only after an exchange file is opened; every load, check and import method
    ''' branches on it.
    ''' </summary>
    Private ExchangeF As Alrevo.Sync.Exchange.ExchangeFile
    ''' <summary>
    ''' Anchor row for shift-click range checking; -1 means no row has been checked yet.
    ''' </summary>
    Private LastIndexChecked As Integer = -1

#End Region

#Region " Form Handlers "

    ''' <summary>
    ''' Starts with import and all selection buttons disabled, because nothing can be selected until
    ''' tbbOpen_Click loads a file.
    ''' </summary>
    Private Sub frmImportAlrevo_Loaded(ByVal sender As Object, _
                                          ByVal e As RoutedEventArgs) Handles MyBase.Loaded
        If Not SystemTools.RunsOnVista() OrElse Not SystemTools.AppIsThemed() Then
            ModifyForXP()
        End If

        btnImport.IsEnabled = False

        Me.tbbMerge.IsEnabled = False
        Me.tbbAllTables.IsEnabled = False
        Me.tbbNoneTables.IsEnabled = False
        Me.tbbInvertTables.IsEnabled = False
        Me.tbbAll.IsEnabled = False
        Me.tbbNone.IsEnabled = False
        Me.tbbInvert.IsEnabled = False
        Me.tbbRenumber.IsEnabled = False

        ' Without this, the ReportProgress call in clsSQLite_ImportProgress throws
        ' InvalidOperationException.
        BWorker.WorkerReportsProgress = True

        panProgress.Visibility = Visibility.Collapsed

        Me.Translate()
    End Sub

    Private Sub ModifyForXP()
        lstRows.ClearValue(Control.BorderBrushProperty)
    End Sub

    Private Sub Translate()
        With Common.lngDLL
            If ObtavanManager Then
                Me.Title = .LoadText(15600).Replace("Diving Log", "Dive Log Manager")
            Else
                Me.Title = .LoadText(15600)
            End If

            btnImport.Content = .LoadText(2012)
            btnClose.Content = .LoadText(15627)

            tbbOpen.Text = .LoadText(15602)
            tbbAll.Text = .LoadText(17491)
            tbbNone.Text = .LoadText(17492)
            tbbInvert.Text = .LoadText(17493)

            tbbAllTables.ToolTip = .LoadText(17491)
            tbbNoneTables.ToolTip = .LoadText(17492)
            tbbInvertTables.ToolTip = .LoadText(17493)
            tbbRenumber.ToolTip = .LoadText(3021)
        End With
    End Sub

    ''' <summary>
    ''' Routes the import to one of three paths, in order: merge via the worker, then exchange file,
    ''' then database import.
    ''' </summary>
    Private Sub btnImport_Click(ByVal sender As Object, _
                                ByVal e As RoutedEventArgs) Handles btnImport.Click
        Me.Cursor = Cursors.Wait

        lblProgTables.Text = ""
        lblProgRows.Text = ""
        panProgress.Visibility = Visibility.Visible

        ' The backup runs before any path writes data, including the asynchronous one.
        Backup.QuickBackup()

        ' Both flags are required, so a checked state left on a disabled merge button does not
        ' send the import to the SQLite path.
        If tbbMerge.IsChecked AndAlso tbbMerge.IsEnabled Then
            ' Import SQLite

            btnImport.IsEnabled = False
            ' btnImport stays disabled until RunWorkerCompleted, which prevents a second
            ' RunWorkerAsync while the worker is busy; that call would throw.
            BWorker.RunWorkerAsync()
        Else
            ' Exchange import runs synchronously on the UI thread and finishes its own UI cleanup.
            If ExchangeF IsNot Nothing Then
                ' Import Exchange
                Me.ImportExchangeItems()
            Else
                clsAlrevo.Renumber = tbbRenumber.IsChecked

                ' Import mdb
                clsAlrevo.Import()
            End If
        End If
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, _
                               ByVal e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub lstTables_SelectionChanged(ByVal sender As Object, _
                                           ByVal e As SelectionChangedEventArgs) Handles lstTables.SelectionChanged
        If ExchangeF IsNot Nothing Then
            Me.LoadExchangeItems()
        Else
            Me.LoadItems()
        End If
    End Sub

    ''' <summary>
    ''' Attached to each row item by LoadItems and LoadExchangeItems; it spreads the new state of
    ''' the clicked row over a shift range, over the current multi-selection, or onto that row
    ''' alone.
    ''' </summary>
    Private Sub lstRows_ItemChecked(ByVal sender As Object)
        Dim sCheckedItem As CheckedListViewItem = CType(sender, CheckedListViewItem)
        Dim lstTmpCheckedIndizes As New List(Of Integer)
        Dim sTmpCheckedItem As CheckedListViewItem
        Dim iTmpCheckedIndex As Integer
        Dim iCurrentIndex As Integer
        Dim i As Integer

        iCurrentIndex = lstRows.Items.IndexOf(sCheckedItem)
        Dim State As Boolean = sCheckedItem.IsChecked

        ' The bound check matters because LastIndexChecked can be left over from a table with more
        ' rows than the one now shown.
        If My.Computer.Keyboard.ShiftKeyDown AndAlso _
           Me.LastIndexChecked > -1 AndAlso _
           Me.LastIndexChecked < lstRows.Items.Count Then
            Dim FromIndex As Integer
            Dim ToIndex As Integer

            ' Orders the range ends; with LastIndexChecked 7 and a click on row 3, rows 3 to 7
            ' (five rows) all take the clicked row's state.
            If (Me.LastIndexChecked > iCurrentIndex) Then
                FromIndex = iCurrentIndex
                ToIndex = Me.LastIndexChecked
            Else
                FromIndex = Me.LastIndexChecked
                ToIndex = iCurrentIndex
            End If
            For i = FromIndex To ToIndex
                Me.CheckItem(State, i)
            Next
        Else
            ' Indices are collected first because each CheckItem call rebuilds lstRows through
            ' LoadTables, which replaces the items that SelectedItems refers to.
            If (lstRows.SelectedItems.Count > 1) Then
                For Each sTmpCheckedItem In lstRows.SelectedItems
                    iTmpCheckedIndex = lstRows.Items.IndexOf(sTmpCheckedItem)

                    lstTmpCheckedIndizes.Add(iTmpCheckedIndex)
                Next

                For Each iTmpCheckedIndex In lstTmpCheckedIndizes
                    Me.CheckItem(State, iTmpCheckedIndex)
                Next
            Else
                Me.CheckItem(sCheckedItem.IsChecked, iCurrentIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The table bar and the taskbar both track tables; the row bar restarts with each table's
    ''' RowCount.
    ''' </summary>
    Private Sub clsAlrevo_ImportProgress(ByVal Table As Integer, _
                                            ByVal TableCount As Integer, _
                                            ByVal Row As Integer, _
                                            ByVal RowCount As Integer) Handles clsAlrevo.ImportProgress
        Me.ProgressTables.Maximum = TableCount
        Me.ProgressRows.Maximum = RowCount

        Me.ProgressTables.Value = Table
        Me.ProgressRows.Value = Row

        lblProgTables.Text = String.Format("Import Table {0} / {1}", Table, TableCount)
        lblProgRows.Text = String.Format("Import Row {0} / {1}", Row, RowCount)

        SystemTools.TaskbarSetProgress(Table, TableCount)
    End Sub

    ''' <summary>
    ''' Also called by BWorker_RunWorkerCompleted, so it ends the merge path as well as the database
    ''' import.
    ''' </summary>
    Private Sub clsAlrevo_ImportComplete() Handles clsAlrevo.ImportComplete
        ProgressTables.Value = 0
        ProgressRows.Value = 0
        lblProgTables.Text = ""
        lblProgRows.Text = ""
        panProgress.Visibility = Visibility.Collapsed

        SystemTools.TaskbarHideProgress()

        Me.Cursor = Nothing

        RaiseEvent DataHasChanged(Me)
    End Sub

    ''' <summary>
    ''' After an error all selection buttons are disabled and renumbering is cleared, so the user
    ''' has to open a file again to retry.
    ''' </summary>
    Private Sub clsAlrevo_ImportError(ByVal ErrorMessage As String) Handles clsAlrevo.ImportError
        panProgress.Visibility = Visibility.Collapsed
        SystemTools.TaskbarHideProgress()
        Me.Cursor = Nothing

        MessageBox.Show(ErrorMessage, Title, MessageBoxButton.OK, MessageBoxImage.Error)

        btnImport.IsEnabled = False

        Me.tbbAllTables.IsEnabled = False
        Me.tbbNoneTables.IsEnabled = False
        Me.tbbInvertTables.IsEnabled = False
        Me.tbbAll.IsEnabled = False
        Me.tbbNone.IsEnabled = False
        Me.tbbInvert.IsEnabled = False
        Me.tbbRenumber.IsEnabled = False
        Me.tbbRenumber.IsChecked = False
    End Sub

    ''' <summary>
    ''' Raised on the worker thread during clsSQLite.Import; ReportProgress hands the counter and
    ''' label to BWorker_ProgressChanged on the UI thread, which is where the controls can be
    ''' touched.
    ''' </summary>
    Private Sub clsSQLite_ImportProgress(ByVal CurCount As Integer, _
                                         ByVal Count As Integer) Handles clsSQLite.ImportProgress
        Dim sProg As String = String.Format("Import Table {0} / {1}", CurCount, Count)

        BWorker.ReportProgress(CurCount, sProg)
    End Sub

    ''' <summary>
    ''' Enables the selection buttons, loads the chosen file into the matching mode and sets the
    ''' merge state from the file extension.
    ''' </summary>
    Private Sub tbbOpen_Click(ByVal sender As Object, _
                              ByVal e As RoutedEventArgs) Handles tbbOpen.Click
        Dim dlgOpen As New OpenFileDialog

        dlgOpen.Filter = "Diving Log (*.mdb; *.sql; *.dlexch)|*.mdb;*.sql;*.dlexch"

        If dlgOpen.ShowDialog Then
            Me.tbbAllTables.IsEnabled = True
            Me.tbbNoneTables.IsEnabled = True
            Me.tbbInvertTables.IsEnabled = True
            Me.tbbAll.IsEnabled = True
            Me.tbbNone.IsEnabled = True
            Me.tbbInvert.IsEnabled = True
            Me.tbbRenumber.IsEnabled = True
            Me.tbbRenumber.IsChecked = True

            ' Cleared first so that opening a database after an exchange file leaves exchange
            ' mode.
            ExchangeF = Nothing

            If dlgOpen.FileName.ToLower.EndsWith(".dlexch") Then
                ' exchange file
                ExchangeF = Alrevo.Sync.Exchange.ImportFile(dlgOpen.FileName)
            Else
                ' Both importers get the path, and the merge state decides later which one runs.
                clsAlrevo.ImportFile = dlgOpen.FileName
                clsSQLite.ImportFile = dlgOpen.FileName

                ' create a preview file because the "Open File" FileDialog
                ' locks the file. Otherwise the file cannot be opened
                clsAlrevo.CreatePreview()
            End If
            ' With no previous selection, LoadTables selects index 0, so the first table's rows
            ' are shown at once.
            Me.LoadTables()

            ' Presetting IsChecked before PerformClick decides which branch of tbbMerge_Click
            ' runs; only SQL files keep tbbMerge enabled, so only they can be switched between
            ' merge and selective import.
            If dlgOpen.FileName.ToLower.EndsWith(".sql") Then
                tbbMerge.IsEnabled = True
                tbbMerge.IsChecked = False
                tbbMerge.PerformClick()
            ElseIf dlgOpen.FileName.ToLower.EndsWith(".dlexch") Then
                ' exchange file
                tbbMerge.IsChecked = True
                tbbMerge.PerformClick()
                tbbMerge.IsEnabled = False

                ' Exchange items start fully checked, and the LoadTables call inside CheckAllItems
                ' then enables import.
                CheckAllItems(True)
            Else
                tbbMerge.IsChecked = True
                tbbMerge.PerformClick()
                tbbMerge.IsEnabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The branch depends on IsChecked as seen on entry, and each branch sets IsChecked itself. The
    ''' first branch switches to selective import with the lists enabled; the second switches to
    ''' merge mode with the lists and selection buttons locked.
    ''' </summary>
    Private Sub tbbMerge_Click(ByVal sender As Object, _
                               ByVal e As RoutedEventArgs) Handles tbbMerge.Click
        If tbbMerge.IsChecked Then
            btnImport.IsEnabled = False
            tbbMerge.IsChecked = False

            lstTables.IsEnabled = True
            lstRows.IsEnabled = True

            Me.tbbAllTables.IsEnabled = True
            Me.tbbNoneTables.IsEnabled = True
            Me.tbbInvertTables.IsEnabled = True
            Me.tbbAll.IsEnabled = True
            Me.tbbNone.IsEnabled = True
            Me.tbbInvert.IsEnabled = True
            Me.tbbRenumber.IsEnabled = True
            Me.tbbRenumber.IsChecked = True
        Else
            ' Order matters here: clearing all checks runs LoadTables, which disables btnImport
            ' when nothing is selected, so btnImport is enabled only afterwards.
            Me.tbbNoneTables.PerformClick()

            btnImport.IsEnabled = True
            tbbMerge.IsChecked = True

            lstTables.IsEnabled = False
            lstRows.IsEnabled = False

            Me.tbbAllTables.IsEnabled = False
            Me.tbbNoneTables.IsEnabled = False
            Me.tbbInvertTables.IsEnabled = False
            Me.tbbAll.IsEnabled = False
            Me.tbbNone.IsEnabled = False
            Me.tbbInvert.IsEnabled = False
            Me.tbbRenumber.IsEnabled = False
            Me.tbbRenumber.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Buttons with the Tables suffix act on every table through CheckAllItems; the others act only
    ''' on the selected table through CheckItems.
    ''' </summary>
    Private Sub tbbAllTables_Click(ByVal sender As Object, _
                                   ByVal e As RoutedEventArgs) Handles tbbAllTables.Click
        CheckAllItems(True)
    End Sub

    Private Sub tbbNoneTables_Click(ByVal sender As Object, _
                                    ByVal e As RoutedEventArgs) Handles tbbNoneTables.Click
        CheckAllItems(False)
    End Sub

    Private Sub tbbInvertTables_Click(ByVal sender As Object, _
                                      ByVal e As RoutedEventArgs) Handles tbbInvertTables.Click
        ' When Invert is True, the CheckState argument is ignored.
        CheckAllItems(False, True)
    End Sub

    Private Sub tbbAll_Click(ByVal sender As Object, _
                             ByVal e As RoutedEventArgs) Handles tbbAll.Click
        CheckItems(True)
    End Sub

    Private Sub tbbNone_Click(ByVal sender As Object, _
                              ByVal e As RoutedEventArgs) Handles tbbNone.Click
        CheckItems(False)
    End Sub

    Private Sub tbbInvert_Click(ByVal sender As Object, _
                                ByVal e As RoutedEventArgs) Handles tbbInvert.Click
        CheckItems(False, True)
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Rebuilds the table list with selected/total counts for each table, restores the previous
    ''' selection, and enables import only if at least one row in any table is selected.
    ''' </summary>
    Private Sub LoadTables()
        Dim clvItem As CheckedListViewItem
        Dim iSelected As Integer
        Dim iSelectedAll As Integer
        Dim iCount As Integer

        ' iCount stays 0 when nothing is selected, so the first table gets selected after the
        ' rebuild.
        If lstTables.SelectedItems.Count > 0 Then
            iCount = Me.lstTables.SelectedIndex
        End If

        lstTables.Items.Clear()

        iSelectedAll = 0

        If ExchangeF IsNot Nothing Then
            For Each strTable As String In ExchangeF.GetTableNames
                iSelected = ExchangeF.GetCheckCount(strTable)

                iSelectedAll += iSelected

                clvItem = New CheckedListViewItem(strTable)
                ' A table with 3 of 10 rows selected shows "(3/10)".
                clvItem.SubItems.Add(String.Format("({0}/{1})", iSelected, ExchangeF.GetItemCount(strTable)))
                clvItem.Tag = strTable
                lstTables.Items.Add(clvItem)
            Next
        Else
            For Each dtTable As DataTable In clsAlrevo.LogbookSet.Tables
                ' Counts rows through a DataTable filter expression on the ImportSelected column.
                iSelected = dtTable.Select("ImportSelected='True'").Length

                iSelectedAll += iSelected

                clvItem = New CheckedListViewItem(dtTable.TableName)
                clvItem.SubItems.Add(String.Format("({0}/{1})", iSelected, dtTable.Rows.Count))
                clvItem.Tag = dtTable.TableName
                lstTables.Items.Add(clvItem)
            Next
        End If

        If Me.lstTables.Items.Count = 0 Then
            Me.lstRows.Items.Clear()
            Me.grdColumns.Columns.Clear()
        End If

        ' Setting SelectedIndex on the freshly filled list fires SelectionChanged, so every
        ' LoadTables call also reloads lstRows.
        If Me.lstTables.Items.Count > iCount Then
            Me.lstTables.SelectedIndex = iCount
        End If

        If iSelectedAll = 0 Then
            btnImport.IsEnabled = False
        Else
            btnImport.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Shows the selected table's rows. It expects column 0 to be the row key (kept in Tag), column
    ''' 1 to be the item text, and columns 2 through Count-2 to be sub-items; the last column is
    ''' never displayed.
    ''' </summary>
    Private Sub LoadItems()
        Dim dtTable As DataTable
        Dim clvItem As CheckedListViewItem
        Dim grcColumn As GridViewColumn
        Dim iCount As Integer
        Dim iWidth As Integer

        If lstTables.SelectedItems.Count = 0 Then
            lstRows.Items.Clear()
            grdColumns.Columns.Clear()
            Exit Sub
        End If

        If lstTables.Items.Count = 0 Then
            Exit Sub
        End If
        Cursor = Cursors.Wait

        clvItem = CType(lstTables.SelectedItems(0),  _
                        CheckedListViewItem)
        dtTable = clsAlrevo.LogbookSet.Tables(clvItem.Tag.ToString)

        Me.lstRows.Items.Clear()
        Me.grdColumns.Columns.Clear()

        Me.grdColumns.Columns.Add(CType(Me.Resources("CheckColumn"), GridViewColumn))

        ' Spreads the width left after 60 units for the check column over the displayed columns;
        ' with ActualWidth 660 and 7 columns, (660-60)/5 gives 120 each.
        iWidth = CInt((Me.lstRows.ActualWidth - 60) / (dtTable.Columns.Count - 2))

        For iCount = 1 To dtTable.Columns.Count - 2
            grcColumn = New GridViewColumn
            grcColumn.Header = dtTable.Columns(iCount).ColumnName
            grcColumn.Width = iWidth
            ' Column iCount binds to position iCount-1, matching the order in which rows are built
            ' below: column 1's text first, then columns 2 onward.
            grcColumn.DisplayMemberBinding = New Binding("[" & CStr(iCount - 1) & "]")

            Me.grdColumns.Columns.Add(grcColumn)
        Next

        ' Rows are added in DataTable order, so a list index equals a row index; CheckItem depends
        ' on this.
        For Each drwRow As DataRow In dtTable.Rows
            clvItem = New CheckedListViewItem(Format.ToNormalString(drwRow(1)))
            clvItem.Tag = drwRow(0)

            clvItem.IsChecked = Format.ToBoolean(drwRow("ImportSelected"))

            AddHandler clvItem.CheckedChanged, _
                       AddressOf lstRows_ItemChecked

            ' Date and entry-time columns get their own formatting, and every other value goes
            ' through ToNormalString.
            For iCount = 2 To dtTable.Columns.Count - 2
                Select Case dtTable.Columns(iCount).ColumnName
                    Case "Divedate"
                        clvItem.SubItems.Add(Format.ToDateString(drwRow(iCount)))
                    Case "Entrytime"
                        clvItem.SubItems.Add(Format.ToTimeString(drwRow(iCount)))
                    Case Else
                        clvItem.SubItems.Add(Format.ToNormalString(drwRow(iCount)))
                End Select
            Next

            lstRows.Items.Add(clvItem)
        Next

        Cursor = Nothing
    End Sub

    ''' <summary>
    ''' Exchange version of LoadItems: a single Item column showing each ExchangeItem whose
    ''' TableName matches the selected table, with the item itself kept in Tag.
    ''' </summary>
    Private Sub LoadExchangeItems()
        Dim clvTable As CheckedListViewItem
        Dim exiItem As ExchangeItem
        Dim clvItem As CheckedListViewItem
        Dim grcColumn As GridViewColumn
        Dim iCount As Integer
        Dim iWidth As Integer

        If lstTables.SelectedItems.Count = 0 Then
            lstRows.Items.Clear()
            grdColumns.Columns.Clear()
            Exit Sub
        End If

        If lstTables.Items.Count = 0 Then
            Exit Sub
        End If
        Me.Cursor = Cursors.Wait

        clvTable = CType(lstTables.SelectedItems(0),  _
                        CheckedListViewItem)

        Me.lstRows.Items.Clear()
        Me.grdColumns.Columns.Clear()

        Me.grdColumns.Columns.Add(CType(Me.Resources("CheckColumn"), GridViewColumn))

        ' With only one data column, that column gets all the width except the 60 units for the
        ' check column.
        iWidth = CInt((Me.lstRows.ActualWidth - 60) / 1)
        For iCount = 1 To 1
            grcColumn = New GridViewColumn
            grcColumn.Header = "Item"
            grcColumn.Width = iWidth
            grcColumn.DisplayMemberBinding = New Binding("[" & CStr(iCount - 1) & "]")

            Me.grdColumns.Columns.Add(grcColumn)
        Next

        For Each exiItem In ExchangeF.Data
            If exiItem.TableName = clvTable.Tag Then
                clvItem = New CheckedListViewItem(exiItem.ToString)
                clvItem.Tag = exiItem
                clvItem.IsChecked = exiItem.IsChecked

                AddHandler clvItem.CheckedChanged, _
                            AddressOf lstRows_ItemChecked

                lstRows.Items.Add(clvItem)
            End If
        Next

        Me.Cursor = Nothing
    End Sub

    ''' <summary>
    ''' Imports every checked exchange item in Data order on the UI thread, with only the row bar
    ''' and the taskbar showing progress. It then raises DataHasChanged and shows a completion
    ''' message.
    ''' </summary>
    Private Sub ImportExchangeItems()
        Dim iCount As Integer = 0
        ' The total is taken before the loop, so the row bar's Maximum and the "n / total" label
        ' match the number of items that get imported.
        Dim iCheckCount As Integer = ExchangeF.GetCheckCount

        Me.ProgressRows.Maximum = iCheckCount

        ProgressTables.Value = 0
        ProgressRows.Value = 0
        lblProgTables.Text = ""

        For Each exiItem As ExchangeItem In ExchangeF.Data
            If exiItem.IsChecked Then
                exiItem.ImportItem(False)
                iCount += 1

                ProgressRows.Value = iCount

                SystemTools.TaskbarSetProgress(iCount, iCheckCount)

                lblProgRows.Text = String.Format("Import Row {0} / {1}", iCount, iCheckCount)
            End If
        Next

        ProgressRows.Value = 0
        lblProgRows.Text = ""
        panProgress.Visibility = Visibility.Collapsed

        SystemTools.TaskbarHideProgress()

        Me.Cursor = Nothing

        RaiseEvent DataHasChanged(Me)

        MessageBox.Show(Common.lngDLL.LoadText(15620), "Import Exchange File", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Records Index as the shift-click anchor, writes CheckState to the exchange item or the data
    ''' row at Index, then rebuilds both lists.
    ''' </summary>
    Private Sub CheckItem(ByVal CheckState As Boolean, _
                          ByVal Index As Integer)
        Dim clvItem As CheckedListViewItem

        Me.LastIndexChecked = Index

        clvItem = CType(lstTables.SelectedItem,  _
                        CheckedListViewItem)

        If ExchangeF IsNot Nothing Then
            CType(CType(lstRows.Items(Index), CheckedListViewItem).Tag,  _
                  ExchangeItem).IsChecked = CheckState
        Else
            ' Index is a row position in the selected table, which is valid because LoadItems adds
            ' the rows in table order.
            clsAlrevo.LogbookSet.Tables(clvItem.Tag.ToString).Rows(Index)("ImportSelected") = CheckState
        End If

        Me.LoadTables()
    End Sub

    ''' <summary>
    ''' Sets or inverts the check on every row of the selected table only; it does nothing when no
    ''' table is selected.
    ''' </summary>
    Private Sub CheckItems(ByVal CheckState As Boolean, _
                           Optional ByVal Invert As Boolean = False)
        Dim dtTable As DataTable
        Dim clvTable As CheckedListViewItem
        Dim clvItem As CheckedListViewItem

        If lstTables.SelectedItems.Count = 0 Then
            Exit Sub
        End If

        clvTable = CType(lstTables.SelectedItem,  _
                        CheckedListViewItem)

        If ExchangeF IsNot Nothing Then
            If Invert Then
                For Each clvItem In lstRows.Items
                    CType(clvItem.Tag, ExchangeItem).IsChecked = Not CType(clvItem.Tag, ExchangeItem).IsChecked
                Next
            Else
                For Each clvItem In lstRows.Items
                    CType(clvItem.Tag, ExchangeItem).IsChecked = CheckState
                Next
            End If
        Else
            ' Writes to the DataTable directly, not the list items; the LoadTables call at the end
            ' refreshes the display.
            dtTable = clsAlrevo.LogbookSet.Tables(clvTable.Tag.ToString)

            If Invert Then
                For Each drwRow As DataRow In dtTable.Rows
                    drwRow("ImportSelected") = Not Format.ToBoolean(drwRow("ImportSelected"))
                Next
            Else
                For Each drwRow As DataRow In dtTable.Rows
                    drwRow("ImportSelected") = CheckState
                Next
            End If
        End If

        Me.LoadTables()
    End Sub

    ''' <summary>
    ''' Same as CheckItems but covers every table, or every exchange item when in exchange mode, so
    ''' it works even with no table selected.
    ''' </summary>
    Private Sub CheckAllItems(ByVal CheckState As Boolean, _
                              Optional ByVal Invert As Boolean = False)
        Dim dtTable As DataTable

        If ExchangeF IsNot Nothing Then
            For Each exiItem As ExchangeItem In ExchangeF.Data
                If Invert Then
                    exiItem.IsChecked = Not exiItem.IsChecked
                Else
                    exiItem.IsChecked = CheckState
                End If
            Next
        Else
            For Each dtTable In clsAlrevo.LogbookSet.Tables
                If Invert Then
                    For Each drwRow As DataRow In dtTable.Rows
                        drwRow("ImportSelected") = Not Format.ToBoolean(drwRow("ImportSelected"))
                    Next
                Else
                    For Each drwRow As DataRow In dtTable.Rows
                        drwRow("ImportSelected") = CheckState
                    Next
                End If
            Next
        End If

        Me.LoadTables()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on the worker thread, so clsSQLite.Import can report to the UI only through
    ''' ReportProgress; an exception thrown here reaches RunWorkerCompleted as e.Error.
    ''' </summary>
    Private Sub BWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
        clsSQLite.Import()
    End Sub

    ''' <summary>
    ''' ProgressPercentage carries the raw table counter, not a percentage, so the bar's Maximum is
    ''' set to the number of listed tables.
    ''' </summary>
    Private Sub BWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
        ProgressTables.Maximum = lstTables.Items.Count
        ProgressTables.Value = e.ProgressPercentage
        lblProgTables.Text = CStr(e.UserState)
    End Sub

    ''' <summary>
    ''' btnImport is re-enabled first, then the existing handlers are reused: an error goes to
    ''' clsAlrevo_ImportError and success goes to clsAlrevo_ImportComplete.
    ''' </summary>
    Private Sub BWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        btnImport.IsEnabled = True
        If e.Error IsNot Nothing Then
            clsAlrevo_ImportError(e.Error.Message)
            Exit Sub
        End If
        clsAlrevo_ImportComplete()
    End Sub

End Class
End Namespace
