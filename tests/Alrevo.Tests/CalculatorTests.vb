Imports Alrevo.Calculations

' Job: the unit calculator (frmCalculator through Calculations.UnitCalculator) converts a value.
Public Class CalculatorTests

    <Fact>
    Public Sub UnitCalculatorConvertsThroughTheBaseUnit()
        ' The file named here does not exist. Every unit is built in the test, so only Calculate's
        ' arithmetic is exercised.
        Dim Calc As New UnitCalculator(IO.Path.Combine(IO.Path.GetTempPath(), "NoUnits.mdb"))
        Dim Celsius As New UnitCalculator.Unit(1, "Celsius", "Celsius", "°C", 1)
        ' The worked values follow from each unit's factor and offset. 212 °F gives (212 − 32) ×
        ' 5/9 = 100 °C, 300 K gives 300 − 273.15 = 26.85 °C, and 100 ft × 0.3048 gives 30.48 m.
        Dim Fahrenheit As New UnitCalculator.Unit(2, "Fahrenheit", "Fahrenheit", "°F", 5 / 9, 32)
        Dim Kelvin As New UnitCalculator.Unit(3, "Kelvin", "Kelvin", "K", 1, 273.15)
        Assert.Equal(100, Calc.Calculate(Fahrenheit, Celsius, 212), 6)
        Assert.Equal(212, Calc.Calculate(Celsius, Fahrenheit, 100), 6)
        Assert.Equal(26.85, Calc.Calculate(Kelvin, Celsius, 300), 6)
        Dim Meter As New UnitCalculator.Unit(4, "Meter", "Meter", "m", 1)
        Dim Feet As New UnitCalculator.Unit(5, "Feet", "Feet", "ft", 0.3048)
        Assert.Equal(30.48, Calc.Calculate(Feet, Meter, 100), 6)
        ' A missing source unit gives 0 instead of an error.
        Assert.Equal(0, Calc.Calculate(Nothing, Meter, 100))
    End Sub

End Class
