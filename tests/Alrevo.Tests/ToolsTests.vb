Imports Alrevo.Tools

' Jobs: QR codes of a position or contact (Tools.Graphic), checksums of downloaded and imported
' data (Tools.CRC16 as the Sensus download sets it, Tools.CRC32), the countries of the weather
' widget (Tools.DataCollections).
Public Class ToolsTests

    <Fact>
    Public Sub QRCodeOfVersionSevenOrAPlaceholder()
        Using Code As System.Drawing.Image = Graphic.GetQRCode("TEL:+49123456789")
            ' 45 modules of version 7 and the quiet zone, 3 pixels a module.
            Assert.Equal((45 + 8) * 3, Code.Width)
        End Using
        Using Code As System.Drawing.Image = Graphic.GetQRLocation(0, 0)
            Assert.Equal(1, Code.Width)
        End Using
        ' Too long for version 7 at level M: the placeholder.
        Using Code As System.Drawing.Image = Graphic.GetQRCode(New String("x"c, 300))
            Assert.Equal(1, Code.Width)
        End Using
    End Sub

    <Fact>
    Public Sub ChecksumsOfTheStandardCheckString()
        Dim Data As Byte() = Text.Encoding.ASCII.GetBytes("123456789")
        Assert.Equal(&HCBF43926, New CRC32().GetCRC32(Data))
        Dim Crc As New CRC16 With {.Polynom = &H1021, .InitValue = &HFFFFS, .IndirectInit = False, .FinalValue = 0, .ReverseCRC = False, .ReverseData = False}
        Assert.Equal(&H29B1S, Crc.CRC(Data, 0, 8))
        Assert.Equal(&H29B1S, Crc.CRC_Str("123456789"))
    End Sub

    <Fact>
    Public Sub CountryListIsShippedAndKeyedByCode()
        Assert.Equal("Germany", DataCollections.GetCountryName("de"))
        Assert.Equal("", DataCollections.GetCountryName("XX"))
    End Sub
End Class
