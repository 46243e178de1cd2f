' Reads a binary dive logbook file in two passes: a preview pass that lists each record as dive
' number plus date, and an import pass that turns the chosen records into Logbook.Dive objects for
' the shared list or table of ImportBase. Records vary in length, so both passes walk the file in
' order and skip unwanted fields byte for byte. Import selects records by their zero-based
' position, which must match the preview order in m_PreviewListSel. When importing all, Import
' takes its progress total from m_PreviewList, so CreatePreview should run first. For each
' imported dive, an optional ".add" file beside the import file adds more details, and flag bytes
' become localized comment text.
Option Explicit On

Imports System
Imports Microsoft.VisualBasic
Imports System.IO
Namespace Alrevo.Import
Public Class DataTrak
    Inherits ImportBase

    ''' <summary>
    ''' Raised once per imported dive with the record's own dive number, the assigned logbook
    ''' number, the running count and the expected total.
    ''' </summary>
    Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
    ''' <summary>
    ''' Raised when a record marker does not match; the pass then stops at that point and no
    ''' exception is thrown.
    ''' </summary>
    Public Event ImportError(ByVal ErrorMessage As String)

    ''' <summary>
    ''' Pressure used as the tank start value, because the main record stores only the amount
    ''' consumed. The DefaultValue attribute is designer metadata only; the field initializer
    ''' supplies the actual 200.
    ''' </summary>
    Private m_StartPressure As Integer = 200

    <System.ComponentModel.DefaultValue(200)>
    Public Property StartPressure() As Integer
        Get
            Return m_StartPressure
        End Get
        Set(ByVal value As Integer)
            m_StartPressure = value
        End Set
    End Property

    ''' <summary>
    ''' Passed to AladinShared.GetAladinType together with each record's type byte to choose the
    ''' computer model.
    ''' </summary>
    Private m_ModelXZ As AladinShared.eAladinXZ = AladinShared.eAladinXZ.X

    <System.ComponentModel.DefaultValue(GetType(AladinShared.eAladinXZ), "X")>
    Public Property ModelXZ() As AladinShared.eAladinXZ
        Get
            Return m_ModelXZ
        End Get
        Set(ByVal value As AladinShared.eAladinXZ)
            m_ModelXZ = value
        End Set
    End Property

    ''' <summary>
    ''' These switches decide which flag groups are written as text into the dive comments;
    ''' DivetypeToComments covers both the dive type byte and the computer settings byte.
    ''' </summary>
    Private m_DivetypeToComments As Boolean = True
    Private m_ActivitiesToComments As Boolean = True
    Private m_AlarmToComments As Boolean = True

    Public Property DivetypeToComments() As Boolean
        Get
            Return m_DivetypeToComments
        End Get
        Set(ByVal value As Boolean)
            m_DivetypeToComments = value
        End Set
    End Property

    Public Property ActivitiesToComments() As Boolean
        Get
            Return m_ActivitiesToComments
        End Get
        Set(ByVal value As Boolean)
            m_ActivitiesToComments = value
        End Set
    End Property

    Public Property AlarmToComments() As Boolean
        Get
            Return m_AlarmToComments
        End Get
        Set(ByVal value As Boolean)
            m_AlarmToComments = value
        End Set
    End Property

    ''' <summary>
    ''' Set only by CreatePreview, from the file header; it is not checked against the number of
    ''' records actually found.
    ''' </summary>
    Private m_DivesInLogbook As Integer

    Public ReadOnly Property DivesInLogbook() As Integer
        Get
            Return m_DivesInLogbook
        End Get
    End Property

    ''' <summary>
    ''' Also filled only by CreatePreview; Import skips these header bytes.
    ''' </summary>
    Private m_AladinSerial As Long

    Public ReadOnly Property AladinSerial() As Long
        Get
            Return m_AladinSerial
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Overrides Sub CreatePreview()

        Dim BinaryIn As System.IO.BinaryReader
        Dim ImportStream As System.IO.FileStream
        Dim PreviewString As String
        Dim DefaultTime As New DateTime(1600, 1, 1)
        Dim bData As Byte()

        ImportStream = New System.IO.FileStream(m_ImportFile, IO.FileMode.Open, IO.FileAccess.Read)
        BinaryIn = New System.IO.BinaryReader(ImportStream, System.Text.Encoding.Default)
        Try
        ClearPreview()

        ' The file must start with the 16-bit value 161; otherwise only ImportError is raised and
        ' the preview stays empty.
        If BinaryIn.ReadUInt16 = 161 Then
            ' Check Aladin-Serial
            bData = BinaryIn.ReadBytes(3)
            ' The three serial bytes are passed in reverse order of reading.
            m_AladinSerial = AladinShared.GetSerialNumber(bData(2), bData(1), bData(0))
            BinaryIn.ReadByte()  ' Battery Status
            m_DivesInLogbook = BinaryIn.ReadInt16 ' Dives in Log
            BinaryIn.ReadInt32()  ' Aladin Code
            ' Stops once at most one byte remains, so a single trailing byte is never read as a
            ' record.
            While Not (ImportStream.Position >= ImportStream.Length - 1)
                If BinaryIn.ReadUInt16 <> 160 Then
                    RaiseEvent ImportError("Error reading file (Byte 160 not found)")
                    Exit While
                End If
                ' Dates are stored as a day count from 1 January 1600, so a count of 0 gives that
                ' date itself.
                PreviewString = DefaultTime.AddDays(BinaryIn.ReadUInt32).ToShortDateString
                BinaryIn.ReadBytes(2) ' Time of day
                ' Each ReadByte/ReadBytes pair reads a one-byte length and skips that many bytes,
                ' covering the location and place strings.
                BinaryIn.ReadBytes(BinaryIn.ReadByte)
                BinaryIn.ReadBytes(BinaryIn.ReadByte)
                ' This 21-byte block covers the fixed numeric fields and the four flag bytes that
                ' Import reads one by one.
                BinaryIn.ReadBytes(21) ' Loc+Ort
                BinaryIn.ReadBytes(BinaryIn.ReadByte)
                BinaryIn.ReadBytes(BinaryIn.ReadByte)
                BinaryIn.ReadBytes(BinaryIn.ReadByte)
                BinaryIn.ReadBytes(2)
                ' The record's own dive number is placed first, padded to four digits, so dive 7
                ' becomes "0007 - " followed by the short date.
                PreviewString = BinaryIn.ReadUInt16.ToString("0000") & " - " & PreviewString
                m_PreviewList.Add(PreviewString)
                ' Skips the alarm word's neighbours: 4 unknown bytes, the type byte and 7 more
                ' bytes; the profile block follows with its own 16-bit length.
                BinaryIn.ReadBytes(12)
                BinaryIn.ReadBytes(BinaryIn.ReadUInt16)
            End While
        Else
            RaiseEvent ImportError("Error reading file (Byte 161 not found)")
        End If

        Finally
            BinaryIn.Close()
            ImportStream.Close()
        End Try


    End Sub


    Public Overrides Sub Import()
        Dim BinaryIn As System.IO.BinaryReader
        Dim ImportStream As System.IO.FileStream
        Dim TempDive As Logbook.Dive
        Dim TempProfile As Logbook.ProfileBuilder
        Dim DiveIdx As Integer
        Dim DiveNr As Integer
        Dim DiveNumber As Integer
        Dim ImportCount As Integer
        Dim ImportTotal As Integer
        Dim TempLoc As String
        Dim DefaultTime As New DateTime(1600, 1, 1)
        Dim Comments As String
        Dim TempInteger As Integer
        Dim TempString As String
        Dim TempBitArray As System.Collections.BitArray
        Dim TempTimeSpan As TimeSpan
        Dim Aladin As AladinShared.AladinType

        ImportStream = New System.IO.FileStream(m_ImportFile, IO.FileMode.Open, IO.FileAccess.Read)
        BinaryIn = New System.IO.BinaryReader(ImportStream, System.Text.Encoding.Default)
        Try
        ClearDives()

        ImportCount = 0
        If m_ImportAll Then
            ' Progress total: the whole preview list, or only the selected entries.
            ImportTotal = m_PreviewList.Count
        Else
            ImportTotal = m_PreviewListSel.Count
        End If
        DiveIdx = 0

        If BinaryIn.ReadUInt16 = 161 Then
            ' Skips the serial, battery, dive count and code fields that CreatePreview reads.
            BinaryIn.ReadBytes(10)  'Serial, Battery + Logbook
            While Not (ImportStream.Position >= ImportStream.Length - 1)
                ' DiveIdx counts every record, selected or not, so it matches the position of the
                ' preview entry.
                If m_PreviewListSel.Contains(DiveIdx) Or m_ImportAll Then

                    TempDive = New Logbook.Dive

                    ' Provisional number shown in the progress event; it is replaced by the value
                    ' returned from AddDiveToTable when the dive is added to the table.
                    DiveNr = GetLastDiveNumber() + 1
                    TempDive.Number = DiveNr
                    DiveNumber = DiveIdx + 1

                    If BinaryIn.ReadUInt16 <> 160 Then
                        RaiseEvent ImportError("Error reading file (Byte 160 not found)")
                        Exit While
                    End If

                    TempDive.Divedate = DefaultTime.AddDays(BinaryIn.ReadUInt32)

                    ' The value 32767 (Int16.MaxValue) marks a missing field here and in each
                    ' 16-bit field below. Entry time is minutes after midnight, so 630 gives
                    ' 10:30.
                    TempInteger = BinaryIn.ReadUInt16
                    If TempInteger <> Int16.MaxValue Then
                        TempDive.Entrytime = Alrevo.Converter.Format.ToEntrytime(DefaultTime.AddMinutes(TempInteger))
                    End If

                    ' The location text goes through AssignLocation; the place text is stored
                    ' directly after the character mapping.
                    TempLoc = GetString(BinaryIn.ReadString)
                    AssignLocation(TempDive, TempLoc)
                    TempDive.Place = GetString(BinaryIn.ReadString)

                    TempInteger = BinaryIn.ReadByte

                    ' The altitude byte is a class code, which AladinShared converts according to
                    ' the unit setting.
                    If m_ImperialUnits Then
                        TempDive.Altitude = AladinShared.AltitudeImperial(TempInteger)
                    Else
                        TempDive.Altitude = AladinShared.AltitudeMetric(TempInteger)
                    End If

                    TempInteger = BinaryIn.ReadUInt16
                    If TempInteger <> Int16.MaxValue Then
                        TempTimeSpan = TimeSpan.FromMinutes(TempInteger)
                        TempDive.Surfint = Alrevo.Converter.Format.ToSurfaceInterval(TempTimeSpan)
                        ' Any surface interval above zero marks the dive as repetitive; the alarm
                        ' word read later overwrites Rep in every case.
                        If TempTimeSpan.Ticks > 0 Then TempDive.Rep = True
                    End If

                    TempDive.Weather = GetWeatherString(BinaryIn.ReadByte)

                    TempInteger = BinaryIn.ReadUInt16
                    ' Temperatures, tank size, depth and consumption are stored in hundredths, so
                    ' 1850 gives 18.5.
                    If TempInteger <> Int16.MaxValue Then TempDive.Airtemp = TempInteger / 100

                    TempDive.Divesuit = GetDivesuitString(BinaryIn.ReadByte)

                    TempInteger = BinaryIn.ReadUInt16
                    If TempInteger <> Int16.MaxValue Then TempDive.Tanksize = TempInteger / 100

                    TempInteger = BinaryIn.ReadUInt16
                    If TempInteger <> Int16.MaxValue Then TempDive.Depth = TempInteger / 100

                    TempInteger = BinaryIn.ReadUInt16
                    If TempInteger <> Int16.MaxValue Then TempDive.Divetime = TempInteger

                    TempInteger = BinaryIn.ReadUInt16

                    If TempInteger <> Int16.MaxValue Then TempDive.Watertemp = TempInteger / 100

                    TempInteger = BinaryIn.ReadUInt16
                    If TempInteger <> Int16.MaxValue Then
                        ' Assigning back to the Integer rounds the result, so 14960 gives 150 bar
                        ' used, and with a start pressure of 200 the end pressure is 50.
                        TempInteger = TempInteger / 100
                        TempDive.PresS = m_StartPressure
                        TempDive.PresE = m_StartPressure - TempInteger
                    End If


                    'Parse Misc-Data
                    Comments = ""

                    'First Byte Divetype/Water/Dome
                    TempString = ""
                    ' BitArray index 0 is the lowest bit of the first byte. When bits 2 and 3 are
                    ' both set, bit 3 wins and Deco is True; bit 7 likewise wins over bit 6 for
                    ' Water.
                    TempBitArray = New System.Collections.BitArray(BinaryIn.ReadBytes(1))
                    If TempBitArray(2) Then TempDive.Deco = False
                    If TempBitArray(3) Then TempDive.Deco = True
                    If TempBitArray(4) Then TempString = lngDLL.LoadText(16046) & " " & TempString ' "No dome"
                    If TempBitArray(5) Then TempString = lngDLL.LoadText(16045) & " " & TempString ' Dome

                    If TempBitArray(6) Then TempDive.Water = 2
                    If TempBitArray(7) Then TempDive.Water = 1
                    If m_DivetypeToComments Then Comments = Comments & lngDLL.LoadText(16047) & " " & TempString & ControlChars.NewLine 'Divetype

                    'Second Byte Computersettings
                    TempString = ""
                    TempBitArray = New System.Collections.BitArray(BinaryIn.ReadBytes(1))
                    ' Each set bit puts its text in front, so when several bits are set, the text
                    ' of the highest bit comes first.
                    If TempBitArray(0) Then TempString = lngDLL.LoadText(16049) & " " & TempString ' = 1 m/min
                    If TempBitArray(1) Then TempString = lngDLL.LoadText(16048) & " " & TempString ' = Normal
                    If m_DivetypeToComments Then Comments = Comments & lngDLL.LoadText(16050) & " " & TempString & ControlChars.NewLine ' Comp Setting

                    'Third and Fourth Byte Activites
                    TempString = ""
                    ' These two bytes become 16 bits: bits 0–7 form the first activity group and
                    ' bits 8–12 the second.
                    TempBitArray = New System.Collections.BitArray(BinaryIn.ReadBytes(2))
                    If TempBitArray(0) Then TempString = lngDLL.LoadText(16058) & " " & TempString
                    If TempBitArray(1) Then TempString = lngDLL.LoadText(16057) & " " & TempString
                    If TempBitArray(2) Then TempString = lngDLL.LoadText(16056) & " " & TempString
                    If TempBitArray(3) Then TempString = lngDLL.LoadText(16055) & " " & TempString
                    If TempBitArray(4) Then TempString = lngDLL.LoadText(16054) & " " & TempString
                    If TempBitArray(5) Then TempString = lngDLL.LoadText(16053) & " " & TempString
                    If TempBitArray(6) Then TempString = lngDLL.LoadText(16052) & " " & TempString
                    If TempBitArray(7) Then TempString = lngDLL.LoadText(16051) & " " & TempString
                    If m_ActivitiesToComments Then Comments = Comments & lngDLL.LoadText(16059) & " " & TempString & ControlChars.NewLine 'Activites 1

                    TempString = ""
                    If TempBitArray(8) Then TempString = lngDLL.LoadText(16064) & " " & TempString
                    If TempBitArray(9) Then TempString = lngDLL.LoadText(16063) & " " & TempString
                    If TempBitArray(10) Then TempString = lngDLL.LoadText(16062) & " " & TempString
                    If TempBitArray(11) Then TempString = lngDLL.LoadText(16061) & " " & TempString
                    If TempBitArray(12) Then TempString = lngDLL.LoadText(16060) & " " & TempString

                    If m_ActivitiesToComments Then Comments = Comments & lngDLL.LoadText(16065) & " " & TempString & ControlChars.NewLine 'Activites

                    ' The custom activity text is added as read, without the character mapping
                    ' that other strings get.
                    TempString = BinaryIn.ReadString
                    If m_ActivitiesToComments Then Comments = Comments & lngDLL.LoadText(16066) & " " & TempString & ControlChars.NewLine  'Custom Activites


                    TempDive.Buddy = GetString(BinaryIn.ReadString)

                    ' The comment field has a one-byte length, read as raw bytes and decoded by
                    ' the byte overload of GetString.
                    TempDive.Comments = GetString(BinaryIn.ReadBytes(BinaryIn.ReadByte))


                    ' The add file can append text to TempDive.Comments and replace the pressures
                    ' and suit, so it must run before the comments are assembled.
                    If WlogAddFileExists() Then ParseWlogAddFile(TempDive, DiveIdx)

                    ' The free text, including any text added from the add file, goes first,
                    ' followed by a blank line and then the generated flag lines.
                    If TempDive.Comments.Length > 0 Then Comments = TempDive.Comments & ControlChars.NewLine & ControlChars.NewLine & Comments

                    'Alarme
                    TempString = ""
                    TempBitArray = New System.Collections.BitArray(BinaryIn.ReadBytes(2))
                    If TempBitArray(0) Then TempString = lngDLL.LoadText(16070) & " " & TempString

                    ' Bit 1 of the alarm word sets Rep outright, replacing the value derived from
                    ' the surface interval.
                    TempDive.Rep = TempBitArray(1)

                    If TempBitArray(3) Then TempString = lngDLL.LoadText(16069) & " " & TempString
                    If TempBitArray(4) Then TempString = lngDLL.LoadText(16068) & " " & TempString
                    If TempBitArray(5) Then TempString = lngDLL.LoadText(16067) & " " & TempString

                    If m_AlarmToComments Then Comments = Comments & lngDLL.LoadText(16071) & " " & TempString & ControlChars.NewLine

                    TempString = ""
                    ' Bits 14 and 15 are the high bits of the second alarm byte and form a
                    ' separate comment line.
                    If TempBitArray(14) Then TempString = lngDLL.LoadText(16073) & " " & TempString
                    If TempBitArray(15) Then TempString = lngDLL.LoadText(16072) & " " & TempString

                    If m_AlarmToComments Then Comments = Comments & lngDLL.LoadText(16074) & " " & TempString & ControlChars.NewLine

                    TempDive.Comments = Comments

                    ' Replaces the position-based number with the dive number stored in the
                    ' record, which is the number reported in ImportProgress.
                    DiveNumber = BinaryIn.ReadUInt16
                    BinaryIn.ReadUInt32()
                    ' The type byte and ModelXZ together decide the computer name and the profile
                    ' parsing.
                    Aladin = AladinShared.GetAladinType(BinaryIn.ReadByte(), m_ModelXZ)
                    TempDive.Computer = Aladin.Name
                    BinaryIn.ReadBytes(7)

                    TempInteger = BinaryIn.ReadUInt16
                    ' A profile length of 0 leaves the profile empty and keeps the Deco value set
                    ' by the flag byte; otherwise the parsed profile's DecoDive replaces it.
                    If TempInteger > 0 Then
                        TempProfile = AladinShared.ParseProfile(21, Aladin, BinaryIn.ReadBytes(TempInteger))(0)
                        TempDive.Profile = TempProfile.Profile(1)
                        TempDive.ProfileInt = TempProfile.Interval
                        TempDive.Deco = TempProfile.DecoDive
                    End If

                    If m_AddToList Then m_DiveList.Add(TempDive)

                    If m_AddToTable Then
                        ' Dives to update take their IDs from the front of UpdateIDs, one per
                        ' dive; once the list is empty, new rows are added.
                        If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                            DiveNr = AddDiveToTable(TempDive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            DiveNr = AddDiveToTable(TempDive, m_DiveTable)
                        End If
                    End If

                    ImportCount += 1
                    RaiseEvent ImportProgress(DiveNumber, DiveNr, ImportCount, ImportTotal)
                Else
                    ' Skip Dive
                    If BinaryIn.ReadUInt16 <> 160 Then
                        RaiseEvent ImportError("Error reading file (Byte 160 not found)")
                        Exit While
                    End If
                    ' The skipped record follows the same layout: 6 bytes of date and time, the
                    ' two strings, 21 fixed bytes, three length-prefixed fields, 16 fixed bytes,
                    ' then the profile.
                    BinaryIn.ReadBytes(6)
                    BinaryIn.ReadBytes(BinaryIn.ReadByte)
                    BinaryIn.ReadBytes(BinaryIn.ReadByte)
                    BinaryIn.ReadBytes(21) ' Loc+Ort
                    BinaryIn.ReadBytes(BinaryIn.ReadByte)
                    BinaryIn.ReadBytes(BinaryIn.ReadByte)
                    BinaryIn.ReadBytes(BinaryIn.ReadByte)
                    BinaryIn.ReadBytes(16)
                    BinaryIn.ReadBytes(BinaryIn.ReadUInt16)

                End If

                DiveIdx += 1
            End While
        Else
            RaiseEvent ImportError("Error reading file (Byte 161 not found)")
        End If

        Finally
            BinaryIn.Close()
            ImportStream.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Replaces eight characters, such as Chr(148), with German umlauts, ß and the euro sign; all
    ''' other characters are left unchanged.
    ''' </summary>
    Private Function GetString(ByVal InputString As String) As String

        Return InputString.Replace(CStr(Chr(148)), "ö").Replace(CStr(Chr(153)), "Ö").Replace(CStr(Chr(132)), "ä").Replace(CStr(Chr(196)), "Ä").Replace(CStr(Chr(129)), "ü").Replace(CStr(Chr(154)), "Ü").Replace(CStr(Chr(255)), "€").Replace(CStr(Chr(225)), "ß")

    End Function

    ''' <summary>
    ''' Decodes raw bytes with Encoding.Default, then applies the same character mapping as the
    ''' string overload.
    ''' </summary>
    Private Function GetString(ByVal ArrBytes() As Byte) As String

        Dim StrEncoding As System.Text.Encoding
        StrEncoding = System.Text.Encoding.Default

        Return GetString(StrEncoding.GetString(ArrBytes))

    End Function

    ''' <summary>
    ''' Codes 1–6 give localized weather text; 0 and unknown codes give an empty string.
    ''' </summary>
    Private Function GetWeatherString(ByVal ID As Byte) As String
        Select Case ID
            Case 0 : Return ""
            Case 1 : Return lngDLL.LoadText(16033) ' Clear
            Case 2 : Return lngDLL.LoadText(16034) ' Cloudy
            Case 3 : Return lngDLL.LoadText(16035) ' Foggy
            Case 4 : Return lngDLL.LoadText(16036) ' Mist
            Case 5 : Return lngDLL.LoadText(16037) ' Rainy
            Case 6 : Return lngDLL.LoadText(16038) ' Thunderstorm

            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Suit codes 1–6 give localized text; 0 and any other value leave the suit empty.
    ''' </summary>
    Private Function GetDivesuitString(ByVal ID As Byte) As String
        Select Case ID
            Case 1 : Return lngDLL.LoadText(16039) ' Shorty
            Case 2 : Return lngDLL.LoadText(16040) ' 2mm
            Case 3 : Return lngDLL.LoadText(16041) ' 4mm
            Case 4 : Return lngDLL.LoadText(16042) ' 5mm
            Case 5 : Return lngDLL.LoadText(16043) ' 6mm
            Case 6 : Return lngDLL.LoadText(16044) ' 7mm

            Case Else : Return ""
        End Select
    End Function

#Region "WlogAdd-Parser"

    ''' <summary>
    ''' The companion file has the import file's path with its extension changed to "add".
    ''' </summary>
    Private Function WlogAddFileExists() As Boolean
        Return System.IO.File.Exists(Path.ChangeExtension(m_ImportFile, "add"))
    End Function

    ''' <summary>
    ''' Opens the add file anew for each dive and returns True only when a record for DiveIdx was
    ''' read; the return value is not used by Import.
    ''' </summary>
    Private Function ParseWlogAddFile(ByRef TempDive As Logbook.Dive, ByVal DiveIdx As Integer) As Boolean

        Dim BinaryIn As System.IO.BinaryReader
        Dim ImportStream As System.IO.FileStream
        Dim FileName As String
        Dim TempInteger As Integer
        Dim FileSuccessfullyLoaded As Boolean

        FileName = System.IO.Path.ChangeExtension(m_ImportFile, "add")
        ImportStream = New System.IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read)
        BinaryIn = New System.IO.BinaryReader(ImportStream, System.Text.Encoding.Default)
        Try

        Dim DataCount As UInt16

        FileSuccessfullyLoaded = False

        'Check File-Signature
        TempInteger = BinaryIn.ReadUInt16

        ' Only a file starting with the 16-bit value 594 is read; any other file is left unread
        ' and the dive is unchanged.
        If TempInteger = 594 Then
            ' Skip next 6 Bytes
            BinaryIn.ReadBytes(6)

            DataCount = BinaryIn.ReadUInt16
            BinaryIn.ReadBytes(2)

            ' The record count must exceed the zero-based index; otherwise no extra data is added
            ' for this dive.
            If DataCount > DiveIdx Then

                ' Records are 850 bytes long, so index 2 skips 1700 bytes after the 10-byte
                ' header.
                BinaryIn.ReadBytes(DiveIdx * 850)

                ' A 256-byte comment field, padded with NUL characters, which are trimmed before
                ' the text is appended.
                TempDive.Comments = TempDive.Comments & GetString(BinaryIn.ReadBytes(256)).TrimEnd({Chr(0)})

                TempInteger = BinaryIn.ReadUInt16
                ' Weight in hundredths, rounded to one decimal place, so 740 gives 7.4.
                If TempInteger <> Int16.MaxValue Then TempDive.Weight = Math.Round(TempInteger / 100, 1)

                TempInteger = BinaryIn.ReadUInt16
                If TempInteger <> Int16.MaxValue Then
                    If UnitFeet Then
                        ' Visibility in hundredths of a metre, shown as a whole number with a unit
                        ' suffix; 1540 gives "15m", or is converted to feet first.
                        TempDive.VisHor = Math.Round(CDbl(Alrevo.Calculations.Units.ToFeet(CSng(TempInteger / 100)))).ToString & "ft"
                    Else
                        TempDive.VisHor = Math.Round(TempInteger / 100).ToString & "m"
                    End If
                End If

                BinaryIn.ReadBytes(6) ' Skip AirType, Volume, Gas

                ' AirStart,End
                TempInteger = BinaryIn.ReadUInt16
                If TempInteger <> Int16.MaxValue Then
                    TempDive.PresS = TempInteger / 100
                    ' Keeps the consumption from the main record while moving the start: with 200
                    ' assumed and 50 left, a stored 22000 gives 220 start and 70 end.
                    TempDive.PresE = TempDive.PresS - (m_StartPressure - TempDive.PresE)
                End If

                ' The 26-byte suit text is added in parentheses after the suit name taken from the
                ' main record.
                TempDive.Divesuit = Alrevo.Converter.Format.CombineStrings(TempDive.Divesuit, " (", GetString(BinaryIn.ReadBytes(26)).TrimEnd({Chr(0)}), ")")

                FileSuccessfullyLoaded = True
            End If
        End If

        Finally
            BinaryIn.Close()
            ImportStream.Close()
        End Try

        Return FileSuccessfullyLoaded
    End Function

#End Region

End Class
End Namespace
