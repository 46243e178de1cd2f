Imports System.Threading

Namespace Alrevo.Calculations.Deco

    ''' <summary>
    ''' The decompression model: Bühlmann ZH-L16 with gradient factors. In Profile mode it follows
    ''' the dive plan's profile sample by sample and fills a DecoPlan with the tissue loads, the
    ''' ceiling, the next stop, the no-stop time and the time to surface at every sample, and with
    ''' the ascent schedule at the point of the dive that needs the longest ascent.
    ''' </summary>
    Public Class DecoCalc

        Public Enum eCalcMode
            Profile
        End Enum

        ''' <summary>The ZH-L16 coefficient set in use (A, B or C, in the order of frmDeco's list).</summary>
        Public Class ZHL16
            Public Enum eModel
                ZHL16A
                ZHL16B
                ZHL16C
            End Enum

            Public Property Model As eModel = eModel.ZHL16C

            Public Shared ReadOnly N2HalfTimes As Double() = {5.0, 8.0, 12.5, 18.5, 27.0, 38.3, 54.3, 77.0, 109.0, 146.0, 187.0, 239.0, 305.0, 390.0, 498.0, 635.0}
            Public Shared ReadOnly N2B As Double() = {0.5578, 0.6514, 0.7222, 0.7825, 0.8126, 0.8434, 0.8693, 0.891, 0.9092, 0.9222, 0.9319, 0.9403, 0.9477, 0.9544, 0.9602, 0.9653}
            Public Shared ReadOnly HeHalfTimes As Double() = {1.88, 3.02, 4.72, 6.99, 10.21, 14.48, 20.53, 29.11, 41.2, 55.19, 70.69, 90.34, 115.29, 147.42, 188.24, 240.03}
            Public Shared ReadOnly HeA As Double() = {1.6189, 1.383, 1.1919, 1.0458, 0.922, 0.8205, 0.7305, 0.6502, 0.595, 0.5545, 0.5333, 0.5189, 0.5181, 0.5176, 0.5172, 0.5119}
            Public Shared ReadOnly HeB As Double() = {0.477, 0.5747, 0.6527, 0.7223, 0.7582, 0.7957, 0.8279, 0.8553, 0.8757, 0.8903, 0.8997, 0.9073, 0.9122, 0.9171, 0.9217, 0.9267}
            Private Shared ReadOnly N2A As Double()() = {
                New Double() {1.1696, 1.0, 0.8618, 0.7562, 0.6667, 0.5933, 0.5282, 0.4701, 0.4187, 0.3798, 0.3497, 0.3223, 0.2971, 0.2737, 0.2523, 0.2327},
                New Double() {1.1696, 1.0, 0.8618, 0.7562, 0.6667, 0.56, 0.4947, 0.45, 0.4187, 0.3798, 0.3497, 0.3223, 0.285, 0.2737, 0.2523, 0.2327},
                New Double() {1.1696, 1.0, 0.8618, 0.7562, 0.62, 0.5043, 0.441, 0.4, 0.375, 0.35, 0.3295, 0.3065, 0.2835, 0.261, 0.248, 0.2327}}

            Public Function GetN2A(Compartment As Integer) As Double
                Return N2A(Model)(Compartment)
            End Function
        End Class

        Private Const SurfacePressure As Double = 1.01325
        Private Const WaterVapour As Double = 0.0627
        Private Const AscentRate As Double = 10 ' m/min
        Private Const StopStep As Integer = 3 ' m

        Public Event CalculationComplete()
        Public Event CalculationError(Message As String)

        Public Property CalcMode As eCalcMode = eCalcMode.Profile
        Public Property DivePlan As DivePlan
        Public Property DecoPlan As DecoPlan
        Public Property DecoModel As New ZHL16

        Private m_Cancel As CancellationTokenSource

        ''' <summary>
        ''' Calculates the DecoPlan on a worker thread; CalculationComplete or CalculationError is
        ''' raised on that thread. A cancelled run raises neither and leaves DecoPlan as it was.
        ''' </summary>
        Public Sub CalculateAsync()
            CancelCalculation()
            Dim Cancel As New CancellationTokenSource
            m_Cancel = Cancel
            Task.Run(Sub()
                         Try
                             Dim Result As DecoPlan = Calculate(DivePlan, Cancel.Token)
                             If Cancel.IsCancellationRequested Then Return
                             DecoPlan = Result
                             RaiseEvent CalculationComplete()
                         Catch ex As OperationCanceledException
                         Catch ex As Exception
                             RaiseEvent CalculationError(ex.Message)
                         End Try
                     End Sub)
        End Sub

        Public Sub CancelCalculation()
            If m_Cancel IsNot Nothing Then m_Cancel.Cancel()
        End Sub

        ''' <summary>The inert gas loads of the 16 compartments, in bar.</summary>
        Private Class Tissues
            Public N2(15) As Double
            Public He(15) As Double

            Public Function Copy() As Tissues
                Return New Tissues With {.N2 = CType(N2.Clone, Double()), .He = CType(He.Clone, Double())}
            End Function
        End Class

        ''' <summary>The breathed mix: fractions of N2 and He, or a rebreather's pO2 set point (0 for open circuit).</summary>
        Private Structure Breathing
            Public N2, He, O2, pO2 As Double

            Public Sub InertFractions(Ambient As Double, ByRef fN2 As Double, ByRef fHe As Double)
                If pO2 > 0 AndAlso N2 + He > 0 Then
                    ' The diluent's inert gases share what the set point leaves.
                    Dim Inert As Double = Math.Max(0, Ambient - pO2) / Ambient
                    fN2 = Inert * N2 / (N2 + He)
                    fHe = Inert * He / (N2 + He)
                Else
                    fN2 = N2
                    fHe = He
                End If
            End Sub

            Public Function PartialO2(Ambient As Double) As Double
                Return If(pO2 > 0, Math.Min(pO2, Ambient), O2 * Ambient)
            End Function
        End Structure

        Private Function Calculate(Plan As DivePlan, Cancel As CancellationToken) As DecoPlan
            If Plan Is Nothing Then Throw New InvalidOperationException("No dive plan.")
            ' The result's profile has tank and bookmark lists of its own: clearing it (frmDeco's
            ' computer data) leaves the plan's.
            Dim PB As New Logbook.ProfileBuilder With {.Interval = Plan.ProfileB.Interval}
            For n = 1 To 5
                PB(n) = Plan.ProfileB(n)
            Next
            PB.TankList.AddRange(Plan.ProfileB.TankList)
            PB.BookmarkList.AddRange(Plan.ProfileB.BookmarkList)
            PB.CalcValues()
            Dim Result As New DecoPlan With {.ProfileB = PB}
            Dim Minutes As Double = Plan.ProfileB.Interval / 60
            Dim T As New Tissues
            For c = 0 To 15
                T.N2(c) = (SurfacePressure - WaterVapour) * 0.7902
            Next
            Dim OTU, CNS As Double
            Dim WorstTTS As Integer = -1

            AddSegment(Result, T, 0, Plan.GFLow, OTU, CNS, 0)
            For Index = 0 To Plan.DepthSegments.Count - 1
                Cancel.ThrowIfCancellationRequested()
                Dim Segment As DivePlan.DepthSegment = Plan.DepthSegments(Index)
                Dim Gas As Breathing = GetGas(Plan, Segment)
                Dim StartDepth As Double = Segment.StartDepth
                Dim EndDepth As Double = If(Segment.SegType = DivePlan.eSegType.ConstDepth, Segment.StartDepth, Segment.EndDepth)
                Load(T, StartDepth, EndDepth, Minutes, Gas)
                Dim pO2 As Double = Gas.PartialO2(Ambient((StartDepth + EndDepth) / 2))
                OTU += GetOTU(pO2) * Minutes
                CNS += GetCNS(pO2) * Minutes

                ' The ascent from here, with the gradient factors of the plan.
                Dim Stops As New List(Of DecoPlan.PlanSegment)
                Dim TTS As Integer = GetAscent(T, EndDepth, Gas, Plan, Stops)
                Dim Point As Integer = Index + 1
                With Result.ProfileB
                    If Stops.Count > 0 Then
                        .SetStopDepth(Point, CInt(If(Common.UnitFeet, Units.ToFeet(Stops(0).StopDepth), Stops(0).StopDepth)))
                        .SetStopTime(Point, Stops(0).StopTime)
                        .SetDecoTime(Point, 0)
                    Else
                        .SetStopDepth(Point, 0)
                        .SetStopTime(Point, 0)
                        .SetDecoTime(Point, GetNoStopTime(T, EndDepth, Gas, Plan.GFHigh))
                    End If
                    .SetCNS(Point, CNS)
                    .SetOTU(Point, OTU)
                End With
                AddSegment(Result, T, EndDepth, Plan.GFLow, OTU, CNS, TTS)

                If TTS > WorstTTS AndAlso Stops.Count > 0 Then
                    WorstTTS = TTS
                    Result.PlanSegments = Stops
                End If
            Next

            Result.ProfileB.CalcValues()
            Return Result
        End Function

        Private Shared Function GetGas(Plan As DivePlan, Segment As DivePlan.DepthSegment) As Breathing
            If Segment.GasNumber < 1 OrElse Segment.GasNumber > Plan.GasMixtures.Count Then
                Return New Breathing With {.N2 = 0.79, .O2 = 0.21, .pO2 = Segment.pO2}
            End If
            Dim Mix As DivePlan.GasMix = Plan.GasMixtures(Segment.GasNumber - 1)
            Return New Breathing With {.N2 = Mix.N2, .He = Mix.He, .O2 = Mix.O2, .pO2 = Segment.pO2}
        End Function

        Private Shared Function Ambient(Depth As Double) As Double
            Return SurfacePressure + Depth / 10
        End Function

        ''' <summary>Schreiner's equation: the load after Minutes on a linear change from StartDepth to EndDepth.</summary>
        Private Shared Sub Load(T As Tissues, StartDepth As Double, EndDepth As Double, Minutes As Double, Gas As Breathing)
            If Minutes <= 0 Then Return
            Dim fN2, fHe As Double
            Gas.InertFractions(Ambient((StartDepth + EndDepth) / 2), fN2, fHe)
            Dim Start As Double = Ambient(StartDepth) - WaterVapour
            Dim Rate As Double = (EndDepth - StartDepth) / 10 / Minutes
            For c = 0 To 15
                T.N2(c) = Schreiner(T.N2(c), Start * fN2, Rate * fN2, ZHL16.N2HalfTimes(c), Minutes)
                T.He(c) = Schreiner(T.He(c), Start * fHe, Rate * fHe, ZHL16.HeHalfTimes(c), Minutes)
            Next
        End Sub

        Private Shared Function Schreiner(P0 As Double, Inspired As Double, Rate As Double, HalfTime As Double, Minutes As Double) As Double
            Dim k As Double = Math.Log(2) / HalfTime
            Return Inspired + Rate * (Minutes - 1 / k) - (Inspired - P0 - Rate / k) * Math.Exp(-k * Minutes)
        End Function

        ''' <summary>The shallowest depth (m) each compartment tolerates at gradient factor GF; 0 or less is the surface.</summary>
        Private Function Ceiling(T As Tissues, GF As Double) As Double
            Dim Deepest As Double = 0
            For c = 0 To 15
                Dim a As Double, b As Double
                Coefficients(T, c, a, b)
                Dim Load As Double = T.N2(c) + T.He(c)
                Dim Tolerated As Double = (Load - a * GF) / (GF / b + 1 - GF)
                Deepest = Math.Max(Deepest, (Tolerated - SurfacePressure) * 10)
            Next
            Return Deepest
        End Function

        Private Sub Coefficients(T As Tissues, c As Integer, ByRef a As Double, ByRef b As Double)
            Dim Load As Double = T.N2(c) + T.He(c)
            If Load <= 0 Then
                a = DecoModel.GetN2A(c) : b = ZHL16.N2B(c)
            Else
                a = (DecoModel.GetN2A(c) * T.N2(c) + ZHL16.HeA(c) * T.He(c)) / Load
                b = (ZHL16.N2B(c) * T.N2(c) + ZHL16.HeB(c) * T.He(c)) / Load
            End If
        End Sub

        ''' <summary>
        ''' The stops from Depth to the surface, each 3 m, with the gradient factor going from GFLow
        ''' at the first stop to GFHigh at the surface; returns the time to surface in minutes.
        ''' </summary>
        Private Function GetAscent(Start As Tissues, Depth As Double, Gas As Breathing, Plan As DivePlan, Stops As List(Of DecoPlan.PlanSegment)) As Integer
            Dim T As Tissues = Start.Copy
            Dim FirstStop As Integer = CInt(Math.Ceiling(Ceiling(T, Plan.GFLow) / StopStep)) * StopStep
            If FirstStop <= 0 Then Return CInt(Math.Ceiling(Depth / AscentRate))
            ' A ceiling below the diver (a fast ascent) puts the first stop at the next stop level up.
            If FirstStop > Depth Then FirstStop = Math.Max(StopStep, CInt(Math.Floor(Depth / StopStep)) * StopStep)
            Dim Time As Double = Math.Max(0, (Depth - FirstStop) / AscentRate)
            Load(T, Depth, FirstStop, Time, Gas)
            Dim StopDepth As Integer = FirstStop
            Dim Number As Integer = 0
            While StopDepth > 0
                Dim NextStop As Integer = StopDepth - StopStep
                Dim GF As Double = Plan.GFHigh + (Plan.GFLow - Plan.GFHigh) * NextStop / FirstStop
                Dim Minutes As Integer = 0
                While Ceiling(T, GF) > NextStop AndAlso Minutes < 999
                    Load(T, StopDepth, StopDepth, 1, Gas)
                    Minutes += 1
                End While
                If Minutes > 0 Then
                    Number += 1
                    Stops.Add(New DecoPlan.PlanSegment With {.DecoStop = True, .SegNumber = Number, .StopDepth = StopDepth, .StopTime = Minutes,
                              .SegTime = Minutes, .AscentTo = NextStop, .AscRate = AscentRate, .GradFactor = GF, .MValue = GF * 100})
                End If
                Load(T, StopDepth, NextStop, StopStep / AscentRate, Gas)
                Time += Minutes + StopStep / AscentRate
                StopDepth = NextStop
            End While
            Return CInt(Math.Ceiling(Time))
        End Function

        ''' <summary>The minutes that can still be spent at Depth before a stop is needed, at most MaxNDL.</summary>
        Private Function GetNoStopTime(Start As Tissues, Depth As Double, Gas As Breathing, GF As Double) As Integer
            Dim T As Tissues = Start.Copy
            For Minutes = 0 To DecoPlan.MaxNDL - 1
                If Ceiling(T, GF) > 0 Then Return Minutes
                Load(T, Depth, Depth, 1, Gas)
            Next
            Return DecoPlan.MaxNDL
        End Function

        ''' <summary>One entry a profile sample: loads (×10, msw), share of the M-value in %, ceiling and oxygen doses.</summary>
        Private Sub AddSegment(Result As DecoPlan, T As Tissues, Depth As Double, GF As Double, OTU As Double, CNS As Double, TTS As Integer)
            Dim Segment As New DecoPlan.DecoSegment With {.pN2 = New Double(16) {}, .pHe = New Double(16) {}, .MValue = New Double(16) {},
                                                          .OTU = OTU, .CNS = CNS, .TTS = TTS, .GradFactor = GF}
            Dim Pressure As Double = Ambient(Depth)
            For c = 0 To 15
                Dim a As Double, b As Double
                Coefficients(T, c, a, b)
                Segment.pN2(c + 1) = T.N2(c) * 10
                Segment.pHe(c + 1) = T.He(c) * 10
                Segment.MValue(c + 1) = (T.N2(c) + T.He(c)) / (a + Pressure / b) * 100
                Result.pN2Max = Math.Max(Result.pN2Max, Segment.pN2(c + 1))
                Result.pN2Min = Math.Min(Result.pN2Min, Segment.pN2(c + 1))
                Result.pHeMax = Math.Max(Result.pHeMax, Segment.pHe(c + 1))
                Result.pHeMin = Math.Min(Result.pHeMin, Segment.pHe(c + 1))
                Result.MValueMax = Math.Max(Result.MValueMax, Segment.MValue(c + 1))
                Result.MValueMin = Math.Min(Result.MValueMin, Segment.MValue(c + 1))
            Next
            Segment.CeilingSmooth = Math.Max(0, Ceiling(T, GF))
            Segment.CeilingStep = CInt(Math.Ceiling(Segment.CeilingSmooth / StopStep)) * StopStep
            Result.DecoSegments.Add(Segment)
        End Sub

        ''' <summary>Oxygen toxicity units a minute at a pO2 (bar).</summary>
        Private Shared Function GetOTU(pO2 As Double) As Double
            If pO2 <= 0.5 Then Return 0
            Return Math.Pow((pO2 - 0.5) / 0.5, 0.83)
        End Function

        ''' <summary>The share of the CNS oxygen limit a minute at a pO2 (bar), in %, from the NOAA single-dive limits.</summary>
        Private Shared Function GetCNS(pO2 As Double) As Double
            Dim Levels As Double() = {0.5, 0.6, 0.7, 0.8, 0.9, 1.0, 1.1, 1.2, 1.3, 1.4, 1.5, 1.6}
            Dim Limits As Double() = {Double.PositiveInfinity, 720, 570, 450, 360, 300, 240, 210, 180, 150, 120, 45}
            If pO2 <= 0.5 Then Return 0
            If pO2 >= 1.6 Then Return 100 / 45
            Dim i As Integer = Array.FindLastIndex(Levels, Function(l) l <= pO2)
            Dim Limit As Double = If(i = 0, Limits(1), Limits(i) + (Limits(i + 1) - Limits(i)) * (pO2 - Levels(i)) / 0.1)
            Return 100 / Limit
        End Function
    End Class
End Namespace
