Imports Alrevo.Converter

' Job: the converters the data jobs rest on (Format, SQL, Binary, DateTime, Geo).
Public Class ConverterTests

    <Fact>
    Public Sub FormatReadsDatabaseValues()
        Assert.True(Format.ToBoolean("1"))
        Assert.False(Format.ToBoolean("true"))
        Assert.False(Format.ToBoolean(DBNull.Value))
        Assert.Equal("", Format.ToNormalString(DBNull.Value))
        Assert.Equal("13", Format.ToNumericString(12.6))
        Assert.Equal("", Format.ToNumericString("deep"))
    End Sub

    <Fact>
    Public Sub SqlDoublesEveryQuote()
        Assert.Equal("it''s O''Neil''s", SQL.ToSQLString("it's O'Neil's"))
    End Sub

    <Fact>
    Public Sub BinaryConvertsBetweenBases()
        Assert.Equal(5L, Binary.BinToDez("101", False))
        Assert.Equal(-3L, Binary.BinToDez("101"))
        Assert.Equal(255L, Binary.HexToDez("FF"))
    End Sub

    <Fact>
    Public Sub ExitTimeCrossesMidnight()
        Assert.Equal(New Date(2020, 1, 2, 0, 15, 30), Converter.DateTimeCalc.GetExitTime(New Date(2020, 1, 1), New Date(1, 1, 1, 23, 30, 0), 45.5))
    End Sub

    <Fact>
    Public Sub GeoReadsDegreesAndMinutes()
        Assert.Equal(-0.5, Geo.WG84ToDouble(Geo.DoubleToWG84(-0.5, Geo.eCoordinateType.Latitude)), 3)
    End Sub
End Class
