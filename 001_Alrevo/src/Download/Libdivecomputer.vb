' Downloads dive data from a dive computer through the native libdivecomputer library on a
' background thread. DownloadUniversal hands a descriptor to a BackgroundWorker whose DoWork runs
' DLUniversal. DLUniversal picks or creates a context and opens the first I/O device that succeeds
' through LibdivecomputerIO. It then opens the native device, registers the event and cancel
' callbacks, and either dumps raw memory to a binary file or walks the dives with foreach. Native
' callbacks surface as class events: each dive raises DataBlockReceived, and progress travels
' through ReportProgress to StatusUpdate, with DownloadComplete carrying the final status.
' CloseDevice and SetFingerprint act on the m_Device handle and m_OpenIndex left by the last
' download.
Option Explicit On

Imports System.IO
Imports System.ComponentModel
Imports System.Runtime.InteropServices


Namespace Alrevo.Download
Public Class Libdivecomputer

#Region "Imports"
    ''' <summary>
    ''' The device handle comes back through the ByRef argument, and the other three pointers are
    ''' the context, descriptor and I/O stream that DLUniversal prepares first.
    ''' </summary>
    <DllImportAttribute("libdivecomputer-0.dll", EntryPoint:="dc_device_open", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_device_open(ByRef device As IntPtr, context As IntPtr, descriptor As IntPtr, iostream As IntPtr) As DeviceStatusEnum
    End Function

    <DllImportAttribute("libdivecomputer-0.dll", EntryPoint:="dc_device_get_type", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_device_get_type(device As IntPtr) As eDeviceFamily
    End Function

    ''' <summary>
    ''' DLUniversal registers CancelCallback here, which returns 1 once the worker has a pending
    ''' cancellation and 0 otherwise.
    ''' </summary>
    <DllImportAttribute("libdivecomputer-0.dll", EntryPoint:="dc_device_set_cancel", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_device_set_cancel(device As IntPtr, callback As device_cancel_callback, userdata As IntPtr) As DeviceStatusEnum
    End Function

    ''' <summary>
    ''' The managed array is marshalled as a pointer, so its length must be passed separately as
    ''' size.
    ''' </summary>
    <DllImportAttribute("libdivecomputer-0.dll", EntryPoint:="dc_device_set_fingerprint", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_device_set_fingerprint(device As IntPtr, data() As Byte, size As UInt32) As DeviceStatusEnum
    End Function

    <DllImportAttribute("libdivecomputer-0.dll", EntryPoint:="dc_version", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_version(device As IntPtr, data() As Byte, size As UInt32) As DeviceStatusEnum
    End Function

    ''' <summary>
    ''' In/Out on the array makes the bytes the native side writes get copied back into the caller's
    ''' array.
    ''' </summary>
    <DllImportAttribute("libdivecomputer-0.dll", EntryPoint:="dc_device_read", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_device_read(device As IntPtr, address As UInt32, <[In](), Out()> data() As Byte, size As UInt32) As DeviceStatusEnum
    End Function

    <DllImportAttribute("libdivecomputer-0.dll", EntryPoint:="dc_device_write", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_device_write(device As IntPtr, address As UInt32, data() As Byte, size As UInt32) As DeviceStatusEnum
    End Function

    ''' <summary>
    ''' The dump fills a native buffer made with dc_buffer_new, which is then read through
    ''' dc_buffer_get_data and dc_buffer_get_size and released with dc_buffer_free.
    ''' </summary>
    <DllImportAttribute("libdivecomputer-0.dll", EntryPoint:="dc_device_dump", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_device_dump(device As IntPtr, buffer As IntPtr) As DeviceStatusEnum
    End Function

    ''' <summary>
    ''' The native side calls the dive callback once per dive it reads.
    ''' </summary>
    <DllImportAttribute("libdivecomputer-0.dll", EntryPoint:="dc_device_foreach", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_device_foreach(device As IntPtr, callback As dive_callback, userdata As IntPtr) As DeviceStatusEnum
    End Function

    <DllImportAttribute("libdivecomputer-0.dll", EntryPoint:="dc_device_close", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_device_close(device As IntPtr) As DeviceStatusEnum
    End Function

    ''' <summary>
    ''' The events argument is a bitmask of DeviceEvent flags that selects which events reach the
    ''' callback.
    ''' </summary>
    <DllImportAttribute("libdivecomputer-0.dll", EntryPoint:="dc_device_set_events", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_device_set_events(device As IntPtr, events As UInt32, callback As device_event_callback, userdata As IntPtr) As DeviceStatusEnum
    End Function

    ''' <summary>
    ''' CheckVersion treats only a return of 1 as true.
    ''' </summary>
    <DllImportAttribute("libdivecomputer-0.dll", EntryPoint:="dc_version_check", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_version_check(major As UInt32, minor As UInt32, micro As UInt32) As Integer
    End Function

    ''' <summary>
    ''' UIntPtr matches a native size_t, and DLUniversal passes zero as the starting capacity.
    ''' </summary>
    <DllImportAttribute("libdivecomputer-0.dll", EntryPoint:="dc_buffer_new", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_buffer_new(capacity As UIntPtr) As IntPtr
    End Function

    <DllImportAttribute("libdivecomputer-0.dll", EntryPoint:="dc_buffer_free", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub dc_buffer_free(buffer As IntPtr)
    End Sub

    <DllImportAttribute("libdivecomputer-0.dll", EntryPoint:="dc_buffer_get_size", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_buffer_get_size(buffer As IntPtr) As UIntPtr
    End Function

    <DllImportAttribute("libdivecomputer-0.dll", EntryPoint:="dc_buffer_get_data", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_buffer_get_data(buffer As IntPtr) As IntPtr
    End Function
#End Region

#Region "Structures, enumerations, and containers"
    ''' <summary>
    ''' The delegates use Cdecl to match the imports, and the native side holds instances of them,
    ''' so they must stay referenced while in use; DLUniversal does this with GC.KeepAlive and the
    ''' LogCB field.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function device_cancel_callback(userdata As IntPtr) As Integer
    ''' <summary>
    ''' SizeParamIndex tells the marshaller that data takes its length from size (parameter 1) and
    ''' fingerprint from fsize (parameter 3), so both arrays arrive at exactly those lengths.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function dive_callback(<[In]()>
                                 <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=1)>
                                 ByVal data() As Byte, ByVal size As UInt32,
                                 <[In]()>
                                 <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=3)>
                                 ByVal fingerprint() As Byte, ByVal fsize As UInt32, userdata As IntPtr) As Integer
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Sub device_event_callback(ByRef device As IntPtr, [event] As DeviceEvent, data As IntPtr, userdata As IntPtr)
    ''' <summary>
    ''' Sequential layout lets Marshal.PtrToStructure read this straight from the event's data
    ''' pointer. The field order and types must match the native struct.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure DeviceProgress
        Public Current As UInt32
        Public Maximum As UInt32
    End Structure
    <StructLayout(LayoutKind.Sequential)>
    Public Structure DeviceDevinfo
        Public Model As UInt32
        Public Firmware As UInt32
        Public Serial As UInt32
    End Structure
    ''' <summary>
    ''' DevTime is 32 bits and SysTime 64 bits, and with sequential layout the Long sits at its
    ''' natural alignment after DevTime.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure DeviceClock
        Public DevTime As UInt32
        Public SysTime As Long
    End Structure
    ''' <summary>
    ''' Each flag is a distinct bit (1, 2, 4, 8), so they can be ORed into the mask given to
    ''' dc_device_set_events.
    ''' </summary>
    Public Enum DeviceEvent
        DEVICE_EVENT_WAITING = 1 << 0
        DEVICE_EVENT_PROGRESS = 1 << 1
        DEVICE_EVENT_DEVINFO = 1 << 2
        DEVICE_EVENT_CLOCK = 1 << 3
    End Enum
    ''' <summary>
    ''' Zero is success, DONE is positive and errors are negative. ConfirmSuccess accepts only
    ''' DC_STATUS_SUCCESS, so any other value, DONE included, ends DLUniversal early.
    ''' </summary>
    Enum DeviceStatusEnum
        DC_STATUS_SUCCESS = 0
        DC_STATUS_DONE = 1
        DC_STATUS_UNSUPPORTED = -1
        DC_STATUS_INVALIDARGS = -2
        DC_STATUS_NOMEMORY = -3
        DC_STATUS_NODEVICE = -4
        DC_STATUS_NOACCESS = -5
        DC_STATUS_IO = -6
        DC_STATUS_TIMEOUT = -7
        DC_STATUS_PROTOCOL = -8
        DC_STATUS_DATAFORMAT = -9
        DC_STATUS_CANCELLED = -10
    End Enum
    ''' <summary>
    ''' Passed as the UserState of ReportProgress and cast back in BWorker_ProgressChanged before
    ''' StatusUpdate is raised.
    ''' </summary>
    Enum StatusMessage
        Initialize
        DeviceOpen
        DeviceHandshake
        DeviceVersion
        DeviceSetTimestamp
        DeviceForEach
        DeviceDump
        DeviceClose
    End Enum
    ''' <summary>
    ''' The upper 16 bits group the families and the low bits number them within a group, e.g. (3
    ''' &lt;&lt; 16) Or 2 = 196608 + 2 = 196610.
    ''' </summary>
    Public Enum eDeviceFamily
        DC_FAMILY_NULL = 0
        DC_FAMILY_SUUNTO_SOLUTION = (1 << 16) Or 0
        DC_FAMILY_SUUNTO_EON = (1 << 16) Or 1
        DC_FAMILY_SUUNTO_VYPER = (1 << 16) Or 2
        DC_FAMILY_SUUNTO_VYPER2 = (1 << 16) Or 3
        DC_FAMILY_SUUNTO_D9 = (1 << 16) Or 4
        DC_FAMILY_SUUNTO_EONSTEEL = (1 << 16) Or 5
        DC_FAMILY_REEFNET_SENSUS = (2 << 16) Or 0
        DC_FAMILY_REEFNET_SENSUSPRO = (2 << 16) Or 1
        DC_FAMILY_REEFNET_SENSUSULTRA = (2 << 16) Or 2
        DC_FAMILY_UWATEC_ALADIN = (3 << 16) Or 0
        DC_FAMILY_UWATEC_MEMOMOUSE = (3 << 16) Or 1
        DC_FAMILY_UWATEC_SMART = (3 << 16) Or 2
        DC_FAMILY_UWATEC_MERIDIAN = (3 << 16) Or 3
        DC_FAMILY_UWATEC_G2 = (3 << 16) Or 4
        DC_FAMILY_OCEANIC_VTPRO = (4 << 16) Or 0
        DC_FAMILY_OCEANIC_VEO250 = (4 << 16) Or 1
        DC_FAMILY_OCEANIC_ATOM2 = (4 << 16) Or 2
        DC_FAMILY_MARES_NEMO = (5 << 16) Or 0
        DC_FAMILY_MARES_PUCK = (5 << 16) Or 1
        DC_FAMILY_MARES_DARWIN = (5 << 16) Or 2
        DC_FAMILY_MARES_ICONHD = (5 << 16) Or 3
        DC_FAMILY_HW_OSTC = (6 << 16) Or 0
        DC_FAMILY_HW_FROG = (6 << 16) Or 1
        DC_FAMILY_HW_OSTC3 = (6 << 16) Or 2
        DC_FAMILY_CRESSI_EDY = (7 << 16) Or 0
        DC_FAMILY_CRESSI_LEONARDO = (7 << 16) Or 1
        DC_FAMILY_ZEAGLE_N2ITION3 = (8 << 16) Or 0
        DC_FAMILY_ATOMICS_COBALT = (9 << 16) Or 0
        DC_FAMILY_SHEARWATER_PREDATOR = (10 << 16) Or 0
        DC_FAMILY_SHEARWATER_PETREL = (10 << 16) Or 1
        DC_FAMILY_DIVERITE_NITEKQ = (11 << 16) Or 0
        DC_FAMILY_CITIZEN_AQUALAND = (12 << 16) Or 0
        DC_FAMILY_DIVESYSTEM_IDIVE = (13 << 16) Or 0
        DC_FAMILY_COCHRAN_COMMANDER = (14 << 16) Or 0
    End Enum
#End Region

    ''' <summary>
    ''' Native device handle written by dc_device_open in DLUniversal; it stays IntPtr.Zero until a
    ''' download opens a device.
    ''' </summary>
    Friend m_Device As IntPtr
    Friend m_Context As LibdivecomputerContext
    ''' <summary>
    ''' Hold the values from the most recent clock event.
    ''' </summary>
    Private DevTime As UInt32
    Private SysTime As Long

    ''' <summary>
    ''' Replaced on every download by LibdivecomputerIO.GetDevices, and m_OpenIndex marks which
    ''' entry was opened so CloseDevice can close it.
    ''' </summary>
    Private DeviceList As New List(Of LibdivecomputerIO)
    Private m_OpenIndex As Integer
    ''' <summary>
    ''' Held in a field, not a local, so the log delegate stays referenced after DLUniversal returns
    ''' while the context may still call it.
    ''' </summary>
    Private LogCB As LibdivecomputerContext.dc_logfunc_t

    Delegate Sub StatusUpdateEventHandler(ByVal Progress As Integer, ByVal Message As StatusMessage)
    Event StatusUpdate As StatusUpdateEventHandler
    Delegate Sub DownloadCompleteEventHandler(ByVal Status As DeviceStatusEnum)
    Event DownloadComplete As DownloadCompleteEventHandler
    Delegate Sub DataBlockReceivedEventHandler(ByVal BinData() As Byte, ByVal Fingerprint() As Byte)
    Event DataBlockReceived As DataBlockReceivedEventHandler
    Delegate Sub DeviceClockEventEventHandler(ByVal ClockInfo As DeviceClock)
    Event DeviceClockEvent As DeviceClockEventEventHandler
    Delegate Sub DeviceInfoEventEventHandler(ByVal DeviceInfo As DeviceDevinfo)
    Event DeviceInfoEvent As DeviceInfoEventEventHandler

    ''' <summary>
    ''' PortName is passed to each LibdivecomputerIO.OpenDevice attempt, and the log file receives
    ''' text appended by LogCallback.
    ''' </summary>
    Private m_PortName As String = "COM1"
    Private m_Logfile As String = Common.AppDataPath & "Libdivecomputer.txt"
    Private m_WriteToLogfile As Boolean = False
    Private m_BinaryOutputfile As String = Common.AppDataPath & "Libdivecomputer.bin"
    Private m_WriteToBinary As Boolean = False

    Public Property PortName As String
        Get
            Return m_PortName
        End Get
        Set(value As String)
            m_PortName = value
        End Set
    End Property

    Public Property Logfile As String
        Get
            Return m_Logfile
        End Get
        Set(value As String)
            m_Logfile = value
        End Set
    End Property

    Public Property WriteToLogfile As Boolean
        Get
            Return m_WriteToLogfile
        End Get
        Set(value As Boolean)
            m_WriteToLogfile = value
        End Set
    End Property

    Public Property BinaryOutputfile As String
        Get
            Return m_BinaryOutputfile
        End Get
        Set(value As String)
            m_BinaryOutputfile = value
        End Set
    End Property

    Public Property WriteToBinary As Boolean
        Get
            Return m_WriteToBinary
        End Get
        Set(value As Boolean)
            m_WriteToBinary = value
        End Set
    End Property

    ''' <summary>
    ''' Without these two flags, the ReportProgress calls would throw InvalidOperationException, and
    ''' so would CancelAsync.
    ''' </summary>
    Public Sub New()
        BWorker.WorkerReportsProgress = True
        BWorker.WorkerSupportsCancellation = True
    End Sub

    ''' <summary>
    ''' The size arguments are not read because the marshaller has already sized both arrays.
    ''' Returning 1 for every dive lets foreach go on to the next one.
    ''' </summary>
    Private Function UniversalCallback(data() As Byte, size As UInt32, fingerprint() As Byte,
                                  fsize As UInt32, userdata As IntPtr) As Integer
        RaiseEvent DataBlockReceived(data, fingerprint)
        Return 1
    End Function

    Private Function ConfirmSuccess(ByVal Device As IntPtr, ByVal Status As DeviceStatusEnum) As Boolean
        If Status = DeviceStatusEnum.DC_STATUS_SUCCESS Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Polled by the native side during a download, and it turns CancelDownload's request into a
    ''' return of 1.
    ''' </summary>
    Private Function CancelCallback(userdata As IntPtr) As Integer
        If BWorker.CancellationPending Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' Progress is the ratio times 100, rounded by CInt; for example 30 of 120 gives 0.25 * 100 =
    ''' 25, and 1 of 3 gives 33.33, which becomes 33. For every event other than progress,
    ''' ProgressPercentage stays 0, so those events report 0.
    ''' </summary>
    Private Sub EventCallback(ByRef device As IntPtr, events As Libdivecomputer.DeviceEvent, data As IntPtr, userdata As IntPtr)
        Dim ProgressPercentage As Integer
        Select Case events
            Case DeviceEvent.DEVICE_EVENT_WAITING

            Case DeviceEvent.DEVICE_EVENT_PROGRESS
                Dim progress As DeviceProgress = CType(Marshal.PtrToStructure(data, GetType(DeviceProgress)), DeviceProgress)
                ProgressPercentage = CInt((progress.Current / progress.Maximum) * 100)

            Case DeviceEvent.DEVICE_EVENT_DEVINFO
                Dim devinfo As DeviceDevinfo = CType(Marshal.PtrToStructure(data, GetType(DeviceDevinfo)), DeviceDevinfo)
                RaiseEvent DeviceInfoEvent(devinfo)

            Case DeviceEvent.DEVICE_EVENT_CLOCK
                Dim clock As DeviceClock = CType(Marshal.PtrToStructure(data, GetType(DeviceClock)), DeviceClock)
                ' Keeps a copy of the clock pair on the instance as well as passing it out through
                ' DeviceClockEvent.
                DevTime = clock.DevTime
                SysTime = clock.SysTime
                RaiseEvent DeviceClockEvent(clock)
        End Select
        ' Runs for every event, including waiting, so each one produces a StatusUpdate tagged
        ' DeviceForEach.
        BWorker.ReportProgress(ProgressPercentage, StatusMessage.DeviceForEach)
    End Sub

    ''' <summary>
    ''' INFO and DEBUG lines hold only the level and message, while other levels also record the
    ''' source file, line and function. Each message opens and appends to m_Logfile separately.
    ''' </summary>
    Private Sub LogCallback(context As IntPtr, loglevel As LibdivecomputerContext.eLogLevel, fileName As String, line As UInt32, _
                            func As String, message As String, userdata As IntPtr)
        Dim Logtext As String
        If loglevel = LibdivecomputerContext.eLogLevel.DC_LOGLEVEL_INFO OrElse loglevel = LibdivecomputerContext.eLogLevel.DC_LOGLEVEL_DEBUG Then
            Logtext = String.Format("{0}: {1}", loglevel.ToString.Replace("DC_LOGLEVEL_", ""), message) & vbNewLine
        Else
            Logtext = String.Format("{0}: {1} [in {2}:{3} ({4})]", loglevel.ToString.Replace("DC_LOGLEVEL_", ""), message, fileName, line, func) & vbNewLine
        End If
        File.AppendAllText(m_Logfile, Logtext)
    End Sub

    ''' <summary>
    ''' A call made while a download is running is ignored without any error or event.
    ''' </summary>
    Public Sub DownloadUniversal(ByVal Desc As LibdivecomputerDescriptor)
        If BWorker.IsBusy = False Then BWorker.RunWorkerAsync(Desc)
    End Sub

    ''' <summary>
    ''' Sets CancellationPending, which CancelCallback reports to the library the next time it
    ''' polls.
    ''' </summary>
    Public Sub CancelDownload()
        BWorker.CancelAsync()
    End Sub

    ''' <summary>
    ''' Closes the native device first and then the I/O device at m_OpenIndex; any exception from
    ''' either step is caught and ignored.
    ''' </summary>
    Public Sub CloseDevice()
        Try
            dc_device_close(m_Device)
            ' The count check keeps the index inside DeviceList, including when the list is empty.
            If DeviceList.Count > m_OpenIndex Then DeviceList(m_OpenIndex).CloseDevice()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Uses whatever m_Device holds at the time of the call, so it only affects a device that
    ''' DLUniversal has already opened.
    ''' </summary>
    Public Sub SetFingerprint(ByVal Fingerprint() As Byte)
        dc_device_set_fingerprint(m_Device, Fingerprint, CUInt(Fingerprint.Length))
    End Sub

    ''' <summary>
    ''' Version.Build is passed as the micro number, e.g. Version(0, 5, 0) becomes
    ''' dc_version_check(0, 5, 0).
    ''' </summary>
    Public Function CheckVersion(ByVal ver As Version) As Boolean
        If dc_version_check(CUInt(ver.Major), CUInt(ver.Minor), CUInt(ver.Build)) = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Runs on the worker thread. Every early Return hands the failing status to BWorker_DoWork,
    ''' which passes it on to DownloadComplete.
    ''' </summary>
    Private Function DLUniversal(ByVal Desc As LibdivecomputerDescriptor) As DeviceStatusEnum
        Dim cbDive As New dive_callback(AddressOf UniversalCallback)
        Dim cbDevice As New device_event_callback(AddressOf EventCallback)
        Dim cbCancel As New device_cancel_callback(AddressOf CancelCallback)
        LogCB = New LibdivecomputerContext.dc_logfunc_t(AddressOf LogCallback)
        ' 8 Or 4 Or 2 Or 1 = 15, so all four event kinds are delivered.
        Dim EventMask As UInt32 = CType(DeviceEvent.DEVICE_EVENT_CLOCK Or _
        DeviceEvent.DEVICE_EVENT_DEVINFO Or DeviceEvent.DEVICE_EVENT_PROGRESS _
         Or DeviceEvent.DEVICE_EVENT_WAITING, UInt32)
        Dim IOStream As IntPtr = IntPtr.Zero
        Dim DCResult As DeviceStatusEnum
        Dim count As Integer

        BWorker.ReportProgress(0, StatusMessage.DeviceOpen)
        ' Reuses the context of the descriptor's first listed device when there is one; otherwise
        ' a fresh context is created.
        If (Desc.DeviceList Is Nothing OrElse Desc.DeviceList.Count = 0) Then
            m_Context = New LibdivecomputerContext()
        Else
            m_Context = Desc.DeviceList(0).Context
        End If
        ' Both branches install LogCB, and only the level differs, so NONE silences logging
        ' without removing the callback.
        If m_WriteToLogfile Then
            m_Context.LogFunc = LogCB
            m_Context.LogLevel = LibdivecomputerContext.eLogLevel.DC_LOGLEVEL_ALL
        Else
            m_Context.LogFunc = LogCB
            m_Context.LogLevel = LibdivecomputerContext.eLogLevel.DC_LOGLEVEL_NONE
        End If

        m_OpenIndex = 0
        DeviceList = LibdivecomputerIO.GetDevices(m_Context, Desc)
        If DeviceList.Count = 0 Then
            DCResult = DeviceStatusEnum.DC_STATUS_NODEVICE
        ElseIf DeviceList.Count = 1 Then
            DCResult = DeviceList(0).OpenDevice(Desc.SelectedTransport, IOStream, m_PortName)
            If Not ConfirmSuccess(m_Device, DCResult) Then Return DCResult
            DCResult = dc_device_open(m_Device, m_Context.m_Context, Desc.m_Descriptor, IOStream)
        Else
            ' Tries each device in order and stops at the first one whose I/O opens, recording its
            ' index. If none open, DCResult keeps the last failure.
            For count = 0 To (DeviceList.Count - 1)
                DCResult = DeviceList(count).OpenDevice(Desc.SelectedTransport, IOStream, m_PortName)
                If DCResult = DeviceStatusEnum.DC_STATUS_SUCCESS Then
                    m_OpenIndex = count
                    DCResult = dc_device_open(m_Device, m_Context.m_Context, Desc.m_Descriptor, IOStream)
                    Exit For
                End If
            Next
            If Not ConfirmSuccess(m_Device, DCResult) Then Return DCResult
        End If
        ' Checks the native open result in the single-device branch.
        If Not ConfirmSuccess(m_Device, DCResult) Then Return DCResult

        ' Events and cancellation are registered after the open and before the download, so both
        ' the dump and foreach paths report progress and can be cancelled.
        DCResult = dc_device_set_events(m_Device, EventMask, cbDevice, Nothing)
        If Not ConfirmSuccess(m_Device, DCResult) Then Return DCResult
        DCResult = dc_device_set_cancel(m_Device, cbCancel, IntPtr.Zero)
        If Not ConfirmSuccess(m_Device, DCResult) Then Return DCResult

        '========= DEVICE DOWNLOAD HERE ========
        If m_WriteToBinary Then
            ' Raw-dump path: the whole device memory goes to BinaryOutputfile instead of being
            ' split into dives.
            Dim buf As IntPtr = dc_buffer_new(UIntPtr.Zero)
            BWorker.ReportProgress(0, StatusMessage.DeviceDump)
            DCResult = dc_device_dump(m_Device, buf)
            ' The buffer is freed on failure as well before returning.
            If Not ConfirmSuccess(m_Device, DCResult) Then dc_buffer_free(buf) : Return DCResult
            Dim ptr As IntPtr = dc_buffer_get_data(buf)
            Dim sz As System.UInt32 = CType(dc_buffer_get_size(buf), UInt32)
            Dim s As Integer = CInt(sz)
            Dim arrBytes(0 To s - 1) As Byte
            ' The bytes are copied out before dc_buffer_free, since the data pointer belongs to
            ' the buffer.
            Marshal.Copy(ptr, arrBytes, 0, s)
            dc_buffer_free(buf)
            ' FileMode.Create replaces any existing file, so each dump overwrites the last one.
            WriteBinary(arrBytes, FileMode.Create)
        Else
            BWorker.ReportProgress(0, StatusMessage.DeviceForEach)
            ' Dive-by-dive path: UniversalCallback raises DataBlockReceived for each dive.
            DCResult = dc_device_foreach(m_Device, cbDive, Nothing)
            If Not ConfirmSuccess(m_Device, DCResult) Then Return DCResult
        End If
        '========================================
        GC.KeepAlive(cbDive)
        GC.KeepAlive(cbDevice)
        GC.KeepAlive(cbCancel)
        GC.KeepAlive(LogCB)
        GC.KeepAlive(IOStream)

        Return DCResult
    End Function

    Private Sub WriteBinary(ByVal ArrBytes() As Byte, Optional ByVal fMode As FileMode = FileMode.Create)
        ' An empty path skips writing, and the dumped data is discarded.
        If m_BinaryOutputfile = "" Then Return
        Dim fs As New FileStream(m_BinaryOutputfile, fMode, FileAccess.Write)
        Dim br As New BinaryWriter(fs)

        br.Write(ArrBytes)
        br.Close()
        fs.Close()
    End Sub

#Region "Backgroundworker + download methods"
    Private WithEvents BWorker As New BackgroundWorker

    ''' <summary>
    ''' Runs on a thread-pool thread, and the status stored in e.Result becomes the argument of
    ''' DownloadComplete.
    ''' </summary>
    Private Sub BWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles BWorker.DoWork
        Dim Desc As LibdivecomputerDescriptor = CType(e.Argument, LibdivecomputerDescriptor)
        Dim Res As DeviceStatusEnum = DLUniversal(Desc)
        e.Result = Res
    End Sub

    Private Sub BWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
        ' ReportProgress is always given a StatusMessage as its UserState, so this cast holds.
        Dim Message As StatusMessage = CType(e.UserState, StatusMessage)
        RaiseEvent StatusUpdate(e.ProgressPercentage, Message)
    End Sub

    Private Sub BWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        ' If DoWork threw, reading e.Result raises that exception instead of returning a status.
        Dim Status As DeviceStatusEnum = CType(e.Result, DeviceStatusEnum)
        RaiseEvent DownloadComplete(Status)
    End Sub
#End Region

End Class

End Namespace
