' Reads dive logs from an Uwatec Memomouse, either live through a Libdivecomputer wrapper or by
' replaying a saved binary dump, and turns the raw bytes into logbook Dive records. Download
' builds a fresh wrapper from the base-class settings and clears the dive list. It then either
' replays the file or starts the device transfer with a watchdog timer running. When the wrapper
' signals completion, the timer stops and the wrapper's Data buffer goes to ReadDives. ReadDives
' keeps only records matching the first serial number, orders them by timestamp and numbers them.
' MemomouseProperties carries the serial and Aladin type found there and exposes them as the
' computer description.
Option Strict Off

Imports Alrevo.Logbook

Namespace Alrevo.Download

Public Class Memomouse
    Inherits DownloadBase

    Public Event DownloadComplete()
    Public Event Connected()
    Public Event Disconnected()
    Public Event DownloadStatus(ByVal msgStatus As Integer, ByVal dlPercent As Integer)
    Public Event DownloadError(ByVal ErrNr As Integer)

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below attach. SetupLibDC replaces the instance on
    ''' each download, and assigning a WithEvents field moves those handlers to the new object.
    ''' </summary>
    WithEvents LibDC As Libdivecomputer
    WithEvents Timer1 As Timer
    ''' <summary>
    ''' Watchdog countdown in timer ticks. With an 80 ms interval, 10 ticks means about 800 ms
    ''' without a device status update before Disconnected is raised.
    ''' </summary>
    Private TimerVar As Integer


    Private m_OnlyNewDives As Boolean
    Private m_ModelXZ As Import.AladinShared.eAladinXZ
    ''' <summary>
    ''' Assumed tank pressure at the start of every dive. The end pressure is derived by subtracting
    ''' each record's pressure byte from it.
    ''' </summary>
    Private m_StartPressure As Integer
    Private m_DiveComputer As New MemomouseProperties
    ''' <summary>
    ''' Raw timestamps of the dives that were kept, one entry per distinct timestamp, sorted
    ''' ascending once parsing finishes.
    ''' </summary>
    Private m_TimestampList As New List(Of UInt32)


    '###############################################################################
    '#####################        Propieties             ###########################
    '###############################################################################

    <ComponentModel.DefaultValue(200)>
    Public Property StartPressure() As Integer
        Get
            Return m_StartPressure
        End Get
        Set(ByVal value As Integer)
            m_StartPressure = value
        End Set
    End Property

    ''' <summary>
    ''' DefaultValue only informs designers and property grids; the real defaults are assigned in
    ''' the constructor, so the two places must be kept in step.
    ''' </summary>
    <ComponentModel.DefaultValue(GetType(Import.AladinShared.eAladinXZ), "X")>
    Public Property ModelXZ() As Import.AladinShared.eAladinXZ
        Get
            Return m_ModelXZ
        End Get
        Set(ByVal value As Import.AladinShared.eAladinXZ)
            m_ModelXZ = value
        End Set
    End Property

    <ComponentModel.DefaultValue(False), ComponentModel.Browsable(False)>
    Public Property OnlyNewDives() As Boolean
        Get
            Return m_OnlyNewDives
        End Get
        Set(ByVal value As Boolean)
            m_OnlyNewDives = value
        End Set
    End Property

    <ComponentModel.Browsable(False)>
    Public Property DiveComputer() As MemomouseProperties
        Get
            Return m_DiveComputer
        End Get
        Set(ByVal value As MemomouseProperties)
            m_DiveComputer = value
        End Set
    End Property

    <ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property DiveComputerName() As String
        Get
            ' Reflects the Aladin type parsed by the most recent ReadDives.
            Return m_DiveComputer.ComputerName
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property TimestampList As List(Of UInt32)
        Get
            Return m_TimestampList
        End Get
    End Property


#Region "Constructors"
    Public Sub New()
        m_PortName = ""
        m_OnlyNewDives = False
        ' Output and input point at the same file, so a dump written during a live download can
        ' later be replayed with ReadFromBinary.
        m_BinaryOutputfile = Common.AppDataPath & "Memomouse.bin"
        m_BinaryInputfile = Common.AppDataPath & "Memomouse.bin"
        m_WriteToBinary = False
        m_ReadFromBinary = False


        m_StartPressure = 200
        m_ModelXZ = Import.AladinShared.eAladinXZ.X

        ' The timer stays off until a live device download starts, so the Disconnected watchdog
        ' only runs during a transfer.
        Timer1 = New Timer
        Timer1.Enabled = False
        Timer1.Interval = 80
        TimerVar = 10
    End Sub
#End Region


    '###############################################################################
    '#####################     User Functions            ##########################
    '###############################################################################

    Private Sub SetupLibDC()
        ' A new wrapper per download, loaded with the port, logging and binary settings inherited
        ' from DownloadBase.
        LibDC = New Libdivecomputer

        LibDC.PortName = m_PortName
        LibDC.WriteToLogfile = m_WriteToLogfile
        LibDC.Logfile = m_Logfile
        LibDC.WriteToBinary = m_WriteToBinary
        LibDC.ReadFromBinary = m_ReadFromBinary
        LibDC.BinaryOutputfile = m_BinaryOutputfile
        LibDC.BinaryInputfile = m_BinaryInputfile
    End Sub

    Public Overloads Sub Download()
        SetupLibDC()

        m_DiveList.Clear()

        ' When replaying, ReadBinary parses synchronously and raises DownloadComplete itself; the
        ' watchdog timer is not started.
        If m_ReadFromBinary = True Then
            ReadBinary()
        Else
            Timer1.Enabled = True

            ' Status codes used in this class: 1 for initialising, 2 for reading the binary file,
            ' and 4 for device transfer progress.
            RaiseEvent DownloadStatus(1, 0)
            LibDC.DownloadUwatecMemomouse()
        End If
    End Sub

    Public Overloads Sub Download(ByVal Timestamp As Integer)
        SetupLibDC()

        m_DiveList.Clear()

        If m_ReadFromBinary = True Then
            ReadBinary()
        Else
            Timer1.Enabled = True

            RaiseEvent DownloadStatus(1, 0)
            ' Differs from the parameterless overload only in passing Timestamp on to the wrapper.
            LibDC.DownloadUwatecMemomouse(Timestamp)
        End If
    End Sub

    '###############################################################################
    '#####################   Private Helper Functions     ##########################
    '###############################################################################
    Private Sub ReadDives(ByVal ArrDives() As Byte)
        Dim DebugMode As Boolean = False

        Dim AladinType As Import.AladinShared.AladinType

        Dim ProfileStart As Integer
        Dim ProfileLength As Integer
        Dim ProfileData() As Byte
        Dim CurrDive As Dive
        Dim ProfileParser As Logbook.ProfileBuilder
        Dim DiveDate As Date
        Dim Pres As Double
        Dim SortDives As New SortedDictionary(Of Double, Dive)

        Dim CurrentSerial As Long
        Dim CurrentDiveTime As Double

        'Fix the problem that in the memomouse can be dives from different wrist-computers
        'stored. Important is the highest DiveTime at the end of the dive. Therefore,
        'the depth is needed an the first serialnumber.
        CurrentDiveTime = System.BitConverter.ToUInt32(ArrDives, 1)

        ' The serial number in bytes 5 to 7 and the type byte at 8 belong to the first record.
        ' Records carrying any other serial are skipped by the loop.
        m_DiveComputer.Serial = Import.AladinShared.GetSerialNumber(ArrDives(5), ArrDives(6), ArrDives(7))
        m_DiveComputer.AladinType = Import.AladinShared.GetAladinType(ArrDives(8), m_ModelXZ)

        'Starting at Byte 5, because before is the first serialnumber
        ProfileStart = 5
        m_DiveList.Clear()
        SortDives.Clear()
        m_TimestampList.Clear()

        ' Scans forward one byte at a time. Wherever the three bytes at the current position match
        ' the serial and at least 18 bytes remain, a record is parsed; otherwise the position
        ' simply advances by one.
        Do While ProfileStart < ArrDives.Length
            'Read the next dive from the memomouse
            'Check the next serial to determine if the dive belongs to last Aladin
            If ProfileStart < ArrDives.Length - 2 Then
                CurrentSerial = Import.AladinShared.GetSerialNumber(ArrDives(ProfileStart), ArrDives(ProfileStart + 1), ArrDives(ProfileStart + 2))
            End If
            ' Record layout relative to ProfileStart: 0 to 2 serial, 3 type, 4 flags, 5 dive time,
            ' 6 and 7 depth, 8 and 9 surface interval, 10 pressure, 11 to 14 timestamp, 15
            ' temperature, 16 and 17 profile length, then the profile bytes.
            If CurrentSerial = m_DiveComputer.Serial AndAlso ProfileStart <= ArrDives.Length - 18 Then

                CurrDive = New Dive
                AladinType = Import.AladinShared.GetAladinType(ArrDives(ProfileStart + 3), m_ModelXZ)
                Import.AladinShared.ParseHeaderFlags(CurrDive, ArrDives(ProfileStart + 4))

                ' The byte is read as two decimal digits through its hex text, so 0x45 becomes
                ' "45" and then 45. The += keeps any value ParseHeaderFlags already stored.
                CurrDive.Divetime += CInt(Hex(ArrDives(ProfileStart + 5)))
                CurrDive.Depth = Math.Round(Import.AladinShared.GetDepth(ArrDives(ProfileStart + 6), ArrDives(ProfileStart + 7)), 1)
                Dim Surfint As TimeSpan = Import.AladinShared.GetSurfaceInterval(ArrDives(ProfileStart + 8), ArrDives(ProfileStart + 9))
                ' Whole days are counted into the hours, so 25 h 10 min shows as 25:10.
                CurrDive.Surfint = CInt(Math.Floor(Surfint.TotalHours)).ToString("00") & ":" & Surfint.Minutes.ToString("00")


                Pres = ArrDives(ProfileStart + 10)
                ' Type code 28 scales the pressure byte. For example, a byte of 40 becomes 55, so
                ' with a 200 start pressure the end pressure is 145.
                If AladinType.TypeCode = 28 Then Pres *= 1.375
                Pres = m_StartPressure - Pres
                CurrDive.PresS = CType(m_StartPressure, Double)
                CurrDive.PresE = Math.Round(Pres, 0)

                'UwatecMemomouse time stamps have a consant offset to the temperature stamps of alreVo 
                'and must be adjusted (only Smart mode)
                Dim TimeStamp As Double = CType(System.BitConverter.ToUInt32(ArrDives, ProfileStart + 11), Double)

                DiveDate = Import.AladinShared.GetDate(TimeStamp - CurrentDiveTime, Now)
                CurrDive.Divedate = DiveDate
                CurrDive.Entrytime = Converter.ToEntrytime(DiveDate)
                CurrDive.Watertemp = Math.Round(Import.AladinShared.GetTemperature(ArrDives(ProfileStart + 15)), 1)

                ' A profile length of 0 leaves the dive without profile, interval or deco data.
                ProfileLength = System.BitConverter.ToUInt16(ArrDives, ProfileStart + 16)

                If ProfileLength > 0 Then
                    ReDim ProfileData(0 To ProfileLength - 1)
                    ' Profile bytes start right after the 18-byte header. A length running past
                    ' the end of the buffer makes Array.Copy throw, which ends the parse.
                    Array.Copy(ArrDives, ProfileStart + 18, ProfileData, 0, ProfileLength)
                    ProfileParser = Import.AladinShared.ParseProfile(Logbook.Divespec.eComputer.UwatecMemomouse, AladinType, ProfileData)(0)
                    CurrDive.Profile = ProfileParser(1)
                    CurrDive.ProfileInt = ProfileParser.Interval
                    CurrDive.Deco = ProfileParser.DecoDive
                End If

                ' The timestamp is the dictionary key, so when two records share a timestamp the
                ' first one is kept and later ones are dropped.
                If SortDives.ContainsKey(TimeStamp) = False Then
                    SortDives.Add(TimeStamp, CurrDive)
                    m_TimestampList.Add(CType(TimeStamp, UInt32))
                End If

                ' With the increment below this moves past the 18-byte header and the profile to
                ' the next record.
                ProfileStart += 17 + ProfileLength
            End If
            ' For example, a record at position 5 with 100 profile bytes leaves the scan at 123,
            ' the first byte after that record.
            ProfileStart += 1
        Loop

        'Add all dives that have been read from memomouse to the list of dives
        'The Number is set according to sort order based on starttimes

        For Each de As KeyValuePair(Of Double, Dive) In SortDives
            ' SortedDictionary enumerates in ascending timestamp order, so numbering starts at 1
            ' with the oldest raw timestamp. Item(de.Key) and de.Value are the same Dive object.
            SortDives.Item(de.Key).Number = m_DiveList.Count + 1
            m_DiveList.Add(de.Value)
        Next

        ' After sorting, the list holds the same timestamps in the same order as the numbered dive
        ' list.
        m_TimestampList.Sort()

    End Sub


    '###############################################################################
    '#####################   Events & Timers              ##########################
    '###############################################################################

    Private Sub LibDC_DataBlockReceived(ByVal BinData() As Byte, ByVal Fingerprint() As Byte) Handles LibDC.DataBlockReceived

    End Sub

    Private Sub LibDC_StatusUpdate(ByVal Progress As Integer, ByVal Message As Libdivecomputer.StatusMessage) Handles LibDC.StatusUpdate
        ' Initialize is reported as status 1. Every DeviceForEach update resets the watchdog and
        ' raises Connected, and updates with non-zero progress also report status 4.
        Select Case Message
            Case Libdivecomputer.StatusMessage.Initialize
                RaiseEvent DownloadStatus(1, Progress)

            Case Libdivecomputer.StatusMessage.DeviceForEach
                If Progress = 0 Then
                    TimerVar = 10
                    RaiseEvent Connected()
                Else
                    TimerVar = 10
                    RaiseEvent Connected()
                    RaiseEvent DownloadStatus(4, Progress)
                End If
        End Select
    End Sub

    Private Sub LibDC_DownloadComplete(ByVal Status As Libdivecomputer.DeviceStatusEnum) Handles LibDC.DownloadComplete
        ' The timer is stopped before parsing so Disconnected cannot fire while ReadDives runs.
        Timer1.Enabled = False

        If Status = Libdivecomputer.DeviceStatusEnum.DC_STATUS_SUCCESS Then
            ReadDives(LibDC.Data)
            RaiseEvent DownloadComplete()
        Else
            ' The status enum is handed to an Integer event parameter through an implicit
            ' conversion, which Option Strict Off permits.
            RaiseEvent DownloadError(Status)
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        TimerVar -= 1
        ' Once the countdown reaches zero it restarts at 10, so Disconnected repeats about every
        ' 800 ms for as long as no status updates arrive.
        If TimerVar <= 0 Then TimerVar = 10 : RaiseEvent Disconnected()
    End Sub



    '###############################################################################
    '#####################          Testing                ##########################
    '###############################################################################

    Private Sub ReadBinary()
        Dim FS As System.IO.FileStream
        Dim BR As System.IO.BinaryReader


        ' A blank or missing input path returns before any event is raised, so callers receive
        ' neither DownloadComplete nor DownloadError.
        If m_BinaryInputfile = "" Then Return
        If System.IO.File.Exists(m_BinaryInputfile) = False Then Return


        RaiseEvent DownloadStatus(2, 0)

        FS = New System.IO.FileStream(m_BinaryInputfile, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Try
            BR = New System.IO.BinaryReader(FS)
            ' Reads the whole file into one buffer, which is parsed in the same format as the
            ' wrapper's Data.
            ReadDives(BR.ReadBytes(CInt(FS.Length)))
            BR.Close()
        Finally
            FS.Close()
        End Try

        RaiseEvent DownloadComplete()
    End Sub

End Class


''' <summary>
''' Describes the connected computer through IDiveComputer. The name and ID come from the Aladin
''' type that ReadDives stores, so both reflect the most recent parse.
''' </summary>
Public Class MemomouseProperties
    Implements IDiveComputer

    Private m_Interval As Integer = 20 'Hardcoding the Interval is not good!
    Private m_Serial As Long
    Private m_AladinType As Import.AladinShared.AladinType

    <ComponentModel.Category("Aladin Information")>
    Public ReadOnly Property ComputerName() As String Implements IDiveComputer.ComputerName
        Get
            Return m_AladinType.Name
        End Get
    End Property

    <ComponentModel.Category("Aladin Information")>
    Public ReadOnly Property ComputerID() As Integer Implements IDiveComputer.ComputerID
        Get
            ' The numeric Aladin type code; it is the same code that ReadDives compares against 28
            ' when scaling the pressure byte.
            Return m_AladinType.TypeCode
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property Interval() As Integer Implements IDiveComputer.Interval
        Get
            Return m_Interval
        End Get
    End Property

    <ComponentModel.Category("Aladin Information")>
    <ComponentModel.ReadOnly(True)>
    Public Property Serial() As Long
        Get
            Return m_Serial
        End Get
        Set(ByVal value As Long)
            m_Serial = value
        End Set
    End Property

    <ComponentModel.Browsable(False)>
    Public Property AladinType() As Import.AladinShared.AladinType
        Get
            Return m_AladinType
        End Get
        Set(ByVal value As Import.AladinShared.AladinType)
            m_AladinType = value
        End Set
    End Property

End Class

End Namespace
