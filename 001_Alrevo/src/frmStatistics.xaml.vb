' Shows logbook statistics in one window: a grid of totals, averages and extremes, plus a set of
' charts chosen from a side list. The index selected in the navigation list drives everything. It
' tells the Statistics.Charts object which data to generate, copies that chart's stored settings
' into the ChartDraw renderer, draws the chart, and then syncs the toolbar with those settings.
' Toolbar and slider handlers write each change to both the renderer and the per-chart settings
' dictionary, which is loaded from an XML config file on Loaded and saved back on Closing. The
' filter dialog pushes one WHERE clause into both statistics objects and forces a full refresh. A
' right-click on a chart point becomes a query that the context menu hands to the logbook window.
Imports Alrevo
Imports DevExpress.Xpf.Charts
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.IO
Imports Alrevo.Statistics

Namespace Alrevo
''' <summary>
''' Navigation indexes are shared across several handlers: index 0 always means the general grid
''' page, and the other indexes follow the item order built in LoadMenu.
''' </summary>
Public Class frmStatistics 

  ' Filter Dialog
  Private WithEvents FilterDlg As frmFilter

#Region " Variables "

  ''' <summary>
  ''' Set to True in Loaded and tested in Closing, so the settings file and the window size are
  ''' saved only when the window actually finished loading.
  ''' </summary>
  Private MeIsOpen As Boolean
  ''' <summary>
  ''' Supplies the grid values; its WhereSQL is kept equal to clsChart's so the grid and the charts
  ''' count the same dives.
  ''' </summary>
  Private clsStats As New Statistics.General
  ''' <summary>
  ''' Generates the series for the selected chart; later calls such as AllValuesCount, GetScrollMax,
  ''' GetValueRange and GetSeriesSQL read the data from the latest Gen call.
  ''' </summary>
  Private clsChart As New Statistics.Charts
  ''' <summary>
  ''' Created only in Loaded because it wraps Chart1; until then it is Nothing, so no chart handler
  ''' may run earlier.
  ''' </summary>
  Private clsChartDraw As ChartDraw
  ''' <summary>
  ''' Per-chart settings keyed by eChart; the whole collection is replaced with defaults when the
  ''' loaded file does not match the enum or when reading an entry fails.
  ''' </summary>
  Private clsChartSettings As New ChartSettingsCollection
  ''' <summary>
  ''' Keeps the last chart drawn even while the general page is shown; every toolbar handler writes
  ''' its setting under this key.
  ''' </summary>
  Private SelectedChart As eChart
  ''' <summary>
  ''' Filled on a right-click over a chart point and read later by the context menu's show-dives
  ''' item.
  ''' </summary>
  Private SeriesSQL As String

#End Region

#Region " Form "

  Private Sub frmStatistics_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
    ' Set window background
    Tools.SystemTools.SetWindowBackground(Me)

    ' Toolbar children from index 7 onward are the chart-only controls; they start hidden because
    ' the window opens on the general page, and ApplySettingsToToolbar shows or hides them as a
    ' block.
    For i As Integer = 7 To stkToolbar.Children.Count - 1
      stkToolbar.Children(i).Visibility = Visibility.Collapsed
    Next

    ' Load the chart menu
    LoadMenu()
    ' Translate the form
    Translate()

    ' If the current theme should be dark style this chart also
    Try
      ' A failure while theming the chart is swallowed, so the window still opens with the default
      ' look.
      DevExpress.Xpf.Core.ThemeManager.SetTheme(Chart1, Common.DevExpressTheme)
      ' With the black theme the chart panel gets a gray background instead of the default.
      If Common.DevExpressTheme Is DevExpress.Xpf.Core.Theme.Office2010Black Then panChart.Background = New SolidColorBrush(Colors.Gray)
    Catch ex As Exception

    End Try

  End Sub
  Private Sub frmStatistics_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    ' Get Windows Size and Position
    Tools.SystemTools.GetWindowSize(Me, WindowState.Normal, New Size(866, 591), Tools.SystemTools.GetCenterParent(Common.MainForm, Me))

    ' Must be set before anything that may close the window, so Closing knows there is state to
    ' save.
    MeIsOpen = True

    ' The label's Tag holds the total-time format, "1" for days:hours:minutes and "0" for
    ' hours:minutes; GeneralStatistics reads it, so it has to be set before that call.
    lblDiveTimeAll3.Tag = Settings.GetString("Statistics", "TimeFormat", "0")
    If lblDiveTimeAll3.Tag = "1" Then lblDiveTimeAll3.Text = "dd:hh:mm" Else lblDiveTimeAll3.Text = "hh:mm"

    ' misc new handlers
    AddHandlers()

    ' General statistics
    GeneralStatistics()

    ' Load settings
    Settings.LoadConfigFile(clsChartSettings, GetType(ChartSettingsCollection), "StatisticSettings60.xml")

    ' Needed to set it to initiate first chart
    lstNav.SelectedIndex = 0

    ' A stored file holding a different number of entries than eChart has members belongs to
    ' another chart set, so the defaults replace it. Selecting index 0 just above does not read
    ' the settings, because that page draws no chart.
    If clsChartSettings.SettingsDict.Count <> [Enum].GetNames(GetType(eChart)).Length Then
      clsChartSettings = New ChartSettingsCollection
    End If

    ' The renderer needs the chart control, so it is built here; the first real chart draw happens
    ' only when the user picks an index other than 0.
    clsChartDraw = New ChartDraw(Chart1)
    clsChartDraw.CreateChart()

    ' Fills the bar style combo box once; ApplySettingsToToolbar rebuilds the list each time a bar
    ' chart is shown.
    cmbBarStyles.ItemsSource = clsChartDraw.BarStyles

  End Sub
  Private Sub frmStatistics_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp

    ' F5 reloads both the grid and the current chart, the same as the refresh button whose tooltip
    ' shows this shortcut.
    If e.Key = Key.F5 Then RefreshData()

  End Sub
  Private Sub frmStatistics_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

    If MeIsOpen Then
      MeIsOpen = Nothing

      ' Saved only on the first pass through Closing, while MeIsOpen still holds True.
      Settings.SaveConfigFile(clsChartSettings, GetType(ChartSettingsCollection), "StatisticSettings60.xml")

      Tools.SystemTools.SetWindowSize(Me)

      ' Gives focus back to the main window once this one closes.
      Common.MainForm.Focus()
    End If

  End Sub

#End Region

#Region " Menu, Navigation, Drawing and Settings "

  ''' <summary>
  ''' Also called directly with Nothing arguments by RefreshData, so it must not use sender or e.
  ''' Each case regenerates one chart's data, sets the axis captions and decimal places, and records
  ''' SelectedChart; the shared tail then loads that chart's settings into the renderer and draws.
  ''' </summary>
  Private Sub lstNav_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstNav.SelectionChanged

    ' Nothing is selected, so the current page stays as it is
    If lstNav.SelectedIndex < 0 Then Exit Sub

    ' Horizontal scrollbar step
    Dim step1 As Integer
    ' Index 0 shows the general grid.
    Dim bDrawChart As Boolean = True

    ' The case numbers must match the order of items added in LoadMenu; inserting a menu item
    ' without shifting these cases would show the wrong chart under a caption.
    Select Case lstNav.SelectedIndex
      Case 0
        ' No chart for general statistics
        bDrawChart = False
      Case 1
        ' Chart Years
        clsChart.GenChartYears()
        ' The number of values from the newly generated data, used only for the zoom check below.
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = Common.lngDLL.LoadText(18509)
        clsChartDraw.LabelY = Common.lngDLL.LoadText(11080)
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartYears
        ' When the chart has more values than its stored zoom level, the zoom becomes a quarter of
        ' the value count. Example: 30 values with zoom 5 gives 30 / 4 = 7.5, rounded to 8.
        ' Math.Round on a Double rounds halves to even, so 50 values give 12, not 13.
        If step1 > clsChartSettings.SettingsDict(SelectedChart).ZoomLevel Then
          clsChartSettings.SettingsDict(SelectedChart).ZoomLevel = Math.Round(step1 / 4)
        End If
      Case 2
        ' Chart Month
        clsChart.GenChartMonth()
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = Common.lngDLL.LoadText(18508)
        clsChartDraw.LabelY = Common.lngDLL.LoadText(11080)
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartMonth
      Case 3
        ' Chart Depth
        clsChart.GenChartDepth()
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = Common.lngDLL.LoadText(18511)
        clsChartDraw.LabelY = Common.lngDLL.LoadText(11080)
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartDepth
      Case 4
        ' Chart Divetime
        clsChart.GenChartDivetime()
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = Common.lngDLL.LoadText(18510)
        clsChartDraw.LabelY = Common.lngDLL.LoadText(11080)
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartDivetime
      Case 5
        ' Chart Entrytime
        clsChart.GenChartEntrytime()
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = Common.lngDLL.LoadText(18536)
        clsChartDraw.LabelY = Common.lngDLL.LoadText(11080)
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartEntrytime
      Case 6
        ' Temperature
        clsChart.GenChartTemperature()
        ' The temperature charts pass 1 to AllValuesCount, while every other case uses the call
        ' without an argument.
        step1 = clsChart.AllValuesCount(1)
        clsChartDraw.LabelX = Common.lngDLL.LoadText(1207)
        clsChartDraw.LabelY = Common.lngDLL.LoadText(11080)
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartTemperature
      Case 7
        ' Divetype
        clsChart.GenChartDivetypes()
        step1 = clsChart.AllValuesCount
        ' Categorical charts get empty axis captions; these are also the charts for which
        ' ApplySettingsToToolbar offers the pie type.
        clsChartDraw.LabelX = String.Empty
        clsChartDraw.LabelY = String.Empty
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartDivetypes
      Case 8
        ' Visibility
        clsChart.GenChartVisibility()
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = String.Empty
        clsChartDraw.LabelY = String.Empty
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartVisibility
      Case 9
        ' Watertypes
        clsChart.GenChartWatertype()
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = String.Empty
        clsChartDraw.LabelY = String.Empty
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartWatertype
      Case 10
        ' Entrytypes
        clsChart.GenChartEntrytype()
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = String.Empty
        clsChartDraw.LabelY = String.Empty
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartEntrytype
      Case 11
        ' Deco
        clsChart.GenChartDeco()
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = String.Empty
        clsChartDraw.LabelY = String.Empty
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartDeco
      Case 12
        ' Repetitive Dives
        clsChart.GenChartRep()
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = String.Empty
        clsChartDraw.LabelY = String.Empty
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartRep
      Case 13
        clsChart.GenChartSupplyType()
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = String.Empty
        clsChartDraw.LabelY = String.Empty
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartSupplyType
      Case 14
        clsChart.GenChartGas()
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = String.Empty
        clsChartDraw.LabelY = String.Empty
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartGas
      Case 15
        ' Dives / Depth
        clsChart.GenChartDivesDepth()
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = Common.lngDLL.LoadText(2114)
        clsChartDraw.LabelY = Common.lngDLL.LoadText(18511)
        ' Decimal places match the grid page: 1 for depth and temperature, 2 for SAC, and 0 for
        ' counts, time and air usage.
        clsChartDraw.RoundDigits = 1
        SelectedChart = eChart.ChartDivesDepth
        If step1 > clsChartSettings.SettingsDict(SelectedChart).ZoomLevel Then
          clsChartSettings.SettingsDict(SelectedChart).ZoomLevel = Math.Round(step1 / 4)
        End If
      Case 16
        ' Dives / Divetime
        clsChart.GenChartDivesDivetime()
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = Common.lngDLL.LoadText(2114)
        clsChartDraw.LabelY = Common.lngDLL.LoadText(18510)
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartDivesDivetime
        If step1 > clsChartSettings.SettingsDict(SelectedChart).ZoomLevel Then
          clsChartSettings.SettingsDict(SelectedChart).ZoomLevel = Math.Round(step1 / 4)
        End If
      Case 17
        ' Dives / Airusage
        clsChart.GenChartDivesAirusage()
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = Common.lngDLL.LoadText(2114)
        clsChartDraw.LabelY = Common.lngDLL.LoadText(11075)
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartDivesAirusage
        If step1 > clsChartSettings.SettingsDict(SelectedChart).ZoomLevel Then
          clsChartSettings.SettingsDict(SelectedChart).ZoomLevel = Math.Round(step1 / 4)
        End If
      Case 18
        ' Dives / SAC
        clsChart.GenChartDivesSAC()
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = Common.lngDLL.LoadText(2114)
        clsChartDraw.LabelY = Common.lngDLL.LoadText(18160)
        clsChartDraw.RoundDigits = 2
        SelectedChart = eChart.ChartDivesSAC
        If step1 > clsChartSettings.SettingsDict(SelectedChart).ZoomLevel Then
          clsChartSettings.SettingsDict(SelectedChart).ZoomLevel = Math.Round(step1 / 4)
        End If
      Case 19
        ' Dives / Temperatur
        clsChart.GenChartDivesTemperature()
        step1 = clsChart.AllValuesCount(1)
        clsChartDraw.LabelX = Common.lngDLL.LoadText(2114)
        clsChartDraw.LabelY = Common.lngDLL.LoadText(1207)
        clsChartDraw.RoundDigits = 1
        SelectedChart = eChart.ChartDivesTemperature
        If step1 > clsChartSettings.SettingsDict(SelectedChart).ZoomLevel Then
          clsChartSettings.SettingsDict(SelectedChart).ZoomLevel = Math.Round(step1 / 4)
        End If
      Case 20
        ' Month overall
        clsChart.GenChartMonthOverall()
        step1 = clsChart.AllValuesCount
        clsChartDraw.LabelX = Common.lngDLL.LoadText(18508)
        clsChartDraw.LabelY = Common.lngDLL.LoadText(11080)
        clsChartDraw.RoundDigits = 0
        SelectedChart = eChart.ChartDivesMonthOverall
        If step1 > clsChartSettings.SettingsDict(SelectedChart).ZoomLevel Then
          clsChartSettings.SettingsDict(SelectedChart).ZoomLevel = Math.Round(step1 / 4)
        End If
      Case 21
        ' No chart for personal protection
        bDrawChart = False
    End Select

    ' The general page skips the drawing below entirely and only swaps the visible panels.
    If bDrawChart Then
      ' Personal Protection has its own stackpanel and is not a chart
      If lstNav.SelectedIndex <> 21 Then
        ' If the showed content is NOT the personal protection page change it
        panGeneral.Visibility = Visibility.Collapsed
        ' The chart panel is shown before drawing.
        panChart.Visibility = Visibility.Visible
      End If

      ' Horizontal scrollbar max step
      clsChart.ScrollRange = clsChart.GetScrollMax() + 1

      ' If the settings entry for SelectedChart cannot be read, the renderer falls back to bars
      ' and every chart's settings are reset to defaults, losing the user's choices for all
      ' charts, not only this one.
      Try
        ' Draw the chart
        clsChartDraw.ClearChart()
        ' Each per-chart value is copied into the renderer after ClearChart and before SetData, so
        ' the draw uses this chart's own type, labels, grids and styles.
        clsChartDraw.ChartType = clsChartSettings.SettingsDict(SelectedChart).ChartType
        clsChartDraw.Animation = clsChartSettings.SettingsDict(SelectedChart).Animation
        clsChartDraw.ValueLabel = clsChartSettings.SettingsDict(SelectedChart).ValueLabel
        clsChartDraw.Legend = clsChartSettings.SettingsDict(SelectedChart).Legend
        clsChartDraw.GridX = clsChartSettings.SettingsDict(SelectedChart).GridX
        clsChartDraw.GridY = clsChartSettings.SettingsDict(SelectedChart).GridY
        clsChartDraw.Mirror = clsChartSettings.SettingsDict(SelectedChart).Mirror
        clsChartDraw.LineMarkers = clsChartSettings.SettingsDict(SelectedChart).LineMarkers
        clsChartDraw.PieHoleRadius = clsChartSettings.SettingsDict(SelectedChart).PieHoleRadius
        clsChartDraw.AreaTransparency = clsChartSettings.SettingsDict(SelectedChart).AreaTransparency

      Catch ex As Exception
        ' After this reset, ApplySettingsToToolbar reads from the new default collection, so the
        ' toolbar shows the defaults too.
        clsChartDraw.ChartType = eChartType.Bar
        clsChartSettings = New ChartSettingsCollection
      End Try

      ' Chart title
      clsChartDraw.Title = CType(lstNav.SelectedItem, Controls.NavListBoxItem).Label

      ' Draws with the type and options set above.
      DrawChart()
    Else
      ' Index 0 shows the grid and hides the chart; SelectedChart keeps its old value.
      panGeneral.Visibility = Visibility.Visible
      panChart.Visibility = Visibility.Collapsed
    End If

    ' Runs on both paths: it hides the chart controls on page 0 and otherwise checks buttons to
    ' match the new chart's settings.
    ApplySettingsToToolbar()

  End Sub
  ''' <summary>
  ''' Shared by the twelve extreme-value link labels; each Tag holds the dive ID stored by
  ''' GeneralStatistics, which the logbook window opens.
  ''' </summary>
  Private Sub LinkButton_Click(sender As Object, e As RoutedEventArgs)

    ' Open logbook with dive

    Common.MainForm.OpenLogbookWindow(CType(sender, Controls.LinkLabel).Tag)

  End Sub
  ''' <summary>
  ''' Switches the total dive time between the two formats, based on the current Tag. Example: 1 day
  ''' 3 h 5 min shows "27:05" as hh:mm and "1:03:05" as dd:hh:mm.
  ''' </summary>
  Private Sub lblDiveTimeAll3_Click(sender As Object, e As RoutedEventArgs) Handles lblDiveTimeAll3.Click

    Dim tsTemp As TimeSpan = clsStats.GetDiveTimeOverall()

    If lblDiveTimeAll3.Tag = "1" Then
      ' TotalHours is floored so the hours keep counting past 24, and the minutes are padded to
      ' two digits.
      lblDiveTimeAll2.Text = Math.Floor(tsTemp.TotalHours).ToString & ":" & tsTemp.Minutes.ToString("00")
      lblDiveTimeAll3.Tag = "0"
      lblDiveTimeAll3.Text = "hh:mm"
    Else
      ' Days come from the floored TotalDays, and Hours is only the 0–23 remainder.
      lblDiveTimeAll2.Text = Math.Floor(tsTemp.TotalDays).ToString & ":" & Math.Floor(tsTemp.Hours).ToString("00") & ":" & tsTemp.Minutes.ToString("00")
      lblDiveTimeAll3.Tag = "1"
      lblDiveTimeAll3.Text = "dd:hh:mm"
    End If

    ' Saves the new choice so Loaded restores it next time.
    Settings.SaveString("Statistics", "TimeFormat", lblDiveTimeAll3.Tag.ToString)

  End Sub
  ''' <summary>
  ''' Called once from Loaded; calling it again would attach every handler twice. The four chart
  ''' type buttons share one handler that tells them apart by Name.
  ''' </summary>
  Private Sub AddHandlers()

    AddHandler tbbChartTypeBar.Click, AddressOf tbbChartType_Click
    AddHandler tbbChartTypeLine.Click, AddressOf tbbChartType_Click
    AddHandler tbbChartTypeArea.Click, AddressOf tbbChartType_Click
    AddHandler tbbChartTypePie.Click, AddressOf tbbChartType_Click
    AddHandler lblDiveTimeMax3.Click, AddressOf LinkButton_Click
    AddHandler lblDiveTimeMin3.Click, AddressOf LinkButton_Click
    AddHandler lblDepthMax3.Click, AddressOf LinkButton_Click
    AddHandler lblDepthMin3.Click, AddressOf LinkButton_Click
    AddHandler lblWaterTempMax3.Click, AddressOf LinkButton_Click
    AddHandler lblWaterTempMin3.Click, AddressOf LinkButton_Click
    AddHandler lblAirTempMax3.Click, AddressOf LinkButton_Click
    AddHandler lblAirTempMin3.Click, AddressOf LinkButton_Click
    AddHandler lblAirUsageMax3.Click, AddressOf LinkButton_Click
    AddHandler lblAirUsageMin3.Click, AddressOf LinkButton_Click
    AddHandler lblSACMax3.Click, AddressOf LinkButton_Click
    AddHandler lblSACMin3.Click, AddressOf LinkButton_Click
  End Sub
  ''' <summary>
  ''' The order of items defines the selection indexes that lstNav_SelectionChanged, save, print and
  ''' copy rely on; index 0 is the general page. Items are cleared first, so a repeated call does
  ''' not duplicate entries.
  ''' </summary>
  Private Sub LoadMenu()

    lstNav.Items.Clear()
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/General.png"), Common.lngDLL.LoadText(11008)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Years.png"), Common.lngDLL.LoadText(11001)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Month.png"), Common.lngDLL.LoadText(11002)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Depth.png"), Common.lngDLL.LoadText(11003)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Divetime.png"), Common.lngDLL.LoadText(11004)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Entrytime.png"), Common.lngDLL.LoadText(11005)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Temperature.png"), Common.lngDLL.LoadText(11007)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Divetype.png"), Common.lngDLL.LoadText(11006)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Visibility.png"), Common.lngDLL.LoadText(11087)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Watertype.png"), Common.lngDLL.LoadText(11088)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Entrytype.png"), Common.lngDLL.LoadText(11089)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Deco.png"), Common.lngDLL.LoadText(11090)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Repetive.png"), Common.lngDLL.LoadText(11091)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/SupplyType.png"), Common.lngDLL.LoadText(11113)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Gas.png"), Common.lngDLL.LoadText(11117)))
    ' The combined captions contain " / ", which tbbSave_Click replaces with "-" when the caption
    ' becomes a file name.
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Dives-Depth.png"), Common.lngDLL.LoadText(2114) & " / " & Common.lngDLL.LoadText(18511)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Dives-Divetime.png"), Common.lngDLL.LoadText(2114) & " / " & Common.lngDLL.LoadText(18510)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Dives-Airusage.png"), Common.lngDLL.LoadText(2114) & " / " & Common.lngDLL.LoadText(11075)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Dives-SAC.png"), Common.lngDLL.LoadText(2114) & " / " & Common.lngDLL.LoadText(18160)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Dives-Temp.png"), Common.lngDLL.LoadText(2114) & " / " & Common.lngDLL.LoadText(1207)))
    lstNav.Items.Add(New Controls.NavListBoxItem(Tools.SystemTools.GetImageFromResource("Statistics/Images/Sidebar/Month-Overall.png"), Common.lngDLL.LoadText(11082)))

  End Sub
  ''' <summary>
  ''' Sets every visible caption and tooltip from the language library.
  ''' </summary>
  Private Sub Translate()

    Dim lngDLL As Language = Common.lngDLL

    ' Translate each element
    Title = lngDLL.LoadText(11000)
    ' The context menu lives in the window's resources, so its first item is reached through the
    ' resource dictionary rather than by name.
    DirectCast(DirectCast(Me.Resources("ChartMenu"), ContextMenu).Items(0), MenuItem).Header = lngDLL.LoadText(11118)
    ' Toolbar
    tbbSave.ToolTip = lngDLL.LoadText(11059)
    tbbPrint.ToolTip = lngDLL.LoadText(11010)
    tbbCopy.ToolTip = lngDLL.LoadText(18096)
    tbbOffset.ToolTip = lngDLL.LoadText(11106)
    ' The refresh tooltip shows the F5 shortcut that frmStatistics_KeyUp handles.
    tbbRefresh.ToolTip = Tools.SystemTools.GetShortcutString(lngDLL.LoadText(5203), System.Windows.Forms.Shortcut.F5)
    tbbFilter.ToolTip = lngDLL.LoadText(21121, True)
    ' Chart Toolbar
    tbbChartTypeBar.ToolTip = lngDLL.LoadText(11062)
    tbbChartTypeLine.ToolTip = lngDLL.LoadText(11063)
    tbbChartTypeArea.ToolTip = lngDLL.LoadText(11068)
    tbbChartTypePie.ToolTip = lngDLL.LoadText(11102)
    tbbLegend.ToolTip = lngDLL.LoadText(11108)
    tbbLabels.ToolTip = lngDLL.LoadText(18284)
    tbbGridY.ToolTip = lngDLL.LoadText(3005)
    tbbGridX.ToolTip = lngDLL.LoadText(3006)
    tbbAnimation.ToolTip = lngDLL.LoadText(11109)
    tbbMirror.ToolTip = lngDLL.LoadText(11110)
    tbbMarkers.ToolTip = lngDLL.LoadText(11111)

    ' General Statistics
    lblDiveCount1.Text = lngDLL.LoadText(2114) & ":"
    lblDiveTimeAll1.Text = lngDLL.LoadText(11018)
    lblDiveTimeAvg1.Text = lngDLL.LoadText(11019)
    lblDiveTimeMax1.Text = lngDLL.LoadText(11020)
    lblDiveTimeMin1.Text = lngDLL.LoadText(11021)
    lblDepthMax1.Text = lngDLL.LoadText(11022)
    lblDepthMin1.Text = lngDLL.LoadText(11023)
    lblDepthAvg1.Text = lngDLL.LoadText(11024)
    lblWaterTempMax1.Text = lngDLL.LoadText(11083)
    lblWaterTempMin1.Text = lngDLL.LoadText(11084)
    lblWaterTempAvg1.Text = lngDLL.LoadText(11094)
    lblAirTempMax1.Text = lngDLL.LoadText(11085)
    lblAirTempMin1.Text = lngDLL.LoadText(11086)
    lblAirTempAvg1.Text = lngDLL.LoadText(11095)
    lblAirUsageMax1.Text = lngDLL.LoadText(11076)
    lblAirUsageMin1.Text = lngDLL.LoadText(11077)
    lblAirUsageAvg1.Text = lngDLL.LoadText(11078)
    lblSACMax1.Text = lngDLL.LoadText(11096)
    lblSACMin1.Text = lngDLL.LoadText(11097)
    lblSACAvg1.Text = lngDLL.LoadText(11098)

  End Sub
  ''' <summary>
  ''' Fills the value and link labels of the general grid. GenerateAirUsage and GenerateSAC must run
  ''' first, because the AirUsage and SAC properties read further down are only set by those two
  ''' calls.
  ''' </summary>
  Private Sub GeneralStatistics()

    Dim tsTemp As TimeSpan
    Dim Dive As Statistics.General.ValueAt

    ' Calculate Air Usage
    clsStats.GenerateAirUsage()

    ' Calculate SAC
    clsStats.GenerateSAC(Common.UnitCuft)

    ' DiveCount
    lblDiveCount2.Text = clsStats.GetDiveCount()

    ' DiveTimeAll
    tsTemp = clsStats.GetDiveTimeOverall()
    ' Same format rule as lblDiveTimeAll3_Click, driven by the Tag set in Loaded.
    If lblDiveTimeAll3.Tag = "1" Then
      lblDiveTimeAll2.Text = Math.Floor(tsTemp.TotalDays).ToString & ":" & Math.Floor(tsTemp.Hours).ToString("00") & ":" & tsTemp.Minutes.ToString("00")
    Else
      lblDiveTimeAll2.Text = Math.Floor(tsTemp.TotalHours).ToString & ":" & tsTemp.Minutes.ToString("00")
    End If

    ' DiveTimeAvg
    tsTemp = clsStats.GetDiveTimeAvg()
    ' Averages and extremes are shown as minutes:seconds. Example: 45.5 minutes floors to 45 and
    ' Seconds gives 30, so the text is "45:30 min".
    lblDiveTimeAvg2.Text = Math.Floor(tsTemp.TotalMinutes).ToString & ":" & tsTemp.Seconds.ToString("00") & " min"

    ' Max Divetime
    tsTemp = clsStats.GetDiveTimeMax() : Dive = clsStats.GetDiveTimeMaxAt()
    ' Each matching ...At call returns the dive holding the extreme. Its Number becomes the link
    ' text and its ID goes into Tag for LinkButton_Click.
    lblDiveTimeMax2.Text = Math.Floor(tsTemp.TotalMinutes).ToString & ":" & tsTemp.Seconds.ToString("00") & " min"
    lblDiveTimeMax3.Text = Common.lngDLL.LoadText(11093) & " " & Dive.Number
    lblDiveTimeMax3.Tag = Dive.ID
    ' Min Divetime
    tsTemp = clsStats.GetDiveTimeMin() : Dive = clsStats.GetDiveTimeMinAt()
    lblDiveTimeMin2.Text = Math.Floor(tsTemp.TotalMinutes).ToString & ":" & tsTemp.Seconds.ToString("00") & " min"
    lblDiveTimeMin3.Text = Common.lngDLL.LoadText(11093) & " " & Dive.Number
    lblDiveTimeMin3.Tag = Dive.ID

    ' DepthMax
    If Common.UnitFeet Then
      ' Depths are converted only when the feet unit is on; otherwise the values are shown as
      ' GetDepth returns them. Both paths round to one decimal.
      lblDepthMax2.Text = Math.Round(Calculations.Units.ToFeet(clsStats.GetDepthMax()), 1).ToString & " ft"
      lblDepthMin2.Text = Math.Round(Calculations.Units.ToFeet(clsStats.GetDepthMin()), 1).ToString & " ft"
      lblDepthAvg2.Text = Math.Round(Calculations.Units.ToFeet(clsStats.GetDepthAvg()), 1).ToString & " ft"
    Else
      lblDepthMax2.Text = Math.Round(clsStats.GetDepthMax, 1).ToString & " m"
      lblDepthMin2.Text = Math.Round(clsStats.GetDepthMin, 1).ToString & " m"
      lblDepthAvg2.Text = Math.Round(clsStats.GetDepthAvg, 1).ToString & " m"
    End If
    ' Which dive holds the extreme does not depend on the unit, so these link labels are filled
    ' outside the unit branch.
    Dive = clsStats.GetDepthMaxAt()
    lblDepthMax3.Text = Common.lngDLL.LoadText(11093) & " " & Dive.Number
    lblDepthMax3.Tag = Dive.ID
    Dive = clsStats.GetDepthMinAt()
    lblDepthMin3.Text = Common.lngDLL.LoadText(11093) & " " & Dive.Number
    lblDepthMin3.Tag = Dive.ID

    ' Temperatures follow the same pattern: convert when Fahrenheit is on, round to one decimal.
    If Common.UnitFahrenh Then
      ' WaterTempMax
      lblWaterTempMax2.Text = Math.Round(Calculations.Units.ToFahrenheit(clsStats.GetWaterTempMax()), 1).ToString & " °F"
      lblWaterTempMin2.Text = Math.Round(Calculations.Units.ToFahrenheit(clsStats.GetWaterTempMin()), 1).ToString & " °F"
      lblWaterTempAvg2.Text = Math.Round(Calculations.Units.ToFahrenheit(clsStats.GetWaterTempAvg()), 1).ToString & " °F"
      ' AirTempMax
      lblAirTempMax2.Text = Math.Round(Calculations.Units.ToFahrenheit(clsStats.GetAirTempMax()), 1).ToString & " °F"
      lblAirTempMin2.Text = Math.Round(Calculations.Units.ToFahrenheit(clsStats.GetAirTempMin()), 1).ToString & " °F"
      lblAirTempAvg2.Text = Math.Round(Calculations.Units.ToFahrenheit(clsStats.GetAirTempAvg()), 1).ToString & " °F"
    Else
      ' WaterTempMax
      lblWaterTempMax2.Text = Math.Round(clsStats.GetWaterTempMax, 1).ToString & " °C"
      lblWaterTempMin2.Text = Math.Round(clsStats.GetWaterTempMin, 1).ToString & " °C"
      lblWaterTempAvg2.Text = Math.Round(clsStats.GetWaterTempAvg, 1).ToString & " °C"
      ' AirTempMax
      lblAirTempMax2.Text = Math.Round(clsStats.GetAirTempMax, 1).ToString & " °C"
      lblAirTempMin2.Text = Math.Round(clsStats.GetAirTempMin, 1).ToString & " °C"
      lblAirTempAvg2.Text = Math.Round(clsStats.GetAirTempAvg, 1).ToString & " °C"
    End If

    Dive = clsStats.GetWaterTempMaxAt()
    lblWaterTempMax3.Text = Common.lngDLL.LoadText(11093) & " " & Dive.Number
    lblWaterTempMax3.Tag = Dive.ID
    Dive = clsStats.GetWaterTempMinAt()
    lblWaterTempMin3.Text = Common.lngDLL.LoadText(11093) & " " & Dive.Number
    lblWaterTempMin3.Tag = Dive.ID
    ' AirTemp
    Dive = clsStats.GetAirTempMaxAt()
    lblAirTempMax3.Text = Common.lngDLL.LoadText(11093) & " " & Dive.Number
    lblAirTempMax3.Tag = Dive.ID
    Dive = clsStats.GetAirTempMinAt()
    lblAirTempMin3.Text = Common.lngDLL.LoadText(11093) & " " & Dive.Number
    lblAirTempMin3.Tag = Dive.ID

    ' Air usage is rounded to whole numbers, converted to psi when that unit is on and shown in
    ' bar otherwise.
    If Common.UnitPsi Then
      ' AirUsageMax
      lblAirUsageMax2.Text = Math.Round(Calculations.Units.ToPSI(clsStats.AirUsageMax), 0).ToString & " psi"
      lblAirUsageMin2.Text = Math.Round(Calculations.Units.ToPSI(clsStats.AirUsageMin), 0).ToString & " psi"
      lblAirUsageAvg2.Text = Math.Round(Calculations.Units.ToPSI(clsStats.AirUsageAvg), 0).ToString & " psi"
    Else
      ' AirUsageMax
      lblAirUsageMax2.Text = Math.Round(clsStats.AirUsageMax, 0).ToString & " bar"
      lblAirUsageMin2.Text = Math.Round(clsStats.AirUsageMin, 0).ToString & " bar"
      lblAirUsageAvg2.Text = Math.Round(clsStats.AirUsageAvg, 0).ToString & " bar"
    End If
    ' These dive references are properties filled by GenerateAirUsage, not method calls like the
    ' depth and temperature ones.
    lblAirUsageMax3.Text = Common.lngDLL.LoadText(11093) & " " & clsStats.AirUsageMaxAt.Number
    lblAirUsageMax3.Tag = clsStats.AirUsageMaxAt.ID
    lblAirUsageMin3.Text = Common.lngDLL.LoadText(11093) & " " & clsStats.AirUsageMinAt.Number
    lblAirUsageMin3.Tag = clsStats.AirUsageMinAt.ID

    ' SAC
    lblSACMax2.Text = Math.Round(clsStats.SACMax, 2).ToString & " " & Calculations.Units.GetSACString(Common.UnitCuft)
    lblSACMin2.Text = Math.Round(clsStats.SACMin, 2).ToString & " " & Calculations.Units.GetSACString(Common.UnitCuft)
    lblSACAvg2.Text = Math.Round(clsStats.SACAvg, 2).ToString & " " & Calculations.Units.GetSACString(Common.UnitCuft)
    ' SAC Max / Min
    lblSACMax3.Text = Common.lngDLL.LoadText(11093) & " " & clsStats.SACMaxAt.Number
    lblSACMax3.Tag = clsStats.SACMaxAt.ID
    lblSACMin3.Text = Common.lngDLL.LoadText(11093) & " " & clsStats.SACMinAt.Number
    lblSACMin3.Tag = clsStats.SACMinAt.ID

    ' Draw the updaed grid
    grdGeneral.UpdateLayout()

  End Sub
  ''' <summary>
  ''' Builds tab-separated text from the grid for saving and copying. Children are read in
  ''' collection order; a child on a different row from the one before starts a new line. Example:
  ''' row 0 "Dives:" and "42", then row 1 "Total" and "10:00", give
  ''' "Dives:&lt;tab&gt;42&lt;newline&gt;Total&lt;tab&gt;10:00".
  ''' </summary>
  Private Function GetGeneralStatisticsText() As String

    Dim t As String = ""
    Dim currentRow As Integer = 0

    For Each TxtBlock As TextBlock In grdGeneral.Children
      If Grid.GetRow(TxtBlock) <> currentRow Then
        ' The trailing tab of the finished row is trimmed before the line break, so no line ends
        ' with a tab.
        t = t.TrimEnd(vbTab) & vbNewLine & TxtBlock.Text & vbTab
        currentRow = Grid.GetRow(TxtBlock)
      Else
        t = t & TxtBlock.Text & vbTab
      End If
    Next

    ' Trims the tab after the last cell.
    Return t.TrimEnd(vbTab)

  End Function
  ''' <summary>
  ''' Multi-series charts hand over a list of value ranges; single-series charts hand over one
  ''' range.
  ''' </summary>
  Private Sub DrawChart()

    If clsChart.SeriesCount > 1 Then
      clsChartDraw.SetData(clsChart.GetValueRangeList())
    Else
      clsChartDraw.SetData(clsChart.GetValueRange())
    End If

  End Sub
  ''' <summary>
  ''' Recomputes the grid, then re-runs the navigation handler to regenerate and redraw the current
  ''' chart. The wait cursor is cleared at the end, though an exception would leave it in place.
  ''' </summary>
  Public Sub RefreshData()

    Me.Cursor = Cursors.Wait

    GeneralStatistics()
    lstNav_SelectionChanged(Nothing, Nothing)

    Me.Cursor = Nothing

  End Sub
  ''' <summary>
  ''' Brings the chart toolbar in line with SelectedChart's stored settings; page 0 only hides the
  ''' chart-only controls.
  ''' </summary>
  Private Sub ApplySettingsToToolbar()

    If lstNav.SelectedIndex = 0 Then
      ' No general statistics chart
      For i As Integer = 7 To stkToolbar.Children.Count - 1
        stkToolbar.Children(i).Visibility = Visibility.Collapsed
      Next
      Exit Sub
    Else
      ' Show the chart buttons
      For i As Integer = 7 To stkToolbar.Children.Count - 1
        stkToolbar.Children(i).Visibility = Visibility.Visible
      Next
    End If

    ' Read after the visibility loop, so page 0 never needs a settings entry.
    Dim settings As ChartSettings = clsChartSettings.SettingsDict.Item(SelectedChart)

    ' First uncheck all items
    For Each obj As Object In stkToolbar.Children
      ' All chart type buttons are unchecked first so that only the matching one ends up checked.
      If TypeOf obj Is Controls.ToolbarButton And obj.Name.StartsWith("tbbChartType") Then
        DirectCast(obj, Controls.ToolbarButton).IsChecked = False
      End If
    Next

    Select Case settings.ChartType
      Case eChartType.Bar
        tbbChartTypeBar.IsChecked = True
        ' Rebuild the bar styles collection
        clsChartDraw.RefreshBarStyles()
        cmbBarStyles.ItemsSource = Nothing
        cmbBarStyles.ItemsSource = clsChartDraw.BarStyles
        cmbBarStyles.Visibility = Visibility.Visible
        ' A stored index outside the rebuilt list falls back to 0. Example: stored index 5 with
        ' only 3 styles selects 0. Setting SelectedIndex fires cmbBarStyles_SelectionChanged,
        ' which writes the index back into the settings.
        If settings.BarStyleIndex >= 0 AndAlso settings.BarStyleIndex < cmbBarStyles.Items.Count Then cmbBarStyles.SelectedIndex = settings.BarStyleIndex Else cmbBarStyles.SelectedIndex = 0
        tbbMarkers.Visibility = Visibility.Collapsed
        sldChartStyle.Visibility = Visibility.Collapsed
        lblChartStyle.Visibility = Visibility.Collapsed
      Case eChartType.Line
        tbbChartTypeLine.IsChecked = True
        cmbBarStyles.Visibility = Visibility.Collapsed
        tbbMarkers.Visibility = Visibility.Visible : tbbMarkers.IsChecked = settings.LineMarkers
        sldChartStyle.Visibility = Visibility.Collapsed
        lblChartStyle.Visibility = Visibility.Collapsed
      Case eChartType.Area
        tbbChartTypeArea.IsChecked = True
        cmbBarStyles.Visibility = Visibility.Collapsed
        tbbMarkers.Visibility = Visibility.Visible : tbbMarkers.IsChecked = settings.LineMarkers
        sldChartStyle.Visibility = Visibility.Visible
        ' One slider serves both area and pie charts. Area transparency is stored as 0–1 and shown
        ' as 0–100, so 0.35 becomes 35; setting Value fires sldChartStyle_ValueChanged, which
        ' divides by 100 again.
        sldChartStyle.Value = settings.AreaTransparency * 100
        lblChartStyle.Text = Common.lngDLL.LoadText(11070) & ":"
        lblChartStyle.Visibility = Visibility.Visible
      Case eChartType.Pie
        tbbChartTypePie.IsChecked = True
        cmbBarStyles.Visibility = Visibility.Collapsed
        tbbMarkers.Visibility = Visibility.Collapsed
        sldChartStyle.Visibility = Visibility.Visible
        ' The pie hole radius is stored on the slider's own scale, with no conversion.
        sldChartStyle.Value = settings.PieHoleRadius
        lblChartStyle.Text = Common.lngDLL.LoadText(11112) & ":"
        lblChartStyle.Visibility = Visibility.Visible
    End Select

    ' These toggles apply to every chart type, so they are set after the type-specific branch.
    tbbLegend.IsChecked = settings.Legend
    tbbLabels.IsChecked = settings.ValueLabel
    tbbGridX.IsChecked = settings.GridX
    tbbGridY.IsChecked = settings.GridY
    tbbAnimation.IsChecked = settings.Animation
    tbbMirror.IsChecked = settings.Mirror

    ' Pie Chart (only for: Visibility, Divetype, Watertype, Entrypoint, Deco, Repetitive, SupplyType, Gas)
    Select Case SelectedChart
      ' The pie button appears only for the categorical charts listed here; for every other chart
      ' it stays hidden.
      Case eChart.ChartVisibility, eChart.ChartDivetypes, eChart.ChartWatertype, eChart.ChartEntryType, eChart.ChartDeco, eChart.ChartRep, eChart.ChartSupplyType, eChart.ChartGas
        tbbChartTypePie.Visibility = Visibility.Visible
      Case Else
        tbbChartTypePie.Visibility = Visibility.Collapsed
    End Select

  End Sub
  ''' <summary>
  ''' Both statistics objects get the same WHERE clause before the refresh, so the grid and the
  ''' chart filter alike; the new dive count then goes back to the dialog.
  ''' </summary>
  Private Sub FilterDlg_FilterChanged(ByVal WhereSQL As String) Handles FilterDlg.FilterChanged

    clsStats.WhereSQL = WhereSQL
    clsChart.WhereSQL = WhereSQL

    RefreshData()

    FilterDlg.Results = clsStats.GetDiveCount

  End Sub

#End Region

#Region " Toolbar "

  ''' <summary>
  ''' The general page is saved as text from GetGeneralStatisticsText, and a chart as a PNG image.
  ''' </summary>
  Private Sub tbbSave_Click(sender As Object, e As RoutedEventArgs) Handles tbbSave.Click

    Dim dlgSave As New System.Windows.Forms.SaveFileDialog

    If lstNav.SelectedIndex = 0 Then
      dlgSave.Filter = "Text (*.txt)|*.txt"
      dlgSave.FileName = CType(lstNav.SelectedItem, Controls.NavListBoxItem).Label
      If dlgSave.ShowDialog = Forms.DialogResult.OK Then
        File.WriteAllText(dlgSave.FileName, GetGeneralStatisticsText)
      End If
    Else
      dlgSave.Filter = "PNG Image (*.png)|*.png"
      ' Slashes in combined captions such as "Dives / Depth" are replaced, because a file name
      ' cannot contain "/".
      dlgSave.FileName = CType(lstNav.SelectedItem, Controls.NavListBoxItem).Label.Replace("/", "-")
      If dlgSave.ShowDialog = Forms.DialogResult.OK Then
        clsChartDraw.SaveChart(dlgSave.FileName)
      End If
    End If

  End Sub
  ''' <summary>
  ''' The general page opens the print dialog with a fixed preselected index; charts are printed
  ''' directly by the renderer with this window as owner.
  ''' </summary>
  Private Sub tbbPrint_Click(sender As Object, e As RoutedEventArgs) Handles tbbPrint.Click

    If lstNav.SelectedIndex = 0 Then
      Dim frmPrint As New frmPrint
      frmPrint.SelectedIndex = 7
      frmPrint.Owner = Me
      frmPrint.ShowDialog()
    Else
      clsChartDraw.PrintChart(Me)
    End If


  End Sub
  ''' <summary>
  ''' The general page goes to the clipboard as tab-separated text; a chart is copied by the
  ''' renderer.
  ''' </summary>
  Private Sub tbbCopy_Click(sender As Object, e As RoutedEventArgs) Handles tbbCopy.Click

    If lstNav.SelectedIndex = 0 Then
      My.Computer.Clipboard.SetText(GetGeneralStatisticsText)
    Else
      clsChartDraw.CopyChart()
    End If

  End Sub
  ''' <summary>
  ''' Lets the user edit the DivetimeOffset value kept in the DBInfo table. The current value is
  ''' read with -1 as the default for the scalar query, then formatted into the input box.
  ''' </summary>
  Private Sub tbbOffset_Click(sender As Object, e As RoutedEventArgs) Handles tbbOffset.Click

    Dim dlgOffset As New frmTaskDialog
    dlgOffset.Title = Common.lngDLL.LoadText(11106)
    dlgOffset.picIcon.Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Ribbon/Time32x32.png")
    dlgOffset.lblHeader.Text = Common.lngDLL.LoadText(11106)
    dlgOffset.lblMessage.Text = Common.lngDLL.LoadText(11107)
    dlgOffset.txtInput.Text = Converter.Format.ToNumericString(Common.LogDB.SQLScalar("SELECT First(DivetimeOffset) AS Offset FROM DBInfo", -1))
    dlgOffset.Owner = Me

    ' ShowDialog returns a Nullable Boolean; False or Nothing both skip the update.
    If dlgOffset.ShowDialog Then

      ' Stores the entered offset together with an Updated time in UTC, then refreshes so the
      ' statistics use the new value.
      Dim strSQL As String = String.Format("UPDATE DBInfo SET DivetimeOffset={0}, Updated='{1}'", _
                                            Converter.Format.ToNULLStringOrValue(dlgOffset.txtInput.Text, True), DateTime.UtcNow)
      Common.LogDB.SQLQuery(strSQL)

      RefreshData()

    End If

  End Sub
  Private Sub tbbRefresh_Click(sender As Object, e As RoutedEventArgs) Handles tbbRefresh.Click
    RefreshData()
  End Sub
  Private Sub tbbFilter_Click(sender As Object, e As RoutedEventArgs) Handles tbbFilter.Click

    ' Only one filter dialog is created; while it is open, the button does nothing and the
    ' existing dialog stays in use.
    If Not Tools.SystemTools.FormIsOpen(FilterDlg) Then
      FilterDlg = New frmFilter("Logbook")
      FilterDlg.ShowResults = True
      ' The dialog starts with the current dive count, and FilterDlg_FilterChanged updates it
      ' after each change.
      FilterDlg.Results = clsStats.GetDiveCount()
      Logbook.Filter.SetWindowPosition(Me, FilterDlg)
      FilterDlg.Owner = Me
      FilterDlg.Show()
    End If

  End Sub

#End Region

#Region " Chart Toolbar "

  ''' <summary>
  ''' Shared by the four chart type buttons and picked by control name, so renaming a button in
  ''' markup would break the matching.
  ''' </summary>
  Private Sub tbbChartType_Click(sender As Object, e As RoutedEventArgs)

    ' Get the current element
    Dim tbb As Controls.ToolbarButton = CType(sender, Controls.ToolbarButton)

    ' Set Charttype
    Select Case tbb.Name
      Case "tbbChartTypeBar"
        clsChartDraw.ChartType = eChartType.Bar
      Case "tbbChartTypeLine"
        clsChartDraw.ChartType = eChartType.Line
      Case "tbbChartTypeArea"
        clsChartDraw.ChartType = eChartType.Area
      Case "tbbChartTypePie"
        clsChartDraw.ChartType = eChartType.Pie
    End Select

    ' SetData without arguments redraws the data already held by the renderer in the new type,
    ' without regenerating it.
    clsChartDraw.SetData()

    Try
      ' The chosen type is saved for this chart only; a failed lookup is ignored, and the new type
      ' still stays in the renderer.
      clsChartSettings.SettingsDict(SelectedChart).ChartType = clsChartDraw.ChartType
    Catch ex As Exception

    End Try

    ' Set new Checking state of all toolbarbuttons
    For Each obj As Object In stkToolbar.Children
      If TypeOf obj Is Controls.ToolbarButton And obj.Name.StartsWith("tbbChartType") Then
        If obj.Name = tbb.Name Then
          DirectCast(obj, Controls.ToolbarButton).IsChecked = True
        Else
          DirectCast(obj, Controls.ToolbarButton).IsChecked = Nothing
        End If
      End If
    Next

    ' Re-syncs the type-specific controls, such as the bar style list, markers and slider, to the
    ' type just chosen.
    ApplySettingsToToolbar()

  End Sub
  ''' <summary>
  ''' Each toggle below changes the live chart and the stored setting of SelectedChart only.
  ''' </summary>
  Private Sub tbbLegend_Click(sender As Object, e As RoutedEventArgs) Handles tbbLegend.Click

    clsChartDraw.Legend = tbbLegend.IsChecked
    clsChartSettings.SettingsDict(SelectedChart).Legend = tbbLegend.IsChecked

  End Sub
  Private Sub tbbLabels_Click(sender As Object, e As RoutedEventArgs) Handles tbbLabels.Click

    clsChartDraw.ValueLabel = tbbLabels.IsChecked
    clsChartSettings.SettingsDict(SelectedChart).ValueLabel = tbbLabels.IsChecked

  End Sub
  Private Sub tbbGridX_Click(sender As Object, e As RoutedEventArgs) Handles tbbGridX.Click

    clsChartDraw.GridX = tbbGridX.IsChecked
    clsChartSettings.SettingsDict(SelectedChart).GridX = tbbGridX.IsChecked

  End Sub
  Private Sub tbbGridY_Click(sender As Object, e As RoutedEventArgs) Handles tbbGridY.Click

    clsChartDraw.GridY = tbbGridY.IsChecked
    clsChartSettings.SettingsDict(SelectedChart).GridY = tbbGridY.IsChecked

  End Sub
  ''' <summary>
  ''' Unlike the other toggles, animation is written into every chart's settings, so it stays the
  ''' same whichever chart is shown.
  ''' </summary>
  Private Sub tbbAnimation_Click(sender As Object, e As RoutedEventArgs) Handles tbbAnimation.Click

    clsChartDraw.Animation = tbbAnimation.IsChecked

    For Each settings As Statistics.ChartSettings In clsChartSettings.SettingsDict.Values
      settings.Animation = tbbAnimation.IsChecked
    Next

  End Sub
  Private Sub tbbMirror_Click(sender As Object, e As RoutedEventArgs) Handles tbbMirror.Click

    clsChartDraw.Mirror = tbbMirror.IsChecked
    ' Get settins and save the mirror flag
    clsChartSettings.SettingsDict(SelectedChart).Mirror = tbbMirror.IsChecked

  End Sub
  ''' <summary>
  ''' Ignored while the list is empty or being reset, when SelectedItem is Nothing.
  ''' </summary>
  Private Sub cmbBarStyles_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbBarStyles.SelectionChanged

    If cmbBarStyles.SelectedItem IsNot Nothing Then
      clsChartDraw.BarStyle = DirectCast(cmbBarStyles.SelectedItem, ChartDraw.Bar2DStyle)
      clsChartSettings.SettingsDict(SelectedChart).BarStyleIndex = cmbBarStyles.SelectedIndex
    End If

  End Sub
  Private Sub tbbMarkers_Click(sender As Object, e As RoutedEventArgs) Handles tbbMarkers.Click

    clsChartDraw.LineMarkers = tbbMarkers.IsChecked
    clsChartSettings.SettingsDict(SelectedChart).LineMarkers = tbbMarkers.IsChecked

  End Sub
  ''' <summary>
  ''' The slider's meaning depends on the renderer's current type: area charts store Value / 100 as
  ''' transparency, pie charts store Value as the hole radius, and other types ignore it.
  ''' </summary>
  Private Sub sldChartStyle_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldChartStyle.ValueChanged

    If clsChartDraw.ChartType = eChartType.Area Then
      clsChartDraw.AreaTransparency = sldChartStyle.Value / 100
      clsChartSettings.SettingsDict(SelectedChart).AreaTransparency = sldChartStyle.Value / 100
      sldChartStyle.ToolTip = Math.Round(sldChartStyle.Value) & "%"
    ElseIf clsChartDraw.ChartType = eChartType.Pie Then
      clsChartDraw.PieHoleRadius = sldChartStyle.Value
      clsChartSettings.SettingsDict(SelectedChart).PieHoleRadius = sldChartStyle.Value
      sldChartStyle.ToolTip = Math.Round(sldChartStyle.Value) & "%"
    End If

  End Sub

#End Region

#Region " ContextMenu "

  ''' <summary>
  ''' A right-click on a chart point asks clsChart for a query matching that point's argument and
  ''' series name for the current chart. An empty query means the point has no dive list, so no menu
  ''' opens.
  ''' </summary>
  Private Sub Chart1_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Chart1.MouseUp

    If e.ChangedButton = MouseButton.Right Then

      Dim SeriesPoints As ChartHitInfo = Chart1.CalcHitInfo(e.GetPosition(Chart1))

      If SeriesPoints.SeriesPoint IsNot Nothing Then

        SeriesSQL = clsChart.GetSeriesSQL(SeriesPoints.SeriesPoint.Argument, SeriesPoints.SeriesPoint.Series.DisplayName, SelectedChart)
        If SeriesSQL = String.Empty Then Exit Sub

        ' open custom contextmenu
        DirectCast(Me.Resources("ChartMenu"), ContextMenu).IsOpen = True
      End If

    End If

  End Sub
  ''' <summary>
  ''' Opens the logbook window before calling frmLog, so the logbook form is in place when the saved
  ''' query is loaded. The logbook then moves to the first matching dive.
  ''' </summary>
  Private Sub cmnuShowDives_Click(sender As Object, e As RoutedEventArgs)

    ' open logbook
    Common.MainForm.OpenLogbookWindow()

    ' call function
    Common.MainForm.frmLog.LoadDives(SeriesSQL)
    Common.MainForm.frmLog.NavigateFirst()

  End Sub

#End Region

End Class
End Namespace
