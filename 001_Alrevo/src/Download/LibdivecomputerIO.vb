' Wraps libdivecomputer's transport layer: it enumerates dive computers over serial, IrDA,
' Bluetooth and USB HID through the native iterator functions, and connects Bluetooth LE devices
' through a managed BluetoothLE helper. Each LibdivecomputerIO holds one native device handle plus
' the context it was found in, and CloseDevice frees the handle according to the selected
' transport. For BLE, GetBLEDevices connects and adds a new BLE instance to the descriptor's
' DeviceList, which GetDevices then returns unchanged. Incoming BLE data is queued as byte chunks
' in BufferList under a lock, and connection messages are gathered into a timestamped text log
' while logging is switched on.
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Namespace Alrevo.Download
Public Class LibdivecomputerIO
    ''' <summary>
    ''' Native device handle from dc_iterator_next; for serial it is read directly as a pointer to
    ''' the port name.
    ''' </summary>
    Friend m_DeviceIO As IntPtr
    Friend m_Context As LibdivecomputerContext
    ''' <summary>
    ''' Transport this instance was created for; ToString matches it exactly against a single
    ''' transport value, so a combined flag value falls to the empty-string case.
    ''' </summary>
    Friend m_Transports As LibdivecomputerDescriptor.dc_transport_t
    ''' <summary>
    ''' Chooses which native free function CloseDevice calls.
    ''' </summary>
    Friend m_SelectedTransport As LibdivecomputerDescriptor.dc_transport_t
    ''' <summary>
    ''' Native iostream closed by CloseDevice; its status is what CloseDevice returns.
    ''' </summary>
    Friend m_IOStream As IntPtr
    Private m_callbacks As dc_custom_cbs_t
    ''' <summary>
    ''' Received BLE chunks in arrival order; the list also serves as the lock object for the
    ''' receive handler, IsNotEmpty and the end of GetBLEDevices.
    ''' </summary>
    Private BufferList As New List(Of Byte())
    ''' <summary>
    ''' Index of the next unread chunk in BufferList.
    ''' </summary>
    Private BufferPos As Integer
    Private sw As Stopwatch
    Private dw As Stopwatch
    ''' <summary>
    ''' Connection log text, created only by the BLE constructor and by GetBLEDevices, so LogBLE
    ''' must be read only on instances that went through one of them.
    ''' </summary>
    Private m_LogBLE As Text.StringBuilder
    ''' <summary>
    ''' Gate checked by AddToLog; while False, status and error messages from ConnectBLE are
    ''' dropped.
    ''' </summary>
    Private m_WriteToLogfile As Boolean
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive its DataReceived, DeviceReceived,
    ''' StatusChanged and ErrorReceived events; only the BLE constructor creates it.
    ''' </summary>
    Private WithEvents ConnectBLE As BluetoothLE
    ''' <summary>
    ''' Raised after every BLE connection attempt in GetBLEDevices, success or not, before the
    ''' device is added to the list.
    ''' </summary>
    Public Event BLEConnectionCompleted(sender As LibdivecomputerIO, Result As Libdivecomputer.DeviceStatusEnum)
    Public Event BLEDeviceReceived(Name As String, DeviceID As String, IsPaired As Boolean)
    '****************************************************************************************************************
    'List all devices as libdivecomputerIO objects
    'Supports multiple devices
    '****************************************************************************************************************
#Region "GetDevices"
    ''' <summary>
    ''' Builds one LibdivecomputerIO per device that the native iterator reports for the
    ''' descriptor's selected transport; for BLE there is no native enumeration and the descriptor's
    ''' own DeviceList is returned instead.
    ''' </summary>
    Public Shared Function GetDevices(ByVal Context As LibdivecomputerContext, ByVal Desc As LibdivecomputerDescriptor) As List(Of LibdivecomputerIO)
        Dim Iterator As IntPtr
        Dim Device As IntPtr
        Dim rc As Libdivecomputer.DeviceStatusEnum
        Dim List As New List(Of LibdivecomputerIO)
        Iterator = IntPtr.Zero
        Device = IntPtr.Zero
        '
        ' Create the device iterator.
        '
        Select Case Desc.SelectedTransport
            Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_SERIAL
                ' The serial iterator is created without a descriptor, so every serial port is
                ' listed, not only those matching the device model.
                rc = dc_serial_iterator_new(Iterator, Context.m_Context, IntPtr.Zero)
            Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_IRDA
                rc = dc_irda_iterator_new(Iterator, Context.m_Context, Desc.m_Descriptor)
            Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLUETOOTH
                rc = dc_bluetooth_iterator_new(Iterator, Context.m_Context, Desc.m_Descriptor)
            Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_USBHID
                rc = dc_usbhid_iterator_new(Iterator, Context.m_Context, Desc.m_Descriptor)
            Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLE
                ' Returns early, so the iterator code below never runs for BLE; the list holds
                ' whatever GetBLEDevices has added.
                Return Desc.DeviceList
        End Select

        '
        ' Iterate over all devices.
        '
        rc = dc_iterator_next(Iterator, Device)

        ' Iteration stops at the first status other than success, which includes the end of the
        ' list as well as errors, so an error simply shortens the result.
        Do While rc = Libdivecomputer.DeviceStatusEnum.DC_STATUS_SUCCESS

            '
            ' Add the name to the list.
            '
            List.Add(New LibdivecomputerIO(Device, Context, Desc.SelectedTransport))

            ' Each call writes a fresh handle into Device; the previous handle is already owned by
            ' the object added to the list and is released later by CloseDevice.
            rc = dc_iterator_next(Iterator, Device)
        Loop
        ' Only the iterator is freed here; the device handles it returned remain valid inside the
        ' list entries.
        dc_iterator_free(Iterator)
        Return List
    End Function

    '****************************************************************************************************************
    'List all BLE devices as libdivecomputerIO objects
    'BLE needs special method to catch asynchronus response
    'Supports only a single device at the moment
    '****************************************************************************************************************
    Public Async Function GetBLEDevices(ByVal Desc As LibdivecomputerDescriptor, Optional DeviceID As String = "") As Task(Of Libdivecomputer.DeviceStatusEnum)
        ' A zero delay completes at once, so the work below continues on the caller's context
        ' without yielding.
        Await Task.Delay(0)
        ' A fresh builder is created so the log of each call holds only that connection attempt.
        m_LogBLE = New Text.StringBuilder
        'Try to connect to all supported Transports
        For Each Item As LibdivecomputerDescriptor.dc_transport_t In [Enum].GetValues(GetType(LibdivecomputerDescriptor.dc_transport_t))
            'Only try transports that are supported by the device and DeviceID not defined or is same as NodeId
            If ((Desc.AvailableTransports And Item) > 0) AndAlso (DeviceID = String.Empty OrElse DeviceID = Desc.NodeId) Then
                ' Only the BLE case acts; other supported transports are passed over. If BLE is
                ' unsupported by the system or absent from AvailableTransports, the loop ends
                ' without a Return and the task yields the enum's zero value.
                Select Case Item
                    '
                    'Try BLE connection
                    '
                    Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLE
                        ' Relies on ConnectBLE and dw created by the BLE constructor; an instance
                        ' from the plain constructor has neither.
                        If BluetoothLE.IsSupported Then
                            ' Logging is forced on for the whole attempt so StatusChanged and
                            ' ErrorReceived messages raised during StartConnection are recorded.
                            m_WriteToLogfile = True
                            AddToLog("Connect " & Desc.Vendor & ": " & Desc.Product)
                            ' Awaits the helper's connection to the descriptor's NodeId; the
                            ' status it returns is passed to the event and to the caller
                            ' unchanged.
                            Dim Result = Await ConnectBLE.StartConnection(Desc.NodeId)
                            AddToLog("Connect " & Desc.Vendor & ": " & Desc.Product & " - " & Result.ToString)
                            ' Subscribers see the result before the device list changes.
                            RaiseEvent BLEConnectionCompleted(Me, Result)
                            ' Taking the BufferList lock orders the list update and the logging
                            ' reset after any receive handler currently holding the lock.
                            SyncLock BufferList
                                If Result = Libdivecomputer.DeviceStatusEnum.DC_STATUS_SUCCESS Then
                                    ' Only a successful connection adds an entry, so a failed
                                    ' attempt leaves DeviceList as it was and GetDevices returns
                                    ' nothing new for BLE.
                                    Desc.DeviceList.Add(New LibdivecomputerIO(Desc.NodeId, Context, LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLE, Desc))
                                End If
                                ' Logging is switched off again whatever the result, so later
                                ' events are not logged unless WriteToLogfile is set.
                                m_WriteToLogfile = False
                            End SyncLock
                            ' Returns after the first BLE attempt, so at most one device is tried
                            ' per call.
                            Return Result
                        End If
                End Select
            End If
        Next
    End Function
#End Region
    '****************************************************************************************************************
    'Store the device, context and transports
    '****************************************************************************************************************
#Region "Constructor"
    ''' <summary>
    ''' Used by GetDevices for handles from the native iterators; no BLE helper, log or stopwatch is
    ''' created here.
    ''' </summary>
    Public Sub New(ByVal DeviceIO As IntPtr, ByVal Context As LibdivecomputerContext, ByVal Transports As LibdivecomputerDescriptor.dc_transport_t)
        m_DeviceIO = DeviceIO
        m_Context = Context
        m_Transports = Transports
        m_WriteToLogfile = False
    End Sub
    '****************************************************************************************************************
    'special constructor BLE require an additional windows form to process discovery and pairing
    Public Sub New(ByVal DeviceIO As IntPtr, ByVal Context As LibdivecomputerContext, ByVal Transports As UInt32, ByVal Desc As LibdivecomputerDescriptor, Optional ByVal OwnerForm As Windows.Window = Nothing)
        m_DeviceIO = DeviceIO
        m_Context = Context
        m_Transports = Transports
        m_WriteToLogfile = False
        m_LogBLE = New System.Text.StringBuilder
        ' Started here so every log line's time is measured from construction of this instance.
        dw = Stopwatch.StartNew()
        ' The vendor and product from the descriptor are given to the helper, and its events are
        ' wired through WithEvents.
        ConnectBLE = New BluetoothLE(Desc.Vendor, Desc.Product)
        ConnectBLE.OwnerForm = OwnerForm
    End Sub
#End Region

    '****************************************************************************************************************
    'Display Name of SerialPort
    '****************************************************************************************************************
#Region "DisplayText"
    ''' <summary>
    ''' Picks a display text by transport; for USB HID, VID 1234 and PID 5678 give "VID: 1234 - PID:
    ''' 5678", since the numbers are printed in decimal.
    ''' </summary>
    Public Overrides Function ToString() As String
        Select Case m_Transports
            Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_SERIAL
                Return SerialPort
            Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_IRDA
                Return IrdaName & " - " & IrdaAddress.ToString
            Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLUETOOTH
                Return BluetoothName & " - " & BluetoothAddress.ToString
            Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_USBHID
                Return "VID: " & USBVid.ToString & " - PID: " & USBPid.ToString
            ' BLE and any combined transport value land here and display as an empty string.
            Case Else
                Return ""
        End Select

    End Function
#End Region

    ''' <summary>
    ''' Only meaningful for serial instances; the handle is read as a null-terminated ANSI string.
    ''' </summary>
    Public ReadOnly Property SerialPort() As String
        Get
            Return Marshal.PtrToStringAnsi(m_DeviceIO)
        End Get
    End Property
    ''' <summary>
    ''' This and the following address, VID and PID accessors pass the handle to the native function
    ''' of one transport, so each must only be used on an instance of that transport.
    ''' </summary>
    Public ReadOnly Property IrdaName() As String
        Get
            Return Marshal.PtrToStringAnsi(dc_irda_device_get_name(m_DeviceIO))
        End Get
    End Property
    Public ReadOnly Property IrdaAddress() As UInt32
        Get
            Return dc_irda_device_get_address(m_DeviceIO)
        End Get
    End Property
    Public ReadOnly Property BluetoothName() As String
        Get
            Return Marshal.PtrToStringAnsi(dc_bluetooth_device_get_name(m_DeviceIO))
        End Get
    End Property
    Public ReadOnly Property BluetoothAddress() As UInt64
        Get
            Return dc_bluetooth_device_get_address(m_DeviceIO)
        End Get
    End Property
    Public ReadOnly Property USBVid() As UInt32
        Get
            Return dc_usbhid_device_get_vid(m_DeviceIO)
        End Get
    End Property
    Public ReadOnly Property USBPid() As UInt32
        Get
            Return dc_usbhid_device_get_pid(m_DeviceIO)
        End Get
    End Property
    ''' <summary>
    ''' The context passed at construction; GetBLEDevices hands it to the BLE instance it creates.
    ''' </summary>
    Public ReadOnly Property Context() As LibdivecomputerContext
        Get
            Return m_Context
        End Get
    End Property

    '****************************************************************************************************************
    'END: Close the open port
    '****************************************************************************************************************
#Region "CloseDevice"
    ''' <summary>
    ''' Closes the BLE helper, frees the native device handle with the free function of the selected
    ''' transport, then closes the iostream; the caller sees only the iostream close status, not the
    ''' status of the free.
    ''' </summary>
    Public Function CloseDevice() As Libdivecomputer.DeviceStatusEnum
        ' Runs first for every transport; for non-BLE instances it only stops any stopwatch that
        ' exists.
        CLoseBLE()
        Select Case m_SelectedTransport
            Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_SERIAL
                Dim Result As Libdivecomputer.DeviceStatusEnum = dc_serial_device_free(m_DeviceIO)

            Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_IRDA
                Dim Result As Libdivecomputer.DeviceStatusEnum = dc_irda_device_free(m_DeviceIO)
            Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLUETOOTH
                Dim Result As Libdivecomputer.DeviceStatusEnum = dc_bluetooth_device_free(m_DeviceIO)
            Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_USBHID
                Dim Result As Libdivecomputer.DeviceStatusEnum = dc_usbhid_device_free(m_DeviceIO)
        End Select
        ' Runs for every transport, including BLE, where no device free is done.
        Return dc_iostream_close(m_IOStream)
    End Function
    '****************************************************************************************************************
    'special close fpr BLE to close watchers
    'Close device with special method BLE
    Public Sub CLoseBLE()
        ' The helper is disposed only when BLE is supported, mirroring the guards on the discovery
        ' methods.
        If Me.ConnectBLE IsNot Nothing AndAlso BluetoothLE.IsSupported() Then
            ConnectBLE.Dispose()
        End If
        ' Each stopwatch is stopped only if it was created, since the plain constructor leaves
        ' both as Nothing.
        If sw IsNot Nothing Then sw.Stop()
        If dw IsNot Nothing Then dw.Stop()
    End Sub

#End Region

    '****************************************************************************************************************
    'check if data is available in BufferList
    Private Function IsNotEmpty() As Boolean
        ' Same lock as the receive handler, so the count and position are read consistently while
        ' chunks arrive.
        SyncLock BufferList
            ' True while chunks exist past the read position: with 3 chunks and BufferPos 2 it
            ' returns True; with BufferPos 3 it returns False.
            IsNotEmpty = BufferList.Count > BufferPos
        End SyncLock
    End Function
#Region "BLE enumeration"
    '****************************************************************************************************************
    'start and stop BLE device watcher
    Public Sub StartDiscoverBLE(ByVal WithFilter As Boolean)
        ' Starts the helper's device watcher; each device found arrives through DeviceReceived and
        ' is passed on as BLEDeviceReceived. Without system BLE support this does nothing.
        If BluetoothLE.IsSupported Then ConnectBLE.StartDiscover(WithFilter)

    End Sub

    ''' <summary>
    ''' Stops the watcher started by StartDiscoverBLE; ignored when BLE is unsupported.
    ''' </summary>
    Public Sub StopDiscoverBLE()
        If BluetoothLE.IsSupported Then ConnectBLE.StopDiscover()
    End Sub

    ''' <summary>
    ''' Asks the helper for already paired devices; results come back through the same
    ''' BLEDeviceReceived event as discovery.
    ''' </summary>
    Public Sub FindPairedBLE(ByVal WithFilter As Boolean)
        If BluetoothLE.IsSupported Then ConnectBLE.FindPaired(WithFilter)
    End Sub
    '****************************************************************************************************************
    'ConnectBLE events
    '****************************************************************************************************************
    Private Sub ConnectBLE_DataReceived(Data() As Byte) Handles ConnectBLE.DataReceived
        ' The lock keeps appends from overlapping with IsNotEmpty and the end of GetBLEDevices.
        SyncLock BufferList
            ' Zero-length chunks are dropped so an empty notification never counts as available
            ' data.
            If Data.Length > 0 Then BufferList.Add(Data)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Forwards discovery results unchanged to users of this class.
    ''' </summary>
    Private Sub ConnectBLE_DeviceReceived(Name As String, DeviceID As String, IsPaired As Boolean) Handles ConnectBLE.DeviceReceived
        RaiseEvent BLEDeviceReceived(Name, DeviceID, IsPaired)
    End Sub
    ''' <summary>
    ''' Status and error messages both go to the log, and are kept only while logging is on.
    ''' </summary>
    Private Sub ConnectBLE_StatusChanged(Message As String) Handles ConnectBLE.StatusChanged
        AddToLog(Message)
    End Sub
    Private Sub ConnectBLE_ErrorReceived(Message As String) Handles ConnectBLE.ErrorReceived
        AddToLog(Message)
    End Sub
    ''' <summary>
    ''' Each line is the time since construction, a tab, then the message; after 1 minute 5.25
    ''' seconds the time reads "01:05:250". The colons are escaped because TimeSpan custom formats
    ''' treat them as literals only when escaped.
    ''' </summary>
    Private Sub AddToLog(ByVal Message As String)
        If m_WriteToLogfile Then m_LogBLE.AppendLine(dw.Elapsed.ToString("mm\:ss\:fff") & vbTab & Message)
    End Sub
    ''' <summary>
    ''' Lets callers switch logging on outside GetBLEDevices; GetBLEDevices overrides it, setting
    ''' True while connecting and False afterwards.
    ''' </summary>
    Public Property WriteToLogfile As Boolean
        Get
            Return m_WriteToLogfile
        End Get
        Set(value As Boolean)
            m_WriteToLogfile = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the whole log collected since the last GetBLEDevices call or since construction.
    ''' </summary>
    Public ReadOnly Property LogBLE As String
        Get
            Return m_LogBLE.ToString
        End Get
    End Property
#End Region
#Region "dll import"
    ''' <summary>
    ''' Table of callbacks passed by reference to dc_custom_open; the field order is the layout the
    ''' native side reads, so fields must not be reordered, added or removed without changing that
    ''' layout.
    ''' </summary>
    Private Structure dc_custom_cbs_t
        ''' <summary>
        ''' Each field holds a delegate marshalled as a native function pointer; a field left as
        ''' Nothing is passed as a null pointer.
        ''' </summary>
        Public set_timeout As set_timeoutDelegate
        Public set_latency As set_latencyDelegate
        Public set_break As set_breakDelegate
        Public set_dtr As set_dtrDelegate
        Public set_rts As set_rtsDelegate
        Public get_lines As get_linesDelegate
        Public get_available As get_availableDelegate
        Public configure As configureDelegate
        Public read As readDelegate
        Public write As writeDelegate
        Public flush As flushDelegate
        Public purge As purgeDelegate
        Public sleep As sleepDelegate
        Public close As closeDelegate
        ''' <summary>
        ''' Flags for purge; values combine with Or.
        ''' </summary>
        Public Enum dc_direction_t As Integer
            DC_DIRECTION_INPUT = 1
            DC_DIRECTION_OUTPUT = 2
            ''' <summary>
            ''' Input and output together, value 3.
            ''' </summary>
            DC_DIRECTION_ALL = DC_DIRECTION_INPUT Or DC_DIRECTION_OUTPUT
        End Enum
        ''' <summary>
        ''' Values count up from 0 in declaration order (NONE 0, ODD 1, EVEN 2, MARK 3, SPACE 4) and
        ''' are passed as integers, so inserting a member would shift the values the native side
        ''' receives.
        ''' </summary>
        Public Enum dc_parity_t As Integer
            DC_PARITY_NONE = 0
            DC_PARITY_ODD
            DC_PARITY_EVEN
            DC_PARITY_MARK
            DC_PARITY_SPACE
        End Enum
        Public Enum dc_stopbits_t As Integer
            DC_STOPBITS_ONE = 0
            DC_STOPBITS_ONEPOINTFIVE
            DC_STOPBITS_TWO
        End Enum
        Public Enum dc_flowcontrol_t As Integer
            DC_FLOWCONTROL_NONE = 0
            DC_FLOWCONTROL_HARDWARE
            DC_FLOWCONTROL_SOFTWARE
        End Enum
        ' Callback functions
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Public Delegate Function set_timeoutDelegate(ByVal userdata As IntPtr, ByVal timeout As Int32) As Libdivecomputer.DeviceStatusEnum
        ''' <summary>
        ''' Every callback delegate uses Cdecl to match the native caller and receives the userdata
        ''' pointer given to dc_custom_open as its first argument.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Public Delegate Function set_latencyDelegate(ByVal userdata As IntPtr, ByVal value As UInt32) As Libdivecomputer.DeviceStatusEnum
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Public Delegate Function set_breakDelegate(ByVal userdata As IntPtr, ByVal value As UInt32) As Libdivecomputer.DeviceStatusEnum
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Public Delegate Function set_dtrDelegate(ByVal userdata As IntPtr, ByVal value As UInt32) As Libdivecomputer.DeviceStatusEnum
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Public Delegate Function set_rtsDelegate(ByVal userdata As IntPtr, ByVal value As UInt32) As Libdivecomputer.DeviceStatusEnum
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Public Delegate Function get_linesDelegate(ByVal userdata As IntPtr, ByRef value As UInt32) As Libdivecomputer.DeviceStatusEnum
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Public Delegate Function get_availableDelegate(ByVal userdata As IntPtr, ByRef value As UInt32) As Libdivecomputer.DeviceStatusEnum
        ''' <summary>
        ''' Receives the full serial line setup in one call, with parity, stop bits and flow control
        ''' passed as the enums above.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Public Delegate Function configureDelegate(ByVal userdata As IntPtr, ByVal baudrate As UInt32, ByVal databits As UInt32, ByVal parity As dc_parity_t, ByVal stopbits As dc_stopbits_t, ByVal flowcontrol As dc_flowcontrol_t) As Libdivecomputer.DeviceStatusEnum
        ''' <summary>
        ''' The native side passes a buffer pointer and its capacity in size; the callback fills the
        ''' buffer and reports through actual how many bytes it wrote.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Public Delegate Function readDelegate(ByVal userdata As IntPtr, <Out()> ByVal data As IntPtr, ByVal size As UIntPtr, <Out()> ByRef actual As UIntPtr) As Libdivecomputer.DeviceStatusEnum
        ''' <summary>
        ''' The byte array is marshalled from native memory with its length taken from the
        ''' zero-based parameter 2, which is size; actual reports how many bytes were sent.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Public Delegate Function writeDelegate(ByVal userdata As IntPtr, <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=2)> ByVal data() As Byte, ByVal size As UIntPtr, ByRef actual As UIntPtr) As Libdivecomputer.DeviceStatusEnum
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Public Delegate Function flushDelegate(ByVal userdata As IntPtr) As Libdivecomputer.DeviceStatusEnum
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Public Delegate Function purgeDelegate(ByVal userdata As IntPtr, ByVal direction As dc_direction_t) As Libdivecomputer.DeviceStatusEnum
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Public Delegate Function sleepDelegate(ByVal userdata As IntPtr, ByVal milliseconds As UInt32) As Libdivecomputer.DeviceStatusEnum
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Public Delegate Function closeDelegate(ByVal userdata As IntPtr) As Libdivecomputer.DeviceStatusEnum
    End Structure
    ''' <summary>
    ''' All imports load libdivecomputer-0.dll with Cdecl; each iterator constructor writes the new
    ''' iterator through its ByRef argument and returns a status.
    ''' </summary>
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_serial_iterator_new(ByRef iterator As IntPtr, context As IntPtr, descriptor As IntPtr) As Libdivecomputer.DeviceStatusEnum
    End Function
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_irda_iterator_new(ByRef iterator As IntPtr, context As IntPtr, descriptor As IntPtr) As Libdivecomputer.DeviceStatusEnum
    End Function
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_bluetooth_iterator_new(ByRef iterator As IntPtr, context As IntPtr, descriptor As IntPtr) As Libdivecomputer.DeviceStatusEnum
    End Function
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_usbhid_iterator_new(ByRef iterator As IntPtr, context As IntPtr, descriptor As IntPtr) As Libdivecomputer.DeviceStatusEnum
    End Function
    ''' <summary>
    ''' The address, name, VID and PID accessors take a device handle of their own transport only;
    ''' the name accessors return a pointer to a native string read with PtrToStringAnsi.
    ''' </summary>
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_irda_device_get_address(device As IntPtr) As UInt32
    End Function
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_bluetooth_device_get_address(device As IntPtr) As UInt64
    End Function
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_usbhid_device_get_vid(device As IntPtr) As UInt32
    End Function
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_irda_device_get_name(device As IntPtr) As IntPtr
    End Function
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_bluetooth_device_get_name(device As IntPtr) As IntPtr
    End Function
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_usbhid_device_get_pid(device As IntPtr) As UInt32
    End Function
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_serial_device_free(device As IntPtr) As Libdivecomputer.DeviceStatusEnum
    End Function
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_irda_device_free(device As IntPtr) As Libdivecomputer.DeviceStatusEnum
    End Function
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_bluetooth_device_free(device As IntPtr) As Libdivecomputer.DeviceStatusEnum
    End Function
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_usbhid_device_free(device As IntPtr) As Libdivecomputer.DeviceStatusEnum
    End Function
    ''' <summary>
    ''' Each open function writes a new iostream handle through its ByRef argument; the port name
    ''' string is marshalled as ANSI, the default for DllImport.
    ''' </summary>
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_serial_open(ByRef iostream As IntPtr, ByVal context As IntPtr, ByVal name As String) _
        As Libdivecomputer.DeviceStatusEnum
    End Function
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_irda_open(ByRef iostream As IntPtr, context As IntPtr, address As UInt32, lsap As UInt32) As Libdivecomputer.DeviceStatusEnum
    End Function
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_bluetooth_open(ByRef iostream As IntPtr, context As IntPtr, address As UInt64, port As UInt32) As Libdivecomputer.DeviceStatusEnum
    End Function
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_usbhid_open(ByRef iostream As IntPtr, context As IntPtr, device As IntPtr) As Libdivecomputer.DeviceStatusEnum
    End Function
    ''' <summary>
    ''' Opens an iostream whose I/O goes through the managed callbacks in the table, with userdata
    ''' handed back to every callback.
    ''' </summary>
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_custom_open(ByRef iostream As IntPtr, context As IntPtr, transport As LibdivecomputerDescriptor.dc_transport_t, ByRef callbacks As dc_custom_cbs_t, userdata As IntPtr) As Libdivecomputer.DeviceStatusEnum
    End Function
    ''' <summary>
    ''' Writes the next device handle into item and returns success, or another status when there
    ''' are no more devices or on error.
    ''' </summary>
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_iterator_next(ByVal iterator As IntPtr, ByRef item As IntPtr) As Libdivecomputer.DeviceStatusEnum
    End Function
    ''' <summary>
    ''' Frees only the iterator, not the device handles it produced.
    ''' </summary>
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_iterator_free(ByVal iterator As IntPtr) As Libdivecomputer.DeviceStatusEnum
    End Function
    ''' <summary>
    ''' Closes the iostream handle; its status is returned by CloseDevice.
    ''' </summary>
    <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function dc_iostream_close(iostream As IntPtr) As Libdivecomputer.DeviceStatusEnum
    End Function
#End Region


End Class
End Namespace
