' Shows a logged dive's profile next to a decompression calculation re-run on that dive, and lets
' the user change the model, gas mixes and gradient factors. On load it restores toolbar and
' slider settings, sets up the main, secondary and gas charts and seven thumbnail charts, builds a
' dive plan on a DecoCalc from the stored profile and tanks, and starts an asynchronous
' calculation. Each change to the model, a gas or a gradient factor cancels the running
' calculation, updates the plan and starts it again. The completion event hands the result to
' every chart on the UI thread. Cursor moves on the charts feed the dive computer panel, and
' settings are written back when the window closes.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alrevo.Calculations.Deco
Imports Alrevo.Controls

Namespace Alrevo
Public Class frmDeco
    ''' <summary>
    ''' Declared WithEvents so that CalculationComplete and CalculationError reach the handlers
    ''' below. LoadData assigns a new instance, and assigning a WithEvents variable moves those
    ''' handlers to the new object.
    ''' </summary>
    Private WithEvents clsDeco As New Calculations.Deco.DecoCalc
    ''' <summary>
    ''' Acts as a one-shot delay. StartCalculation starts it and DisplayDecoplan or ShowError stops
    ''' it. The charts therefore switch to their busy state only when a calculation runs longer than
    ''' the interval set in Loaded (500 ms).
    ''' </summary>
    Private WithEvents Timer1 As New Forms.Timer
    ''' <summary>
    ''' Guards Closing so that window size and settings are saved only once. Loaded may call Close
    ''' itself when the disclaimer is declined.
    ''' </summary>
    Private MeIsOpen As Boolean
    ''' <summary>
    ''' The GF values the sliders return to when gradient factors are switched back on. While they
    ''' are switched off, the sliders sit at 100, and these fields keep the previous values and are
    ''' persisted separately.
    ''' </summary>
    Private DefaultGFLow As Integer = 30
    Private DefaultGFHigh As Integer = 75

#Region "Form Handling"
    ''' <summary>
    ''' Must be set before the window loads. It selects the logbook row, the tanks and the
    ''' bookmarks. If no row matches, LoadData leaves the dive plan unset.
    ''' </summary>
    Public Property DiveID As Integer
    ''' <summary>
    ''' Settings are restored before AddHandlers runs. Setting the check box and slider values here
    ''' therefore starts no calculation and does not swap the default GF values.
    ''' </summary>
    Private Sub frmDeco_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        MeIsOpen = True
        ' Restores the saved size and position. It falls back to maximized, or to 892 x 601
        ' centred on the main window.
        Tools.SystemTools.GetWindowSize(Me, WindowState.Maximized, New Size(892, 601), Tools.SystemTools.GetCenterParent(Common.MainForm, Me))
        Tools.SystemTools.SetWindowBackground(Me)

        Timer1.Interval = 500
        ' Toggle states are stored as the strings "1" and "0". The grid, crosshair and average
        ' toggles default to off, while labels, the gas chart and the sidebar default to on.
        tbbGrid.IsChecked = Converter.Format.ToBoolean(Settings.GetString("DecoCalc", "Grid", "0"))
        tbbCrosshair.IsChecked = Converter.Format.ToBoolean(Settings.GetString("DecoCalc", "Crosshair", "0"))
        tbbAverage.IsChecked = Converter.Format.ToBoolean(Settings.GetString("DecoCalc", "Average", "0"))
        tbbProfileLabels.IsChecked = Converter.Format.ToBoolean(Settings.GetString("DecoCalc", "ProfileLabels", "1"))
        tbbProfileGas.IsChecked = Converter.Format.ToBoolean(Settings.GetString("DecoCalc", "ProfileGas", "1"))
        tbbSidebar.IsChecked = Converter.Format.ToBoolean(Settings.GetString("DecoCalc", "Sidebar", "1"))
        ' Slider values are stored as numbers, with defaults of 30 and 75. No ValueChanged handler
        ' is attached yet.
        sldGFLow.Value = Settings.GetString("DecoCalc", "GFLow", 30)
        sldGFHigh.Value = Settings.GetString("DecoCalc", "GFHigh", 75)
        chkGF.IsChecked = Converter.Format.ToBoolean(Settings.GetString("DecoCalc", "GradientFactors", "0"))
        DefaultGFLow = Settings.GetString("DecoCalc", "DefaultGFLow", 30)
        DefaultGFHigh = Settings.GetString("DecoCalc", "DefaultGFHigh", 75)

        ' The selected index itself is assigned to DecoModel.Model, so the order of these items
        ' defines the model values. cmbModel's SelectionChanged is wired with Handles, so this
        ' assignment already runs cmbModel_SelectionChanged once.
        cmbModel.Items.Add("ZH-L16A")
        cmbModel.Items.Add("ZH-L16B")
        cmbModel.Items.Add("ZH-L16C")
        cmbModel.SelectedIndex = 2

        ' Calls the click handlers directly to apply the restored visibility. Both handlers only
        ' read the toggle state, so Nothing arguments are fine.
        tbbProfileGas_Click(Nothing, Nothing)
        tbbSidebar_Click(Nothing, Nothing)
        ' Order matters: handlers first, then chart setup and texts, then the data. LoadData needs
        ' the configured charts, and StartCalculation needs the plan that LoadData builds.
        AddHandlers()
        SetupProfiles()
        Translate()

        LoadData()
        StartCalculation()

        ' The disclaimer appears until it is accepted once. ShowDialog returns a nullable Boolean,
        ' and only True counts as acceptance. Declining closes the window, and Closing still saves
        ' the settings.
        If Not Converter.Format.ToBoolean(Settings.GetString("DecoCalc", "Disclaimer", "0")) Then
            If New frmDisclaimer() With {.Owner = Me}.ShowDialog Then
                Settings.SaveString("DecoCalc", "Disclaimer", "1")
            Else
                Close()
            End If
        End If
    End Sub

    Private Sub frmDeco_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Not MeIsOpen Then Exit Sub
        MeIsOpen = False
        Tools.SystemTools.SetWindowSize(Me)
        ' Returns focus to the owning window, if there is one, as this window closes.
        If Owner IsNot Nothing Then
            Owner.Focus()
        End If

        ' Saves every toggle as "1" or "0", matching how Loaded parses it.
        Settings.SaveString("DecoCalc", "Grid", Converter.Format.ToBooleanString(tbbGrid.IsChecked, "1", "0"))
        Settings.SaveString("DecoCalc", "Crosshair", Converter.Format.ToBooleanString(tbbCrosshair.IsChecked, "1", "0"))
        Settings.SaveString("DecoCalc", "Average", Converter.Format.ToBooleanString(tbbAverage.IsChecked, "1", "0"))
        Settings.SaveString("DecoCalc", "ProfileLabels", Converter.Format.ToBooleanString(tbbProfileLabels.IsChecked, "1", "0"))
        Settings.SaveString("DecoCalc", "ProfileGas", Converter.Format.ToBooleanString(tbbProfileGas.IsChecked, "1", "0"))
        Settings.SaveString("DecoCalc", "Sidebar", Converter.Format.ToBooleanString(tbbSidebar.IsChecked, "1", "0"))
        Settings.SaveString("DecoCalc", "GFLow", sldGFLow.Value)
        Settings.SaveString("DecoCalc", "GFHigh", sldGFHigh.Value)
        ' Saves the remembered defaults as well as the current slider values. Otherwise, with
        ' gradient factors off, only 100/100 would be stored.
        Settings.SaveString("DecoCalc", "DefaultGFLow", DefaultGFLow)
        Settings.SaveString("DecoCalc", "DefaultGFHigh", DefaultGFHigh)
        Settings.SaveString("DecoCalc", "GradientFactors", Converter.Format.ToBooleanString(chkGF.IsChecked, "1", "0"))
    End Sub

    ''' <summary>
    ''' Loads every visible caption from the language resource by numeric id. The refresh tooltip
    ''' gets the F5 shortcut text appended.
    ''' </summary>
    Private Sub Translate()
        With Common.lngDLL
            Title = .LoadText(18297)
            tbbGrid.ToolTip = .LoadText(18129)
            tbbCrosshair.ToolTip = .LoadText(18126)
            tbbAverage.ToolTip = .LoadText(18128)
            tbbProfileLabels.ToolTip = .LoadText(18284)
            tbbProfileGas.ToolTip = .LoadText(18267)
            tbbSidebar.ToolTip = .LoadText(3014)
            tbbRefresh.ToolTip = Tools.SystemTools.GetShortcutString(.LoadText(5203), Forms.Shortcut.F5)
            lblModel.Text = .LoadText(18292) & ":"
            lblData.Text = .LoadText(18293) & ":"
            tbbDataComp.Text = .LoadText(18030, True)
            tbbHelp.Text = .LoadText(2007)
            tabComputer.Header = .LoadText(7042)
            tabGas.Header = .LoadText(18296)
        End With
    End Sub

#End Region

#Region "Profile"
    ''' <summary>
    ''' All three large charts share the mouse and cursor handlers, so interacting with any of them
    ''' moves the dive computer. The seven thumbnails share one click handler. Checked and Unchecked
    ''' share one handler that reads IsChecked. The sliders are wired here rather than with Handles
    ''' so that cmbGas_SelectionChanged can detach and reattach them.
    ''' </summary>
    Private Sub AddHandlers()
        AddHandler ProfileMain.MouseDown, AddressOf Profile_MouseDown
        AddHandler ProfileGas.MouseDown, AddressOf Profile_MouseDown
        AddHandler ProfileSec.MouseDown, AddressOf Profile_MouseDown
        AddHandler ProfileMain.MouseMove, AddressOf Profile_MouseMove
        AddHandler ProfileGas.MouseMove, AddressOf Profile_MouseMove
        AddHandler ProfileSec.MouseMove, AddressOf Profile_MouseMove
        AddHandler ProfileMain.CursorMove, AddressOf Profile_CursorMove
        AddHandler ProfileGas.CursorMove, AddressOf Profile_CursorMove
        AddHandler ProfileSec.CursorMove, AddressOf Profile_CursorMove
        AddHandler Profile1.Click, AddressOf Profile_Click
        AddHandler Profile2.Click, AddressOf Profile_Click
        AddHandler Profile3.Click, AddressOf Profile_Click
        AddHandler Profile4.Click, AddressOf Profile_Click
        AddHandler Profile5.Click, AddressOf Profile_Click
        AddHandler Profile6.Click, AddressOf Profile_Click
        AddHandler Profile7.Click, AddressOf Profile_Click
        AddHandler chkGF.Checked, AddressOf chkGF_Checked
        AddHandler chkGF.Unchecked, AddressOf chkGF_Checked
        AddHandler sldGFLow.ValueChanged, AddressOf sldGFLow_ValueChanged
        AddHandler sldGFHigh.ValueChanged, AddressOf sldGFHigh_ValueChanged
        AddHandler sldO2.ValueChanged, AddressOf sldO2_ValueChanged
        AddHandler sldHe.ValueChanged, AddressOf sldHe_ValueChanged
    End Sub

    ''' <summary>
    ''' Puts a marker on the main chart for each bookmark of the dive. It runs after every display
    ''' of a logged or calculated plan.
    ''' </summary>
    Private Sub LoadBookmarks()
        For Each Bookmark As Logbook.Bookmark In Logbook.Collections.GetBookmarkList(DiveID)
            ProfileMain.SetMarker(Bookmark)
        Next
    End Sub

    ''' <summary>
    ''' The main chart gets the deco ceiling, markers and the display toggles. ProfileSec starts
    ''' with N2 deco lines, the same type as Profile2. The gas chart has no scales. ProfileMain and
    ''' ProfileGas share the left and right inner margins 25 and 15, so one X position lines up on
    ''' both. Each thumbnail has no scales, a hand cursor and a thin line.
    ''' </summary>
    Private Sub SetupProfiles()
        With ProfileMain
            .ShowCursorLine = True
            .IsKeyboardEnabled = True
            .ShowDecoCeiling = True
            .InnerMargin = New Thickness(25, 10, 15, 15)
            .ShowGridX = tbbGrid.IsChecked
            .ShowGridY = tbbGrid.IsChecked
            .ShowCrosshair = tbbCrosshair.IsChecked
            .ShowAverage = tbbAverage.IsChecked
            .ShowAllGasLabels = tbbProfileLabels.IsChecked
            .BusyText = Common.lngDLL.LoadText(18294)
            .MarkerType = Profile.eMarkerType.Dot
            .MarkerColor = Colors.Goldenrod
            .Refresh(True)
        End With

        With ProfileSec
            .ShowCursorLine = True
            .IsKeyboardEnabled = True
            ' The title is the translated text followed by " ppN2". Profile2 uses the same title,
            ' so clicking Profile2 restores exactly this view.
            .ProfileTitleText = String.Format("{0} ppN2", Common.lngDLL.LoadText(18295))
            .BusyText = Common.lngDLL.LoadText(18294)
            .ProfileType = Profile.eProfileType.DecoLinesN2
            .ShowLine34 = True
            .Refresh(True)
        End With

        With ProfileGas
            .ShowCursorLine = True
            .IsKeyboardEnabled = True
            .ProfileType = Profile.eProfileType.Gas
            .ShowScaleX = False
            .ShowScaleY = False
            .InnerMargin = New Thickness(25, 1, 15, 2)
            .BusyText = Common.lngDLL.LoadText(18294)
            .Refresh(True)
        End With

        ' When chosen, this deco-bars thumbnail makes ProfileSec show bars, with the Y grid forced
        ' on and the chart disabled.
        With Profile1
            .ProfileType = Profile.eProfileType.DecoBars
            .NoProfileText = ""
            .ProfileTitleText = Common.lngDLL.LoadText(18295)
            .BusyText = Common.lngDLL.LoadText(18294)
            .ShowScaleX = False
            .ShowScaleY = False
            .InnerMargin = New Thickness(2)
            .BorderColor = SystemColors.ActiveBorderColor
            .ProfileThickness = 1
            .DefaultCursor = Input.Cursors.Hand
            .Refresh(True)
        End With

        With Profile2
            .ProfileType = Profile.eProfileType.DecoLinesN2
            .NoProfileText = ""
            .ProfileTitleText = String.Format("{0} ppN2", Common.lngDLL.LoadText(18295))
            .BusyText = Common.lngDLL.LoadText(18294)
            .ShowScaleX = False
            .ShowScaleY = False
            .InnerMargin = New Thickness(2)
            .BorderColor = SystemColors.ActiveBorderColor
            .ProfileThickness = 1
            .DefaultCursor = Input.Cursors.Hand
            .Refresh(True)
        End With

        With Profile3
            .ProfileType = Profile.eProfileType.DecoLinesHe
            .NoProfileText = ""
            .ProfileTitleText = String.Format("{0} ppHe", Common.lngDLL.LoadText(18295))
            .BusyText = Common.lngDLL.LoadText(18294)
            .ShowScaleX = False
            .ShowScaleY = False
            .InnerMargin = New Thickness(2)
            .BorderColor = SystemColors.ActiveBorderColor
            .ProfileThickness = 1
            .DefaultCursor = Input.Cursors.Hand
            .Refresh(True)
        End With

        With Profile4
            .ProfileType = Profile.eProfileType.ppO2
            .NoProfileText = ""
            .ProfileTitleText = "ppO2"
            .BusyText = Common.lngDLL.LoadText(18294)
            .ShowScaleX = False
            .ShowScaleY = False
            .InnerMargin = New Thickness(2)
            .BorderColor = SystemColors.ActiveBorderColor
            .ProfileThickness = 1
            .DefaultCursor = Input.Cursors.Hand
            .Refresh(True)
        End With

        With Profile5
            .ProfileType = Profile.eProfileType.DecoTime
            .NoProfileText = ""
            .ProfileTitleText = Common.lngDLL.LoadText(18264)
            .BusyText = Common.lngDLL.LoadText(18294)
            .ShowScaleX = False
            .ShowScaleY = False
            .InnerMargin = New Thickness(2)
            .BorderColor = SystemColors.ActiveBorderColor
            .ProfileThickness = 1
            .DefaultCursor = Input.Cursors.Hand
            .Refresh(True)
        End With

        With Profile6
            .ProfileType = Profile.eProfileType.OTU
            .NoProfileText = ""
            .ProfileTitleText = "OTU"
            .BusyText = Common.lngDLL.LoadText(18294)
            .ShowScaleX = False
            .ShowScaleY = False
            .InnerMargin = New Thickness(2)
            .BorderColor = SystemColors.ActiveBorderColor
            .ProfileThickness = 1
            .DefaultCursor = Input.Cursors.Hand
            .Refresh(True)
        End With

        With Profile7
            .ProfileType = Profile.eProfileType.CNS
            .NoProfileText = ""
            .ProfileTitleText = "CNS"
            .BusyText = Common.lngDLL.LoadText(18294)
            .ShowScaleX = False
            .ShowScaleY = False
            .InnerMargin = New Thickness(2)
            .BorderColor = SystemColors.ActiveBorderColor
            .ProfileThickness = 1
            .DefaultCursor = Input.Cursors.Hand
            .Refresh(True)
        End With
    End Sub

    ''' <summary>
    ''' IncludeMain allows skipping the main chart, but every caller here passes True.
    ''' </summary>
    Private Sub RefreshProfiles(ByVal IncludeMain As Boolean)
        If IncludeMain Then ProfileMain.Refresh()
        ProfileSec.Refresh()
        ProfileGas.Refresh()
        Profile1.Refresh()
        Profile2.Refresh()
        Profile3.Refresh()
        Profile4.Refresh()
        Profile5.Refresh()
        Profile6.Refresh()
        Profile7.Refresh()
    End Sub
#End Region

#Region "Calculation"
    ''' <summary>
    ''' Reads the dive row, feeds the five profile text columns, the sample interval and the dive's
    ''' tanks into a ProfileBuilder, and runs CalcValues. It then builds a new DecoCalc in profile
    ''' mode from it, using the current model and gradient factors. The refresh button calls this
    ''' too, so the plan is rebuilt from the stored dive each time.
    ''' </summary>
    Private Sub LoadData()
        Dim PB As New Logbook.ProfileBuilder
        Dim TankList As List(Of Logbook.Tank) = Logbook.Collections.GetTankList(DiveID)
        Dim SQL As String = String.Format("SELECT ID, Number, Divetime, ProfileInt, Profile, Profile2, Profile3, Profile4, Profile5 FROM Logbook WHERE ID={0}", DiveID)
        Common.LogDB.LoadData(SQL, "Logbook")

        'Wenn noch im Profile-Editor oder vorlage eingetragene Profile verwendet wurde, die noch nicht gespeichert wurden
        If Common.LogDB.DBTable.Rows.Count = 0 Then Exit Sub

        ' Only the first returned row is used, and the ID query selects a single dive.
        With Common.LogDB.DBTable.Rows(0)
            ' Extends the window title with the dive number.
            Title = Common.lngDLL.LoadText(18297) & " - " & Common.lngDLL.LoadText(13273) & " " & Converter.Format.ToNumericString(.Item("Number"))
            PB.Clear()
            PB.Profile(1) = Converter.Format.ToNormalString(.Item("Profile"))
            PB.Profile(2) = Converter.Format.ToNormalString(.Item("Profile2"))
            PB.Profile(3) = Converter.Format.ToNormalString(.Item("Profile3"))
            PB.Profile(4) = Converter.Format.ToNormalString(.Item("Profile4"))
            PB.Profile(5) = Converter.Format.ToNormalString(.Item("Profile5"))
            PB.Interval = Converter.Format.ToNumericInt(.Item("ProfileInt"))
            PB.TankList.AddRange(TankList)
            PB.CalcValues()

            ' A fresh calculator replaces the previous one. Any edited plan and its result are
            ' dropped.
            clsDeco = New DecoCalc With {.CalcMode = DecoCalc.eCalcMode.Profile}
            clsDeco.DecoModel.Model = cmbModel.SelectedIndex
            clsDeco.DivePlan = DivePlan.FromProfileBuilder(PB)
            ' Slider percentages become fractions. For example, GF Low 30 gives 0.30 and GF High
            ' 75 gives 0.75.
            clsDeco.DivePlan.GFLow = sldGFLow.Value / 100
            clsDeco.DivePlan.GFHigh = sldGFHigh.Value / 100
        End With

        ' Shows the logged data straight away. The calculated result replaces it later through
        ' DisplayDecoplan.
        RefreshGasList()
        RefreshGFLabels()
        DisplayDiveplan()
    End Sub

    ''' <summary>
    ''' Puts the logged dive on all charts. Tanks come from the logbook, every chart's DecoPlan is
    ''' cleared so no earlier calculated result stays visible, and the plan's profile is assigned to
    ''' all ten charts. The cursor keeps its position.
    ''' </summary>
    Private Sub DisplayDiveplan()
        Dim TankList As List(Of Logbook.Tank) = Logbook.Collections.GetTankList(DiveID)
        ' A negative cursor position, for example before any cursor was placed, is clamped to 0.
        Dim CursorPos As Double = ProfileMain.CursorLinePosition
        If CursorPos < 0 Then CursorPos = 0
        ProfileMain.TankList.Clear()
        ProfileGas.TankList.Clear()
        ' The rebreather flag is taken from the plan's tank list, not from the logbook list used
        ' below.
        ProfileGas.IsRebreather = Logbook.Dive.IsRebreatherDive(clsDeco.DivePlan.ProfileB.TankList)
        ProfileSec.TankList.Clear()
        Profile4.TankList.Clear()

        ' The four tank dictionaries are cleared together, so checking only ProfileMain is enough
        ' to keep the first tank for each ID in all of them.
        For Each Tank As Logbook.Tank In TankList
            If Not ProfileMain.TankList.ContainsKey(Tank.ID) Then
                ProfileMain.TankList.Add(Tank.ID, Tank)
                ProfileGas.TankList.Add(Tank.ID, Tank)
                ProfileSec.TankList.Add(Tank.ID, Tank)
                Profile4.TankList.Add(Tank.ID, Tank)
            End If
        Next

        ProfileMain.DecoPlan.Clear()
        ProfileSec.DecoPlan.Clear()
        ProfileGas.DecoPlan.Clear()
        Profile1.DecoPlan.Clear()
        Profile2.DecoPlan.Clear()
        Profile3.DecoPlan.Clear()
        Profile4.DecoPlan.Clear()
        Profile5.DecoPlan.Clear()
        Profile6.DecoPlan.Clear()
        Profile7.DecoPlan.Clear()

        ProfileMain.ProfileB = clsDeco.DivePlan.ProfileB
        ProfileSec.ProfileB = clsDeco.DivePlan.ProfileB
        ProfileGas.ProfileB = clsDeco.DivePlan.ProfileB
        Profile1.ProfileB = clsDeco.DivePlan.ProfileB
        Profile2.ProfileB = clsDeco.DivePlan.ProfileB
        Profile3.ProfileB = clsDeco.DivePlan.ProfileB
        Profile4.ProfileB = clsDeco.DivePlan.ProfileB
        Profile5.ProfileB = clsDeco.DivePlan.ProfileB
        Profile6.ProfileB = clsDeco.DivePlan.ProfileB
        Profile7.ProfileB = clsDeco.DivePlan.ProfileB
        ' The dive computer is updated before the final chart refresh, so it already matches the
        ' restored cursor.
        RefreshDivecomputer(CursorPos)
        LoadBookmarks()
        RefreshProfiles(True)
    End Sub

    ''' <summary>
    ''' Turns an X position into a sample index, moves the cursor on the main, secondary and gas
    ''' charts, and sets the index on ProfileSec and Profile1. It then fills the dive computer
    ''' fields from either the logged or the calculated plan.
    ''' </summary>
    Private Sub RefreshDivecomputer(Pos As Double)
        Dim CursorIdx As Integer = ProfileMain.GetProfileIndex(Pos)
        Dim TankID As Integer
        Dim StopDepth As Integer
        Dim PPO2 As Single
        Dim ActiveTank As New Logbook.Tank

        ' The index is reduced by one unless it is already the last sample and the position lies
        ' outside the profile. With 100 samples, a position past the end keeps index 99, while a
        ' raw index of 10 becomes 9. A raw index of 0 becomes -1.
        If CursorIdx <> ProfileMain.ValueList.Count - 1 OrElse ProfileMain.IsWithinProfile(Pos) Then
            CursorIdx -= 1
        End If

        ProfileMain.CursorLinePosition = Pos
        ProfileMain.Refresh()
        ProfileSec.CursorLinePosition = Pos
        ProfileSec.CursorIndex = CursorIdx
        ProfileSec.Refresh()
        ProfileGas.CursorLinePosition = Pos
        ProfileGas.Refresh()
        Profile1.CursorIndex = CursorIdx
        Profile1.Refresh()

        ' Dive time is the chart's X value rounded down, so 12.7 shows 12.
        DiveComp.Divetime = Math.Floor(ProfileMain.GetRealValueX(Pos))
        ' An index of -1, at the very start, shows zero depth and zero maximum depth.
        If CursorIdx < 0 Then
            DiveComp.Depth = 0
            DiveComp.MaxDepth = 0
        Else
            ' Uses one decimal place, and any comma becomes a period, so a depth formatted as 23,4
            ' is shown as 23.4.
            DiveComp.Depth = Converter.Format.CommaToPeriod(clsDeco.DivePlan.ProfileB.GetDepth(CursorIdx, False).ToString("0.0"))
            DiveComp.MaxDepth = Converter.Format.CommaToPeriod(clsDeco.DivePlan.ProfileB.GetMaxDepthUntil(CursorIdx, False).ToString("0.0"))
        End If

        ' If the tank ID is not in the chart's list, ActiveTank stays a new empty Tank, and its
        ' gas string and selection are used.
        TankID = clsDeco.DivePlan.ProfileB.GetTankID(CursorIdx)
        If ProfileMain.TankList.ContainsKey(TankID) Then ActiveTank = ProfileMain.TankList.Item(TankID)
        DiveComp.Gas = ActiveTank.ToShortGasString
        ' Moving the cursor also moves the gas combo. Its handler updates the sliders without
        ' triggering a recalculation.
        cmbGas.SelectedItem = ActiveTank

        ' For rebreather tanks, the logged ppO2 is shown with two decimals when positive.
        ' Otherwise the setpoint is shown with one decimal, or the field is left blank, and the
        ' label follows whichever value is shown.
        If ActiveTank.Rebreather Then
            PPO2 = clsDeco.DivePlan.ProfileB.GetPPO2(CursorIdx, 1)
            If PPO2 > 0 Then
                DiveComp.Tank = Converter.Format.CommaToPeriod(PPO2.ToString("0.00"))
                DiveComp.lblTank.Text = "PPO2"
            Else
                PPO2 = clsDeco.DivePlan.ProfileB.GetSetpoint(CursorIdx)
                If PPO2 > 0 Then
                    DiveComp.Tank = Converter.Format.CommaToPeriod(PPO2.ToString("0.0"))
                Else
                    DiveComp.Tank = ""
                End If
                DiveComp.lblTank.Text = "Setpoint"
            End If
        Else
            ' Tank IDs 0 to 2 map to pressure series 1 to 3. A series is shown in whole units only
            ' when its maximum is above zero, which means pressure was recorded. Any other ID
            ' shows an empty field labelled "Tank".
            Select Case TankID
                Case 0 'Tank 1
                    If clsDeco.DivePlan.ProfileB.MaxPress1 > 0 Then
                        DiveComp.Tank = clsDeco.DivePlan.ProfileB.GetPress1(CursorIdx).ToString("0")
                        DiveComp.lblTank.Text = "Tank 1"
                    Else
                        DiveComp.Tank = ""
                        DiveComp.lblTank.Text = "Tank"
                    End If
                Case 1 'Tank 2
                    If clsDeco.DivePlan.ProfileB.MaxPress2 > 0 Then
                        DiveComp.Tank = clsDeco.DivePlan.ProfileB.GetPress2(CursorIdx).ToString("0")
                        DiveComp.lblTank.Text = "Tank 2"
                    Else
                        DiveComp.Tank = ""
                        DiveComp.lblTank.Text = "Tank"
                    End If
                Case 2 'Tank 3
                    If clsDeco.DivePlan.ProfileB.MaxPress3 > 0 Then
                        DiveComp.Tank = clsDeco.DivePlan.ProfileB.GetPress3(CursorIdx).ToString("0")
                        DiveComp.lblTank.Text = "Tank 3"
                    Else
                        DiveComp.Tank = ""
                        DiveComp.lblTank.Text = "Tank"
                    End If
                Case Else
                    DiveComp.Tank = ""
                    DiveComp.lblTank.Text = "Tank"
            End Select
        End If

        ' Temperature is shown only when the profile's maximum is above zero. The unit suffix
        ' follows the Fahrenheit setting.
        If clsDeco.DivePlan.ProfileB.MaxTemp > 0 Then
            DiveComp.Temperature = Converter.Format.CommaToPeriod(clsDeco.DivePlan.ProfileB.GetTemperature(CursorIdx).ToString("0.0")) & Calculations.Units.GetTemperatureString(Common.UnitFahrenh)
        Else
            DiveComp.Temperature = ""
        End If

        'Decoinformationen laden
        If tbbDataComp.IsChecked OrElse clsDeco.DecoPlan Is Nothing Then
            ' Logged values are used in computer mode, or while no calculated plan exists, so TTS
            ' stays blank. A positive stop depth shows depth, unit, stop minutes and an
            ' apostrophe. Otherwise the no-stop time is shown.
            DiveComp.TTS = ""
            StopDepth = clsDeco.DivePlan.ProfileB.GetStopDepth(CursorIdx)
            If StopDepth > 0 Then
                DiveComp.DecoTime = StopDepth & Calculations.Units.GetDepthString(Common.UnitFeet) & " " & clsDeco.DivePlan.ProfileB.GetStopTime(CursorIdx) & "'"
                DiveComp.lblDecoTime.Text = "Decostop"
            Else
                DiveComp.DecoTime = clsDeco.DivePlan.ProfileB.GetDecoTime(CursorIdx)
                DiveComp.lblDecoTime.Text = "No Stop"
            End If
        Else
            'Diveplan leicht hochrechnen
            Dim PlanIdx As Integer = CursorIdx
            ' Clamps the index to the calculated segments. With 40 segments, index 55 becomes 39
            ' and -1 becomes 0. With no segments, the first line gives -1, the second gives 0, and
            ' the check below then blanks TTS.
            If PlanIdx >= clsDeco.DecoPlan.DecoSegments.Count() Then PlanIdx = clsDeco.DecoPlan.DecoSegments.Count() - 1
            If PlanIdx < 0 Then PlanIdx = 0
            If clsDeco.DecoPlan.DecoSegments.Count() > 0 AndAlso PlanIdx < clsDeco.DecoPlan.DecoSegments.Count() Then
                DiveComp.TTS = clsDeco.DecoPlan.DecoSegments(PlanIdx).TTS & "'"
            Else
                DiveComp.TTS = ""
            End If

            ' Stop data here comes from the calculated plan's profile and uses the unclamped
            ' cursor index.
            StopDepth = clsDeco.DecoPlan.ProfileB.GetStopDepth(CursorIdx)
            If StopDepth > 0 Then
                DiveComp.DecoTime = StopDepth & Calculations.Units.GetDepthString(Common.UnitFeet) & " " & clsDeco.DecoPlan.ProfileB.GetStopTime(CursorIdx) & "'"
                DiveComp.lblDecoTime.Text = "Decostop"
            Else
                DiveComp.DecoTime = clsDeco.DecoPlan.ProfileB.GetDecoTime(CursorIdx)
                DiveComp.lblDecoTime.Text = "No Stop"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing until a plan exists. Profile1 gets the logged profile at once. The timer starts
    ''' just before the asynchronous run, so the busy delay is measured from the start of the
    ''' calculation.
    ''' </summary>
    Private Sub StartCalculation()
        If clsDeco.DivePlan Is Nothing Then Exit Sub
        Profile1.ProfileB = clsDeco.DivePlan.ProfileB
        Profile1.Refresh()
        Timer1.Start()
        clsDeco.CalculateAsync()
    End Sub

    ''' <summary>
    ''' Runs once, because it stops itself. It switches the charts to their busy state and resets
    ''' the busy text, which ShowError may have replaced with an error message.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Timer1.Stop()
        ProfileMain.IsDecoCalcolating = True
        ProfileSec.IsDecoCalcolating = True
        Profile1.IsDecoCalcolating = True
        Profile2.IsDecoCalcolating = True
        Profile3.IsDecoCalcolating = True
        Profile5.IsDecoCalcolating = True
        Profile6.IsDecoCalcolating = True
        Profile7.IsDecoCalcolating = True
        ProfileMain.BusyText = Common.lngDLL.LoadText(18294)
        RefreshProfiles(True)
    End Sub

    ''' <summary>
    ''' Cancels first so that no result from the old model arrives after the switch.
    ''' </summary>
    Private Sub cmbModel_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbModel.SelectionChanged
        clsDeco.CancelCalculation()
        clsDeco.DecoModel.Model = cmbModel.SelectedIndex
        StartCalculation()
    End Sub

    ''' <summary>
    ''' The event may arrive on another thread. Dispatcher.Invoke runs DisplayDecoplan synchronously
    ''' on the UI thread, because it touches controls.
    ''' </summary>
    Private Sub clsDeco_CalculationComplete() Handles clsDeco.CalculationComplete
        If Not Me.Dispatcher.CheckAccess() Then
            Me.Dispatcher.Invoke(New DelgCalcComplete(AddressOf DisplayDecoplan))
        Else
            DisplayDecoplan()
        End If
    End Sub

    ''' <summary>
    ''' Signature matching DisplayDecoplan, for use with Dispatcher.Invoke.
    ''' </summary>
    Public Delegate Sub DelgCalcComplete()

    ''' <summary>
    ''' Passes the message to ShowError through a one-element argument array when the event arrives
    ''' on another thread.
    ''' </summary>
    Private Sub clsDeco_CalculationError(Message As String) Handles clsDeco.CalculationError
        Dim [ParamArray](0) As Object
        If Not Me.Dispatcher.CheckAccess() Then
            [ParamArray](0) = Message
            Me.Dispatcher.Invoke(New DelgShowError(AddressOf ShowError), [ParamArray])
        Else
            ShowError(Message)
        End If
    End Sub

    ''' <summary>
    ''' Stops the timer so that a later tick cannot overwrite the message. The charts stay in their
    ''' busy state, and the main chart shows the error text instead of the usual busy text.
    ''' </summary>
    Private Sub ShowError(Message As String)
        Timer1.Stop()
        ProfileMain.IsDecoCalcolating = True
        ProfileSec.IsDecoCalcolating = True
        Profile1.IsDecoCalcolating = True
        Profile2.IsDecoCalcolating = True
        Profile3.IsDecoCalcolating = True
        Profile5.IsDecoCalcolating = True
        Profile6.IsDecoCalcolating = True
        Profile7.IsDecoCalcolating = True
        ProfileMain.BusyText = Message
        RefreshProfiles(True)
    End Sub

    ''' <summary>
    ''' Signature matching ShowError, for use with Dispatcher.Invoke.
    ''' </summary>
    Public Delegate Sub DelgShowError(Message As String)

    ''' <summary>
    ''' Shows the calculated plan. It clears the busy state, rebuilds the tank dictionaries from the
    ''' result's own tank list, which includes any edited mixes, and assigns the result to all ten
    ''' charts. The cursor keeps its position.
    ''' </summary>
    Private Sub DisplayDecoplan()
        Dim CursorPos As Double = ProfileMain.CursorLinePosition
        If CursorPos < 0 Then CursorPos = 0
        Timer1.Stop()
        ProfileMain.IsDecoCalcolating = False
        ProfileSec.IsDecoCalcolating = False
        Profile1.IsDecoCalcolating = False
        Profile2.IsDecoCalcolating = False
        Profile3.IsDecoCalcolating = False
        Profile5.IsDecoCalcolating = False
        Profile6.IsDecoCalcolating = False
        Profile7.IsDecoCalcolating = False
        ProfileMain.TankList.Clear()
        ProfileGas.TankList.Clear()
        ProfileGas.IsRebreather = Logbook.Dive.IsRebreatherDive(clsDeco.DecoPlan.ProfileB.TankList)
        ProfileSec.TankList.Clear()
        Profile4.TankList.Clear()

        ' Here each dictionary is checked on its own before adding, so duplicate IDs keep their
        ' first tank.
        For Each Gas As Logbook.Tank In clsDeco.DecoPlan.ProfileB.TankList
            If Not ProfileMain.TankList.ContainsKey(Gas.ID) Then ProfileMain.TankList.Add(Gas.ID, Gas)
            If Not ProfileGas.TankList.ContainsKey(Gas.ID) Then ProfileGas.TankList.Add(Gas.ID, Gas)
            If Not ProfileSec.TankList.ContainsKey(Gas.ID) Then ProfileSec.TankList.Add(Gas.ID, Gas)
            If Not Profile4.TankList.ContainsKey(Gas.ID) Then Profile4.TankList.Add(Gas.ID, Gas)
        Next

        ProfileMain.DecoPlan = clsDeco.DecoPlan
        ProfileSec.DecoPlan = clsDeco.DecoPlan
        ProfileGas.DecoPlan = clsDeco.DecoPlan
        Profile1.DecoPlan = clsDeco.DecoPlan
        Profile2.DecoPlan = clsDeco.DecoPlan
        Profile3.DecoPlan = clsDeco.DecoPlan
        Profile4.DecoPlan = clsDeco.DecoPlan
        Profile5.DecoPlan = clsDeco.DecoPlan
        Profile6.DecoPlan = clsDeco.DecoPlan
        Profile7.DecoPlan = clsDeco.DecoPlan
        RefreshDivecomputer(CursorPos)
        LoadBookmarks()
        RefreshProfiles(True)
    End Sub
#End Region

#Region "ValueSheet/DiveComputer"
    Private Sub Profile_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Uses the X position within whichever chart was clicked as the shared cursor position.
        RefreshDivecomputer(e.GetPosition(sender).X)
    End Sub

    Private Sub Profile_MouseMove(sender As Object, e As Input.MouseEventArgs)
        ' Moving the mouse only moves the cursor while the left button is held down, which makes
        ' it a drag.
        If e.LeftButton = MouseButtonState.Pressed Then
            RefreshDivecomputer(e.GetPosition(sender).X)
        End If
    End Sub

    ''' <summary>
    ''' The index the chart sends is ignored, and RefreshDivecomputer computes it again from the
    ''' position.
    ''' </summary>
    Private Sub Profile_CursorMove(sender As Object, CursorPos As Double, CursorIdx As Integer)
        RefreshDivecomputer(CursorPos)
    End Sub

    ''' <summary>
    ''' A thumbnail chooses what ProfileSec shows by copying its profile type and title, matched by
    ''' the control's Name. Profile1 forces the Y grid on and disables ProfileSec. The others follow
    ''' the grid toggle and re-enable it. ProfileSec's cursor position is kept.
    ''' </summary>
    Private Sub Profile_Click(sender As Object, e As RoutedEventArgs)
        Dim Profile As Profile
        Dim CursorPos As Double

        Profile = DirectCast(sender, Profile)
        CursorPos = ProfileSec.CursorLinePosition
        If CursorPos < 0 Then CursorPos = 0

        Select Case Profile.Name
            Case "Profile1"
                ProfileSec.ProfileType = Profile1.ProfileType
                ProfileSec.ProfileTitleText = Profile1.ProfileTitleText
                ProfileSec.ShowGridY = True
                ProfileSec.IsEnabled = False
            Case "Profile2"
                ProfileSec.ProfileType = Profile2.ProfileType
                ProfileSec.ProfileTitleText = Profile2.ProfileTitleText
                ProfileSec.ShowGridY = tbbGrid.IsChecked
                ProfileSec.IsEnabled = True
            Case "Profile3"
                ProfileSec.ProfileType = Profile3.ProfileType
                ProfileSec.ProfileTitleText = Profile3.ProfileTitleText
                ProfileSec.ShowGridY = tbbGrid.IsChecked
                ProfileSec.IsEnabled = True
            Case "Profile4"
                ProfileSec.ProfileType = Profile4.ProfileType
                ProfileSec.ProfileTitleText = Profile4.ProfileTitleText
                ProfileSec.ShowGridY = tbbGrid.IsChecked
                ProfileSec.IsEnabled = True
            Case "Profile5"
                ProfileSec.ProfileType = Profile5.ProfileType
                ProfileSec.ProfileTitleText = Profile5.ProfileTitleText
                ProfileSec.ShowGridY = tbbGrid.IsChecked
                ProfileSec.IsEnabled = True
            Case "Profile6"
                ProfileSec.ProfileType = Profile6.ProfileType
                ProfileSec.ProfileTitleText = Profile6.ProfileTitleText
                ProfileSec.ShowGridY = tbbGrid.IsChecked
                ProfileSec.IsEnabled = True
            Case "Profile7"
                ProfileSec.ProfileType = Profile7.ProfileType
                ProfileSec.ProfileTitleText = Profile7.ProfileTitleText
                ProfileSec.ShowGridY = tbbGrid.IsChecked
                ProfileSec.IsEnabled = True
        End Select

        ProfileSec.CursorLinePosition = CursorPos
        ProfileSec.Refresh()
    End Sub
#End Region

#Region "ToolbarButtons"

    ''' <summary>
    ''' Affects only the main chart. ProfileSec reads the grid toggle only when a thumbnail is
    ''' clicked.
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

    ''' <summary>
    ''' Collapsed, unlike Hidden, also frees the chart's layout space.
    ''' </summary>
    Private Sub tbbProfileGas_Click(sender As Object, e As RoutedEventArgs) Handles tbbProfileGas.Click
        If tbbProfileGas.IsChecked Then
            ProfileGas.Visibility = Visibility.Visible
        Else
            ProfileGas.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' The sidebar column width is kept in the panel's Tag. The first time it is shown, the width
    ''' is 250. Hiding the sidebar stores the current width and sets the column to zero. The profile
    ''' panels then get a right margin so they do not touch the window edge.
    ''' </summary>
    Private Sub tbbSidebar_Click(sender As Object, e As RoutedEventArgs) Handles tbbSidebar.Click
        If tbbSidebar.IsChecked Then
            If panSidebar.Tag Is Nothing Then panSidebar.Tag = 250
            panSidebar.Visibility = Visibility.Visible
            grdMain.ColumnDefinitions.Item(1).Width = New GridLength(panSidebar.Tag)
            panProfile.Margin = New Thickness(8, 8, 0, 0)
            panProfileSec.Margin = New Thickness(8, 8, 0, 8)
        Else
            panSidebar.Visibility = Visibility.Collapsed
            panSidebar.Tag = grdMain.ColumnDefinitions.Item(1).Width.Value
            grdMain.ColumnDefinitions.Item(1).Width = New GridLength(0)
            panProfile.Margin = New Thickness(8, 8, 8, 0)
            panProfileSec.Margin = New Thickness(8)
        End If
    End Sub

    Private Sub tbbRefresh_Click(sender As Object, e As RoutedEventArgs) Handles tbbRefresh.Click
        ' Rebuilds the plan from the stored dive and calculates it again.
        LoadData()
        StartCalculation()
    End Sub

    ''' <summary>
    ''' Calculated mode enables the gas and GF tabs, binds the gas list to the plan's tanks and
    ''' starts a new calculation.
    ''' </summary>
    Private Sub tbbDataCalc_Click(sender As Object, e As RoutedEventArgs) Handles tbbDataCalc.Click
        tbbDataCalc.IsChecked = True
        tbbDataComp.IsChecked = False
        tabGas.IsEnabled = True
        tabGF.IsEnabled = True
        RefreshGasList()
        RefreshGFLabels()
        StartCalculation()
    End Sub

    ''' <summary>
    ''' Computer mode disables the editing tabs and puts the logged plan back on the charts, without
    ''' starting a calculation.
    ''' </summary>
    Private Sub tbbDataComp_Click(sender As Object, e As RoutedEventArgs) Handles tbbDataComp.Click
        tbbDataCalc.IsChecked = False
        tbbDataComp.IsChecked = True
        tabGas.IsEnabled = False
        tabGF.IsEnabled = False
        If clsDeco.DivePlan IsNot Nothing Then DisplayDiveplan()
        RefreshGFLabels()
        RefreshGasList()
    End Sub

    Private Sub tbbHelp_Click(sender As Object, e As RoutedEventArgs) Handles tbbHelp.Click
        ' Shows the disclaimer again, and its result is ignored here.
        Call New frmDisclaimer() With {.Owner = Me}.ShowDialog()
    End Sub
#End Region

#Region "DecoGas"
    ''' <summary>
    ''' Keeps the selected position while the source is swapped: logbook tanks in computer mode, the
    ''' plan's tanks otherwise. Clearing ItemsSource first clears the selection, and the selection
    ''' handler ignores a Nothing item. An index of -1 becomes 0 whenever items exist.
    ''' </summary>
    Private Sub RefreshGasList()
        Dim Index As Integer

        Index = cmbGas.SelectedIndex
        cmbGas.ItemsSource = Nothing
        If tbbDataComp.IsChecked Then
            cmbGas.ItemsSource = Logbook.Collections.GetTankList(DiveID)
        ElseIf clsDeco.DivePlan IsNot Nothing Then
            cmbGas.ItemsSource = clsDeco.DivePlan.ProfileB.TankList
        End If

        If Index = -1 AndAlso cmbGas.Items.Count > 0 Then Index = 0
        cmbGas.SelectedIndex = Index
    End Sub

    Private Sub UpdateGas()
        If clsDeco.DivePlan Is Nothing Then Exit Sub
        ' The combo index addresses GasMixtures, the plan's TankList and the combo items alike, so
        ' these are used as parallel lists.
        Dim Gas As DivePlan.GasMix = clsDeco.DivePlan.GasMixtures(cmbGas.SelectedIndex)

        ' Converts slider percentages into fractions rounded to two places, with N2 as the
        ' remainder. O2 32 and He 20 give 0.32, 0.20 and 0.48.
        Gas.O2 = Math.Round(sldO2.Value / 100, 2)
        Gas.He = Math.Round(sldHe.Value / 100, 2)
        Gas.N2 = Math.Round(1 - Gas.O2 - Gas.He, 2)
        clsDeco.CancelCalculation()
        ' The tank list keeps percentages, for example 32, while GasMix keeps fractions.
        clsDeco.DivePlan.ProfileB.TankList.Item(cmbGas.SelectedIndex).O2 = sldO2.Value
        clsDeco.DivePlan.ProfileB.TankList.Item(cmbGas.SelectedIndex).He = sldHe.Value
        lblO2.Text = "O2 = " & sldO2.Value
        lblHe.Text = "He = " & sldHe.Value
        ' Rebinding makes the combo show the edited mix. The selected index is preserved, so the
        ' same gas stays selected.
        RefreshGasList()
        StartCalculation()
    End Sub

    ''' <summary>
    ''' Shows the selected tank's mix and moves the sliders with their handlers detached. Looking at
    ''' a gas therefore neither rewrites it nor restarts the calculation.
    ''' </summary>
    Private Sub cmbGas_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbGas.SelectionChanged
        Dim Tank As Logbook.Tank

        Tank = DirectCast(cmbGas.SelectedItem, Logbook.Tank)
        If Tank Is Nothing Then Exit Sub
        lblO2.Text = "O2 = " & Tank.O2
        lblHe.Text = "He = " & Tank.He
        RemoveHandler sldO2.ValueChanged, AddressOf sldO2_ValueChanged
        RemoveHandler sldHe.ValueChanged, AddressOf sldHe_ValueChanged
        sldO2.Value = Tank.O2
        sldHe.Value = Tank.He
        AddHandler sldO2.ValueChanged, AddressOf sldO2_ValueChanged
        AddHandler sldHe.ValueChanged, AddressOf sldHe_ValueChanged
    End Sub

    Private Sub sldO2_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ' Keeps O2 plus He at or below 100 by lowering He. Raising O2 to 50 with He at 60 sets He
        ' to 50. That change runs the He handler, so UpdateGas runs twice.
        If sldO2.Value + sldHe.Value > 100 Then sldHe.Value = 100 - sldO2.Value
        UpdateGas()
    End Sub

    Private Sub sldHe_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ' The mirror case: He at 70 with O2 at 40 lowers O2 to 30 before the update.
        If sldO2.Value + sldHe.Value > 100 Then sldO2.Value = 100 - sldHe.Value
        UpdateGas()
    End Sub
#End Region

#Region "DecoGFLowHigh"
    ''' <summary>
    ''' The tab header shows the values, for example "GF 30/75", only when gradient factors are on
    ''' in calculated mode.
    ''' </summary>
    Private Sub RefreshGFLabels()
        lblGFLow.Text = "GF Low = " & sldGFLow.Value
        lblGFHigh.Text = "GF High = " & sldGFHigh.Value

        If chkGF.IsChecked AndAlso tbbDataCalc.IsChecked Then
            tabGF.Header = String.Format("GF {0}/{1}", sldGFLow.Value, sldGFHigh.Value)
        Else
            tabGF.Header = "GF"
        End If
    End Sub

    ''' <summary>
    ''' Switching on restores the remembered defaults. Switching off stores the current values and
    ''' sets both sliders to 100. Each slider change runs its own handler and restarts the
    ''' calculation. With 30/75, unchecking sets Low to 100, which pushes High to 100. Checking
    ''' again sets Low to 30 and then High to 75.
    ''' </summary>
    Private Sub chkGF_Checked(sender As Object, e As RoutedEventArgs)
        If chkGF.IsChecked Then
            lblGFLow.IsEnabled = True
            lblGFHigh.IsEnabled = True
            sldGFLow.IsEnabled = True
            sldGFHigh.IsEnabled = True
            sldGFLow.Value = DefaultGFLow
            sldGFHigh.Value = DefaultGFHigh
        Else
            lblGFLow.IsEnabled = False
            lblGFHigh.IsEnabled = False
            sldGFLow.IsEnabled = False
            sldGFHigh.IsEnabled = False
            DefaultGFLow = sldGFLow.Value
            DefaultGFHigh = sldGFHigh.Value
            sldGFLow.Value = 100
            sldGFHigh.Value = 100
        End If

        RefreshGFLabels()
        ' The plan gets the final slider values, and one more calculation is started with them.
        If clsDeco.DivePlan IsNot Nothing Then
            clsDeco.CancelCalculation()
            clsDeco.DivePlan.GFLow = sldGFLow.Value / 100
            clsDeco.DivePlan.GFHigh = sldGFHigh.Value / 100
            StartCalculation()
        End If
    End Sub

    ''' <summary>
    ''' Keeps GF High at or above GF Low. Moving Low to 80 while High is 75 raises High to 80. That
    ''' change runs High's handler, which cancels and restarts once more.
    ''' </summary>
    Private Sub sldGFLow_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        clsDeco.CancelCalculation()
        If clsDeco.DivePlan IsNot Nothing Then clsDeco.DivePlan.GFLow = sldGFLow.Value / 100
        If sldGFHigh.Value < sldGFLow.Value Then
            sldGFHigh.Value = sldGFLow.Value
            If clsDeco.DivePlan IsNot Nothing Then clsDeco.DivePlan.GFHigh = sldGFHigh.Value / 100
        End If
        RefreshGFLabels()
        StartCalculation()
    End Sub

    ''' <summary>
    ''' The mirror rule: lowering High below Low pulls Low down to the same value, and both plan
    ''' values are updated.
    ''' </summary>
    Private Sub sldGFHigh_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        clsDeco.CancelCalculation()
        If clsDeco.DivePlan IsNot Nothing Then clsDeco.DivePlan.GFHigh = sldGFHigh.Value / 100
        If sldGFHigh.Value < sldGFLow.Value Then
            sldGFLow.Value = sldGFHigh.Value
            If clsDeco.DivePlan IsNot Nothing Then clsDeco.DivePlan.GFLow = sldGFLow.Value / 100
        End If
        RefreshGFLabels()
        StartCalculation()
    End Sub
#End Region

End Class
End Namespace
