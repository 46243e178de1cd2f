' Decodes raw dive-computer data: byte groups become serial numbers, half-second timestamps,
' depths, temperatures and surface intervals; a model code becomes an AladinType; and a profile
' memory is split into per-dive ProfileBuilder lists. GetAladinType supplies the IsNitrox and IsO2
' flags that ParseProfile uses to size each dive header and the gap after every three samples.
' ParseHeaderFlags writes onto a Logbook.Dive passed by reference and reads Common.UnitFeet to
' pick an altitude table. All members are shared, and the only state is the two read-only tables.
Namespace Alrevo.Import
Public Class AladinShared
    ''' <summary>
    ''' GetAladinType substitutes the member name, X or Z, for the "X/Z" placeholder in model names.
    ''' </summary>
    Public Enum eAladinXZ
        X
        Z
    End Enum

    ''' <summary>
    ''' GetAladinType sets ProfileHeaderSize to 22, to 24 for nitrox models or to 25 for O2 models,
    ''' while ParseProfile derives its own header size from the flags and a caller-given default.
    ''' </summary>
    Public Structure AladinType
        Dim TypeCode As Integer, Name As String, IsNitrox As Boolean, IsO2 As Boolean, IsAir As Boolean, ProfileHeaderSize As Integer
    End Structure

    ''' <summary>
    ''' Entry 0 is empty; ParseHeaderFlags adds 1 to a two-bit code, so it reads only entries 1 to
    ''' 4.
    ''' </summary>
    Public Shared ReadOnly AltitudeMetric() As String = {"", "0 m - 900 m", "900 m - 1750 m", "1750 m - 2700 m", "2700 m - 4000 m"}
    Public Shared ReadOnly AltitudeImperial() As String = {"", "0 ft - 3000 ft", "3000 ft - 5700 ft", "5700 ft - 8800 ft", "8800 ft - 13300 ft"}

    ''' <summary>
    ''' Combines three bytes big-endian, so 1, 2, 3 gives 65536 + 512 + 3 = 66051; the powers are
    ''' Double, so the sum is converted back to Long.
    ''' </summary>
    Public Shared Function GetSerialNumber(ByVal Byte1 As Byte, ByVal Byte2 As Byte, ByVal Byte3 As Byte) As Long
        Return (Byte1 * 2 ^ 16) + (Byte2 * 2 ^ 8) + Byte3
    End Function

    ''' <summary>
    ''' Combines four bytes big-endian into a count of half-seconds; working in Double keeps a top
    ''' byte above 127 from overflowing a signed 32-bit value.
    ''' </summary>
    Public Shared Function GetTimestamp(ByVal Byte1 As Byte, ByVal Byte2 As Byte, ByVal Byte3 As Byte, ByVal Byte4 As Byte) As Double
        Return (Byte1 * 2 ^ 24) + (Byte2 * 2 ^ 16) + (Byte3 * 2 ^ 8) + Byte4
    End Function

    ''' <summary>
    ''' Inverse of GetDate: twice the seconds since the reference date, so one hour later gives
    ''' 7200.
    ''' </summary>
    Public Shared Function GetTimestamp(ByVal DateValue As Date) As Double
        Return DateValue.Subtract(New Date(1994, 1, 1)).TotalSeconds * 2
    End Function

    Public Shared Function GetDate(ByVal Timestamp As Double) As Date
        Return GetDate(Timestamp, New Date(1994, 1, 1))
    End Function

    ''' <summary>
    ''' Halves the count to seconds and adds it to RefDate, so 7200 becomes one hour after RefDate.
    ''' </summary>
    Public Shared Function GetDate(ByVal Timestamp As Double, ByVal RefDate As Date) As Date
        Return RefDate.AddSeconds(Timestamp / 2)
    End Function

    ''' <summary>
    ''' Unknown codes fall to Case Else with an empty name and all flags False, which yields header
    ''' size 22. After the lookup, "X/Z" is replaced by the XZ name, so code 164 with Z gives
    ''' "Aladin Air Z O2". The O2 check runs last and overrides the nitrox size, so code 164, which
    ''' is both nitrox and O2, ends at 25.
    ''' </summary>
    Public Shared Function GetAladinType(ByVal TypeCode As Integer, ByVal XZ As eAladinXZ) As AladinType
        Dim Value As AladinType
        Value.TypeCode = TypeCode

        Select Case TypeCode
            Case 28
                Value.Name = "Aladin Air"
                Value.IsNitrox = False
                Value.IsO2 = False
                Value.IsAir = True
            Case 29
                Value.Name = "Spiro Monitor 2 Plus"
                Value.IsNitrox = False
                Value.IsO2 = False
                Value.IsAir = False
            Case 30
                Value.Name = "Aladin Sport"
                Value.IsNitrox = False
                Value.IsO2 = False
                Value.IsAir = False
            Case 31
                Value.Name = "Aladin Pro"
                Value.IsNitrox = False
                Value.IsO2 = False
                Value.IsAir = False
            Case 52
                Value.Name = "Aladin Air X/Z"
                Value.IsNitrox = False
                Value.IsO2 = False
                Value.IsAir = True
            Case 63
                Value.Name = "Aladin Pro"
                Value.IsNitrox = False
                Value.IsO2 = False
                Value.IsAir = False
            Case 64
                Value.Name = "Mares Genius"
                Value.IsNitrox = False
                Value.IsO2 = False
                Value.IsAir = True
            Case 68
                Value.Name = "Aladin Air X/Z"
                Value.IsNitrox = False
                Value.IsO2 = False
                Value.IsAir = True
            Case 72
                Value.Name = "Spiro Monitor 3 Air"
                Value.IsNitrox = False
                Value.IsO2 = False
                Value.IsAir = True
            Case 164
                Value.Name = "Aladin Air X/Z O2"
                Value.IsNitrox = True
                Value.IsO2 = True
                Value.IsAir = True
            Case 244
                Value.Name = "Aladin Air X/Z Nitrox"
                Value.IsNitrox = True
                Value.IsO2 = False
                Value.IsAir = True
            Case 255
                Value.Name = "Aladin Pro Nitrox"
                Value.IsNitrox = True
                Value.IsO2 = False
                Value.IsAir = False
            Case 420
                Value.Name = "Aladin Air X O2"
                Value.IsNitrox = True
                Value.IsO2 = True
                Value.IsAir = True
            Case 500
                Value.Name = "Aladin Air X Nitrox"
                Value.IsNitrox = True
                Value.IsO2 = False
                Value.IsAir = True
            Case 511
                Value.Name = "Aladin Pro Nitrox"
                Value.IsNitrox = True
                Value.IsO2 = False
                Value.IsAir = False
            Case Else
                Value.Name = ""
                Value.IsNitrox = False
                Value.IsO2 = False
                Value.IsAir = False
        End Select

        Value.Name = Value.Name.Replace("X/Z", XZ.ToString)

        If Not Value.IsNitrox Then
            Value.ProfileHeaderSize = 22
        Else
            Value.ProfileHeaderSize = 24
        End If

        If Value.IsO2 Then
            Value.ProfileHeaderSize = 25
        End If

        Return Value
    End Function

    ''' <summary>
    ''' Reads a big-endian 16-bit value and scales it by 10/4096, so bytes 16 and 0 give 4096 and
    ''' then 10.0.
    ''' </summary>
    Public Shared Function GetDepth(ByVal Byte1 As Byte, ByVal Byte2 As Byte) As Double
        GetDepth = ((Byte1 * 2 ^ 8) + Byte2) * 10 / 2 ^ 12
    End Function

    ''' <summary>
    ''' The raw byte counts quarter steps, so 100 gives 25.0.
    ''' </summary>
    Public Shared Function GetTemperature(ByVal Byte1 As Byte) As Double
        Return Byte1 / 4
    End Function

    ''' <summary>
    ''' Treats each byte as two packed decimal digits: Hex gives its hex text, which is then
    ''' converted as a decimal number, so bytes &amp;H12 and &amp;H30 become 12 hours 30 minutes. A
    ''' byte whose hex text has a letter makes that conversion throw; the Catch swallows it, leaving
    ''' that field and any field after it at 0.
    ''' </summary>
    Public Shared Function GetSurfaceInterval(ByVal Byte1 As Byte, ByVal Byte2 As Byte) As TimeSpan
        Dim Hour As Integer, Minute As Integer
        Try
            Hour = Hex(Byte1)
            Minute = Hex(Byte2)
        Catch ex As Exception

        End Try
        Return New TimeSpan(Hour, Minute, 0)
    End Function

    'Parsedata of Byte Flags in Profile Header
    Public Shared Sub ParseHeaderFlags(ByRef CurDive As Logbook.Dive, ByVal Flags As Byte)
        Dim BinStr As String

        ' Flags are read by character position in the binary text from DezToBin, counting from the
        ' left: character 7 sets Rep, character 6 gives a Divetime of 0 or 100, and the first two
        ' characters form a code from 0 to 3.
        BinStr = Converter.Binary.DezToBin(Flags)

        CurDive.Rep = (Mid(BinStr, 7, 1) = "1")
        CurDive.Divetime = Mid(BinStr, 6, 1) * 100

        If Common.UnitFeet = False Then
            ' The code plus 1 indexes entries 1 to 4, and Common.UnitFeet chooses the metric or
            ' imperial ranges.
            CurDive.Altitude = AltitudeMetric(Converter.Binary.BinToDez(Mid(BinStr, 1, 2), False) + 1)
        Else
            CurDive.Altitude = AltitudeImperial(Converter.Binary.BinToDez(Mid(BinStr, 1, 2), False) + 1)
        End If

    End Sub
    ''' <summary>
    ''' Parses the whole buffer from index 0 and ends at its length.
    ''' </summary>
    Public Shared Function ParseProfile(ByVal DefaultHeaderSize As Integer, ByVal AType As AladinType, ByVal ProfileData() As Byte) As List(Of Logbook.ProfileBuilder)
        Return ParseProfile(DefaultHeaderSize, AType, ProfileData, 0, ProfileData.Length)
    End Function

    ''' <summary>
    ''' A StartIndex above 0 makes the buffer circular: the scan wraps at the end and stops when it
    ''' returns to StartIndex.
    ''' </summary>
    Public Shared Function ParseProfile(ByVal DefaultHeaderSize As Integer, ByVal AType As AladinType, ByVal ProfileData() As Byte, ByVal StartIndex As Integer) As List(Of Logbook.ProfileBuilder)
        Return ParseProfile(DefaultHeaderSize, AType, ProfileData, StartIndex, ProfileData.Length)
    End Function

    ''' <summary>
    ''' Walks byte by byte, and a 255 byte marks the start of a dive. Each dive opens with
    ''' DiveHeaderSize + 1 skipped bytes, marker included. It then repeats six sample bytes, which
    ''' hold three depth samples, followed by one skipped byte, or two for O2 models. Profiles join
    ''' the returned list in the order found.
    ''' </summary>
    Public Shared Function ParseProfile(ByVal DefaultHeaderSize As Integer, ByVal AType As AladinType, ByVal ProfileData() As Byte, ByVal StartIndex As Integer, ByVal Length As Integer) As List(Of Logbook.ProfileBuilder)
        Dim ProfileList As New List(Of Logbook.ProfileBuilder)
        Dim TmpProfile As New Logbook.ProfileBuilder
        Dim i As Integer = StartIndex
        Dim DataCount As Integer, HeaderSize As Integer, ByteCount As Integer = 0
        Dim ByteString As String = ""
        Dim Depth As Single
        Dim DepthWithFlags As Int64
        Dim DiveHeaderSize As Integer
        Dim Warnings As New Logbook.ProfileBuilder.WarningFlags
        ' A first dive counts as complete only when the buffer is read from index 0 and opens with
        ' a marker; otherwise the bytes before the first marker are parsed but dropped when that
        ' marker arrives.
        Dim NewProfile As Boolean = (StartIndex = 0) AndAlso (ProfileData(0) = 255)

        TmpProfile.Interval = 20

        ' Nitrox adds 2 and O2 adds 3 to the caller's default.
        If AType.IsNitrox And Not AType.IsO2 Then
            DiveHeaderSize = DefaultHeaderSize + 2
        ElseIf AType.IsO2 Then
            DiveHeaderSize = DefaultHeaderSize + 3
        Else
            DiveHeaderSize = DefaultHeaderSize
        End If

        Do
            ' DataCount runs from 0 to DiveHeaderSize, so DiveHeaderSize + 1 header bytes are
            ' passed over.
            If DataCount <= DiveHeaderSize Then
                DataCount += 1
            Else
                ' HeaderSize counts bytes within a sample block. At 6, non-O2 models reset it so
                ' the increment below returns it to 0, while O2 models also skip the byte at 7.
                If HeaderSize = 6 Then
                    If AType.IsO2 Then
                    Else
                        HeaderSize = -1
                    End If

                    Dim TmpVal As UInt64 = ProfileData(i)

                ElseIf HeaderSize = 7 Then
                    HeaderSize = -1
                Else
                    ' Two bytes are gathered as four hex digits, and a single-digit byte gets a
                    ' leading zero so positions stay aligned.
                    If Len(ByteString) < 4 Then
                        If Len(Hex(ProfileData(i))) = 2 Then
                            ByteString &= Hex(ProfileData(i))
                        Else
                            ByteString &= ("0" & Hex(ProfileData(i)))
                        End If
                    End If

                    If Len(ByteString) = 4 Then
                        DepthWithFlags = Converter.Binary.HexToDez(ByteString)
                        ' The top ten bits carry depth and the low six bits carry flags: bytes
                        ' &H10 and &H01 give 4097, masked to 4096, so depth is about 9.99 and the
                        ' flag bits are 1.
                        Depth = (DepthWithFlags And &HFFC0L) / 410
                        ByteString = Converter.Binary.DezToBin(DepthWithFlags And &H3FL)

                        ' Flags come from characters 8 down to 4 of the binary text of the low six
                        ' bits.
                        Warnings = New Logbook.ProfileBuilder.WarningFlags(Mid(ByteString, 8, 1), Mid(ByteString, 7, 1), Mid(ByteString, 6, 1), Mid(ByteString, 5, 1), Mid(ByteString, 4, 1))

                        ' Append1 gets the flags decoded from this sample.
                        TmpProfile.Append1(Depth, Warnings)

                        ' Character 8 converts to Boolean, and any sample with it set marks the
                        ' whole dive as a deco dive.
                        If Mid(ByteString, 8, 1) Then
                            TmpProfile.DecoDive = True
                        End If

                        ByteString = ""
                    End If
                End If

                HeaderSize += 1
            End If

            i += 1

            ' Wrapping applies only when StartIndex is above 0; from index 0 the scan ends at
            ' Length instead.
            If StartIndex > 0 Then
                If i = Length Then
                    i = 0
                End If
            End If

            ' The profile in progress is always added on exit, even when it is partial or empty.
            If (StartIndex > 0) AndAlso (i = StartIndex) Then
                ProfileList.Add(TmpProfile)
                Exit Do
            End If

            If (StartIndex = 0) AndAlso (i = Length) Then
                ProfileList.Add(TmpProfile)
                Exit Do
            End If

            ' Any 255 byte starts a new dive wherever it falls. The previous profile is kept only
            ' once a marker has been seen, and the new builder gets the same interval of 20.
            If ProfileData(i) = 255 Then
                If NewProfile Then
                    ProfileList.Add(TmpProfile)
                End If
                NewProfile = True

                DataCount = 0
                HeaderSize = 0
                ByteString = ""
                TmpProfile = New Logbook.ProfileBuilder
                TmpProfile.Interval = 20
            End If
        Loop

        Return ProfileList
    End Function
End Class
End Namespace
