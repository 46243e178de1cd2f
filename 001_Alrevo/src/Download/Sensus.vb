Imports System.ComponentModel
Imports System.IO
Imports System.IO.Ports

Namespace Alrevo.Download
''' <summary>
'''     Diving computer class - download and processing for Sensus Ultra
''' </summary>
Public Class Sensus
    Inherits DownloadBase

    ''' <summary>
    '''     Downloader type
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum DLEngine
        ''' <summary>
        '''     Own downloader
        ''' </summary>
        AlreVo

        ''' <summary>
        '''     libdivecomputer
        ''' </summary>
        Libdivecomputer
    End Enum

#Region "Events"

    ''' <summary>
    '''     Download is complete
    ''' </summary>
    Public Event DownloadComplete()

    ''' <summary>
    '''     Status of download
    ''' </summary>
    ''' <param name="Progress">Int of actual progress</param>
    ''' <param name="msgStatus">String of actual progress</param>
    Public Event DownloadStatus(ByVal Progress As Integer, ByVal msgStatus As String)

    ''' <summary>
    '''     Download error
    ''' </summary>
    Public Event DownloadError(ByVal ErrNr As Integer)

    ''' <summary>
    '''     Setting may be ok
    ''' </summary>
    Public Event SettingOK(ByVal UltraSetting As Setting, ByVal NewValue As Integer)

    ''' <summary>
    '''     Setting error
    ''' </summary>
    Public Event SettingError(ByVal ErrNr As Integer)

#End Region

#Region "Properties and variables"

    ''' <summary>
    '''     Select downloader
    ''' </summary>
    <DefaultValue(GetType(DLEngine), "Libdivecomputer")> _
    Public Property DownloadEngine As DLEngine
        Get
            Return m_DownloadEngine
        End Get
        Set(ByVal value As DLEngine)
            m_DownloadEngine = value
        End Set
    End Property

    ''' <summary>
    '''     Write all dives or only new dives to <see cref="DownloadBase.DiveList" />
    ''' </summary>
    ''' <remarks></remarks>
    <DefaultValue(True)> _
    Public Property OnlyNewDives As Boolean
        Get
            Return m_OnlyNewDives
        End Get
        Set(ByVal value As Boolean)
            m_OnlyNewDives = value
        End Set
    End Property

    ''' <summary>
    '''     Memory dump of sense values
    ''' </summary>
    ''' <remarks></remarks>
    <DefaultValue(False)> _
    Public Property DownloadSense As Boolean
        Get
            Return m_DownloadSense
        End Get
        Set(ByVal value As Boolean)
            m_DownloadSense = value
        End Set
    End Property

    ''' <summary>
    '''     Read header data only
    ''' </summary>
    ''' <remarks></remarks>
    <DefaultValue(False)> _
    Public Property OnlyHeader As Boolean
        Get
            Return m_OnlyHeader
        End Get
        Set(ByVal value As Boolean)
            m_OnlyHeader = value
        End Set
    End Property

    ''' <summary>
    '''     Perform a CRC check of the data read
    ''' </summary>
    ''' <remarks></remarks>
    <DefaultValue(False)> _
    Public Property DoCRCCheck As Boolean
        Get
            Return m_DoCRCCheck
        End Get
        Set(ByVal value As Boolean)
            m_DoCRCCheck = value
        End Set
    End Property

    ''' <summary>
    '''     Number of retries after CRC error
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <DefaultValue(20)> _
    Public Property RetryCRCCounter As Integer
        Get
            Return m_RetryCRCCounter
        End Get
        Set(ByVal value As Integer)
            m_RetryCRCCounter = value
        End Set
    End Property

    ''' <summary>
    '''     Number of pages to download, 0 = all
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <DefaultValue(0)> _
    Public Property PagesToDownload As Integer
        Get
            Return m_PagesToDownload
        End Get
        Set(ByVal value As Integer)
            m_PagesToDownload = value
        End Set
    End Property

    ''' <summary>
    '''     Pressure of the air [mbar]
    ''' </summary>
    ''' <remarks></remarks>
    <DefaultValue(1013.0F)> _
    Public Property PressureAir As Single
        Get
            Return m_PressureAir
        End Get
        Set(ByVal value As Single)
            m_PressureAir = value
        End Set
    End Property

    ''' <summary>
    '''     Pressure of the water [mbar/m]
    ''' </summary>
    ''' <remarks></remarks>
    <DefaultValue(101.4988F)> _
    Public Property PressureWater As Single
        Get
            Return m_PressureWater
        End Get
        Set(ByVal value As Single)
            m_PressureWater = value
        End Set
    End Property

    ''' <summary>
    '''     Write to binary file per block
    ''' </summary>
    ''' <remarks></remarks>
    <DefaultValue(False)> _
    Public Property WriteToBinaryBlock As Boolean
        Get
            Return m_WriteToBinaryBlock
        End Get
        Set(ByVal value As Boolean)
            m_WriteToBinaryBlock = value
        End Set
    End Property

    ''' <summary>
    '''     Write to binary file at the end
    ''' </summary>
    ''' <remarks></remarks>
    <DefaultValue(False)> _
    Public Property WriteToBinaryEnd As Boolean
        Get
            Return m_WriteToBinaryEnd
        End Get
        Set(ByVal value As Boolean)
            m_WriteToBinaryEnd = value
        End Set
    End Property

    ''' <summary>
    '''     Date of the last dive
    ''' </summary>
    ''' <remarks></remarks>
    <Browsable(False)> _
    Public Property LastLogDive As Date
        Get
            Return m_LastLogDive
        End Get
        Set(ByVal value As Date)
            m_LastLogDive = value
        End Set
    End Property

    ''' <summary>
    '''     Write CRC errors to binary file
    ''' </summary>
    ''' <remarks></remarks>
    <Browsable(False)> _
    Public Property WriteCRCErrors As Boolean
        Get
            Return m_WriteCRCErrors
        End Get
        Set(ByVal value As Boolean)
            m_WriteCRCErrors = value
        End Set
    End Property

    Private m_DiveComputer As New SensusUltraProperties

    ''' <summary>
    '''     Data for Sensus diving computer
    ''' </summary>
    ''' <remarks></remarks>
    <Browsable(False)> _
    Public Property DiveComputer As SensusUltraProperties
        Get
            Return m_DiveComputer
        End Get
        Set(ByVal value As SensusUltraProperties)
            m_DiveComputer = value
        End Set
    End Property

    <Browsable(False)> _
    Public Overrides ReadOnly Property DiveComputerName As String
        Get
            Return m_DiveComputer.SensusType
        End Get
    End Property

    'Serial port and timer for error recognition
    Private WithEvents SerialPort1 As New System.IO.Ports.SerialPort
    Private WithEvents Timer1 As New System.Windows.Forms.Timer
    Private TimerVar As Integer = 10
    Private WithEvents LibDC As Libdivecomputer
    Private Ausgabe(0) As Byte
    Private clsCRC As Alrevo.Tools.CRC16
    Private WriteSetting As Boolean    'Write mode for settings
    Private SetType As Setting         'Setting to change
    Private SetValue(2) As Integer     'New setting value
    Private SetValueCounter As Byte    'Count of bytes set
    Private SetNewValue As Integer     'New setting value
    Private DownloadStarted As Date    'Date of download start
    Private AbortDueToDate As Boolean  'Dive time ok

    Public Enum Setting
        SET_INTERVAL = 16
        SET_THRESHOLD = 17
        SET_ENDCOUNT = 18
        SET_AVERAGING = 19
    End Enum

    Private ArrSense(7) As Byte         'Values that may be changed by user
    Private ArrHeader(26) As Byte       'Unchangeable values
    Private ArrDives As New ArrayList   'All data without header as array
    Private SenseOK As Boolean          'Sense data stored
    Private UltraZ As Integer           'Data bloc number
    Private DiveDownloadCounter As Integer 'Counter for number of dives
    Private UltraZeitSt1 As Long        'Absolute time of computer start
    Private StopDownload As Boolean = False 'Downloadstopped by user
    Private FehlerCount As Integer      'Counter of CRC errors
    Private m_LastLogDive As Date = DateSerial(2000, 1, 1) 'Define start date for dives to be imported
    Private m_OnlyNewDives As Boolean = True
    Private m_PressureWater As Single
    Private m_PressureAir As Single
    Private m_WriteToBinaryEnd As Boolean
    Private m_WriteToBinaryBlock As Boolean
    Private m_WriteCRCErrors As Boolean
    Private m_OnlyHeader As Boolean
    Private m_DownloadSense As Boolean
    Private m_RetryCRCCounter As Integer
    Private m_PagesToDownload As Integer
    Private m_DoCRCCheck As Boolean
    Private m_DownloadEngine As DLEngine

#End Region

    ''' <summary>
    '''     Initialize all settings
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Each tick is 300 ms and TimerVar starts at 10, so about 3 s without a complete block
        ' ends the download. Every block received resets TimerVar.
        Timer1.Interval = 300    'Dauer des Zeittimers -> Definition eines Timeouts
        WriteSetting = False     'False = Download - True = Write

        m_OnlyHeader = False     'Read only header
        m_BinaryOutputfile = Common.AppDataPath & "SensusUltra.bin"  'Name of binary file for data and settings
        m_BinaryInputfile = Common.AppDataPath & "SensusUltra.bin"
        m_WriteToBinaryBlock = False  'Write and read binary per block instead of end
        m_WriteToBinaryEnd = False
        m_WriteCRCErrors = False
        m_ReadFromBinary = False

        m_Logfile = Common.AppDataPath & "SensusUltra.txt" 'Name of log file
        m_WriteToLogfile = False 'Write LogMessage to file

        m_OnlyHeader = False     'Read only header
        m_DownloadSense = False  'No memory dump of sense values
        m_RetryCRCCounter = 20   'Retries after CRC error
        m_PagesToDownload = 0    'Download all pages
        m_DoCRCCheck = False     'Do no CRC check
        m_DownloadEngine = DLEngine.Libdivecomputer  'Use Libdivecomputer

        m_PressureAir = 1013  'Standard air pressure
        m_PressureWater = 101.4988  'Pressure water pro meter

        'Intialize CRC-16
        clsCRC = New Tools.CRC16
        With clsCRC
            .Polynom = &H1021 'X^16 + X^12 + X^5 + 1
            .InitValue = &HFFFFS 'Initial value for check register is &HFFFF
            .IndirectInit = False 'Initialize Check register before processing the first Byte with InitValue
            .FinalValue = &H0 'XOR result with &H0
            .ReverseCRC = False 'do no change output of the check register
            .ReverseData = False 'do no change the bit sequence of the data
        End With
    End Sub

    ''' <summary>
    '''     Download data
    ''' </summary>
    ''' <param name="OnlyHeader">Read only header</param>
    ''' <remarks></remarks>
    Public Sub SensusUltraDownload(Optional ByVal OnlyHeader As Boolean = False)

        If m_DownloadEngine = DLEngine.AlreVo Then
            DownloadStarted = Now   'Store starttime
            ' Append = False truncates the log, so each download starts a fresh log.
            WriteLogfile("Sensus Ultra download started at " & Now.ToString, False)
            WriteLogfile("Program version = " & My.Application.Info.Version.ToString, True)

            If Not m_ReadFromBinary Then
                RaiseEvent DownloadStatus(0, "Initialize COM Port")

                If SerialPort1.IsOpen Then
                    Try
                        SerialPort1.Close()
                    Catch ex As Exception

                    End Try
                End If

                WriteLogfile("Portname = " & m_PortName, True)
                SerialPort1.PortName = m_PortName    'Define portname
                SerialPort1.ReadBufferSize = 4096  'Set size of receive buffer
                SerialPort1.ReceivedBytesThreshold = 27  'Number of Bytes before data is being read
                SerialPort1.BaudRate = 115200            'Baudrate 9600 - 115200
                SerialPort1.Parity = Parity.None         'Parity for second byte in LSD format
                SerialPort1.DataBits = 8                 '8 Datebits
                SerialPort1.StopBits = StopBits.One      'Stopbit
                SerialPort1.DtrEnable = False

                'Reset class vars
                m_OnlyHeader = OnlyHeader
                WriteLogfile("OnlyHeader = " & m_OnlyHeader.ToString, True)
                WriteLogfile("Pages to download = " & m_PagesToDownload, True)

                ' SenseOK True means no sense dump is wanted. Write mode always goes through the
                ' False path.
                If m_DownloadSense = False And WriteSetting = False Then
                    SenseOK = True
                Else
                    SenseOK = False
                End If
                WriteLogfile("DownloadSense = " & m_DownloadSense.ToString, True)

                StopDownload = False
                DiveDownloadCounter = 0
                FehlerCount = 0
                ' UltraZ is incremented before use, so the first page is number 0.
                UltraZ = -1
                AbortDueToDate = False
                ArrDives.Clear()
                Array.Clear(ArrHeader, 0, ArrHeader.Length)

                'Create binary file
                If m_WriteToBinaryBlock And m_WriteToBinaryEnd Then m_WriteToBinaryBlock = False
                ' If both flags are set, END is used. The file is truncated here and starts with a
                ' 3-byte BLK or END marker, which ReadBinary uses to pick the layout.
                If m_WriteToBinaryBlock Or (m_WriteToBinaryEnd And Not m_BinaryOutputfile = "") Then
                    WriteLogfile("WriteToBinaryBlock = " & m_WriteToBinaryBlock.ToString, True)
                    WriteLogfile("WriteToBinaryEnd = " & m_WriteToBinaryEnd.ToString, True)
                    WriteLogfile("WriteCRCErrors = " & m_WriteCRCErrors.ToString, True)
                    WriteLogfile("Binaryfile = " & m_BinaryOutputfile, True)
                    Dim fs = New FileStream(m_BinaryOutputfile, FileMode.Create, FileAccess.Write)
                    fs.Close()
                End If

                If m_WriteToBinaryBlock Then
                    WriteBinary(System.Text.ASCIIEncoding.ASCII.GetBytes("BLK"))
                ElseIf m_WriteToBinaryEnd Then
                    WriteBinary(System.Text.ASCIIEncoding.ASCII.GetBytes("END"))
                End If

                Try
                    SerialPort1.Open()
                    ' This drops stale bytes so the first block read is a fresh 27-byte header.
                    SerialPort1.DiscardInBuffer()
                    WriteLogfile("Serial Port opened successful" & vbNewLine, True)
                Catch
                    RaiseEvent DownloadError(4)
                    WriteLogfile("Failed to open serial port", True)
                    Exit Sub
                End Try

                TimerVar = 10
                Timer1.Start()
            Else
                WriteLogfile("ReadFromBinary = " & m_ReadFromBinary.ToString, True)
                WriteLogfile("Binaryfile = " & m_BinaryInputfile, True)
                ReadBinary()
            End If
        Else
            If Not m_ReadFromBinary Then
                If m_WriteToBinaryEnd Then
                    Dim fs = New FileStream(m_BinaryOutputfile, FileMode.Create, FileAccess.Write)
                    fs.Close()
                    WriteBinary(System.Text.ASCIIEncoding.ASCII.GetBytes("END"))
                End If

                DownloadLibDC()
            Else
                ReadBinary()
            End If
        End If

        'Data is received in the DataReceived event
    End Sub

    ''' <summary>
    '''     Stop downloading data
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SensusUltraStopDownload()
        StopDownload = True
        Timer1.Stop()   'Clear Timer

        'Stop Serialport reading
        WriteLogfile("Download canceled by user", True)
        Try
            If SerialPort1.IsOpen Then
                SerialPort1.Close()
            End If
        Catch ex As Exception

        End Try

        RaiseEvent DownloadError(5)

        ' Pages received before the cancel are still decoded into dives.
        If ArrDives.Count > 0 Then
            UltraFinish()
        Else
            RaiseEvent DownloadStatus(0, "Download canceled")
        End If
    End Sub

#Region "Diving computer settings"

    ''' <summary>
    '''     Set data recording interval
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetInterval()
        SensusUltraSetting(Setting.SET_INTERVAL, m_DiveComputer.Interval)
    End Sub

    ''' <summary>
    '''     Set data recording interval
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetInterval(ByVal Value As Integer)
        m_DiveComputer.Interval = Value
        SensusUltraSetting(Setting.SET_INTERVAL, m_DiveComputer.Interval)
    End Sub

    ''' <summary>
    '''     Set data recording threshold
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetThreshold()
        SensusUltraSetting(Setting.SET_THRESHOLD, m_DiveComputer.Threshold)
    End Sub

    ''' <summary>
    '''     Set data recording threshold
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetThreshold(ByVal Value As Integer)
        m_DiveComputer.Threshold = Value
        SensusUltraSetting(Setting.SET_THRESHOLD, m_DiveComputer.Threshold)
    End Sub

    ''' <summary>
    '''     Set end count
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetEndCount()
        SensusUltraSetting(Setting.SET_ENDCOUNT, m_DiveComputer.EndCount)
    End Sub

    ''' <summary>
    '''     Set end count
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetEndCount(ByVal Value As Integer)
        m_DiveComputer.EndCount = Value
        SensusUltraSetting(Setting.SET_ENDCOUNT, m_DiveComputer.EndCount)
    End Sub

    ''' <summary>
    '''     Set averaging
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetAveraging()
        SensusUltraSetting(Setting.SET_AVERAGING, m_DiveComputer.Averaging)
    End Sub

    ''' <summary>
    '''     Set averaging
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetAveraging(ByVal Value As Integer)
        m_DiveComputer.Averaging = Value
        SensusUltraSetting(Setting.SET_AVERAGING, m_DiveComputer.Averaging)
    End Sub

    ''' <summary>
    '''     Set parameter
    ''' </summary>
    ''' <param name="UltraSetting">Parameter</param>
    ''' <param name="NewValue">New value</param>
    ''' <remarks></remarks>
    Private Sub SensusUltraSetting(ByVal UltraSetting As Setting, ByVal NewValue As Integer)
        WriteSetting = True
        SetType = UltraSetting
        SetValueCounter = 0

        'Check value
        If UltraSetting = Setting.SET_AVERAGING Then
            ' Averaging accepts only 1, 2 or 4. Any other value is written as 1.
            Select Case NewValue
                Case 1, 2, 4
                Case Else
                    NewValue = 1
            End Select
        Else
            ' Other settings fit in two bytes, so they are clamped to the range 1..65535.
            If NewValue > 65535 Then NewValue = 65535
            If NewValue < 1 Then NewValue = 1
        End If

        SetNewValue = NewValue

        'Transfer decimal to binary to hex
        Dim HexValue As String = Hex(NewValue)
        ' Pads to four hex digits so Left and Right each yield one byte. For example, 5 becomes
        ' "00005" and then "0005".
        HexValue = "0000" & HexValue
        HexValue = Right(HexValue, 4)

        SetValue(0) = 180  'Command code first byte
        ' The value goes out low byte first. For example, 600 gives "0258", so SetValue(1) = &H58
        ' (88) and SetValue(2) = &H02.
        SetValue(1) = Alrevo.Converter.Binary.HexToDez(Right(HexValue, 2))  'Set value
        SetValue(2) = Alrevo.Converter.Binary.HexToDez(Left(HexValue, 2))   'Set value

        ' The write sequence runs in SerialPort1_DataReceived, which is only used when
        ' DownloadEngine is AlreVo, so that engine is used while the write is started.
        Dim Engine As DLEngine = m_DownloadEngine
        m_DownloadEngine = DLEngine.AlreVo
        SensusUltraDownload()  'Start writing value
        m_DownloadEngine = Engine
    End Sub

#End Region

#Region "Serial port"

    ''' <summary>
    '''     Receive data
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SerialPort1_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived
        ' DataReceived is raised on a worker thread of the port, so every event raised from this
        ' handler reaches its subscribers off the UI thread. ReceivedBytesThreshold doubles as the
        ' protocol state: 27 means a header is expected, 1 a single prompt byte, 8 the sense dump
        ' and 517 a data page. TempArr is sized to the block now expected.
        Dim TempArr(SerialPort1.ReceivedBytesThreshold - 1) As Byte 'Array for temporary storage
        Dim a As Long 'Index

        Try
#Region "Receive data"

            'Receive x bytes from the source
            If SerialPort1.BytesToRead >= SerialPort1.ReceivedBytesThreshold Then

                SerialPort1.Read(TempArr, 0, SerialPort1.ReceivedBytesThreshold)
                WriteLogfile("Bytes received: " & SerialPort1.ReceivedBytesThreshold.ToString, True)
                TimerVar = 10

                '------------------------------------------------------------------------------

                'Reception of header with SET commands
                If SerialPort1.ReceivedBytesThreshold = 27 Then
                    ' Header layout: the CRC covers bytes 0..23, bytes 24..25 hold the CRC with
                    ' the low byte first, and byte 26 is the &HA5 prompt.
                    If CheckCRC(TempArr, 0, UBound(TempArr) - 3) = True Then
                        FehlerCount = 0

                        'Header data
                        If SenseOK = True Then
                            RaiseEvent DownloadStatus(0, "Download Header")
                            WriteLogfile("Download Header", True)
                            For a = 0 To 26  'Store header data
                                ArrHeader(a) = TempArr(a)
                            Next
                        End If

                        'Setzen des Antwortbytes für den Beginn des Datendumps
                        If TempArr(26) = &HA5 Then
                            'Download sense data
                            If SenseOK = False And WriteSetting = False Then
                                ' A sense dump is requested before the real download. The 8 sense
                                ' bytes are stored, and the header that follows is then stored and
                                ' analysed.
                                Ausgabe(0) = &H40

                                'Write Setting
                            ElseIf SenseOK = False And WriteSetting = True And SetValueCounter < 3 Then
                                ' Write mode: after the header, the setting code (16..19) is sent
                                ' first. Each following &HA5 prompt is answered with the next
                                ' SetValue byte: 180, then the low byte, then the high byte.
                                Ausgabe(0) = CType(SetType, Byte)
                            ElseIf SenseOK = False And WriteSetting = True And SetValueCounter = 3 Then
                                ' That header is the device's reply to the completed write. The
                                ' port is closed, then the reply is decoded and checked.
                                WriteSetting = False
                                Timer1.Stop()

                                'Stop Serialport reading in write mode
                                If SerialPort1.IsOpen Then
                                    SerialPort1.Close()
                                End If

                                For a = 0 To 26  'Store header data
                                    ArrHeader(a) = TempArr(a)
                                Next
                                UltraHeader()
                                UltraCheckSetting()

                                Exit Sub
                            Else

                                'Analyze header and download data
                                RaiseEvent DownloadStatus(0, "Analyze Header")
                                WriteLogfile("Analyze Header", True)
                                UltraHeader()
                                If m_OnlyHeader = False Then
                                    Ausgabe(0) = &H21  'Download data
                                Else

                                    'Stop Serialport reading
                                    Timer1.Stop()
                                    If SerialPort1.IsOpen Then
                                        SerialPort1.Close()
                                    End If

                                    RaiseEvent DownloadStatus(0, "Download Complete")
                                    RaiseEvent DownloadComplete()
                                    WriteLogfile("Download Complete", True)
                                    Exit Sub
                                End If
                            End If

                            SerialPort1.Write(Ausgabe, 0, 1)
                            WriteLogfile("Byte sent: " & Ausgabe(0).ToString, True)
                            ' The device answers each command byte with a single &HA5.
                            SerialPort1.ReceivedBytesThreshold = 1
                        End If
                    Else

                        'Check CRC failed
                        SerialPort1.DiscardInBuffer()
                        FehlerCount = FehlerCount + 1
                        WriteLogfile("Read Error " & FehlerCount.ToString, True)

                        If FehlerCount > 6 Then
                            RaiseEvent DownloadError(6)
                            WriteLogfile("Download Error: 6", True)

                            'Stop Serialport reading
                            Timer1.Stop()
                            If SerialPort1.IsOpen Then
                                SerialPort1.Close()
                            End If
                        End If
                    End If

                    'Threshold 1 = receive command byte for sampling rate
                ElseIf SerialPort1.ReceivedBytesThreshold = 1 Then

                    'First byte must be &HA5
                    If TempArr(0) = &HA5 Then
                        If WriteSetting = False Then
                            Ausgabe(0) = 180 'Send second byte to resume sampling
                        Else
                            Ausgabe(0) = CType(SetValue(SetValueCounter), Byte)
                            SetValueCounter = SetValueCounter + 1
                        End If
                        SerialPort1.Write(Ausgabe, 0, 1)
                        WriteLogfile("Byte sent: " & Ausgabe(0).ToString & vbNewLine, True)

                        'Stop receive data in write mode
                        If SetValueCounter = 3 Then
                            ' After the third value byte, the next header is awaited. It ends
                            ' write mode at the SetValueCounter = 3 branch.
                            SerialPort1.ReceivedBytesThreshold = 27
                            SerialPort1.DiscardInBuffer()
                        End If

                        'No command can be sent while downloading => wait for Verification Byte
                        If WriteSetting = False Then
                            If SenseOK = False Then
                                ' Downloads wait for the 8 sense bytes until they have been taken,
                                ' and for 517-byte pages after that.
                                SerialPort1.ReceivedBytesThreshold = 8
                            Else
                                FehlerCount = 0
                                ' FehlerCount is shared with header errors, so it restarts here
                                ' before page CRC retries are counted.
                                SerialPort1.ReceivedBytesThreshold = 517
                            End If
                        End If
                    Else
                        'Wait until header is cleared before receiving dive data
                        SerialPort1.ReceivedBytesThreshold = 27
                        ' Any byte other than &HA5 makes the handler wait for a fresh header, with
                        ' the input flushed.
                        SerialPort1.DiscardInBuffer()
                    End If
                ElseIf SerialPort1.ReceivedBytesThreshold = 8 Then
                    RaiseEvent DownloadStatus(0, "Download Sense")
                    WriteLogfile("Download Sense", True)

                    For a = 0 To 7  'Store sense data
                        ArrSense(a) = TempArr(a)
                    Next
                    SenseOK = True
                    SerialPort1.ReceivedBytesThreshold = 27

                ElseIf SerialPort1.ReceivedBytesThreshold = 517 Then
                    ' This local shadows the field Ausgabe. The field is reached through Me below.
                    Dim Ausgabe As Integer

                    RaiseEvent DownloadStatus(0, "Download Data Page " & (UltraZ + 1).ToString)
                    WriteLogfile("Download Data Page " & (UltraZ + 1).ToString & vbNewLine, True)

                    Ausgabe = UltraConvertBlock(TempArr)
                    If Ausgabe = -1 Then
                        Timer1.Stop()

                        'Stop Serialport reading
                        If SerialPort1.IsOpen Then
                            SerialPort1.Close()
                        End If

                        UltraFinish()
                    Else
                        ' Me is needed because the local Integer Ausgabe shadows the byte buffer
                        ' field inside this branch.
                        Me.Ausgabe(0) = CType(Ausgabe, Byte)
                        SerialPort1.Write(Me.Ausgabe, 0, 1)
                        WriteLogfile("Byte sent: " & Me.Ausgabe(0).ToString, True)
                    End If
                End If
            End If

#End Region

        Catch
            'pass on errors in reception
            Timer1.Stop()

            'Stop Serialport reading
            If SerialPort1.IsOpen Then
                SerialPort1.Close()
            End If

            WriteLogfile("DataReceive Error " & CStr(Err.Number) & ": " & Err.Description, True)
            MsgBox("DataReceive Error " & CStr(Err.Number) & vbNewLine & vbNewLine & Err.Description)

            ' Same rule as the timeout: error 2 plus salvage after the header, error 3 before it.
            If ArrHeader(26) = &HA5 Then
                RaiseEvent DownloadError(2)
                WriteLogfile("Download Error: 2 (Catch DataReceived)", True)

                UltraFinish()
            Else
                RaiseEvent DownloadError(3)
                WriteLogfile("Download Error: 3", True)
                WriteLogfile("Download Error: 3 (Catch DataReceived)", True)
            End If
        End Try
    End Sub

#End Region

#Region "Timer"

    ''' <summary>
    '''     Timer during download
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        TimerVar = TimerVar - 1
        If TimerVar <= 0 Then
            'Stop Serialport reading
            Timer1.Stop()
            If SerialPort1.IsOpen Then
                SerialPort1.Close()
            End If

            'raise error messages depending on the progress of the download
            'see also DownloadError
            If ArrHeader(26) = &HA5 Then
                ' A header ending in &HA5 means the download got past the header, so the pages
                ' already received are still decoded.
                RaiseEvent DownloadError(2)
                WriteLogfile("Download Error: 2 (Timer1)", True)

                UltraFinish()
            Else
                RaiseEvent DownloadError(3)
                WriteLogfile("Download Error: 3 (Timer1)", True)
            End If
        End If
    End Sub

#End Region

#Region "Data handling"

    ''' <summary>
    '''     Convert a block of data and write to obtavan if necessary
    '''     </summary>
    ''' <param name="TempArr">Array of data from one block</param>
    ''' <returns>Returns the command code</returns>
    ''' <remarks></remarks>
    Private Function UltraConvertBlock(ByVal TempArr() As Byte) As Integer
        'Calculate CRC
        Dim CRCError As Integer
        Dim a As Long
        Dim ArrLen As Long
        Dim DateArr As Date

        ' With WriteCRCErrors set, every page is written, including failed ones. Otherwise only
        ' pages that pass are written, further down.
        If m_WriteToBinaryBlock = True And m_WriteCRCErrors = True Then
            WriteBinary(TempArr)
        End If

        ' The page CRC covers bytes 2..513, the same range that is appended as data.
        If m_DoCRCCheck AndAlso Not CheckCRC(TempArr, 2, UBound(TempArr) - 3) Then
            ' Returning 0 sends byte 0 instead of &HA5. The page is neither appended nor counted
            ' in UltraZ.
            CRCError = 0
            FehlerCount = FehlerCount + 1
            WriteLogfile("CRC Error " & FehlerCount.ToString, True)

            If FehlerCount > m_RetryCRCCounter Then
                RaiseEvent DownloadError(1)
                Timer1.Stop()

                'Stop Serialport reading
                If SerialPort1.IsOpen Then
                    SerialPort1.Close()
                End If

                CRCError = -1
            End If
        Else
            If m_WriteToBinaryBlock = True And m_WriteCRCErrors = False Then
                WriteBinary(TempArr)
            End If

            FehlerCount = 0

            ' A page without a dive start keeps Now as its date, so it always passes the date
            ' filter.
            DateArr = Now()
            UltraZ = UltraZ + 1
            ArrLen = ArrDives.Count

            'Dive information available?
            For a = 2 To 513
                ' Bytes 513 down to 2 of the page are appended, so ArrDives holds 512 payload
                ' bytes per page in mirrored order. UltraDives walks this list backwards, and the
                ' END binary file stores it in this order.
                ArrDives.Add(TempArr(515 - a))

                'Calculate checksum for date, if Checksum = 0, then data set contains date
                Dim Wert As Long
                ' A sum needs four bytes already in ArrDives, so the first three bytes of the very
                ' first page are never tested.
                If ArrLen + a - 5 >= 0 Then
                    Wert = ArrDives(ArrLen + a - 2)
                    Wert = Wert + ArrDives(ArrLen + a - 3)
                    Wert = Wert + ArrDives(ArrLen + a - 4)
                    Wert = Wert + ArrDives(ArrLen + a - 5)
                Else
                    Wert = -1
                End If


                'Date= &H19FDA (Obtavan Watch),  &H12DAB (Obtavan Datamanager)
                If Wert = 0 Then
                    ' Four zero bytes mark a dive start. The four bytes appended just before them
                    ' hold its device time, and the earliest appended of those is the most
                    ' significant.
                    DiveDownloadCounter = DiveDownloadCounter + 1

                    'Date from block 1, subtract time difference
                    Dim Textstr0 As String
                    Textstr0 = Hex(ArrDives(ArrLen + a - 6))
                    If Len(Textstr0) = 1 Then Textstr0 = "0" & Textstr0
                    Textstr0 = Hex(ArrDives(ArrLen + a - 7)) & Textstr0
                    If Len(Textstr0) = 3 Then Textstr0 = "0" & Textstr0
                    Textstr0 = Hex(ArrDives(ArrLen + a - 8)) & Textstr0
                    If Len(Textstr0) = 5 Then Textstr0 = "0" & Textstr0
                    Textstr0 = Hex(ArrDives(ArrLen + a - 9)) & Textstr0
                    If Len(Textstr0) = 7 Then Textstr0 = "0" & Textstr0
                    Dim objectX0 As Object
                    Dim UltraZeitdez As Long
                    objectX0 = Alrevo.Converter.Binary.HexToDez(Textstr0)
                    UltraZeitdez = CLng(objectX0)
                    ' Device time is counted in seconds against the RTC read from the header. For
                    ' example, RTC 100000 and a stamp of 96400 give a dive 3600 s before now.
                    DateArr = DateAdd("s", -(UltraZeitSt1 - UltraZeitdez), Now)
                End If
            Next

            If Not m_OnlyNewDives Then
                ' UltraZ counts from 0, so at most 4064 pages are requested.
                If UltraZ < 4063 Then
                    CRCError = &HA5
                Else
                    CRCError = -1
                End If
            Else
                ' The date is that of the last dive start found in this page. An older dive stops
                ' the download and marks the last dive for removal in UltraDives.
                If DateDiff(DateInterval.Second, m_LastLogDive, DateArr) >= 0 Then
                    CRCError = &HA5
                Else
                    AbortDueToDate = True
                    CRCError = -1
                End If
            End If

            ' DiveCount comes from the header, so the download stops once that many dive starts
            ' have been seen.
            If DiveDownloadCounter >= m_DiveComputer.DiveCount Then CRCError = -1
            If StopDownload = True Then CRCError = -1

            'Die letzten zwei Bytes sind immer &H95 &H69
            If TempArr(UBound(TempArr) - 2) = &H95 And TempArr(UBound(TempArr) - 1) = &H69 Then CRCError = -1

            'Stop download after x pages
            If m_PagesToDownload > 0 Then
                ' This check runs last. When a page limit is set, it alone decides whether the
                ' next page is requested.
                If UltraZ + 1 >= m_PagesToDownload Then
                    CRCError = -1
                Else
                    CRCError = &HA5
                End If
            End If
        End If

        Return CRCError
    End Function

    ''' <summary>
    '''     Finish download
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UltraFinish()
        RaiseEvent DownloadStatus(0, "Analyze Data")
        WriteLogfile("Analyze Data", True)

        UltraDives()

        RaiseEvent DownloadStatus(0, "Download Complete")
        RaiseEvent DownloadComplete()
        WriteLogfile("Download Complete", True)
    End Sub

    ''' <summary>
    '''     Decode ArrHeader and ArrSense for data and settings
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UltraHeader()
        Dim TextString1 As String
        Dim ObjectX1 As Object

        'Eventuell noch immer in BLK oder END gespeichert
        If m_WriteToBinaryBlock = True Or m_WriteToBinaryEnd = True Then
            ' Header and sense follow the marker. ArrSense is written even without a sense dump,
            ' so the prefix is always 3 + 27 + 8 = 38 bytes.
            WriteBinary(ArrHeader)
            WriteBinary(ArrSense)
        End If

        'Daten in Class speichern
        m_DiveComputer.TypeID = ArrHeader(1)
        Select Case ArrHeader(1)
            Case 3
                m_DiveComputer.SensusType = "Sensus Ultra"
                m_DiveComputer.Serial = "SU-"
            Case Else
                m_DiveComputer.SensusType = ""
                m_DiveComputer.Serial = ""
        End Select

        ' Major part is byte 1, minor part is byte 0. For example, bytes 5 and 3 give "3.5".
        m_DiveComputer.Firmware = ArrHeader(1) & "." & ArrHeader(0)

        TextString1 = Hex(ArrHeader(2))
        If Len(TextString1) = 1 Then TextString1 = "0" & TextString1
        TextString1 = Hex(ArrHeader(3)) & TextString1
        ObjectX1 = Alrevo.Converter.Binary.HexToDez(TextString1)
        ' The number uses bytes 2 (low) and 3 (high) and is padded to at least five digits. For
        ' example, 123 gives "SU-00123".
        m_DiveComputer.Serial = m_DiveComputer.Serial & CInt(ObjectX1).ToString("0000#")

        TextString1 = Hex(ArrHeader(4))
        If Len(TextString1) = 1 Then TextString1 = "0" & TextString1
        TextString1 = Hex(ArrHeader(5)) & TextString1
        If Len(TextString1) = 3 Then TextString1 = "0" & TextString1
        TextString1 = Hex(ArrHeader(6)) & TextString1
        If Len(TextString1) = 5 Then TextString1 = "0" & TextString1
        TextString1 = Hex(ArrHeader(7)) & TextString1
        If Len(TextString1) = 7 Then TextString1 = "0" & TextString1
        ObjectX1 = Alrevo.Converter.Binary.HexToDez(TextString1)
        ' The RTC uses bytes 4..7 with byte 7 most significant. It is the reference every dive
        ' time is subtracted from.
        m_DiveComputer.RTC = CLng(ObjectX1)
        UltraZeitSt1 = CLng(ObjectX1)

        'Boot count
        TextString1 = Hex(ArrHeader(8))
        If Len(TextString1) = 1 Then TextString1 = "0" & TextString1
        TextString1 = Hex(ArrHeader(9)) & TextString1
        ObjectX1 = Alrevo.Converter.Binary.HexToDez(TextString1)
        m_DiveComputer.BootCount = CInt(ObjectX1)

        'Boot time
        TextString1 = Hex(ArrHeader(10))
        If Len(TextString1) = 1 Then TextString1 = "0" & TextString1
        TextString1 = Hex(ArrHeader(11)) & TextString1
        If Len(TextString1) = 3 Then TextString1 = "0" & TextString1
        TextString1 = Hex(ArrHeader(12)) & TextString1
        If Len(TextString1) = 5 Then TextString1 = "0" & TextString1
        TextString1 = Hex(ArrHeader(13)) & TextString1
        If Len(TextString1) = 7 Then TextString1 = "0" & TextString1
        ObjectX1 = Alrevo.Converter.Binary.HexToDez(TextString1)
        m_DiveComputer.BootTime = CInt(ObjectX1)

        TextString1 = Hex(ArrHeader(14))
        If Len(TextString1) = 1 Then TextString1 = "0" & TextString1
        TextString1 = Hex(ArrHeader(15)) & TextString1
        ObjectX1 = Alrevo.Converter.Binary.HexToDez(TextString1)
        m_DiveComputer.DiveCount = CLng(ObjectX1)

        'Sampling rate
        TextString1 = Hex(ArrHeader(16))
        If Len(TextString1) = 1 Then TextString1 = "0" & TextString1
        TextString1 = Hex(ArrHeader(17)) & TextString1
        ObjectX1 = Alrevo.Converter.Binary.HexToDez(TextString1)
        m_DiveComputer.Interval = CInt(ObjectX1)

        'Threshold
        TextString1 = Hex(ArrHeader(18))
        If Len(TextString1) = 1 Then TextString1 = "0" & TextString1
        TextString1 = Hex(ArrHeader(19)) & TextString1
        ObjectX1 = Alrevo.Converter.Binary.HexToDez(TextString1)
        m_DiveComputer.Threshold = CInt(ObjectX1)

        'EndCount
        TextString1 = Hex(ArrHeader(20))
        If Len(TextString1) = 1 Then TextString1 = "0" & TextString1
        TextString1 = Hex(ArrHeader(21)) & TextString1
        ObjectX1 = Alrevo.Converter.Binary.HexToDez(TextString1)
        m_DiveComputer.EndCount = CInt(ObjectX1)

        'Averaging Count
        TextString1 = Hex(ArrHeader(22))
        If Len(TextString1) = 1 Then TextString1 = "0" & TextString1
        TextString1 = Hex(ArrHeader(23)) & TextString1
        ObjectX1 = Alrevo.Converter.Binary.HexToDez(TextString1)
        m_DiveComputer.Averaging = CInt(ObjectX1)

        '-------------------------------------------------------------------------------                

        'Datenrahmen + Zeit
        'sense Data and time

        'Battery voltage
        TextString1 = Hex(ArrSense(0))
        If Len(TextString1) = 1 Then TextString1 = "0" & TextString1
        TextString1 = Hex(ArrSense(1)) & TextString1
        ' Millivolts to volts. For example, 3000 gives 3.0.
        ObjectX1 = Alrevo.Converter.Binary.HexToDez(TextString1) / 1000
        m_DiveComputer.Voltage = CSng(ObjectX1)

        'Transfer last measured values
        'Temperatur
        'Will be overwritten in dive data

        TextString1 = Hex(ArrSense(2))
        If Len(TextString1) = 1 Then TextString1 = "0" & TextString1
        TextString1 = Hex(ArrSense(3)) & TextString1
        ' "000" appears only when both bytes are zero. That reading is skipped rather than shown
        ' as -273.15.
        If Not TextString1 = "000" Then
            ' Hundredths of kelvin to °C. For example, 29315 gives 20.0.
            ObjectX1 = Alrevo.Converter.Binary.HexToDez(TextString1) / 100 - 273.15
            m_DiveComputer.Temperature = CSng(ObjectX1)
        End If

        'Tiefe
        'Will be overwritten in dive data
        TextString1 = Hex(ArrSense(4))
        If Len(TextString1) = 1 Then TextString1 = "0" & TextString1
        TextString1 = Hex(ArrSense(5)) & TextString1
        ObjectX1 = Alrevo.Converter.Binary.HexToDez(TextString1)
        m_DiveComputer.Pressure = CInt(ObjectX1)
    End Sub

    ''' <summary>
    '''     Transfer data into dives
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UltraDives()
        Dim NewDiveStarted As Boolean
        Dim DateArr As Date
        Dim a As Long
        Dim ObjectX4 As Object
        Dim LDezDate As Long
        Dim TextString4 As String
        Dim ProfileBuilder As New Logbook.ProfileBuilder
        Dim Checksum As Long
        Dim SubCountZ As Integer
        Dim CurrDive As New Logbook.Dive
        Dim Wassertemp As Single

        ' With no data, the existing DiveList is left untouched.
        If ArrDives.Count = 0 Then
            'No data available
            Exit Sub
        End If

        'Array for complete data
        If m_WriteToBinaryEnd Then WriteBinary(CType(ArrDives.ToArray(GetType(Byte)), Byte()))

        ' The list is rebuilt from ArrDives on every call.
        m_DiveList.Clear()

        'Process array for dive data
        'Start from end of array
        'Start header analysis from 0
        For a = ArrDives.Count - 1 To 0 Step -1  'Daten in binärem Format
            If a > 2 Then
                ' Four 0x00 bytes (sum 0) open a dive and four 0xFF bytes (sum 1020) close it. For
                ' a <= 2 the sum keeps its previous value.
                Checksum = ArrDives(a)
                Checksum = Checksum + ArrDives(a - 1)
                Checksum = Checksum + ArrDives(a - 2)
                Checksum = Checksum + ArrDives(a - 3)
            End If

            'Date= &H19FDA (Obtavan Watch),  &H12DAB (Obtavan Datamanager)
            If Checksum = 0 Then
                NewDiveStarted = True
                CurrDive = New Logbook.Dive

                CurrDive.Number = m_DiveList.Count + 1 'Use next number

                'Date from block 1, subtract time difference
                TextString4 = Hex(ArrDives(a - 4))
                If Len(TextString4) = 1 Then TextString4 = "0" & TextString4
                TextString4 = Hex(ArrDives(a - 5)) & TextString4
                If Len(TextString4) = 3 Then TextString4 = "0" & TextString4
                TextString4 = Hex(ArrDives(a - 6)) & TextString4
                If Len(TextString4) = 5 Then TextString4 = "0" & TextString4
                TextString4 = Hex(ArrDives(a - 7)) & TextString4
                If Len(TextString4) = 7 Then TextString4 = "0" & TextString4
                ObjectX4 = Alrevo.Converter.Binary.HexToDez(TextString4)
                LDezDate = CLng(ObjectX4)
                DateArr = DateAdd("s", -(UltraZeitSt1 - LDezDate), Now)
                CurrDive.Divedate = DateArr
                CurrDive.Entrytime = DateArr 'Store divedate also as entrydate

                'Tauchintervall
                TextString4 = Hex(ArrDives(a - 8))
                If Len(TextString4) = 1 Then TextString4 = "0" & TextString4
                TextString4 = Hex(ArrDives(a - 9)) & TextString4
                ObjectX4 = Alrevo.Converter.Binary.HexToDez(TextString4)
                ProfileBuilder.Clear()
                ProfileBuilder.Interval = CInt(ObjectX4)
                CurrDive.ProfileInt = CInt(ObjectX4)

                'Start time
                TextString4 = Hex(ArrDives(a - 10))
                If Len(TextString4) = 1 Then TextString4 = "0" & TextString4
                TextString4 = Hex(ArrDives(a - 11)) & TextString4
                ObjectX4 = Alrevo.Converter.Binary.HexToDez(TextString4)

                'End time
                TextString4 = Hex(ArrDives(a - 12))
                If Len(TextString4) = 1 Then TextString4 = "0" & TextString4
                TextString4 = Hex(ArrDives(a - 13)) & TextString4
                ObjectX4 = Alrevo.Converter.Binary.HexToDez(TextString4)

                'Datensatznummer
                TextString4 = Hex(ArrDives(a - 14))
                If Len(TextString4) = 1 Then TextString4 = "0" & TextString4
                TextString4 = Hex(ArrDives(a - 15)) & TextString4
                ObjectX4 = Alrevo.Converter.Binary.HexToDez(TextString4)

                SubCountZ = 0
                ' This skips the 16-byte dive header. The rest of this pass already reads the
                ' first sample at the new a, and Next then steps one further.
                a = a - 16

            ElseIf Checksum = (255 * 4) Then
                If NewDiveStarted Then
                    'TauchgangEnde
                    NewDiveStarted = False
                    ProfileBuilder.CalcValues()
                    ' Depth is the profile maximum and water temperature the profile minimum.
                    CurrDive.Depth = ProfileBuilder.MaxDepth(True)
                    CurrDive.Watertemp = ProfileBuilder.MinTemp(True)
                    CurrDive.Profile = ProfileBuilder(1)
                    CurrDive.Profile2 = ProfileBuilder(2)
                    CurrDive.Divetime = ProfileBuilder.DiveTime

                    ' The own downloader adds dives in the order found. Library data is inserted
                    ' at the front, so the list order is reversed.
                    If m_DownloadEngine = DLEngine.AlreVo Then
                        m_DiveList.Add(CurrDive)
                    Else
                        m_DiveList.Insert(0, CurrDive)
                    End If
                End If
            End If

            ' Each sample spans four positions: a temperature pair at step 0, a depth pressure
            ' pair at step 2, and two unused bytes. In each pair ArrDives(a - 1) is the high byte.
            If NewDiveStarted Then
                If SubCountZ = 0 Then
                    'Off Temperature low
                    TextString4 = Hex(ArrDives(a))
                    If Len(TextString4) = 1 Then TextString4 = "0" & TextString4
                    TextString4 = Hex(ArrDives(a - 1)) & TextString4
                    ObjectX4 = Alrevo.Converter.Binary.HexToDez(TextString4) / 100 - 273.15
                    Wassertemp = CSng(ObjectX4)
                    SubCountZ = SubCountZ + 1

                ElseIf SubCountZ = 1 Then

                    SubCountZ = SubCountZ + 1
                ElseIf SubCountZ = 2 Then

                    'Depth
                    TextString4 = Hex(ArrDives(a))
                    If Len(TextString4) = 1 Then TextString4 = "0" & TextString4
                    TextString4 = Hex(ArrDives(a - 1)) & TextString4
                    ' Converts mbar to metres. For example, (2028 - 1013) / 101.4988 gives about
                    ' 10.0 m. Readings below surface pressure are clamped to 0.
                    ObjectX4 = (Alrevo.Converter.Binary.HexToDez(TextString4) - PressureAir) / PressureWater
                    If ObjectX4 < 0 Then ObjectX4 = 0

                    'Depth and temperature
                    ProfileBuilder.Append1(CSng(ObjectX4))
                    ProfileBuilder.Append2(CSng(Wassertemp))
                    SubCountZ = SubCountZ + 1
                ElseIf SubCountZ = 3 Then
                    SubCountZ = 0
                End If
            End If
        Next

        ' With the date filter, the dive that triggered AbortDueToDate is the last one added, and
        ' it is dropped.
        If m_DownloadEngine = DLEngine.AlreVo Then
            'Remove last incomplete dive
            If m_OnlyNewDives = True And AbortDueToDate = True And m_DiveList.Count > 0 Then m_DiveList.RemoveAt(m_DiveList.Count - 1)
        End If

        'Renumber dives
        For a = 0 To m_DiveList.Count - 1
            ' Numbers assigned while parsing are provisional. This final pass makes them run
            ' 1..Count in list order.
            m_DiveList(a).Number = a + 1
        Next
    End Sub

    ''' <summary>
    '''     Calculate check sum
    ''' </summary>
    ''' <param name="TempArr">Data bytes</param>
    ''' <param name="StartByte">first byte</param>
    ''' <param name="EndByte">last byte</param>
    ''' <returns>CRC value</returns>
    ''' <remarks>Code in libdivecomputer: lib\checksum.c\chksum_crc16_ccitt</remarks>
    Private Function CheckCRC(ByVal TempArr() As Byte, ByVal StartByte As Long, ByVal EndByte As Long) As Boolean
        Dim CRC As Short
        Dim ConvertCRC As Short
        CheckCRC = False
        Dim TextString As String

        CRC = clsCRC.CRC(TempArr, StartByte, EndByte)
        ' The received CRC is taken from the two bytes before the last one, low byte first. This
        ' holds for both the 27-byte header and the 517-byte page.
        TextString = Hex(TempArr(UBound(TempArr) - 2))
        If Len(TextString) = 1 Then TextString = "0" & TextString
        TextString = Hex(TempArr(UBound(TempArr) - 1)) & TextString
        ConvertCRC = CShort(Alrevo.Converter.Binary.HexToDez(TextString))

        'CRC check
        If CRC = ConvertCRC Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    '''     Check result of diving computer setting
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UltraCheckSetting()

        Select Case SetType
            Case Setting.SET_AVERAGING
                If m_DiveComputer.Averaging = SetNewValue Then
                    RaiseEvent SettingOK(Setting.SET_AVERAGING, SetNewValue)
                Else
                    RaiseEvent SettingError(1)
                End If

            Case Setting.SET_ENDCOUNT
                If m_DiveComputer.EndCount = SetNewValue Then
                    RaiseEvent SettingOK(Setting.SET_ENDCOUNT, SetNewValue)
                Else
                    RaiseEvent SettingError(1)
                End If

            Case Setting.SET_INTERVAL
                If m_DiveComputer.Interval = SetNewValue Then
                    RaiseEvent SettingOK(Setting.SET_INTERVAL, SetNewValue)
                Else
                    RaiseEvent SettingError(1)
                End If

            Case Setting.SET_THRESHOLD
                If m_DiveComputer.Threshold = SetNewValue Then
                    RaiseEvent SettingOK(Setting.SET_THRESHOLD, SetNewValue)
                Else
                    RaiseEvent SettingError(1)
                End If
        End Select
    End Sub

#End Region

    ''' <summary>
    '''     Write binary file
    ''' </summary>
    ''' <param name="TempArr"> Data </param>
    ''' <param name="ArrIndex">Process starting from ArrIndex</param>
    ''' <param name="ArrCount">Number of Items to process for process</param>
    ''' <remarks></remarks>
    Private Sub WriteBinary(ByVal TempArr() As Byte, Optional ByVal ArrIndex As Integer = -1, Optional ByVal ArrCount As Integer = -1)
        'Write binary file
        If m_BinaryOutputfile = "" Then Exit Sub
        Dim fs = New FileStream(m_BinaryOutputfile, FileMode.Append, FileAccess.Write)
        Dim bw As New BinaryWriter(fs)
        If ArrIndex = -1 And ArrCount = -1 Then
            bw.Write(TempArr)  'Write complete array
        Else
            bw.Write(TempArr, ArrIndex, ArrCount)  'Write selected items
        End If
        bw.Close()
        fs.Close()
    End Sub

    ''' <summary>
    '''     Write Log file if enabled
    ''' </summary>
    ''' <param name="LogMessage"> Message</param>
    ''' <param name="Append">Append Message to logfile</param>
    ''' <remarks></remarks>
    Private Overloads Sub WriteLogfile(ByVal LogMessage As String, Optional ByVal Append As Boolean = True)
        ' The file is opened and closed on every call, so nothing stays locked between messages.
        If m_Logfile = "" Or Not WriteToLogfile = True Then Exit Sub
        Dim fs As StreamWriter
        fs = New StreamWriter(m_Logfile, Append)
        Dim dt As String = ""
        fs.WriteLine(LogMessage & dt)
        fs.Close()
    End Sub

    ''' <summary>
    '''     Read commands and data from binary file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReadBinary()
        If m_BinaryInputfile = "" Then Exit Sub
        If File.Exists(m_BinaryInputfile) = False Then Exit Sub
        'Reset class vars, so a replay is not merged with earlier data
        StopDownload = False
        DiveDownloadCounter = 0
        FehlerCount = 0
        UltraZ = -1
        AbortDueToDate = False
        ArrDives = New ArrayList
        'Reset output to file variable
        If m_WriteToBinaryBlock Then m_WriteToBinaryBlock = False
        ' BinaryInputfile and BinaryOutputfile default to the same path. With these flags left
        ' set, replaying would append to the file being read.
        If m_WriteToBinaryEnd Then m_WriteToBinaryEnd = False

        Dim fs = New FileStream(m_BinaryInputfile, FileMode.Open, FileAccess.Read)
        Dim br As New BinaryReader(fs)
        Dim a As Long
        Dim AnzData As Long
        Dim Header() As Byte
        Dim Datastart As String
        Header = br.ReadBytes(3)
        ArrHeader = br.ReadBytes(27)
        ArrSense = br.ReadBytes(8)
        Datastart = System.Text.ASCIIEncoding.ASCII.GetString(Header)

        If Datastart = "BLK" Then
            'Daten blockweise schreiben
            UltraHeader()
            AnzData = CLng((fs.Length - 38) / 517)
            For a = 1 To AnzData
                UltraConvertBlock(br.ReadBytes(517))
            Next
        ElseIf Datastart = "END" Then
            'Complete data in file
            For a = 39 To fs.Length
                ' The END layout has ArrDives stored after the 38-byte prefix. The loop from 39 to
                ' Length reads exactly Length - 38 bytes.
                ArrDives.Add(br.ReadByte)
            Next
        Else
            MessageBox.Show("Wrong binary format!", "Sensus download", MessageBoxButtons.OK, MessageBoxIcon.Error)
            br.Close()
            fs.Close()
            Exit Sub
        End If

        br.Close()
        fs.Close()

        'Header and data have been read
        UltraHeader()
        UltraFinish()
    End Sub

#Region "libdivecomputer"

    Private Sub SetupLibDC()
        LibDC = New Libdivecomputer
        LibDC.PortName = m_PortName
        LibDC.WriteToLogfile = m_WriteToLogfile
        LibDC.Logfile = m_Logfile
    End Sub

    Private Sub DownloadLibDC()
        SetupLibDC()
        ' The library receives the date filter itself. The removal of the last dive in UltraDives
        ' applies only to the own downloader.
        If m_OnlyNewDives Then
            LibDC.DownloadSensusUltra(m_LastLogDive)
        Else
            LibDC.DownloadSensusUltra()
        End If
    End Sub

    Private Sub LibDC_HandshakeReceived() Handles LibDC.HandshakeReceived
        ' The handshake is cut or zero-padded to 27 bytes. This keeps the header offsets and the
        ' 38-byte binary file prefix the same as with the own downloader.
        ArrHeader = LibDC.Handshake

        'Reset arraylength
        ReDim Preserve ArrHeader(26)

        UltraHeader()
    End Sub

    Private Sub LibDC_StatusUpdate(ByVal Progress As Integer, ByVal Message As Libdivecomputer.StatusMessage) Handles LibDC.StatusUpdate
        Select Case Message
            Case Libdivecomputer.StatusMessage.Initialize
                RaiseEvent DownloadStatus(Progress, "Initialize COM Port")

            Case Libdivecomputer.StatusMessage.DeviceHandshake
                RaiseEvent DownloadStatus(Progress, "Download Header")

            Case Libdivecomputer.StatusMessage.DeviceForEach
                RaiseEvent DownloadStatus(Progress, "Download Dive Data")

        End Select
    End Sub

    Private Sub LibDC_DownloadComplete(ByVal Status As Libdivecomputer.DeviceStatusEnum) Handles LibDC.DownloadComplete
        If Status = Libdivecomputer.DeviceStatusEnum.DC_STATUS_SUCCESS Then
            ' ArrDives is replaced by the library's list, and UltraDives decodes it with the same
            ' layout rules.
            ArrDives = LibDC.DataList

            RaiseEvent DownloadStatus(100, "Analyze Data")

            UltraDives()

            RaiseEvent DownloadStatus(100, "Download Complete")
            RaiseEvent DownloadComplete()
        Else
            RaiseEvent DownloadError(Status)
        End If
    End Sub


#End Region

End Class
End Namespace
