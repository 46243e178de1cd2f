' Computes surface air consumption: the gas used per minute, normalised to surface pressure by
' dividing by the ambient factor AvgDepth/10 + 1. The result is in litres or cubic feet per
' minute, from raw numbers, Tank objects, logbook DataRows or a ProfileBuilder. Every overload
' ends in one of two formulas: pressure drop times tank litres, or pressure drop as a fraction of
' working pressure times tank cubic feet. The ID-based entry points call Common.LogDB.LoadData
' into the "SAC" table and read Common.LogDB.DBTable straight afterwards. GetMultipleTankSAC
' attributes profile samples to tanks, or pools the gas of tanks it cannot attribute, and the
' Dictionary overload then averages the per-tank results by time.
Imports Alrevo.Converter

Namespace Alrevo.Calculations
    Public Class SAC
        ''' <summary>
        ''' Selects the output unit; CuFtPerMin only changes the branch or scaling used, and the
        ''' inputs are still read as the overload expects.
        ''' </summary>
        Enum SACUnit
            LiterPerMin
            CuFtPerMin
        End Enum

        ''' <summary>
        ''' Profile samples shallower than this are left out of each tank's accumulated depth and
        ''' time in GetMultipleTankSAC; being Public Shared, a change affects every later call.
        ''' </summary>
        Public Shared DepthThreshold As Double = 0.5

        'Calculation of the Surface Air Consumption
        Public Shared Function GetSAC(PresS As Single, PresE As Single, Tanksize As Single, Divetime As Single, AvgDepth As Single, Unit As SACUnit) As Single
            ' The drop is start minus end, so swapped pressures give a negative result rather than
            ' an error.
            Return GetSAC(PresS - PresE, Tanksize, Divetime, AvgDepth, Unit)
        End Function

        Public Shared Function GetSAC(PresDiff As Single, Tanksize As Single, Divetime As Single, AvgDepth As Single, Unit As SACUnit) As Single
            Dim SAC As Single

            ' Example: 200 to 50 bar is a drop of 150; with a 12 L tank, 50 min and 20 m average
            ' depth this gives 150*12 / (50*(2+1)) = 1800/150 = 12 L/min. Zero time gives a Single
            ' division by zero, which yields Infinity or NaN rather than throwing.
            SAC = PresDiff * Tanksize / (Divetime * (AvgDepth / 10 + 1))

            'Werte in cuft/min umrechnen
            If Unit = SACUnit.CuFtPerMin Then
                ' Only the finished litre figure is scaled; the inputs are always taken as bar,
                ' litres, minutes and metres.
                SAC *= 0.035335689046
            End If
            Return SAC
        End Function

        Public Shared Function GetSAC(PresS As Single, PresE As Single, Tanksize As Single, ProfileB As Logbook.ProfileBuilder, Unit As SACUnit) As Single
            ' CalcValues runs on the builder on every call before DiveTimeSAC and AvgDepth(True)
            ' are read.
            ProfileB.CalcValues()
            Return GetSAC(PresS, PresE, Tanksize, ProfileB.DiveTimeSAC, ProfileB.AvgDepth(True), Unit)
        End Function

        Public Shared Function GetSAC(PresDiff As Single, Tanksize As Single, ProfileB As Logbook.ProfileBuilder, Unit As SACUnit) As Single
            ProfileB.CalcValues()
            Return GetSAC(PresDiff, Tanksize, ProfileB.DiveTimeSAC, ProfileB.AvgDepth(True), Unit)
        End Function

        Public Shared Function GetSAC(Tanksize As Single, ProfileB As Logbook.ProfileBuilder, Unit As SACUnit) As Single
            ProfileB.CalcValues()
            ' The pressure drop comes from the profile itself as MaxPress1 minus MinPress1 instead
            ' of logged start and end pressures.
            Return GetSAC(ProfileB.MaxPress1 - ProfileB.MinPress1, Tanksize, ProfileB.DiveTimeSAC, ProfileB.AvgDepth(True), Unit)
        End Function

        ''' <summary>
        ''' Imperial path: with a positive working pressure PresW, the drop is taken as a fraction
        ''' of PresW and multiplied by the tank's cubic-foot volume. With PresW &lt;= 0 the inputs
        ''' are converted and the metric formula is reused, scaled to cu ft/min.
        ''' </summary>
        Public Shared Function GetSAC(PresS As Single, PresE As Single, PresW As Single, TanksizeCuFt As Single, Divetime As Single, AvgDepth As Single, DepthInFeet As Boolean) As Single
            Dim SAC As Single

            If DepthInFeet Then
                ' Depth in feet is converted because the ambient factor below always divides by
                ' 10.
                AvgDepth = Units.ToMeter(AvgDepth)
            End If
            If PresW <= 0 Then
                PresS = Units.ToBar(PresS)
                PresE = Units.ToBar(PresE)
                TanksizeCuFt = Units.ToLiter(TanksizeCuFt)
                SAC = GetSAC(PresS, PresE, TanksizeCuFt, Divetime, AvgDepth, SACUnit.CuFtPerMin)
            Else
                ' Example: 3000 to 500 with PresW 3000 is 2500/3000 of an 80 cu ft tank, about
                ' 66.7 cu ft; over 40 min at 20 m this gives 66.7/(40*3), about 0.56 cu ft/min.
                SAC = (PresS - PresE) / PresW * TanksizeCuFt / (Divetime * (AvgDepth / 10 + 1))
            End If
            Return SAC
        End Function

        Public Shared Function GetSAC(PresDiff As Single, PresW As Single, TanksizeCuFt As Single, Divetime As Single, AvgDepth As Single, DepthInFeet As Boolean) As Single
            Dim SAC As Single

            If DepthInFeet Then
                AvgDepth = Units.ToMeter(AvgDepth)
            End If
            ' Unlike the overload above, there is no fallback for PresW <= 0, so a zero PresW
            ' divides by zero.
            SAC = PresDiff / PresW * TanksizeCuFt / (Divetime * (AvgDepth / 10 + 1))
            Return SAC
        End Function

        Public Shared Function GetSAC(PresS As Single, PresE As Single, PresW As Single, TanksizeCuFt As Single, ProfileB As Logbook.ProfileBuilder, Unit As SACUnit) As Single
            ProfileB.CalcValues()
            ' DepthInFeet is False, so the profile's average depth is used without conversion.
            Return GetSAC(PresS, PresE, PresW, TanksizeCuFt, ProfileB.DiveTimeSAC, ProfileB.AvgDepth(True), False)
        End Function

        Public Shared Function GetSAC(t As Logbook.Tank, Unit As SACUnit) As Single
            Dim SAC As Single = 0

            ' Returns 0 unless the start pressure is positive and above a non-negative end
            ' pressure, the tank size is positive, the average depth is positive and the dive
            ' time is positive.
            If Format.ToNumericSng(t.PresS) > 0 And Format.ToNumericSng(t.PresE) >= 0 And Format.ToNumericSng(t.PresS) > Format.ToNumericSng(t.PresE) And Format.ToNumericSng(t.Tanksize) > 0 And t.DepthAvg > 0 And Format.ToNumericSng(t.Divetime) > 0 Then
                If Unit = SACUnit.LiterPerMin Then
                    ' Metric request: logged pressures and the tank size as returned by
                    ' GetTanksize for DblTank.
                    SAC = GetSAC(Format.ToNumericSng(t.PresS), Format.ToNumericSng(t.PresE), Logbook.Tank.GetTanksize(Format.ToNumericSng(t.Tanksize), t.DblTank), Format.ToNumericSng(t.Divetime), Format.ToNumericSng(t.DepthAvg), Unit)
                ElseIf Format.ToNumericSng(t.PresW) > 0 Then
                    ' Cubic-foot request with a working pressure: the litre size is converted with
                    ' Units.ToCuFt at PresW, and the working-pressure formula is used.
                    SAC = GetSAC(Format.ToNumericSng(t.PresS), Format.ToNumericSng(t.PresE), t.PresW, Units.ToCuFt(Logbook.Tank.GetTanksize(Format.ToNumericSng(t.Tanksize), t.DblTank), Format.ToNumericSng(t.PresW)), Format.ToNumericSng(t.Divetime), Format.ToNumericSng(t.DepthAvg), False)
                Else
                    ' Cubic-foot request without a working pressure: the metric formula is used
                    ' and its litre result is scaled.
                    SAC = GetSAC(Format.ToNumericSng(t.PresS), Format.ToNumericSng(t.PresE), Logbook.Tank.GetTanksize(Format.ToNumericSng(t.Tanksize), t.DblTank), Format.ToNumericSng(t.Divetime), Format.ToNumericSng(t.DepthAvg), SACUnit.CuFtPerMin)
                End If
            End If
            Return SAC
        End Function

        Public Shared Function GetMetricSAC(DBRow As DataRow) As Single
            Dim SAC As Single = 0

            ' A row only qualifies for open-circuit supply with a positive drop and tank size.
            ' Because And is used rather than AndAlso, every conversion runs even after one test
            ' fails.
            If Format.ToNumericSng(DBRow("PresS")) > 0 And Format.ToNumericSng(DBRow("PresE")) >= 0 And Format.ToNumericSng(DBRow("PresS")) > Format.ToNumericSng(DBRow("PresE")) And Format.ToNumericSng(DBRow("Tanksize")) > 0 And Logbook.Tank.IsOC(CType(Format.ToNumericInt(DBRow("SupplyType")), Logbook.eSupplyType)) Then
                ' A stored profile with a positive ProfileInt takes precedence over the logged
                ' Divetime and DepthAvg columns.
                If Format.ToNormalString(DBRow("Profile")).Length > 0 And Format.ToNumericInt(DBRow("ProfileInt")) > 0 Then
                    Dim ProfileB As New Logbook.ProfileBuilder(Format.ToNumericInt(DBRow("ProfileInt")), Format.ToNormalString(DBRow("Profile")))
                    SAC = GetSAC(Format.ToNumericSng(DBRow("PresS")), Format.ToNumericSng(DBRow("PresE")), Logbook.Tank.GetTanksize(DBRow("Tanksize"), DBRow("DblTank")), ProfileB, SACUnit.LiterPerMin)
                ElseIf Format.ToNumericSng(DBRow("DepthAvg")) > 0 And Format.ToNumericInt(DBRow("Divetime")) > 0 Then
                    SAC = GetSAC(Format.ToNumericSng(DBRow("PresS")), Format.ToNumericSng(DBRow("PresE")), Logbook.Tank.GetTanksize(DBRow("Tanksize"), DBRow("DblTank")), Format.ToNumericSng(DBRow("Divetime")), Format.ToNumericSng(DBRow("DepthAvg")), SACUnit.LiterPerMin)
                End If
            End If

            Return SAC
        End Function

        Public Shared Function GetMetricSAC(DiveID As Integer) As Single
            ' The query names every column the DataRow overload reads, and DiveID is an Integer
            ' concatenated into the SQL.
            Common.LogDB.LoadData("SELECT ID, Divetime, PresS, PresE, PresW, Tanksize, DblTank, SupplyType, DepthAvg, ProfileInt, Profile FROM Logbook WHERE ID = " & DiveID.ToString, "SAC")
            ' When no row matches, the function reaches End Function without Return and yields the
            ' Single default, 0.
            If Common.LogDB.DBTable.Rows.Count > 0 Then
                Return GetMetricSAC(Common.LogDB.DBTable.Rows(0))
            End If
        End Function

        Public Shared Function GetImperialSAC(DBRow As DataRow) As Single
            Dim SAC As Single = 0

            If Format.ToNumericSng(DBRow("PresS")) > 0 And Format.ToNumericSng(DBRow("PresE")) >= 0 And Format.ToNumericSng(DBRow("PresS")) > Format.ToNumericSng(DBRow("PresE")) And Format.ToNumericSng(DBRow("Tanksize")) > 0 And Logbook.Tank.IsOC(CType(Format.ToNumericInt(DBRow("SupplyType")), Logbook.eSupplyType)) Then
                If Format.ToNormalString(DBRow("Profile")).Length > 0 And Format.ToNumericInt(DBRow("ProfileInt")) > 0 Then
                    Dim ProfileB As New Logbook.ProfileBuilder(Format.ToNumericInt(DBRow("ProfileInt")), Format.ToNormalString(DBRow("Profile")))

                    ' As in GetSAC(Tank), a positive PresW selects the working-pressure formula
                    ' with the volume in cu ft, and otherwise the metric result is scaled.
                    If Format.ToNumericSng(DBRow("PresW")) > 0 Then
                        SAC = GetSAC(Format.ToNumericSng(DBRow("PresS")), Format.ToNumericSng(DBRow("PresE")), Format.ToNumericSng(DBRow("PresW")), Units.ToCuFt(Logbook.Tank.GetTanksize(DBRow("Tanksize"), DBRow("DblTank")), Format.ToNumericSng(DBRow("PresW"))), ProfileB, SACUnit.CuFtPerMin)
                    Else
                        SAC = GetSAC(Format.ToNumericSng(DBRow("PresS")), Format.ToNumericSng(DBRow("PresE")), Logbook.Tank.GetTanksize(DBRow("Tanksize"), DBRow("DblTank")), ProfileB, SACUnit.CuFtPerMin)
                    End If
                ElseIf Format.ToNumericSng(DBRow("DepthAvg")) > 0 And Format.ToNumericInt(DBRow("Divetime")) > 0 Then
                    If Format.ToNumericSng(DBRow("PresW")) > 0 Then
                        SAC = GetSAC(Format.ToNumericSng(DBRow("PresS")), Format.ToNumericSng(DBRow("PresE")), Format.ToNumericSng(DBRow("PresW")), Units.ToCuFt(Logbook.Tank.GetTanksize(DBRow("Tanksize"), DBRow("DblTank")), Format.ToNumericSng(DBRow("PresW"))), Format.ToNumericSng(DBRow("Divetime")), Format.ToNumericSng(DBRow("DepthAvg")), False)
                    Else
                        SAC = GetSAC(Format.ToNumericSng(DBRow("PresS")), Format.ToNumericSng(DBRow("PresE")), Logbook.Tank.GetTanksize(DBRow("Tanksize"), DBRow("DblTank")), Format.ToNumericInt(DBRow("Divetime")), Format.ToNumericSng(DBRow("DepthAvg")), SACUnit.CuFtPerMin)
                    End If
                End If
            End If

            Return SAC
        End Function

        Public Shared Function GetImperialSAC(DiveID As Integer) As Single
            Common.LogDB.LoadData("SELECT ID, Divetime, PresS, PresE, PresW, Tanksize, DblTank, SupplyType, DepthAvg, ProfileInt, Profile FROM Logbook WHERE ID = " & DiveID.ToString, "SAC")
            If Common.LogDB.DBTable.Rows.Count > 0 Then
                Return GetImperialSAC(Common.LogDB.DBTable.Rows(0))
            End If
        End Function

        ''' <summary>
        ''' Returns the dive's tanks keyed by ID, with SAC set on each tank that gets a value, in
        ''' litres or cu ft per minute depending on Metric. When no Logbook row matches, the list is
        ''' returned empty.
        ''' </summary>
        Public Shared Function GetMultipleTankSAC(DiveID As Integer, Metric As Boolean) As Dictionary(Of Integer, Logbook.Tank)
            Dim TankList As New Dictionary(Of Integer, Logbook.Tank)
            Dim i As Integer, ID As Integer, ProfileB As Logbook.ProfileBuilder
            Dim DBRow As DataRow
            Dim t As Logbook.Tank, DepthCurrent As Double
            Dim Unit As SACUnit
            Dim Consumption As Double = 0
            Dim SingleTank As Boolean = False

            If Metric Then Unit = SACUnit.LiterPerMin Else Unit = SACUnit.CuFtPerMin
            Common.LogDB.LoadData("SELECT ProfileInt, Profile, Profile2 FROM Logbook WHERE ID = " & DiveID.ToString, "SAC")
            If Common.LogDB.DBTable.Rows.Count > 0 Then
                DBRow = Common.LogDB.DBTable.Rows(0)
                ' Only the first tank with a given ID is kept.
                For Each t In Logbook.Collections.GetTankList(DiveID)
                    If Not TankList.ContainsKey(t.ID) Then
                        TankList.Add(t.ID, t)
                    End If
                Next

                'Profil vorhanden
                If Format.ToNormalString(DBRow("Profile")) <> "" Then
                    ProfileB = New Logbook.ProfileBuilder(Format.ToNumericInt(DBRow("ProfileInt")), Format.ToNormalString(DBRow("Profile")), Format.ToNormalString(DBRow("Profile2")))
                    ProfileB.CalcProfilePoints()
                    ' Each profile sample is charged to the tank that GetTankID reports for it;
                    ' samples naming a tank not in the list are ignored.
                    For i = 0 To ProfileB.ProfilePoints(1) - 1
                        ID = ProfileB.GetTankID(i)
                        If TankList.ContainsKey(ID) Then
                            t = TankList(ID)
                            DepthCurrent = ProfileB.GetDepth(i, True)
                            ' Samples below DepthThreshold add neither depth nor time, so surface
                            ' intervals do not dilute the tank's average.
                            If DepthCurrent >= DepthThreshold Then
                                t.DepthAvg += DepthCurrent
                                t.Divetime += 1
                            End If

                        End If
                    Next

                    For Each kvp In TankList
                        t = kvp.Value
                        If t.Divetime > 0 AndAlso Not t.Rebreather Then
                            ' DepthAvg becomes the mean of the counted depths, and Divetime turns
                            ' from a sample count into count*Interval/60. For example, 300 samples
                            ' at Interval 10 give 50.
                            t.DepthAvg /= t.Divetime
                            t.Divetime = t.Divetime * ProfileB.Interval / 60
                            t.SAC = GetSAC(t, Unit)
                        ElseIf t.Tanksize.HasValue AndAlso t.Divetime = 0 AndAlso Not t.Rebreather AndAlso TankList.ContainsKey(0) AndAlso Not TankList(0).Rebreather Then
                            Consumption += Logbook.Tank.GetTanksize(t.Tanksize, t.DblTank) * t.GetConsumption
                            t.Divetime = TankList(0).Divetime
                            t.DepthAvg = TankList(0).DepthAvg
                            ' -1 marks the tank for the pooled value assigned below.
                            t.SAC = -1
                            SingleTank = True
                        End If

                    Next


                    ' SingleTank is only set when key 0 exists, so TankList(0) cannot fail here.
                    If SingleTank Then
                        If TankList(0).Tanksize.HasValue Then Consumption += Logbook.Tank.GetTanksize(TankList(0).Tanksize, TankList(0).DblTank) * TankList(0).GetConsumption
                        t = New Logbook.Tank()
                        t.Tanksize = 10
                        ' A synthetic 10 L tank emptied from Consumption/10 to 0 carries the
                        ' pooled volume. For example, 1200 L + 600 L gives PresS 180, since 180*10
                        ' = 1800. A zero pool fails GetSAC's guard and gives 0.
                        t.PresS = Consumption / 10
                        t.PresE = 0
                        t.Divetime = TankList(0).Divetime
                        t.DepthAvg = TankList(0).DepthAvg
                        Consumption = GetSAC(t, Unit)
                        TankList(0).SAC = Consumption

                        For Each kvp In TankList
                            If kvp.Value.SAC = -1 Then
                                kvp.Value.SAC = Consumption
                            End If
                        Next
                    End If

                    'Keine Profildaten
                Else
                    ' Without a profile, the dive's logged total time and average depth are
                    ' reloaded. This replaces the contents of Common.LogDB.DBTable, and DBRow is
                    ' re-read from it.
                    Common.LogDB.LoadData("SELECT Divetime, DepthAvg FROM Logbook WHERE ID = " & DiveID.ToString, "SAC")
                    DBRow = Common.LogDB.DBTable.Rows(0)
                    Dim TotalTime As Double = Format.ToNumericDbl(DBRow("Divetime"))
                    Dim AvgDepth As Double = Format.ToNumericDbl(DBRow("DepthAvg"))

                    For Each kvp In TankList
                        t = kvp.Value
                        ' Every open-circuit tank with a size adds its gas to one pool and takes
                        ' the whole dive's time and depth.
                        If t.Tanksize.HasValue AndAlso Not t.Rebreather Then
                            Consumption += Logbook.Tank.GetTanksize(t.Tanksize, t.DblTank) * t.GetConsumption
                            t.Divetime = TotalTime
                            t.DepthAvg = AvgDepth
                        End If
                    Next
                    t = New Logbook.Tank
                    t.Tanksize = 10
                    t.PresS = Consumption / 10
                    t.PresE = 0
                    t.Divetime = TotalTime
                    t.DepthAvg = AvgDepth
                    Consumption = GetSAC(t, Unit)
                    ' Every entry, rebreather or not, receives the same pooled SAC.
                    For Each kvp In TankList
                        kvp.Value.SAC = Consumption
                    Next
                End If

            End If

            Return TankList
        End Function

        ''' <summary>
        ''' Time-weighted mean of the tanks' SAC values. For example, tank A at 15 for 40 min and
        ''' tank B at 12 for 20 min give (600+240)/60 = 14.
        ''' </summary>
        Public Shared Function GetMultipleTankSAC(TankList As Dictionary(Of Integer, Logbook.Tank)) As Double
            Dim SAC As Double, TotalTime As Double = 0, Consumption As Double = 0

            For Each kvp In TankList
                If kvp.Value.Divetime > 0 AndAlso Not kvp.Value.Rebreather Then
                    Consumption += kvp.Value.SAC * kvp.Value.Divetime
                    TotalTime += kvp.Value.Divetime
                End If
            Next

            ' When no open-circuit tank has time, the result is 0 rather than a division by zero.
            If TotalTime > 0 Then
                SAC = Consumption / TotalTime
            Else
                SAC = 0
            End If
            Return SAC
        End Function

    End Class
End Namespace
