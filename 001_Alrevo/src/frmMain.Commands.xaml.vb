' Routes the main window's menu and sidebar commands to the dialogs and tool windows they open,
' and switches the sidebar between full and minimised layouts. Most handlers first call
' Common.CancelNoOpenLogbook and sometimes Common.CancelUnregistered, and stop when either returns
' True. Windows that can change logbook data have their DataHasChanged event wired to RefreshData,
' so edits made there flow back into the main window. Modeless windows are checked through
' SystemTools.FormIsOpen so that an existing one is restored rather than duplicated. The sidebar
' handlers store their layout through Settings under Sidebar/State.
Imports Alrevo.DataGridNonItemsSource

Imports System.IO
Imports System.Data.SQLite
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports System.Management
Imports System.Xml.Serialization
Imports SYSTEM_POWER_STATUS = System.Windows.Forms.PowerStatus
Imports Devcom
Imports Alrevo.Dialogen
Imports Alrevo.Controls
Imports Alrevo.Tools
Imports System.Linq
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports Microsoft.Toolkit.Uwp.Notifications
Imports Notification
Imports DevExpress.Xpf.Printing
Imports System.Runtime.InteropServices
Imports System.Windows.Controls.Html
Imports System.Windows.Interop

Namespace Alrevo
Partial Public Class frmMain
    Inherits System.Windows.Window

    ''' <summary>
    ''' The clicked MenuItem's Name picks the device sync type. A name not in the Select leaves
    ''' SyncType at the value frmSync sets itself. RefreshData is subscribed before the dialog
    ''' opens, so changes made during the modal session reach the main window.
    ''' </summary>
    Private Sub mnuSync_Click(sender As Object, e As RoutedEventArgs)
        If Common.CancelNoOpenLogbook() Then Exit Sub

        Dim frmSync As New frmSync
        frmSync.Owner = Me
        AddHandler frmSync.DataHasChanged, AddressOf RefreshData
        Select Case DirectCast(sender, MenuItem).Name
            Case "mnuSyncTouch" : frmSync.SyncType = frmSync.eSyncType.Touch
            Case "mnuSynciPhone" : frmSync.SyncType = frmSync.eSyncType.iPhone
            Case "mnuSyncAndroid" : frmSync.SyncType = frmSync.eSyncType.Android
        End Select
        ' The dialog is shown modally only when FormIsOpen reports False for this instance;
        ' otherwise the new instance is dropped without being shown.
        If SystemTools.FormIsOpen(frmSync) = False Then
            frmSync.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' This is the same pattern as mnuSync_Click, but it targets frmWeb and maps each web-service
    ''' menu item's Name to one frmWeb.eSyncType value.
    ''' </summary>
    Private Sub mnuWeb_Click(sender As Object, e As RoutedEventArgs)
        If Common.CancelNoOpenLogbook() Then Exit Sub

        Dim frmSync As New frmWeb
        frmSync.Owner = Me
        AddHandler frmSync.DataHasChanged, AddressOf RefreshData
        Select Case DirectCast(sender, MenuItem).Name
            Case "mnuWebOneDrive" : frmSync.SyncType = frmWeb.eSyncType.OneDrive
            Case "mnuWebDropbox" : frmSync.SyncType = frmWeb.eSyncType.Dropbox
            Case "mnuWebGDrive" : frmSync.SyncType = frmWeb.eSyncType.GDrive
            Case "mnuWebiCloud" : frmSync.SyncType = frmWeb.eSyncType.iCloud
            Case "mnuWebOwnCloud" : frmSync.SyncType = frmWeb.eSyncType.OwnCloud
            Case "mnuWebObtavans" : frmSync.SyncType = frmWeb.eSyncType.Obtavans
            Case "mnuWebDiveboard" : frmSync.SyncType = frmWeb.eSyncType.Diveboard
            Case "mnuWebUemis" : frmSync.SyncType = frmWeb.eSyncType.Uemis
            Case "mnuWebDAN" : frmSync.SyncType = frmWeb.eSyncType.DAN
            Case "mnuWebDeepblu" : frmSync.SyncType = frmWeb.eSyncType.Deepblu
        End Select
        If SystemTools.FormIsOpen(frmSync) = False Then
            frmSync.ShowDialog()
        End If
    End Sub

    Private Sub mnuSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettings.Click
        OpenSettingsForm()
    End Sub

    Private Sub cmnuBackground_Click(sender As Object, e As RoutedEventArgs) Handles mnuBackground.Click, cmnuBackground.Click
        OpenSettingsForm(frmSettings.eListIndex.Appearance)
    End Sub

    Private Sub cmnuWidgets_Click(sender As Object, e As RoutedEventArgs) Handles mnuWidgets.Click, cmnuWidgets.Click
        OpenSettingsForm(frmSettings.eListIndex.Widgets)
    End Sub

    ''' <summary>
    ''' Reopens on the page stored in SettingsIndex, which holds the page the user last left the
    ''' dialog on.
    ''' </summary>
    Public Sub OpenSettingsForm()
        OpenSettingsForm(SettingsIndex, "")
    End Sub

    Public Sub OpenSettingsForm(SelectedIndex As frmSettings.eListIndex)
        OpenSettingsForm(SelectedIndex, "")
    End Sub

    ''' <summary>
    ''' The settings sidebar gets two extra tree nodes, Import and Export, copied from the main
    ''' window's own import/export toolbars. Whatever the dialog result, the main window then
    ''' reapplies background, settings, translation, menus, log info and widgets.
    ''' </summary>
    Public Sub OpenSettingsForm(SelectedIndex As frmSettings.eListIndex, ExpandedTree As String)
        Dim frmSettings As New frmSettings
        If SystemTools.FormIsOpen(frmSettings) = False Then
            frmSettings.Owner = Me
            frmSettings.ListIndex = SelectedIndex
            Dim tviTools As TreeViewImageItem
            Dim btnTool As ToolbarButton
            tviTools = New TreeViewImageItem("/Images/Sidebar/Import.png", Common.lngDLL.LoadText(2012), "Import")
            ' btnTool is typed ToolbarButton, so every child of stkImport must be one, or the loop
            ' throws an InvalidCastException. Each Tag gives both the icon file name and the
            ' node's tag; for example, Tag "Csv" maps to "/Images/Sidebar/Csv.png".
            For Each btnTool In stkImport.Children
                tviTools.Items.Add(New TreeViewImageItem("/Images/Sidebar/" & btnTool.Tag.ToString & ".png", btnTool.Text, btnTool.Tag))
            Next
            ' Only an exact "Import" or "Export" opens a node. The empty string that the shorter
            ' overloads pass leaves both nodes collapsed.
            If ExpandedTree = "Import" Then tviTools.IsExpanded = True
            frmSettings.treeSidebar1.Items.Add(tviTools)
            tviTools = New TreeViewImageItem("/Images/Sidebar/Export.png", Common.lngDLL.LoadText(2018), "Export")
            For Each btnTool In stkExport.Children
                tviTools.Items.Add(New TreeViewImageItem("/Images/Sidebar/" & btnTool.Tag.ToString & ".png", btnTool.Text, btnTool.Tag))
            Next
            If ExpandedTree = "Export" Then tviTools.IsExpanded = True
            frmSettings.treeSidebar1.Items.Add(tviTools)
            frmSettings.ShowDialog()
            ' The page index is read back after ShowDialog returns, so the next call to the
            ' parameterless overload opens on the same page.
            SettingsIndex = frmSettings.ListIndex
            ' Only an accepted dialog (DialogResult True) closes the other windows. The reload
            ' calls below run even after Cancel.
            If frmSettings.DialogResult = True Then
                CloseAllForms(True)
            End If
            SetBackground()
            LoadSettings()
            Translate()
            LoadMenus()
            RefreshLogInfo()
            LoadWidgets()
        End If
    End Sub

    ''' <summary>
    ''' The Tag is stored in the shared Common.LogFile before OpenLogFile is called, because
    ''' OpenLogFile takes its target from that state and not from a parameter.
    ''' </summary>
    Private Sub mnuHistoryLog_Click(sender As Object, e As RoutedEventArgs)
        Common.LogFile = DirectCast(sender, MenuItem).Tag.ToString
        OpenLogFile()
    End Sub

    Private Sub mnuBackup_Click(sender As Object, e As RoutedEventArgs) Handles mnuBackup.Click
        If Common.CancelNoOpenLogbook() Then Exit Sub

        Dim frmBackup As New frmBackup With {
            .Owner = Me
        }
        AddHandler frmBackup.DataHasChanged, AddressOf RefreshData
        frmBackup.ShowDialog()
    End Sub

    Private Sub mnuSort_Click(sender As Object, e As RoutedEventArgs) Handles mnuSort.Click
        If Common.CancelNoOpenLogbook() Then Exit Sub

        Dim frmSort As New frmSort With {
            .Owner = Me
        }
        AddHandler frmSort.DataHasChanged, AddressOf RefreshData
        frmSort.ShowDialog()
    End Sub

    Private Sub mnuCompress_Click(sender As Object, e As RoutedEventArgs) Handles mnuCompress.Click
        If Common.CancelNoOpenLogbook() Then Exit Sub

        ' DeletedRecords is emptied before Compact, so the compaction also reclaims the space
        ' those rows held. RefreshLogInfo then updates the sidebar's logbook information.
        Common.LogDB.SQLQuery("DELETE FROM DeletedRecords")
        Common.LogDB.Compact()
        RefreshLogInfo()
    End Sub

    Private Sub mnuClose_Click(sender As Object, e As RoutedEventArgs) Handles mnuClose.Click
        ' Shutdown ends the whole application, not only this window.
        System.Windows.Application.Current.Shutdown()
    End Sub

    Private Sub mnuViewLogbook_Click(sender As Object, e As RoutedEventArgs) Handles mnuViewLogbook.Click
        OpenLogbookWindow()
    End Sub

    ''' <summary>
    ''' Passing -1 opens or restores the logbook window without navigating anywhere.
    ''' </summary>
    Public Sub OpenLogbookWindow()
        OpenLogbookWindow(-1)
    End Sub

    ''' <summary>
    ''' DiveID follows a small convention. A value of 0 or more navigates to that dive, -1 only
    ''' shows the window, and -2 starts a new dive; for example, 42 opens or restores the window and
    ''' then calls NavigateToID(42).
    ''' </summary>
    Public Sub OpenLogbookWindow(DiveID As Integer)
        If Common.CancelNoOpenLogbook Then Exit Sub
        Mouse.OverrideCursor = Cursors.Wait
        ' frmLog is a field that outlives the window. Once the user closes it, IsLoaded becomes
        ' False and a fresh instance replaces it.
        If frmLog Is Nothing OrElse frmLog.IsLoaded = False Then
            frmLog = New frmLogbook
            AddHandler frmLog.DataHasChanged, AddressOf RefreshData
            frmLog.Owner = Me
            frmLog.Show()
        Else
            If frmLog.WindowState = WindowState.Minimized Then
                frmLog.WindowState = WindowState.Normal
            End If
            frmLog.BringIntoView()
        End If
        ' The cursor is reset before navigating, so the wait cursor covers only window creation or
        ' restore, not NavigateToID or NewDive.
        Mouse.OverrideCursor = Nothing
        If DiveID > -1 Then
            frmLog.NavigateToID(DiveID)
        End If
        If DiveID = -2 Then
            frmLog.NewDive()
        End If
    End Sub

    ''' <summary>
    ''' Unlike OpenLogbookWindow, this never creates the window. It navigates only when the logbook
    ''' is already open and the ID is 0 or more.
    ''' </summary>
    Public Sub ShowDiveInLogbookWindow(DiveID As Integer)
        If SystemTools.FormIsOpen(frmLog) AndAlso DiveID > -1 Then
            frmLog.NavigateToID(DiveID)
        End If
    End Sub

    Private Sub mnuLogbookTable_Click(sender As Object, e As RoutedEventArgs) Handles mnuLogbookTable.Click
        If Common.CancelNoOpenLogbook Then Exit Sub
        If Common.CancelUnregistered() Then Exit Sub
        Mouse.OverrideCursor = Cursors.Wait
        ' The first frmTable exists only to supply its type. FormIsOpen(Type) returns the open
        ' instance or Nothing, and on Nothing a second instance is built and shown.
        Dim win As New frmTable
        win = SystemTools.FormIsOpen(win.GetType)
        If win Is Nothing Then
            win = New frmTable
            AddHandler win.DataHasChanged, AddressOf RefreshData
            win.Owner = Me
            win.Show()
        Else
            If win.WindowState = WindowState.Minimized Then
                win.WindowState = WindowState.Normal
            End If
            win.BringIntoView()
        End If
        Mouse.OverrideCursor = Nothing
    End Sub

    Public Sub mnuMap_Click(sender As Object, e As RoutedEventArgs) Handles mnuMap.Click
        If Common.CancelNoOpenLogbook Then Exit Sub
        If Common.CancelUnregistered() Then Exit Sub
        Mouse.OverrideCursor = Cursors.Wait
        ' This follows the same pattern as the table window, but an existing map window is
        ' restored with Activate instead of BringIntoView. No DataHasChanged handler is attached
        ' here.
        Dim win As New frmMap
        win = SystemTools.FormIsOpen(win.GetType)
        If win Is Nothing Then
            win = New frmMap
            win.Owner = Me
            win.Show()
        Else
            If win.WindowState = WindowState.Minimized Then
                win.WindowState = WindowState.Normal
            End If
            win.Activate()
        End If
        Mouse.OverrideCursor = Nothing
    End Sub

    ''' <summary>
    ''' The photo manager needs an open logbook but skips the registration check that the table, map
    ''' and statistics windows apply.
    ''' </summary>
    Private Sub mnuPhotoManager_Click(sender As Object, e As RoutedEventArgs) Handles mnuPhotoManager.Click
        If Common.CancelNoOpenLogbook Then Exit Sub
        Mouse.OverrideCursor = Cursors.Wait
        Dim win As New frmPhotoManager
        win = SystemTools.FormIsOpen(win.GetType)
        If win Is Nothing Then
            win = New frmPhotoManager
            win.Owner = Me
            win.Show()
        Else
            If win.WindowState = WindowState.Minimized Then
                win.WindowState = WindowState.Normal
            End If
            win.BringIntoView()
        End If
        Mouse.OverrideCursor = Nothing
    End Sub

    ''' <summary>
    ''' The template manager opens modally without any logbook or registration check.
    ''' </summary>
    Private Sub mnuTemplates_Click(sender As Object, e As RoutedEventArgs) Handles mnuTemplates.Click
        Dim win As New frmTemplateManager
        win.Owner = Me
        win.ShowDialog()
    End Sub

    Private Sub mnuLogDetails_Click(sender As Object, e As RoutedEventArgs)
        ' The menu item's Tag must be the name of a frmDetails.eDataType member, or Enum.Parse
        ' throws.
        OpenDetailsWindow(Me, [Enum].Parse(GetType(frmDetails.eDataType), DirectCast(sender, MenuItem).Tag))
    End Sub

    ''' <summary>
    ''' SelectedID -1 is passed through as StartupID when the caller names no record.
    ''' </summary>
    Public Sub OpenDetailsWindow(Owner As Window, DisplayMode As frmDetails.eDataType)
        OpenDetailsWindow(Owner, DisplayMode, -1)
    End Sub

    ''' <summary>
    ''' Owner is a parameter so that windows other than the main one can own the details window.
    ''' FormIsOpen gets the property name "DataType" and its value, so the open-check is keyed on
    ''' the display mode and not just the window type.
    ''' </summary>
    Public Sub OpenDetailsWindow(Owner As Window, DisplayMode As frmDetails.eDataType, SelectedID As Integer)
        If Common.CancelNoOpenLogbook Then Exit Sub
        If Common.CancelUnregistered() Then Exit Sub
        Dim win As New frmDetails
        win.DataType = DisplayMode
        If SystemTools.FormIsOpen(win, "DataType", win.DataType) = False Then
            AddHandler win.DataHasChanged, AddressOf RefreshData
            win.StartupID = SelectedID
            win.Owner = Owner
            win.Show()
        End If
    End Sub

    Public Sub mnuStatGeneral_Click(sender As Object, e As RoutedEventArgs) Handles mnuStatGeneral.Click
        If Common.CancelNoOpenLogbook Then Exit Sub
        If Common.CancelUnregistered() Then Exit Sub

        Mouse.OverrideCursor = Cursors.Wait
        Dim win As New frmStatistics
        win = SystemTools.FormIsOpen(win.GetType)
        If win Is Nothing Then
            win = New frmStatistics
            win.Owner = Me
            win.Show()
        Else
            If win.WindowState = WindowState.Minimized Then
                win.WindowState = WindowState.Normal
            End If
            win.BringIntoView()
        End If
        Mouse.OverrideCursor = Nothing
    End Sub

    ''' <summary>
    ''' The MenuItem Tag must be a frmTree.eTreeType member name. OpenStatTreeForm parses it, and an
    ''' unknown name makes Enum.Parse throw.
    ''' </summary>
    Private Sub mnuStatTree_Click(sender As Object, e As RoutedEventArgs)
        OpenStatTreeForm(DirectCast(sender, MenuItem).Tag.ToString)
    End Sub

    Private Sub OpenStatTreeForm(DisplayMode As String)
        If Common.CancelNoOpenLogbook Then Exit Sub
        If Common.CancelUnregistered() Then Exit Sub

        ' An empty Tag opens nothing. This check runs after the logbook and registration checks,
        ' so those can still cancel first.
        If DisplayMode = "" Then Exit Sub

        Dim win As New frmTree
        win = SystemTools.FormIsOpen(win.GetType)
        If win Is Nothing Then
            win = New frmTree
            win.ExpandedTree = [Enum].Parse(GetType(frmTree.eTreeType), DisplayMode)
            win.Owner = Me
            win.Show()
        Else
            ' For an already open tree window, ExpandedTree is reassigned before it is restored,
            ' so one window is reused for every tree type.
            win.ExpandedTree = [Enum].Parse(GetType(frmTree.eTreeType), DisplayMode)
            If win.WindowState = WindowState.Minimized Then
                win.WindowState = WindowState.Normal
            End If
            win.BringIntoView()
        End If
    End Sub

    ''' <summary>
    ''' A Name other than the two listed leaves Display at frmCalculator's own default. The
    ''' "Display" key passed to FormIsOpen lets the check tell the calculators apart by mode.
    ''' </summary>
    Private Sub mnuCalculator_Click(sender As Object, e As RoutedEventArgs)
        Dim win As New frmCalculator
        Select Case DirectCast(sender, MenuItem).Name
            Case "mnuCalcUnits" : win.Display = frmCalculator.eDisplay.UnitCalculator
            Case "mnuCalcTools" : win.Display = frmCalculator.eDisplay.NitroxCalculator
        End Select
        If SystemTools.FormIsOpen(win, "Display", win.Display) = False Then
            win.Owner = Me
            win.Show()
        End If
    End Sub

    ''' <summary>
    ''' Neither OSTC window needs an open logbook. Each opens modelessly only when FormIsOpen
    ''' reports no existing instance.
    ''' </summary>
    Private Sub mnuOSTCSimulator_Click(sender As Object, e As RoutedEventArgs) Handles mnuOSTCSimulator.Click
        Dim win As New frmOstcSimulator
        If SystemTools.FormIsOpen(win) = False Then
            win.Owner = Me
            win.Show()
        End If
    End Sub

    Private Sub mnuOSTCSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuOSTCSettings.Click
        Dim win As New frmOstcSettings
        If SystemTools.FormIsOpen(win) = False Then
            win.Owner = Me
            win.Show()
        End If
    End Sub

    ''' <summary>
    ''' This runs on PreviewMouseLeftButtonDown, so the admin items are shown or hidden before the
    ''' Tools menu drops open. Keyboard.Modifiers must equal Control exactly; Ctrl+Shift, for
    ''' example, counts as not pressed and hides them.
    ''' </summary>
    Private Sub mnuTools_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles mnuTools.PreviewMouseLeftButtonDown
        If Keyboard.Modifiers = ModifierKeys.Control Then
            SepAdmin.Visibility = Visibility.Visible
            mnuFixLogbookLinks.Visibility = Visibility.Visible
            mnuFixLogbookBuddyLinks.Visibility = Visibility.Visible
        Else
            SepAdmin.Visibility = Visibility.Collapsed
            mnuFixLogbookLinks.Visibility = Visibility.Collapsed
            mnuFixLogbookBuddyLinks.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub mnuFixLogbookLinks_Click(sender As Object, e As RoutedEventArgs) Handles mnuFixLogbookLinks.Click
        ' The False argument is passed straight to Tools.Database.FixLogbookLinks.
        Tools.Database.FixLogbookLinks(False)
    End Sub

    Private Sub mnuFixLogbookBuddyLinks_Click(sender As Object, e As RoutedEventArgs) Handles mnuFixLogbookBuddyLinks.Click
        Tools.Database.FixLogbookBuddyLinks()
    End Sub

    ''' <summary>
    ''' The external-tools menu is rebuilt after the modal dialog closes, so entries added or
    ''' removed there show up at once.
    ''' </summary>
    Private Sub mnuExternalTools_Click(sender As Object, e As RoutedEventArgs) Handles mnuExternalTools.Click
        Dim win As New frmExternalTools
        win.Owner = Me
        win.ShowDialog()
        LoadExternalMenu()
    End Sub

    ''' <summary>
    ''' Each generated external-tool item carries its target in Tag, which goes unchanged to
    ''' Tools.File.OpenFile. A missing Tag throws on ToString.
    ''' </summary>
    Private Sub mnuTools_Click(sender As Object, e As RoutedEventArgs)
        Tools.File.OpenFile(DirectCast(sender, MenuItem).Tag.ToString)
    End Sub

    ''' <summary>
    ''' The main-menu item and both context menus share this handler, and all three sets of check
    ''' marks are kept in step below. The state is saved as "0" under Sidebar/State.
    ''' </summary>
    Private Sub mnuSidebarShow_Click(sender As Object, e As RoutedEventArgs) Handles cmnuSidebarShow.Click, mnuSidebarShow.Click, cmnuSidebarShow2.Click
        brdSidebar1.Visibility = Visibility.Visible
        brdSidebar2.Visibility = Visibility.Visible
        Dim GridWidth As GridLength = grdMain.ColumnDefinitions(0).Width
        ' Column 0 is animated from its current width to 200 rather than set directly, so the
        ' change works from either the minimised or the hidden width.
        AnimateGrid(GridWidth.Value, 200, grdMain.ColumnDefinitions(0))
        stkLogInfo.Visibility = Visibility.Visible
        lblExport.Visibility = Visibility.Visible
        lblImport.Visibility = Visibility.Visible
        lnkMyImports.Visibility = Visibility.Visible
        lnkMyExports.Visibility = Visibility.Visible
        ' Once labels are shown, tooltips are cleared because they would only repeat the visible
        ' text.
        btnDownload.ShowLabel = True
        btnDownload.ToolTip = Nothing
        btnDownload.HorizontalAlignment = HorizontalAlignment.Stretch
        scrHome.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        scrImport.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        scrExport.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        ' The check uses GetType Is, an exact type match, so elements of a class derived from
        ' ToolbarButton are skipped and keep their current look.
        For Each item As UIElement In stkMyImports.Children
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ShowLabel = True
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ToolTip = Nothing
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).HorizontalAlignment = HorizontalAlignment.Stretch
        Next
        For Each item As UIElement In stkMyExports.Children
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ShowLabel = True
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ToolTip = Nothing
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).HorizontalAlignment = HorizontalAlignment.Stretch
        Next
        For Each item As UIElement In stkImport.Children
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ShowLabel = True
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ToolTip = Nothing
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).HorizontalAlignment = HorizontalAlignment.Stretch
        Next
        For Each item As UIElement In stkExport.Children
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ShowLabel = True
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ToolTip = Nothing
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).HorizontalAlignment = HorizontalAlignment.Stretch
        Next
        ' Buttons in the second sidebar only have their label toggled; their tooltips and
        ' alignment are left unchanged.
        For Each item As UIElement In stkSidebar2.Children
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ShowLabel = True
        Next
        mnuSidebarShow.IsChecked = True
        mnuSidebarMin.IsChecked = False
        mnuSidebarHide.IsChecked = False
        cmnuSidebarShow.IsChecked = True
        cmnuSidebarMin.IsChecked = False
        cmnuSidebarHide.IsChecked = False
        cmnuSidebarShow2.IsChecked = True
        cmnuSidebarMin2.IsChecked = False
        cmnuSidebarHide2.IsChecked = False
        Settings.SaveString("Sidebar", "State", "0")
    End Sub

    ''' <summary>
    ''' This mirrors mnuSidebarShow_Click, with column 0 animated to 36 and the state saved as "1".
    ''' </summary>
    Private Sub mnuSidebarMin_Click(sender As Object, e As RoutedEventArgs) Handles cmnuSidebarMin.Click, mnuSidebarMin.Click, cmnuSidebarMin2.Click
        brdSidebar1.Visibility = Visibility.Visible
        brdSidebar2.Visibility = Visibility.Visible
        Dim GridWidth As GridLength = grdMain.ColumnDefinitions(0).Width
        AnimateGrid(GridWidth.Value, 36, grdMain.ColumnDefinitions(0))
        stkLogInfo.Visibility = Visibility.Collapsed
        ' The section labels are Hidden rather than Collapsed so they keep their layout space.
        ' stkLogInfo and the two links are Collapsed and give up theirs.
        lblExport.Visibility = Visibility.Hidden
        lblImport.Visibility = Visibility.Hidden
        lnkMyImports.Visibility = Visibility.Collapsed
        lnkMyExports.Visibility = Visibility.Collapsed
        btnDownload.ShowLabel = False
        ' With the label hidden, the button's Text becomes its tooltip so the command stays
        ' identifiable. Each toolbar loop below does the same.
        btnDownload.ToolTip = btnDownload.Text
        btnDownload.HorizontalAlignment = HorizontalAlignment.Center
        scrHome.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden
        scrImport.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden
        scrExport.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden
        For Each item As UIElement In stkMyImports.Children
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ShowLabel = False
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ToolTip = CType(item, ToolbarButton).Text
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).HorizontalAlignment = HorizontalAlignment.Center
        Next
        For Each item As UIElement In stkMyExports.Children
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ShowLabel = False
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ToolTip = CType(item, ToolbarButton).Text
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).HorizontalAlignment = HorizontalAlignment.Center
        Next
        For Each item As UIElement In stkImport.Children
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ShowLabel = False
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ToolTip = CType(item, ToolbarButton).Text
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).HorizontalAlignment = HorizontalAlignment.Center
        Next
        For Each item As UIElement In stkExport.Children
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ShowLabel = False
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ToolTip = CType(item, ToolbarButton).Text
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).HorizontalAlignment = HorizontalAlignment.Center
        Next
        ' Only ShowLabel changes for stkSidebar2, as in the full layout.
        For Each item As UIElement In stkSidebar2.Children
            If item.GetType Is GetType(ToolbarButton) Then CType(item, ToolbarButton).ShowLabel = False
        Next
        mnuSidebarShow.IsChecked = False
        mnuSidebarMin.IsChecked = True
        mnuSidebarHide.IsChecked = False
        cmnuSidebarShow.IsChecked = False
        cmnuSidebarMin.IsChecked = True
        cmnuSidebarHide.IsChecked = False
        cmnuSidebarShow2.IsChecked = False
        cmnuSidebarMin2.IsChecked = True
        cmnuSidebarHide2.IsChecked = False
        ' Settings stores "1" so that the saved state can restore the minimised sidebar.
        Settings.SaveString("Sidebar", "State", "1")
    End Sub

End Class
End Namespace
