Imports Alrevo.Download
Imports T = Alrevo.Download.Downloader.dc_transport_t

' Job: download dives from a dive computer (frmDownload -> Downloader, OSTC). The native
' libdivecomputer and the computers themselves are devices that are not here; OSTC replays a
' stored dump instead of its serial port.
<Collection("Common")>
Public Class DownloadTests

    ''' <summary>A dump as OSTC stores it: 266 header bytes, the logbook, then EEPROM 2 and 3.</summary>
    Private Shared Function WriteDump(LogbookSize As Integer, WithEeprom As Boolean) As String
        Dim Data(266 + LogbookSize + If(WithEeprom, 512, 0) - 1) As Byte
        If WithEeprom Then
            Dim E2 As Integer = 266 + LogbookSize, E3 As Integer = E2 + 256
            ' EEPROM 2, custom function 0: default &H8102 (the top bit marks a 15-bit value), set value 300.
            Data(E2 + 128) = &H2 : Data(E2 + 129) = &H81 : Data(E2 + 130) = &H2C : Data(E2 + 131) = &H1
            ' Custom function 1: default 5, set value 7.
            Data(E2 + 132) = 5 : Data(E2 + 134) = 7
            ' EEPROM 3, custom function 31: default 10, set value &H1234.
            Data(E3 + 252) = 10 : Data(E3 + 254) = &H34 : Data(E3 + 255) = &H12
        End If
        Dim File As String = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(File, Data)
        Return File
    End Function

    <Fact>
    Public Sub OstcReplayOfAStoredDumpReadsTheCustomFunctionsOfEeprom2And3()
        Dim File As String = WriteDump(32768, True)
        Try
            Dim Ostc As New OSTC With {.ReadFromBinary = True, .AnalyzeData = False, .BinaryInputfile = File}
            Ostc.StartDownload()
            Assert.Equal(32768, Ostc.LogbookSize)
            Assert.Equal(258, Ostc.OstcCustomFunction2(0, OSTC.eCFType.DevaultValue))
            Assert.Equal(300, Ostc.OstcCustomFunction2(0, OSTC.eCFType.SetValue))
            Assert.Equal(5, Ostc.OstcCustomFunction2(1, OSTC.eCFType.DevaultValue))
            Assert.Equal(7, Ostc.OstcCustomFunction2(1, OSTC.eCFType.SetValue))
            Assert.Equal(10, Ostc.OstcCustomFunction3(31, OSTC.eCFType.DevaultValue))
            Assert.Equal(&H1234, Ostc.OstcCustomFunction3(31, OSTC.eCFType.SetValue))
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub OstcReplayTakesTheLogbookSizeFromTheDumpAndSkipsMissingEepromBlocks()
        Dim File As String = WriteDump(65536, False)
        Try
            Dim Ostc As New OSTC With {.ReadFromBinary = True, .AnalyzeData = False, .BinaryInputfile = File}
            Ostc.StartDownload()
            Assert.Equal(65536, Ostc.LogbookSize)
            Assert.Equal(0, Ostc.OstcCustomFunction2(0, OSTC.eCFType.SetValue))
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub ThePortTextChoosesTheTransport()
        Assert.Equal(T.DC_TRANSPORT_SERIAL, Downloader.Transport.Parse("COM3").Transport)
        Assert.Equal("COM3", Downloader.Transport.Parse("COM3").Name)
        Assert.Equal(T.DC_TRANSPORT_BLE, Downloader.Transport.Parse("BLE").Transport)
        Assert.Equal(T.DC_TRANSPORT_USBOTG, Downloader.Transport.Parse("USB OTG").Transport)
        Assert.Equal(T.DC_TRANSPORT_NONE, Downloader.Transport.Parse("Printer").Transport)
        Assert.Equal(T.DC_TRANSPORT_NONE, Downloader.Transport.Parse(Nothing).Transport)
        Assert.Equal({"Serial", "BLE"}, Downloader.Transport.GetDeviceTransportList(T.DC_TRANSPORT_SERIAL Or T.DC_TRANSPORT_BLE).Select(Function(x) x.Name))
    End Sub

End Class
