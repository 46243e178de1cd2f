' Contract for charts. The type, title, footer, axis labels, units and rounding digits shape the
' display. The SetData overloads take no data, one ChartValues or a list, and CreateChart and
' RedrawChart draw the result.
Namespace Alrevo.Statistics

    Public Interface IChart

        Property ChartType As eChartType
        Property Title As String
        Property Footer As String

        Property LabelX As String
        Property LabelY As String

        Property Units As String
        Property RoundDigits As Integer

        Property ChartValueList As List(Of ChartValues)

        Sub RedrawChart()
        Sub CreateChart()
        Sub SetData()
        Sub SetData(Values As ChartValues)
        Sub SetData(ValueList As List(Of ChartValues))

    End Interface

End Namespace
