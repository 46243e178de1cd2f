' Downloads dive-computer memory through the native libdivecomputer-old.dll on a BackgroundWorker,
' or replays a previously saved binary file without touching the device. A public Download method
' stores its stop criterion in TimestampDate or TimestampInt and starts BWorker with a device
' type. BWorker_DoWork then dispatches to the matching DL method, which opens the handle,
' optionally handshakes and sets a timestamp, reads data, and closes. Data arrives either through
' per-block callbacks into m_DataList, events and the binary file, or through a single dump into
' m_Data. Progress flows from the native event callback through ReportProgress to StatusUpdate,
' and the DL method's status ends up in DownloadComplete.
Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading

Namespace Alrevo.Download
    Public Class LibdivecomputerOld
        ''' <summary>
        ''' Both flags must be set before the worker is used: ReportProgress throws unless
        ''' WorkerReportsProgress is True, and CancelAsync throws unless WorkerSupportsCancellation
        ''' is True, so every DL method and CancelDownload depend on this constructor.
        ''' </summary>
        Public Sub New()
            BWorker.WorkerReportsProgress = True
            BWorker.WorkerSupportsCancellation = True
        End Sub

        'Call backs
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
        Private Delegate Function dive_callback(<[In](), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=1)> ByVal data() As Byte, ByVal size As UInteger, ByVal userdata As IntPtr) As Integer
        ''' <summary>
        ''' device_foreach calls this once per record on the worker thread. It returns 1 to keep the
        ''' record and 0 to stop, either on cancellation or once a record is older than
        ''' TimestampDate. With the default stop date, every block is raised through
        ''' DataBlockReceived and collected. With any other date, blocks are only collected in
        ''' m_DataList.
        ''' </summary>
        Private Function SensusUltraCallback(ByVal data() As Byte, ByVal size As UInteger, ByVal userdata As IntPtr) As Integer
            Dim result As Integer
            If BWorker.CancellationPending Then Return 0
            ' The parameterless overload passes exactly this value, so it means "no cutoff" rather
            ' than a real date.
            If TimestampDate = New DateTime(2000, 1, 1) Then
                RaiseEvent DataBlockReceived(data)
                result = 1
            Else
                Dim MachineTimeSeconds As Integer
                Dim DeviceTimeSeconds As Integer
                Dim DataTimestamp As DateTime

                ' Both values are 32-bit counters read at offset 4 and treated as seconds. For
                ' example, handshake value 10000 and record value 9400 give DataTimestamp = Now
                ' minus 600 seconds.
                MachineTimeSeconds = BitConverter.ToUInt32(m_Handshake, 4)
                DeviceTimeSeconds = BitConverter.ToUInt32(data, 4)
                DataTimestamp = Now.AddSeconds(DeviceTimeSeconds - MachineTimeSeconds)

                'Abbrechen, wenn aktueller Zeitstempel < gewünschter Startzeitpunkt
                If DataTimestamp.Subtract(TimestampDate).Ticks < 0 Then
                    result = 0
                Else
                    result = 1
                End If
            End If
            ' AddRange adds each byte as its own element, so m_DataList is a flat byte sequence
            ' with no block boundaries.
            If result = 1 Then m_DataList.AddRange(data)
            Return result
        End Function
        ''' <summary>
        ''' Each block is raised and, when WriteToBinary is on, appended raw to the output file.
        ''' ReadBinary later splits that file again using the length each block holds at offset 4.
        ''' </summary>
        Private Function UwatecSmartCallback(ByVal data() As Byte, ByVal size As UInteger, ByVal userdata As IntPtr) As Integer
            If BWorker.CancellationPending Then Return 0
            RaiseEvent DataBlockReceived(data)
            If m_WriteToBinary Then WriteBinary(data, FileMode.Append)
            Return 1
        End Function
        ''' <summary>
        ''' Forwards the block only; it checks no cancellation flag and writes nothing to disk.
        ''' </summary>
        Private Function UwatecMemomouseCallback(ByVal data() As Byte, ByVal size As UInteger, ByVal userdata As IntPtr) As Integer
            RaiseEvent DataBlockReceived(data)
            Return 1
        End Function
        'Device event callback function
        Private Sub EventCallback(ByRef device As IntPtr, ByVal events As DeviceEvent, ByVal data As IntPtr, ByVal userdata As IntPtr)
            Dim Progress As Integer
            Dim MyProgress As DeviceProgress
            Dim MyDevinfo As DeviceDevinfo
            Select Case events
                Case DeviceEvent.DEVICE_EVENT_WAITING
                Case DeviceEvent.DEVICE_EVENT_PROGRESS
                    MyProgress = CType(Marshal.PtrToStructure(data, GetType(DeviceProgress)), DeviceProgress)
                    ' VB "/" divides as Double and the assignment rounds to Integer. For example,
                    ' Current 512 of Maximum 2048 gives 0.25 * 100 = 25.
                    Progress = MyProgress.Current / MyProgress.Maximum * 100
                Case DeviceEvent.DEVICE_EVENT_DEVINFO
                    MyDevinfo = CType(Marshal.PtrToStructure(data, GetType(DeviceDevinfo)), DeviceDevinfo)
            End Select

            ' BackgroundWorker passes this to BWorker_ProgressChanged, which raises StatusUpdate
            ' on the thread that started the worker.
            Me.BWorker.ReportProgress(Progress, StatusMessage.DeviceForEach)
        End Sub

#Region "Downloadfunktionen"
        ''' <summary>
        ''' HandshakeReceived and DataBlockReceived are raised directly on the worker thread, or on
        ''' the caller's thread during ReadBinary, so UI handlers must marshal themselves.
        ''' StatusUpdate and DownloadComplete normally come through BackgroundWorker events.
        ''' </summary>
        Public Event HandshakeReceived()
        Public Event DataBlockReceived(ByVal BinData() As Byte)
        Public Event StatusUpdate(ByVal Progress As Integer, ByVal Message As LibdivecomputerOld.StatusMessage)
        Public Event DownloadComplete(ByVal Status As DeviceStatusEnum)

        ''' <summary>
        ''' The default stop date makes SensusUltraCallback keep and raise every record.
        ''' </summary>
        Public Sub DownloadSensusUltra()
            DownloadSensusUltra(New DateTime(2000, 1, 1))
        End Sub
        ''' <summary>
        ''' A call while a download runs is ignored without any event. TimestampDate is only changed
        ''' when the worker is idle.
        ''' </summary>
        Public Sub DownloadSensusUltra(ByVal StopDate As DateTime)
            Dim Device As DeviceTypeEnum = DeviceTypeEnum.DEVICE_TYPE_REEFNET_SENSUSULTRA
            If BWorker.IsBusy <> True Then
                TimestampDate = StopDate
                ' Start the asynchronous operation.
                BWorker.RunWorkerAsync(Device)

            End If
        End Sub
        Public Sub DownloadUwatecSmart()
            DownloadUwatecSmart(New DateTime(2000, 1, 1))
        End Sub
        ''' <summary>
        ''' TimestampDate is assigned even when the call then returns because the worker is busy.
        ''' With ReadFromBinary set, the saved file is replayed synchronously on this thread,
        ''' StopDate plays no part, and the worker never starts.
        ''' </summary>
        Public Sub DownloadUwatecSmart(ByVal StopDate As DateTime)
            Dim Device As DeviceTypeEnum = DeviceTypeEnum.DEVICE_TYPE_UWATEC_SMART
            TimestampDate = StopDate

            If m_ReadFromBinary Then
                ReadBinary(Device)
                Exit Sub
            ElseIf BWorker.IsBusy Then
                Exit Sub
            End If

            ' Start the asynchronous operation.
            BWorker.RunWorkerAsync(Device)
        End Sub
        ''' <summary>
        ''' Stop date shared by the date-driven paths. BWorker_DoWork hands it to DLUwatecSmart
        ''' once, while SensusUltraCallback reads it again for every record.
        ''' </summary>
        Dim TimestampDate As DateTime
        ''' <summary>
        ''' There is no stop criterion and no replay branch here; the device memory is dumped into
        ''' m_Data.
        ''' </summary>
        Public Sub DownloadUwatecAladin()
            Dim Device As DeviceTypeEnum = DeviceTypeEnum.DEVICE_TYPE_UWATEC_ALADIN

            If BWorker.IsBusy <> True Then
                ' Start the asynchronous operation.
                BWorker.RunWorkerAsync(Device)

            End If
        End Sub

        Public Sub DownloadUwatecMemomouse()
            DownloadUwatecMemomouse(0)
        End Sub
        ''' <summary>
        ''' Passed unchanged to uwatec_memomouse_device_set_timestamp; the parameterless overload
        ''' stores 0.
        ''' </summary>
        Dim TimestampInt As Integer
        ''' <summary>
        ''' Same order as DownloadUwatecSmart: a replay from file short-circuits the worker, and a
        ''' busy worker makes the call a no-op.
        ''' </summary>
        Public Sub DownloadUwatecMemomouse(ByVal Timestamp As Integer)
            Dim Device As DeviceTypeEnum = DeviceTypeEnum.DEVICE_TYPE_UWATEC_MEMOMOUSE
            TimestampInt = Timestamp

            If m_ReadFromBinary Then
                ReadBinary(Device)
                Exit Sub
            ElseIf BWorker.IsBusy Then
                Exit Sub
            End If

            ' Start the asynchronous operation.
            BWorker.RunWorkerAsync(Device)

        End Sub

        ''' <summary>
        ''' This only sets CancellationPending, which takes effect the next time SensusUltraCallback
        ''' or UwatecSmartCallback runs. DLUwatecAladin and DLUwatecMemomouse use device_dump
        ''' without block callbacks, so they run to the end. DownloadComplete still fires with
        ''' whatever status the DL method returns.
        ''' </summary>
        Public Sub CancelDownload()
            BWorker.CancelAsync()
        End Sub
#End Region

#Region "Downloadfunktionen"
        'Ablauf
        '1. Lade Libdivecomputer DLL
        '2. Initialisierung
        '3. Device öffnen
        '4. Deviceveränderung ermitte, und Callback-Funtion registrieren, die bei Veränderung aufgerufen wird
        Private Function DLSensusUltra() As DeviceStatusEnum
            ' New Byte(SensusUltraHandshakeSize) has one element more than the size that UBound
            ' passes. The last element is never filled.
            m_Handshake = New Byte(SensusUltraHandshakeSize) {}
            ' Worker-thread sequence: open, register events, handshake into m_Handshake, enumerate
            ' records into m_DataList, close. It returns the first failing status; after a
            ' successful enumeration, the close status decides the result.
            Dim res As Integer
            Dim device As New IntPtr
            Dim cancallback As dive_callback
            Dim EventFunc As device_event_callback
            Dim Data(16384) As Byte 'ActualMemory = 2080768 Space maximum Memory = 2097152
            Dim BinData(6) As Byte
            Dim events As UInteger
            'Register call back function
            cancallback = New dive_callback(AddressOf SensusUltraCallback)
            EventFunc = New device_event_callback(AddressOf EventCallback)
            ' 7 = WAITING (1) | PROGRESS (2) | DEVINFO (4), so EventCallback receives all three
            ' kinds.
            events = 7

            'Logfile einstellen
            Me.BWorker.ReportProgress(0, StatusMessage.Initialize)
            If Me.m_WriteToLogfile = True Then message_set_logfile(Me.m_Logfile)

            'Open connection
            Me.BWorker.ReportProgress(0, StatusMessage.DeviceOpen)
            ' device starts as IntPtr.Zero and the open call fills it ByRef. If opening fails
            ' there is no handle, so the method returns without device_close.
            res = reefnet_sensusultra_device_open(device, Me.m_PortName)
            If res <> DeviceStatusEnum.DEVICE_STATUS_SUCCESS Then Return res

            'Register call back function
            res = device_set_events(device, events, EventFunc, Nothing)
            'Handshake with device (low level communication)
            Me.BWorker.ReportProgress(0, StatusMessage.DeviceHandshake)
            ' Read right after opening, so DeviceType is set even if the handshake then fails.
            m_DeviceType = device_get_type(device)
            ' A failed handshake closes the handle before returning.
            res = device_handshake(device, m_Handshake, UBound(m_Handshake))
            If res <> DeviceStatusEnum.DEVICE_STATUS_SUCCESS Then device_close(device) : Return res
            RaiseEvent HandshakeReceived()

            'Downloaden der Datensätze (high level communication)
            m_DataList.Clear()
            Me.BWorker.ReportProgress(0, StatusMessage.DeviceForEach)
            res = device_foreach(device, cancallback, Nothing)
            ' This reverses the whole flat byte list, not the order of blocks. For example, bytes
            ' A B C from one block and D E from the next end up as E D C B A.
            m_DataList.Reverse()

            'Device schließen
            Me.BWorker.ReportProgress(100, StatusMessage.DeviceClose)
            Dim closeRes As Integer = device_close(device)
            ' A foreach error takes precedence; a failing close becomes the result only when the
            ' enumeration succeeded.
            If res = DeviceStatusEnum.DEVICE_STATUS_SUCCESS Then res = closeRes

            ' Kept alive past device_close because the delegate stays registered on the handle for
            ' every native call up to the close.
            GC.KeepAlive(EventFunc) 'GarbageCollector can't delete EventFunc
            Return res
        End Function
        ''' <summary>
        ''' Worker-thread sequence: open, handshake, read the version into m_Handshake, program the
        ''' device with a timestamp derived from StopDate, enumerate blocks through
        ''' UwatecSmartCallback, close. Every failure after open closes the handle and returns that
        ''' status. With WriteToBinary, the file receives the version bytes followed by each block.
        ''' </summary>
        Private Function DLUwatecSmart(ByVal StopDate As DateTime) As DeviceStatusEnum
            Dim res As Integer
            Dim device As New IntPtr
            Dim cancallback As dive_callback
            Dim EventFunc As device_event_callback
            Dim events As UInteger
            Dim ReferenceTimeBegin As DateTime = New DateTime(2000, 1, 1)
            'Buffer/Speicherbereiche für die Werteübertragung vorbereiten
            m_Handshake = New Byte(SmartVersionSize - 1) {}

            'Register call back function
            cancallback = New dive_callback(AddressOf UwatecSmartCallback)
            EventFunc = New device_event_callback(AddressOf EventCallback)
            events = 7

            'Logfile einstellen
            Me.BWorker.ReportProgress(0, StatusMessage.Initialize)
            If Me.m_WriteToLogfile = True Then message_set_logfile(Me.m_Logfile)
            'Binärdatei vorbereitung
            If Me.m_WriteToBinary = True Then WriteBinary(New Byte() {}, FileMode.Create)

            'Open connection
            Me.BWorker.ReportProgress(0, StatusMessage.DeviceOpen)
            res = uwatec_smart_device_open(device)
            If res <> DeviceStatusEnum.DEVICE_STATUS_SUCCESS Then Return res

            'Register call back function
            res = device_set_events(device, events, EventFunc, Nothing)

            'Handshake with device (low level communication)
            Me.BWorker.ReportProgress(0, StatusMessage.DeviceHandshake)
            m_DeviceType = device_get_type(device)
            ' Unlike the DLSensusUltra path, this handshake takes no buffer; m_Handshake is filled
            ' by the version call next.
            res = uwatec_smart_device_handshake(device)
            If res <> DeviceStatusEnum.DEVICE_STATUS_SUCCESS Then device_close(device) : Return res

            'Version ermitteln
            Me.BWorker.ReportProgress(0, StatusMessage.DeviceVersion)
            ' Fills m_Handshake.Length (SmartVersionSize) bytes. Bytes 0 to 3 are read below as a
            ' 32-bit count of half-seconds.
            res = uwatec_smart_device_version(device, m_Handshake, m_Handshake.Length)
            If res <> DeviceStatusEnum.DEVICE_STATUS_SUCCESS Then device_close(device) : Return res
            'Handshake = Version in Binärdatei übertragen 
            If Me.m_WriteToBinary = True Then WriteBinary(m_Handshake, FileMode.Append)
            RaiseEvent HandshakeReceived()


            'Setzt Zeit in Tauchgeräte (high level communication)
            '- Zeitunterschied von Gerätezeit und echter Zeit feststellen
            Dim NewTimestamp As Integer
            Dim BeginTime As DateTime
            Dim OffsetTime As TimeSpan
            Dim NewTime As TimeSpan
            Me.BWorker.ReportProgress(0, StatusMessage.DeviceSetTimestamp)
            ' The default stop date requests everything, which is timestamp 0.
            If StopDate = ReferenceTimeBegin Then
                'Kompletter Download der Tauchgänge
                NewTimestamp = 0
            Else
                ' BeginTime is the reference date shifted by the version value divided by 2, in
                ' seconds, and OffsetTime is how far the wall clock has moved past it. For
                ' example, with the wall clock 1000 s past BeginTime and StopDate 5000 s after the
                ' reference, NewTimestamp = (5000 - 1000) * 2 = 8000. Assigning the Double to
                ' Integer rounds to nearest.
                BeginTime = ReferenceTimeBegin.AddSeconds(BitConverter.ToUInt32(m_Handshake, 0) / 2)
                OffsetTime = Now.Subtract(BeginTime)
                NewTime = StopDate.Subtract(ReferenceTimeBegin)
                NewTimestamp = NewTime.Subtract(OffsetTime).TotalSeconds * 2
                ' A stop date that maps before device time 0 falls back to 0, the same as a full
                ' download.
                If NewTimestamp < 0 Then NewTimestamp = 0
            End If
            res = uwatec_smart_device_set_timestamp(device, NewTimestamp)
            If res <> DeviceStatusEnum.DEVICE_STATUS_SUCCESS Then device_close(device) : Return res


            'Downloaden der Datensätze (high level communication)
            Me.BWorker.ReportProgress(0, StatusMessage.DeviceForEach)
            res = device_foreach(device, cancallback, Nothing)
            ' Unlike DLSensusUltra, a failed enumeration closes and returns at once, so the
            ' foreach error is returned and the close status is dropped.
            If res <> DeviceStatusEnum.DEVICE_STATUS_SUCCESS Then device_close(device) : Return res

            'Device schließen
            Me.BWorker.ReportProgress(100, StatusMessage.DeviceClose)
            ' On the success path the close status is the method's result.
            res = device_close(device)

            GC.KeepAlive(EventFunc) 'GarbageCollector can't delete EventFunc
            Return res
        End Function
        Private Function DLUwatecAladin() As DeviceStatusEnum
            ' The array has AladinDataSize + 1 elements, while UBound passes AladinDataSize as the
            ' size. Len receives the dumped byte count, but m_Data keeps its full length.
            m_Data = New Byte(AladinDataSize) {}
            Dim res As Integer
            Dim device As New IntPtr
            Dim EventFunc As device_event_callback
            Dim events As UInteger
            'Register call back function
            EventFunc = New device_event_callback(AddressOf EventCallback)
            events = 7

            'Logfile einstellen
            Me.BWorker.ReportProgress(0, StatusMessage.Initialize)
            If Me.m_WriteToLogfile = True Then message_set_logfile(Me.m_Logfile)

            'Open connection
            Me.BWorker.ReportProgress(0, StatusMessage.DeviceOpen)
            Dim Len As UInteger
            res = uwatec_aladin_device_open(device, Me.m_PortName)
            If res <> DeviceStatusEnum.DEVICE_STATUS_SUCCESS Then Return res
            m_DeviceType = device_get_type(device)

            'Register call back function
            res = device_set_events(device, events, EventFunc, Nothing)
            ' There is no handshake step; the dump follows event registration directly, and
            ' progress comes only through EventCallback.
            Me.BWorker.ReportProgress(0, StatusMessage.DeviceForEach)
            'Downloaden der Datensätze (high level communication)
            res = device_dump(device, m_Data, UBound(m_Data), Len)
            'Device schließen
            Me.BWorker.ReportProgress(100, StatusMessage.DeviceClose)
            Dim closeRes As Integer = device_close(device)
            ' Same precedence as DLSensusUltra: a dump error first, otherwise the close status.
            If res = DeviceStatusEnum.DEVICE_STATUS_SUCCESS Then res = closeRes

            GC.KeepAlive(EventFunc) 'GarbageCollector can't delete EventFunc
            Return res
        End Function
        ''' <summary>
        ''' Opens, sets the device timestamp to Stoptime, dumps into m_Data, trims to the reported
        ''' length, optionally saves, then closes. A failure after opening closes the handle and
        ''' returns that status, leaving m_Data as the freshly allocated, untrimmed buffer.
        ''' </summary>
        Private Function DLUwatecMemomouse(ByVal Stoptime As UInteger) As DeviceStatusEnum
            Dim res As Integer
            Dim device As New IntPtr
            Dim EventFunc As device_event_callback
            Dim events As UInteger
            'Register call back function
            EventFunc = New device_event_callback(AddressOf EventCallback)
            events = 7
            m_Data = New Byte(MemomouseDataSize) {}


            'Logfile einstellen
            Me.BWorker.ReportProgress(0, StatusMessage.Initialize)
            If Me.m_WriteToLogfile = True Then message_set_logfile(Me.m_Logfile)

            'Open connection
            Me.BWorker.ReportProgress(0, StatusMessage.DeviceOpen)
            Dim Len As UInteger
            res = uwatec_memomouse_device_open(device, Me.m_PortName)
            If res <> DeviceStatusEnum.DEVICE_STATUS_SUCCESS Then Return res
            m_DeviceType = device_get_type(device)

            'Register call back function
            res = device_set_events(device, events, EventFunc, Nothing)
            Me.BWorker.ReportProgress(0, StatusMessage.DeviceSetTimestamp)
            res = uwatec_memomouse_device_set_timestamp(device, Stoptime)
            If res <> DeviceStatusEnum.DEVICE_STATUS_SUCCESS Then device_close(device) : Return res

            'Downloaden der Datensätze (high level communication)
            res = device_dump(device, m_Data, UBound(m_Data), Len)
            If res <> DeviceStatusEnum.DEVICE_STATUS_SUCCESS Then device_close(device) : Return res
            ' Len is UInteger and 1 is an Integer, so the subtraction is done as Long. Len 0
            ' therefore gives -1 and an empty array, and Len 1200 keeps indexes 0 to 1199.
            ReDim Preserve m_Data(Len - 1)
            'Records in Binärdatei schreiben
            If Me.WriteToBinary Then WriteBinary(m_Data, FileMode.Create)

            'Device schließen
            Me.BWorker.ReportProgress(100, StatusMessage.DeviceClose)
            res = device_close(device)

            GC.KeepAlive(EventFunc) 'GarbageCollector can't delete EventFunc
            Return res
        End Function
#End Region

#Region "Format1File-Support"
        'Initialisierung vom Format1LogFile
        Private Declare Function message_set_logfile Lib "libdivecomputer-old.dll" (ByVal logfile As String) As Integer
#End Region

#Region "Memberfunctions"
        ''' <summary>
        ''' Passed to the open calls in DLSensusUltra, DLUwatecAladin and DLUwatecMemomouse;
        ''' uwatec_smart_device_open takes no port name.
        ''' </summary>
        Private m_PortName As String = "COM1"
        ''' <summary>
        ''' Handed to message_set_logfile before opening the device, only when WriteToLogfile is
        ''' True.
        ''' </summary>
        Private m_Logfile As String = Common.AppDataPath & "Libdivecomputer.txt"
        Private m_WriteToLogfile As Boolean = False
        ''' <summary>
        ''' Result buffer of DLUwatecAladin, DLUwatecMemomouse and the memomouse replay; each of
        ''' them assigns a new array.
        ''' </summary>
        Private m_Data() As Byte
        ''' <summary>
        ''' Filled only by SensusUltraCallback, holding one boxed Byte per element.
        ''' </summary>
        Private m_DataList As New ArrayList
        ''' <summary>
        ''' Reassigned by DLSensusUltra, DLUwatecSmart and the smart replay, so its length depends
        ''' on which path ran last.
        ''' </summary>
        Private m_Handshake() As Byte
        ''' <summary>
        ''' Output and input default to the same path, so a recorded session can be replayed just by
        ''' setting ReadFromBinary.
        ''' </summary>
        Private m_BinaryOutputfile As String = Common.AppDataPath & "Libdivecomputer.bin"
        Private m_BinaryInputfile As String = Common.AppDataPath & "Libdivecomputer.bin"
        Private m_WriteToBinary As Boolean = False
        ''' <summary>
        ''' When True, DownloadUwatecSmart and DownloadUwatecMemomouse replay the input file instead
        ''' of starting the worker; the other two downloads do not read it.
        ''' </summary>
        Private m_ReadFromBinary As Boolean = False
        ''' <summary>
        ''' Set by device_get_type after a successful open. A failed open or a file replay leaves
        ''' the previous value.
        ''' </summary>
        Private m_DeviceType As DeviceTypeEnum

        Public Property PortName() As String
            Get
                Return Me.m_PortName
            End Get
            Set(ByVal value As String)
                Me.m_PortName = value
            End Set
        End Property
        Public Property Logfile() As String
            Get
                Return Me.m_Logfile
            End Get
            Set(ByVal value As String)
                Me.m_Logfile = value
            End Set
        End Property
        Public Property WriteToLogfile() As Boolean
            Get
                Return Me.m_WriteToLogfile
            End Get
            Set(ByVal value As Boolean)
                Me.m_WriteToLogfile = value
            End Set
        End Property
        ''' <summary>
        ''' Returns the array instance itself, so the caller sees the same buffer until the next
        ''' download assigns a new one.
        ''' </summary>
        Public Property Data() As Byte()
            Get
                Return Me.m_Data
            End Get
            Set(ByVal value As Byte())
                Me.m_Data = value
            End Set
        End Property
        ''' <summary>
        ''' For a DLSensusUltra download the list is final only after DownloadComplete, since the
        ''' callback appends during the walk and the method reverses it at the end.
        ''' </summary>
        Public Property DataList() As ArrayList
            Get
                Return Me.m_DataList
            End Get
            Set(ByVal value As ArrayList)
                Me.m_DataList = value
            End Set
        End Property
        Public Property Handshake() As Byte()
            Get
                Return Me.m_Handshake
            End Get
            Set(ByVal value As Byte())
                Me.m_Handshake = value
            End Set
        End Property
        Public Property BinaryOutputfile() As String
            Get
                Return Me.m_BinaryOutputfile
            End Get
            Set(ByVal value As String)
                Me.m_BinaryOutputfile = value
            End Set
        End Property
        Public Property BinaryInputfile() As String
            Get
                Return Me.m_BinaryInputfile
            End Get
            Set(ByVal value As String)
                Me.m_BinaryInputfile = value
            End Set
        End Property
        Public Property WriteToBinary() As Boolean
            Get
                Return Me.m_WriteToBinary
            End Get
            Set(ByVal value As Boolean)
                Me.m_WriteToBinary = value
            End Set
        End Property
        Public Property ReadFromBinary() As Boolean
            Get
                Return Me.m_ReadFromBinary
            End Get
            Set(ByVal value As Boolean)
                Me.m_ReadFromBinary = value
            End Set
        End Property
        ''' <summary>
        ''' Before any device has been opened this holds DEVICE_TYPE_NULL, the enum's zero value.
        ''' </summary>
        Public ReadOnly Property DeviceType() As DeviceTypeEnum
            Get
                Return m_DeviceType
            End Get
        End Property

#End Region


#Region "const"
        Private Const SensusUltraPacketSize As Integer = 512
        Private Const SensusUltraUserSize As Integer = 16384
        Private Const SensusUltraDataSize As Integer = 2080768
        Private Const SensusUltraMemorySize As Integer = 2097152
        ''' <summary>
        ''' Sizes the DLSensusUltra handshake buffer, which is allocated one element larger.
        ''' </summary>
        Private Const SensusUltraHandshakeSize As Integer = 24
        Private Const SensusUltraSenseSize As Integer = 6


        ''' <summary>
        ''' Shared by DLUwatecSmart's version buffer and ReadBinary's header read, so changing it
        ''' changes the replay file format and breaks files already saved.
        ''' </summary>
        Private Const SmartVersionSize As Integer = 9
        Private Const SmartDataSize As Integer = 2097152
        ''' <summary>
        ''' AladinDataSize and MemomouseDataSize act as both array upper bound and size argument, so
        ''' each buffer has one spare element.
        ''' </summary>
        Private Const AladinDataSize As Integer = 2049

        Private Const MemomouseDataSize As Integer = 32767
#End Region

#Region "Enumeration"
        ''' <summary>
        ''' Members take implicit values 0, 1, 2 and so on in declaration order, and
        ''' device_get_type's native integer is read as this enum. Inserting or reordering members
        ''' changes which device a number means.
        ''' </summary>
        Public Enum DeviceTypeEnum
            DEVICE_TYPE_NULL
            DEVICE_TYPE_SUUNTO_SOLUTION
            DEVICE_TYPE_SUUNTO_EON
            DEVICE_TYPE_SUUNTO_VYPER
            DEVICE_TYPE_SUUNTO_VYPER2
            DEVICE_TYPE_SUUNTO_D9
            DEVICE_TYPE_REEFNET_SENSUS
            DEVICE_TYPE_REEFNET_SENSUSPRO
            DEVICE_TYPE_REEFNET_SENSUSULTRA
            DEVICE_TYPE_UWATEC_ALADIN
            DEVICE_TYPE_UWATEC_MEMOMOUSE
            DEVICE_TYPE_UWATEC_SMART
            DEVICE_TYPE_OCEANIC_ATOM2
            DEVICE_TYPE_OCEANIC_VEO250
            DEVICE_TYPE_OCEANIC_VTPRO
            DEVICE_TYPE_MARES_NEMO
        End Enum
        ''' <summary>
        ''' Native calls return these codes directly; throughout the class, only 0 counts as
        ''' success.
        ''' </summary>
        Public Enum DeviceStatusEnum
            DEVICE_STATUS_SUCCESS = 0
            DEVICE_STATUS_UNSUPPORTED = -1
            DEVICE_STATUS_TYPE_MISMATCH = -2
            DEVICE_STATUS_ERROR = -3
            DEVICE_STATUS_IO = -4
            DEVICE_STATUS_TIMEOUT = -5
            DEVICE_STATUS_PROTOCOL = -6
            DEVICE_STATUS_MEMORY = -7
        End Enum
        ''' <summary>
        ''' Sent as ReportProgress UserState and cast back in BWorker_ProgressChanged, so values
        ''' must stay within this enum.
        ''' </summary>
        Public Enum StatusMessage
            Initialize
            DeviceOpen
            DeviceHandshake
            DeviceVersion
            DeviceSetTimestamp
            DeviceForEach
            DeviceDump
            DeviceClose
        End Enum
        'Flags used to determine what status events are received.
        Public Enum DeviceEvent
            ''' <summary>
            ''' Bit values so they can be OR-ed into the mask handed to device_set_events, as the
            ''' value 7 in the DL methods does.
            ''' </summary>
            DEVICE_EVENT_WAITING = 1 << 0
            DEVICE_EVENT_PROGRESS = 1 << 1
            DEVICE_EVENT_DEVINFO = 1 << 2
        End Enum
#End Region

#Region "Structs"
        'Informations received by the device. -> Type DEVICE_EVENT_DEVINFO
        Private Structure DeviceDevinfo
            ''' <summary>
            ''' Marshal.PtrToStructure copies these fields in order from the event pointer, so their
            ''' order and UInteger width must match the native layout.
            ''' </summary>
            Public Model As UInteger
            Public Firmware As UInteger
            Public Serial As UInteger
        End Structure
        'Progress information. -> Type DEVICE_EVENT_PROGRESS
        Private Structure DeviceProgress
            ''' <summary>
            ''' Same layout constraint; Maximum is the divisor of the percentage in EventCallback.
            ''' </summary>
            Public Current As UInteger
            Public Maximum As UInteger
        End Structure
#End Region

#Region "Declares"
        'Call backs
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
        Private Delegate Sub device_event_callback(ByRef device As IntPtr, ByVal [event] As DeviceEvent, ByVal data As IntPtr, ByVal userdata As IntPtr)

        'Shared function and Structs
        Private Declare Function device_get_type Lib "libdivecomputer-old.dll" (ByVal device As IntPtr) As DeviceTypeEnum
        ''' <summary>
        ''' Each buffer import pairs the array with the size argument at index 2. Callers must pass
        ''' a size no larger than the array, as the UBound and Length arguments do.
        ''' </summary>
        Private Declare Function device_handshake Lib "libdivecomputer-old.dll" Alias "device_handshake" (ByVal device As IntPtr, <[In](), [Out](), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=2)> ByVal data() As Byte, ByVal size As UInteger) As DeviceStatusEnum
        Private Declare Function device_version Lib "libdivecomputer-old.dll" Alias "device_version" (ByVal device As IntPtr, <[In](), [Out](), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=2)> ByVal data() As Byte, ByVal size As UInteger) As DeviceStatusEnum
        ''' <summary>
        ''' result receives the number of bytes actually dumped, which DLUwatecMemomouse uses to
        ''' trim m_Data.
        ''' </summary>
        Private Declare Function device_dump Lib "libdivecomputer-old.dll" Alias "device_dump" (ByVal device As IntPtr, <[In](), [Out](), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=2)> ByVal data() As Byte, ByVal size As UInteger, ByRef result As UInteger) As DeviceStatusEnum
        ''' <summary>
        ''' The delegate is needed only for the duration of this call, so it gets no GC.KeepAlive,
        ''' unlike the event delegate kept on the handle.
        ''' </summary>
        Private Declare Function device_foreach Lib "libdivecomputer-old.dll" (ByVal device As IntPtr, ByVal callback As dive_callback, ByVal userdata As IntPtr) As DeviceStatusEnum
        Private Declare Function device_close Lib "libdivecomputer-old.dll" (ByVal device As IntPtr) As DeviceStatusEnum

        'Register event callback
        Private Declare Function device_set_events Lib "libdivecomputer-old.dll" Alias "device_set_events" (ByVal device As IntPtr, ByVal events As UInteger, ByVal callback As device_event_callback, ByVal userdata As IntPtr) As DeviceStatusEnum

        'Reefnet Sensus Ultra related functions
        Private Declare Function reefnet_sensusultra_device_open Lib "libdivecomputer-old.dll" (ByRef device As IntPtr, ByVal name As String) As DeviceStatusEnum
        Private Declare Function reefnet_sensusultra_device_set_maxretries Lib "libdivecomputer-old.dll" (ByVal device As IntPtr, ByVal maxretries As UInteger) As DeviceStatusEnum

        Private Declare Function reefnet_sensusultra_device_read_user Lib "libdivecomputer-old.dll" (ByVal device As IntPtr, <[In](), [Out](), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=2)> ByVal data() As Byte, ByVal size As UInteger) As DeviceStatusEnum
        Private Declare Function reefnet_sensusultra_device_sense Lib "libdivecomputer-old.dll" (ByVal device As IntPtr, <[In](), [Out](), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=2)> ByVal data() As Byte, ByVal size As UInteger) As DeviceStatusEnum


        Private Declare Function reefnet_sensusultra_device_write_interval Lib "libdivecomputer-old.dll" (ByVal device As IntPtr, ByVal value As UInteger) As DeviceStatusEnum
        Private Declare Function reefnet_sensusultra_device_write_threshold Lib "libdivecomputer-old.dll" (ByVal device As IntPtr, ByVal value As UInteger) As DeviceStatusEnum
        Private Declare Function reefnet_sensusultra_device_write_endcount Lib "libdivecomputer-old.dll" (ByVal device As IntPtr, ByVal value As UInteger) As DeviceStatusEnum
        Private Declare Function reefnet_sensusultra_device_write_averaging Lib "libdivecomputer-old.dll" (ByVal device As IntPtr, ByVal value As UInteger) As DeviceStatusEnum

        'Uwatek Smart Compudive related functionality
        Private Declare Function uwatec_smart_device_open Lib "libdivecomputer-old.dll" (ByRef device As IntPtr) As DeviceStatusEnum
        ''' <summary>
        ''' timestamp is an unsigned 32-bit value; DLUwatecSmart passes its Integer NewTimestamp,
        ''' which the clamp keeps at 0 or above.
        ''' </summary>
        Private Declare Function uwatec_smart_device_set_timestamp Lib "libdivecomputer-old.dll" (ByVal device As IntPtr, ByVal timestamp As UInteger) As DeviceStatusEnum
        Private Declare Function uwatec_smart_device_handshake Lib "libdivecomputer-old.dll" (ByVal device As IntPtr) As DeviceStatusEnum
        Private Declare Function uwatec_smart_device_version Lib "libdivecomputer-old.dll" (ByVal device As IntPtr, <[In](), [Out](), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=2)> ByVal versiondata() As Byte, ByVal versionsize As UInteger) As DeviceStatusEnum

        'Uwatek Aladin related functionality
        Private Declare Function uwatec_aladin_device_open Lib "libdivecomputer-old.dll" (ByRef device As IntPtr, ByVal name As String) As DeviceStatusEnum

        'Uwatek Memomouse related functionality
        Private Declare Function uwatec_memomouse_device_open Lib "libdivecomputer-old.dll" (ByRef device As IntPtr, ByVal name As String) As DeviceStatusEnum
        Private Declare Function uwatec_memomouse_device_set_timestamp Lib "libdivecomputer-old.dll" (ByVal device As IntPtr, ByVal timestamp As UInteger) As DeviceStatusEnum


#End Region

#Region "Worker"

        ''' <summary>
        ''' WithEvents lets the Handles clauses below attach the three worker events. The single
        ''' instance and the IsBusy checks mean only one worker download runs at a time.
        ''' </summary>
        Private WithEvents BWorker As New System.ComponentModel.BackgroundWorker
        ''' <summary>
        ''' Dispatches on the device type given to RunWorkerAsync and stores the DL method's status
        ''' in e.Result. The stop values are read from the fields once, at this point.
        ''' </summary>
        Private Sub BWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
            ' Do some time-consuming work on this thread.
            Select Case CType(e.Argument, DeviceTypeEnum)
                Case DeviceTypeEnum.DEVICE_TYPE_REEFNET_SENSUSULTRA : e.Result = DLSensusUltra()
                Case DeviceTypeEnum.DEVICE_TYPE_UWATEC_SMART : e.Result = DLUwatecSmart(Me.TimestampDate)
                Case DeviceTypeEnum.DEVICE_TYPE_UWATEC_ALADIN : e.Result = DLUwatecAladin()
                Case DeviceTypeEnum.DEVICE_TYPE_UWATEC_MEMOMOUSE : e.Result = DLUwatecMemomouse(Me.TimestampInt)
                Case Else
            End Select
        End Sub
        ''' <summary>
        ''' Raised on the thread that called RunWorkerAsync when it has a synchronization context,
        ''' such as the UI thread.
        ''' </summary>
        Private Sub BWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
            RaiseEvent StatusUpdate(e.ProgressPercentage, CType(e.UserState, StatusMessage))
        End Sub
        ''' <summary>
        ''' DoWork never sets e.Cancel, so even a cancelled download reports the status its DL
        ''' method returned here.
        ''' </summary>
        Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
            'Status Aktualisieren
            RaiseEvent DownloadComplete(CType(e.Result, DeviceStatusEnum))

        End Sub

#End Region

#Region "Binary"
        ''' <summary>
        ''' An empty path disables writing. BinaryWriter.Write(Byte()) writes the raw bytes without
        ''' a length prefix, so the file is a plain concatenation. Closing the writer also closes
        ''' fs.
        ''' </summary>
        Private Sub WriteBinary(ByVal ArrBytes() As Byte, Optional ByVal fMode As FileMode = FileMode.Create)
            If Me.m_BinaryOutputfile = "" Then Exit Sub
            Dim fs As New FileStream(Me.m_BinaryOutputfile, fMode, FileAccess.Write)
            Dim w As BinaryWriter = New BinaryWriter(fs)
            w.Write(ArrBytes)
            w.Close()
            fs.Close()
        End Sub
        ''' <summary>
        ''' Synchronous replay on the caller's thread that raises the same events a live download
        ''' would and ends with DownloadComplete success. A blank path or a missing file returns
        ''' without raising any event.
        ''' </summary>
        Private Sub ReadBinary(ByVal devType As DeviceTypeEnum)
            If Me.m_BinaryInputfile = "" Then Exit Sub
            If Not File.Exists(Me.m_BinaryInputfile) Then Exit Sub
            Dim fs As New FileStream(Me.m_BinaryInputfile, FileMode.Open, FileAccess.Read)
            Dim r As New BinaryReader(fs)
            Dim arrReadBytes As Byte()
            Dim BlockSize As Integer

            Select Case devType
                Case DeviceTypeEnum.DEVICE_TYPE_UWATEC_SMART
                    m_Handshake = r.ReadBytes(SmartVersionSize)
                    RaiseEvent HandshakeReceived()
                    ' Each block must store its own total length as a 32-bit value at offset 4.
                    ' For example, at position 9 the reader peeks 8 bytes, finds 120, steps back
                    ' to 9, and reads bytes 9 to 128 as one block, leaving the position at 129.
                    Do Until fs.Position >= fs.Length
                        arrReadBytes = r.ReadBytes(8)
                        BlockSize = BitConverter.ToUInt32(arrReadBytes, 4)
                        fs.Position = fs.Position - 8
                        arrReadBytes = r.ReadBytes(BlockSize)
                        RaiseEvent DataBlockReceived(arrReadBytes)
                    Loop
                Case DeviceTypeEnum.DEVICE_TYPE_UWATEC_MEMOMOUSE
                    ' The whole file becomes m_Data, mirroring how DLUwatecMemomouse saves it; no
                    ' handshake or block events are raised for this type.
                    m_Data = r.ReadBytes(CInt(fs.Length))
            End Select
            r.Close()

            fs.Close()

            RaiseEvent DownloadComplete(DeviceStatusEnum.DEVICE_STATUS_SUCCESS)

        End Sub


#End Region

    End Class
End Namespace
