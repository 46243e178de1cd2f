Imports System.Threading
Imports Alrevo.Calculations.Deco
Imports Alrevo.Logbook

' Job: the decompression plan of a dive profile (Calculations.Deco.DecoCalc on a DivePlan).
Public Class DecoTests

    ''' <summary>A dive of one-minute samples: down to Deep for DeepMinutes, then Shallow for ShallowMinutes, then up.</summary>
    Private Shared Function TwoLevelDive(Deep As Single, DeepMinutes As Integer, Shallow As Single, ShallowMinutes As Integer) As ProfileBuilder
        Dim PB As New ProfileBuilder With {.Interval = 60}
        PB.Append1(0)
        For i = 1 To DeepMinutes : PB.Append1(Deep) : Next
        For i = 1 To ShallowMinutes : PB.Append1(Shallow) : Next
        PB.Append1(0)
        ' One tank of 21 % oxygen gives the calculation a gas to work with.
        PB.TankList.Add(New Tank With {.O2 = 21})
        PB.CalcValues()
        Return PB
    End Function

    Private Shared Function Calculate(PB As ProfileBuilder, Optional GFHigh As Double = DivePlan.DefaultGFHigh) As DecoPlan
        ' Profile mode plans from the recorded samples, with GFHigh overridden per test.
        Dim Calc As New DecoCalc With {.CalcMode = DecoCalc.eCalcMode.Profile, .DivePlan = DivePlan.FromProfileBuilder(PB)}
        Calc.DivePlan.GFHigh = GFHigh
        ' CalculateAsync reports through events, so the handlers below set Done. Waiting at most
        ' 30 s makes a stuck run fail the assert instead of hanging the test.
        Dim Done As New ManualResetEventSlim
        Dim Failure As String = Nothing
        AddHandler Calc.CalculationComplete, Sub() Done.Set()
        AddHandler Calc.CalculationError, Sub(Message)
                                              Failure = Message
                                              Done.Set()
                                          End Sub
        Calc.CalculateAsync()
        Assert.True(Done.Wait(30000))
        Assert.Null(Failure)
        Return Calc.DecoPlan
    End Function

    <Fact>
    Public Sub TwoLevelsGiveStopsOnAProfileOfTheirOwn()
        Dim Dive As ProfileBuilder = TwoLevelDive(40, 25, 20, 10)
        Dim Plan As DecoPlan = Calculate(Dive)
        ' One segment is expected for each sample: 1 + 25 + 10 + 1 = 37.
        Assert.Equal(37, Plan.DecoSegments.Count)
        Assert.NotEmpty(Plan.PlanSegments)
        ' Every planned stop must sit on a 3 m step and last some time.
        Assert.All(Plan.PlanSegments, Sub(S) Assert.True(S.StopDepth Mod 3 = 0 AndAlso S.StopTime > 0))
        Assert.True(Plan.DecoSegments.Max(Function(S) S.TTS) > 4)
        ' At the end of the deep level the profile shows a stop.
        Assert.True(Plan.ProfileB.GetStopDepth(26) > 0)
        ' Clearing the result, as frmDeco's computer data does, leaves the dive's tanks.
        Plan.Clear()
        ' Clearing the plan must not empty the tank list of the profile it came from.
        Assert.Single(Dive.TankList)
    End Sub

    <Fact>
    Public Sub DeeperAndLongerNeedsMoreDecoAndAHigherGradientFactorLess()
        Dim Smaller As DecoPlan = Calculate(TwoLevelDive(30, 20, 15, 10))
        Dim Larger As DecoPlan = Calculate(TwoLevelDive(45, 30, 20, 10))
        Assert.True(Larger.DecoSegments.Max(Function(S) S.TTS) > Smaller.DecoSegments.Max(Function(S) S.TTS))
        Assert.True(Larger.PlanSegments.Sum(Function(S) S.StopTime) > Smaller.PlanSegments.Sum(Function(S) S.StopTime))
        ' GFHigh 0.95 allows more supersaturation near the surface, so the total stop time is
        ' expected to fall below the default's.
        Dim Loose As DecoPlan = Calculate(TwoLevelDive(45, 30, 20, 10), 0.95)
        Assert.True(Loose.PlanSegments.Sum(Function(S) S.StopTime) < Larger.PlanSegments.Sum(Function(S) S.StopTime))
    End Sub

    <Fact>
    Public Sub AShallowDiveHasNoStopAndANoStopTime()
        ' At 12 m for 20 minutes no stop is needed. Index 20 is the last 12 m sample, where a
        ' no-stop time remains and the stop depth is 0.
        Dim Plan As DecoPlan = Calculate(TwoLevelDive(12, 20, 6, 10))
        Assert.Empty(Plan.PlanSegments)
        Assert.True(Plan.ProfileB.GetDecoTime(20) > 0)
        Assert.Equal(0, Plan.ProfileB.GetStopDepth(20))
    End Sub
End Class
