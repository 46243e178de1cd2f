' Builds the data behind the dive statistics charts. Each GenChart method queries the Logbook
' table through LogDB, filtered by WhereSQL, and fills parallel value and label lists.
' Single-series charts go into m_AllValues; the two temperature charts go into m_AllValuesList.
' Callers set WhereSQL, call one generator, then read a window of the result with GetValueRange or
' GetValueRangeList, which slice by ScrollPos and ScrollRange; GetScrollMax gives the last index
' worth scrolling to. GetSeriesSQL works in the other direction, turning a chart label back into a
' WHERE fragment for the same chart type. Every generator first replaces m_AllValues and clears
' m_AllValuesList, so nothing from the previous chart remains.
Imports Alrevo.Calculations
Imports Alrevo.Converter
Imports Alrevo.Logbook

Namespace Alrevo.Statistics
''' <summary>
''' One instance holds the filter, the scroll window and the most recently generated chart. Each
''' GenChart call overwrites the chart the previous call built.
''' </summary>
Public Class Charts

#Region "Properties"

    ''' <summary>
    ''' Raw SQL filter text handed to Converter.SQL.CombineWhere in every Logbook query here except
    ''' the one in GenChartDivetype. It is concatenated into the SQL, so it must use Logbook column
    ''' names.
    ''' </summary>
    Private m_WhereSQL As String = ""
    Public Property WhereSQL As String
        Get
            Return m_WhereSQL
        End Get
        Set(value As String)
            m_WhereSQL = value
        End Set
    End Property

    ''' <summary>
    ''' Start index of the window that GetValueRange returns. It is not checked when set;
    ''' GetValueRange clamps a local copy instead.
    ''' </summary>
    Private m_ScrollPos As Integer = 0
    Public Property ScrollPos As Integer
        Get
            Return m_ScrollPos
        End Get
        Set(value As Integer)
            m_ScrollPos = value
        End Set
    End Property

    ''' <summary>
    ''' Width of the window, in entries, that GetValueRange returns. GetValueRange shrinks a local
    ''' copy when the series is shorter.
    ''' </summary>
    Private m_ScrollRange As Integer = 10
    Public Property ScrollRange As Integer
        Get
            Return m_ScrollRange
        End Get
        Set(value As Integer)
            m_ScrollRange = value
        End Set
    End Property

    ''' <summary>
    ''' Reports 1 when m_AllValuesList is empty, because the single series in m_AllValues is then
    ''' the whole chart. Only GenChartTemperature and GenChartDivesTemperature fill the list, and
    ''' each adds two series.
    ''' </summary>
    Public ReadOnly Property SeriesCount As Integer
        Get
            If (m_AllValuesList.Count = 0) Then
                Return 1
            Else
                Return m_AllValuesList.Count
            End If
        End Get
    End Property

    ''' <summary>
    ''' Counts only m_AllValues. After the two-series charts, that is just the freshly created
    ''' instance, so use the indexed overload for those charts.
    ''' </summary>
    Public ReadOnly Property AllValuesCount As Integer
        Get
            Return m_AllValues.ValueList.Count
        End Get
    End Property
    Public ReadOnly Property AllValuesCount(ByVal Series As Integer) As Integer
        Get
            ' Any index outside m_AllValuesList falls back to m_AllValues. GetValueRange(Series)
            ' and GetAllValues(Series) follow the same rule.
            If (Series >= 0 And Series < m_AllValuesList.Count) Then
                Return m_AllValuesList(Series).ValueList.Count
            Else
                Return m_AllValues.ValueList.Count
            End If
        End Get
    End Property

#End Region

#Region "Variables"

    ''' <summary>
    ''' Result of the single-series generators; the range getters read it whenever no matching entry
    ''' exists in m_AllValuesList.
    ''' </summary>
    Private m_AllValues As New ChartValues
    ''' <summary>
    ''' Series of the multi-series generators, with water at index 0 and air at index 1 for both
    ''' temperature charts.
    ''' </summary>
    Private m_AllValuesList As New List(Of ChartValues)

#End Region

    ''' <summary>
    ''' Counts dives per calendar year, with one entry for every year from the earliest logged year
    ''' up to the later of the latest logged year and the current year; years without dives get 0.
    ''' MaxY holds the largest yearly count, so the axis scale does not depend on the visible
    ''' window.
    ''' </summary>
    Public Sub GenChartYears()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        ' The inner query counts dives per non-null year and the outer query takes the maximum of
        ' those counts; the result goes to MaxY.
        Dim SQL As String = "SELECT Max([Anzahl]) AS MaxDivesInYear "
        SQL &= "FROM (SELECT Count(*) AS Anzahl FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL) & " "
        SQL &= "GROUP BY (Year([Divedate])) HAVING (Year([Divedate])) Is Not Null) AS MaxDives"
        m_AllValues.MaxY = Format.ToNumericSng(LogDB.SQLScalar(SQL, -1))

        ' Rows with a null Divedate are dropped by HAVING. The loop below expects these rows in
        ' ascending year order, because it takes the first and last rows as the ends of the range.
        SQL = "SELECT (Year([Divedate])) AS Jahr, Count(*) AS Anzahl FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)
        SQL &= " GROUP BY (Year([Divedate])) HAVING (Year([Divedate])) Is Not Null"

        If (LogDB.LoadData(SQL, "Stats") AndAlso LogDB.DBTable.Rows.Count > 0) Then

            ' Lowest and highest logged years, taken from the first and last rows.
            Dim MinY As Integer = Format.ToNumericInt(LogDB.DBTable.Rows(0)("Jahr"))
            Dim MaxY As Integer = Format.ToNumericInt(LogDB.DBTable.Rows(LogDB.DBTable.Rows.Count - 1)("Jahr"))

            ' Extends the range to the current year so that recent years without dives still show
            ' as zero bars.
            If (MaxY < Now.Year) Then
                MaxY = Now.Year
            End If

            ' Example: rows for years Y and Y+2 with the current year Y+4 give ListRange 5 and
            ' values count(Y), 0, count(Y+2), 0, 0.
            Dim ListRange As Integer = MaxY - MinY + 1
            Dim ActualYear As Integer = MinY
            Dim ActualRow As Integer = 0
            For i = 1 To ListRange
                ' Merges the sparse rows into the dense year sequence: ActualRow advances only on
                ' a match. The bound check stops the row index once the range runs past the last
                ' row, as it does for years added by the current-year extension.
                If (ActualRow < LogDB.DBTable.Rows.Count AndAlso ActualYear = Format.ToNumericInt(LogDB.DBTable.Rows(ActualRow)("Jahr"))) Then
                    m_AllValues.ValueList.Add(LogDB.DBTable.Rows(ActualRow)("Anzahl"))
                    m_AllValues.LabelList.Add(ActualYear.ToString)
                    ActualRow += 1
                Else
                    m_AllValues.ValueList.Add(0)
                    m_AllValues.LabelList.Add(ActualYear.ToString)
                End If
                ActualYear += 1
            Next

        Else
            'add default value
            m_AllValues.ValueList.Add(0)
            ' When the load fails or returns no rows, one zero bar labelled with the current year
            ' keeps the lists non-empty for the range getters.
            m_AllValues.LabelList.Add(Now.Year.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Counts dives per month across all years and always produces 12 entries, January through
    ''' December, with 0 for months without dives.
    ''' </summary>
    Public Sub GenChartMonth()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        ' Groups by month number only, so dives from different years in the same month share one
        ' bar.
        Dim SQL As String = "SELECT (Month([Divedate])) AS Monat, Count(*) AS Anzahl FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)
        SQL &= " GROUP BY (Month([Divedate])) "
        SQL &= "HAVING (Month([Divedate])) Is Not Null"
        ' The return value of LoadData is not checked; the loop reads LogDB.DBTable as left by
        ' this call.
        LogDB.LoadData(SQL, "Stats")

        Dim ActualRow As Integer = 0
        For i = 1 To 12
            ' Month names are abbreviated with format "MMM" in the current culture. GetSeriesSQL
            ' parses them back with ParseExact in that same culture, so both must use one format.
            m_AllValues.LabelList.Add(New DateTime(Now.Year, i, 1).ToString("MMM"))
            If (LogDB.DBTable.Rows.Count > 0) Then
                ' The same merge as in GenChartYears; it expects the month rows in ascending order
                ' and advances ActualRow only on a matching month number.
                If (ActualRow < LogDB.DBTable.Rows.Count AndAlso i = Format.ToNumericInt(LogDB.DBTable.Rows(ActualRow)("Monat"))) Then
                    m_AllValues.ValueList.Add(LogDB.DBTable.Rows(ActualRow)("Anzahl"))
                    ActualRow += 1
                Else
                    m_AllValues.ValueList.Add(0)
                End If
            Else
                'add default value
                m_AllValues.ValueList.Add(0)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Histogram of dive depths in ten fixed bins. The column is treated as metres: it is converted
    ''' with Units.ToFeet for feet display, and GetSeriesSQL converts the bounds back with
    ''' Units.ToMeter.
    ''' </summary>
    Public Sub GenChartDepth()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        Dim SQL As String = "SELECT Depth "
        SQL &= "FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)

        LogDB.LoadData(SQL, "Stats")

        'define the labels
        If (UnitFeet) Then
            m_AllValues.LabelList.Add("0-30 ft")
            m_AllValues.LabelList.Add("31-60 ft")
            m_AllValues.LabelList.Add("61-90 ft")
            m_AllValues.LabelList.Add("91-120 ft")
            m_AllValues.LabelList.Add("121-150 ft")
            m_AllValues.LabelList.Add("151-200 ft")
            m_AllValues.LabelList.Add("201-250 ft")
            m_AllValues.LabelList.Add("251-300 ft")
            m_AllValues.LabelList.Add("301-330 ft")
            m_AllValues.LabelList.Add("> 330 ft")
        Else
            m_AllValues.LabelList.Add("0-10 m")
            m_AllValues.LabelList.Add("11-20 m")
            m_AllValues.LabelList.Add("21-30 m")
            m_AllValues.LabelList.Add("31-40 m")
            m_AllValues.LabelList.Add("41-50 m")
            m_AllValues.LabelList.Add("51-60 m")
            m_AllValues.LabelList.Add("61-75 m")
            m_AllValues.LabelList.Add("76-90 m")
            m_AllValues.LabelList.Add("91-100 m")
            m_AllValues.LabelList.Add("> 100 m")
        End If

        ' One zero per label, so ValueList and LabelList stay the same length.
        For i = 1 To 10
            'initialize the ValueList
            m_AllValues.ValueList.Add(0)
        Next

        'count the values
        For Each Row As DataRow In LogDB.DBTable.Rows
            ' Rows with a null depth are skipped and counted in no bin.
            If (Not Format.IsNull(Row("Depth"))) Then
                If (UnitFeet) Then
                    ' Bins cover the range above the lower bound up to and including the upper
                    ' bound; only the first bin also includes its lower bound 0. A negative depth
                    ' matches no bin. Example: 45.5 ft is above 30 and at most 60, so it lands in
                    ' index 1, labelled 31-60 ft.
                    If (Units.ToFeet(Row("Depth")) >= 0 And Units.ToFeet(Row("Depth")) <= 30) Then m_AllValues.ValueList(0) += 1.0F
                    If (Units.ToFeet(Row("Depth")) > 30 And Units.ToFeet(Row("Depth")) <= 60) Then m_AllValues.ValueList(1) += 1.0F
                    If (Units.ToFeet(Row("Depth")) > 60 And Units.ToFeet(Row("Depth")) <= 90) Then m_AllValues.ValueList(2) += 1.0F
                    If (Units.ToFeet(Row("Depth")) > 90 And Units.ToFeet(Row("Depth")) <= 120) Then m_AllValues.ValueList(3) += 1.0F
                    If (Units.ToFeet(Row("Depth")) > 120 And Units.ToFeet(Row("Depth")) <= 150) Then m_AllValues.ValueList(4) += 1.0F
                    If (Units.ToFeet(Row("Depth")) > 150 And Units.ToFeet(Row("Depth")) <= 200) Then m_AllValues.ValueList(5) += 1.0F
                    If (Units.ToFeet(Row("Depth")) > 200 And Units.ToFeet(Row("Depth")) <= 250) Then m_AllValues.ValueList(6) += 1.0F
                    If (Units.ToFeet(Row("Depth")) > 250 And Units.ToFeet(Row("Depth")) <= 300) Then m_AllValues.ValueList(7) += 1.0F
                    If (Units.ToFeet(Row("Depth")) > 300 And Units.ToFeet(Row("Depth")) <= 330) Then m_AllValues.ValueList(8) += 1.0F
                    If (Units.ToFeet(Row("Depth")) > 330) Then m_AllValues.ValueList(9) += 1.0F
                Else
                    ' The comparisons act on the raw field object through late binding. Example:
                    ' 10.4 m is above 10 and at most 20, so it lands in index 1, labelled 11-20 m,
                    ' even though the label starts at 11.
                    If (Row("Depth") >= 0 And Row("Depth") <= 10) Then m_AllValues.ValueList(0) += 1.0F
                    If (Row("Depth") > 10 And Row("Depth") <= 20) Then m_AllValues.ValueList(1) += 1.0F
                    If (Row("Depth") > 20 And Row("Depth") <= 30) Then m_AllValues.ValueList(2) += 1.0F
                    If (Row("Depth") > 30 And Row("Depth") <= 40) Then m_AllValues.ValueList(3) += 1.0F
                    If (Row("Depth") > 40 And Row("Depth") <= 50) Then m_AllValues.ValueList(4) += 1.0F
                    If (Row("Depth") > 50 And Row("Depth") <= 60) Then m_AllValues.ValueList(5) += 1.0F
                    If (Row("Depth") > 60 And Row("Depth") <= 75) Then m_AllValues.ValueList(6) += 1.0F
                    If (Row("Depth") > 75 And Row("Depth") <= 90) Then m_AllValues.ValueList(7) += 1.0F
                    If (Row("Depth") > 90 And Row("Depth") <= 100) Then m_AllValues.ValueList(8) += 1.0F
                    If (Row("Depth") > 100) Then m_AllValues.ValueList(9) += 1.0F
                End If
            End If
        Next


    End Sub

    ''' <summary>
    ''' Histogram of dive times in minutes across eleven fixed bins, built the same way as the depth
    ''' chart.
    ''' </summary>
    Public Sub GenChartDivetime()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        Dim SQL As String = "SELECT Divetime "
        SQL &= "FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)

        LogDB.LoadData(SQL, "Stats")


        'define the labels
        m_AllValues.LabelList.Add("< 20 min")
        ' GetSeriesSQL parses these labels back into BETWEEN bounds: "<" gives an open lower bound
        ' and ">" an open upper bound.
        m_AllValues.LabelList.Add("21-30 min")
        m_AllValues.LabelList.Add("31-40 min")
        m_AllValues.LabelList.Add("41-50 min")
        m_AllValues.LabelList.Add("51-60 min")
        m_AllValues.LabelList.Add("61-70 min")
        m_AllValues.LabelList.Add("71-80 min")
        m_AllValues.LabelList.Add("81-90 min")
        m_AllValues.LabelList.Add("91-120 min")
        m_AllValues.LabelList.Add("121-150 min")
        m_AllValues.LabelList.Add("> 150 min")

        ' Eleven zeros, one per label.
        For i = 1 To 11
            'initialize the ValueList
            m_AllValues.ValueList.Add(0)
        Next

        'count the values
        For Each Row As DataRow In LogDB.DBTable.Rows
            ' Null dive times are skipped.
            If (Not Format.IsNull(Row("Divetime"))) Then
                ' A dive time of exactly 20 counts in index 0; each later bin includes its upper
                ' bound, so 30 goes to index 1 and 30.5 to index 2.
                If (Row("Divetime") >= 0 And Row("Divetime") <= 20) Then m_AllValues.ValueList(0) += 1.0F
                If (Row("Divetime") > 20 And Row("Divetime") <= 30) Then m_AllValues.ValueList(1) += 1.0F
                If (Row("Divetime") > 30 And Row("Divetime") <= 40) Then m_AllValues.ValueList(2) += 1.0F
                If (Row("Divetime") > 40 And Row("Divetime") <= 50) Then m_AllValues.ValueList(3) += 1.0F
                If (Row("Divetime") > 50 And Row("Divetime") <= 60) Then m_AllValues.ValueList(4) += 1.0F
                If (Row("Divetime") > 60 And Row("Divetime") <= 70) Then m_AllValues.ValueList(5) += 1.0F
                If (Row("Divetime") > 70 And Row("Divetime") <= 80) Then m_AllValues.ValueList(6) += 1.0F
                If (Row("Divetime") > 80 And Row("Divetime") <= 90) Then m_AllValues.ValueList(7) += 1.0F
                If (Row("Divetime") > 90 And Row("Divetime") <= 120) Then m_AllValues.ValueList(8) += 1.0F
                If (Row("Divetime") > 120 And Row("Divetime") <= 150) Then m_AllValues.ValueList(9) += 1.0F
                If (Row("Divetime") > 150) Then m_AllValues.ValueList(10) += 1.0F
            End If
        Next

    End Sub

    ''' <summary>
    ''' Counts dive entry times in eight three-hour bins starting at midnight. The labels are built
    ''' from the same clock steps, so bar i covers i*3 to (i+1)*3 hours.
    ''' </summary>
    Public Sub GenChartEntrytime()

        Dim SQL As String
        Dim Row As DataRow
        ' Only the time part matters; the fixed date just gives the AddHours steps something to
        ' run on.
        Dim ActualTime As New DateTime(2000, 1, 1, 0, 0, 0)
        Dim i As Integer
        Dim tmpString As String

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        SQL = "SELECT Entrytime "
        SQL &= "FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)

        LogDB.LoadData(SQL, "Stats")

        'define the labels and initialize the ValueList
        For i = 1 To 8
            ' Values and labels are added in the same iteration, keeping both lists the same
            ' length.
            m_AllValues.ValueList.Add(0)
            ' Labels use the culture's short time format. GetSeriesSQL splits them at "-" and
            ' parses each side with TimeSpan.Parse, so the two formats must agree.
            tmpString = ActualTime.ToShortTimeString
            ' After eight steps the last label ends at 00:00, because 21:00 plus three hours wraps
            ' to midnight.
            ActualTime = ActualTime.AddHours(3)
            tmpString &= " - " & ActualTime.ToShortTimeString
            m_AllValues.LabelList.Add(tmpString)
        Next

        'count the values
        For Each Row In LogDB.DBTable.Rows
            ' Null entry times are skipped; CDate converts the field to a date so TimeOfDay can be
            ' read.
            If (Not Format.IsNull(Row("Entrytime"))) Then
                ' A time exactly on a boundary, such as 03:00, counts in the earlier bin; this
                ' matches the one-second shift that GetSeriesSQL adds to each start time.
                If (CDate(Row("Entrytime")).TimeOfDay >= TimeSpan.Parse("00:00") And CDate(Row("Entrytime")).TimeOfDay <= TimeSpan.Parse("03:00")) Then m_AllValues.ValueList(0) += 1.0!
                If (CDate(Row("Entrytime")).TimeOfDay > TimeSpan.Parse("03:00") And CDate(Row("Entrytime")).TimeOfDay <= TimeSpan.Parse("06:00")) Then m_AllValues.ValueList(1) += 1.0!
                If (CDate(Row("Entrytime")).TimeOfDay > TimeSpan.Parse("06:00") And CDate(Row("Entrytime")).TimeOfDay <= TimeSpan.Parse("09:00")) Then m_AllValues.ValueList(2) += 1.0!
                If (CDate(Row("Entrytime")).TimeOfDay > TimeSpan.Parse("09:00") And CDate(Row("Entrytime")).TimeOfDay <= TimeSpan.Parse("12:00")) Then m_AllValues.ValueList(3) += 1.0!
                If (CDate(Row("Entrytime")).TimeOfDay > TimeSpan.Parse("12:00") And CDate(Row("Entrytime")).TimeOfDay <= TimeSpan.Parse("15:00")) Then m_AllValues.ValueList(4) += 1.0!
                If (CDate(Row("Entrytime")).TimeOfDay > TimeSpan.Parse("15:00") And CDate(Row("Entrytime")).TimeOfDay <= TimeSpan.Parse("18:00")) Then m_AllValues.ValueList(5) += 1.0!
                If (CDate(Row("Entrytime")).TimeOfDay > TimeSpan.Parse("18:00") And CDate(Row("Entrytime")).TimeOfDay <= TimeSpan.Parse("21:00")) Then m_AllValues.ValueList(6) += 1.0!
                If (CDate(Row("Entrytime")).TimeOfDay > TimeSpan.Parse("21:00") Or CDate(Row("Entrytime")).TimeOfDay < TimeSpan.Parse("00:00")) Then m_AllValues.ValueList(7) += 1.0!
            End If
        Next

    End Sub

    ''' <summary>
    ''' Counts seven categories from three columns, so one dive appears in a water bar, an entry bar
    ''' and a deco bar. The query has no WhereSQL filter, so the counts span the whole Logbook.
    ''' </summary>
    <Obsolete("Replaced by GenChartWatertype, GenChartEntrytype and GenChartDeco")>
    Public Sub GenChartDivetype()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        ' Only these three columns are read, and no CombineWhere is appended.
        Dim SQL As String = "SELECT Water, Entry, Deco "
        SQL &= "FROM Logbook"

        LogDB.LoadData(SQL, "Stats")

        'define the labels
        m_AllValues.LabelList.Add(lngDLL.LoadText(11046%))
        ' Labels for indices 0 to 6, matching the seven checks below in order.
        m_AllValues.LabelList.Add(lngDLL.LoadText(11047%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(11064%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(11048%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(11049%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(11050%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(11051%))

        ' Seven zeros, one per label.
        For i = 1 To 7
            'initialize the ValueList
            m_AllValues.ValueList.Add(0)
        Next

        'count the values
        For Each Row As DataRow In LogDB.DBTable.Rows
            ' Water codes 1 to 3 and entry codes 1 to 2 map to fixed bars; any other code counts
            ' nowhere.
            If (Format.ToNumericInt(Row("Water")) = 1) Then m_AllValues.ValueList(0) += 1.0!
            If (Format.ToNumericInt(Row("Water")) = 2) Then m_AllValues.ValueList(1) += 1.0!
            If (Format.ToNumericInt(Row("Water")) = 3) Then m_AllValues.ValueList(2) += 1.0!
            If (Format.ToNumericInt(Row("Entry")) = 1) Then m_AllValues.ValueList(3) += 1.0!
            If (Format.ToNumericInt(Row("Entry")) = 2) Then m_AllValues.ValueList(4) += 1.0!
            ' The deco flag always lands in exactly one of the last two bars.
            If (Not Format.ToBoolean(Row("Deco"))) Then m_AllValues.ValueList(5) += 1.0!
            If (Format.ToBoolean(Row("Deco"))) Then m_AllValues.ValueList(6) += 1.0!
        Next

    End Sub

    ''' <summary>
    ''' Counts dives per user-defined dive type. The Divetype table supplies the bars in SortOrd
    ''' order, and bars that end at zero are removed.
    ''' </summary>
    Public Sub GenChartDivetypes()

        Dim i As Integer
        ' Holds the Divetype IDs in the same order as the labels, so index i in ValueList belongs
        ' to tmpIDs(i).
        Dim tmpIDs As New ArrayList()
        Dim tmpString() As String
        Dim SQL As String
        Dim Row As DataRow
        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        'load Typename, list it in LabelList and initialize ValueList
        SQL = "SELECT * FROM Divetype ORDER BY SortOrd"
        ' Loads the type table first. The second LoadData below replaces LogDB.DBTable, so labels
        ' and IDs must be captured in this loop.
        LogDB.LoadData(SQL, "Stats")
        ' Each type row adds a label, a zero counter and its ID, keeping the three lists aligned.
        For Each Row In LogDB.DBTable.Rows
            m_AllValues.LabelList.Add(Format.ToNormalString(Row("Typename")))
            m_AllValues.ValueList.Add(0!)
            tmpIDs.Add(Format.ToNumericInt(Row("ID")))
        Next

        'load Divetype, split it search for IDs and assign them into ValueList
        SQL = "SELECT Divetype FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)
        ' Logbook.Divetype holds a comma-separated list of type IDs for each dive.
        LogDB.LoadData(SQL, "Stats")
        For Each Row In LogDB.DBTable.Rows
            ' Example: "2,5" splits into "2" and "5", and the bars for IDs 2 and 5 each gain one.
            tmpString = Split(Format.ToNormalString(Row("Divetype")), ",")
            For i = 0 To m_AllValues.ValueList.Count - 1
                For j = 0 To UBound(tmpString)
                    ' Compares the text of each part with the text of the ID exactly, so a part
                    ' with surrounding spaces matches no ID.
                    If (tmpString(j) = tmpIDs(i).ToString) Then m_AllValues.ValueList(i) += 1.0!
                Next
            Next
        Next

        'Delete zero value line
        i = 0
        ' Walks the lists and removes the unused types. tmpIDs is no longer needed, so it is not
        ' trimmed.
        While (i < m_AllValues.ValueList.Count)
            ' Compares with zero as a Single counter, so only types no dive referenced are
            ' removed.
            If (m_AllValues.ValueList(i) = 0) Then
                m_AllValues.ValueList.RemoveAt(i)
                m_AllValues.LabelList.RemoveAt(i)
                ' Steps back after RemoveAt so that the element now shifted into index i is
                ' checked on the next pass.
                i -= 1
            End If
            i += 1
        End While

        ' If every type was removed, a single zero bar with an empty label keeps both lists
        ' non-empty.
        If (m_AllValues.ValueList.Count = 0) Then m_AllValues.ValueList.Add(0.0!)
        If (m_AllValues.LabelList.Count = 0) Then m_AllValues.LabelList.Add("")

    End Sub

    ''' <summary>
    ''' Counts dives by visibility code. Codes 1 to 3 go to the bar with the same index, and
    ''' everything else, including empty fields, goes to bar 0.
    ''' </summary>
    Public Sub GenChartVisibility()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        Dim SQL As String = "SELECT Visibility "
        SQL &= "FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)

        LogDB.LoadData(SQL, "Stats")

        'define the labels
        m_AllValues.LabelList.Add(lngDLL.LoadText(11092%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(18075%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(18076%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(18077%))

        For i = 1 To 4
            'initialize the ValueList
            m_AllValues.ValueList.Add(0)
        Next

        'count the values
        For Each Row As DataRow In LogDB.DBTable.Rows
            ' Bar index equals the stored code here, which GetSeriesSQL relies on when it builds
            ' "Visibility=" followed by the index.
            If (Format.ToNumericInt(Row("Visibility")) = 1) Then
                m_AllValues.ValueList(1) += 1.0!
            ElseIf (Format.ToNumericInt(Row("Visibility")) = 2) Then
                m_AllValues.ValueList(2) += 1.0!
            ElseIf (Format.ToNumericInt(Row("Visibility")) = 3) Then
                m_AllValues.ValueList(3) += 1.0!
            Else
                m_AllValues.ValueList(0) += 1.0!
            End If
        Next

    End Sub

    ''' <summary>
    ''' Counts dives by water code 1 to 4 in the bar of the same index, with every other value in
    ''' bar 0.
    ''' </summary>
    Public Sub GenChartWatertype()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        Dim SQL As String = "SELECT Water "
        SQL &= "FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)

        LogDB.LoadData(SQL, "Stats")

        'define the labels
        m_AllValues.LabelList.Add(lngDLL.LoadText(11092%)) 'Leer wird zu 0
        ' Indices 1 to 4 must stay in stored code order, because GetSeriesSQL turns the bar index
        ' directly into the code.
        m_AllValues.LabelList.Add(lngDLL.LoadText(11046%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(11047%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(11064%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(18319%))

        For i = 1 To 5
            'initialize the ValueList
            m_AllValues.ValueList.Add(0)
        Next

        'count the values
        For Each Row As DataRow In LogDB.DBTable.Rows
            ' Each row lands in exactly one bar, so the bar sum equals the number of rows.
            If (Format.ToNumericInt(Row("Water")) = 1) Then
                m_AllValues.ValueList(1) += 1.0!
            ElseIf (Format.ToNumericInt(Row("Water")) = 2) Then
                m_AllValues.ValueList(2) += 1.0!
            ElseIf (Format.ToNumericInt(Row("Water")) = 3) Then
                m_AllValues.ValueList(3) += 1.0!
            ElseIf (Format.ToNumericInt(Row("Water")) = 4) Then
                m_AllValues.ValueList(4) += 1.0!
            Else
                ' Catches nulls, zero, negatives and codes above 4.
                m_AllValues.ValueList(0) += 1.0!
            End If
        Next

    End Sub

    ''' <summary>
    ''' Counts dives by entry code 1 to 6 in the bar of the same index, with every other value in
    ''' bar 0; GetSeriesSQL uses the same index-equals-code rule.
    ''' </summary>
    Public Sub GenChartEntrytype()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        Dim SQL As String = "SELECT Entry "
        SQL &= "FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)

        LogDB.LoadData(SQL, "Stats")

        'define the labels
        m_AllValues.LabelList.Add(lngDLL.LoadText(11092%)) 'Leer wird zu 0
        m_AllValues.LabelList.Add(lngDLL.LoadText(11048%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(11049%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(18320%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(18321%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(18322%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(18323%))

        For i = 1 To 7
            'initialize the ValueList
            m_AllValues.ValueList.Add(0)
        Next

        'count the values
        For Each Row As DataRow In LogDB.DBTable.Rows
            ' The ElseIf chain puts each row in exactly one bar.
            If (Format.ToNumericInt(Row("Entry")) = 1) Then
                m_AllValues.ValueList(1) += 1.0!
            ElseIf (Format.ToNumericInt(Row("Entry")) = 2) Then
                m_AllValues.ValueList(2) += 1.0!
            ElseIf (Format.ToNumericInt(Row("Entry")) = 3) Then
                m_AllValues.ValueList(3) += 1.0!
            ElseIf (Format.ToNumericInt(Row("Entry")) = 4) Then
                m_AllValues.ValueList(4) += 1.0!
            ElseIf (Format.ToNumericInt(Row("Entry")) = 5) Then
                m_AllValues.ValueList(5) += 1.0!
            ElseIf (Format.ToNumericInt(Row("Entry")) = 6) Then
                m_AllValues.ValueList(6) += 1.0!
            Else
                m_AllValues.ValueList(0) += 1.0!
            End If
        Next

    End Sub

    ''' <summary>
    ''' Two bars: index 0 for dives whose Deco flag Format.ToBoolean reads as False, index 1 for
    ''' True. GetSeriesSQL uses the same split.
    ''' </summary>
    Public Sub GenChartDeco()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        Dim SQL As String = "SELECT Deco "
        SQL &= "FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)

        LogDB.LoadData(SQL, "Stats")

        'define the labels
        m_AllValues.LabelList.Add(lngDLL.LoadText(11050%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(11051%))

        'initialize the ValueList
        For i = 1 To 2
            m_AllValues.ValueList.Add(0)
        Next

        'count the values
        For Each Row As DataRow In LogDB.DBTable.Rows
            ' A null flag goes to the Else branch only if Format.ToBoolean returns False for it;
            ' GetSeriesSQL's index-0 filter explicitly includes nulls.
            If (Format.ToBoolean(Row("Deco"))) Then
                m_AllValues.ValueList(1) += 1.0!
            Else
                m_AllValues.ValueList(0) += 1.0!
            End If
        Next

    End Sub

    ''' <summary>
    ''' Same two-bar split as GenChartDeco, applied to the Rep flag: index 0 for False, index 1 for
    ''' True.
    ''' </summary>
    Public Sub GenChartRep()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        Dim SQL As String = "SELECT Rep "
        SQL &= "FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)

        LogDB.LoadData(SQL, "Stats")

        'define the labels
        m_AllValues.LabelList.Add(lngDLL.LoadText(18079%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(18078%))

        'initialize the ValueList
        For i = 1 To 2
            m_AllValues.ValueList.Add(0)
        Next

        'count the values
        For Each Row As DataRow In LogDB.DBTable.Rows
            ' Index 1 holds dives with Rep True, matching the "Rep=True" filter GetSeriesSQL
            ' builds for any index other than 0.
            If (Format.ToBoolean(Row("Rep"))) Then
                m_AllValues.ValueList(1) += 1.0!
            Else
                m_AllValues.ValueList(0) += 1.0!
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds two histogram series over the same six temperature bins, one for water and one for
    ''' air, and stores them in m_AllValuesList. m_AllValues stays empty.
    ''' </summary>
    Public Sub GenChartTemperature()

        Dim SQL As String
        Dim Row As DataRow
        Dim i As Integer
        Dim tmp1 As New ChartValues
        Dim tmp2 As New ChartValues

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        SQL = "SELECT Watertemp, Airtemp "
        SQL &= "FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)

        LogDB.LoadData(SQL, "Stats")

        'define the labels
        If (UnitFahrenh) Then
            ' The label texts are parsed by GetSeriesSQL, which converts Fahrenheit bounds back to
            ' Celsius, so the columns are treated as Celsius.
            tmp1.LabelList.Add("< 32 °F")
            tmp1.LabelList.Add("32-50 °F")
            tmp1.LabelList.Add("51-60 °F")
            tmp1.LabelList.Add("61-70 °F")
            tmp1.LabelList.Add("71-80 °F")
            tmp1.LabelList.Add("> 80 °F")
        Else
            tmp1.LabelList.Add("< 0 °C")
            tmp1.LabelList.Add("1-10 °C")
            tmp1.LabelList.Add("11-15 °C")
            tmp1.LabelList.Add("16-21 °C")
            tmp1.LabelList.Add("22-27 °C")
            tmp1.LabelList.Add("> 27 °C")
        End If

        ' Copies the label entries, so the air series has its own list with the same texts.
        tmp2.LabelList.AddRange(tmp1.LabelList)

        'initialize the ValueList
        For i = 1 To 6
            ' Six zeros per series, one per label.
            tmp1.ValueList.Add(0.0!)
            tmp2.ValueList.Add(0.0!)
        Next

        'count the values
        For Each Row In LogDB.DBTable.Rows

            'air and water temperature
            If (UnitFahrenh) Then
                'in Fahrenheit

                'water temperature
                If (IsNumeric(Row("Watertemp"))) Then
                    ' IsNumeric skips nulls and text. The first bin includes 32 °F itself, and
                    ' each later bin includes its upper bound.
                    If (Units.ToFahrenheit(Row("Watertemp")) <= 32) Then tmp1.ValueList(0) += 1.0!
                    If (Units.ToFahrenheit(Row("Watertemp")) > 32 And Units.ToFahrenheit(Row("Watertemp")) <= 50) Then tmp1.ValueList(1) += 1.0!
                    If (Units.ToFahrenheit(Row("Watertemp")) > 50 And Units.ToFahrenheit(Row("Watertemp")) <= 60) Then tmp1.ValueList(2) += 1.0!
                    If (Units.ToFahrenheit(Row("Watertemp")) > 60 And Units.ToFahrenheit(Row("Watertemp")) <= 70) Then tmp1.ValueList(3) += 1.0!
                    If (Units.ToFahrenheit(Row("Watertemp")) > 70 And Units.ToFahrenheit(Row("Watertemp")) <= 80) Then tmp1.ValueList(4) += 1.0!
                    If (Units.ToFahrenheit(Row("Watertemp")) > 80) Then tmp1.ValueList(5) += 1.0!
                End If

                'air temperature
                If (IsNumeric(Row("Airtemp"))) Then
                    If (Units.ToFahrenheit(Row("Airtemp")) <= 32) Then tmp2.ValueList(0) += 1.0!
                    If (Units.ToFahrenheit(Row("Airtemp")) > 32 And Units.ToFahrenheit(Row("Airtemp")) <= 50) Then tmp2.ValueList(1) += 1.0!
                    If (Units.ToFahrenheit(Row("Airtemp")) > 50 And Units.ToFahrenheit(Row("Airtemp")) <= 60) Then tmp2.ValueList(2) += 1.0!
                    If (Units.ToFahrenheit(Row("Airtemp")) > 60 And Units.ToFahrenheit(Row("Airtemp")) <= 70) Then tmp2.ValueList(3) += 1.0!
                    If (Units.ToFahrenheit(Row("Airtemp")) > 70 And Units.ToFahrenheit(Row("Airtemp")) <= 80) Then tmp2.ValueList(4) += 1.0!
                    If (Units.ToFahrenheit(Row("Airtemp")) > 80) Then tmp2.ValueList(5) += 1.0!
                End If
            Else
                'in Celsius

                'water temperature
                If (IsNumeric(Row("Watertemp"))) Then
                    ' Example: 21.5 °C is above 21 and at most 27, so it goes to index 4, labelled
                    ' 22-27 °C; exactly 0 °C lands in index 0.
                    If (Row("Watertemp") <= 0) Then tmp1.ValueList(0) += 1.0!
                    If (Row("Watertemp") > 0 And Row("Watertemp") <= 10) Then tmp1.ValueList(1) += 1.0!
                    If (Row("Watertemp") > 10 And Row("Watertemp") <= 15) Then tmp1.ValueList(2) += 1.0!
                    If (Row("Watertemp") > 15 And Row("Watertemp") <= 21) Then tmp1.ValueList(3) += 1.0!
                    If (Row("Watertemp") > 21 And Row("Watertemp") <= 27) Then tmp1.ValueList(4) += 1.0!
                    If (Row("Watertemp") > 27) Then tmp1.ValueList(5) += 1.0!
                End If

                'air temperature
                If (IsNumeric(Row("Airtemp"))) Then
                    If (Row("Airtemp") <= 0) Then tmp2.ValueList(0) += 1.0!
                    If (Row("Airtemp") > 0 And Row("Airtemp") <= 10) Then tmp2.ValueList(1) += 1.0!
                    If (Row("Airtemp") > 10 And Row("Airtemp") <= 15) Then tmp2.ValueList(2) += 1.0!
                    If (Row("Airtemp") > 15 And Row("Airtemp") <= 21) Then tmp2.ValueList(3) += 1.0!
                    If (Row("Airtemp") > 21 And Row("Airtemp") <= 27) Then tmp2.ValueList(4) += 1.0!
                    If (Row("Airtemp") > 27) Then tmp2.ValueList(5) += 1.0!
                End If
            End If
        Next

        'name the series and add it to the list
        tmp1.Title = lngDLL.LoadText(11060%)
        ' GetSeriesSQL compares its SeriesTitle argument with these same loaded texts to choose
        ' the Watertemp or Airtemp column, so the titles and that comparison must stay in step.
        tmp2.Title = lngDLL.LoadText(11061%)
        ' Water is added first, so it is series 0 and air is series 1 for AllValuesCount,
        ' GetValueRange and GetAllValues.
        m_AllValuesList.Add(tmp1)
        m_AllValuesList.Add(tmp2)

    End Sub

#Region "Diveprofile Charts"

    ''' <summary>
    ''' One point per dive, ordered by dive number, with the dive number as its label and the depth
    ''' as its value, in feet when UnitFeet is set.
    ''' </summary>
    Public Sub GenChartDivesDepth()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        ' MaxY comes from the whole filtered set, so a scrolled window keeps the same axis scale.
        Dim SQL As String = "SELECT Max(Depth) AS MaxValue FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)
        m_AllValues.MaxY = Format.ToNumericSng(LogDB.SQLScalar(SQL, -1))

        ' The maximum is converted like each value below, so axis and points share one unit.
        If (UnitFeet) Then
            m_AllValues.MaxY = Units.ToFeet(m_AllValues.MaxY)
        End If

        ' ORDER BY Number keeps the labels in dive-number order.
        SQL = "SELECT Number, Depth FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)
        SQL &= " ORDER BY Number"
        LogDB.LoadData(SQL, "Stats")

        For Each Row As DataRow In LogDB.DBTable.Rows
            m_AllValues.LabelList.Add(Row("Number").ToString)
            If (UnitFeet) Then
                m_AllValues.ValueList.Add(Units.ToFeet(Format.ToNumericSng(Row("Depth"))))
            Else
                m_AllValues.ValueList.Add(Format.ToNumericSng(Row("Depth")))
            End If
        Next

        ' An empty result leaves one zero point with an empty label, keeping both lists non-empty
        ' for the range getters.
        If (m_AllValues.ValueList.Count = 0) Then m_AllValues.ValueList.Add(0.0!)
        If (m_AllValues.LabelList.Count = 0) Then m_AllValues.LabelList.Add("")

    End Sub

    ''' <summary>
    ''' Same per-dive layout as GenChartDivesDepth, with dive time in minutes and no unit
    ''' conversion.
    ''' </summary>
    Public Sub GenChartDivesDivetime()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        ' MaxY is taken from the database over the filtered dives rather than from the list.
        Dim SQL As String = "SELECT Max(Divetime) AS MaxValue FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)
        m_AllValues.MaxY = Format.ToNumericSng(LogDB.SQLScalar(SQL, -1))

        SQL = "SELECT Number, Divetime FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)
        SQL &= " ORDER BY Number"
        LogDB.LoadData(SQL, "Stats")

        For Each Row As DataRow In LogDB.DBTable.Rows
            m_AllValues.LabelList.Add(Row("Number").ToString)
            m_AllValues.ValueList.Add(Format.ToNumericSng(Row("Divetime")))
        Next

        If (m_AllValues.ValueList.Count = 0) Then m_AllValues.ValueList.Add(0.0!)
        If (m_AllValues.LabelList.Count = 0) Then m_AllValues.LabelList.Add("")

    End Sub

    ''' <summary>
    ''' One point per dive showing the pressure used, start pressure minus end pressure, in PSI when
    ''' UnitPsi is set.
    ''' </summary>
    Public Sub GenChartDivesAirusage()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        Dim SQL As String = "SELECT Number, PresS, PresE FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)
        SQL &= " ORDER BY Number"
        LogDB.LoadData(SQL, "Stats")

        For Each Row As DataRow In LogDB.DBTable.Rows
            Dim PresdiffS As Single
            m_AllValues.LabelList.Add(Row("Number").ToString)
            ' Example: PresS 200 and PresE 50 give 150 before any unit conversion.
            PresdiffS = Format.ToNumericSng(Row("PresS")) - Format.ToNumericSng(Row("PresE"))
            ' A negative difference is clamped to 0, so a higher end pressure never gives a
            ' negative bar.
            If (PresdiffS < 0) Then PresdiffS = 0.0!
            'convert Unit if necessary
            If (UnitPsi) Then
                ' Values are converted before they are stored, so GetMaxValue below already works
                ' in the display unit.
                m_AllValues.ValueList.Add(Units.ToPSI(PresdiffS))
            Else
                m_AllValues.ValueList.Add(PresdiffS)
            End If
        Next

        If (m_AllValues.ValueList.Count = 0) Then m_AllValues.ValueList.Add(0.0!)
        If (m_AllValues.LabelList.Count = 0) Then m_AllValues.LabelList.Add("")

        ' MaxY is computed last, from the finished list, including the placeholder zero when there
        ' were no dives.
        m_AllValues.MaxY = m_AllValues.GetMaxValue

    End Sub

    ''' <summary>
    ''' One air consumption value per dive, computed by the SAC helpers and ordered by dive number.
    ''' </summary>
    Public Sub GenChartDivesSAC()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        ' Every column the single-tank helpers need is selected, because SAC.GetImperialSAC and
        ' SAC.GetMetricSAC receive the whole row.
        Dim SQL As String = "SELECT ID, Number, PresS, PresE, PresW, Tanksize, DblTank, SupplyType, ProfileInt, Profile, Divetime, DepthAvg "
        SQL &= "FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)
        SQL &= " ORDER BY Number"
        LogDB.LoadData(SQL, "Stats")

        For Each Row As DataRow In LogDB.DBTable.Rows
            Dim ActualSAC As Single
            m_AllValues.LabelList.Add(Row("Number").ToString)

            ' The dive ID, not the displayed Number, identifies the dive for the tank lookups.
            Dim dnr As Integer = Format.ToNumericInt(Row("ID"))
            ' Dives with more than one tank take the SAC.GetMultipleTankSAC path; the inner call
            ' gets the ID and Not UnitCuft, and its result goes to the outer overload.
            If (Dive.HasMultipleTanks(dnr)) Then
                'calculate with multiple Tanks
                ActualSAC = SAC.GetMultipleTankSAC(SAC.GetMultipleTankSAC(dnr, Not UnitCuft))
            Else
                'calculate the SAC for a single tank dive
                If (UnitCuft) Then
                    ' UnitCuft selects the imperial helper; otherwise the metric helper runs on
                    ' the same row.
                    ActualSAC = SAC.GetImperialSAC(Row)
                Else
                    ActualSAC = SAC.GetMetricSAC(Row)
                End If
            End If

            'add SAC to list
            m_AllValues.ValueList.Add(ActualSAC)
        Next

        If (m_AllValues.ValueList.Count = 0) Then m_AllValues.ValueList.Add(0.0!)
        If (m_AllValues.LabelList.Count = 0) Then m_AllValues.LabelList.Add("")

        ' MaxY is taken from the computed values, which are already in the chosen unit.
        m_AllValues.MaxY = m_AllValues.GetMaxValue

    End Sub

    ''' <summary>
    ''' Two per-dive series, water and air temperature, each with its own labels and its own MaxY
    ''' and MinY, stored in m_AllValuesList with water at index 0.
    ''' </summary>
    Public Sub GenChartDivesTemperature()

        Dim SQL As String
        Dim Row As DataRow
        Dim tmp1 As New ChartValues
        Dim tmp2 As New ChartValues

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        SQL = "SELECT Number, Watertemp, Airtemp "
        SQL &= "FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)
        SQL &= " ORDER BY Number"
        LogDB.LoadData(SQL, "Stats")

        ' Both series get a label and a value for every row, so their lengths always match.
        For Each Row In LogDB.DBTable.Rows
            tmp1.LabelList.Add(Row("Number").ToString)
            tmp2.LabelList.Add(Row("Number").ToString)

            ' Fields go through Format.ToNumericSng without a numeric check, so every dive yields
            ' a point in both series.
            If (UnitFahrenh) Then
                tmp1.ValueList.Add(Units.ToFahrenheit(Format.ToNumericSng(Row("Watertemp"))))
                tmp2.ValueList.Add(Units.ToFahrenheit(Format.ToNumericSng(Row("Airtemp"))))
            Else
                tmp1.ValueList.Add(Format.ToNumericSng(Row("Watertemp")))
                tmp2.ValueList.Add(Format.ToNumericSng(Row("Airtemp")))
            End If
        Next

        ' Each series is padded separately so both stay non-empty.
        If (tmp1.ValueList.Count = 0) Then tmp1.ValueList.Add(0.0!)
        If (tmp1.LabelList.Count = 0) Then tmp1.LabelList.Add("")
        If (tmp2.ValueList.Count = 0) Then tmp2.ValueList.Add(0.0!)
        If (tmp2.LabelList.Count = 0) Then tmp2.LabelList.Add("")

        tmp1.Title = lngDLL.LoadText(11060%)
        tmp2.Title = lngDLL.LoadText(11061%)
        ' MaxY and MinY come from each series' own values, so the air and water axes can differ.
        tmp1.MaxY = tmp1.GetMaxValue
        tmp2.MaxY = tmp2.GetMaxValue
        ' MinY is set here because temperatures can fall below zero; the other charts leave MinY
        ' untouched.
        tmp1.MinY = tmp1.GetMinValue
        tmp2.MinY = tmp2.GetMinValue

        ' Water is added first, matching GenChartTemperature's series order.
        m_AllValuesList.Add(tmp1)
        m_AllValuesList.Add(tmp2)

    End Sub

#End Region

#Region "Mainpage Charts"

    ''' <summary>
    ''' One bar per year and month that has dives, labelled like "MMM yy". Months without dives are
    ''' absent, unlike the zero-filled gaps in GenChartYears.
    ''' </summary>
    Public Sub GenChartMonthOverall()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        ' The query has no ORDER BY, so the bars follow the order in which the grouped rows come
        ' back.
        Dim SQL As String = "SELECT Year(Divedate) AS Jahr, Month(Divedate) AS Monat, Count(*) AS Anzahl FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)
        SQL &= " GROUP BY Year(Divedate), Month(Divedate)"
        LogDB.LoadData(SQL, "Stats")

        For Each Row As DataRow In LogDB.DBTable.Rows
            ' Groups with a null year or month come from dives without a date and are skipped.
            If (Not Row("Jahr") Is DBNull.Value AndAlso Not Row("Monat") Is DBNull.Value) Then
                ' Day 1 only serves to build a valid DateTime for formatting the label.
                m_AllValues.LabelList.Add(New DateTime(Format.ToNumericInt(Row("Jahr")), Format.ToNumericInt(Row("Monat")), 1).ToString("MMM yy"))
                m_AllValues.ValueList.Add(Row("Anzahl"))
            End If
        Next

        ' An empty result leaves one zero bar with an empty label.
        If (m_AllValues.ValueList.Count = 0) Then m_AllValues.ValueList.Add(0.0!)
        If (m_AllValues.LabelList.Count = 0) Then m_AllValues.LabelList.Add("")

        m_AllValues.MaxY = m_AllValues.GetMaxValue

    End Sub

#End Region

#Region "Primary statistics"

    ''' <summary>
    ''' Counts dives by supply code 1 to 5 in the bar of the same index, with every other value in
    ''' bar 0; GetSeriesSQL uses the same index-equals-code rule.
    ''' </summary>
    Public Sub GenChartSupplyType()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        Dim SQL As String = "SELECT SupplyType "
        SQL &= "FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)

        LogDB.LoadData(SQL, "Stats")

        'define the labels
        m_AllValues.LabelList.Add("OC")
        m_AllValues.LabelList.Add("SCR")
        m_AllValues.LabelList.Add("CCR")
        m_AllValues.LabelList.Add("PSCR")
        m_AllValues.LabelList.Add(lngDLL.LoadText(18324%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(18325%))

        For i = 1 To 6
            'initialize the ValueList
            m_AllValues.ValueList.Add(0)
        Next

        'count the values
        For Each Row As DataRow In LogDB.DBTable.Rows
            ' Each row lands in exactly one bar through the ElseIf chain.
            If (Format.ToNumericInt(Row("SupplyType")) = 1) Then
                m_AllValues.ValueList(1) += 1.0!
            ElseIf (Format.ToNumericInt(Row("SupplyType")) = 2) Then
                m_AllValues.ValueList(2) += 1.0!
            ElseIf (Format.ToNumericInt(Row("SupplyType")) = 3) Then
                m_AllValues.ValueList(3) += 1.0!
            ElseIf (Format.ToNumericInt(Row("SupplyType")) = 4) Then
                m_AllValues.ValueList(4) += 1.0!
            ElseIf (Format.ToNumericInt(Row("SupplyType")) = 5) Then
                m_AllValues.ValueList(5) += 1.0!
            Else
                m_AllValues.ValueList(0) += 1.0!
            End If
        Next

    End Sub

    ''' <summary>
    ''' Classifies each filtered dive by the gases in its tanks and counts it in one of three bars,
    ''' indices 0 to 2, which the flags below select.
    ''' </summary>
    Public Sub GenChartGas()

        m_AllValues = New ChartValues
        m_AllValuesList.Clear()

        ' Only IDs are needed here; the gases come from a separate lookup per dive.
        Dim SQL As String = "SELECT ID "
        SQL &= "FROM Logbook" & Converter.SQL.CombineWhere(m_WhereSQL)

        LogDB.LoadData(SQL, "Stats")

        'define the labels
        m_AllValues.LabelList.Add(lngDLL.LoadText(11114%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(11115%))
        m_AllValues.LabelList.Add(lngDLL.LoadText(11116%))

        For i = 1 To 3
            'initialize the ValueList
            m_AllValues.ValueList.Add(0)
        Next

        'count the values
        Dim tmpTank As Logbook.Tank
        Dim gasList As List(Of Logbook.Tank)
        Dim containsAir As Boolean
        Dim containsNitrox As Boolean
        Dim containsTrimix As Boolean
        For Each Row As DataRow In LogDB.DBTable.Rows

            ' Fetches the tank list for one dive through Logbook.Collections.GetGasList, one call
            ' per row.
            gasList = Logbook.Collections.GetGasList(CInt(Row("ID")))

            containsAir = False
            containsNitrox = False
            containsTrimix = False

            ' Sets a flag for each gas kind found; a tank counting as oxygen sets the same flag as
            ' nitrox.
            For Each tmpTank In gasList
                If (tmpTank.IsAir) Then containsAir = True
                If (tmpTank.IsNitrox OrElse tmpTank.IsOxygen) Then containsNitrox = True
                If (tmpTank.IsTrimix) Then containsTrimix = True
            Next

            ' Keeps only the highest-ranked gas: a trimix flag clears the other two, and a nitrox
            ' flag clears air. Example: air plus nitrox tanks count once, in bar 1.
            If (containsNitrox) Then containsAir = False
            If (containsTrimix) Then
                containsAir = False
                containsNitrox = False
            End If

            ' A dive whose tanks set no flag, including one with an empty list, counts in no bar,
            ' so the bar sum can be less than the number of dives.
            If (containsAir) Then
                m_AllValues.ValueList(0) += 1.0!
            ElseIf (containsNitrox) Then
                m_AllValues.ValueList(1) += 1.0!
            ElseIf (containsTrimix) Then
                m_AllValues.ValueList(2) += 1.0!
            End If
        Next

    End Sub

#End Region

    ''' <summary>
    ''' Slices m_AllValues with the stored ScrollPos and ScrollRange.
    ''' </summary>
    Public Function GetValueRange() As ChartValues
        Return GetValueRange(m_AllValues)
    End Function
    ''' <summary>
    ''' Stores the new window in the fields before slicing, so later calls without arguments reuse
    ''' it.
    ''' </summary>
    Public Function GetValueRange(ByVal pScrollPos As Integer, ByVal pScrollRange As Integer) As ChartValues
        m_ScrollPos = pScrollPos
        m_ScrollRange = pScrollRange
        Return GetValueRange(m_AllValues)
    End Function
    ''' <summary>
    ''' Series outside m_AllValuesList fall back to m_AllValues, as in AllValuesCount.
    ''' </summary>
    Public Function GetValueRange(ByVal Series As Integer) As ChartValues
        If (Series >= 0 And Series < m_AllValuesList.Count) Then
            Return GetValueRange(m_AllValuesList(Series))
        Else
            Return GetValueRange(m_AllValues)
        End If
    End Function
    Public Function GetValueRange(ByVal pScrollPos As Integer, ByVal pScrollRange As Integer, ByVal Series As Integer) As ChartValues
        m_ScrollPos = pScrollPos
        m_ScrollRange = pScrollRange
        Return GetValueRange(Series)
    End Function
    ''' <summary>
    ''' Returns a new ChartValues holding the clamped window of AllValues, with MaxY, MinY and Title
    ''' copied unchanged so the axis scale does not change while scrolling.
    ''' </summary>
    Public Function GetValueRange(ByVal AllValues As ChartValues) As ChartValues
        Dim tmpValues As New ChartValues
        Dim listSize As Integer = AllValues.ValueList.Count
        'checking the parameters
        Dim myScrollPos As Integer = m_ScrollPos
        ' Local copies are adjusted, so the stored window keeps its requested values.
        Dim myScrollRange As Integer = m_ScrollRange
        'adjust the ScrollPosition
        If (myScrollPos + m_ScrollRange > listSize) Then myScrollPos = listSize - m_ScrollRange
        ' Example: 4 entries with range 10 give position -6, raised here to 0; the range then
        ' drops to 4 and the whole list is returned. A negative ScrollRange reaches GetRange
        ' unchanged and makes it throw.
        If (myScrollPos < 0) Then myScrollPos = 0
        'adjust the ScrollRange
        If (myScrollRange > listSize) Then myScrollRange = listSize

        'add values to the return value
        tmpValues.ValueList.AddRange(AllValues.ValueList.GetRange(myScrollPos, myScrollRange))
        ' Labels are sliced with the same bounds as the values, which assumes both lists have
        ' equal length.
        tmpValues.LabelList.AddRange(AllValues.LabelList.GetRange(myScrollPos, myScrollRange))
        ' Copies the full-data scale rather than recomputing it from the window.
        tmpValues.MaxY = AllValues.MaxY
        tmpValues.MinY = AllValues.MinY
        tmpValues.Title = AllValues.Title

        'return values
        Return tmpValues
    End Function

    ''' <summary>
    ''' Applies the same window to every series in m_AllValuesList. For single-series charts the
    ''' list is empty, so the result is empty too.
    ''' </summary>
    Public Function GetValueRangeList() As List(Of ChartValues)
        Dim ReturnList As New List(Of ChartValues)
        For Each CV As ChartValues In m_AllValuesList
            ReturnList.Add(GetValueRange(CV))
        Next
        Return ReturnList
    End Function
    ''' <summary>
    ''' Stores the window first, as the other overloads with scroll arguments do.
    ''' </summary>
    Public Function GetValueRangeList(ByVal pScrollPos As Integer, ByVal pScrollRange As Integer) As List(Of ChartValues)
        m_ScrollPos = pScrollPos
        m_ScrollRange = pScrollRange
        Return GetValueRangeList()
    End Function

    ''' <summary>
    ''' Returns the stored object itself, unsliced; its lists are the ones this class keeps, so
    ''' changes to them change the chart data.
    ''' </summary>
    Public Function GetAllValues() As ChartValues
        Return m_AllValues
    End Function
    ''' <summary>
    ''' Same fallback rule as GetValueRange(Series).
    ''' </summary>
    Public Function GetAllValues(ByVal Series As Integer) As ChartValues
        If (Series >= 0 And Series < m_AllValuesList.Count) Then
            Return m_AllValuesList(Series)
        Else
            Return m_AllValues
        End If
    End Function

    ''' <summary>
    ''' Scrolling always starts at index 0.
    ''' </summary>
    Public Function GetScrollMin() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Returns the last valid index of the longest series, so scrolling reaches the end of every
    ''' series. Example: two series of 6 entries give 5.
    ''' </summary>
    Public Function GetScrollMax() As Integer
        If (m_AllValuesList.Count > 0) Then
            Dim tmpMax As Integer = 0
            For Each Series As ChartValues In m_AllValuesList
                If (Series.ValueList.Count > tmpMax) Then tmpMax = Series.ValueList.Count
            Next
            ' Only the list is consulted when it has series; m_AllValues is then ignored.
            Return tmpMax - 1
        End If
        ' For single-series charts, the last index of m_AllValues.
        Return m_AllValues.ValueList.Count - 1
    End Function

    'creates the SQL-Syntax for a series label
    Public Function GetSeriesSQL(ByVal SeriesLabel As String, ByVal SeriesTitle As String, ByVal ChartType As eChart) As String

        ' Turns a label shown on the chart back into a WHERE fragment that selects the dives
        ' counted in that bar, reusing the bounds written in the label text. It returns an empty
        ' string for chart types without a mapping.
        Dim myWhereSQL As String
        Dim depth1 As Double
        Dim depth2 As Double
        ' The bar index is looked up in m_AllValues only. For the temperature charts this gives
        ' -1, but those cases use SeriesTitle and the parsed bounds instead.
        Dim Series As Integer = m_AllValues.LabelList.IndexOf(SeriesLabel)

        'get labelvalues
        If (SeriesLabel.Contains("-")) Then
            ' Val reads the leading number of each side. Example: "31-60 ft" gives 31 and 60,
            ' because Val stops at the unit text.
            Dim tmpString() As String = SeriesLabel.Split("-")
            depth1 = Val(tmpString(0))
            depth2 = Val(tmpString(1))
            ' A lower bound ending in 1 stands for the open side of a bin, so it is pulled just
            ' above the previous bound. Example: 31 becomes 30.0000000001, giving BETWEEN
            ' 30.0000000001 AND 60 for the bin above 30 and up to 60.
            If (tmpString(0).EndsWith("1")) Then depth1 -= 0.9999999999 'e.g. 0-(9.9999 or 10.0)
        ElseIf (SeriesLabel.Contains(">")) Then
            ' For "> 100 m" the lower bound becomes 100 and the upper bound a large sentinel.
            depth1 = Val(SeriesLabel.TrimStart(">").ToCharArray)
            depth2 = 99999.0
        ElseIf (SeriesLabel.Contains("<")) Then
            ' For "< 20 min" the lower bound becomes a large negative sentinel and the upper bound
            ' 20.
            depth1 = -99999.0
            depth2 = Val(SeriesLabel.TrimStart("<").ToCharArray)
        End If

        Select Case ChartType
            Case eChart.ChartYears
                ' The year label is the plain year number from GenChartYears, so it can go
                ' straight into the SQL.
                myWhereSQL = "Year(Divedate)=" & SeriesLabel
            Case eChart.ChartMonth
                ' Parses the abbreviated month name in the current culture, matching the "MMM"
                ' labels from GenChartMonth.
                myWhereSQL = "Month(Divedate)=" & Date.ParseExact(SeriesLabel, "MMM", Nothing).Month
            Case eChart.ChartDepth
                If (UnitFeet) Then
                    ' Feet bounds are converted to metres, because the Depth column is compared in
                    ' metres.
                    myWhereSQL = String.Format("Depth BETWEEN {0} AND {1}", Format.CommaToPeriod(Units.ToMeter(depth1)), Format.CommaToPeriod(Units.ToMeter(depth2)))
                Else
                    myWhereSQL = String.Format("Depth BETWEEN {0} AND {1}", Format.CommaToPeriod(depth1), Format.CommaToPeriod(depth2))
                End If
            Case eChart.ChartDivetime
                ' Dive times reuse the bounds parsed into depth1 and depth2.
                myWhereSQL = String.Format("Divetime BETWEEN {0} AND {1}", Format.CommaToPeriod(depth1), Format.CommaToPeriod(depth2))
            Case eChart.ChartEntrytime
                Dim tmpString() As String = SeriesLabel.Split("-")
                ' Entry-time labels are split and parsed again as times; the numbers Val read
                ' above are not used here.
                Dim StartTime As TimeSpan = TimeSpan.Parse(tmpString(0))
                Dim EndTime As TimeSpan = TimeSpan.Parse(tmpString(1))
                ' Every start except midnight moves one second later. Example: 03:00 becomes
                ' 3.000277 hours, so an entry at 03:00, which SQL sees as 3.0, falls outside this
                ' bar, matching how GenChartEntrytime counts it in the earlier bar.
                If (StartTime.TotalHours <> 0) Then StartTime = StartTime.Add(TimeSpan.FromSeconds(1)) 'Start-Time 00:00 or any time after
                If (EndTime.TotalHours = 0) Then EndTime = New TimeSpan(23, 59, 59) 'End-Time 23:59:59
                ' The SQL expression drops seconds. Example: 23:59 is 23.9833, inside the last
                ' bar's range, which ends at 23:59:59.
                myWhereSQL = String.Format("Hour(Entrytime) + Minute(Entrytime) / 60 BETWEEN {0} AND {1}", Format.CommaToPeriod(StartTime.TotalHours), Format.CommaToPeriod(EndTime.TotalHours))
            Case eChart.ChartTemperature
                If (UnitFahrenh) Then
                    ' The title decides the column. Any other title gives an empty filter, and
                    ' Fahrenheit bounds are converted to Celsius first.
                    If (SeriesTitle = lngDLL.LoadText(11060%)) Then
                        myWhereSQL = String.Format("Watertemp BETWEEN {0} AND {1}", Format.CommaToPeriod(Units.ToCelsius(depth1)), Format.CommaToPeriod(Units.ToCelsius(depth2)))
                    ElseIf (SeriesTitle = lngDLL.LoadText(11061%)) Then
                        myWhereSQL = String.Format("Airtemp BETWEEN {0} AND {1}", Format.CommaToPeriod(Units.ToCelsius(depth1)), Format.CommaToPeriod(Units.ToCelsius(depth2)))
                    Else
                        myWhereSQL = ""
                    End If
                Else
                    If (SeriesTitle = lngDLL.LoadText(11060%)) Then
                        myWhereSQL = String.Format("Watertemp BETWEEN {0} AND {1}", Format.CommaToPeriod(depth1), Format.CommaToPeriod(depth2))
                    ElseIf (SeriesTitle = lngDLL.LoadText(11061%)) Then
                        myWhereSQL = String.Format("Airtemp BETWEEN {0} AND {1}", Format.CommaToPeriod(depth1), Format.CommaToPeriod(depth2))
                    Else
                        myWhereSQL = ""
                    End If
                End If
            Case eChart.ChartVisibility
                ' The bar index doubles as the stored code for 1 to 3. Index 0 selects null or
                ' non-positive codes, and a label that is not found gives Series -1.
                myWhereSQL = IIf(Series = 0, "Visibility <= 0 OR Visibility Is Null", "Visibility=" & Series)
            Case eChart.ChartWatertype
                myWhereSQL = IIf(Series = 0, "Water <= 0 OR Water Is Null", "Water=" & Series)
            Case eChart.ChartEntrytype
                myWhereSQL = IIf(Series = 0, "Entry <= 0 OR Entry Is Null", "Entry=" & Series)
            Case eChart.ChartDeco
                ' Index 0 selects False or null, and any other index selects True, mirroring
                ' GenChartDeco.
                myWhereSQL = IIf(Series = 0, "Deco = False OR Deco Is Null", "Deco=True")
            Case eChart.ChartRep
                myWhereSQL = IIf(Series = 0, "Rep = False OR Rep Is Null", "Rep=True")
            Case eChart.ChartSupplyType
                myWhereSQL = IIf(Series = 0, "SupplyType <= 0 OR SupplyType Is Null", "SupplyType=" & Series)
            ' Charts without a mapping, such as the dive-type, gas and per-dive charts, get an
            ' empty filter.
            Case Else
                myWhereSQL = ""
        End Select

        ' The fragment carries no WHERE keyword of its own.
        Return myWhereSQL

    End Function

End Class
End Namespace
