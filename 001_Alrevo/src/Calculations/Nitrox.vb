Namespace Alrevo.Calculations
Public Class Nitrox

    Private m_PO2 As Single
    Private m_FO2 As Single
    Private m_Depth As Single

    Private m_ResultMOD As Single
    Private m_ResultBestMix As Single
    Private m_ResultEAD As Single
    Private m_ResultPO2 As Single

    Property PO2 As Single
        Get
            Return m_PO2
        End Get
        Set(value As Single)
            m_PO2 = value
        End Set
    End Property

    Property FO2 As Single
        Get
            Return m_FO2
        End Get
        Set(value As Single)
            m_FO2 = value
        End Set
    End Property

    Property Depth As Single
        Get
            Return m_Depth
        End Get
        Set(value As Single)
            m_Depth = value
        End Set
    End Property

    ReadOnly Property ResultMOD As Single
        Get
            Return m_ResultMOD
        End Get
    End Property

    ReadOnly Property ResultBestMix As Single
        Get
            Return m_ResultBestMix
        End Get
    End Property

    ReadOnly Property ResultEAD As Single
        Get
            Return m_ResultEAD
        End Get
    End Property

    ReadOnly Property ResultPO2 As Single
        Get
            Return m_ResultPO2
        End Get
    End Property

    ''' <summary>
    ''' Results reset to -1 mean not computed; each is filled only when its two inputs are nonzero,
    ''' with FO2 in percent and 10 m per bar, e.g. PO2 1.4, FO2 32, depth 30 m give MOD 33.75, best
    ''' mix 35 %, EAD ≈ 24.4, PO2 1.28.
    ''' </summary>
    Public Sub Calculate()
        m_ResultMOD = -1
        m_ResultBestMix = -1
        m_ResultEAD = -1
        m_ResultPO2 = -1
        Dim LDepth As Single

        If Common.UnitFeet Then LDepth = Units.ToMeter(m_Depth) Else LDepth = m_Depth

        ' Calc the maximal depth PO2 is reached with the selected O2
        If (m_PO2 <> 0) And (m_FO2 <> 0) Then m_ResultMOD = ((m_PO2 / (m_FO2 / 100) - 1) * 10)

        ' Calc the best mix at the given depth
        If (m_PO2 <> 0) And (m_Depth <> 0) Then m_ResultBestMix = (m_PO2 / ((LDepth / 10) + 1)) * 100

        ' Calc equivalent air depth
        If (m_FO2 <> 0) And (m_Depth <> 0) Then m_ResultEAD = ((1 - (m_FO2 / 100)) * (LDepth + 10) / 0.79) - 10

        ' Calc PO2 at depth
        If (m_FO2 <> 0) And (m_Depth <> 0) Then m_ResultPO2 = (((LDepth + 10) / 10) * (m_FO2 / 100))

        ' Best mix and PO2 carry no length unit, so only MOD and EAD are converted back, under the
        ' conditions that produced them.
        If Common.UnitFeet Then
            If (m_PO2 <> 0) And (m_FO2 <> 0) Then m_ResultMOD = Units.ToFeet(m_ResultMOD)
            If (m_FO2 <> 0) And (m_Depth <> 0) Then m_ResultEAD = Units.ToFeet(m_ResultEAD)
        End If

    End Sub

    ''' <summary>
    ''' Same MOD formula as Calculate, but returns 0 rather than -1 when either input is not
    ''' positive.
    ''' </summary>
    Public Shared Function GetMOD(ppO2 As Double, O2 As Double) As Double

        If (ppO2 > 0 AndAlso O2 > 0) Then
            Dim Result As Double = ((ppO2 / (O2 / 100) - 1) * 10)
            If Common.UnitFeet Then Return Units.ToFeet(CSng(Result))
            Return Result
        End If
        Return 0

    End Function

    ''' <summary>
    ''' Depth enters the meter formula unconverted; only the result goes to feet in feet mode.
    ''' </summary>
    Public Shared Function GetEAD(Depth As Double, O2 As Double) As Double

        If (Depth > 0 AndAlso O2 > 0) Then
            Dim Result As Double = ((1 - (O2 / 100)) * (Depth + 10) / 0.79) - 10
            If Common.UnitFeet Then Return Units.ToFeet(CSng(Result))
            Return Result
        End If
        Return 0

    End Function

    Public Shared Function GetEND(Depth As Double, N2 As Double) As Double
        Return GetEND(Depth, N2, 0, False, True)
    End Function

    Public Shared Function GetEND(Depth As Double, N2 As Double, He As Double, OxygenIsNarcotic As Boolean) As Double
        Return GetEND(Depth, N2, He, OxygenIsNarcotic, True)
    End Function

    ''' <summary>
    ''' Q1 is water depth per atmosphere (10 or 10.3 m, 33 or 34 ft) and Bar/AtmosphericPressure is
    ''' 1, so 40 with N2 79 gives 10 × (0.79 × 5 / 0.79 − 1) = 40.
    ''' </summary>
    Public Shared Function GetEND(Depth As Double, N2 As Double, He As Double, OxygenIsNarcotic As Boolean, SaltWater As Boolean) As Double

        Dim Q1 As Double
        Dim Bar, AtmosphericPressure As Double

        'N = 10 x (mix % ÷ 79) x (D + 10) - 10 = EAD in metres
        'N = (79% ÷ 79) x (40m + 10 ) - 10 = 40m

        Bar = 1013.25       ' 1013.25 mbar = 1 atm at sea level
        AtmosphericPressure = 1013.25

        If Common.UnitFeet Then       'Feet
            Depth = Units.ToFeet(CSng(Depth))
            If SaltWater Then Q1 = 33 Else Q1 = 34
        Else
            If SaltWater Then Q1 = 10 Else Q1 = 10.3
        End If

        ' Narcotic oxygen counts every gas but helium and ignores N2; otherwise only N2 counts,
        ' scaled by air's 0.79, and He is ignored.
        If OxygenIsNarcotic Then
            GetEND = Q1 * (((1 - (He / 100)) * (Depth / Q1 + Bar / AtmosphericPressure)) - 1)
        Else
            GetEND = Q1 * ((((N2 / 100) * (Depth / Q1 + Bar / AtmosphericPressure)) / 0.79) - 1)
        End If

    End Function

End Class
End Namespace
