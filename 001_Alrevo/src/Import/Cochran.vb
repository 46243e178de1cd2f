' Reads a Cochran logbook export and turns each stored dive into a Logbook.Dive for preview or
' import. ReadFile takes the offset table and the key block from the start of the file, and
' ParseHeader decodes the header to pick the model-specific layout in Config. Each dive block then
' goes through Decode and ParseDive for the summary fields, and through ParseProfile and
' ParseEvent for the samples when profiles are wanted. CreatePreview must run before Import,
' because Import takes its dive count and selection indices from the preview list that the earlier
' pass built.
Option Explicit On
Imports System.IO

Namespace Alrevo.Import
Public Class Cochran
    Inherits ImportBase

    ''' <summary>
    ''' Import raises ImportProgress exactly once for each selected dive, either from ParseDive or
    ''' from ParseProfile. ImportError reports a file layout that is not recognised.
    ''' </summary>
    Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
    Public Event ImportError(ByVal ErrorMessage As String)

    ''' <summary>
    ''' Dives in file order, parallel to m_PreviewList, so the same index finds a dive's object and
    ''' its preview text.
    ''' </summary>
    Private PreviewDiveList As New List(Of Logbook.Dive)

    ''' <summary>
    ''' Gas mixes of the dive being parsed. ParseDive rebuilds the list for each dive and
    ''' ParseProfile reads it by the current gas index.
    ''' </summary>
    Private TankList As New List(Of Logbook.Tank)

    ''' <summary>
    ''' Set by ParseHeader and read by every later parsing step to choose offsets, entry length and
    ''' sample width.
    ''' </summary>
    Private Config As CochranConfig

    ''' <summary>
    ''' Dive number handed to the progress event as the base for numbering imported dives.
    ''' </summary>
    Private AsNr As Integer

    ''' <summary>
    ''' Progress counters: CurCount counts the dives reported so far and Count is the total expected
    ''' for this import.
    ''' </summary>
    Private CurCount, Count As Integer

    Dim WriteDebugFiles As Boolean = False

    ''' <summary>
    ''' Byte offsets into a decoded Gemini/Commander log entry. EMC_END_OFFSET (256) is also used
    ''' below as the high-byte multiplier for two-byte values, and CMD_END_OFFSET (128) is used as
    ''' the 0x80 event bit mask.
    ''' </summary>
    Private Const CMD_SEC As Integer = 1
    Private Const CMD_MIN As Integer = 0
    Private Const CMD_HOUR As Integer = 3
    Private Const CMD_DAY As Integer = 2
    Private Const CMD_MON As Integer = 5
    Private Const CMD_YEAR As Integer = 4
    Private Const CME_START_OFFSET As Integer = 6
    Private Const CMD_WATER_CONDUCTIVITY As Integer = 25
    Private Const CMD_START_SGC As Integer = 42
    Private Const CMD_START_TEMP As Integer = 45
    Private Const CMD_START_DEPTH As Integer = 56
    Private Const CMD_START_PSI As Integer = 62
    Private Const CMD_SIT As Integer = 68
    Private Const CMD_NUMBER As Integer = 70
    Private Const CMD_ALTITUDE As Integer = 73
    Private Const CMD_END_OFFSET As Integer = 128
    Private Const CMD_END_TEMP As Integer = 153
    Private Const CMD_BT As Integer = 166
    Private Const CMD_MAX_DEPTH As Integer = 168
    Private Const CMD_AVG_DEPTH As Integer = 170
    Private Const CMD_O2_PERCENT As Integer = 210
    Private Const CMD_MIN_TEMP As Integer = 232
    Private Const CMD_MAX_TEMP As Integer = 233
    Private Const CMD_PROFILE_INT As Integer = 237
    ''' <summary>
    ''' Byte offsets into a decoded EMC log entry, which is 512 bytes long instead of 256.
    ''' </summary>
    Private Const EMC_SEC As Integer = 0
    Private Const EMC_MIN As Integer = 1
    Private Const EMC_HOUR As Integer = 2
    Private Const EMC_DAY As Integer = 3
    Private Const EMC_MON As Integer = 4
    Private Const EMC_YEAR As Integer = 5
    Private Const EMC_START_OFFSET As Integer = 6
    Private Const EMC_WATER_CONDUCTIVITY As Integer = 24
    Private Const EMC_START_DEPTH As Integer = 42
    Private Const EMC_START_TEMP As Integer = 55
    Private Const EMC_SIT As Integer = 84
    Private Const EMC_NUMBER As Integer = 86
    Private Const EMC_ALTITUDE As Integer = 89
    Private Const EMC_O2_PERCENT As Integer = 144
    Private Const EMC_HE_PERCENT As Integer = 164
    Private Const EMC_END_OFFSET As Integer = 256
    Private Const EMC_END_TEMP As Integer = 293
    Private Const EMC_BT As Integer = 304
    Private Const EMC_MAX_DEPTH As Integer = 306
    Private Const EMC_AVG_DEPTH As Integer = 310
    Private Const EMC_MIN_TEMP As Integer = 403
    Private Const EMC_MAX_TEMP As Integer = 407
    Private Const EMC_PROFILE_INT As Integer = 435

    ''' <summary>
    ''' Position inside each decoded dive block where the log entry starts; the profile samples
    ''' follow the entry.
    ''' </summary>
    Private Const LOG_ENTRY_OFFSET As Integer = 18708

    ''' <summary>
    ''' Default import folder is the user's Personal folder with "\can" appended.
    ''' </summary>
    Public Sub New()
        m_DefaultPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\can"
    End Sub

    Private Enum eCochranType
        UNKNOWN = 0
        GEMINI = 1
        COMMANDER = 2
        EMC = 3
    End Enum

    ''' <summary>
    ''' Layout chosen from the header: the entry length in bytes and the width of one profile sample
    ''' in bytes.
    ''' </summary>
    Private Structure CochranConfig
        Public CochranType As eCochranType
        Public LogbookSize As UInteger
        Public SampleSize As UInteger
    End Structure

    ''' <summary>
    ''' Preview pass: parses summaries only (ParseProfiles False) and fills PreviewDiveList and
    ''' m_PreviewList.
    ''' </summary>
    Public Overrides Sub CreatePreview()
        PreviewDiveList.Clear()
        ClearPreview()
        ReadFile(False)
    End Sub

    ''' <summary>
    ''' Count comes from the preview lists, so CreatePreview must have run first.
    ''' </summary>
    Public Overrides Sub Import()
        CurCount = 0
        AsNr = GetLastDiveNumber()
        If m_ImportAll Then
            Count = PreviewDiveList.Count
        Else
            Count = m_PreviewListSel.Count
        End If

        ' Both lists are cleared before the file is read again. While ParseDive runs,
        ' m_PreviewList.Count then equals the index of the dive being parsed, which is how it
        ' checks membership in m_PreviewListSel.
        PreviewDiveList.Clear()
        m_PreviewList.Clear()
        ReadFile(True)
        ClearDives()
        Dim TempDive As Logbook.Dive
        ' Dives go in file order. Each selected dive is renumbered from the current last dive
        ' number, so dive numbers read from the file are replaced.
        For i = 0 To PreviewDiveList.Count - 1
            If m_PreviewListSel.Contains(i) Or m_ImportAll Then
                TempDive = PreviewDiveList.Item(i)
                AsNr = GetLastDiveNumber() + 1
                TempDive.Number = AsNr
                If m_AddToList Then m_DiveList.Add(TempDive)
                If m_AddToTable Then
                    ' When updating, the queued IDs are used one per dive in order. Once the queue
                    ' is empty, the remaining dives are added as new rows.
                    If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                        AsNr = AddDiveToTable(TempDive, m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        AsNr = AddDiveToTable(TempDive, m_DiveTable)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The file starts with a table of 65534 four-byte dive offsets. The byte after it, at 262144,
    ''' must equal 70 (0x46). The decode key starts right after that byte, and its length is taken
    ''' from the byte at 262401 plus one.
    ''' </summary>
    Private Sub ReadFile(ByVal ParseProfiles As Boolean)
        Dim Curpos As Integer
        Dim fs As New FileStream(m_ImportFile, FileMode.Open, FileAccess.Read)
        Dim reader As New BinaryReader(fs, System.Text.Encoding.Default)
        Try

        'The first 65534*4 Bytes of data seem not be to be encrypted, get count of divetimes
        Dim PosArr(65533) As Integer
        ' Only non-zero entries are counted, and each one marks the start of a block.
        Dim DiveCount As Integer = 0
        For i = 0 To 65533
            Curpos = reader.ReadUInt32()
            PosArr(i) = Curpos
            If Curpos > 0 Then DiveCount += 1
        Next
        ' Dive i spans PosArr(i) to PosArr(i+1), so the last counted offset is only the end of the
        ' previous dive. For example, 5 non-zero entries give 4 dives.
        DiveCount -= 1

        Curpos = reader.ReadUInt32 - 1

        reader.ReadInt32()
        ' After the 65534 table entries and two further four-byte values, the stream sits at
        ' 262144, the marker byte.
        Curpos = reader.ReadByte()
        If Curpos = CMD_NUMBER Then
            ' The key length byte at 262401 sits inside the key region. The key is read from
            ' 262145, and TotalSize doubles as the key length and the modulus passed to Decode.
            fs.Position = 262401
            Dim TotalSize As Byte = reader.ReadByte() + 1
            fs.Position = 262145
            Dim ModulusArr() As Byte = reader.ReadBytes(TotalSize)
            fs.Position = 262144
            Dim InArr() As Byte = reader.ReadBytes(fs.Length - fs.Position)

            ' The header runs from 262144 up to the first dive offset. It must reach past 0x133,
            ' because ParseHeader reads its model byte there.
            Dim HeaderSize As Integer = PosArr(0) - 262144
            ' ReadBytes returns fewer bytes near the end of the file. Without this length check, a
            ' short key would fail later inside Decode.
            If ModulusArr.Length = TotalSize AndAlso HeaderSize > &H133 AndAlso HeaderSize <= InArr.Length Then
                ParseHeader(ModulusArr, TotalSize, InArr, HeaderSize)
            Else
                Config.CochranType = eCochranType.UNKNOWN
                RaiseEvent ImportError("Unknown logbook format: invalid header size " & HeaderSize)
            End If

            If Config.CochranType <> eCochranType.UNKNOWN Then
                ' Blocks that start before 0, end past the file, or are too short to hold a full
                ' log entry are skipped without an error.
                For i = 0 To DiveCount - 1
                    Dim StartOffset As Integer = PosArr(i)
                    Dim EndOffset As Integer = PosArr(i + 1)
                    ' The minimum length keeps the sample array size in ParseDive from going
                    ' negative. A block of exactly 18708 + LogbookSize bytes gives an empty sample
                    ' array.
                    If StartOffset < 0 OrElse EndOffset > fs.Length OrElse EndOffset - StartOffset < LOG_ENTRY_OFFSET + Config.LogbookSize Then Continue For
                    fs.Position = StartOffset
                    InArr = reader.ReadBytes(EndOffset - StartOffset)
                    ParseDive(ModulusArr, TotalSize, InArr, InArr.Length, ParseProfiles)
                Next
            End If
        Else
            RaiseEvent ImportError("Unknown logbook format (0x46 not found): " & Hex(Curpos))
        End If
        Finally
        reader.Close()
        fs.Close()
        fs.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Modulus is the key length. The header is decoded in fixed chunks, and the key position
    ''' restarts at 0 for each chunk, so these boundaries must match the file or later bytes come
    ''' out wrong.
    ''' </summary>
    Private Sub ParseHeader(ByVal DecryptKey() As Byte, ByVal Modulus As UInteger, ByVal InArr() As Byte, ByVal Size As UInteger)
        Dim HeaderArr(Size - 1) As Byte
        ' HeaderArr indices match InArr indices, so decoding starts at 0x102 and the bytes before
        ' it stay zero.
        Decode(&H102, &H10E, DecryptKey, 0, Modulus, InArr, Size, HeaderArr)
        Decode(&H10E, &HB14, DecryptKey, 0, Modulus, InArr, Size, HeaderArr)
        Decode(&HB14, &H1B14, DecryptKey, 0, Modulus, InArr, Size, HeaderArr)
        Decode(&H1B14, &H2B14, DecryptKey, 0, Modulus, InArr, Size, HeaderArr)
        Decode(&H2B14, &H3B14, DecryptKey, 0, Modulus, InArr, Size, HeaderArr)
        Decode(&H3B14, &H5414, DecryptKey, 0, Modulus, InArr, Size, HeaderArr)
        Decode(&H5414, Size, DecryptKey, 0, Modulus, InArr, Size, HeaderArr)
        ' The model byte holds an ASCII digit. '2' covers Gemini and Commander with 256-byte
        ' entries and 2-byte samples, '3' means EMC with 512-byte entries and 3-byte samples, and
        ' any other value marks the file unknown so that ReadFile parses no dives.
        Select Case Convert.ToChar(HeaderArr(&H133))
            Case "2"c
                Config.LogbookSize = EMC_END_OFFSET
                ' The header byte at offset 306 tells Gemini from Commander; only the value 16
                ' selects Gemini.
                If HeaderArr(EMC_MAX_DEPTH) = 16 Then
                    Config.CochranType = eCochranType.GEMINI
                    Config.SampleSize = 2
                Else
                    Config.CochranType = eCochranType.COMMANDER
                    Config.SampleSize = 2
                End If
            Case "3"c
                Config.CochranType = eCochranType.EMC
                Config.LogbookSize = 512
                Config.SampleSize = 3
            Case Else
                Config.CochranType = eCochranType.UNKNOWN
                RaiseEvent ImportError("Unknown logbook format: " & Hex(HeaderArr(&H133)))
        End Select
    End Sub

    ''' <summary>
    ''' The whole block is decoded into DiveArr, then split into the log entry at LOG_ENTRY_OFFSET
    ''' and the samples after it. The dive is always appended to both preview lists, even when its
    ''' date fails to parse.
    ''' </summary>
    Private Sub ParseDive(ByVal DecryptKey() As Byte, ByVal Modulus As UInteger, ByVal InArr() As Byte, ByVal Size As UInteger, ByVal ParseProfiles As Boolean)
        Dim DiveArr(Size - 1) As Byte
        ' These sizes rely on ReadFile's length check, so SamplesArr never gets a negative bound.
        Dim EntryArr(Config.LogbookSize - 1) As Byte
        Dim SamplesArr(Size - LOG_ENTRY_OFFSET - Config.LogbookSize - 1) As Byte
        Dim SamplesSize As UInteger
        Dim TempDive As New Logbook.Dive
        Dim DiveTime As New Date
        TankList.Clear()
        ' Only the first chunk starts the key at position 1. Every later chunk restarts at 0, and
        ' the chunk boundaries decide where the restarts fall.
        Decode(0, 4095, DecryptKey, 1, Modulus, InArr, Size, DiveArr)
        Decode(&HFFF, &H1FFF, DecryptKey, 0, Modulus, InArr, Size, DiveArr)
        Decode(&H1FFF, &H2FFF, DecryptKey, 0, Modulus, InArr, Size, DiveArr)
        Decode(&H2FFF, &H48FF, DecryptKey, 0, Modulus, InArr, Size, DiveArr)
        Decode(&H48FF, LOG_ENTRY_OFFSET + Config.LogbookSize, DecryptKey, 0, Modulus, InArr, Size, DiveArr)
        'Get Samples Size
        SamplesSize = Size - LOG_ENTRY_OFFSET - Config.LogbookSize
        Decode(LOG_ENTRY_OFFSET + Config.LogbookSize, Size, DecryptKey, 0, Modulus, InArr, Size, DiveArr)
        ' EntryArr and SamplesArr are copies, so the parsers below index from 0 and not from the
        ' block start.
        Array.Copy(DiveArr, LOG_ENTRY_OFFSET, EntryArr, 0, EntryArr.Length)
        Array.Copy(DiveArr, LOG_ENTRY_OFFSET + Config.LogbookSize, SamplesArr, 0, SamplesArr.Length)

        Dim TempTank As Logbook.Tank
        Select Case Config.CochranType
            Case eCochranType.GEMINI,
                eCochranType.COMMANDER
                If Config.CochranType = eCochranType.GEMINI Then
                    TempDive.Computer = "Cochran Gemini"
                    TempTank = New Logbook.Tank(0)
                    ' Gas fraction = low byte / 256 + high byte; for example bytes 128 and 32 give
                    ' 32.5.
                    TempTank.O2 = EntryArr(CMD_O2_PERCENT) / 256 + EntryArr(CMD_O2_PERCENT + 1)
                    TankList.Add(TempTank)
                Else
                    TempDive.Computer = "Cochran Commander"
                    TempTank = New Logbook.Tank(0)
                    TempTank.O2 = EntryArr(CMD_O2_PERCENT) / 256 + EntryArr(CMD_O2_PERCENT + 1)
                    TankList.Add(TempTank)
                    TempTank = New Logbook.Tank(1)
                    TempTank.O2 = EntryArr(CMD_O2_PERCENT + 2) / 256 + EntryArr(CMD_O2_PERCENT + 3)
                    TankList.Add(TempTank)
                End If

                Try
                    ' The year is stored as an offset from 2000, and zero month or day are
                    ' replaced by 1. An invalid time is swallowed and leaves DiveTime at the
                    ' default Date, which then appears in the preview text.
                    DiveTime = New Date(2000 + EntryArr(CMD_YEAR), IIf(EntryArr(CMD_MON) = 0, 1, EntryArr(CMD_MON)), IIf(EntryArr(CMD_DAY) = 0, 1, EntryArr(CMD_DAY)), _
                        EntryArr(CMD_HOUR), EntryArr(CMD_MIN), EntryArr(CMD_SEC))
                    TempDive.Divedate = DiveTime.ToShortDateString
                    TempDive.Entrytime = Converter.Format.ToEntrytime(DiveTime)
                Catch ex2 As Exception
                End Try

                ' Two-byte little-endian count plus one; for example low byte 5 and high byte 1
                ' give 5 + 256 + 1 = 262. This number is overwritten by Import.
                TempDive.Number = EntryArr(CMD_NUMBER) + EntryArr(&H47) * EMC_END_OFFSET + 1
                TempDive.Divetime = EntryArr(CMD_BT) + EntryArr(&HA7) * EMC_END_OFFSET
                TempDive.Surfint = Converter.Format.ToSurfaceInterval(TimeSpan.FromMinutes(EntryArr(CMD_SIT) + EntryArr(&H45) * EMC_END_OFFSET))
                ' Depths are stored in quarter units before conversion; for example a raw value of
                ' 200 gives 50 before ToMeter.
                TempDive.Depth = Calculations.Units.ToMeter(((EntryArr(CMD_MAX_DEPTH) + EntryArr(&HA9) * EMC_END_OFFSET) / 4))
                TempDive.DepthAvg = Calculations.Units.ToMeter(((EntryArr(CMD_AVG_DEPTH) + EntryArr(&HAB) * EMC_END_OFFSET) / 4))
                TempDive.Airtemp = Calculations.Units.ToCelsius(EntryArr(CMD_START_TEMP))
                ' Water temperature is stored in half steps offset by 20; for example a raw value
                ' of 100 gives 70 before ToCelsius.
                TempDive.Watertemp = Calculations.Units.ToCelsius(EntryArr(CMD_MIN_TEMP) / 2 + 20)
                If (Common.UnitFeet) Then
                    ' Altitude is stored in steps of 250; for example a raw value of 4 gives 1000
                    ' ft, or its rounded metre value when feet are not in use.
                    TempDive.Altitude = CStr(EntryArr(CMD_ALTITUDE) * 250) & " ft"
                Else
                    TempDive.Altitude = Math.Round(Calculations.Units.ToMeter(EntryArr(CMD_ALTITUDE) * 250)) & " m"
                End If
            Case eCochranType.EMC
                TempDive.Computer = "Cochran EMC"
                Try
                    DiveTime = New Date(2000 + EntryArr(EMC_YEAR), IIf(EntryArr(EMC_MON) = 0, 1, EntryArr(EMC_MON)), IIf(EntryArr(EMC_DAY) = 0, 1, EntryArr(EMC_DAY)), _
                                 EntryArr(EMC_HOUR), EntryArr(EMC_MIN), EntryArr(EMC_SEC))
                    TempDive.Divedate = DiveTime.ToShortDateString
                    TempDive.Entrytime = Converter.Format.ToEntrytime(DiveTime)
                Catch ex2 As Exception
                End Try
                TempDive.Number = EntryArr(EMC_NUMBER) + EntryArr(&H57) * EMC_END_OFFSET + 1
                TempDive.Divetime = EntryArr(EMC_BT) + EntryArr(&H131) * EMC_END_OFFSET
                TempDive.Surfint = Converter.Format.ToSurfaceInterval(TimeSpan.FromMinutes(EntryArr(EMC_SIT) + EntryArr(&H55) * EMC_END_OFFSET))
                TempDive.Depth = Calculations.Units.ToMeter(((EntryArr(EMC_MAX_DEPTH) + EntryArr(&H133) * EMC_END_OFFSET) / 4))
                TempDive.DepthAvg = Calculations.Units.ToMeter(((EntryArr(EMC_AVG_DEPTH) + EntryArr(&H137) * EMC_END_OFFSET) / 4))
                TempDive.Airtemp = Calculations.Units.ToCelsius(EntryArr(EMC_START_TEMP))
                TempDive.Watertemp = Calculations.Units.ToCelsius(EntryArr(EMC_MIN_TEMP) / 2 + 20)
                If (Common.UnitFeet) Then
                    TempDive.Altitude = CStr(EntryArr(EMC_ALTITUDE) * 250) & " ft"
                Else
                    TempDive.Altitude = Math.Round(Calculations.Units.ToMeter(EntryArr(EMC_ALTITUDE) * 250)) & " m"
                End If
                ' EMC entries hold four gas mixes, with O2 and He each stored as two-byte pairs at
                ' a stride of 2.
                For idx = 0 To 3
                    TempTank = New Logbook.Tank(idx)
                    TempTank.O2 = EntryArr(EMC_O2_PERCENT + idx * 2) / 256 + EntryArr(EMC_O2_PERCENT + idx * 2 + 1)
                    TempTank.He = EntryArr(EMC_HE_PERCENT + idx * 2) / 256 + EntryArr(EMC_HE_PERCENT + idx * 2 + 1)
                    TankList.Add(TempTank)
                Next
        End Select
        ' A dive whose sample area is no longer than one sample gets no profile, but while
        ' importing it still counts toward progress here, because ParseProfile would otherwise
        ' raise the event.
        If SamplesSize > Config.SampleSize Then
            If ParseProfiles Then
                If m_PreviewListSel.Contains(m_PreviewList.Count) OrElse m_ImportAll Then
                    ParseProfile(TempDive, EntryArr, SamplesArr, SamplesSize)
                End If
            End If
        Else
            If ParseProfiles Then
                If m_PreviewListSel.Contains(m_PreviewList.Count) OrElse m_ImportAll Then
                    CurCount += 1
                    RaiseEvent ImportProgress(TempDive.Number, AsNr + CurCount, CurCount, Count)
                End If
            End If
        End If
        PreviewDiveList.Add(TempDive)
        ' The preview line is "number - date time". It is built from the file's dive number, not
        ' the number Import assigns.
        m_PreviewList.Add(CStr(TempDive.Number) & " - " & DiveTime.ToShortDateString & " " & DiveTime.ToShortTimeString)
    End Sub

    ''' <summary>
    ''' Walks the decoded sample bytes while keeping running depth, temperature, pressure, gas and
    ''' alarm state. It appends one ProfileBuilder row per depth sample, then stores the finished
    ''' profiles on TempDive and raises the progress event.
    ''' </summary>
    Private Sub ParseProfile(ByRef TempDive As Logbook.Dive, ByVal LogData() As Byte, ByVal Samples() As Byte, ByVal Size As UInteger)
        Dim Advance As UInteger
        Dim PB As New Logbook.ProfileBuilder
        Dim TempDepth As Double = 0
        Dim TempVelocity As Double = 0
        Dim TempTemp As Double = 0
        Dim TempPress As Double = 0
        Dim SampleCounter As UInteger = 0
        Dim Counter As UInteger = 0
        Dim NDL As UInteger = 0
        Dim StopTime As UInteger = 0
        Dim StopDepth As UInteger = 0
        Dim AlarmDeco As Boolean = False
        Dim AscAlarm As Boolean = False
        Dim DescAlarm As Boolean = False
        Dim ApnoeAlarm As Boolean = False
        Dim IsOC As Boolean = False
        Dim TankID As Integer = 0
        Dim CurTankID As Integer = 0
        Dim FirstSample As UInteger = 0
        ' Start values come from the log entry; the running totals are then changed by each
        ' sample. For EMC, start depth is read at offset 42 as low/256 + high.
        Select Case Config.CochranType
            Case eCochranType.GEMINI
                TempDepth = Calculations.Units.ToMeter((LogData(CMD_START_DEPTH) + LogData(CMD_START_DEPTH + 1) * EMC_END_OFFSET) / 4)
                TempTemp = Calculations.Units.ToCelsius(LogData(CMD_START_TEMP))
                TempPress = Calculations.Units.ToBar(LogData(CMD_START_PSI) + LogData(CMD_START_PSI + 1) * EMC_END_OFFSET)
                TempVelocity = (LogData(CMD_START_SGC) + LogData(CMD_START_SGC + 1) * EMC_END_OFFSET) / 2
                PB.Interval = LogData(CMD_PROFILE_INT)
            Case eCochranType.COMMANDER
                TempDepth = Calculations.Units.ToMeter((LogData(CMD_START_DEPTH) + LogData(CMD_START_DEPTH + 1) * EMC_END_OFFSET) / 4)
                TempTemp = Calculations.Units.ToCelsius(LogData(CMD_START_TEMP))
                PB.Interval = LogData(CMD_PROFILE_INT)
            Case eCochranType.EMC
                TempDepth = Calculations.Units.ToMeter(LogData(CMD_START_SGC) / 256 + LogData(CMD_START_SGC + 1))
                TempTemp = Calculations.Units.ToCelsius(LogData(EMC_START_TEMP))
                PB.Interval = LogData(EMC_PROFILE_INT)
                TempVelocity = 0
        End Select

        ' Samples that do not begin with 0x40 open with pre-dive records. Each record is skipped
        ' by its table length plus its code byte, stopping at 0x40, at an event byte or at the
        ' end.
        If Samples(FirstSample) <> &H40 Then
            Do Until FirstSample >= Size OrElse (Samples(FirstSample) And CMD_END_OFFSET) <> 0 OrElse Samples(FirstSample) = &H40
                Advance = GetPreDiveBytes(Samples(FirstSample)) + 1
                FirstSample += Advance
            Loop
        End If

        SampleCounter = FirstSample
        ' A byte with bit 0x80 set is an event; anything else starts a sample of Config.SampleSize
        ' bytes.
        Do Until SampleCounter >= Size
            ' Event bytes change shared state through ParseEvent. They advance by one byte, or
            ' five for the stop-depth events, and do not bump Counter.
            If (Samples(SampleCounter) And CMD_END_OFFSET) <> 0 Then
                ParseEvent(Samples(SampleCounter), CurTankID, IsOC, AlarmDeco, AscAlarm, DescAlarm, ApnoeAlarm, StopDepth, StopTime)
                SampleCounter += GetEventBytes(Samples(SampleCounter)) + 1
            Else
                ' The low six bits are the depth change in quarter units, and bit 0x40 makes it
                ' negative; for example 0x45 gives -1.25.
                TempVelocity = (Samples(SampleCounter) And &H3F) / 4 * If((Samples(SampleCounter) And &H40) <> 0, -1, +1)
                TempDepth += Calculations.Units.ToMeter(TempVelocity)
                Select Case Config.CochranType
                    Case eCochranType.GEMINI
                        ' Gemini rotates extra data across samples by Counter. The second byte of
                        ' every fourth sample (Counter mod 4 = 2) is a pressure change with bit
                        ' 0x80 selecting the sign, and the one after carries temperature.
                        Select Case Counter Mod 4
                            Case 0
                            Case 1
                            Case 2
                                If SampleCounter < Samples.Length - 1 Then
                                    ' A change byte of 0x84 lowers the pressure by ToBar(1) and
                                    ' 0x04 raises it by the same amount. The bound check keeps the
                                    ' second byte inside the array.
                                    TempPress -= Calculations.Units.ToBar((Samples(SampleCounter + 1) And &H7F) * If((Samples(SampleCounter + 1) And &H80) <> 0, 1, -1) / 4)
                                End If
                            Case 3
                                If SampleCounter < Samples.Length - 1 Then
                                    TempTemp = Calculations.Units.ToCelsius(Samples(SampleCounter + 1) / 2 + 20)
                                End If
                        End Select
                    Case eCochranType.COMMANDER
                        Select Case Counter Mod 2
                            Case 0
                            Case 1
                                If SampleCounter < Samples.Length - 1 Then
                                    TempTemp = Calculations.Units.ToCelsius(Samples(SampleCounter + 1) / 2 + 20)
                                End If
                        End Select

                    Case eCochranType.EMC
                        Select Case Counter Mod 2
                            Case 0
                            Case 1
                                If SampleCounter < Samples.Length - 1 Then TempTemp = Calculations.Units.ToCelsius(Samples(SampleCounter + 1) / 2 + 20)
                        End Select
                        ' Mod binds looser than multiplication, so this is Counter Mod 24 and the
                        ' cases fire once every 24 samples.
                        Select Case Counter Mod 4 * 6
                            Case 20
                                If AlarmDeco Then
                                    ' Stop time or NDL is built from the bytes at +2 and +5 as low
                                    ' + high*256 + 1. Stop times above 500 are ignored, so the
                                    ' previous stop time remains.
                                    If SampleCounter < Samples.Length - 5 Then Advance = Samples(SampleCounter + 2) + Samples(SampleCounter + 5) * EMC_END_OFFSET + 1
                                    If Advance <= 500 Then
                                        StopTime = Advance
                                    End If
                                    NDL = 0
                                Else
                                    If SampleCounter < Samples.Length - 5 Then NDL = Samples(SampleCounter + 2) + Samples(SampleCounter + 5) * EMC_END_OFFSET + 1
                                    ' NDL is capped at 599.
                                    If (NDL > 599) Then NDL = 599
                                    StopTime = 0
                                End If
                            Case 22
                                If AlarmDeco Then NDL = 0
                            Case Else
                        End Select
                    Case Else

                End Select
                ' GetTankID is only called while the selected gas index exists in TankList, so a
                ' Gemini with one mix keeps its last TankID after a gas 1 or gas 2 event.
                If TankList.Count > CurTankID Then TankID = GetTankID(TempDive, TankList(CurTankID).O2, TankList(CurTankID).He, IsOC)
                PB.Append1(TempDepth, AlarmDeco, False, AscAlarm, DescAlarm, ApnoeAlarm)
                PB.Append2(TempTemp, TempPress, TankID, 0)
                PB.Append4(NDL, StopTime, CInt(Calculations.Units.ToMeter(StopDepth)))
                SampleCounter += Config.SampleSize
                ' Near the end of the samples the loop stops at the first shallow reading. The
                ' window is SampleSize*600/Interval bytes; for example SampleSize 2 and Interval 2
                ' give the last 600 bytes.
                If SampleCounter >= Size - Config.SampleSize * 600 / PB.Interval Then
                    If TempDepth <= 1.5 Then Exit Do
                End If
                Counter += 1
            End If
        Loop
        ' These finishing calls run before CalcValues and before any profile is read from PB.
        PB.EnsureZeroDepthEnd()
        PB.FixZeroValuesAtStart()

        PB.CalcValues()

        TempDive.ProfileInt = PB.Interval
        TempDive.Profile = PB.Profile(Logbook.Dive.eProfile.PROFILE_DEPTH)
        TempDive.Profile2 = PB.Profile(Logbook.Dive.eProfile.PROFILE_TEMP)

        ' The pressure profile and the start and end pressures are kept only when the samples
        ' produced pressure data.
        If Not PB.IsEmptyProfile(Logbook.Dive.eProfile.PROFILE_PRESSURE1) Then
            TempDive.Profile4 = PB.Profile(Logbook.Dive.eProfile.PROFILE_PRESSURE1)
        End If

        If PB.MaxPress1(True) > 0 Then
            TempDive.PresS = PB.MaxPress1(True)
            TempDive.PresE = PB.MinPress1(True)
        End If

        ' Profile dives report progress here, since ParseDive only reports dives without samples.
        CurCount += 1
        RaiseEvent ImportProgress(TempDive.Number, AsNr + CurCount, CurCount, Count)
    End Sub


    ''' <summary>
    ''' Updates the ByRef state that ParseProfile carries between samples. Codes listed as unknown,
    ''' and codes not listed at all, change nothing.
    ''' </summary>
    Private Sub ParseEvent(ByVal DiveEvent As Byte, ByRef TankID As Integer, ByRef CCR As Boolean, ByRef AlarmDeco As Boolean, ByRef AlarmAsc As Boolean, ByRef AlarmDesc As Boolean, ByRef AlarmWork As Boolean, ByRef StopDepth As UInteger, ByRef StopTime As UInteger)
        Select Case DiveEvent
            Case &HA8, &HA9, &HAA, &HAC, &HBD, &HBE, &HBF, &HC0, &HC2, &HC3, &HC4, &HC6, &HC7, &HC8, &HC9, &HCA, &HCB, &HCC, &HCE, &HCF, _
                 &HD1, &HD2, &HD3, &HD4, &HD5, &HD7, &HD9, &HDA, &HE2, &HE4, &HE6, &HE7, &HE8, &HEE, &HF1, &HF2, &HF4, &HF5
                'Unknown Events
            Case &HC5 'Deco Start
                AlarmDeco = True
            Case &HDB 'Deco Stop
                AlarmDeco = False
            Case &HAD 'Deeper Stop
                StopDepth += 10
            Case &HAB 'Shallower Stop
                ' StopDepth moves in steps of 10 and never drops below 0, because it is unsigned.
                If StopDepth >= 10 Then StopDepth -= 10
            Case &HC1 'Ascent Alarm Start
                AlarmAsc = True
            Case &HCD 'Selected Gas 2
                ' TankID here is the index into TankList that ParseProfile reads.
                TankID = 2
            Case &HD0 'Apnea Alarm Start
                AlarmWork = True
            Case &HD6 'Descent Alarm Start
                AlarmDesc = True
            Case &HD8 'Low Ambient Resolved
                AlarmDeco = False
            Case &HE1 'Ascent Alarm End
                AlarmAsc = False
            Case &HE3 'CCR Disabled
                CCR = False
            Case &HE5 'CCR Enabled
                CCR = True
            Case &HEF 'Selected Gas 1
                TankID = 1
            Case &HF0 'Apnea Alarm Stop
                AlarmWork = False
            Case &HF3 'Selected Gas 0
                TankID = 0
            Case &HF6 'Descent Alarm Stop
                AlarmDesc = False
        End Select
    End Sub

    ''' <summary>
    ''' Adds the key byte to each input byte modulo 256, for indices StartOffset to EndOffset-1 at
    ''' the same positions in DestBuffer. The key position starts at Offset and wraps to 0 when it
    ''' reaches Modulus. It returns the sum of the decoded bytes, and stops early at Size.
    ''' </summary>
    Private Function Decode(ByVal StartOffset As UInteger, ByVal EndOffset As UInteger, ByVal DecryptKey() As Byte, _
    ByVal Offset As UInteger, ByVal Modulus As UInteger, ByVal Buffer() As Byte, ByVal Size As UInteger, ByRef DestBuffer() As Byte) As UInteger
        Dim i As UInteger
        Decode = 0
        Dim Temp As UInteger
        ' For example, input 250 with key byte 10 gives 260, wrapped to 4.
        For i = StartOffset To EndOffset - 1
            Temp = DecryptKey(Offset)
            Offset += 1
            If i >= Size Then Return Decode
            ' The key index is advanced before the wrap test, so key positions cycle through 0 to
            ' Modulus-1.
            If Offset = Modulus Then Offset = 0
            Temp += Buffer(i)
            If Temp > 255 Then Temp -= 256
            DestBuffer(i) = CByte(Temp)
            Decode += Temp
        Next
    End Function

    ''' <summary>
    ''' Returns the payload length of a pre-dive record code for the current model. The caller adds
    ''' one for the code byte itself.
    ''' </summary>
    Private Function GetPreDiveBytes(ByVal Code As Byte) As Integer
        Dim Result As Integer = 0
        Dim i As Integer = 0

        Dim CodesGemini(,) As Integer = {
            {0, 10},
            {2, 17},
            {8, 18},
            {9, 18},
            {12, 18},
            {13, 18},
            {14, 18},
            {-1, 0}}

        Dim CodesCommander(,) As Integer = {
            {0, 16},
            {1, 20},
            {2, 17},
            {3, 16},
            {6, 18},
            {7, 18},
            {8, 18},
            {9, 18},
            {10, 18},
            {11, 20},
            {12, 18},
            {13, 18},
            {14, 18},
            {16, 20},
            {-1, 0}}

        Dim CodesEMC(,) As Integer = {
            {0, 18},
            {1, 22},
            {2, 19},
            {3, 18},
            {6, 20},
            {7, 20},
            {10, 20},
            {11, 20},
            {15, 18},
            {16, 20},
            {-1, 0}}

        ' Each table is searched linearly, and the -1 row ends the search. An unknown code gives
        ' 0, so the caller steps over just the code byte.
        Select Case Config.CochranType
            Case eCochranType.GEMINI
                Do Until CodesGemini(i, 0) = Code OrElse CodesGemini(i, 0) = -1
                    i += 1
                Loop
                Result = CodesGemini(i, 1)
            Case eCochranType.COMMANDER
                Do Until CodesCommander(i, 0) = Code OrElse CodesCommander(i, 0) = -1
                    i += 1
                Loop
                Result = CodesCommander(i, 1)
            Case eCochranType.EMC
                Do Until CodesEMC(i, 0) = Code OrElse CodesEMC(i, 0) = -1
                    i += 1
                Loop
                Result = CodesEMC(i, 1)
            Case Else
                Result = 0
        End Select
        Return Result
    End Function


    ''' <summary>
    ''' Returns the number of bytes that follow an event code. The two stop-depth events carry 4,
    ''' and every other event carries none.
    ''' </summary>
    Private Function GetEventBytes(ByVal DiveEvent As Byte) As UInteger
        Select Case DiveEvent
            Case &HAB, &HAD
                Return 4
            Case Else
                Return 0
        End Select
    End Function
End Class
End Namespace
