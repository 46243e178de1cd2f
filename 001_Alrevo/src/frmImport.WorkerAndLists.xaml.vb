' Runs a chosen importer on a background worker and relays its progress into a protocol text box,
' a label and the taskbar, then saves the logbook table and raises DataHasChanged when the worker
' finishes. CopyFromMTP copies Garmin FIT files that the user picks from a connected portable
' device into a local cache folder. The remaining handlers keep the add/update summary and
' selection counts current, rebuild the preview when the logbook or the all-dives checkbox
' changes, and attach or remove APD profiles. APD list rows are matched to clsAPD.PreviewList by
' position.
Imports Alrevo.Granularity
Imports System.IO
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports Alrevo.Dialogs
Imports Alrevo.Import
Imports Alrevo.Core
Imports Alrevo.Tools
Imports Alrevo.DataExchange
Imports Alrevo.Controls
Imports MapLanguage
Imports PortableDevices

Namespace Alrevo
Partial Public Class frmImport
    Inherits System.Windows.Window

#Region "Init"
    ''' <summary>
    ''' Returns the position of each selected dive in lstDives, in the order of SelectedItems, which
    ''' need not be ascending. IndexOf returns the first equal item, so two equal items would both
    ''' give the lower index.
    ''' </summary>
    Private Function GetSelectedIndices() As ArrayList
        Dim AL As New ArrayList

        For Each Item In lstDives.SelectedItems
            AL.Add(lstDives.Items.IndexOf(Item))
        Next

        Return AL
    End Function

#End Region

#Region "Backgroundworker"
    ''' <summary>
    ''' Builds a two-element message array: element 0 becomes a protocol line and element 1 replaces
    ''' the progress label. The percentage argument is always 0, so the actual CurCount/Count ratio
    ''' reaches only the taskbar.
    ''' </summary>
    Private Sub GetProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
        Dim Progress(1) As String
        Progress(0) = String.Format(strProgress1, ImportNr, AsNr)
        Progress(1) = String.Format(strProgress2, CurCount, Count)
        BWorker.ReportProgress(0, Progress)
        SystemTools.TaskbarSetProgress(CurCount, Count)
    End Sub

    ''' <summary>
    ''' Called from DoWork on the worker thread, so the message box is marshalled to the UI thread.
    ''' Invoke blocks the worker until the box is closed.
    ''' </summary>
    Private Sub ImportError(ByVal ErrorMessage As String)
        Dispatcher.Invoke(Sub() Message.Show(Me, Common.lngDLL.LoadText(1001), ErrorMessage))
    End Sub

    ''' <summary>
    ''' Returns True once a device folder with matching files has been listed in the dialog, whether
    ''' or not the user confirmed it. Results is assigned only on confirmation. It returns False
    ''' when RunsOnVista is false or no device had matching files.
    ''' </summary>
    Private Function CopyFromMTP(ByRef Results() As String) As Boolean
        Dim Filter As String
        Dim FoundFolder As String
        Dim FoundFolder2 As String
        Dim ResultFiles As List(Of String) = New List(Of String)
        Dim SearchFolder As String
        ' Only Garmin has a folder and filter. Two spellings of the activity folder are tried
        ' because device paths can differ in case.
        Select Case m_ImportType
            Case eImportType.Garmin
                Filter = "*.fit"
                FoundFolder = "Garmin\Activity"
                FoundFolder2 = "GARMIN\Activity"
                ' SearchFolder ends in a backslash, so file names are appended to it directly.
                SearchFolder = Common.AppDataPath & "Garmin\"

            Case Else
                Filter = "*.*"
                FoundFolder = ""
                FoundFolder2 = ""
                SearchFolder = ""
        End Select

        If SystemTools.RunsOnVista Then
            Dim Devices As PortableDeviceCollection
            Dim BaseFolder As PortableDeviceFolder
            Dim MTPFile As PortableDeviceObject
            Devices = New PortableDeviceCollection
            ' The name list is declared outside the device and root loops. The first non-empty
            ' result ends the function, so names from different folders are never shown together.
            Dim FileNames As List(Of String) = New List(Of String)

            Cursor = Cursors.Wait
            Try
            'Collect files
            Devices.Refresh()
            For Each Device As PortableDevice In Devices
                Device.Connect()
                Try
                For Each RootFile As PortableDeviceObject In Device.GetContents.Files
                    ' Each top-level object on the device, such as a storage root, is combined
                    ' with the activity folder path and probed in turn.
                    BaseFolder = Device.GetFolder(RootFile.Name & "\" & FoundFolder)
                    If BaseFolder Is Nothing Then
                        BaseFolder = Device.GetFolder(RootFile.Name & "\" & FoundFolder2)
                    End If

                    If BaseFolder IsNot Nothing Then
                        'Found Folder
                        For Each MTPFile In BaseFolder.Files
                            ' Substring(1) drops the leading asterisk, turning "*.fit" into
                            ' ".fit". Lowercasing the name lets "ACT.FIT" match as well.
                            If MTPFile.Name.ToLower.EndsWith(Filter.Substring(1)) Then
                                FileNames.Add(MTPFile.Name)
                            End If
                        Next

                        ' The first folder that yields any matching file ends the search here.
                        ' Later roots and devices are not examined.
                        If FileNames.Count > 0 Then
                            'Get list
                            Dim DLG As New frmListDialog
                            DLG.Owner = Me
                            DLG.Title = Title
                            DLG.Icon = SystemTools.GetImageFromResource("Sync/Images/Phone16x16.png")
                            DLG.lblInfo.Text = Device.FriendlyName & "\" & FoundFolder & ":"
                            DLG.ListView1.Items.Clear()
                            ' Drops the dialog's last column and widens column 1 to 250 so file
                            ' names fit.
                            DLG.grdColumns.Columns.RemoveAt(DLG.grdColumns.Columns.Count - 1)
                            DLG.grdColumns.Columns(1).Width = 250
                            For Each Match As String In FileNames
                                Dim ListViewItem As New CheckedListViewItem(Match)
                                AddHandler ListViewItem.CheckedChanged, AddressOf DLG.CheckedListViewItem_CheckedChanged
                                DLG.ListView1.Items.Add(ListViewItem)
                            Next

                            DLG.ScrollToLast()
                            If DLG.ShowDialog = True Then
                                ' Creates the cache folder under AppDataPath on first use, before
                                ' any copy is attempted.
                                If Not System.IO.Directory.Exists(SearchFolder) Then
                                    System.IO.Directory.CreateDirectory(SearchFolder)
                                End If

                                'Copy files to temp
                                For Each ViewItem As CheckedListViewItem In DLG.ListView1.Items
                                    If ViewItem.IsChecked Then
                                        MTPFile = Device.GetFile(BaseFolder, ViewItem.Text)
                                        ' A file already in the cache is not copied again but is
                                        ' still returned, so a repeated import reads the cached
                                        ' copy.
                                        If Not System.IO.File.Exists(SearchFolder & MTPFile.Name) Then
                                            Device.CopyFromDevice(MTPFile, SearchFolder & MTPFile.Name)
                                        End If
                                        ResultFiles.Add(SearchFolder & MTPFile.Name)
                                    End If
                                Next

                                ' Reached only when the dialog returned True. On cancel, the
                                ' caller's array is left unchanged even though True is returned.
                                Results = ResultFiles.ToArray
                            End If

                            ' This path is taken even when the dialog was cancelled. Disconnect
                            ' and cursor reset also run in the Finally blocks on the early return.
                            Cursor = Nothing
                            Return True
                        End If
                    End If
                Next
                Finally
                ' Runs for each connected device on normal exit, on the early Return True and on
                ' exceptions, so no device stays connected.
                Device.Disconnect()
                End Try
            Next
            Finally
            Cursor = Nothing
            End Try
        End If

        ' Reached when no device produced a non-empty file list, or when RunsOnVista is false.
        Return False
    End Function

    ''' <summary>
    ''' The worker argument must be an IImport instance. Any exception is caught and shown, so
    ''' RunWorkerCompleted still runs and saves the logbook after a failed import.
    ''' </summary>
    Private Sub BWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
        Try
            CType(e.Argument, Import.IImport).Import()
        Catch ex As Exception
            ImportError(ex.Message)
        End Try
    End Sub

    Private Sub BWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
        ' UserState is the two-element array built in GetProgress.
        Dim Progress() As String = e.UserState
        ProgressBuilder.Append(Progress(0) & vbNewLine)  'Add for Protocoll
        ' The text box is refreshed only while the protocol is under 5000 characters. After that,
        ' lines keep accumulating and the full text is written once at completion, which avoids
        ' reassigning a large string on every step.
        If ProgressBuilder.Length < 5000 Then
            txtProtocol.Text = ProgressBuilder.ToString
            txtProtocol.CaretIndex = txtProtocol.Text.Length
            txtProtocol.ScrollToEnd()
        End If
        lblProgress.Text = Progress(1)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after DoWork ends, including after a caught failure. It shows the full
    ''' protocol, writes the "Logbook" table through DBAdapt, enables closing, hides taskbar
    ''' progress and notifies listeners.
    ''' </summary>
    Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        'Finished
        txtProtocol.Text = ProgressBuilder.ToString
        txtProtocol.CaretIndex = txtProtocol.Text.Length
        txtProtocol.ScrollToEnd()

        'Save Logbook
        Common.LogDB.UpdateData(DBSet, "Logbook", DBAdapt)

        lblComplete.Visibility = Windows.Visibility.Visible
        btnClose.IsEnabled = True

        SystemTools.TaskbarHideProgress()

        RaiseEvent DataHasChanged(Me)

        Cursor = Nothing
    End Sub

#End Region

#Region "Manual Select"
    Private Sub lstDives_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstDives.SelectionChanged
        ' Shows how many of the listed dives are selected, for example 3 of 12.
        lblSelect3.Text = Common.lngDLL.LoadText(16010, lstDives.SelectedItems.Count.ToString, lstDives.Items.Count.ToString)
    End Sub

    ''' <summary>
    ''' Acts as the Next button. btnNext_Click receives Nothing for both sender and arguments.
    ''' </summary>
    Private Sub lstDives_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        btnNext_Click(Nothing, Nothing)
    End Sub
#End Region

    ''' <summary>
    ''' Opens a wiki page only for the listed import types; for every other type a click does
    ''' nothing.
    ''' </summary>
    Private Sub lnkInfo_Click(sender As Object, e As RoutedEventArgs) Handles lnkInfo.Click
        Select Case m_ImportType
            Case eImportType.UDCF, eImportType.UDDF, eImportType.DAN
                Web.OpenWebsite(Web.GetRedirectURL(eWebsiteName.UcddWiki))

            Case eImportType.APD, eImportType.VPlannerSW, eImportType.SeikoPCLogBook
                Web.OpenWebsite(Web.GetRedirectURL(eWebsiteName.APDWiki))
        End Select
    End Sub

    ''' <summary>
    ''' In add mode every selected dive is added, so the description shows only the selected count
    ''' and the update picker is disabled.
    ''' </summary>
    Private Sub optAdd_Checked(sender As Object, e As RoutedEventArgs)
        cmbUpdate.IsEnabled = False
        lblUpdateStart.IsEnabled = False
        lblUpdateDesc.Text = Common.lngDLL.LoadText(20074, lstDives.SelectedItems.Count.ToString)
    End Sub

    ''' <summary>
    ''' Recomputes the add/update split for the combo's current position as soon as update mode is
    ''' chosen.
    ''' </summary>
    Private Sub optUpdate_Checked(sender As Object, e As RoutedEventArgs)
        cmbUpdate.IsEnabled = True
        lblUpdateStart.IsEnabled = True
        cmbUpdate_SelectionChanged(Nothing, Nothing)
    End Sub

    Private Sub cmbUpdate_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbUpdate.SelectionChanged
        ' Dives from the chosen combo position to the end are added and the rest are updated. With
        ' 10 entries, index 7 and 5 selected dives, AddCount is 3 and UpdateCount is 2. With only
        ' 2 selected, AddCount is clamped to 2 and UpdateCount is 0.
        Dim AddCount As Integer = cmbUpdate.Items.Count - cmbUpdate.SelectedIndex
        Dim SelectedCount As Integer = lstDives.SelectedItems.Count
        If AddCount > SelectedCount Then
            AddCount = SelectedCount
        End If
        Dim UpdateCount As Integer = lstDives.SelectedItems.Count - AddCount

        lblUpdateDesc.Text = Common.lngDLL.LoadText(20075, AddCount.ToString, UpdateCount.ToString)
    End Sub

    ''' <summary>
    ''' Rebuilds the preview for the selected logbook's ID using the importer matching m_ImportType.
    ''' The checkbox feeds only the Suunto2 and Oceanlog1 importers, and Suunto4 and Oceanlog2 do
    ''' nothing here.
    ''' </summary>
    Private Sub cmbLogbook_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbLogbook.SelectionChanged
        Select Case m_ImportType
            Case eImportType.Suunto2
                clsSuunto2.ShowIgnoredDives = chkAllDives.IsChecked.Value
                clsSuunto2.CreatePreview(CType(cmbLogbook.SelectedItem, Import.ImportBase.ImportLogbook).ID)
                ShowPreview(clsSuunto2.PreviewList)
            Case eImportType.Suunto4, eImportType.Oceanlog2
            Case eImportType.Oceanlog1
                clsOceanlog1.ShowDeletedDives = chkAllDives.IsChecked.Value
                clsOceanlog1.CreatePreview(CType(cmbLogbook.SelectedItem, Import.ImportBase.ImportLogbook).ID)
                ShowPreview(clsOceanlog1.PreviewList)
            Case eImportType.DiveOrganizer
                clsDiveOrganizer.CreatePreview(CType(cmbLogbook.SelectedItem, Import.ImportBase.ImportLogbook).ID)
                ShowPreview(clsDiveOrganizer.PreviewList)
            Case eImportType.IrisDrak
                clsIrisDrak.CreatePreview(CType(cmbLogbook.SelectedItem, Import.ImportBase.ImportLogbook).ID)
                ShowPreview(clsIrisDrak.PreviewList)
            Case eImportType.DCDS2000
                clsDCDS2000.CreatePreview(CType(cmbLogbook.SelectedItem, Import.ImportBase.ImportLogbook).ID)
                ShowPreview(clsDCDS2000.PreviewList)
            Case eImportType.DCDS21
                clsDCDS21.CreatePreview(CType(cmbLogbook.SelectedItem, Import.ImportBase.ImportLogbook).ID)
                ShowPreview(clsDCDS21.PreviewList)
            Case eImportType.DiveAssistant
                clsDiveAssistant.CreatePreview(CType(cmbLogbook.SelectedItem, Import.ImportBase.ImportLogbook).ID)
                ShowPreview(clsDiveAssistant.PreviewList)
            Case eImportType.Atomic
                clsAtomic.CreatePreview(CType(cmbLogbook.SelectedItem, Import.ImportBase.ImportLogbook).ID)
                ShowPreview(clsAtomic.PreviewList)
            Case eImportType.CressiUCI
                clsCressiUCI.CreatePreview(CType(cmbLogbook.SelectedItem, Import.ImportBase.ImportLogbook).ID)
                ShowPreview(clsCressiUCI.PreviewList)
        End Select
    End Sub

    ''' <summary>
    ''' Both states rerun the logbook handler, so the preview reflects the new flag at once.
    ''' </summary>
    Private Sub chkAllDives_Checked(sender As Object, e As RoutedEventArgs) Handles chkAllDives.Checked, chkAllDives.Unchecked
        cmbLogbook_SelectionChanged(chkAllDives, Nothing)
    End Sub

#Region "APD"
    ''' <summary>
    ''' Adds one row per preview dive in list order. Sub-item 1 is "X" when a profile is present and
    ''' sub-item 2 gives the format. Selecting the first row fires SelectionChanged, which sets the
    ''' button states.
    ''' </summary>
    Private Sub LoadAPDProfiles()
        Dim Dive As Alrevo.Import.APD.APDDive
        Dim NewItem As CheckedListViewItem
        lstAPDProfiles.Items.Clear()
        For x As Integer = 0 To clsAPD.PreviewList.Count - 1
            Dive = CType(clsAPD.PreviewList(x), Alrevo.Import.APD.APDDive)
            NewItem = New CheckedListViewItem(Dive.ToString)

            If Dive.HasProfile Then
                NewItem.SubItems.Add("X")
            Else
                NewItem.SubItems.Add("")
            End If

            If Dive.Binary Then
                NewItem.SubItems.Add("BIN")
            Else
                NewItem.SubItems.Add("TXT")
            End If

            lstAPDProfiles.Items.Add(NewItem)
        Next

        If lstAPDProfiles.Items.Count > 0 Then
            lstAPDProfiles.SelectedIndex = 0
        End If
    End Sub

    Private Sub btnAPDPaste_Click(sender As Object, e As RoutedEventArgs) Handles btnAPDPaste.Click
        If lstAPDProfiles.SelectedItems.Count <> 1 Then Exit Sub
        ' SelectedIndex is used directly as the PreviewList index, which relies on LoadAPDProfiles
        ' having added rows in list order.
        Dim Dive As Import.APD.APDDive = CType(clsAPD.PreviewList(lstAPDProfiles.SelectedIndex), Import.APD.APDDive)
        Dive.PasteProfile(Me)
        ' The row is marked only if the paste produced a profile. Selection then advances to the
        ' next row so profiles can be pasted one after another; on the last row it stays put.
        If Dive.HasProfile Then
            CType(lstAPDProfiles.SelectedItem, CheckedListViewItem).SubItems(1) = "X"
            Dim Index As Integer = lstAPDProfiles.SelectedIndex
            If Index < lstAPDProfiles.Items.Count - 1 Then
                lstAPDProfiles.SelectedIndex = Index + 1
                lstAPDProfiles.Focus()
            End If

        End If
    End Sub

    Private Sub btnAPDClear_Click(sender As Object, e As RoutedEventArgs) Handles btnAPDClear.Click
        If lstAPDProfiles.SelectedItems.Count <> 1 Then Exit Sub

        ' Removes the dive's profile and blanks its "X" mark so the list matches the data.
        CType(clsAPD.PreviewList(lstAPDProfiles.SelectedIndex), Import.APD.APDDive).ClearProfile()
        CType(lstAPDProfiles.SelectedItem, CheckedListViewItem).SubItems(1) = ""
    End Sub

    Private Sub lstAPDProfiles_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstAPDProfiles.SelectionChanged
        ' Paste and clear act on a single dive, so any other selection count disables both
        ' buttons.
        If lstAPDProfiles.SelectedItems.Count <> 1 Then
            btnAPDPaste.IsEnabled = False
            btnAPDClear.IsEnabled = False
            Exit Sub
        End If

        If CType(lstAPDProfiles.SelectedItem, CheckedListViewItem).SubItems(2) = "TXT" Then
            btnAPDPaste.IsEnabled = True
            btnAPDClear.IsEnabled = True
        Else
            btnAPDPaste.IsEnabled = True
            btnAPDClear.IsEnabled = True
        End If

    End Sub
#End Region

End Class
End Namespace
