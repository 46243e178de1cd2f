' Downloads an Aladin dive computer's 2048-byte memory and turns it into computer settings and a
' dive list. Memory comes from one of three sources: the built-in serial reader on a
' BackgroundWorker, the Libdivecomputer wrapper, or a saved binary file. All three fill the shared
' ArrDives buffer and then call ReadDives, which parses the buffer into m_DiveComputer and
' m_DiveList. A timer counts down TimerVar, and each sign of device activity resets it to 10; if
' it runs out, Disconnected is raised. Status codes are passed on through DownloadStatus, and a
' cancelled or failed worker run reports DownloadError(1) and starts the download again.
Imports System.ComponentModel
Imports Alrevo.Import.AladinShared
Imports Alrevo.Converter.Binary
Imports Alrevo.Converter.Format
Imports Alrevo.Logbook

Namespace Alrevo.Download
    Public Class Aladin
        Inherits DownloadBase

        ''' <summary>
        ''' The port is set up and opened only by StartDownload, and ReadDives closes it after a
        ''' successful parse.
        ''' </summary>
        Private WithEvents SerialPort1 As New IO.Ports.SerialPort
        Private WithEvents Timer1 As Timer = New Timer
        ''' <summary>
        ''' Watchdog count that Timer1_Tick lowers once per tick and that the data paths reset to
        ''' 10. With the 10 ms interval set in the constructor, Disconnected fires after 10 ticks
        ''' without activity.
        ''' </summary>
        Private TimerVar As Integer
        Private WithEvents BWorker As New System.ComponentModel.BackgroundWorker
        ''' <summary>
        ''' Holds the whole device memory (2048 bytes). Dive records start at offset 1536, with 12
        ''' bytes each, and computer settings sit in the bytes from 1980 upward.
        ''' </summary>
        Private ArrDives(2047) As Byte
        Private WithEvents LibDC As Libdivecomputer
        ''' <summary>
        ''' Handshake progress from 0 to 4: three 0xAA bytes raise it to 3, and a following 0x00
        ''' raises it to 4.
        ''' </summary>
        Private CounterStart As Integer
        ''' <summary>
        ''' Number of 512-byte blocks already copied into ArrDives; the transfer ends when it
        ''' reaches 4.
        ''' </summary>
        Private CounterBlock As Integer

        Public Event DownloadComplete()
        Public Event Connected()
        Public Event Disconnected()
        Public Event DownloadStatus(ByVal msgStatus As Integer, ByVal dlPercent As Integer)
        Public Event DownloadError(ByVal ErrNr As Integer)

        Public Enum DLEngine
            AlreVo
            Libdivecomputer
        End Enum

        Public Enum UnitTypes
            Unknown
            Metric
            Imperial
        End Enum

        Private m_StartPressure As Integer
        <DefaultValue(200)> _
        Public Property StartPressure() As Integer
            Get
                Return m_StartPressure
            End Get
            Set(ByVal value As Integer)
                m_StartPressure = value
            End Set
        End Property

        Private m_ModelXZ As eAladinXZ
        <DefaultValue(GetType(eAladinXZ), "X")> _
        Public Property ModelXZ() As eAladinXZ
            Get
                Return m_ModelXZ
            End Get
            Set(ByVal value As eAladinXZ)
                m_ModelXZ = value
            End Set
        End Property

        Private m_DownloadEngine As DLEngine
        <DefaultValue(GetType(DLEngine), "AlreVo")> _
        Public Property DownloadEngine() As DLEngine
            Get
                Return m_DownloadEngine
            End Get
            Set(ByVal value As DLEngine)
                m_DownloadEngine = value
            End Set
        End Property

        Private m_DiveComputer As AladinProperties = New AladinProperties
        <System.ComponentModel.Browsable(False)> _
        Public Property DiveComputer() As AladinProperties
            Get
                Return m_DiveComputer
            End Get
            Set(ByVal value As AladinProperties)
                m_DiveComputer = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Overrides ReadOnly Property DiveComputerName() As String
            Get
                Return m_DiveComputer.ComputerName
            End Get
        End Property

        Private m_DiveComputerName As String

        ''' <summary>
        ''' Both binary paths point to the same Aladin.bin, so a dump written with WriteToBinary can
        ''' later be parsed again with ReadFromBinary.
        ''' </summary>
        Public Sub New()
            m_PortName = ""
            m_BinaryOutputfile = Common.AppDataPath & "Aladin.bin"
            m_BinaryInputfile = Common.AppDataPath & "Aladin.bin"
            m_WriteToBinary = False
            m_ReadFromBinary = False
            m_StartPressure = 200
            m_ModelXZ = eAladinXZ.X
            Timer1.Enabled = False
            Timer1.Interval = 10
            Me.TimerVar = 10
            Me.BWorker.WorkerReportsProgress = True
            Me.BWorker.WorkerSupportsCancellation = True
            Me.m_DownloadEngine = DLEngine.AlreVo
        End Sub

        ''' <summary>
        ''' Entry point for every download path. The chosen engine and the ReadFromBinary flag
        ''' decide whether memory is read over serial, through Libdivecomputer, or from the saved
        ''' file.
        ''' </summary>
        Public Sub StartDownload()
            Dim ex As Exception

            If m_DownloadEngine = DLEngine.AlreVo Then
                If SerialPort1.IsOpen Then
                    Try
                        SerialPort1.Close()
                    Catch ex
                    End Try
                End If
                ' The port is closed first because its settings are reapplied on every start,
                ' including restarts from BWorker_RunWorkerCompleted.
                SerialPort1.PortName = m_PortName
                SerialPort1.BaudRate = 19200
                SerialPort1.DataBits = 8
                SerialPort1.StopBits = IO.Ports.StopBits.One
                SerialPort1.Parity = IO.Ports.Parity.None
                SerialPort1.ReceivedBytesThreshold = 1
                SerialPort1.DtrEnable = True
                Me.CounterStart = 0
                Me.CounterBlock = 0
                ' Both counters are reset above so that a restarted download repeats the handshake
                ' and fills ArrDives from offset 0.
                If Not Me.m_ReadFromBinary Then
                    Try
                        SerialPort1.Open()
                        SerialPort1.DiscardInBuffer()
                        Timer1.Enabled = True
                        RaiseEvent DownloadStatus(1, 0)
                        ' If the worker is still busy, it is cancelled rather than started. Its
                        ' completion handler then calls StartDownload again, which launches a
                        ' fresh run.
                        If BWorker.IsBusy <> True Then BWorker.RunWorkerAsync() Else BWorker.CancelAsync()
                    Catch
                        MessageBox.Show(Err.Description, "Start Download", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    ReadBinary()
                End If
            Else
                ' The Libdivecomputer path has no port of its own here. Timer1 watches for
                ' activity, and LibDC_StatusUpdate resets TimerVar.
                If Not Me.m_ReadFromBinary Then
                    Timer1.Enabled = True
                    RaiseEvent DownloadStatus(1, 0)
                    DownloadLibDC()
                Else
                    ReadBinary()
                End If

            End If
        End Sub

        ''' <summary>
        ''' Parses ArrDives into settings and dives. It returns True only when the end-of-memory
        ''' check passes, and only then are DownloadComplete raised and the port closed. SwapBits is
        ''' True for raw serial data and False for data already swapped, such as the file contents
        ''' or the Libdivecomputer copy.
        ''' </summary>
        Private Function ReadDives(Optional ByVal SwapBits As Boolean = True) As Boolean
            Dim retVal As Boolean = False
            Dim AladinType As AladinType
            Dim CurDiveNr, i, counter As Integer
            Dim Dive As New Dive
            Dim TempStr As String
            Dim ProfileBuilder As List(Of ProfileBuilder)
            Dim ProfileStart As Integer
            Dim LastDiveTimestamp, Pressure, CurDiveTimestamp, DiveInterval As Double
            Dim TempDate As Date
            Dim TempTime As TimeSpan

            ' The swap runs in place, so calling ReadDives twice with SwapBits True on the same
            ' buffer would undo it.
            If SwapBits Then
                For i = 0 To UBound(ArrDives)
                    ArrDives(i) = BitsSwappen(ArrDives(i))
                Next
            End If

            ' The dump is written after the swap, which is why ReadBinary later parses it with
            ' SwapBits False.
            If m_WriteToBinary Then
                RaiseEvent DownloadStatus(7, 100)
                WriteBinary()
            End If

            ' Hex drops leading zeros, so bytes 0xFF and 0x00 give "FF" and "0", and the check
            ' needs exactly that pair. LibDC_DownloadComplete writes these two values on purpose
            ' so that its data passes.
            TempStr = Hex(ArrDives(2046)) & Hex(ArrDives(2047))
            If TempStr = "FF0" Then

                'Get Computer Properties
                AladinType = GetAladinType(ArrDives(1980), m_ModelXZ)
                m_DiveComputer.AladinType = AladinType

                'Units
                TempStr = DezToBin(ArrDives(2002))
                ' Character 8 of the binary string of byte 2002 chooses the units and character 7
                ' the beeper flag; characters 1–4 are read below only for O2 models.
                If Mid(TempStr, 8, 1) = "0" Then
                    m_DiveComputer.Units = AladinProperties.UnitTypes.Metric
                Else
                    m_DiveComputer.Units = AladinProperties.UnitTypes.Imperial
                End If

                'Wasserbewegg. Beeper
                m_DiveComputer.Beeper = CBool(Mid(TempStr, 7, 1))

                'SCRvvO2max + SCR Sensitivity
                If m_DiveComputer.AladinType.IsO2 Then
                    m_DiveComputer.SCRvvO2max = BinToDez(Mid(TempStr, 1, 2), False)
                    m_DiveComputer.SCRSensitivity = BinToDez(Mid(TempStr, 3, 2), False)
                Else
                    m_DiveComputer.SCRvvO2max = 0
                    m_DiveComputer.SCRSensitivity = 0
                End If

                'Reset + PO2max - Nitrox
                If m_DiveComputer.AladinType.IsNitrox Then
                    ' The hex string is padded to two digits so that Left takes the high nibble.
                    ' For example, 0x05 becomes "05", the reset digit "0" maps to 1, and PO2max is
                    ' 5 × 0.05 + 1.2 = 1.45.
                    TempStr = Hex(ArrDives(2003))
                    If TempStr.Length = 1 Then TempStr = "0" & TempStr
                    ' Each hex digit maps to a fixed reset value; any digit above 5 maps to a
                    ' value that is not a simple step, such as "C" to 24 or "F" to 255.
                    Dim Reset As String = Left(TempStr, 1)
                    If Reset = "0" Then
                        m_DiveComputer.NitroxReset = 1
                    ElseIf Reset = "1" Then
                        m_DiveComputer.NitroxReset = 2
                    ElseIf Reset = "2" Then
                        m_DiveComputer.NitroxReset = 3
                    ElseIf Reset = "3" Then
                        m_DiveComputer.NitroxReset = 4
                    ElseIf Reset = "4" Then
                        m_DiveComputer.NitroxReset = 5
                    ElseIf Reset = "5" Then
                        m_DiveComputer.NitroxReset = 6
                    ElseIf Reset = "6" Then
                        m_DiveComputer.NitroxReset = 8
                    ElseIf Reset = "7" Then
                        m_DiveComputer.NitroxReset = 10
                    ElseIf Reset = "8" Then
                        m_DiveComputer.NitroxReset = 12
                    ElseIf Reset = "9" Then
                        m_DiveComputer.NitroxReset = 14
                    ElseIf Reset = "A" Then
                        m_DiveComputer.NitroxReset = 16
                    ElseIf Reset = "B" Then
                        m_DiveComputer.NitroxReset = 18
                    ElseIf Reset = "C" Then
                        m_DiveComputer.NitroxReset = 24
                    ElseIf Reset = "D" Then
                        m_DiveComputer.NitroxReset = 36
                    ElseIf Reset = "E" Then
                        m_DiveComputer.NitroxReset = 48
                    ElseIf Reset = "F" Then
                        m_DiveComputer.NitroxReset = 255
                    End If
                    m_DiveComputer.NitroxPO2max = CSng(HexToDez(Right(TempStr, 1)) * 0.05 + 1.2)
                Else
                    m_DiveComputer.NitroxReset = 0
                    m_DiveComputer.NitroxPO2max = 0
                End If

                'Water Contamination + Reserve
                If m_DiveComputer.AladinType.IsAir Then
                    ' Both values are stored as raw byte values without scaling.
                    m_DiveComputer.ReservePressure = ArrDives(2014)
                    m_DiveComputer.BreathWarning = ArrDives(2027)
                Else
                    m_DiveComputer.ReservePressure = 0
                    m_DiveComputer.BreathWarning = 0
                End If

                'Serial Number
                m_DiveComputer.Serial = CLng(GetSerialNumber(ArrDives(2029), ArrDives(2030), ArrDives(2031)).ToString)

                'Battery level
                m_DiveComputer.Battery = System.Math.Round((ArrDives(2032) * 100) / 256, 1)
                ' Only the low hex digit of byte 2033 is tested: 0x10 gives "10" and no warning,
                ' while 0x01 gives "1" and a warning.
                If Right(Hex(ArrDives(2033)), 1) = "0" Then
                    m_DiveComputer.BatteryWarning = False
                Else
                    m_DiveComputer.BatteryWarning = True
                End If

                'Common Information
                m_DiveComputer.DiveCount = CInt(ArrDives(2035))
                ' CurDiveNr is a byte from device memory, and it is used below to rotate the 37
                ' record slots into dive-number order.
                CurDiveNr = CInt(ArrDives(2036))
                TempStr = DezToBin(ArrDives(2038))
                ' Characters 5–7 of byte 2039's binary string are placed in front of byte 2038's
                ' string to form the profile start. ParseProfile receives that start plus one.
                TempStr = Mid(DezToBin(ArrDives(2039)), 5, 3) & TempStr
                ProfileStart = CInt(BinToDez(TempStr, False))
                LastDiveTimestamp = GetTimestamp(ArrDives(2040), ArrDives(2041), ArrDives(2042), ArrDives(2043))

                'Dive Summary
                m_DiveList.Clear()
                For counter = 0 To 36
                    Dive = New Dive

                    'Divenumber
                    i = 37 + counter - CurDiveNr
                    If i > 36 Then i = i - 37
                    Dive.Number = i + 1

                    'Parse Header Flags
                    ParseHeaderFlags(Dive, ArrDives(1536 + counter * 12))

                    'Divingtime + DepthMax
                    Dive.Divetime += CInt(Hex(ArrDives(1537 + counter * 12)))
                    ' The dive time set just above reads the byte's hex digits as decimal, so 0x45
                    ' gives 45. It is added to whatever Divetime holds after ParseHeaderFlags.
                    Dive.Depth = System.Math.Round(GetDepth(ArrDives(1538 + counter * 12), ArrDives(1539 + counter * 12)), 1)

                    'Surface Interval
                    TempTime = GetSurfaceInterval(ArrDives(1540 + counter * 12), ArrDives(1541 + counter * 12))
                    ' Hours are floored rather than wrapped at 24, so an interval of 26 h 5 min is
                    ' shown as "26:05".
                    Dive.Surfint = CInt(System.Math.Floor(TempTime.TotalHours)).ToString("00") & ":" & TempTime.Minutes.ToString("00")

                    'Pressure Display
                    Pressure = ArrDives(1542 + counter * 12)
                    ' For TypeCode 28 the raw pressure byte is scaled by 1.375. With StartPressure
                    ' 200, a byte of 80 gives an end pressure of 120, or 90 when scaled (80 ×
                    ' 1.375 = 110).
                    If AladinType.TypeCode = 28 Then
                        Pressure = Pressure * 1.375
                    End If
                    Pressure = m_StartPressure - Pressure
                    Dive.PresS = m_StartPressure
                    Dive.PresE = System.Math.Round(Pressure, 0)

                    'Divedate
                    CurDiveTimestamp = GetTimestamp(ArrDives(1543 + counter * 12), ArrDives(1544 + counter * 12), ArrDives(1545 + counter * 12), ArrDives(1546 + counter * 12))
                    ' Each dive's timestamp is taken relative to the last-dive timestamp in bytes
                    ' 2040–2043, and GetDate turns that difference into a date together with the
                    ' current time.
                    DiveInterval = CurDiveTimestamp - LastDiveTimestamp
                    TempDate = GetDate(DiveInterval, Now)
                    Dive.Divedate = TempDate
                    Dive.Entrytime = ToEntrytime(TempDate)

                    'Watertemp
                    Dive.Watertemp = System.Math.Round(GetTemperature(ArrDives(1547 + counter * 12)), 1)

                    Dive.Profile = ""
                    Dive.Deco = False

                    'New Dive
                    If Dive.Number <= m_DiveList.Count Then
                        m_DiveList.Insert(i, Dive)
                    Else
                        m_DiveList.Add(Dive)
                    End If
                Next

                'Profile
                ProfileBuilder = ParseProfile(22, AladinType, ArrDives, ProfileStart + 1, 1536)

                'Put all Profile Data to Collection
                For counter = 0 To ProfileBuilder.Count - 1
                    ' Profiles are assigned to the tail of the list, so when ParseProfile returns
                    ' fewer than 37 entries, they are matched to the highest-numbered dives in
                    ' order.
                    m_DiveList(m_DiveList.Count - ProfileBuilder.Count + counter).Profile = ProfileBuilder(counter)(1)
                    m_DiveList(m_DiveList.Count - ProfileBuilder.Count + counter).ProfileInt = ProfileBuilder(counter).Interval
                    m_DiveList(m_DiveList.Count - ProfileBuilder.Count + counter).Deco = ProfileBuilder(counter).DecoDive
                Next
                RaiseEvent DownloadStatus(6, 100)
                RaiseEvent DownloadComplete()
                If SerialPort1.IsOpen Then SerialPort1.Close()
                retVal = True

            End If
            Return retVal
        End Function

        Private Sub WriteBinary()
            Dim fs As IO.FileStream
            Dim bw As IO.BinaryWriter

            ' An empty output path turns off the dump without any error.
            If m_BinaryOutputfile = "" Then Exit Sub

            fs = New IO.FileStream(m_BinaryOutputfile, IO.FileMode.Create, IO.FileAccess.Write)
            bw = New IO.BinaryWriter(fs)

            bw.Write(ArrDives)

            bw.Close()
            fs.Close()
        End Sub

        Private Sub ReadBinary()
            Dim fs As IO.FileStream
            Dim br As IO.BinaryReader

            ' A missing or empty input path makes the call return silently, with no status or
            ' error event.
            If m_BinaryInputfile = "" Then Exit Sub
            If Not IO.File.Exists(m_BinaryInputfile) Then Exit Sub
            RaiseEvent DownloadStatus(2, 0)

            fs = New IO.FileStream(m_BinaryInputfile, IO.FileMode.Open, IO.FileAccess.Read)
            br = New IO.BinaryReader(fs)
            ArrDives = br.ReadBytes(2048)
            ' ReadBytes returns fewer bytes for a short file, and ReDim Preserve pads the buffer
            ' back to 2048 with zeros. A short dump therefore has 0 in byte 2047 and is parsed
            ' only if byte 2046 happens to be 0xFF.
            ReDim Preserve ArrDives(2047)

            br.Close()
            fs.Close()

            ReadDives(False)
        End Sub

        ''' <summary>
        ''' Fires only while Timer1 is enabled; that happens from StartDownload until the fourth
        ''' block arrives or Libdivecomputer reports completion.
        ''' </summary>
        Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
            TimerVar -= 1
            If TimerVar <= 0 Then
                TimerVar = 10
                ' TimerVar is reset right here, so Disconnected keeps firing every 10 ticks for as
                ' long as nothing resets the count.
                RaiseEvent Disconnected()
            End If
        End Sub

        Private Sub SerialPort1_DataReceived(ByVal sender As Object, ByVal e As IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived
        End Sub

        Private Sub ReadLoop()
            Dim OuterLoop As Boolean = False
            Dim bytesRead As Integer
            Dim receivedByte As Byte
            Dim Progress As Integer

            Do While OuterLoop = False
                If CounterStart < 4 Then
                    RaiseEvent Connected()
                    TimerVar = 10
                    receivedByte = BitsSwappen(CByte(SerialPort1.ReadByte))
                    If receivedByte = &HAA And CounterStart < 3 Then CounterStart += 1
                    If receivedByte = &H0 And CounterStart = 3 Then CounterStart += 1
                    If CounterStart = 4 Then RaiseEvent DownloadStatus(2, 0)
                Else
                    RaiseEvent Connected()
                    TimerVar = 10
                    Progress = CInt((SerialPort1.BytesToRead + CounterBlock * 512) / 2048 * 100)
                    If Progress > 100 Then Progress = 100
                    RaiseEvent DownloadStatus(4, Progress)
                    If SerialPort1.BytesToRead >= 512 Then
                        bytesRead = SerialPort1.Read(ArrDives, CounterBlock * 512, 512)
                        CounterBlock += 1
                        If CounterBlock = 4 Then
                            Timer1.Enabled = False
                            OuterLoop = True
                            RaiseEvent DownloadStatus(5, 100)
                            ReadDives()
                        End If
                    End If
                End If
            Loop
        End Sub


        ''' <summary>
        ''' Runs the serial protocol on the worker thread. It first waits for the handshake, then
        ''' copies four 512-byte blocks into ArrDives and parses them. ReadByte blocks, so the
        ''' cancellation check only takes effect between bytes or polls.
        ''' </summary>
        Private Sub BWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
            Dim OuterLoop As Boolean = False
            Dim bytesRead As Integer
            Dim receivedByte As Byte
            Dim Progress As Integer

            Do While OuterLoop = False
                If BWorker.CancellationPending Then
                    e.Cancel = True
                    OuterLoop = True
                End If
                If CounterStart < 4 Then
                    RaiseEvent Connected()
                    TimerVar = 10
                    receivedByte = BitsSwappen(CByte(SerialPort1.ReadByte))
                    ' Any other byte is skipped without resetting the count, so 0x00 is accepted
                    ' only after three 0xAA bytes and every stray byte is ignored.
                    If receivedByte = &HAA And CounterStart < 3 Then CounterStart += 1
                    If receivedByte = &H0 And CounterStart = 3 Then CounterStart += 1
                    If CounterStart = 4 Then RaiseEvent DownloadStatus(2, 0)
                Else
                    RaiseEvent Connected()
                    TimerVar = 10
                    ' Progress counts bytes already stored plus bytes waiting. With one block
                    ' stored and 300 bytes waiting, (300 + 512) / 2048 × 100 ≈ 39.6, which CInt
                    ' rounds to 40.
                    Progress = CInt((SerialPort1.BytesToRead + CounterBlock * 512) / 2048 * 100)
                    If Progress > 100 Then Progress = 100
                    BWorker.ReportProgress(Progress, 4)
                    ' Copying waits until a full block is buffered, so each Read fills exactly one
                    ' 512-byte slice at offset CounterBlock × 512.
                    If SerialPort1.BytesToRead >= 512 Then
                        bytesRead = SerialPort1.Read(ArrDives, CounterBlock * 512, 512)
                        CounterBlock += 1
                        If CounterBlock = 4 Then
                            Timer1.Enabled = False
                            OuterLoop = True
                            BWorker.ReportProgress(100, 5)
                            ' A failed end-of-memory check marks the run as cancelled.
                            ' RunWorkerCompleted then reports error 1 and restarts the download.
                            If Not ReadDives() Then e.Cancel = True
                        End If
                    End If
                End If
            Loop
        End Sub

        ''' <summary>
        ''' UserState carries the DownloadStatus code (4 or 5 from DoWork), which is passed on
        ''' together with the percentage.
        ''' </summary>
        Private Sub BWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
            If e.UserState.ToString = "Error" Then
                Me.BWorker.CancelAsync()
            Else
                RaiseEvent DownloadStatus(CInt(e.UserState), e.ProgressPercentage)
            End If
        End Sub

        ''' <summary>
        ''' A cancelled run and a run that threw both raise DownloadError(1) and call StartDownload
        ''' again. A run that completed normally does nothing here, because ReadDives has already
        ''' raised DownloadComplete.
        ''' </summary>
        Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
            If e.Cancelled Then
                RaiseEvent DownloadError(1)
                If Not m_ReadFromBinary Then StartDownload()
            ElseIf e.Error IsNot Nothing Then
                RaiseEvent DownloadError(1)
                If Not m_ReadFromBinary Then StartDownload()
            End If
        End Sub

#Region "Libdivecomputer"

        ''' <summary>
        ''' A new wrapper is created for each download, using the port name that was current at that
        ''' moment.
        ''' </summary>
        Private Sub SetupLibDC()
            LibDC = New Libdivecomputer
            LibDC.PortName = m_PortName
        End Sub

        Private Sub DownloadLibDC()
            SetupLibDC()
            LibDC.DownloadUwatecAladin()
        End Sub

        ''' <summary>
        ''' Libdivecomputer progress is mapped onto this class's status codes: Initialize to 1 and
        ''' per-device progress to 4. Each per-device update also resets the watchdog.
        ''' </summary>
        Private Sub LibDC_StatusUpdate(ByVal Progress As Integer, ByVal Message As Libdivecomputer.StatusMessage) Handles LibDC.StatusUpdate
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
            Timer1.Enabled = False

            If Status = Libdivecomputer.DeviceStatusEnum.DC_STATUS_SUCCESS Then

                ' The first four bytes of LibDC.Data are skipped and the remaining Length − 4
                ' bytes are copied to the start of ArrDives. The copy fits only if Data holds at
                ' most 2052 bytes.
                Array.Copy(LibDC.Data, 4, ArrDives, 0, UBound(LibDC.Data) - 3)
                ' The end marker is written so that the check in ReadDives passes; no bit swap is
                ' applied, so ReadDives is called with False.
                ArrDives(2046) = &HFF
                ArrDives(2047) = &H0

                ReadDives(False)
            Else
                RaiseEvent DownloadError(Status)
            End If

        End Sub

#End Region

    End Class

End Namespace
