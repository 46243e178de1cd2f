' Describes a dive for decompression calculation and holds what that calculation produces.
' DivePlan carries the input: gas mixes as fractions, depth segments, deco segments and gradient
' factors. FromProfileBuilder fills a DivePlan from a ProfileBuilder by turning its tanks into gas
' mixes and each pair of adjacent profile points into a depth segment. DecoPlan is the result
' container: plan rows, per-step tissue records, running minimum and maximum ranges, and current
' TTS, NDL and stop values. Each Clear method puts its object back to the values set by its
' initializers or constructor.
Imports Alrevo.Logbook

Namespace Alrevo.Calculations.Deco

    Public Class DivePlan

        '---------------------------------------------------------------------------------
        '   New Types
        '---------------------------------------------------------------------------------
        Enum eSegType
            ''' <summary>
            ''' AscDesc segments are filled with StartDepth, EndDepth and Rate, and ConstDepth
            ''' segments with StartDepth and RunTime, so the other fields stay at zero.
            ''' </summary>
            AscDesc = 1
            ConstDepth = 2
        End Enum

        ''' <summary>
        ''' Fractions from 0 to 1. FromProfileBuilder takes N2 as the remainder, so the three add up
        ''' to 1.
        ''' </summary>
        Class GasMix
            Public Property O2 As Double
            Public Property He As Double
            Public Property N2 As Double
        End Class

        Class DepthSegment
            Public Property SegType As eSegType
            Public Property StartDepth As Double
            Public Property EndDepth As Double
            Public Property RunTime As Double
            Public Property Rate As Double
            ''' <summary>
            ''' This is a 1-based position in GasMixtures, not a tank ID.
            ''' </summary>
            Public Property GasNumber As Integer
            ''' <summary>
            ''' Stays 0 for open-circuit gas. Otherwise it holds the rebreather oxygen partial
            ''' pressure.
            ''' </summary>
            Public Property pO2 As Double
        End Class

        Class DecoSegment
            Public Property StartDepth As Double
            Public Property GasNumber As Integer
            Public Property AscRate As Double
            Public Property StepSize As Double
            Public Property pO2 As Double
        End Class
        '---------------------------------------------------------------------------------
        '   Standard Values
        '---------------------------------------------------------------------------------
        Public Const DefaultGFHigh As Double = 0.75
        ''' <summary>
        ''' Clear restores both factors to these defaults.
        ''' </summary>
        Public Const DefaultGFLow As Double = 0.3
        Public Property Description As String = ""
        Public Property OxygenDecoFactor As Double = 1
        Public Property GFHigh As Double = DefaultGFHigh
        Public Property GFLow As Double = DefaultGFLow
        '---------------------------------------------------------------------------------
        '   Public Data
        '---------------------------------------------------------------------------------
        Public Property GasMixtures As New List(Of GasMix)
        Public Property DepthSegments As New List(Of DepthSegment)
        Public Property DecoSegments As New List(Of DecoSegment)
        ''' <summary>
        ''' The type is DecoPlan.DecoSegment, the result record with tissue arrays, not
        ''' DivePlan.DecoSegment. It stays Nothing until something assigns it.
        ''' </summary>
        Public Property InitialDecoData As DecoPlan.DecoSegment = Nothing


        '---------------------------------------------------------------------------------
        '   Planning from Profile Builder
        '---------------------------------------------------------------------------------
        Public Property ProfileB As ProfileBuilder = New ProfileBuilder

        ''' <summary>
        ''' Resets to the same values the property initializers give a new plan. The two places must
        ''' be changed together.
        ''' </summary>
        Public Sub Clear()
            '--------------------------------------------------------
            '   Parameters
            '--------------------------------------------------------
            Description = ""
            OxygenDecoFactor = 1
            GFHigh = DefaultGFHigh
            GFLow = DefaultGFLow
            '--------------------------------------------------------
            '   Lists
            '--------------------------------------------------------
            GasMixtures.Clear()
            DepthSegments.Clear()
            DecoSegments.Clear()
            InitialDecoData = Nothing
            ProfileB.Clear()
        End Sub

        ''' <summary>
        ''' Builds a new plan from the builder's tank list and sampled points. It does not fill
        ''' DecoSegments or InitialDecoData, and it leaves OxygenDecoFactor and the gradient factors
        ''' at their defaults.
        ''' </summary>
        Public Shared Function FromProfileBuilder(ProfileB As ProfileBuilder) As DivePlan
            Dim NewPlan As New DivePlan
            Dim Dstart, Dend, Dur As Double
            Dim TnIndex, i As Integer
            Dim gasID As Integer
            Dim UsedTanks As New Dictionary(Of Integer, Integer)
            Dim pO2 As Double

            ' The plan keeps the builder it was given in place of its own default one.
            NewPlan.ProfileB = ProfileB

            'Builds GasMixtures
            For Each tn As Tank In ProfileB.TankList
                ' Tank values are percentages. For example, O2 32 and He 0 give 0.32, 0 and 0.68.
                NewPlan.GasMixtures.Add(New GasMix() With {
                                        .O2 = tn.O2 / 100,
                                        .He = tn.He / 100,
                                        .N2 = (100 - tn.O2 - tn.He) / 100
                    }
                )
                ' Maps tank ID to its 1-based position, which is Count just after the Add. With a
                ' duplicate ID, the mix is still added, but the ID keeps pointing at its first
                ' position.
                If UsedTanks.ContainsKey(tn.ID) = False Then
                    UsedTanks.Add(tn.ID, NewPlan.GasMixtures.Count)
                End If
            Next
            'Builds Depth Segments
            For i = 0 To ProfileB.ProfilePoints(1) - 2
                ' Each pass pairs point i with point i + 1, so the loop ends one short of the last
                ' index, ProfilePoints(1) - 1.
                Dstart = ProfileB.GetDepth(i, True)
                Dend = ProfileB.GetDepth(i + 1, True)
                gasID = ProfileB.GetTankID(i)
                ' An ID not found among the tanks falls back to gas number 1.
                If UsedTanks.ContainsKey(gasID) Then
                    TnIndex = UsedTanks(gasID)
                Else
                    TnIndex = 1
                End If
                'PPO2 of Rebreather tanks
                If ProfileB.TankList(TnIndex - 1).Rebreather Then
                    ' A rebreather tank takes the recorded PPO2 at point i. A value of 0 counts as
                    ' "none recorded", and the tank's setpoint is used instead.
                    pO2 = ProfileB.GetPPO2(i, 1)
                    If pO2 = 0 Then
                        pO2 = ProfileB.GetSetpoint(i)
                    End If
                Else
                    ' Open-circuit gas is marked with pO2 0.
                    pO2 = 0
                End If
                ' Equal depths make a constant-depth segment. Any change in depth makes an ascent
                ' or descent segment.
                If Dstart = Dend Then
                    ' This is the elapsed time at the end of point i + 1, divided by 60. For
                    ' example, Interval 30 and i = 3 give (90 + 30) / 60 = 2.
                    Dur = ((i * ProfileB.Interval) + ProfileB.Interval) / 60
                    NewPlan.DepthSegments.Add(New DivePlan.DepthSegment() _
                                              With {.SegType = DivePlan.eSegType.ConstDepth,
                            .StartDepth = Dstart,
                            .RunTime = Dur, .GasNumber = TnIndex, .pO2 = pO2})
                Else
                    ' Despite the variable's name, this is a rate: depth change per Interval / 60.
                    ' It is positive when descending. For example, 10 to 20 with Interval 30 gives
                    ' 10 / 0.5 = 20.
                    Dur = (Dend - Dstart) / (ProfileB.Interval / 60)
                    NewPlan.DepthSegments.Add(New DivePlan.DepthSegment() _
                                              With {.SegType = DivePlan.eSegType.AscDesc,
                            .StartDepth = Dstart, .EndDepth = Dend,
                            .Rate = Dur, .GasNumber = TnIndex, .pO2 = pO2})
                End If
            Next

            Return NewPlan
        End Function

    End Class

    '*****************************************************************************
    '   DecoPlan Holds all Deco-Calculation Data
    '   The calculation process fills up the properties of this object
    '*****************************************************************************
    Public Class DecoPlan

        '---------------------------------------------------------------------------------
        '   Summary data
        '---------------------------------------------------------------------------------
        Public Const MaxNDL As Integer = 99

        ''' <summary>
        ''' Starts as a fresh builder. Clear empties it together with the results.
        ''' </summary>
        Public Property ProfileB As ProfileBuilder
        '---------------------------------------------------------------------------------
        '   Text Plan
        '---------------------------------------------------------------------------------
        Public Property TextPlan As String = ""
        '---------------------------------------------------------------------------------
        '   Depth Profile Segments
        '---------------------------------------------------------------------------------
        Public Property PlanSegments As List(Of PlanSegment)
        ''' <summary>
        ''' One row of the calculated plan. StopDepth, StopTime and DecoRunTime are whole numbers,
        ''' while SegTime and RunTime keep fractions.
        ''' </summary>
        Public Class PlanSegment
            Public Property DecoStop As Boolean
            Public Property SegNumber As Integer
            Public Property SegTime As Double
            Public Property RunTime As Double
            Public Property GasNumber As Integer
            Public Property AscentTo As Integer
            Public Property AscRate As Double
            Public Property MValue As Double
            Public Property StopDepth As Integer
            Public Property StopTime As Integer
            Public Property DecoRunTime As Integer
            Public Property GradFactor As Double
        End Class

        '---------------------------------------------------------------------------------
        '   Deco Segments
        '---------------------------------------------------------------------------------
        Public Property DecoSegments As List(Of DecoSegment)
        ''' <summary>
        ''' Tissue state at one calculation step. pHe, pN2 and MValue are arrays, and the ceiling is
        ''' kept both unrounded and as a whole-number stop.
        ''' </summary>
        Public Class DecoSegment
            Public Property pHe As Double()
            Public Property pN2 As Double()
            Public Property MValue As Double()
            Public Property GradFactor As Double
            Public Property CeilingSmooth As Double
            Public Property CeilingStep As Integer
            Public Property OTU As Double
            Public Property CNS As Double
            Public Property TTS As Integer
        End Class

        ''' <summary>
        ''' Maxima start at 0 and minima at 999, so each value between those bounds narrows the
        ''' range.
        ''' </summary>
        Public Property pHeMax As Double
        Public Property pHeMin As Double
        Public Property pN2Max As Double
        Public Property pN2Min As Double
        Public Property MValueMax As Double
        Public Property MValueMin As Double
        Public Property CurrentTTS As Integer
        Public Property CurrentNDL As Integer
        Public Property CurrentStopTime As Integer
        Public Property CurrentStopDepth As Integer

        ''' <summary>
        ''' Sets the empty-result state that Clear later restores.
        ''' </summary>
        Public Sub New()
            '---------------------------------------------------------------------------------
            '   Text Plan
            '---------------------------------------------------------------------------------
            TextPlan = ""
            ProfileB = New ProfileBuilder
            PlanSegments = New List(Of PlanSegment)
            DecoSegments = New List(Of DecoSegment)
            pHeMax = 0
            pHeMin = 999
            pN2Max = 0
            pN2Min = 999
            MValueMax = 0
            MValueMin = 999
            CurrentTTS = 0
            ' NDL starts at the cap of 99 rather than 0.
            CurrentNDL = MaxNDL
            CurrentStopTime = 0
            CurrentStopDepth = 0
        End Sub

        ''' <summary>
        ''' Mirrors the constructor's values but empties the existing lists instead of creating new
        ''' ones. The two must stay in step.
        ''' </summary>
        Public Sub Clear()
            TextPlan = ""
            ProfileB.Clear()
            PlanSegments.Clear()
            DecoSegments.Clear()
            pHeMax = 0
            pHeMin = 999
            pN2Max = 0
            pN2Min = 999
            MValueMax = 0
            MValueMin = 999
            CurrentTTS = 0
            CurrentNDL = MaxNDL
            CurrentStopTime = 0
            CurrentStopDepth = 0
        End Sub
    End Class

End Namespace
