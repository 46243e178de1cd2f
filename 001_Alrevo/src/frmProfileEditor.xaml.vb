' Edits the sampled profile of one logbook dive. LoadData reads the five profile columns of the
' Logbook row for DiveID into a ProfileBuilder. That one builder is shared by reference with the
' main chart, the warning and gas strips and eleven thumbnail charts, and each sample appears as a
' row of the grid. Edits made by typing, pasting, drawing on the chart, inserting, deleting,
' changing the interval or applying an offset and factor are written into the builder;
' UpdateProfiles then recalculates and redraws every chart, and RefreshProfileGrid rebuilds the
' grid rows. Grid selection and the main chart's cursor line and selection are mirrored both ways,
' while DataChanged drives the Apply and Reset buttons and the prompt on closing. SaveData writes
' the builder back and raises DataHasChanged, and bookmarks and gas switches are stored through
' Common.LogDB and shown as markers on the main chart.
Imports GeoFramework
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Data
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.Core.Native
Imports DevExpress.Xpf.Grid
Imports Alrevo.Calculations
Imports Alrevo.Controls
Imports Alrevo.Converter
Imports Alrevo.Logbook
Imports Alrevo.Tools
Namespace Alrevo
''' <summary>
''' Code-behind of the editor window. DiveID has to be set before the window loads, because the
''' Loaded handler calls LoadData, which selects the Logbook row and the tank and bookmark lists by
''' that ID.
''' </summary>
Public Class frmProfileEditor

    ''' <summary>
    ''' The single builder holding all samples of the dive. LoadData hands this same instance to
    ''' every chart control, so anything written through it is seen by all charts on their next
    ''' SetupProfile.
    ''' </summary>
    Private ProfileB As New ProfileBuilder
    ''' <summary>
    ''' Set to True before a batch of cell writes (paste, drawing, Ctrl+Delete).
    ''' GridView1_CellValueChanged then only stores each value in the builder and skips its own
    ''' recalculation and grid rebuild, which would otherwise run once per cell. UpdateProfiles sets
    ''' it back to False.
    ''' </summary>
    Private BulkUpdate As Boolean = False
    ''' <summary>
    ''' Unsaved-changes flag. It is changed only through SetDataChanged, so the Apply and Reset
    ''' buttons stay in step with it, and the Closing handler reads it to decide whether to ask
    ''' about saving.
    ''' </summary>
    Private DataChanged As Boolean = False
    ''' <summary>
    ''' Mirrors the draw-mode toggle. While True, the main chart's context menu is suppressed and
    ''' picking another thumbnail re-applies the drawing axis limits through SetDrawMaxMin.
    ''' </summary>
    Private DrawMode As Boolean = False
    ''' <summary>
    ''' Rows bound to the grid. RefreshProfileGrid refills it with one entry per sample of profile
    ''' 1, so list index i corresponds to sample i of the builder.
    ''' </summary>
    Private DataList As New List(Of ProfileBuilderPoint)
    ''' <summary>
    ''' Makes the save prompt and settings write in the Closing handler run once. It is set back to
    ''' True when the user cancels closing, so the next attempt prompts again.
    ''' </summary>
    Private MeIsOpen As Boolean
    ''' <summary>
    ''' True from mouse down until mouse up on the main chart. While it is set,
    ''' Grid1_SelectionChanged does not copy the grid selection back to the chart, so moving grid
    ''' focus from a chart click does not overwrite the selection being dragged on the chart.
    ''' </summary>
    Private ProfileSelActive As Boolean = False
    ''' <summary>
    ''' Sample index of the marker that was under the pointer at the last mouse down on the main
    ''' chart, or -1 when the pointer was not over a marker. The gas switch edit and delete menu
    ''' items do nothing while it is -1.
    ''' </summary>
    Private ProfileIndex As Integer
    ''' <summary>
    ''' Marker picked when the context menu last opened or when a bookmark was clicked; Nothing when
    ''' the pointer was not over a marker. UpdateBookmark and cmnuDeleteBookmark_Click act on it.
    ''' </summary>
    Private CurBookmark As Bookmark

    ''' <summary>
    ''' Raised with DiveID after SaveData, after a bookmark is saved or deleted through
    ''' UpdateBookmark, and after cmnuDeleteBookmark_Click removes a bookmark.
    ''' </summary>
    Public Event DataHasChanged(DiveID As Long)
    Public Property DiveID As Integer

#Region "Events"

    Private Sub frmProfileEditor_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized

        ' Any exception from theming is swallowed, so a theme failure leaves the grid unthemed and
        ' the window still opens.
        Try
            DevExpress.Xpf.Core.ThemeManager.SetTheme(Grid1, DevExpressTheme)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' The steps run in a fixed order: toolbar toggles are restored first because SetupProfiles
    ''' reads their IsChecked values; charts are configured before LoadData gives them data; and the
    ''' state-applying click handlers run last.
    ''' </summary>
    Private Sub frmProfileEditor_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        MeIsOpen = True
        ' Restores window geometry through SystemTools. A maximized state, a size of 892 by 601
        ' and a position from GetCenterParent relative to MainForm are passed in.
        SystemTools.GetWindowSize(Me, WindowState.Maximized, New Size(892, 601), SystemTools.GetCenterParent(MainForm, Me))
        SystemTools.SetWindowBackground(Me)

        ' Each toggle is stored as "1" or "0" in the ProfileEditor settings section. Every toggle
        ' defaults to off except Sidebar, whose default is "1".
        tbbGrid.IsChecked = Format.ToBoolean(Settings.GetString("ProfileEditor", "Grid", "0"))
        tbbCrosshair.IsChecked = Format.ToBoolean(Settings.GetString("ProfileEditor", "Crosshair", "0"))
        tbbAverage.IsChecked = Format.ToBoolean(Settings.GetString("ProfileEditor", "Average", "0"))
        tbbProfileLabels.IsChecked = Format.ToBoolean(Settings.GetString("ProfileEditor", "ProfileLabels", "0"))
        tbbProfileWarn.IsChecked = Format.ToBoolean(Settings.GetString("ProfileEditor", "ProfileWarning", "0"))
        tbbProfileGas.IsChecked = Format.ToBoolean(Settings.GetString("ProfileEditor", "ProfileGas", "0"))
        tbbZebra.IsChecked = Format.ToBoolean(Settings.GetString("ProfileEditor", "Zebra", "0"))
        tbbSidebar.IsChecked = Format.ToBoolean(Settings.GetString("ProfileEditor", "Sidebar", "1"))

        ' Zoom buttons are hidden outside draw mode; tbbDrawMode_Click shows them while drawing.
        tbbZoomIn.Visibility = Visibility.Collapsed
        tbbZoomOut.Visibility = Visibility.Collapsed
        tbbZoomProfile.Visibility = Visibility.Collapsed

        SetupGrid()
        AddHandlers()
        SetupProfiles()
        Translate()

        LoadData()

        ' The handlers are called directly with Nothing arguments. They read only their toggle's
        ' IsChecked, so this applies the restored states to the warning strip, the gas strip, grid
        ' striping and the sidebar, none of which SetupProfiles covers.
        tbbProfileWarn_Click(Nothing, Nothing)
        tbbProfileGas_Click(Nothing, Nothing)
        tbbZebra_Click(Nothing, Nothing)
        tbbSidebar_Click(Nothing, Nothing)

    End Sub

    Private Sub frmProfileEditor_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing

        ' Without this guard a second Closing event would prompt and save the settings again.
        If MeIsOpen Then
            MeIsOpen = False
            If DataChanged Then
                Dim tMsg As MessageBoxResult
                ' Yes saves and then closes, No closes and drops the edits, and Cancel aborts the
                ' close. On Cancel the window size and toolbar settings are not written.
                tMsg = MessageBox.Show(lngDLL.LoadText(18109), Me.Title, MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                If tMsg = MessageBoxResult.Yes Then
                    SaveData()
                ElseIf tMsg = MessageBoxResult.Cancel Then
                    e.Cancel = True
                    MeIsOpen = True
                    Exit Sub
                End If
            End If
            ' Window size and toolbar toggles are saved only on the path where the window really
            ' closes.
            SystemTools.SetWindowSize(Me)
            If Not Owner Is Nothing Then
                Owner.Focus()
            End If
            ' Written as "1" or "0", the same form that the Loaded handler reads back with
            ' Format.ToBoolean.
            Settings.SaveString("ProfileEditor", "Grid", Format.ToBooleanString(tbbGrid.IsChecked, "1", "0"))
            Settings.SaveString("ProfileEditor", "Crosshair", Format.ToBooleanString(tbbCrosshair.IsChecked, "1", "0"))
            Settings.SaveString("ProfileEditor", "Average", Format.ToBooleanString(tbbAverage.IsChecked, "1", "0"))
            Settings.SaveString("ProfileEditor", "ProfileLabels", Format.ToBooleanString(tbbProfileLabels.IsChecked, "1", "0"))
            Settings.SaveString("ProfileEditor", "ProfileWarning", Format.ToBooleanString(tbbProfileWarn.IsChecked, "1", "0"))
            Settings.SaveString("ProfileEditor", "ProfileGas", Format.ToBooleanString(tbbProfileGas.IsChecked, "1", "0"))
            Settings.SaveString("ProfileEditor", "Zebra", Format.ToBooleanString(tbbZebra.IsChecked, "1", "0"))
            Settings.SaveString("ProfileEditor", "Sidebar", Format.ToBooleanString(tbbSidebar.IsChecked, "1", "0"))
        End If

    End Sub

    ''' <summary>
    ''' Fills the title, tooltips, button texts and menu headers with texts from lngDLL by numeric
    ''' ID. The refresh, copy, paste and delete tooltips get their key names appended by
    ''' GetShortcutString; F5, Ctrl+V and Delete are handled in GridView1_PreviewKeyDown.
    ''' </summary>
    Private Sub Translate()

        Dim lngTXT As Language = lngDLL

        Title = lngTXT.LoadText(18291)
        tbbCrosshair.ToolTip = lngTXT.LoadText(18126)
        tbbAverage.ToolTip = lngTXT.LoadText(18128)
        tbbGrid.ToolTip = lngTXT.LoadText(18129)
        tbbInterval.ToolTip = lngTXT.LoadText(18539)
        tbbFirst.ToolTip = lngTXT.LoadText(3010)
        tbbPrevious.ToolTip = lngTXT.LoadText(3011)
        tbbNext.ToolTip = lngTXT.LoadText(3012)
        tbbLast.ToolTip = lngTXT.LoadText(3013)
        tbbRefresh.ToolTip = SystemTools.GetShortcutString(lngTXT.LoadText(5203), System.Windows.Forms.Shortcut.F5)
        tbbCopy.ToolTip = SystemTools.GetShortcutString(lngTXT.LoadText(18096), System.Windows.Forms.Shortcut.CtrlC)
        tbbPaste.ToolTip = SystemTools.GetShortcutString(lngTXT.LoadText(18232), System.Windows.Forms.Shortcut.CtrlV)
        tbbInsert.ToolTip = lngTXT.LoadText(2056)
        tbbDelete.ToolTip = SystemTools.GetShortcutString(lngTXT.LoadText(4556), System.Windows.Forms.Shortcut.Del)
        tbbZebra.ToolTip = lngTXT.LoadText(3007)
        tbbApply.Text = lngTXT.LoadText(3017)
        tbbSidebar.ToolTip = lngTXT.LoadText(3014)

        tbbProfileWarn.ToolTip = lngTXT.LoadText(18266)
        tbbProfileGas.ToolTip = lngTXT.LoadText(18267)
        tbbAddGasSwitch.ToolTip = lngTXT.LoadText(18269)
        tbbAddBookmark.ToolTip = lngTXT.LoadText(18334)
        tbbAdjust.ToolTip = lngTXT.LoadText(18340)

        tbbReset.Text = lngTXT.LoadText(18236)
        tbbZoomIn.ToolTip = lngTXT.LoadText(5307)
        tbbZoomOut.ToolTip = lngTXT.LoadText(5308)
        tbbDrawMode.Text = lngTXT.LoadText(18290)
        tbbMeasure.ToolTip = lngTXT.LoadText(18285)
        tbbProfileLabels.ToolTip = lngTXT.LoadText(18284)

        cmnuCopy.Header = lngTXT.LoadText(18096)
        cmnuPaste.Header = lngTXT.LoadText(18232)
        cmnuSelRow.Header = lngTXT.LoadText(3018)
        cmnuSelCol.Header = lngTXT.LoadText(3019)
        cmnuAddGasSwitch.Header = lngTXT.LoadText(18263)
        cmnuEditGasSwitch.Header = lngTXT.LoadText(18339)
        cmnuDeleteGasSwitch.Header = lngTXT.LoadText(18337)

        cmnuAddBookmark.Header = lngTXT.LoadText(18334)
        cmnuEditBookmark.Header = lngTXT.LoadText(18336)
        cmnuDeleteBookmark.Header = lngTXT.LoadText(18335)

        cmnuSelectAll.Header = lngTXT.LoadText(18289)
        cmnuSelectInv.Header = lngTXT.LoadText(20028)
        cmnuSelectAll2.Header = lngTXT.LoadText(18289)

        lngTXT = Nothing

    End Sub

    Private Sub AddHandlers()

        ' All eleven thumbnails share Profile_Click, which tells them apart by control Name. A
        ' renamed thumbnail therefore also needs a matching Case there.
        AddHandler Profile1.Click, AddressOf Profile_Click
        AddHandler Profile2.Click, AddressOf Profile_Click
        AddHandler Profile3.Click, AddressOf Profile_Click
        AddHandler Profile4.Click, AddressOf Profile_Click
        AddHandler Profile5.Click, AddressOf Profile_Click
        AddHandler Profile6.Click, AddressOf Profile_Click
        AddHandler Profile7.Click, AddressOf Profile_Click
        AddHandler Profile8.Click, AddressOf Profile_Click
        AddHandler Profile9.Click, AddressOf Profile_Click
        AddHandler Profile10.Click, AddressOf Profile_Click
        AddHandler Profile11.Click, AddressOf Profile_Click

    End Sub

    ''' <summary>
    ''' Adds one marker on the main chart for each bookmark stored for DiveID. It only sets markers;
    ''' callers that remove a bookmark clear its marker with SetMarker(..., False) before calling
    ''' this.
    ''' </summary>
    Private Sub LoadBookmarks()

        For Each tBookmark In Collections.GetBookmarkList(DiveID)
            ProfileMain.SetMarker(tBookmark)
        Next

    End Sub

    Private Sub SetupProfiles()

        ' The cursor line, selection and markers on the main chart are the link to the grid.
        ' AutoClearSelection is off so a selection made by dragging stays visible and can mirror
        ' the grid selection.
        ProfileMain.ShowCursorLine = True
        ProfileMain.ShowDecoCeiling = True
        ProfileMain.ShowLine34 = True
        ProfileMain.ProfileTitleText = lngDLL.LoadText(18052)
        ProfileMain.InnerMargin = New Thickness(25, 10, 15, 15)
        ' Grid, crosshair, average and label options come from the toolbar toggles, so this must
        ' run after the Loaded handler has restored them.
        ProfileMain.ShowGridX = tbbGrid.IsChecked
        ProfileMain.ShowGridY = tbbGrid.IsChecked
        ProfileMain.ShowCrosshair = tbbCrosshair.IsChecked
        ProfileMain.ShowAverage = tbbAverage.IsChecked
        ProfileMain.ShowAllGasLabels = tbbProfileLabels.IsChecked
        ProfileMain.ShowSelection = True
        ProfileMain.AutoClearSelection = False
        ProfileMain.MarkerType = Controls.Profile.eMarkerType.Dot
        ProfileMain.MarkerColor = Colors.Goldenrod
        ProfileMain.Refresh(True)

        ' The warning and gas strips have no X scale of their own. Their left and right inner
        ' margins (25 and 15) match the main chart's, so their plotting areas start and end at the
        ' same horizontal offsets.
        ProfileWarn.ProfileType = Controls.Profile.eProfileType.Warning
        ProfileWarn.ShowScaleX = False
        ProfileWarn.InnerMargin = New Thickness(25, 2, 15, 1)
        ProfileWarn.Refresh(True)

        ProfileGas.ProfileType = Controls.Profile.eProfileType.Gas
        ProfileGas.ShowScaleX = False
        ProfileGas.ShowScaleY = False
        ProfileGas.InnerMargin = New Thickness(25, 1, 15, 2)
        ProfileGas.Refresh(True)

        ' Each thumbnail shows one profile type without scales, with a hand cursor because
        ' clicking it moves that type to the main chart. An empty NoProfileText leaves a thumbnail
        ' blank when its data is missing.
        Profile1.ProfileType = Controls.Profile.eProfileType.Depth
        Profile1.NoProfileText = ""
        Profile1.ProfileTitleText = lngDLL.LoadText(18052)
        Profile1.ShowScaleX = False
        Profile1.ShowScaleY = False
        Profile1.InnerMargin = New Thickness(2)
        Profile1.BorderColor = SystemColors.ActiveBorderColor
        Profile1.ProfileThickness = 1
        Profile1.DefaultCursor = Cursors.Hand
        Profile1.Refresh(True)

        Profile2.ProfileType = Controls.Profile.eProfileType.Temperature
        Profile2.NoProfileText = ""
        Profile2.ProfileTitleText = lngDLL.LoadText(18215)
        Profile2.ShowScaleX = False
        Profile2.ShowScaleY = False
        Profile2.InnerMargin = New Thickness(2)
        Profile2.BorderColor = SystemColors.ActiveBorderColor
        Profile2.ProfileThickness = 1
        Profile2.DefaultCursor = Cursors.Hand
        Profile2.Refresh(True)

        Profile3.ProfileType = Controls.Profile.eProfileType.Pressure1
        Profile3.NoProfileText = ""
        Profile3.ProfileTitleText = lngDLL.LoadText(18216) & " 1"
        Profile3.ShowScaleX = False
        Profile3.ShowScaleY = False
        Profile3.InnerMargin = New Thickness(2)
        Profile3.BorderColor = SystemColors.ActiveBorderColor
        Profile3.ProfileThickness = 1
        Profile3.DefaultCursor = Cursors.Hand
        Profile3.Refresh(True)

        Profile4.ProfileType = Controls.Profile.eProfileType.Pressure2
        Profile4.NoProfileText = ""
        Profile4.ProfileTitleText = lngDLL.LoadText(18216) & " 2"
        Profile4.ShowScaleX = False
        Profile4.ShowScaleY = False
        Profile4.InnerMargin = New Thickness(2)
        Profile4.BorderColor = SystemColors.ActiveBorderColor
        Profile4.ProfileThickness = 1
        Profile4.DefaultCursor = Cursors.Hand
        Profile4.Refresh(True)

        Profile5.ProfileType = Controls.Profile.eProfileType.Pressure3
        Profile5.NoProfileText = ""
        Profile5.ProfileTitleText = lngDLL.LoadText(18216) & " 3"
        Profile5.ShowScaleX = False
        Profile5.ShowScaleY = False
        Profile5.InnerMargin = New Thickness(2)
        Profile5.BorderColor = SystemColors.ActiveBorderColor
        Profile5.ProfileThickness = 1
        Profile5.DefaultCursor = Cursors.Hand
        Profile5.Refresh(True)

        Profile6.ProfileType = Controls.Profile.eProfileType.RBT
        Profile6.NoProfileText = ""
        Profile6.ProfileTitleText = lngDLL.LoadText(18217)
        Profile6.ShowScaleX = False
        Profile6.ShowScaleY = False
        Profile6.InnerMargin = New Thickness(2)
        Profile6.BorderColor = SystemColors.ActiveBorderColor
        Profile6.ProfileThickness = 1
        Profile6.DefaultCursor = Cursors.Hand
        Profile6.Refresh(True)

        Profile7.ProfileType = Controls.Profile.eProfileType.HeartRate
        Profile7.NoProfileText = ""
        Profile7.ProfileTitleText = lngDLL.LoadText(18218)
        Profile7.ShowScaleX = False
        Profile7.ShowScaleY = False
        Profile7.InnerMargin = New Thickness(2)
        Profile7.BorderColor = SystemColors.ActiveBorderColor
        Profile7.ProfileThickness = 1
        Profile7.DefaultCursor = Cursors.Hand
        Profile7.Refresh(True)

        Profile8.ProfileType = Controls.Profile.eProfileType.ppO2
        Profile8.NoProfileText = ""
        ' Fixed title for calculated values. LoadData changes it to "ppO2" when the dive's tanks
        ' make it a rebreather dive.
        Profile8.ProfileTitleText = "ppO2 (Calculated)"
        Profile8.ShowScaleX = False
        Profile8.ShowScaleY = False
        Profile8.InnerMargin = New Thickness(2)
        Profile8.BorderColor = SystemColors.ActiveBorderColor
        Profile8.ProfileThickness = 1
        Profile8.DefaultCursor = Cursors.Hand
        Profile8.Refresh(True)

        Profile9.ProfileType = Controls.Profile.eProfileType.DecoTime
        Profile9.NoProfileText = ""
        Profile9.ProfileTitleText = lngDLL.LoadText(18264)
        Profile9.ShowScaleX = False
        Profile9.ShowScaleY = False
        Profile9.InnerMargin = New Thickness(2)
        Profile9.BorderColor = SystemColors.ActiveBorderColor
        Profile9.ProfileThickness = 1
        Profile9.DefaultCursor = Cursors.Hand
        Profile9.Refresh(True)

        Profile10.ProfileType = Controls.Profile.eProfileType.OTU
        Profile10.NoProfileText = ""
        Profile10.ProfileTitleText = "OTU"
        Profile10.ShowScaleX = False
        Profile10.ShowScaleY = False
        Profile10.InnerMargin = New Thickness(2)
        Profile10.BorderColor = SystemColors.ActiveBorderColor
        Profile10.ProfileThickness = 1
        Profile10.DefaultCursor = Cursors.Hand
        Profile10.Refresh(True)

        Profile11.ProfileType = Controls.Profile.eProfileType.CNS
        Profile11.NoProfileText = ""
        Profile11.ProfileTitleText = "CNS"
        Profile11.ShowScaleX = False
        Profile11.ShowScaleY = False
        Profile11.InnerMargin = New Thickness(2)
        Profile11.BorderColor = SystemColors.ActiveBorderColor
        Profile11.ProfileThickness = 1
        Profile11.DefaultCursor = Cursors.Hand
        Profile11.Refresh(True)

    End Sub

    ''' <summary>
    ''' Full redraw after the samples change: the builder recalculates its derived values, every
    ''' chart is set up again from it, bookmarks are re-placed, the cursor line is put back and the
    ''' charts are redrawn. With IncludeMain False the main chart is still set up again but not
    ''' redrawn here.
    ''' </summary>
    Private Sub UpdateProfiles(ByVal IncludeMain As Boolean)

        Dim tCursorPos As Double

        ' Read before the charts are set up again and written back afterwards, so the cursor line
        ' ends where it was before the rebuild.
        tCursorPos = ProfileMain.CursorLinePosition

        ' Clearing the flag here closes any bulk batch. Code that sets BulkUpdate must therefore
        ' end with a call to UpdateProfiles; otherwise later single-cell edits would keep skipping
        ' their recalculation.
        BulkUpdate = False
        ProfileB.CalcValues()
        ProfileMain.SetupProfile()
        ProfileWarn.SetupProfile()
        ProfileGas.SetupProfile()
        Profile1.SetupProfile()
        Profile2.SetupProfile()
        Profile3.SetupProfile()
        Profile4.SetupProfile()
        Profile5.SetupProfile()
        Profile6.SetupProfile()
        Profile7.SetupProfile()
        Profile8.SetupProfile()
        Profile9.SetupProfile()
        Profile10.SetupProfile()
        Profile11.SetupProfile()

        ' Markers are placed again after SetupProfile on the main chart.
        LoadBookmarks()
        SetCursorLinePosition(tCursorPos)
        RefreshProfiles(IncludeMain)

    End Sub

    Private Sub SetCursorLinePosition(ByVal CursorPos As Double)

        ProfileMain.CursorLinePosition = CursorPos

    End Sub

    ''' <summary>
    ''' Only redraws the charts; nothing is recalculated. It is used on its own where the samples
    ''' did not change, for example after bookmark edits.
    ''' </summary>
    Private Sub RefreshProfiles(ByVal IncludeMain As Boolean)

        If IncludeMain Then
            ProfileMain.Refresh()
        End If

        ProfileWarn.Refresh()
        ProfileGas.Refresh()

        Profile1.Refresh()
        Profile2.Refresh()
        Profile3.Refresh()
        Profile4.Refresh()
        Profile5.Refresh()
        Profile6.Refresh()
        Profile7.Refresh()
        Profile8.Refresh()
        Profile9.Refresh()
        Profile10.Refresh()
        Profile11.Refresh()

    End Sub

    ''' <summary>
    ''' Column moving, filtering and grouping are turned off because other code addresses columns by
    ''' visible index (GetColumnIndex, PasteData) and rows by visible index as sample index
    ''' (UpdateProfileBuilder callers). Moving or filtering would break both mappings.
    ''' </summary>
    Private Sub SetupGrid()

        GridView1.AllowBandMoving = False
        GridView1.AllowColumnFiltering = False
        GridView1.AllowColumnMoving = False
        GridView1.AllowFilterEditor = False
        GridView1.AllowFixedColumnMenu = False
        GridView1.AllowGrouping = False
        GridView1.IsColumnMenuEnabled = False

    End Sub

    ''' <summary>
    ''' Loads the dive's profile into the builder, connects the builder and tank list to the charts
    ''' and rebuilds the grid. Reset also calls it to throw away unsaved edits.
    ''' </summary>
    Private Sub LoadData()

        Dim tRow As DataRow
        Dim tCmd As String
        Dim tColl As List(Of Tank)
        Dim tIdx As Integer

        ' The dive's tanks feed the rebreather check and the tank lists of the main, gas and ppO2
        ' charts below.
        tColl = Collections.GetTankList(DiveID)

        tCmd = String.Format("SELECT ID, Number, Divetime, ProfileInt, Profile, Profile2, Profile3, Profile4, Profile5 " & _
                             "FROM Logbook " & _
                             "WHERE ID={0}", DiveID)
        Common.LogDB.LoadData(tCmd, "Logbook")

        ' When no row matches DiveID, nothing below runs: the builder, charts, grid and
        ' DataChanged keep their previous state.
        If Common.LogDB.DBTable.Rows.Count <> 0 Then

            tRow = Common.LogDB.DBTable.Rows(0)
            Title = lngDLL.LoadText(18291) & " - " & lngDLL.LoadText(13273) & " " & Format.ToNumericString(tRow("Number"))

            ' The builder is cleared first so no samples from an earlier load remain. The five
            ' profile strings go into slots 1 to 5.
            ProfileB.Clear()
            ProfileB(1) = Format.ToNormalString(tRow("Profile"))
            ProfileB(2) = Format.ToNormalString(tRow("Profile2"))
            ProfileB(3) = Format.ToNormalString(tRow("Profile3"))
            ProfileB(4) = Format.ToNormalString(tRow("Profile4"))
            ProfileB(5) = Format.ToNormalString(tRow("Profile5"))

            ' A stored interval of 0 falls back to 10. RefreshProfileGrid advances each row's time
            ' by Interval seconds, so this gives 10-second samples.
            tIdx = Format.ToNumericInt(tRow("ProfileInt"))
            If tIdx = 0 Then
                tIdx = 10
            End If
            ProfileB.Interval = tIdx

            ' A Divetime of 0 falls back to 60. It is used only when profile 1 is missing and an
            ' empty one is built from it; tbbInsert_Click passes minutes to the same call (sample
            ' count × interval ÷ 60).
            tIdx = Format.ToNumericInt(tRow("Divetime"))
            If tIdx = 0 Then
                tIdx = 60
            End If
            If Not ProfileB.ProfileAvailable(1) Then
                ProfileB.CreateEmptyProfile1(tIdx)
            End If
            ' Missing profiles 2 to 5 are created empty, so every slot holds a profile before
            ' CalcValues runs.
            If Not ProfileB.ProfileAvailable(2) Then
                ProfileB.CreateEmptyProfile(2)
            End If
            If Not ProfileB.ProfileAvailable(3) Then
                ProfileB.CreateEmptyProfile(3)
            End If
            If Not ProfileB.ProfileAvailable(4) Then
                ProfileB.CreateEmptyProfile(4)
            End If
            If Not ProfileB.ProfileAvailable(5) Then
                ProfileB.CreateEmptyProfile(5)
            End If

            ProfileB.CalcValues()

            ' Every chart gets the same builder reference, not a copy of its data. After this, any
            ' edit through ProfileB reaches all charts once they are set up again.
            ProfileMain.ProfileB = ProfileB
            ProfileWarn.ProfileB = ProfileB
            ProfileGas.ProfileB = ProfileB

            Profile1.ProfileB = ProfileB
            Profile2.ProfileB = ProfileB
            Profile3.ProfileB = ProfileB
            Profile4.ProfileB = ProfileB
            Profile5.ProfileB = ProfileB
            Profile6.ProfileB = ProfileB
            Profile7.ProfileB = ProfileB
            Profile8.ProfileB = ProfileB
            Profile9.ProfileB = ProfileB
            Profile10.ProfileB = ProfileB
            Profile11.ProfileB = ProfileB

            ' The lists are cleared first because LoadData can run again through Reset; otherwise
            ' tanks would be added twice.
            ProfileMain.TankList.Clear()
            ProfileGas.TankList.Clear()
            Profile8.TankList.Clear()

            ' Computed once from the tank list and copied to the gas and ppO2 charts so the three
            ' agree.
            ProfileMain.IsRebreather = Dive.IsRebreatherDive(tColl)
            ProfileGas.IsRebreather = ProfileMain.IsRebreather
            Profile8.IsRebreather = ProfileMain.IsRebreather

            If Profile8.IsRebreather Then
                Profile8.ProfileTitleText = "ppO2"
            End If

            ' Tanks are keyed by ID. A repeated ID is skipped because Dictionary.Add would throw
            ' on an existing key. Only ProfileMain's list is checked, but the three lists are
            ' always filled together, so they hold the same entries.
            For Each tTank In tColl
                If Not ProfileMain.TankList.ContainsKey(tTank.ID) Then
                    ProfileMain.TankList.Add(tTank.ID, tTank)
                    ProfileGas.TankList.Add(tTank.ID, tTank)
                    Profile8.TankList.Add(tTank.ID, tTank)
                End If
            Next

            ' The ppO2 thumbnail is set up again here because its rebreather flag, title and tank
            ' list changed after SetupProfiles first configured it.
            Profile8.SetupProfile()

            LoadBookmarks()
            RefreshProfiles(True)

            RefreshProfileGrid()

            ' Freshly loaded data counts as unchanged, which also disables Apply and Reset after a
            ' reset.
            SetDataChanged(False)

        End If

    End Sub


    ''' <summary>
    ''' Writes the builder's interval and five profile strings back to the Logbook row for DiveID.
    ''' It then stamps the row, notifies listeners and clears the change flag.
    ''' </summary>
    Private Sub SaveData()

        Dim tRow As DataRow
        Dim tCmd As String

        ' The row is selected again, including Updated, so DBTable holds exactly the row to
        ' change.
        tCmd = String.Format("SELECT ID, ProfileInt, Profile, Profile2, Profile3, Profile4, Profile5, Updated " & _
                             "FROM Logbook " & _
                             "WHERE ID={0}", DiveID)
        Common.LogDB.LoadData(tCmd, "Logbook")

        ' Changes are written only when exactly one row matches. Otherwise nothing is saved and
        ' DataChanged stays set.
        If Common.LogDB.DBTable.Rows.Count = 1 Then

            tRow = Common.LogDB.DBTable.Rows(0)

            tRow("ProfileInt") = ProfileB.Interval
            ' A profile that the builder reports as empty is stored as an empty string instead of
            ' its content.
            If Not ProfileB.IsEmptyProfile(1) Then
                tRow("Profile") = ProfileB(1)
            Else
                tRow("Profile") = ""
            End If
            If Not ProfileB.IsEmptyProfile(2) Then
                tRow("Profile2") = ProfileB(2)
            Else
                tRow("Profile2") = ""
            End If
            If Not ProfileB.IsEmptyProfile(3) Then
                tRow("Profile3") = ProfileB(3)
            Else
                tRow("Profile3") = ""
            End If
            If Not ProfileB.IsEmptyProfile(4) Then
                tRow("Profile4") = ProfileB(4)
            Else
                tRow("Profile4") = ""
            End If
            If Not ProfileB.IsEmptyProfile(5) Then
                tRow("Profile5") = ProfileB(5)
            Else
                tRow("Profile5") = ""
            End If

            ' The modification stamp is written in UTC.
            tRow("Updated") = DateTime.UtcNow

            Common.LogDB.UpdateData(Common.LogDB.DBTable)

            ' Raised only after UpdateData, so listeners that reload the dive see the saved
            ' profile.
            RaiseEvent DataHasChanged(DiveID)

            SetDataChanged(False)

        End If

    End Sub

    ''' <summary>
    ''' Shows frmBookmark to add a bookmark at the cursor line (AddBookmark True), or to edit or
    ''' delete CurBookmark when it is a plain bookmark. Gas switch markers never open this dialog
    ''' unless AddBookmark is True. The Bookmarks row is created, updated or deleted, and markers
    ''' and listeners are refreshed.
    ''' </summary>
    Private Sub UpdateBookmark(ByVal AddBookmark As Boolean)

        Dim tFrm As New frmBookmark
        Dim tRow As DataRow
        ' Stays -1 when there is no CurBookmark. The Bookmarks lookup below then finds no row and
        ' a new one is created.
        Dim tID As Integer = -1

        If AddBookmark OrElse (Not CurBookmark Is Nothing AndAlso _
                               CurBookmark.BookmarkType = Bookmark.eBookmarkType.Bookmark) Then

            ' A bookmark needs a sample under the cursor line; outside the drawn profile the user
            ' gets a message and nothing else happens.
            If Not ProfileMain.IsWithinProfile(ProfileMain.CursorLinePosition) Then
                MessageBox.Show(lngDLL.LoadText(18338), lngDLL.LoadText(18334), MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If

            If AddBookmark Then
                ' The cursor position is in minutes. Example: GetRealValueX returns 12.5, so the
                ' TimeSpan is 12 min 30 s, Floor(TotalMinutes) gives 12 and Seconds formatted "00"
                ' gives "30", which yields " @12:30 min". A value of 3.1 gives "@3:06 min".
                Dim tTime As TimeSpan = TimeSpan.FromMinutes(ProfileMain.GetRealValueX(ProfileMain.CursorLinePosition))
                tFrm.Title = lngDLL.LoadText(18334) & " @" & Math.Floor(tTime.TotalMinutes).ToString & ":" & tTime.Seconds.ToString("00") & " min"
            ElseIf Not CurBookmark Is Nothing Then
                ' An existing bookmark stores its Divetime in seconds, matching the minutes × 60
                ' conversion used when a new row is created.
                Dim tTime As TimeSpan = TimeSpan.FromSeconds(CurBookmark.Divetime)
                tFrm.Title = lngDLL.LoadText(18332) & " @" & Math.Floor(tTime.TotalMinutes).ToString & ":" & tTime.Seconds.ToString("00") & " min"
            Else
                tFrm.Title = lngDLL.LoadText(18332)
            End If

            tFrm.Owner = Me
            ' Editing an existing marker pre-fills its text and comments and shows the delete
            ' button on the dialog.
            If Not CurBookmark Is Nothing Then
                tFrm.btnDelete.Visibility = Visibility.Visible
                tID = CurBookmark.ID
                tFrm.cmbBookmark.Text = CurBookmark.BookmarkText
                tFrm.txtComments.Text = CurBookmark.Comments
            End If

            If tFrm.ShowDialog() = True Then

                Common.LogDB.LoadData("SELECT * FROM Bookmarks WHERE ID=" & tID, "Bookmarks")
                ' A new row is built when adding or when the stored record no longer exists.
                ' AddBookmark is forced to True so the row is appended further down.
                If Common.LogDB.DBTable.Rows.Count = 0 OrElse AddBookmark Then
                    AddBookmark = True
                    tRow = Common.LogDB.DBTable.NewRow
                    tRow("ID") = Common.LogDB.GetNextID("Bookmarks")
                    tRow("LogID") = DiveID
                    ' Divetime is saved in whole seconds: for example 12.505 minutes gives 750.3,
                    ' which rounds to 750.
                    tRow("Divetime") = Math.Round(ProfileMain.GetRealValueX(ProfileMain.CursorLinePosition) * 60)
                    tRow("UUID") = Guid.NewGuid()
                Else
                    tRow = Common.LogDB.DBTable.Rows(0)
                End If

                ' For a delete, the marker is removed using the bookmark's sample index at the
                ' current interval. The row's UUID is recorded in DeletedRecords with a UTC
                ' timestamp, and the row is then marked deleted. The UUID is read before Delete
                ' because a deleted DataRow no longer gives access to its current values.
                If tFrm.DeleteClicked Then
                    ProfileMain.SetMarker(CurBookmark.GetProfileIndex(ProfileMain.ProfileB.Interval), False)
                    Common.LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) " & _
                                                        "VALUES({0}, '{1}', '{2}')", Common.LogDB.GetNextID("DeletedRecords"), tRow("UUID"), DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
                    tRow.Delete()
                Else
                    ' For add or edit, the dialog text and comments are copied in and the row is
                    ' stamped in UTC. Only a new row has to be added to the table.
                    tRow("Bookmark") = tFrm.cmbBookmark.Text
                    tRow("Comments") = tFrm.txtComments.Text
                    tRow("Updated") = DateTime.UtcNow
                    If AddBookmark Then
                        Common.LogDB.DBTable.Rows.Add(tRow)
                    End If
                End If

                ' One UpdateData call commits whichever of add, edit or delete was applied to
                ' DBTable.
                Common.LogDB.UpdateData(Common.LogDB.DBTable)

                LoadBookmarks()
                RefreshProfiles(True)
                RaiseEvent DataHasChanged(DiveID)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds DataList from the builder, one row per sample of profile 1, and rebinds the grid.
    ''' It then restores the focused column and row, or picks the column of the main chart's type.
    ''' </summary>
    Private Sub RefreshProfileGrid()

        Dim tPP As ProfileBuilderPoint
        Dim tDate As DateTime = Nothing
        Dim tFormat As String

        ' When ProfileB.DiveTime is below 60, the hour part is left out of the row time.
        If ProfileB.DiveTime < 60 Then
            tFormat = "mm:ss"
        Else
            tFormat = "HH:mm:ss"
        End If

        DataList.Clear()

        ' The time is advanced before formatting, so each row shows the end of its sample. With a
        ' 10-second interval, row 0 shows 00:10 and row 1 shows 00:20. tDate starts at
        ' DateTime.MinValue, so the formatted text is simply the elapsed time.
        For tIdx = 0 To ProfileB.ProfilePoints(1) - 1
            tDate = tDate.AddSeconds(ProfileB.Interval)
            tPP = New ProfileBuilderPoint(tDate.ToString(tFormat))
            ' Display rounding: depth to 2 decimals; temperature, tank pressures and stop depth to
            ' 1; RBT, heart rate and compass to whole numbers. Other values are shown as the
            ' builder returns them.
            tPP.Depth = Math.Round(ProfileB.GetDepth(tIdx), 2)
            tPP.Deco = ProfileB.IsWarning(tIdx, ProfileBuilder.eWarningType.Deco)
            tPP.WarningRBT = ProfileB.IsWarning(tIdx, ProfileBuilder.eWarningType.RBT)
            tPP.WarningAscent = ProfileB.IsWarning(tIdx, ProfileBuilder.eWarningType.Ascent)
            tPP.WarningMissedStop = ProfileB.IsWarning(tIdx, ProfileBuilder.eWarningType.DecoIgnored)
            tPP.WarningWork = ProfileB.IsWarning(tIdx, ProfileBuilder.eWarningType.Work)
            tPP.Temperature = Math.Round(ProfileB.GetTemperature(tIdx), 1)
            tPP.Tank1 = Math.Round(ProfileB.GetPress1(tIdx), 1)
            tPP.Tank2 = Math.Round(ProfileB.GetPress2(tIdx), 1)
            tPP.Tank3 = Math.Round(ProfileB.GetPress3(tIdx), 1)
            tPP.TankID = ProfileB.GetTankID(tIdx)
            tPP.RBT = Math.Round(ProfileB.GetRBT(tIdx))
            tPP.Heartrate = Math.Round(ProfileB.GetHeartrate(tIdx))
            tPP.Compass = Math.Round(ProfileB.GetCompass(tIdx))
            tPP.DecoTime = ProfileB.GetDecoTime(tIdx)
            tPP.StopTime = ProfileB.GetStopTime(tIdx)
            tPP.StopDepth = Math.Round(ProfileB.GetStopDepth(tIdx), 1)
            tPP.PO21 = ProfileB.GetPPO2(tIdx, 1)
            tPP.PO22 = ProfileB.GetPPO2(tIdx, 2)
            tPP.PO23 = ProfileB.GetPPO2(tIdx, 3)
            tPP.OTU = ProfileB.GetOTU(tIdx)
            tPP.CNS = ProfileB.GetCNS(tIdx)
            tPP.Setpoint = ProfileB.GetSetpoint(tIdx)
            DataList.Add(tPP)
        Next

        ' The current column and focused row are captured before rebinding, because replacing
        ' ItemsSource resets them. They are restored afterwards.
        Dim tClmn As GridColumn = CType(Grid1.CurrentColumn, GridColumn)
        Dim tRow As Integer = GridView1.FocusedRowHandle

        ' ItemsSource is cleared first because DataList is the same instance every time. Assigning
        ' it again without clearing would not give the grid a new source to rebind to.
        Grid1.ItemsSource = Nothing
        Grid1.ItemsSource = DataList

        If Not tClmn Is Nothing Then
            Grid1.CurrentColumn = Grid1.Columns(CType(tClmn, BaseColumn).VisibleIndex)
            GridView1.MoveFocusedRow(Grid1.GetRowVisibleIndexByHandle(tRow))
            GridView1.SelectCell(GridView1.FocusedRowHandle, CType(Grid1.CurrentColumn, GridColumn))
        Else
            ' With no current column, the column for the main chart's type is chosen and focus
            ' goes to the first row.
            Grid1.CurrentColumn = Grid1.Columns(GetColumnIndex)
            GridView1.MoveFocusedRow(0)
            GridView1.SelectCell(GridView1.FocusedRowHandle, CType(Grid1.CurrentColumn, GridColumn))
        End If

        ' Resets the width of the first N columns to 80, where N is the number of visible columns.
        For iC As Integer = 0 To GridView1.VisibleColumns.Count - 1
            Grid1.Columns(iC).Width = 80
        Next

    End Sub

    ''' <summary>
    ''' Pastes tab-separated clipboard text into the grid. A single value with several cells
    ''' selected is written into each selected cell. Otherwise the text is written as a block whose
    ''' top-left corner is the smallest visible row and column among the selected cells. Values
    ''' reach the builder through GridView1_CellValueChanged, and one recalculation follows at the
    ''' end.
    ''' </summary>
    Private Sub PasteData()

        Dim tDict As New Dictionary(Of Integer, String)
        Dim tRows As String()
        Dim tCells As String()
        Dim tRowIdx As Integer
        Dim tCellIdx As Integer
        Dim tGridColIdx As Integer
        Dim tGridRowIdx As Integer

        ' Trim drops leading and trailing whitespace, including a final line break, so a copied
        ' block does not yield an extra empty last line. Rows are split by Environment.NewLine and
        ' cells by tab.
        tRows = Clipboard.GetText.Trim.Split(Environment.NewLine)
        tCells = tRows(0).Split(vbTab)

        ' BulkUpdate keeps each SetCellValue from triggering its own recalculation; UpdateProfiles
        ' at the end clears it.
        BulkUpdate = True

        ' Fill mode: copying "5" and selecting 20 cells writes "5" into all 20. A value the cell
        ' rejects raises an exception that is swallowed, so that cell keeps its old value.
        If GridView1.GetSelectedCells.Count > 1 And tRows.Length = 1 And tCells.Length = 1 Then
            For Each tCell In GridView1.GetSelectedCells
                Try
                    Grid1.SetCellValue(tCell.RowHandle, tCell.Column.FieldName, tRows(0))
                Catch ex As Exception
                End Try
            Next
        Else

            ' Starting from the row count and column count, the loop lowers both to the minima
            ' over the selected cells. For example, cells in rows 4 to 9 and columns 2 to 3 give a
            ' start row of 4 and a start column of 2.
            If GridView1.GetSelectedCells.Count >= 1 Then
                tGridRowIdx = Grid1.VisibleRowCount
                tGridColIdx = GridView1.VisibleColumns.Count
                For Each tCell In GridView1.GetSelectedCells
                    Dim tTargetIdx As Integer = Grid1.GetRowVisibleIndexByHandle(tCell.RowHandle)
                    If tTargetIdx < tGridRowIdx Then
                        tGridRowIdx = tTargetIdx
                    End If

                    If CType(tCell.Column, GridColumn).VisibleIndex < tGridColIdx Then
                        tGridColIdx = CType(tCell.Column, GridColumn).VisibleIndex
                    End If
                Next
            End If

            ' When the focused row is the new-item row, the start row is replaced with one more
            ' than the handle of the second-to-last visible row.
            If CType(GridView1.FocusedRowHandle, Integer) = GridControl.NewItemRowHandle Then
                tGridRowIdx = Grid1.GetRowHandleByVisibleIndex(Grid1.VisibleRowCount - 2) + 1
            End If

            ' Maps each visible index to its field name, so pasted cells fill consecutive visible
            ' columns from the start column rightwards.
            For Each tCol As GridColumn In GridView1.VisibleColumns
                tDict.Add(tCol.VisibleIndex, tCol.FieldName)
            Next

            For tRowIdx = 0 To tRows.Length - 1
                Dim tRow As String = tRows(tRowIdx)
                ' Empty lines are skipped without moving to the next grid row.
                If tRow = "" Then
                    Continue For
                End If
                tCells = tRow.Split(vbTab)
                tCellIdx = tGridColIdx
                For iC As Integer = 0 To tCells.Length - 1
                    ' Cells beyond the last visible column are dropped instead of wrapping to the
                    ' next row.
                    If tCellIdx > GridView1.VisibleColumns.Count - 1 Then
                        Exit For
                    End If
                    Try
                        Grid1.SetCellValue(Grid1.GetRowHandleByVisibleIndex(tGridRowIdx), tDict(tCellIdx), tCells(iC).TrimStart)
                    Catch ex As Exception
                    End Try
                    tCellIdx += 1
                Next

                ' The paste never adds rows. With 10 rows, a start row of 8 and 5 lines of text,
                ' only rows 8 and 9 receive values.
                If tGridRowIdx >= Grid1.VisibleRowCount - 1 Then
                    Exit For
                End If

                tGridRowIdx += 1
            Next

        End If

        ' The change flag is set even when every cell rejected its value.
        SetDataChanged(True)
        Grid1.RefreshData()
        UpdateProfiles(True)

    End Sub

    ''' <summary>
    ''' Selects every row of the given column in the grid and selects the whole main chart.
    ''' </summary>
    Private Sub SelectColumn(ByVal Column As GridColumn, ByVal Invert As Boolean)

        Grid1.SelectedItems.Clear()
        GridView1.SelectCells(Grid1.GetRowHandleByVisibleIndex(0), Column, Grid1.GetRowHandleByVisibleIndex(Grid1.VisibleRowCount - 1), Column)
        ProfileMain.SelectAll()

    End Sub

    ''' <summary>
    ''' With SwitchIdx at -1, a gas switch is added at the sample under the cursor line, and both
    ''' tank choices start at that sample's tank. Otherwise the switch at SwitchIdx is edited, with
    ''' the from and to tanks read at SwitchIdx and SwitchIdx + 1. The chosen tanks are written
    ''' through ProfileB.SetTankID.
    ''' </summary>
    Private Sub AddGasSwitch(Optional ByVal SwitchIdx As Integer = -1)

        ' A switch needs a sample under the cursor line; outside the profile only a message is
        ' shown.
        If Not ProfileMain.IsWithinProfile(ProfileMain.CursorLinePosition) Then
            MessageBox.Show(lngDLL.LoadText(18299), lngDLL.LoadText(18263), MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim tFrm As New frmGasSwitch
        Dim tIdx As Integer = ProfileMain.GetProfileIndex(ProfileMain.CursorLinePosition)
        Dim tTimeSpan As TimeSpan = TimeSpan.FromMinutes(ProfileMain.GetRealValueX(ProfileMain.CursorLinePosition))

        If SwitchIdx > -1 Then
            tIdx = SwitchIdx
            tFrm.Title = lngDLL.LoadText(18339)
            tFrm.FromTankID = ProfileB.GetTankID(SwitchIdx)
            tFrm.ToTankID = ProfileB.GetTankID(SwitchIdx + 1)
        Else
            tFrm.Title = lngDLL.LoadText(18263)
            tFrm.FromTankID = ProfileB.GetTankID(tIdx)
            tFrm.ToTankID = ProfileB.GetTankID(tIdx)
        End If

        ' The header time is rebuilt from the sample index. For example, index 45 at a 10-second
        ' interval gives 450 s, which is shown as "@ 7:30 min".
        tTimeSpan = TimeSpan.FromSeconds(ProfileMain.ProfileB.Interval * tIdx)

        tFrm.Owner = Me
        tFrm.DiveID = DiveID

        ' The depth shown is the main chart's value at the cursor line with one decimal, followed
        ' by the depth unit string for UnitFeet.
        tFrm.lblHeader.Text = String.Format("@ {0} min / {1} {2}", Math.Floor(tTimeSpan.TotalMinutes).ToString & ":" & tTimeSpan.Seconds.ToString("00"), _
                                            ProfileMain.GetProfileValue(ProfileMain.CursorLinePosition).ToString("0.0"), Units.GetDepthString(UnitFeet))
        tFrm.lblFromTank.IsEnabled = True
        tFrm.cmbFromTank.IsEnabled = True

        If tFrm.ShowDialog Then

            ProfileB.SetTankID(tIdx, tFrm.FromTankID, tFrm.ToTankID)

            ' The grid is rebuilt before the charts are recalculated. The loop below then copies
            ' each sample's tank ID again from the builder, so the rows show the values as they
            ' are after CalcValues.
            RefreshProfileGrid()
            UpdateProfiles(True)

            SetDataChanged(True)

            For tRowIdx = 0 To ProfileB.ProfilePoints(1) - 1
                DataList(tRowIdx).TankID = ProfileB.GetTankID(tRowIdx)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Before drawing on an empty chart, makes sure the builder slot used by the main chart's type
    ''' exists: depth uses 1; temperature, Pressure1 and RBT use 2; Pressure2, Pressure3 and heart
    ''' rate use 3; deco time uses 4; ppO2, OTU and CNS use 5. If the chart still has no data,
    ''' OverwriteMaxMin(max, min) sets a fixed axis range so there is room to draw.
    ''' </summary>
    Private Sub SetDrawMaxMin()

        Select Case ProfileMain.ProfileType

            Case Controls.Profile.eProfileType.Depth
                If Not ProfileB.ProfileAvailable(1) Then
                    ProfileB.CreateEmptyProfile(1)
                    ProfileMain.SetupProfile()
                End If
                If Not ProfileMain.HasProfile Then
                    ' Depth range 0 to 130 when UnitFeet is set, otherwise 0 to 40.
                    ProfileMain.OverwriteMaxMin(IIf(UnitFeet, 130, 40), 0)
                End If

            Case Controls.Profile.eProfileType.Temperature
                If Not ProfileB.ProfileAvailable(2) Then
                    ProfileB.CreateEmptyProfile(2)
                    ProfileMain.SetupProfile()
                End If
                If Not ProfileMain.HasProfile Then
                    ' Temperature range 32 to 95 when UnitFahrenh is set, otherwise 0 to 35.
                    ProfileMain.OverwriteMaxMin(IIf(UnitFahrenh, 95, 35), IIf(UnitFahrenh, 32, 0))
                End If

            Case Controls.Profile.eProfileType.Pressure1
                If Not ProfileB.ProfileAvailable(2) Then
                    ProfileB.CreateEmptyProfile(2)
                    ProfileMain.SetupProfile()
                End If
                If Not ProfileMain.HasProfile Then
                    ' Pressure range 0 to 3600 when UnitPsi is set, otherwise 0 to 250; the same
                    ' limits apply to all three tank pressures.
                    ProfileMain.OverwriteMaxMin(IIf(UnitPsi, 3600, 250), 0)
                End If

            Case Controls.Profile.eProfileType.Pressure2
                If Not ProfileB.ProfileAvailable(3) Then
                    ProfileB.CreateEmptyProfile(3)
                    ProfileMain.SetupProfile()
                End If
                If Not ProfileMain.HasProfile Then
                    ProfileMain.OverwriteMaxMin(IIf(UnitPsi, 3600, 250), 0)
                End If

            Case Controls.Profile.eProfileType.Pressure3
                If Not ProfileB.ProfileAvailable(3) Then
                    ProfileB.CreateEmptyProfile(3)
                    ProfileMain.SetupProfile()
                End If
                If Not ProfileMain.HasProfile Then
                    ProfileMain.OverwriteMaxMin(IIf(UnitPsi, 3600, 250), 0)
                End If

            Case Controls.Profile.eProfileType.RBT
                If Not ProfileB.ProfileAvailable(2) Then
                    ProfileB.CreateEmptyProfile(2)
                    ProfileMain.SetupProfile()
                End If
                If Not ProfileMain.HasProfile Then
                    ' Fixed ranges for the remaining types: RBT 0 to 99, heart rate 50 to 100,
                    ' ppO2 0 to 2, deco time 0 to 99, and OTU and CNS 0 to 100.
                    ProfileMain.OverwriteMaxMin(99, 0)
                End If

            Case Controls.Profile.eProfileType.HeartRate
                If Not ProfileB.ProfileAvailable(3) Then
                    ProfileB.CreateEmptyProfile(3)
                    ProfileMain.SetupProfile()
                End If
                If Not ProfileMain.HasProfile Then
                    ProfileMain.OverwriteMaxMin(100, 50)
                End If

            Case Controls.Profile.eProfileType.ppO2
                If Not ProfileB.ProfileAvailable(5) Then
                    ProfileB.CreateEmptyProfile(5)
                    ProfileMain.SetupProfile()
                End If
                If Not ProfileMain.HasProfile Then
                    ProfileMain.OverwriteMaxMin(2, 0)
                End If

            Case Controls.Profile.eProfileType.DecoTime
                If Not ProfileB.ProfileAvailable(4) Then
                    ProfileB.CreateEmptyProfile(4)
                    ProfileMain.SetupProfile()
                End If
                If Not ProfileMain.HasProfile Then
                    ProfileMain.OverwriteMaxMin(99, 0)
                End If

            Case Controls.Profile.eProfileType.OTU
                If Not ProfileB.ProfileAvailable(5) Then
                    ProfileB.CreateEmptyProfile(5)
                    ProfileMain.SetupProfile()
                End If
                If Not ProfileMain.HasProfile Then
                    ProfileMain.OverwriteMaxMin(100, 0)
                End If

            Case Controls.Profile.eProfileType.CNS
                If Not ProfileB.ProfileAvailable(5) Then
                    ProfileB.CreateEmptyProfile(5)
                    ProfileMain.SetupProfile()
                End If
                If Not ProfileMain.HasProfile Then
                    ProfileMain.OverwriteMaxMin(100, 0)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Keeps DataChanged and the Apply and Reset buttons in step: both buttons are enabled exactly
    ''' while there are unsaved changes.
    ''' </summary>
    Private Sub SetDataChanged(ByVal Value As Boolean)

        DataChanged = Value

        If Value Then
            tbbApply.IsEnabled = True
            tbbReset.IsEnabled = True
        Else
            tbbApply.IsEnabled = False
            tbbReset.IsEnabled = False
        End If

    End Sub

    ''' <summary>
    ''' Sends one grid edit to the matching builder setter. FieldName is a ProfileBuilderPoint
    ''' property name, as bound by the grid columns. RowIndex is the grid's visible row index, which
    ''' equals the sample index because SetupGrid turns off filtering and grouping. Value is handed
    ''' over as Object and implicitly converted to the setter's parameter type. A field name with no
    ''' Case, such as the time column, is ignored.
    ''' </summary>
    Private Sub UpdateProfileBuilder(ByVal FieldName As String,
                                     ByVal Value As Object,
                                     ByVal RowIndex As Integer)

        Select Case FieldName

            Case "Depth"
                ProfileB.SetDepth(RowIndex, Value)

            Case "Deco"
                ProfileB.SetWarning(RowIndex, Value, ProfileBuilder.eWarningType.Deco)

            Case "WarningRBT"
                ProfileB.SetWarning(RowIndex, Value, ProfileBuilder.eWarningType.RBT)

            Case "WarningAscent"
                ProfileB.SetWarning(RowIndex, Value, ProfileBuilder.eWarningType.Ascent)

            Case "WarningMissedStop"
                ProfileB.SetWarning(RowIndex, Value, ProfileBuilder.eWarningType.DecoIgnored)

            Case "WarningWork"
                ProfileB.SetWarning(RowIndex, Value, ProfileBuilder.eWarningType.Work)

            Case "Temperature"
                ProfileB.SetTemperature(RowIndex, Value)

            Case "Tank1"
                ProfileB.SetPress1(RowIndex, Value)

            Case "Tank2"
                ProfileB.SetPress2(RowIndex, Value)

            Case "Tank3"
                ProfileB.SetPress3(RowIndex, Value)

            Case "TankID"
                ' Uses the single-value form of SetTankID for one sample; AddGasSwitch uses the
                ' form with from and to tanks.
                ProfileB.SetTankID(RowIndex, Value)

            Case "RBT"
                ProfileB.SetRBT(RowIndex, Value)

            Case "Heartrate"
                ProfileB.SetHeartrate(RowIndex, Value)

            Case "Compass"
                ProfileB.SetCompass(RowIndex, Value)

            Case "DecoTime"
                ProfileB.SetDecoTime(RowIndex, Value)

            Case "StopTime"
                ProfileB.SetStopTime(RowIndex, Value)

            Case "StopDepth"
                ProfileB.SetStopDepth(RowIndex, Value)

            Case "PO21"
                ProfileB.SetPPO2(RowIndex, Value, 1)

            Case "PO22"
                ProfileB.SetPPO2(RowIndex, Value, 2)

            Case "PO23"
                ProfileB.SetPPO2(RowIndex, Value, 3)

            Case "OTU"
                ProfileB.SetOTU(RowIndex, Value)

            Case "CNS"
                ProfileB.SetCNS(RowIndex, Value)

            Case "Setpoint"
                ProfileB.SetSetpoint(RowIndex, Value)

        End Select

    End Sub

    ''' <summary>
    ''' Applies value × Factor + Offset to every sample of the main chart's type. For example, a
    ''' depth of 10 with Factor 1.1 and Offset -0.5 becomes 10.5. The loop bound is the point count
    ''' of the builder slot that holds that type, the same mapping as in SetDrawMaxMin.
    ''' </summary>
    Private Sub AdjustProfile(Optional ByVal Offset As Double = 0,
                              Optional ByVal Factor As Double = 1)

        Select Case ProfileMain.ProfileType

            Case Controls.Profile.eProfileType.Depth
                For tIdx = 0 To ProfileB.ProfilePoints(1) - 1
                    ProfileB.SetDepth(tIdx, ProfileB.GetDepth(tIdx, True) * Factor + Offset)
                Next

            Case Controls.Profile.eProfileType.Temperature
                For tIdx = 0 To ProfileB.ProfilePoints(2) - 1
                    ProfileB.SetTemperature(tIdx, ProfileB.GetTemperature(tIdx, True) * Factor + Offset)
                Next

            Case Controls.Profile.eProfileType.Pressure1
                For tIdx = 0 To ProfileB.ProfilePoints(2) - 1
                    ProfileB.SetPress1(tIdx, ProfileB.GetPress1(tIdx, True) * Factor + Offset)
                Next

            Case Controls.Profile.eProfileType.RBT
                For tIdx = 0 To ProfileB.ProfilePoints(2) - 1
                    ' RBT, heart rate and deco time are rounded to whole numbers after adjusting,
                    ' so 7 × 1.1 gives 8 rather than 7.7.
                    ProfileB.SetRBT(tIdx, Math.Round(ProfileB.GetRBT(tIdx) * Factor + Offset))
                Next

            Case Controls.Profile.eProfileType.Pressure2
                For tIdx = 0 To ProfileB.ProfilePoints(3) - 1
                    ProfileB.SetPress2(tIdx, ProfileB.GetPress2(tIdx, True) * Factor + Offset)
                Next

            Case Controls.Profile.eProfileType.Pressure3
                For tIdx = 0 To ProfileB.ProfilePoints(3) - 1
                    ProfileB.SetPress3(tIdx, ProfileB.GetPress3(tIdx, True) * Factor + Offset)
                Next

            Case Controls.Profile.eProfileType.HeartRate
                For tIdx = 0 To ProfileB.ProfilePoints(3) - 1
                    ProfileB.SetHeartrate(tIdx, Math.Round(ProfileB.GetHeartrate(tIdx) * Factor + Offset))
                Next

            Case Controls.Profile.eProfileType.DecoTime
                For tIdx = 0 To ProfileB.ProfilePoints(4) - 1
                    ProfileB.SetDecoTime(tIdx, Math.Round(ProfileB.GetDecoTime(tIdx) * Factor + Offset))
                Next

            Case Controls.Profile.eProfileType.ppO2
                ' For the ppO2 chart, the setpoint values are the ones adjusted.
                For tIdx = 0 To ProfileB.ProfilePoints(5) - 1
                    ProfileB.SetSetpoint(tIdx, ProfileB.GetSetpoint(tIdx) * Factor + Offset)
                Next

            Case Controls.Profile.eProfileType.OTU
                For tIdx = 0 To ProfileB.ProfilePoints(5) - 1
                    ProfileB.SetOTU(tIdx, ProfileB.GetOTU(tIdx) * Factor + Offset)
                Next

            Case Controls.Profile.eProfileType.CNS
                For tIdx = 0 To ProfileB.ProfilePoints(5) - 1
                    ProfileB.SetCNS(tIdx, ProfileB.GetCNS(tIdx) * Factor + Offset)
                Next

        End Select

        ' The change flag is set first, then the charts are recalculated, and the grid is rebuilt
        ' last so it shows the adjusted values.
        SetDataChanged(True)
        UpdateProfiles(True)
        RefreshProfileGrid()

    End Sub

    ''' <summary>
    ''' Returns the grid column index for the main chart's type. These indexes depend on the fixed
    ''' column order of the grid's bound fields, kept fixed by SetupGrid. For any other type, the
    ''' first selected cell's column is used, or column 1 when nothing is selected.
    ''' </summary>
    Private Function GetColumnIndex()

        If ProfileMain.ProfileType = Controls.Profile.eProfileType.Depth Then
            Return 1 'Depth
        ElseIf ProfileMain.ProfileType = Controls.Profile.eProfileType.Temperature Then
            Return 7 'Temperature
        ElseIf ProfileMain.ProfileType = Controls.Profile.eProfileType.Pressure1 Then
            Return 8 'Pressure 1
        ElseIf ProfileMain.ProfileType = Controls.Profile.eProfileType.Pressure2 Then
            Return 9 'Pressure 2
        ElseIf ProfileMain.ProfileType = Controls.Profile.eProfileType.Pressure3 Then
            Return 10 'Pressure 3
        ElseIf ProfileMain.ProfileType = Controls.Profile.eProfileType.RBT Then
            Return 12 'RBT
        ElseIf ProfileMain.ProfileType = Controls.Profile.eProfileType.HeartRate Then
            Return 13 'Heartrate
        ElseIf ProfileMain.ProfileType = Controls.Profile.eProfileType.DecoTime Then
            Return 15 'Decotime
        ElseIf ProfileMain.ProfileType = Controls.Profile.eProfileType.ppO2 Then
            Return 18 'Setpoint
        ElseIf ProfileMain.ProfileType = Controls.Profile.eProfileType.OTU Then
            Return 21 'OTU
        ElseIf ProfileMain.ProfileType = Controls.Profile.eProfileType.CNS Then
            Return 22 'CNS
        Else
            If GridView1.GetSelectedCells.Count > 0 Then
                Return CType(GridView1.GetSelectedCells(0).Column, BaseColumn).VisibleIndex
            Else
                Return 1
            End If
        End If

    End Function

    Private Function GetRowCount() As Integer

        Return Grid1.VisibleRowCount

    End Function

    ''' <summary>
    ''' On mouse down on the main chart, remembers which marker (if any) was under the pointer and
    ''' sets ProfileSelActive. It then moves grid focus to the sample under the cursor line in the
    ''' column of the active type. The flag stops Grid1_SelectionChanged from pushing that grid
    ''' change back into the chart.
    ''' </summary>
    Private Sub ProfileMain_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles ProfileMain.MouseDown

        Dim tColIdx As Integer = GetColumnIndex()
        Dim tRowIdx As Integer = ProfileMain.GetProfileIndex(ProfileMain.CursorLinePosition)

        If ProfileMain.IsCursorOverMarker Then
            ProfileIndex = ProfileMain.GetProfileIndex(ProfileMain.GetMarkerPoint.X)
        Else
            ProfileIndex = -1
        End If

        ProfileSelActive = True

        ProfileMain.Refresh()

        Grid1.SelectedItems.Clear()
        Grid1.CurrentColumn = Grid1.Columns(tColIdx)
        GridView1.MoveFocusedRow(tRowIdx)
        GridView1.SelectCell(Grid1.GetRowHandleByListIndex(tRowIdx), CType(Grid1.Columns(tColIdx), GridColumn))

    End Sub

    ''' <summary>
    ''' When a selection was dragged on the main chart, the same sample range is selected in the
    ''' grid column of the active type, with focus on its end row. Clearing ProfileSelActive
    ''' afterwards lets later grid selection changes reach the chart again, and focusing the grid
    ''' sends keyboard shortcuts there.
    ''' </summary>
    Private Sub ProfileMain_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles ProfileMain.MouseUp

        Dim tStartIdx As Integer
        Dim tEndIdx As Integer
        Dim tColIdx As Integer = GetColumnIndex()

        If ProfileMain.SelectionStart > -1 AndAlso ProfileSelActive Then

            tStartIdx = ProfileMain.GetProfileIndex(ProfileMain.SelectionStart)
            tEndIdx = ProfileMain.GetProfileIndex(ProfileMain.SelectionEnd)

            Grid1.SelectedItems.Clear()
            GridView1.MoveFocusedRow(tEndIdx)
            GridView1.SelectCells(Grid1.GetRowHandleByListIndex(tStartIdx), CType(Grid1.Columns(tColIdx), GridColumn), _
                                  Grid1.GetRowHandleByListIndex(tEndIdx), CType(Grid1.Columns(tColIdx), GridColumn))

        End If

        ProfileSelActive = False
        ProfileMain.Refresh()
        Grid1.Focus()

    End Sub

    ''' <summary>
    ''' PointList maps sample index to drawn value. Each value is written into the cell of the
    ''' active type's column. ProfileB is not written here directly; the builder is updated by
    ''' GridView1_CellValueChanged, which BulkUpdate keeps from recalculating per cell. One
    ''' UpdateProfiles and one grid rebuild follow.
    ''' </summary>
    Private Sub ProfileMain_DrawCompleted(ByVal PointList As System.Collections.Generic.Dictionary(Of Integer, Double)) Handles ProfileMain.DrawCompleted

        If PointList.Count > 0 Then

            Dim tColIdx As Integer = GetColumnIndex()
            Dim tPoint As KeyValuePair(Of Integer, Double)

            BulkUpdate = True
            For Each tPoint In PointList
                Grid1.SetCellValue(Grid1.GetRowHandleByListIndex(tPoint.Key), Grid1.Columns(tColIdx), tPoint.Value)
            Next

            SetDataChanged(True)

            ' The chart selection is cleared so the drawn range is not left selected.
            ProfileMain.SelectionStart = -1
            ProfileMain.SelectionEnd = -1

            ' After the loop, tPoint holds the last entry of PointList, so the cursor line and
            ' grid focus move to the last drawn sample.
            SetCursorLinePosition(ProfileMain.GetDrawingPos(tPoint.Key))

            Grid1.SelectedItems.Clear()
            GridView1.MoveFocusedRow(tPoint.Key)
            GridView1.SelectCell(GridView1.FocusedRowHandle, Grid1.Columns(tColIdx))
            UpdateProfiles(True)
            RefreshProfileGrid()
        End If

    End Sub

    Private Sub ProfileMain_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles ProfileMain.ContextMenuOpening

        ' In draw mode the menu is marked handled so it does not open; CurBookmark and item
        ' visibility are still updated.
        If DrawMode Then
            e.Handled = True
        End If

        If ProfileMain.IsCursorOverMarker() Then
            CurBookmark = ProfileMain.GetCurrentMarker()
        Else
            CurBookmark = Nothing
        End If

        ' Add items appear only when the pointer is not over a marker and the main chart shows
        ' depth. Edit and delete items appear only for a marker of the matching type, either gas
        ' switch or bookmark.
        cmnuAddGasSwitch.Visibility = Format.BooleanToVisibility(CurBookmark Is Nothing AndAlso
                                                                 ProfileMain.ProfileType = Controls.Profile.eProfileType.Depth)
        cmnuEditGasSwitch.Visibility = Format.BooleanToVisibility(Not CurBookmark Is Nothing AndAlso
                                                                  CurBookmark.BookmarkType = Bookmark.eBookmarkType.GasSwitch)
        cmnuDeleteGasSwitch.Visibility = Format.BooleanToVisibility(Not CurBookmark Is Nothing AndAlso
                                                                    CurBookmark.BookmarkType = Bookmark.eBookmarkType.GasSwitch)

        cmnuAddBookmark.Visibility = Format.BooleanToVisibility(CurBookmark Is Nothing AndAlso
                                                                ProfileMain.ProfileType = Controls.Profile.eProfileType.Depth)
        cmnuEditBookmark.Visibility = Format.BooleanToVisibility(Not CurBookmark Is Nothing AndAlso
                                                                 CurBookmark.BookmarkType = Bookmark.eBookmarkType.Bookmark)
        cmnuDeleteBookmark.Visibility = Format.BooleanToVisibility(Not CurBookmark Is Nothing AndAlso
                                                                   CurBookmark.BookmarkType = Bookmark.eBookmarkType.Bookmark)

    End Sub

    Private Sub ProfileMain_BookmarkClick(sender As Object, e As RoutedEventArgs) Handles ProfileMain.BookmarkClick

        ' Clicking a marker opens the bookmark editor for it. UpdateBookmark ignores the click
        ' when the marker is a gas switch.
        CurBookmark = ProfileMain.GetCurrentMarker
        cmnuEditBookmark_Click(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Moves the clicked thumbnail's type and title onto the main chart, matching the sender by
    ''' control Name. It re-applies draw limits in draw mode and re-places markers for depth. The
    ''' gas switch button is enabled only for depth. Grid focus moves to the first row of the column
    ''' for the new type.
    ''' </summary>
    Private Sub Profile_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim pProfile As Controls.Profile = sender

        Select Case pProfile.Name
            Case "Profile1"
                ProfileMain.ProfileType = Profile1.ProfileType
                ProfileMain.ProfileTitleText = Profile1.ProfileTitleText

            Case "Profile2"
                ProfileMain.ProfileType = Profile2.ProfileType
                ProfileMain.ProfileTitleText = Profile2.ProfileTitleText

            Case "Profile3"
                ProfileMain.ProfileType = Profile3.ProfileType
                ProfileMain.ProfileTitleText = Profile3.ProfileTitleText

            Case "Profile4"
                ProfileMain.ProfileType = Profile4.ProfileType
                ProfileMain.ProfileTitleText = Profile4.ProfileTitleText

            Case "Profile5"
                ProfileMain.ProfileType = Profile5.ProfileType
                ProfileMain.ProfileTitleText = Profile5.ProfileTitleText

            Case "Profile6"
                ProfileMain.ProfileType = Profile6.ProfileType
                ProfileMain.ProfileTitleText = Profile6.ProfileTitleText

            Case "Profile7"
                ProfileMain.ProfileType = Profile7.ProfileType
                ProfileMain.ProfileTitleText = Profile7.ProfileTitleText

            Case "Profile8"
                ProfileMain.ProfileType = Profile8.ProfileType
                ProfileMain.ProfileTitleText = Profile8.ProfileTitleText

            Case "Profile9"
                ProfileMain.ProfileType = Profile9.ProfileType
                ProfileMain.ProfileTitleText = Profile9.ProfileTitleText

            Case "Profile10"
                ProfileMain.ProfileType = Profile10.ProfileType
                ProfileMain.ProfileTitleText = Profile10.ProfileTitleText

            Case "Profile11"
                ProfileMain.ProfileType = Profile11.ProfileType
                ProfileMain.ProfileTitleText = Profile11.ProfileTitleText

        End Select

        If DrawMode Then
            SetDrawMaxMin()
        End If

        If ProfileMain.ProfileType = Controls.Profile.eProfileType.Depth Then
            LoadBookmarks()
        End If

        ProfileMain.Refresh()
        tbbAddGasSwitch.IsEnabled = ProfileMain.ProfileType = Controls.Profile.eProfileType.Depth

        If GetRowCount() > 0 Then
            Dim tClmn As GridColumn = Grid1.Columns(GetColumnIndex())
            Dim tRow As Integer = Grid1.GetRowHandleByVisibleIndex(0)
            Grid1.SelectedItems.Clear()
            GridView1.SelectCell(tRow, tClmn)
            GridView1.FocusedRowHandle = tRow
            Grid1.CurrentColumn = tClmn
        End If

    End Sub

    ''' <summary>
    ''' Mirrors the grid onto the main chart unless a chart mouse selection is in progress. The
    ''' cursor line follows the focused row. With more than one selected cell, the chart selection
    ''' spans the lowest to highest selected visible row; for example, cells on rows 3, 7 and 5 give
    ''' 3 to 7. A single cell clears the chart selection.
    ''' </summary>
    Private Sub Grid1_SelectionChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.GridSelectionChangedEventArgs) Handles Grid1.SelectionChanged

        If Not ProfileSelActive Then

            ' Starting at the row count and at 0 means the first selected cell replaces both
            ' bounds.
            Dim tStartRow As Integer = GetRowCount()
            Dim tEndRow As Integer = 0
            Dim tCurRow As Integer

            SetCursorLinePosition(ProfileMain.GetDrawingPos(Grid1.GetRowVisibleIndexByHandle(GridView1.FocusedRowHandle)))

            For Each tCell In GridView1.GetSelectedCells
                tCurRow = Grid1.GetRowVisibleIndexByHandle(tCell.RowHandle)
                If tCurRow < tStartRow Then
                    tStartRow = tCurRow
                End If
                If tCurRow > tEndRow Then
                    tEndRow = tCurRow
                End If
            Next

            If GridView1.GetSelectedCells.Count > 1 Then
                ProfileMain.SelectionStart = ProfileMain.GetDrawingPos(tStartRow)
                ProfileMain.SelectionEnd = ProfileMain.GetDrawingPos(tEndRow)
            Else
                ProfileMain.ClearSelection()
            End If

            ProfileMain.Refresh()

        End If

    End Sub

    Private Sub Grid1_CustomColumnDisplayText(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.CustomColumnDisplayTextEventArgs) Handles Grid1.CustomColumnDisplayText

        ' Boolean columns are shown as the value's ToString text; Nothing values keep the grid's
        ' own display.
        If e.Column.FieldType Is GetType(Boolean) AndAlso Not e.Value Is Nothing Then
            e.DisplayText = e.Value.ToString
        End If

    End Sub

    ''' <summary>
    ''' Writes an edited value into the builder. When more than one cell is selected, the edited
    ''' column's field is written with the new value for the row of every selected cell, so one edit
    ''' fills a selection. Outside a bulk batch this is followed by a full recalculation and grid
    ''' rebuild.
    ''' </summary>
    Private Sub GridView1_CellValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles GridView1.CellValueChanged

        Dim tRow As Integer

        If GridView1.GetSelectedCells.Count > 1 Then
            For Each tCell In GridView1.GetSelectedCells
                tRow = Grid1.GetRowVisibleIndexByHandle(tCell.RowHandle)
                UpdateProfileBuilder(e.Column.FieldName, e.Value, tRow)
            Next
        Else
            tRow = Grid1.GetRowVisibleIndexByHandle(e.RowHandle)
            UpdateProfileBuilder(e.Column.FieldName, e.Value, tRow)
        End If

        If Not BulkUpdate Then
            SetDataChanged(True)
            UpdateProfiles(True)
            RefreshProfileGrid()
        End If

    End Sub

    Private Sub GridView1_ColumnHeaderClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.ColumnHeaderClickEventArgs) Handles GridView1.ColumnHeaderClick

        ' Clicking a header selects the whole column instead, and marking the event handled stops
        ' the grid from acting on the click itself.
        Grid1.SelectedItems.Clear()
        Grid1.CurrentColumn = e.Column
        GridView1.MoveFirstRow()
        SelectColumn(e.Column, False)
        e.Handled = True

    End Sub

    Private Sub GridView1_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles GridView1.PreviewKeyDown

        Dim tRowIdx As Integer = GridView1.FocusedRowHandle

        ' Shortcuts apply only when no cell editor is active, so keys typed while editing reach
        ' the editor.
        If GridView1.ActiveEditor Is Nothing OrElse Not GridView1.ActiveEditor.IsEditorActive Then
            If e.Key = Key.V AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                PasteData()
                e.Handled = True

            ElseIf e.Key = Key.F5 Then
                tbbRefresh.PerformClick()
                e.Handled = True

            ElseIf e.Key = Key.Delete AndAlso Keyboard.Modifiers = Nothing Then
                tbbDelete.PerformClick()
                e.Handled = True

            ElseIf e.Key = Key.Delete AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                ' Ctrl+Delete sets every selected cell to 0 as one bulk batch, followed by a
                ' single recalculation.
                BulkUpdate = True
                For Each tCell In GridView1.GetSelectedCells
                    Grid1.SetCellValue(tCell.RowHandle, tCell.Column, 0)
                Next
                SetDataChanged(True)
                UpdateProfiles(True)
                e.Handled = True

            ElseIf e.Key = Key.A AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                SelectColumn(Grid1.CurrentColumn, False)
                e.Handled = True

            ElseIf e.Key = Key.F AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                ' Ctrl+F is swallowed so the grid does nothing with it.
                e.Handled = True

            ElseIf e.Key = Key.Home Then
                ' Home and End jump to the first or last row through the toolbar buttons. With
                ' Shift, the selection spans from the row focused before the jump (tRowIdx) to the
                ' new row in the current column.
                tbbFirst.PerformClick()

                If Keyboard.Modifiers = ModifierKeys.Shift Then
                    GridView1.SelectCells(tRowIdx, Grid1.CurrentColumn, _
                                          GridView1.FocusedRowHandle, Grid1.CurrentColumn)
                End If

                e.Handled = True

            ElseIf e.Key = Key.End Then
                tbbLast.PerformClick()

                If Keyboard.Modifiers = ModifierKeys.Shift Then
                    GridView1.SelectCells(tRowIdx, Grid1.CurrentColumn, _
                                          GridView1.FocusedRowHandle, Grid1.CurrentColumn)
                End If

                e.Handled = True

            End If
        End If

    End Sub

    ''' <summary>
    ''' A click on a Boolean cell focuses it and opens its editor so the mouse-up handler can flip
    ''' the value. A click in the indicator column header selects the whole grid.
    ''' </summary>
    Private Sub GridView1_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles GridView1.PreviewMouseLeftButtonDown

        Dim tHitInfo As TableViewHitInfo = GridView1.CalcHitInfo(TryCast(e.OriginalSource, DependencyObject))

        If tHitInfo.InRowCell AndAlso tHitInfo.Column.FieldType Is GetType(Boolean) Then
            tHitInfo.Column.Focus()
            GridView1.ShowEditor()
        End If

        If Not LayoutHelper.FindParentObject(Of IndicatorColumnHeader)(CType(e.OriginalSource, DependencyObject)) Is Nothing Then
            Grid1.SelectAll()
        End If

    End Sub

    Private Sub GridView1_PreviewMouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles GridView1.PreviewMouseLeftButtonUp

        ' Flips the open checkbox value and closes the editor, which commits the value and raises
        ' CellValueChanged. A single click therefore toggles a Boolean cell.
        If Grid1.CurrentColumn.FieldType Is GetType(Boolean) AndAlso GridView1.ActiveEditor IsNot Nothing Then
            GridView1.ActiveEditor.EditValue = Not CType(GridView1.ActiveEditor.EditValue, Boolean)
            GridView1.CloseEditor()
        End If

    End Sub

#Region "Toolbar Buttons"

    ''' <summary>
    ''' These toggles change only how the main chart is drawn; their states are saved on closing.
    ''' </summary>
    Private Sub tbbGrid_Click(sender As Object, e As RoutedEventArgs) Handles tbbGrid.Click

        ProfileMain.ShowGridX = tbbGrid.IsChecked
        ProfileMain.ShowGridY = tbbGrid.IsChecked
        ProfileMain.Refresh()

    End Sub

    Private Sub tbbCrosshair_Click(sender As Object, e As RoutedEventArgs) Handles tbbCrosshair.Click

        ProfileMain.ShowCrosshair = tbbCrosshair.IsChecked
        ProfileMain.Refresh()

    End Sub

    Private Sub tbbAverage_Click(sender As Object, e As RoutedEventArgs) Handles tbbAverage.Click

        ProfileMain.ShowAverage = tbbAverage.IsChecked
        ProfileMain.Refresh()

    End Sub

    Private Sub tbbProfileLabels_Click(sender As Object, e As RoutedEventArgs) Handles tbbProfileLabels.Click

        ProfileMain.ShowAllGasLabels = tbbProfileLabels.IsChecked
        ProfileMain.Refresh()

    End Sub

    Private Sub tbbProfileWarn_Click(sender As Object, e As RoutedEventArgs) Handles tbbProfileWarn.Click

        ' The warning strip is only shown or hidden; its data is set up in UpdateProfiles either
        ' way.
        If tbbProfileWarn.IsChecked Then
            ProfileWarn.Visibility = Visibility.Visible
        Else
            ProfileWarn.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub tbbProfileGas_Click(sender As Object, e As RoutedEventArgs) Handles tbbProfileGas.Click

        If tbbProfileGas.IsChecked Then
            ProfileGas.Visibility = Visibility.Visible
        Else
            ProfileGas.Visibility = Visibility.Collapsed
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
    ''' The sidebar width is kept in panSidebar.Tag while the sidebar is hidden, so showing it again
    ''' restores the user's width; 250 is used the first time. Margins change so the profile panels
    ''' reach the right edge while the sidebar is hidden.
    ''' </summary>
    Private Sub tbbSidebar_Click(sender As Object, e As RoutedEventArgs) Handles tbbSidebar.Click

        If tbbSidebar.IsChecked Then
            If panSidebar.Tag Is Nothing Then
                panSidebar.Tag = 250
            End If
            panSidebar.Visibility = Visibility.Visible
            grdMain.ColumnDefinitions(1).Width = New GridLength(panSidebar.Tag)
            panProfile.Margin = New Thickness(8, 8, 0, 0)
            panProfileSec.Margin = New Thickness(8, 8, 0, 8)
        Else
            panSidebar.Visibility = Visibility.Collapsed
            panSidebar.Tag = grdMain.ColumnDefinitions(1).Width.Value
            grdMain.ColumnDefinitions(1).Width = New GridLength(0)
            panProfile.Margin = New Thickness(8, 8, 8, 0)
            panProfileSec.Margin = New Thickness(8)
        End If
    End Sub

    Private Sub tbbMeasure_Click(sender As Object, e As RoutedEventArgs) Handles tbbMeasure.Click

        ProfileMain.ShowMeasuring = tbbMeasure.IsChecked
        ProfileMain.Refresh()

    End Sub

    ''' <summary>
    ''' Each navigation button clears the selection, moves grid focus, selects the focused cell in
    ''' the current column and moves the cursor line to that row. Home and End in the grid use the
    ''' first and last of these.
    ''' </summary>
    Private Sub tbbFirst_Click(sender As Object, e As RoutedEventArgs) Handles tbbFirst.Click

        Grid1.SelectedItems.Clear()
        GridView1.MoveFirstRow()
        GridView1.SelectCell(GridView1.FocusedRowHandle, Grid1.CurrentColumn)
        SetCursorLinePosition(ProfileMain.GetDrawingPos(Grid1.GetRowVisibleIndexByHandle(GridView1.FocusedRowHandle)))
        ProfileMain.Refresh()

    End Sub

    Private Sub tbbPrevious_Click(sender As Object, e As RoutedEventArgs) Handles tbbPrevious.Click

        Grid1.SelectedItems.Clear()
        GridView1.MovePrevRow()
        GridView1.SelectCell(GridView1.FocusedRowHandle, Grid1.CurrentColumn)
        SetCursorLinePosition(ProfileMain.GetDrawingPos(Grid1.GetRowVisibleIndexByHandle(GridView1.FocusedRowHandle)))
        ProfileMain.Refresh()

    End Sub

    Private Sub tbbNext_Click(sender As Object, e As RoutedEventArgs) Handles tbbNext.Click

        Grid1.SelectedItems.Clear()
        GridView1.MoveNextRow()
        GridView1.SelectCell(GridView1.FocusedRowHandle, Grid1.CurrentColumn)
        SetCursorLinePosition(ProfileMain.GetDrawingPos(Grid1.GetRowVisibleIndexByHandle(GridView1.FocusedRowHandle)))
        ProfileMain.Refresh()

    End Sub

    Private Sub tbbLast_Click(sender As Object, e As RoutedEventArgs) Handles tbbLast.Click

        Grid1.SelectedItems.Clear()
        GridView1.MoveLastRow()
        GridView1.SelectCell(GridView1.FocusedRowHandle, Grid1.CurrentColumn)
        SetCursorLinePosition(ProfileMain.GetDrawingPos(Grid1.GetRowVisibleIndexByHandle(GridView1.FocusedRowHandle)))
        ProfileMain.Refresh()

    End Sub

    Private Sub tbbRefresh_Click(sender As Object, e As RoutedEventArgs) Handles tbbRefresh.Click

        ' The grid is rebuilt first, then the charts are recalculated and redrawn.
        RefreshProfileGrid()
        UpdateProfiles(True)

    End Sub

    Private Sub tbbCopy_Click(sender As Object, e As RoutedEventArgs) Handles tbbCopy.Click

        Grid1.CopyToClipboard()

    End Sub

    Private Sub tbbPaste_Click(sender As Object, e As RoutedEventArgs) Handles tbbPaste.Click

        PasteData()

    End Sub

    ''' <summary>
    ''' Inserts time into the profile after the first selected row, or at row 0. The dialog's count
    ''' is in minutes when the first unit is selected, and in samples otherwise. Work happens only
    ''' when the dialog returns True and the count is numeric.
    ''' </summary>
    Private Sub tbbInsert_Click(sender As Object, e As RoutedEventArgs) Handles tbbInsert.Click

        Dim tFrm As New frmProfileInsert
        Dim tMsg As Nullable(Of Boolean)
        Dim tIdx As Integer

        tFrm.lblHeader.Text = "Insert at " & ProfileMain.GetRealValueX(ProfileMain.CursorLinePosition).ToString("0.0 min")
        tFrm.Owner = Me

        tMsg = tFrm.ShowDialog()

        If tMsg Is Nothing OrElse tMsg Then
            If IsNumeric(tFrm.txtCount.Text) AndAlso Not tMsg Is Nothing Then

                If GridView1.GetSelectedCells.Count > 0 Then
                    tIdx = Grid1.GetRowVisibleIndexByHandle(GridView1.GetSelectedCells(0).RowHandle) + 1
                Else
                    tIdx = 0
                End If

                If tFrm.cmbUnit.SelectedIndex = 0 Then
                    ' When profile 1 is empty, an empty profile of that length is created instead.
                    ' A sample count is converted to minutes: for example, 30 samples at a
                    ' 10-second interval give 30 × 10 ÷ 60 = 5 minutes.
                    If ProfileB(1) = "" Then
                        ProfileB.CreateEmptyProfile1(tFrm.txtCount.Text)
                    Else
                        ProfileB.InsertProfile(tIdx, TimeSpan.FromMinutes(tFrm.txtCount.Text))
                    End If
                Else
                    If ProfileB(1) = "" Then
                        ProfileB.CreateEmptyProfile1(tFrm.txtCount.Text * ProfileB.Interval / 60)
                    Else
                        ProfileB.InsertProfile(tIdx, CType(tFrm.txtCount.Text, Integer))
                    End If

                End If
                UpdateProfiles(True)
                RefreshProfileGrid()

                SetDataChanged(True)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Deletes one contiguous block from the lowest to the highest selected visible row, including
    ''' unselected rows in between. For example, cells on rows 4 and 6 delete rows 4 to 6, a count
    ''' of 3.
    ''' </summary>
    Private Sub tbbDelete_Click(sender As Object, e As RoutedEventArgs) Handles tbbDelete.Click

        Dim tStartRow As Integer = GetRowCount()
        Dim tEndRow As Integer = 0
        Dim tCurRow As Integer

        For Each tCell In GridView1.GetSelectedCells
            tCurRow = Grid1.GetRowVisibleIndexByHandle(tCell.RowHandle)
            If tCurRow < tStartRow Then
                tStartRow = tCurRow
            End If
            If tCurRow > tEndRow Then
                tEndRow = tCurRow
            End If
        Next

        ProfileB.DeleteProfile(tStartRow, tEndRow - tStartRow + 1)

        ' GetRowCount still returns the grid's row count from before the rebuild. When the block
        ' began on the last row, focus moves up one row; for example, with 100 rows, deleting row
        ' 99 focuses row 98.
        If tStartRow = GetRowCount() - 1 Then
            tStartRow = tStartRow - 1
        End If
        Grid1.CurrentColumn = Grid1.Columns(GetColumnIndex)
        GridView1.MoveFocusedRow(tStartRow)

        UpdateProfiles(True)
        RefreshProfileGrid()

        SetDataChanged(True)

    End Sub

    ''' <summary>
    ''' Changes the sample interval. The number of samples stays the same; only their spacing
    ''' changes, so the grid's row times and the chart's time axis are recalculated.
    ''' </summary>
    Private Sub tbbInterval_Click(sender As Object, e As RoutedEventArgs) Handles tbbInterval.Click

        Dim tFrm As New frmTaskDialog

        tFrm.Owner = Me
        tFrm.Title = lngDLL.LoadText(18539)
        tFrm.picIcon.Source = SystemTools.GetImageFromResource("Logbook/Images/Ribbon/Time32x32.png")
        tFrm.lblHeader.Text = lngDLL.LoadText(18539)
        tFrm.lblMessage.Text = lngDLL.LoadText(18195)
        tFrm.txtInput.Text = CType(ProfileB.Interval, String)

        Dim tMsg As Nullable(Of Boolean) = tFrm.ShowDialog()

        If tMsg Is Nothing OrElse tMsg Then
            If IsNumeric(tFrm.txtInput.Text) AndAlso Not tMsg Is Nothing Then
                ProfileB.Interval = tFrm.txtInput.Text
                UpdateProfiles(True)
                RefreshProfileGrid()

                SetDataChanged(True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Asks for an offset and factor and applies them to the main chart's type. A non-numeric entry
    ''' keeps the default (0 or 1), and nothing is changed when both stay at their defaults.
    ''' </summary>
    Private Sub tbbAdjust_Click(sender As Object, e As RoutedEventArgs) Handles tbbAdjust.Click

        Dim tFrm As New frmProfileAdjust
        Dim tOffset As Double = 0
        Dim tFactor As Double = 1

        tFrm.Owner = Me
        If tFrm.ShowDialog() Then

            If IsNumeric(tFrm.txtOffset.Text) Then
                tOffset = Format.ToNumericDbl(tFrm.txtOffset.Text)
            End If
            If IsNumeric(tFrm.txtFactor.Text) Then
                tFactor = Format.ToNumericDbl(tFrm.txtFactor.Text)
            End If

            If tOffset <> 0 OrElse tFactor <> 1 Then
                AdjustProfile(tOffset, tFactor)
            End If
        End If

    End Sub

    Private Sub tbbDrawMode_Click(sender As Object, e As RoutedEventArgs) Handles tbbDrawMode.Click

        ' Draw mode hides the cursor line and selection, shows the zoom buttons, switches to a pen
        ' cursor and sets the axis range through SetDrawMaxMin.
        If tbbDrawMode.IsChecked Then
            DrawMode = True
            tbbZoomIn.Visibility = Visibility.Visible
            tbbZoomOut.Visibility = Visibility.Visible
            tbbZoomProfile.Visibility = Visibility.Visible
            ProfileMain.ShowCursorLine = False
            ProfileMain.ShowSelection = False
            ProfileMain.DefaultCursor = Cursors.Pen
            ProfileMain.DrawMode = True
            SetDrawMaxMin()
            ProfileMain.Refresh()
        Else
            ' Leaving draw mode runs a full recalculation so derived values include whatever was
            ' drawn.
            DrawMode = False
            tbbZoomIn.Visibility = Visibility.Collapsed
            tbbZoomOut.Visibility = Visibility.Collapsed
            tbbZoomProfile.Visibility = Visibility.Collapsed
            ProfileMain.ShowCursorLine = True
            ProfileMain.ShowSelection = True
            ProfileMain.DefaultCursor = Nothing
            ProfileMain.DrawMode = False
            UpdateProfiles(True)
        End If

    End Sub

    ''' <summary>
    ''' Shrinks the value axis by 10. The top always drops by 10; the bottom rises by 10 except for
    ''' depth, whose minimum stays put. Example for depth: max 25 and min 0 become 15 and 0.
    ''' </summary>
    Private Sub tbbZoomIn_Click(sender As Object, e As RoutedEventArgs) Handles tbbZoomIn.Click

        Dim tOverwriteValue As Integer = 10
        Dim tProfileMax As Single = CSng(ProfileMain.GetMax - tOverwriteValue)
        Dim tProfileMin As Single = ProfileMain.GetMin

        If ProfileMain.ProfileType <> Controls.Profile.eProfileType.Depth Then
            tProfileMin = tProfileMin + tOverwriteValue
        End If

        ' If the limits cross, they are moved to meet near the middle. For example, max 40 and min
        ' 30 become 30 and 40; the difference 10 ÷ 2 + 0.5 = 5.5 gives 35.5 and 34.5.
        If tProfileMax < tProfileMin AndAlso ProfileMain.ProfileType <> Controls.Profile.eProfileType.Depth Then
            Dim tDiff As Single = (tProfileMin - tProfileMax) / 2 + 0.5
            tProfileMax += tDiff
            tProfileMin -= tDiff
        End If

        ' The new range is applied only when the maximum is still above the minimum.
        If tProfileMax > tProfileMin Then
            ProfileMain.OverwriteMaxMin(tProfileMax, tProfileMin)
            ProfileMain.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Widens the value axis by 10 at each end. The minimum is clamped to 0, and depth always
    ''' starts at 0.
    ''' </summary>
    Private Sub tbbZoomOut_Click(sender As Object, e As RoutedEventArgs) Handles tbbZoomOut.Click

        Dim tOverwriteValue As Integer = 10
        Dim tProfileMax As Single = CSng(ProfileMain.GetMax + tOverwriteValue)
        Dim tProfileMin As Single = ProfileMain.GetMin - tOverwriteValue

        If ProfileMain.ProfileType = Controls.Profile.eProfileType.Depth Then
            tProfileMin = 0
        End If

        If tProfileMin < 0 Then
            tProfileMin = 0
        End If

        If tProfileMin >= 0 Then
            ProfileMain.OverwriteMaxMin(tProfileMax, tProfileMin)
            ProfileMain.Refresh()
        End If

    End Sub

    Private Sub tbbZoomProfile_Click(sender As Object, e As RoutedEventArgs) Handles tbbZoomProfile.Click

        ' Calls SetupProfile, which is also used elsewhere to rebuild a chart from the builder,
        ' and then redraws the main chart.
        ProfileMain.SetupProfile()
        ProfileMain.Refresh()

    End Sub

    Private Sub tbbAddGasSwitch_Click(sender As Object, e As RoutedEventArgs) Handles tbbAddGasSwitch.Click

        AddGasSwitch()

    End Sub

    Private Sub tbbAddBookmark_Click(sender As Object, e As RoutedEventArgs) Handles tbbAddBookmark.Click

        UpdateBookmark(True)

    End Sub

    Private Sub tbbReset_Click(sender As Object, e As RoutedEventArgs) Handles tbbReset.Click

        ' Yes is the default button; it reloads the row through LoadData, discarding all unsaved
        ' edits.
        If MessageBox.Show("Do you want to revert all changes and load the original profile?",
                           lngDLL.LoadText(18236), MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
            LoadData()
        End If

    End Sub

    Private Sub tbbApply_Click(sender As Object, e As RoutedEventArgs) Handles tbbApply.Click

        SaveData()

    End Sub

#End Region

#Region "Context Menus"

    Private Sub cmnuCopy_Click(sender As Object, e As RoutedEventArgs) Handles cmnuCopy.Click

        tbbCopy.PerformClick()

    End Sub

    Private Sub cmnuPaste_Click(sender As Object, e As RoutedEventArgs) Handles cmnuPaste.Click

        PasteData()

    End Sub

    ''' <summary>
    ''' Selects the whole current column and writes 0 into its first selected cell. Because the
    ''' column is now selected, GridView1_CellValueChanged applies that value to every selected row
    ''' and then recalculates.
    ''' </summary>
    Private Sub cmnuDelete_Click(sender As Object, e As RoutedEventArgs) Handles cmnuDelete.Click

        Dim tColumn As ColumnBase

        tColumn = Grid1.CurrentColumn
        Grid1.SelectedItems.Clear()
        SelectColumn(tColumn, False)

        If GridView1.GetSelectedCells.Count > 0 Then
            Grid1.SetCellValue(GridView1.GetSelectedCells(0).RowHandle, tColumn, 0)
        End If

    End Sub

    Private Sub cmnuSelRow_Click(sender As Object, e As RoutedEventArgs) Handles cmnuSelRow.Click

        Grid1.SelectedItems.Clear()
        ' Selects every visible column of the focused row.
        GridView1.SelectCells(GridView1.FocusedRowHandle, GridView1.VisibleColumns(0), _
                              GridView1.FocusedRowHandle, GridView1.VisibleColumns(GridView1.VisibleColumns.Count - 1))

    End Sub

    Private Sub cmnuSelCol_Click(sender As Object, e As RoutedEventArgs) Handles cmnuSelCol.Click

        Grid1.SelectedItems.Clear()
        ' Selects every visible row of the current column.
        GridView1.SelectCells(Grid1.GetRowHandleByVisibleIndex(0), _
                              Grid1.CurrentColumn, _
                              Grid1.GetRowHandleByVisibleIndex(Grid1.VisibleRowCount - 1), _
                              Grid1.CurrentColumn)

    End Sub

    Private Sub cmnuSelectAll2_Click(sender As Object, e As RoutedEventArgs) Handles cmnuSelectAll2.Click

        Grid1.SelectAll()

    End Sub

#End Region

#Region "Context Menus Profiles"

    Private Sub cmnuSelectAll_Click(sender As Object, e As RoutedEventArgs) Handles cmnuSelectAll.Click

        SelectColumn(Grid1.CurrentColumn, False)

    End Sub

    Private Sub cmnuSelectInv_Click(sender As Object, e As RoutedEventArgs) Handles cmnuSelectInv.Click

        SelectColumn(Grid1.CurrentColumn, True)

    End Sub

#End Region


    Private Sub cmnuAddGasSwitch_Click(sender As Object, e As RoutedEventArgs) Handles cmnuAddGasSwitch.Click

        AddGasSwitch()

    End Sub

    Private Sub cmnuEditGasSwitch_Click(sender As Object, e As RoutedEventArgs) Handles cmnuEditGasSwitch.Click

        ' ProfileIndex comes from the last mouse down on a marker. GetGasSwitchNear turns it into
        ' the switch's sample index, which AddGasSwitch then edits.
        If ProfileIndex > -1 Then
            AddGasSwitch(ProfileB.GetGasSwitchNear(ProfileIndex))
        End If

    End Sub

    Private Sub cmnuDeleteGasSwitch_Click(sender As Object, e As RoutedEventArgs) Handles cmnuDeleteGasSwitch.Click

        If ProfileIndex > -1 Then

            ' The switch is removed by setting both the from and to tank at its sample to the tank
            ' of the sample before it, so the tank no longer changes there.
            Dim tIdx As Integer = ProfileB.GetGasSwitchNear(ProfileIndex)
            Dim tTank As Integer = ProfileB.GetTankID(tIdx - 1)

            ProfileB.SetTankID(tIdx, tTank, tTank)

            RefreshProfileGrid()
            UpdateProfiles(True)

            SetDataChanged(True)

        End If

    End Sub

    Private Sub cmnuAddBookmark_Click(sender As Object, e As RoutedEventArgs) Handles cmnuAddBookmark.Click

        UpdateBookmark(True)

    End Sub

    Private Sub cmnuEditBookmark_Click(sender As Object, e As RoutedEventArgs) Handles cmnuEditBookmark.Click

        UpdateBookmark(False)

    End Sub

    ''' <summary>
    ''' The bookmark's UUID is recorded in DeletedRecords with a UTC timestamp before its row is
    ''' deleted. The marker is cleared before LoadBookmarks places the remaining ones, and listeners
    ''' are then notified.
    ''' </summary>
    Private Sub cmnuDeleteBookmark_Click(sender As Object, e As RoutedEventArgs) Handles cmnuDeleteBookmark.Click

        If Not CurBookmark Is Nothing Then
            Common.LogDB.LoadData("SELECT UUID FROM Bookmarks WHERE ID=" & CurBookmark.ID, "Bookmarks")
            If Common.LogDB.DBTable.Rows.Count = 1 Then
                Common.LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) " & _
                                                    "VALUES({0}, '{1}', '{2}')", Common.LogDB.GetNextID("DeletedRecords"), Common.LogDB.DBTable.Rows(0)("UUID"), DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
                Common.LogDB.SQLQuery("DELETE FROM Bookmarks WHERE ID=" & CurBookmark.ID)
                ProfileMain.SetMarker(CurBookmark.GetProfileIndex(ProfileMain.ProfileB.Interval), False)
                LoadBookmarks()
                RefreshProfiles(True)
                RaiseEvent DataHasChanged(DiveID)
            End If
        End If

    End Sub

#End Region

End Class
End Namespace
