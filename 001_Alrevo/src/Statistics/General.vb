' Computes summary statistics over the dive logbook table, filtered by the SQL condition in
' WhereSQL, which is joined into every Logbook query. Most Get methods run one aggregate scalar
' query and return the result directly. Each matching At method first calls its Get counterpart
' for the extreme value. It then loads the rows whose rounded value matches into the shared
' LogDB.DBTable and reports the lowest-numbered dive. Air usage and SAC are instead computed row
' by row in GenerateAirUsage and GenerateSAC, which also handle dives with several tanks. Their
' results, and those of GenerateFirstLast, are cached in read-only properties that stay at zero
' until the matching Generate method has run.
Imports Alrevo.Logbook

Namespace Alrevo.Statistics
Public Class General
    ''' <summary>
    ''' Identifies the dive where an extreme value occurs, by its database ID and its logbook
    ''' Number; both stay zero when no dive matched.
    ''' </summary>
    Public Structure ValueAt
        Public ID As Integer
        Public Number As Integer
    End Structure

    ''' <summary>
    ''' Filter condition joined into every Logbook query of the class, including the Generate
    ''' methods; the cached properties only reflect a changed filter after the relevant Generate
    ''' method runs again.
    ''' </summary>
    Private m_WhereSQL As String = ""

    Public Property WhereSQL() As String
        Get
            Return m_WhereSQL
        End Get
        Set(ByVal value As String)
            m_WhereSQL = value
        End Set
    End Property

    ''' <summary>
    ''' The air usage fields below are written only by GenerateAirUsage; before it runs they hold
    ''' zero.
    ''' </summary>
    Private m_AirUsageMax As Single
    Public ReadOnly Property AirUsageMax() As Single
        Get
            Return m_AirUsageMax
        End Get
    End Property
    Private m_AirUsageMin As Single
    Public ReadOnly Property AirUsageMin() As Single
        Get
            Return m_AirUsageMin
        End Get
    End Property
    Private m_AirUsageAvg As Single
    Public ReadOnly Property AirUsageAvg() As Single
        Get
            Return m_AirUsageAvg
        End Get
    End Property
    Private m_AirUsageMaxAt As ValueAt
    Public ReadOnly Property AirUsageMaxAt() As ValueAt
        Get
            Return m_AirUsageMaxAt
        End Get
    End Property
    Private m_AirUsageMinAt As ValueAt
    Public ReadOnly Property AirUsageMinAt() As ValueAt
        Get
            Return m_AirUsageMinAt
        End Get
    End Property

    ''' <summary>
    ''' The SAC fields are written only by GenerateSAC, in whichever unit its Imperial flag selected
    ''' on the last run.
    ''' </summary>
    Private m_SACMax As Single
    Public ReadOnly Property SACMax() As Single
        Get
            Return m_SACMax
        End Get
    End Property
    Private m_SACMin As Single
    Public ReadOnly Property SACMin() As Single
        Get
            Return m_SACMin
        End Get
    End Property
    Private m_SACAvg As Single
    Public ReadOnly Property SACAvg() As Single
        Get
            Return m_SACAvg
        End Get
    End Property
    Private m_SACMaxAt As ValueAt
    Public ReadOnly Property SACMaxAt() As ValueAt
        Get
            Return m_SACMaxAt
        End Get
    End Property
    Private m_SACMinAt As ValueAt
    Public ReadOnly Property SACMinAt() As ValueAt
        Get
            Return m_SACMinAt
        End Get
    End Property

    ''' <summary>
    ''' Set by GenerateFirstLast from the lowest and highest Number in the filtered logbook.
    ''' </summary>
    Private m_FirstDive As Integer
    Public ReadOnly Property FirstDive() As Integer
        Get
            Return m_FirstDive
        End Get
    End Property
    Private m_LastDive As Integer
    Public ReadOnly Property LastDive() As Integer
        Get
            Return m_LastDive
        End Get
    End Property

    Public Function GetDiveCount() As Integer
        ' The one-argument CombineWhere result is appended directly after the table name, whereas
        ' the two-argument form used further down follows a literal WHERE and joins two
        ' conditions.
        Dim Command As String = "SELECT Count(ID) AS DiveCount FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        ' CInt converts the count directly here, while the other scalar queries go through the
        ' Converter.Format helpers.
        Return CInt(LogDB.SQLScalar(Command, -1))
    End Function

    Public Function GetFirstNumber() As Integer
        ' Lowest logbook Number among the filtered dives, not the earliest by date or by ID.
        Dim Command As String = "SELECT Min(Number) AS DiveNumber FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Return Converter.Format.ToNumericInt(LogDB.SQLScalar(Command, -1))
    End Function

    Public Function GetLastNumber() As Integer
        Dim Command As String = "SELECT Max(Number) AS DiveNumber FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Return Converter.Format.ToNumericInt(LogDB.SQLScalar(Command, -1))
    End Function

    Public Function GetDiveTimeOverall() As TimeSpan
        ' The summed Divetime is converted to an Integer by ToNumericInt before it becomes the
        ' minutes part of the TimeSpan, so any fractional minutes are dropped.
        Dim Command As String = "SELECT Sum(Divetime) AS DiveTimeAll FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Dim tmp As Integer = Converter.Format.ToNumericInt(LogDB.SQLScalar(Command, -1))
        ' DivetimeOffset from DBInfo is added to the logbook sum, and First() takes a single value
        ' from that table. Example: 1200 logged minutes plus an offset of 300 gives 1500 minutes,
        ' which TimeSpan normalises to 1 day 1 hour.
        Command = "SELECT First(DivetimeOffset) AS Offset FROM DBInfo"
        tmp += Converter.Format.ToNumericInt(LogDB.SQLScalar(Command, -1))
        Return New TimeSpan(0, tmp, 0)
    End Function
    Public Function GetDiveTimeOverall(ToDiveNumber As Integer) As TimeSpan
        ' Nothing for a TimeSpan is the zero span, so any exception swallowed below yields
        ' 00:00:00 instead of propagating.
        GetDiveTimeOverall = Nothing
        Try
            ' Limits the sum to dives numbered up to ToDiveNumber, combined with the shared
            ' filter; the DBInfo offset is still added in full, regardless of the cutoff.
            Dim Command As String = "SELECT Sum(Divetime) AS DiveTimeAll FROM Logbook WHERE " & Alrevo.Converter.SQL.CombineWhere("Number <= " & ToDiveNumber.ToString, m_WhereSQL)
            Dim tmp As Integer = Converter.Format.ToNumericInt(LogDB.SQLScalar(Command, -1))
            Command = "SELECT First(DivetimeOffset) AS Offset FROM DBInfo"
            tmp += Converter.Format.ToNumericInt(LogDB.SQLScalar(Command, -1))
            GetDiveTimeOverall = New TimeSpan(0, tmp, 0)
        Catch ex As Exception

        End Try
    End Function
    Public Function GetDiveTimeOverall(FromDiveNumber As Integer, ToDiveNumber As Integer) As TimeSpan
        GetDiveTimeOverall = Nothing
        Try
            ' BETWEEN includes both ends, so 10 and 20 take in dives 10 and 20 themselves; the
            ' offset is again added whole.
            Dim Command As String = "SELECT Sum(Divetime) AS DiveTimeAll FROM Logbook WHERE " & Alrevo.Converter.SQL.CombineWhere("Number BETWEEN " & FromDiveNumber.ToString & " AND " & ToDiveNumber.ToString, m_WhereSQL)
            Dim tmp As Integer = Converter.Format.ToNumericInt(LogDB.SQLScalar(Command, -1))
            Command = "SELECT First(DivetimeOffset) AS Offset FROM DBInfo"
            tmp += Converter.Format.ToNumericInt(LogDB.SQLScalar(Command, -1))
            GetDiveTimeOverall = New TimeSpan(0, tmp, 0)
        Catch ex As Exception

        End Try
    End Function

    Public Function GetDiveTimeMax() As TimeSpan
        Dim Command As String = "SELECT Max(Divetime) AS DiveTimeMax FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        ' Divetime is read as a Double and treated as minutes, so fractional minutes survive here,
        ' unlike the Integer sum in GetDiveTimeOverall.
        Return TimeSpan.FromMinutes(Converter.Format.ToNumericDbl(LogDB.SQLScalar(Command, -1)))
    End Function
    Public Function GetDiveTimeMaxAt() As ValueAt
        ' Runs GetDiveTimeMax first, then selects the dives whose Divetime rounds to the same two
        ' decimals. Replace turns a decimal comma into a point so the literal stays valid SQL
        ' under cultures that write "52,26". ORDER BY Number lets the lowest-numbered dive win a
        ' tie.
        Dim Command As String = "SELECT ID, Number FROM Logbook WHERE " & Alrevo.Converter.SQL.CombineWhere("Round(Divetime, 2)=" & Math.Round(GetDiveTimeMax.TotalMinutes, 2).ToString.Replace(",", "."), m_WhereSQL) & " ORDER BY Number"
        ' The rows are read back from the shared LogDB.DBTable rather than returned, so this call
        ' and the reads below have to stay adjacent.
        LogDB.LoadData(Command, "Statistics")

        ' Starts from the default ValueAt, so with no matching row both ID and Number stay zero.
        GetDiveTimeMaxAt = Nothing
        If Not (LogDB.DBTable.Rows.Count <= 0) Then
            ' Only the first, lowest-numbered row is used; ToNumericInt converts its ID and Number
            ' fields.
            GetDiveTimeMaxAt.ID = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("ID"))
            GetDiveTimeMaxAt.Number = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("Number"))
        End If
    End Function

    Public Function GetDiveTimeMin() As TimeSpan
        Dim Command As String = "SELECT Min(Divetime) AS DiveTimeMin FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Return TimeSpan.FromMinutes(Converter.Format.ToNumericDbl(LogDB.SQLScalar(Command, -1)))
    End Function
    Public Function GetDiveTimeMinAt() As ValueAt
        ' Same two-step lookup as GetDiveTimeMaxAt, driven by the minimum dive time.
        Dim Command As String = "SELECT ID, Number FROM Logbook WHERE " & Alrevo.Converter.SQL.CombineWhere("Round(Divetime, 2)=" & Math.Round(GetDiveTimeMin.TotalMinutes, 2).ToString.Replace(",", "."), m_WhereSQL) & " ORDER BY Number"
        LogDB.LoadData(Command, "Statistics")

        GetDiveTimeMinAt = Nothing
        If Not (LogDB.DBTable.Rows.Count <= 0) Then
            GetDiveTimeMinAt.ID = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("ID"))
            GetDiveTimeMinAt.Number = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("Number"))
        End If
    End Function

    Public Function GetDiveTimeAvg() As TimeSpan
        Dim Command As String = "SELECT Avg(Divetime) AS DiveTimeAvg FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Dim tmp As Single = Converter.Format.ToNumericSng(LogDB.SQLScalar(Command, -1))
        ' The average in minutes is turned into whole seconds: 45.5 minutes gives CInt(2730) =
        ' 2730 seconds, i.e. 45:30, and CInt rounds any sub-second remainder half to even.
        Return New TimeSpan(0, 0, CInt(tmp * 60))
    End Function

    Public Function GetDepthMax() As Single
        Dim Command As String = "SELECT Max(Depth) AS DepthMax FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Return Converter.Format.ToNumericSng(LogDB.SQLScalar(Command, -1))
    End Function
    Public Function GetDepthMaxAt() As ValueAt
        ' Depth is matched at one decimal: a maximum of 18.37 is rounded to 18.4, and every dive
        ' whose Round(Depth, 1) equals 18.4 qualifies, with the lowest Number taken.
        Dim Command As String = "SELECT ID, Number FROM Logbook WHERE " & Alrevo.Converter.SQL.CombineWhere("Round(Depth, 1)=" & Math.Round(GetDepthMax, 1).ToString.Replace(",", "."), m_WhereSQL) & " ORDER BY Number"
        LogDB.LoadData(Command, "Statistics")

        GetDepthMaxAt = Nothing
        If Not (LogDB.DBTable.Rows.Count <= 0) Then
            GetDepthMaxAt.ID = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("ID"))
            GetDepthMaxAt.Number = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("Number"))
        End If
    End Function

    Public Function GetDepthMin() As Single
        Dim Command As String = "SELECT Min(Depth) AS DepthMin FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Return Converter.Format.ToNumericSng(LogDB.SQLScalar(Command, -1))
    End Function
    Public Function GetDepthMinAt() As ValueAt
        ' Same rounding and tie rule as GetDepthMaxAt, applied to the minimum depth.
        Dim Command As String = "SELECT ID, Number FROM Logbook WHERE " & Alrevo.Converter.SQL.CombineWhere("Round(Depth, 1)=" & Math.Round(GetDepthMin, 1).ToString.Replace(",", "."), m_WhereSQL) & " ORDER BY Number"
        LogDB.LoadData(Command, "Statistics")

        GetDepthMinAt = Nothing
        If Not (LogDB.DBTable.Rows.Count <= 0) Then
            GetDepthMinAt.ID = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("ID"))
            GetDepthMinAt.Number = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("Number"))
        End If
    End Function

    Public Function GetDepthAvg() As Single
        Dim Command As String = "SELECT Avg(Depth) AS DepthAvg FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Return Converter.Format.ToNumericSng(LogDB.SQLScalar(Command, -1))
    End Function


    Public Function GetWaterTempMax() As Single
        ' Water temperature follows the same aggregate-then-locate pattern as depth, at one
        ' decimal.
        Dim Command As String = "SELECT Max(Watertemp) AS TempMax FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Return Converter.Format.ToNumericSng(LogDB.SQLScalar(Command, -1))
    End Function
    Public Function GetWaterTempMaxAt() As ValueAt
        ' Matches dives whose water temperature, rounded to one decimal, equals the rounded
        ' maximum.
        Dim Command As String = "SELECT ID, Number FROM Logbook WHERE " & Alrevo.Converter.SQL.CombineWhere("Round(Watertemp, 1)=" & Math.Round(GetWaterTempMax, 1).ToString.Replace(",", "."), m_WhereSQL) & " ORDER BY Number"
        LogDB.LoadData(Command, "Statistics")

        GetWaterTempMaxAt = Nothing
        If Not (LogDB.DBTable.Rows.Count <= 0) Then
            GetWaterTempMaxAt.ID = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("ID"))
            GetWaterTempMaxAt.Number = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("Number"))
        End If
    End Function

    Public Function GetWaterTempMin() As Single
        Dim Command As String = "SELECT Min(Watertemp) AS TempMin FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Return Converter.Format.ToNumericSng(LogDB.SQLScalar(Command, -1))
    End Function
    Public Function GetWaterTempMinAt() As ValueAt
        ' Matches dives whose water temperature, rounded to one decimal, equals the rounded
        ' minimum.
        Dim Command As String = "SELECT ID, Number FROM Logbook WHERE " & Alrevo.Converter.SQL.CombineWhere("Round(Watertemp, 1)=" & Math.Round(GetWaterTempMin, 1).ToString.Replace(",", "."), m_WhereSQL) & " ORDER BY Number"
        LogDB.LoadData(Command, "Statistics")

        GetWaterTempMinAt = Nothing
        If Not (LogDB.DBTable.Rows.Count <= 0) Then
            GetWaterTempMinAt.ID = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("ID"))
            GetWaterTempMinAt.Number = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("Number"))
        End If
    End Function

    Public Function GetWaterTempAvg() As Single
        Dim Command As String = "SELECT Avg(Watertemp) AS TempAvg FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Return Converter.Format.ToNumericSng(LogDB.SQLScalar(Command, -1))
    End Function


    Public Function GetAirTempMax() As Single
        Dim Command As String = "SELECT Max(Airtemp) AS TempMax FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Return Converter.Format.ToNumericSng(LogDB.SQLScalar(Command, -1))
    End Function
    Public Function GetAirTempMaxAt() As ValueAt
        ' Air temperature lookup with the same one-decimal rounding and lowest-Number tie rule.
        Dim Command As String = "SELECT ID, Number FROM Logbook WHERE " & Alrevo.Converter.SQL.CombineWhere("Round(Airtemp, 1)=" & Math.Round(GetAirTempMax, 1).ToString.Replace(",", "."), m_WhereSQL) & " ORDER BY Number"
        LogDB.LoadData(Command, "Statistics")

        GetAirTempMaxAt = Nothing
        If Not (LogDB.DBTable.Rows.Count <= 0) Then
            GetAirTempMaxAt.ID = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("ID"))
            GetAirTempMaxAt.Number = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("Number"))
        End If
    End Function

    Public Function GetAirTempMin() As Single
        Dim Command As String = "SELECT Min(Airtemp) AS TempMin FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Return Converter.Format.ToNumericSng(LogDB.SQLScalar(Command, -1))
    End Function
    Public Function GetAirTempMinAt() As ValueAt
        Dim Command As String = "SELECT ID, Number FROM Logbook WHERE " & Alrevo.Converter.SQL.CombineWhere("Round(Airtemp, 1)=" & Math.Round(GetAirTempMin, 1).ToString.Replace(",", "."), m_WhereSQL) & " ORDER BY Number"
        LogDB.LoadData(Command, "Statistics")

        GetAirTempMinAt = Nothing
        If Not (LogDB.DBTable.Rows.Count <= 0) Then
            GetAirTempMinAt.ID = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("ID"))
            GetAirTempMinAt.Number = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("Number"))
        End If
    End Function

    Public Function GetAirTempAvg() As Single
        Dim Command As String = "SELECT Avg(Airtemp) AS TempAvg FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Return Converter.Format.ToNumericSng(LogDB.SQLScalar(Command, -1))
    End Function


    Public Function GetAirUsageMax() As Single
        ' Air usage here is the row's PresS-PresE computed in SQL, ignoring any extra tanks,
        ' whereas GenerateAirUsage sums the drops per tank, so results can differ for multi-tank
        ' dives.
        Dim Command As String = "SELECT Max(PresS-PresE) AS AirUsageMax FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Return Converter.Format.ToNumericSng(LogDB.SQLScalar(Command, -1))
    End Function
    Public Function GetAirUsageMaxAt() As ValueAt
        ' The parentheses keep the whole subtraction inside Round, so dives qualify when their
        ' rounded pressure drop equals the rounded maximum.
        Dim Command As String = "SELECT ID, Number FROM Logbook WHERE " & Alrevo.Converter.SQL.CombineWhere("Round((PresS-PresE), 1)=" & Math.Round(GetAirUsageMax, 1).ToString.Replace(",", "."), m_WhereSQL) & " ORDER BY Number"
        LogDB.LoadData(Command, "Statistics")

        GetAirUsageMaxAt = Nothing
        If Not (LogDB.DBTable.Rows.Count <= 0) Then
            GetAirUsageMaxAt.ID = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("ID"))
            GetAirUsageMaxAt.Number = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("Number"))
        End If
    End Function

    Public Function GetAirUsageMin() As Single
        Dim Command As String = "SELECT Min(PresS-PresE) AS AirUsageMin FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Return Converter.Format.ToNumericSng(LogDB.SQLScalar(Command, -1))
    End Function
    Public Function GetAirUsageMinAt() As ValueAt
        Dim Command As String = "SELECT ID, Number FROM Logbook WHERE " & Alrevo.Converter.SQL.CombineWhere("Round((PresS-PresE), 1)=" & Math.Round(GetAirUsageMin, 1).ToString.Replace(",", "."), m_WhereSQL) & " ORDER BY Number"
        LogDB.LoadData(Command, "Statistics")

        GetAirUsageMinAt = Nothing
        If Not (LogDB.DBTable.Rows.Count <= 0) Then
            GetAirUsageMinAt.ID = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("ID"))
            GetAirUsageMinAt.Number = Converter.Format.ToNumericInt(LogDB.DBTable.Rows(0).Item("Number"))
        End If
    End Function

    Public Function GetAirUsageAvg() As Single
        ' Averages the raw difference over the filtered rows, including zero or negative drops,
        ' which GenerateAirUsage leaves out.
        Dim Command As String = "SELECT Avg(PresS-PresE) AS AirUsageAvg FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL)
        Return Converter.Format.ToNumericSng(LogDB.SQLScalar(Command, -1))
    End Function
    Public Sub GenerateAirUsage()
        ' Max starts at 0 and min at Single.MaxValue, so the first positive usage replaces both;
        ' the min sentinel is cleared after the loop.
        m_AirUsageMax = 0
        m_AirUsageMaxAt.ID = 0
        m_AirUsageMaxAt.Number = 0
        m_AirUsageMin = Single.MaxValue
        m_AirUsageMinAt.ID = 0
        m_AirUsageMinAt.Number = 0
        m_AirUsageAvg = 0

        ' ORDER BY Number, together with the strict comparisons below, means the earliest-numbered
        ' dive keeps a tied maximum or minimum.
        Dim Command As String = "SELECT ID, Number, PresS, PresE, SupplyType FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL) & " ORDER BY Number"
        LogDB.LoadData(Command, "Stats")

        Dim DiveRow As DataRow
        Dim AirUsage As Single
        Dim Count As Integer = 0
        For Each DiveRow In LogDB.DBTable.Rows
            'Get airusage
            Dim DiveID As Integer = Converter.Format.ToNumericInt(DiveRow.Item("ID"))
            AirUsage = 0
            ' For multi-tank dives the row's own PresS and PresE are not used; each tank returned
            ' by GetTankList contributes its own drop.
            If Dive.HasMultipleTanks(DiveID) Then
                'Obtavan with Twinset
                Dim TankList As List(Of Tank) = Collections.GetTankList(DiveID)
                For Each TNK As Tank In TankList
                    ' A tank counts only when both pressures are set and the start exceeds the
                    ' end, so missing or rising readings add nothing rather than subtracting.
                    If TNK.PresS IsNot Nothing AndAlso TNK.PresE IsNot Nothing AndAlso TNK.PresS > TNK.PresE Then
                        AirUsage += (TNK.PresS - TNK.PresE)
                    End If
                Next
            Else
                'Single Tank Obtavan
                Dim PresS As Double = Converter.Format.ToNumericDbl(DiveRow.Item("PresS"))
                Dim PresE As Double = Converter.Format.ToNumericDbl(DiveRow.Item("PresE"))
                ' With a single tank, a start pressure not above the end leaves AirUsage at 0,
                ' which excludes the dive from all three results.
                If PresS > PresE Then
                    AirUsage = PresS - PresE
                End If
            End If

            'Process airusage
            If AirUsage > 0 Then
                'Max
                If AirUsage > m_AirUsageMax Then
                    m_AirUsageMax = AirUsage
                    ' ID and Number come from the same row that set the new maximum, so the value
                    ' and its location stay paired.
                    m_AirUsageMaxAt.ID = Converter.Format.ToNumericInt(DiveRow.Item("ID"))
                    m_AirUsageMaxAt.Number = Converter.Format.ToNumericInt(DiveRow.Item("Number"))
                End If

                'Min
                If AirUsage < m_AirUsageMin Then
                    m_AirUsageMin = AirUsage
                    m_AirUsageMinAt.ID = Converter.Format.ToNumericInt(DiveRow.Item("ID"))
                    m_AirUsageMinAt.Number = Converter.Format.ToNumericInt(DiveRow.Item("Number"))
                End If

                'Avg
                m_AirUsageAvg += AirUsage
                Count += 1
            End If
        Next

        ' Example: usages 150, 0 and 170 give a maximum of 170 at the third dive and a minimum of
        ' 150 at the first. The sum of 320 is divided by Count 2, so the average is 160. If no
        ' dive used any air, the minimum falls back to 0 and the average stays 0.
        If m_AirUsageMin = Single.MaxValue Then m_AirUsageMin = 0
        ' Count includes only positive usages, so empty dives don't pull the average down, and the
        ' guard avoids dividing by zero.
        If Count > 0 Then m_AirUsageAvg /= Count
    End Sub

    Public Sub GenerateSAC(ByVal Imperial As Boolean)
        m_SACMax = 0
        m_SACMaxAt.ID = 0
        m_SACMaxAt.Number = 0
        ' Same sentinel scheme as GenerateAirUsage: a first positive SAC replaces both the max and
        ' the min.
        m_SACMin = Single.MaxValue
        m_SACMinAt.ID = 0
        m_SACMinAt.Number = 0
        m_SACAvg = 0

        ' The extra pressure, tank, profile, time and depth columns are selected because the whole
        ' DataRow is handed to the single-tank SAC calculations below.
        Dim Command As String = "SELECT ID, Number, PresS, PresE, PresW, Tanksize, DblTank, SupplyType, ProfileInt, Profile, Divetime, DepthAvg FROM Logbook" & Alrevo.Converter.SQL.CombineWhere(m_WhereSQL) & " ORDER BY Number"
        LogDB.LoadData(Command, "Stats")

        Dim DiveRow As DataRow
        Dim SAC As Single
        Dim Count As Integer = 0
        Dim DiveID As Integer
        For Each DiveRow In LogDB.DBTable.Rows
            'Get SAC
            DiveID = Converter.Format.ToNumericInt(DiveRow.Item("ID"))
            If Dive.HasMultipleTanks(DiveID) Then
                If Imperial Then
                    ' For multiple tanks the inner GetMultipleTankSAC call receives the opposite
                    ' of Imperial, and its result goes to the one-argument overload; CSng narrows
                    ' the final value to Single.
                    SAC = CSng(Calculations.SAC.GetMultipleTankSAC(Calculations.SAC.GetMultipleTankSAC(DiveID, False)))
                Else
                    SAC = CSng(Calculations.SAC.GetMultipleTankSAC(Calculations.SAC.GetMultipleTankSAC(DiveID, True)))
                End If
            Else
                If Imperial Then
                    ' Single-tank dives compute SAC from the loaded row, in imperial or metric
                    ' units as requested.
                    SAC = Calculations.SAC.GetImperialSAC(DiveRow)
                Else
                    SAC = Calculations.SAC.GetMetricSAC(DiveRow)
                End If
            End If

            'Process SAC
            If SAC > 0 Then
                'Max
                If SAC > m_SACMax Then
                    m_SACMax = SAC
                    ' As in GenerateAirUsage, the ID and Number are taken from the row that
                    ' produced the new extreme.
                    m_SACMaxAt.ID = Converter.Format.ToNumericInt(DiveRow.Item("ID"))
                    m_SACMaxAt.Number = Converter.Format.ToNumericInt(DiveRow.Item("Number"))
                End If

                'Min
                If SAC < m_SACMin Then
                    m_SACMin = SAC
                    m_SACMinAt.ID = Converter.Format.ToNumericInt(DiveRow.Item("ID"))
                    m_SACMinAt.Number = Converter.Format.ToNumericInt(DiveRow.Item("Number"))
                End If

                'Avg
                m_SACAvg += SAC
                ' Only a positive SAC is counted, so dives whose calculation yields 0 affect
                ' neither the max, the min nor the average.
                Count += 1
            End If
        Next

        ' If no dive gave a positive SAC, the min sentinel becomes 0 and the average stays 0;
        ' otherwise the sum is divided by the number of counted dives.
        If m_SACMin = Single.MaxValue Then m_SACMin = 0
        If Count > 0 Then m_SACAvg /= Count
    End Sub


    Public Sub GenerateFirstLast()
        ' Both queries honour WhereSQL, so FirstDive and LastDive describe the filtered set, not
        ' the whole logbook.
        m_FirstDive = GetFirstNumber()
        m_LastDive = GetLastNumber()
    End Sub
End Class
End Namespace
