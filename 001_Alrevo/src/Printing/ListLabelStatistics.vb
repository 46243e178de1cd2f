' Computes dive statistics and hands them to a ListLabel report as named variables for printing,
' previewing, designing or exporting. Each public output method first calls LoadData, which picks
' the variable-name prefix and has the shared Statistics.General instance compute its results for
' the current m_WhereSQL filter. It then passes the report file to LL. LL calls back into
' LL_DefineVariables, which reads Prefix and clsStats, so LoadData must run before any LL call.
' The handler converts values to the user's chosen units and adds localized labels and unit
' strings.
Option Strict Off
Option Explicit On

Imports combit.ListLabel15
Imports Alrevo.Calculations

Namespace Alrevo.Printing
Public Class ListLabelStatistics
    Inherits ListLabelBase

    Public Event DataAvailable()
    Public Event NoDataAvailable()

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on LL_DefineVariables binds to it. One instance
    ''' serves every output mode of this object.
    ''' </summary>
    Private WithEvents LL As ListLabel = New ListLabel

    ''' <summary>
    ''' Holds the computed statistics between LoadData and the DefineVariables callback. It is
    ''' reused across calls, and each LoadData reruns both Generate calls with the current filter.
    ''' </summary>
    Private clsStats As New Statistics.General

    Public Sub New()
        MyBase.New()

        ' Runs once per instance and adds these three names to the exclusion list inherited from
        ' the base class.
        ExcludedFields.AddRange(New String() {"ID", "UUID", "Updated"})

        ' Set in the constructor so the license is in place before any Print, Design or Export
        ' call reaches LL.
        LL.LicensingInfo = ListLabelLicense
    End Sub

    Public Overrides Sub LoadData()
        ' Prefix is the root of every statistic variable name built through GetName. A template
        ' only finds the variables registered under the prefix it was designed against, so the
        ' compatibility flag must match the report file.
        If m_CompatibilityDL40 Then
            Prefix = "Stats"
        Else
            Prefix = "Statistics"
        End If

        ' The filter is copied before generating, so both Generate calls below work on the same
        ' set of dives.
        clsStats.WhereSQL = m_WhereSQL

        ' FirstDive, LastDive and the SAC properties are read later as plain properties in the
        ' handler, so they hold stale or empty values unless these calls have run first.
        clsStats.GenerateFirstLast()
        ' The volume unit flag is passed here because the handler adds the SAC values without any
        ' further conversion.
        clsStats.GenerateSAC(Common.UnitCuft)
    End Sub

    Public Overrides Sub Print()
        LoadData()
        LL.Print(ProjectType, m_ReportFile, False, LlPrintMode.Normal, LlBoxType.NormalMeter, m_Title, True, "")
    End Sub

    Public Overrides Sub PrintPreview()
        LoadData()
        LL.Print(ProjectType, m_ReportFile, False, LlPrintMode.Preview, LlBoxType.NormalMeter, m_Title, False, "")
    End Sub

    Public Overrides Sub Design()
        LoadData()
        ' LoadData is needed even for the designer, because the DefineVariables handler also fires
        ' there (it checks e.IsDesignMode) and reads Prefix and clsStats.
        LL.Design(m_Title, ProjectType, m_ReportFile, False)
    End Sub

    Public Overrides Sub Export()
        LoadData()
        LL.Print(ProjectType, m_ReportFile, False, LlPrintMode.Export, LlBoxType.NormalMeter, m_Title, True, "")
    End Sub

    ''' <summary>
    ''' Registers every statistic under Prefix and its caption under the fixed "Label" root, taking
    ''' caption text from lngDLL.LoadText by numeric id. Each "At" entry is the Number of the dive
    ''' where that extreme occurred.
    ''' </summary>
    Private Sub LL_DefineVariables(sender As Object, e As DefineElementsEventArgs) Handles LL.DefineVariables
        LL.Variables.Add(GetName(Prefix, "DiveCount"), clsStats.GetDiveCount())
        LL.Variables.Add(GetName(Prefix, "FirstDive"), clsStats.FirstDive)
        LL.Variables.Add(GetName(Prefix, "LastDive"), clsStats.LastDive)
        LL.Variables.Add(GetName("Label", "AtDive"), Common.lngDLL.LoadText(11093))
        ' Durations are passed as TotalMinutes, a Double, so a total of 1:15:30 becomes 75.5.
        LL.Variables.Add(GetName(Prefix, "DivetimeAll"), clsStats.GetDiveTimeOverall.TotalMinutes)
        LL.Variables.Add(GetName("Label", "DivetimeAll"), Common.lngDLL.LoadText(11018))
        LL.Variables.Add(GetName(Prefix, "DivetimeAvg"), clsStats.GetDiveTimeAvg.TotalMinutes)
        LL.Variables.Add(GetName("Label", "DivetimeAvg"), Common.lngDLL.LoadText(11019))
        LL.Variables.Add(GetName(Prefix, "LongestDive"), clsStats.GetDiveTimeMax.TotalMinutes)
        LL.Variables.Add(GetName("Label", "LongestDive"), Common.lngDLL.LoadText(11020))
        LL.Variables.Add(GetName(Prefix, "LongestDiveAt"), clsStats.GetDiveTimeMaxAt().Number)
        LL.Variables.Add(GetName(Prefix, "ShortestDive"), clsStats.GetDiveTimeMin.TotalMinutes)
        LL.Variables.Add(GetName("Label", "ShortestDive"), Common.lngDLL.LoadText(11021))
        LL.Variables.Add(GetName(Prefix, "ShortestDiveAt"), clsStats.GetDiveTimeMinAt().Number)
        ' Only the value changes between the branches: ToFeet is applied when feet are chosen. The
        ' label ids and "At" numbers are identical, so any renamed or added variable must be
        ' changed in both branches.
        If Common.UnitFeet Then
            LL.Variables.Add(GetName(Prefix, "DepthMax"), Units.ToFeet(clsStats.GetDepthMax()))
            LL.Variables.Add(GetName("Label", "DepthMax"), Common.lngDLL.LoadText(11022))
            LL.Variables.Add(GetName(Prefix, "DepthMaxAt"), clsStats.GetDepthMaxAt().Number)
            LL.Variables.Add(GetName(Prefix, "DepthMin"), Units.ToFeet(clsStats.GetDepthMin()))
            LL.Variables.Add(GetName("Label", "DepthMin"), Common.lngDLL.LoadText(11023))
            LL.Variables.Add(GetName(Prefix, "DepthMinAt"), clsStats.GetDepthMinAt().Number)
            LL.Variables.Add(GetName(Prefix, "DepthAvg"), Units.ToFeet(clsStats.GetDepthAvg()))
            LL.Variables.Add(GetName("Label", "DepthAvg"), Common.lngDLL.LoadText(11024))
        Else
            LL.Variables.Add(GetName(Prefix, "DepthMax"), clsStats.GetDepthMax)
            LL.Variables.Add(GetName("Label", "DepthMax"), Common.lngDLL.LoadText(11022))
            LL.Variables.Add(GetName(Prefix, "DepthMaxAt"), clsStats.GetDepthMaxAt().Number)
            LL.Variables.Add(GetName(Prefix, "DepthMin"), clsStats.GetDepthMin)
            LL.Variables.Add(GetName("Label", "DepthMin"), Common.lngDLL.LoadText(11023))
            LL.Variables.Add(GetName(Prefix, "DepthMinAt"), clsStats.GetDepthMinAt().Number)
            LL.Variables.Add(GetName(Prefix, "DepthAvg"), clsStats.GetDepthAvg)
            LL.Variables.Add(GetName("Label", "DepthAvg"), Common.lngDLL.LoadText(11024))
        End If

        ' This uses the same pattern as depth, with ToFahrenheit applied to the water and air
        ' temperature values when Fahrenheit is selected.
        If Common.UnitFahrenh Then
            LL.Variables.Add(GetName(Prefix, "WaterTempMax"), Units.ToFahrenheit(clsStats.GetWaterTempMax))
            LL.Variables.Add(GetName("Label", "WaterTempMax"), Common.lngDLL.LoadText(11083))
            LL.Variables.Add(GetName(Prefix, "WaterTempMaxAt"), clsStats.GetWaterTempMaxAt().Number)
            LL.Variables.Add(GetName(Prefix, "WaterTempMin"), Units.ToFahrenheit(clsStats.GetWaterTempMin))
            LL.Variables.Add(GetName("Label", "WaterTempMin"), Common.lngDLL.LoadText(11084))
            LL.Variables.Add(GetName(Prefix, "WaterTempMinAt"), clsStats.GetWaterTempMinAt().Number)
            LL.Variables.Add(GetName(Prefix, "WaterTempAvg"), Units.ToFahrenheit(clsStats.GetWaterTempAvg))
            LL.Variables.Add(GetName("Label", "WaterTempAvg"), Common.lngDLL.LoadText(11094))
            LL.Variables.Add(GetName(Prefix, "AirTempMax"), Units.ToFahrenheit(clsStats.GetAirTempMax))
            LL.Variables.Add(GetName("Label", "AirTempMax"), Common.lngDLL.LoadText(11085))
            LL.Variables.Add(GetName(Prefix, "AirTempMaxAt"), clsStats.GetAirTempMaxAt().Number)
            LL.Variables.Add(GetName(Prefix, "AirTempMin"), Units.ToFahrenheit(clsStats.GetAirTempMin))
            LL.Variables.Add(GetName("Label", "AirTempMin"), Common.lngDLL.LoadText(11086))
            LL.Variables.Add(GetName(Prefix, "AirTempMinAt"), clsStats.GetAirTempMinAt().Number)
            LL.Variables.Add(GetName(Prefix, "AirTempAvg"), Units.ToFahrenheit(clsStats.GetAirTempAvg))
            LL.Variables.Add(GetName("Label", "AirTempAvg"), Common.lngDLL.LoadText(11095))
        Else
            LL.Variables.Add(GetName(Prefix, "WaterTempMax"), clsStats.GetWaterTempMax)
            LL.Variables.Add(GetName("Label", "WaterTempMax"), Common.lngDLL.LoadText(11083))
            LL.Variables.Add(GetName(Prefix, "WaterTempMaxAt"), clsStats.GetWaterTempMaxAt().Number)
            LL.Variables.Add(GetName(Prefix, "WaterTempMin"), clsStats.GetWaterTempMin)
            LL.Variables.Add(GetName("Label", "WaterTempMin"), Common.lngDLL.LoadText(11084))
            LL.Variables.Add(GetName(Prefix, "WaterTempMinAt"), clsStats.GetWaterTempMinAt().Number)
            LL.Variables.Add(GetName(Prefix, "WaterTempAvg"), clsStats.GetWaterTempAvg)
            LL.Variables.Add(GetName("Label", "WaterTempAvg"), Common.lngDLL.LoadText(11094))
            LL.Variables.Add(GetName(Prefix, "AirTempMax"), clsStats.GetAirTempMax)
            LL.Variables.Add(GetName("Label", "AirTempMax"), Common.lngDLL.LoadText(11085))
            LL.Variables.Add(GetName(Prefix, "AirTempMaxAt"), clsStats.GetAirTempMaxAt().Number)
            LL.Variables.Add(GetName(Prefix, "AirTempMin"), clsStats.GetAirTempMin)
            LL.Variables.Add(GetName("Label", "AirTempMin"), Common.lngDLL.LoadText(11086))
            LL.Variables.Add(GetName(Prefix, "AirTempMinAt"), clsStats.GetAirTempMinAt().Number)
            LL.Variables.Add(GetName(Prefix, "AirTempAvg"), clsStats.GetAirTempAvg)
            LL.Variables.Add(GetName("Label", "AirTempAvg"), Common.lngDLL.LoadText(11095))
        End If

        ' Air usage values go through ToPSI when PSI is selected; otherwise the stored values pass
        ' through unchanged.
        If Common.UnitPsi Then
            LL.Variables.Add(GetName(Prefix, "AirUsageMax"), Units.ToPSI(clsStats.GetAirUsageMax))
            LL.Variables.Add(GetName("Label", "AirUsageMax"), Common.lngDLL.LoadText(11076))
            LL.Variables.Add(GetName(Prefix, "AirUsageMaxAt"), clsStats.GetAirUsageMaxAt().Number)
            LL.Variables.Add(GetName(Prefix, "AirUsageMin"), Units.ToPSI(clsStats.GetAirUsageMin))
            LL.Variables.Add(GetName("Label", "AirUsageMin"), Common.lngDLL.LoadText(11077))
            LL.Variables.Add(GetName(Prefix, "AirUsageMinAt"), clsStats.GetAirUsageMinAt().Number)
            LL.Variables.Add(GetName(Prefix, "AirUsageAvg"), Units.ToPSI(clsStats.GetAirUsageAvg))
            LL.Variables.Add(GetName("Label", "AirUsageAvg"), Common.lngDLL.LoadText(11078))
        Else
            LL.Variables.Add(GetName(Prefix, "AirUsageMax"), clsStats.GetAirUsageMax)
            LL.Variables.Add(GetName("Label", "AirUsageMax"), Common.lngDLL.LoadText(11076))
            LL.Variables.Add(GetName(Prefix, "AirUsageMaxAt"), clsStats.GetAirUsageMaxAt().Number)
            LL.Variables.Add(GetName(Prefix, "AirUsageMin"), clsStats.GetAirUsageMin)
            LL.Variables.Add(GetName("Label", "AirUsageMin"), Common.lngDLL.LoadText(11077))
            LL.Variables.Add(GetName(Prefix, "AirUsageMinAt"), clsStats.GetAirUsageMinAt().Number)
            LL.Variables.Add(GetName(Prefix, "AirUsageAvg"), clsStats.GetAirUsageAvg)
            LL.Variables.Add(GetName("Label", "AirUsageAvg"), Common.lngDLL.LoadText(11078))
        End If

        ' SAC values are added as computed, with no unit branch, since GenerateSAC already
        ' received the volume flag.
        LL.Variables.Add(GetName(Prefix, "SACMax"), clsStats.SACMax)
        LL.Variables.Add(GetName("Label", "SACMax"), Common.lngDLL.LoadText(11096))
        LL.Variables.Add(GetName(Prefix, "SACMaxAt"), clsStats.SACMaxAt.Number)
        LL.Variables.Add(GetName(Prefix, "SACMin"), clsStats.SACMin)
        LL.Variables.Add(GetName("Label", "SACMin"), Common.lngDLL.LoadText(11097))
        LL.Variables.Add(GetName(Prefix, "SACMinAt"), clsStats.SACMinAt.Number)
        LL.Variables.Add(GetName(Prefix, "SACAvg"), clsStats.SACAvg)
        LL.Variables.Add(GetName("Label", "SACAvg"), Common.lngDLL.LoadText(11098))

        ' Unit strings come from the same Common flags as the branches above, so each displayed
        ' value matches its unit text. SAC and Volume both follow UnitCuft.
        LL.Variables.Add(GetName("Unit", "Depth"), Units.GetDepthString(Common.UnitFeet))
        LL.Variables.Add(GetName("Unit", "Pressure"), Units.GetPressureString(Common.UnitPsi))
        LL.Variables.Add(GetName("Unit", "Weight"), Units.GetWeightString(Common.UnitLbs))
        LL.Variables.Add(GetName("Unit", "Temperature"), Units.GetTemperatureString(Common.UnitFahrenh))
        LL.Variables.Add(GetName("Unit", "Volume"), Units.GetVolumeString(Common.UnitCuft))
        LL.Variables.Add(GetName("Unit", "SAC"), Units.GetSACString(Common.UnitCuft))

        ' Only when actually printing a Detailed report, this single set of variables is marked as
        ' the final record with full progress. In the designer and for other report types, these
        ' flags are left unchanged here.
        If Not e.IsDesignMode AndAlso m_ReportType = eReportType.Detailed Then
            e.ProgressPercent = 100
            e.IsLastRecord = True
        End If
    End Sub

End Class
End Namespace
