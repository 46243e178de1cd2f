' eChartType picks the drawing style and eChart names each statistics chart. Both enums number
' their members implicitly from 0, so inserting a member shifts every later value, which matters
' wherever a value is stored as an integer.
Namespace Alrevo.Statistics

    Public Enum eChartType
        Line
        Area
        Bar
        Pie
    End Enum

    Public Enum eChart
        ChartYears
        ChartMonth
        ChartDepth
        ChartDivetime
        ChartEntrytime
        ChartTemperature
        ChartDivetypes
        ChartVisibility
        ChartWatertype
        ChartEntrytype
        ChartDeco
        ChartRep
        ChartDivesDepth
        ChartDivesDivetime
        ChartDivesAirusage
        ChartDivesSAC
        ChartDivesTemperature
        ChartDivesMonthOverall
        ChartSupplyType
        ChartGas
    End Enum

End Namespace
