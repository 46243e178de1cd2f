Imports Alrevo.Converter

' Job: the converters the data jobs rest on (Format, SQL, Binary, DateTime, Geo, XML, HTML, RTF).
Public Class ConverterTests

    <Fact>
    Public Sub FormatReadsDatabaseValues()
        ' Only the text "1" counts as true; the word "true" and DBNull give False.
        Assert.True(Format.ToBoolean("1"))
        Assert.False(Format.ToBoolean("true"))
        Assert.False(Format.ToBoolean(DBNull.Value))
        Assert.Equal("", Format.ToNormalString(DBNull.Value))
        ' 12.6 is rounded to "13", and text that is not a number gives "".
        Assert.Equal("13", Format.ToNumericString(12.6))
        Assert.Equal("", Format.ToNumericString("deep"))
        ' The offset comes back in seconds: UTC+2 is 2 × 3600 = 7200.
        Assert.Equal(7200.0, Format.ToDBNullOrTimeZone("UTC+2"))
    End Sub

    <Fact>
    Public Sub SqlDoublesEveryQuote()
        Assert.Equal("it''s O''Neil''s", SQL.ToSQLString("it's O'Neil's"))
    End Sub

    <Fact>
    Public Sub BinaryConvertsBetweenBases()
        ' With False the bits are read unsigned, so 101 is 5. By default the top bit is a sign, so
        ' 101 is −4 + 1 = −3.
        Assert.Equal(5L, Binary.BinToDez("101", False))
        Assert.Equal(-3L, Binary.BinToDez("101"))
        Assert.Equal(255L, Binary.HexToDez("FF"))
    End Sub

    <Fact>
    Public Sub ExitTimeCrossesMidnight()
        ' The day comes from the first Date and the time from the second. Adding 45.5 minutes to
        ' 23:30:00 gives 00:15:30 on the next day.
        Assert.Equal(New Date(2020, 1, 2, 0, 15, 30), Converter.DateTimeCalc.GetExitTime(New Date(2020, 1, 1), New Date(1, 1, 1, 23, 30, 0), 45.5))
    End Sub

    <Fact>
    Public Sub XmlValuesAndNumbers()
        Dim Doc As New System.Xml.XmlDocument
        Doc.LoadXml("<Dive><Depth>12,5</Depth><Number>7</Number></Dive>")
        Assert.Equal(7, Converter.XML.GetXMLValue(Doc.SelectSingleNode("/Dive/Number"), Converter.XML.NodeType.TypeInteger))
        ' A missing node (Nothing) gives the type's empty value: 0 for integer, "" for string.
        Assert.Equal(0, Converter.XML.GetXMLValue(Doc.SelectSingleNode("/Dive/Missing"), Converter.XML.NodeType.TypeInteger))
        Assert.Equal("", Converter.XML.GetXMLValue(Doc.SelectSingleNode("/Dive/Missing"), Converter.XML.NodeType.TypeString))
        ' The number is rounded to 2 decimals and written with a point. Text that is not a number
        ' gives "".
        Assert.Equal("3.14", Converter.XML.NumberToXMLString(3.14159, 2))
        Assert.Equal("", Converter.XML.NumberToXMLString("deep"))
    End Sub

    <Fact>
    Public Sub HtmlAndRtfText()
        ' TextToHTML escapes umlauts and angle brackets. TextToHTML2 turns CrLf into <br>, DBNull
        ' into &nbsp;, and an apostrophe into &#39;.
        Assert.Equal("T&auml;tigkeit &lt;b&gt;", HTML.TextToHTML("Tätigkeit <b>"))
        Assert.Equal("a<br>b", HTML.TextToHTML2("a" & vbCrLf & "b"))
        Assert.Equal("&nbsp;", HTML.TextToHTML2(DBNull.Value))
        Assert.Equal("it&#39;s &amp;", HTML.TextToHTML2("it's &"))
        Assert.Equal("a" & vbCrLf & "b <c>", HTML.GetPlainText("<p>a<br>b &lt;c&gt;</p>"))
        Assert.True(RTF.IsRTF("{\rtf1 x}"))
        Assert.Equal("a b", RTF.ReplaceLineFeed("a" & vbCrLf & "b"))
    End Sub

    <Fact>
    Public Sub GeoReadsDegreesAndMinutes()
        ' A negative latitude is written as degrees and minutes, and reading it back must give
        ' −0.5 within 3 decimals.
        Assert.Equal(-0.5, Geo.WG84ToDouble(Geo.DoubleToWG84(-0.5, Geo.eCoordinateType.Latitude)), 3)
    End Sub
End Class
