Imports Alrevo.Calculations

' Jobs: SAC, Nitrox, unit conversion, interpolation and geo distance (Alrevo.Calculations).
Public Class CalculationTests

    <Fact>
    Public Sub SacScalesTheGasUsedToSurfacePressure()
        ' 150 bar from a 12 L tank in 60 min at an average of 20 m: 150 * 12 / (60 * 3) = 10 L/min.
        Assert.Equal(10.0F, SAC.GetSAC(200, 50, 12, 60, 20, SAC.SACUnit.LiterPerMin), 3)
        ' This overload takes the 150 bar used directly. 10 L/min is about 0.353 cu ft/min, and
        ' the check compares to 3 decimals.
        Assert.Equal(0.3534F, SAC.GetSAC(150, 12, 60, 20, SAC.SACUnit.CuFtPerMin), 3)
    End Sub

    <Fact>
    Public Sub SacOfATankWithoutDiveTimeIsZero()
        ' No dive time is set on the tank, so GetSAC must return 0 instead of dividing by zero.
        Dim t As New Logbook.Tank With {.PresS = 200, .PresE = 50, .Tanksize = 12, .DepthAvg = 20}
        Assert.Equal(0.0F, SAC.GetSAC(t, SAC.SACUnit.LiterPerMin))
    End Sub

    <Fact>
    Public Sub NitroxGivesModBestMixEadAndPo2()
        ' The expected values follow from the inputs. MOD is (1.4 / 0.32 − 1) × 10 = 33.75 m. The
        ' best mix at 30 m (4 bar) is 1.4 / 4 = 35 %. EAD is 0.68 / 0.79 × 40 − 10 ≈ 24.43 m, and
        ' PO2 is 0.32 × 4 = 1.28 bar.
        Dim Calc As New Nitrox With {.PO2 = 1.4F, .FO2 = 32, .Depth = 30}
        Calc.Calculate()
        Assert.Equal(33.75F, Calc.ResultMOD, 2)
        Assert.Equal(35.0F, Calc.ResultBestMix, 2)
        Assert.Equal(24.43F, Calc.ResultEAD, 2)
        Assert.Equal(1.28F, Calc.ResultPO2, 2)
        Assert.Equal(33.75, Nitrox.GetMOD(1.4, 32), 2)
    End Sub

    <Fact>
    Public Sub NitroxLeavesResultsUnsetWithoutInput()
        ' With FO2 and Depth unset, the results keep their -1 "not calculated" value.
        Dim Calc As New Nitrox With {.PO2 = 1.4F}
        Calc.Calculate()
        Assert.Equal(-1.0F, Calc.ResultMOD)
        Assert.Equal(-1.0F, Calc.ResultEAD)
    End Sub

    <Fact>
    Public Sub UnitsConvertBothWays()
        ' 10 m / 0.3048 ≈ 32.81 ft, and 100 °C is 212 °F. The round trips must come back within
        ' the given decimals.
        Assert.Equal(32.81F, Units.ToFeet(10), 2)
        Assert.Equal(10.0F, Units.ToMeter(Units.ToFeet(10)), 3)
        Assert.Equal(200.0F, Units.ToBar(Units.ToPSI(200)), 2)
        Assert.Equal(212.0F, Units.ToFahrenheit(100), 2)
        Assert.Equal(100.0F, Units.ToCelsius(212), 2)
        Assert.Equal(10.0F, Units.ToKg(Units.ToLbs(10)), 3)
    End Sub

    <Fact>
    Public Sub InterpolatesBetweenTwoPoints()
        ' In the first call 5 lies halfway between 0 and 10, giving 15 halfway between 10 and 20.
        ' In the second call both ends are 3, and the first value, 10, is returned.
        Assert.Equal(15.0, Interpolate.SixValues(0, 5, 10, 10, 20))
        Assert.Equal(10.0, Interpolate.SixValues(3, 5, 3, 10, 20))
        Assert.Equal(6.0, Interpolate.FourValues(2, 4, 3))
    End Sub

    <Fact>
    Public Sub GeoDistanceBetweenTwoPositions()
        ' One degree of latitude at the equator is about 6371 km × π / 180 ≈ 111195 m.
        Assert.Equal(111195, GeoCalc.CalculateDistance(0, 0, 1, 0), 0)
    End Sub
End Class
