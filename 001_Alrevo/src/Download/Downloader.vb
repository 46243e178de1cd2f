' Downloads dives from dive computers through the native libdivecomputer library and turns them
' into Logbook dives. Download records the device and transport; for BLE, FindBLEDevices connects
' through BluetoothLE first. A BackgroundWorker then runs DcDownloadAsync, which opens context,
' stream and device, registers callbacks, and either dumps raw memory or enumerates dives into
' DataList for ParseData and the nested Parser class. Over BLE the library does its I/O through
' the BLE_ callbacks, which read chunks queued in BufferList by BluetoothLE notifications.
' Fingerprints and access codes are kept per device in a SQLite file, and results reach callers
' through events.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Windows
Imports Alrevo.Tools


Namespace Alrevo.Download
    ''' <summary>
    ''' Holds one download session at a time: native handles, callback delegates and buffered dives
    ''' live in instance fields, and Download only starts the worker when it is idle.
    ''' </summary>
    Public Class Downloader
        Inherits DownloadBase


#Region "LibDiveComputer"

        ''' <summary>
        ''' Passed as the UserState of ReportProgress and converted back in BWorker_ProgressChanged;
        ''' DeviceSearch is raised directly by FindBLEDevices with IsIndeterminate True, every other
        ''' message with False.
        ''' </summary>
        Public Enum StatusMessage As Integer
            Initialize
            DeviceOpen
            DeviceHandshake
            DeviceVersion
            DeviceSetTimestamp
            DeviceForEach
            DeviceDump
            DeviceClose
            DeviceSearch
        End Enum
        ''' <summary>
        ''' Raised from BWorker_ProgressChanged during the transfer, and from FindBLEDevices while a
        ''' BLE device is searched.
        ''' </summary>
        Public Event StatusUpdate(ByVal Progress As Integer, ByVal Message As StatusMessage, ByVal IsIndeterminate As Boolean)
        ''' <summary>
        ''' Raised after every finished attempt, successful or not; on failure DownloadError is
        ''' raised just before it.
        ''' </summary>
        Public Event DownloadComplete(ByVal Status As dc_status_t)
        Public Event DownloadError(ByVal ErrNr As dc_status_t)
        ''' <summary>
        ''' Forwards each device found by a BluetoothLE scan or paired-device lookup.
        ''' </summary>
        Public Event BLEDeviceReceived(ByVal Name As String, ByVal DeviceID As String, ByVal IsPaired As Boolean)


        Private Const DC_SENSOR_NONE As Long = &HFFFFFFFFL
        ''' <summary>
        ''' DC_GASMIX_UNKNOWN is compared with dc_tank_t.gasmix in GetHeaderValue; declared as Long,
        ''' &amp;HFFFFFFFFL keeps its unsigned value 4294967295 and so can equal a UInteger gas mix
        ''' index.
        ''' </summary>
        Private Const DC_GASMIX_UNKNOWN As Long = &HFFFFFFFFL
        Private Const DC_TIMEZONE_NONE As Long = &H80000000L

        ''' <summary>
        ''' Request codes matched by number in BLE_Ioctl against the request the library passes, so
        ''' they must equal the library's own codes; a request matched by no case there gets
        ''' DC_STATUS_UNSUPPORTED.
        ''' </summary>
        Private Const DC_IOCTL_BLE_GET_NAME As Integer = 1073766912
        Private Const DC_IOCTL_BLE_GET_PINCODE As Integer = 1073766913
        Private Const DC_IOCTL_BLE_GET_ACCESSCODE As Integer = 1073766914
        Private Const DC_IOCTL_BLE_SET_ACCESSCODE As Integer = -2147458558
        Private Const DC_IOCTL_SERIAL_SET_LATENCY As Integer = -2147192064


        ''' <summary>
        ''' Filled by dc_parser_get_datetime through ByRef marshalling, so the seven Integer fields
        ''' must stay in this order to match the native structure; GetDateTime uses every field
        ''' except timezone.
        ''' </summary>
        Private Structure dc_datetime_t
            Public year As Integer
            Public month As Integer
            Public day As Integer
            Public hour As Integer
            Public minute As Integer
            Public second As Integer
            Public timezone As Integer
        End Structure

        ''' <summary>
        ''' Read from the event data pointer in EventCallback for PROGRESS events; Current over
        ''' Maximum gives the reported percentage.
        ''' </summary>
        Private Structure dc_event_progress_t
            Public Current As UInteger
            Public Maximum As UInteger
        End Structure

        ''' <summary>
        ''' Copied at the DEVINFO event; Serial becomes the key for stored fingerprints and access
        ''' codes.
        ''' </summary>
        Private Structure dc_event_devinfo_t
            Public Model As UInteger
            Public Firmware As UInteger
            Public [Serial] As UInteger
        End Structure

        Private Structure dc_event_clock_t
            Public DevTime As UInteger
            Public SysTime As Long
        End Structure

        ''' <summary>
        ''' Bit flags; DcDownloadAsync ORs PROGRESS, DEVINFO and CLOCK into a mask of 2 + 4 + 8 =
        ''' 14, and EventCallback receives one flag per call to decide how to read its data pointer.
        ''' </summary>
        Private Enum dc_event_type_t
            DC_EVENT_WAITING = (1 << 0)
            DC_EVENT_PROGRESS = (1 << 1)
            DC_EVENT_DEVINFO = (1 << 2)
            DC_EVENT_CLOCK = (1 << 3)
            DC_EVENT_VENDOR = (1 << 4)
        End Enum

        ''' <summary>
        ''' Numbered from 0 in declaration order and compared with dc_sample_value_t.event_type, so
        ''' inserting a member would shift every later number; ParserCallback acts on DECOSTOP,
        ''' ASCENT, CEILING, GASCHANGE, GASCHANGE2, BOOKMARK and HEADING.
        ''' </summary>
        Private Enum parser_sample_event_t
            SAMPLE_EVENT_NONE
            SAMPLE_EVENT_DECOSTOP
            SAMPLE_EVENT_RBT
            SAMPLE_EVENT_ASCENT
            SAMPLE_EVENT_CEILING
            SAMPLE_EVENT_WORKLOAD
            SAMPLE_EVENT_TRANSMITTER
            SAMPLE_EVENT_VIOLATION
            SAMPLE_EVENT_BOOKMARK
            SAMPLE_EVENT_SURFACE
            SAMPLE_EVENT_SAFETYSTOP
            SAMPLE_EVENT_GASCHANGE
            SAMPLE_EVENT_SAFETYSTOP_VOLUNTARY
            SAMPLE_EVENT_SAFETYSTOP_MANDATORY
            SAMPLE_EVENT_DEEPSTOP
            SAMPLE_EVENT_CEILING_SAFETYSTOP
            SAMPLE_EVENT_UNKNOWN
            SAMPLE_EVENT_DIVETIME
            SAMPLE_EVENT_MAXDEPTH
            SAMPLE_EVENT_OLF
            SAMPLE_EVENT_PO2
            SAMPLE_EVENT_AIRTIME
            SAMPLE_EVENT_RGBM
            SAMPLE_EVENT_HEADING
            SAMPLE_EVENT_TISSUELEVEL
            SAMPLE_EVENT_GASCHANGE2
            SAMPLE_EVENT_NONSTOPTIME
        End Enum

        Private Enum parser_sample_flags_t
            SAMPLE_FLAGS_NONE
            SAMPLE_FLAGS_BEGIN
            SAMPLE_FLAGS_END
        End Enum

        Private Enum parser_sample_vendor_t
            SAMPLE_VENDOR_NONE
            SAMPLE_VENDOR_UWATEC_ALADIN
            SAMPLE_VENDOR_UWATEC_SMART
            SAMPLE_VENDOR_OCEANIC_VTPRO
            SAMPLE_VENDOR_OCEANIC_VEO250
            SAMPLE_VENDOR_OCEANIC_ATOM2
        End Enum

        ''' <summary>
        ''' One dive handed over by DiveCallback: its raw bytes and fingerprint are kept until
        ''' ParseData runs after the enumeration, so parsing happens outside the library's dive
        ''' callback.
        ''' </summary>
        Private Class DeviceData
            Public Sub New(ByVal pData As Byte(), ByVal pFingerprint() As Byte)
                Data = pData
                Fingerprint = pFingerprint
            End Sub
            Public Property Data() As Byte()
            Public Property Fingerprint() As Byte()
        End Class

#End Region


        ''' <summary>
        ''' Runs DcDownloadAsync off the caller's thread; its progress and completion events come
        ''' back through the handlers in the Async Download region.
        ''' </summary>
        Private WithEvents BWorker As New BackgroundWorker
        ''' <summary>
        ''' Created per BLE download in Download or on demand by the discovery methods; WithEvents
        ''' routes its DataReceived notifications into BufferList.
        ''' </summary>
        Private WithEvents ConnectBLE As BluetoothLE
        ''' <summary>
        ''' Delegates handed to native code are kept in fields so they stay reachable while the
        ''' library may call them; a collected delegate would leave the library calling an invalid
        ''' function pointer.
        ''' </summary>
        Private DiveCB As New dive_cb(AddressOf DiveCallback)
        Private EventCB As New event_cb(AddressOf EventCallback)
        Private LogCB As New logfunc(AddressOf LogCallback)
        ''' <summary>
        ''' The selected computer; DiveComputerName, the fingerprint lookups and ParseData all read
        ''' it.
        ''' </summary>
        Private DevDevice As Device
        Private DevTransport As Transport
        Private DevClock As dc_event_clock_t
        ''' <summary>
        ''' Last DEVINFO event; its Serial selects fingerprint and access code rows, so a lookup
        ''' made before that event uses serial 0 from the default structure.
        ''' </summary>
        Private DevInfo As dc_event_devinfo_t
        Private DeviceList As New List(Of Device)
        ''' <summary>
        ''' Filled by DiveCallback during dc_device_foreach and consumed by ParseData afterwards;
        ''' Download clears it before each run.
        ''' </summary>
        Private DataList As New List(Of DeviceData)
        ''' <summary>
        ''' Created only when logging is on; WriteErrorLog prefixes every line with its elapsed
        ''' time.
        ''' </summary>
        Private StatusTimer As Stopwatch
        ''' <summary>
        ''' Serializes log file writes, which come from the worker thread, native log callbacks and
        ''' BLE event handlers.
        ''' </summary>
        Private StatusLock As Object = New Object()
        ''' <summary>
        ''' Measures idle time on the BLE link; BLE_Read and BLE_Write restart it after each
        ''' transfer so their waits count from the last activity, and BLE_Poll restarts it before
        ''' waiting.
        ''' </summary>
        Private BLETimer As Stopwatch
        ''' <summary>
        ''' Created anew for each download in DcDownloadAsync and shared by every native call of
        ''' that run.
        ''' </summary>
        Private m_Context As IntPtr
        Private m_Stream As IntPtr
        Private m_Device As IntPtr
        ''' <summary>
        ''' Keeps the BLE callback delegates reachable for as long as the custom stream is open.
        ''' </summary>
        Private m_callbacks As dc_custom_cbs_t
        ''' <summary>
        ''' Milliseconds set by the library through BLE_SetTimeout; bounds the waits in BLE_Read and
        ''' BLE_Write.
        ''' </summary>
        Private m_Timeout As Integer
        ''' <summary>
        ''' Owner window for the PIN dialog; when Nothing, BLE_Ioctl falls back to InputBox.
        ''' </summary>
        Private m_OwnerForm As Window
        ''' <summary>
        ''' Queue of BLE notification payloads, one array per notification, appended on the
        ''' BluetoothLE side and read on the worker thread, so ConnectBLE_DataReceived, BLE_Read,
        ''' BLE_Purge, IsNotEmpty and OpenStream lock the list itself.
        ''' </summary>
        Private BufferList As New List(Of Byte())
        ''' <summary>
        ''' Index of the next unread chunk; chunks before it are already read but stay in the list
        ''' until a purge or a new stream clears it and resets this to 0.
        ''' </summary>
        Private BufferPos As Integer
        ''' <summary>
        ''' Set at the DEVINFO event when a stored fingerprint was sent to the device; while True,
        ''' DiveCallback skips its own date check.
        ''' </summary>
        Private FPAvailable As Boolean

#Region "Properties"

        ''' <summary>
        ''' When True, a stored fingerprint is sent to the device, and without one DiveCallback
        ''' compares each dive's date with LastDiveDate.
        ''' </summary>
        Public Property OnlyNewDives() As Boolean
        ''' <summary>
        ''' The value #1/1/2000# is treated as unset in the log line Download writes.
        ''' </summary>
        Public Property LastDiveDate() As DateTime
        ''' <summary>
        ''' When True, ParseData imports every header gas mix, not only those the profile used.
        ''' </summary>
        Public Property ImportAllTanks() As Boolean
        ''' <summary>
        ''' Copied into the BluetoothLE object when a BLE download starts.
        ''' </summary>
        Public Property PairBLE() As Boolean
        Public Property UnpairBLE() As Boolean
        ''' <summary>
        ''' Reads DevDevice, so it is only usable after Download has set the device.
        ''' </summary>
        Public Overrides ReadOnly Property DiveComputerName() As String
            Get
                Return DevDevice.DeviceName
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Builds DeviceList from every descriptor the library reports. A few vendor and product
        ''' pairs are expanded into several named entries sharing one descriptor; all others become
        ''' one entry each, flagged from their transport mask. Fixed entries without a descriptor
        ''' are appended and the list is sorted by name.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            'Get devices
            For Each Desc As Descriptor In GetDevices()
                ' The key is Vendor & Product with nothing between them, so each case label must
                ' be written as the two strings run together.
                Select Case Desc.Vendor & Desc.Product
                    Case "UwatecAladin Pro"
                        DeviceList.Add(New Device(Desc.Vendor, Desc, "Aladin Pro"))
                        DeviceList.Add(New Device(Desc.Vendor, Desc, "Aladin Pro Nitrox"))
                        DeviceList.Add(New Device(Desc.Vendor, Desc, "Aladin Air X"))
                        DeviceList.Add(New Device(Desc.Vendor, Desc, "Aladin Air X Nitrox"))
                        DeviceList.Add(New Device(Desc.Vendor, Desc, "Aladin Air X O2"))
                    Case "UwatecAladin Air Twin"
                        DeviceList.Add(New Device(Desc.Vendor, Desc, "Aladin Air"))
                    Case "UwatecGalileo Trimix"
                        ' The Boolean argument sets PortRequired False; the three-argument
                        ' constructor used above leaves it True.
                        DeviceList.Add(New Device(Desc.Vendor, Desc, "Galileo Luna Trimix", False))
                        DeviceList.Add(New Device(Desc.Vendor, Desc, "Galileo Sol Trimix", False))
                        DeviceList.Add(New Device(Desc.Vendor, Desc, "Galileo Terra Trimix", False))
                    Case "SeemannXP5"
                        DeviceList.Add(New Device("Subgear", Desc, "XP5"))
                    Case "SubgearXP-10"
                        DeviceList.Add(New Device("Subgear", Desc, "XP10", False))
                    Case "DivesoftFreedom", "DivesoftLiberty"
                        ' These entries get Bluetooth and USBOTG set, which adds a USB OTG choice
                        ' to their Transports list.
                        DeviceList.Add(New Device(Desc.Vendor, Desc, Desc.Product, False, True, True))
                    Case Else
                        'Check available transports
                        Dim Serial As Boolean
                        Dim Bluetooth As Boolean
                        ' HasFlag tests single bits of the mask, so a device offering serial and
                        ' BLE gets Serial True.
                        If Desc.AvailableTransports.HasFlag(dc_transport_t.DC_TRANSPORT_SERIAL) = True Then
                            Serial = True
                        Else
                            Serial = False
                        End If
                        If Desc.AvailableTransports.HasFlag(dc_transport_t.DC_TRANSPORT_BLUETOOTH) = True Then
                            Bluetooth = True
                        Else
                            Bluetooth = False
                        End If

                        'Add device
                        If Desc.AvailableTransports <> dc_transport_t.DC_TRANSPORT_BLE OrElse BluetoothLE.IsSupported() = True Then
                            Dim d As New Device(Desc.Vendor, Desc, Desc.Product, Serial, Bluetooth, False)
                            ' Contains uses Device.Equals, which compares manufacturer and name,
                            ' so a second descriptor with the same pair is not added twice.
                            If DeviceList.Contains(d) = False Then
                                DeviceList.Add(d)
                            End If
                        End If
                End Select
            Next
            ' Entries without a descriptor: DumpAvailable returns False for them and their
            ' Transports property returns Nothing; USBOTG True is their only transport flag.
            DeviceList.Add(New Device("Garmin", Nothing, "Descent G1", False, False, True))
            DeviceList.Add(New Device("Garmin", Nothing, "Descent G1 Solar", False, False, True))
            DeviceList.Add(New Device("Garmin", Nothing, "Descent Mk1", False, False, True))
            DeviceList.Add(New Device("Garmin", Nothing, "Descent Mk2", False, False, True))
            DeviceList.Add(New Device("Garmin", Nothing, "Descent Mk2i", False, False, True))
            DeviceList.Add(New Device("Garmin", Nothing, "Descent Mk3i", False, False, True))
            ' Sort uses Device.CompareTo, which orders by DeviceName alone, so manufacturers end
            ' up interleaved.
            DeviceList.Sort()

            ' Default file names; Download replaces them with names built from the device family.
            Me.Logfile = Common.AppDataPath & "Downloader.txt"
            Me.BinaryOutputfile = Common.AppDataPath & "Downloader.bin"
            Me.WriteToLogfile = False
            Me.WriteToBinary = False
            Me.ImportAllTanks = False
            Me.PairBLE = False
            Me.UnpairBLE = False
            Me.PortName = "COM1"
            m_SkipComputerInfo = True
            ' Both flags must be set before RunWorkerAsync: ReportProgress throws when progress
            ' reporting is off, and CancelAsync throws without cancellation support.
            BWorker.WorkerReportsProgress = True
            BWorker.WorkerSupportsCancellation = True
        End Sub

        ''' <summary>
        ''' Sets up one download and returns without waiting. For BLE it hands off to
        ''' FindBLEDevices, which starts the worker after connecting; otherwise the worker starts
        ''' here if idle. Results arrive through StatusUpdate, DownloadError and DownloadComplete.
        ''' </summary>
        Public Sub Download(ByVal Computer As Device, ByVal Transport As Transport, Optional DeviceID As String = "",
                            Optional ByVal OwnerForm As Window = Nothing)
            Me.DevDevice = Computer
            Me.DevTransport = Transport
            ' Log and dump names are the family enum member name plus .txt or .bin in the
            ' application data folder, so all devices of one family share these files.
            Me.Logfile = Common.AppDataPath & Me.DevDevice.DeviceDesc.Type.ToString & ".txt"
            Me.BinaryOutputfile = Common.AppDataPath & Me.DevDevice.DeviceDesc.Type.ToString & ".bin"
            Me.m_OwnerForm = OwnerForm
            ' WriteErrorLog only appends, so deleting the old log here makes each download's log
            ' start empty.
            Me.DeleteLogFile()
            Me.DiveList.Clear()
            Me.DataList.Clear()

            'Set Transport
            Me.DevDevice.DeviceDesc.SelectedTransport = Transport.Transport

            'Start timer
            If Me.WriteToLogfile Then
                ' Created before the first log line below, because WriteErrorLog prefixes every
                ' line with StatusTimer's elapsed time.
                Me.StatusTimer = New Stopwatch()
                Me.StatusTimer.Start()
            End If

            'Write info into log
            If Me.WriteToLogfile = True Then
                WriteErrorLog("INFO: " & Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"))
                WriteErrorLog("INFO: Libdivecomputer version: " & GetVersion())
                WriteErrorLog("INFO: Diving Log version: " & My.Application.Info.Version.ToString())
                WriteErrorLog("INFO: Windows version: " & SystemTools.GetWindowsVersion() & ", " & SystemTools.GetRealVersion().ToString)
                WriteErrorLog("INFO: OnlyNewDives=" & Me.OnlyNewDives & ", FingerprintAvailable=" & Me.FingerprintAvailable(Me.DevDevice.Manufacturer, Me.DevDevice.DeviceName, "Fingerprint") &
                              ", LastDiveDate=" & IIf(Me.LastDiveDate = #1/1/2000#, "", Me.LastDiveDate.ToString()))
                WriteErrorLog("INFO: Start download (" & Me.DevDevice.DeviceDesc.ToTransportString() & "): " & Me.DevDevice.DeviceDesc.Vendor & " " & Me.DiveComputerName)
                ' The device name lookup applies only to serial transports chosen by a COM port
                ' name.
                If Transport.Transport = dc_transport_t.DC_TRANSPORT_SERIAL And Transport.Name.StartsWith("COM") = True Then
                    WriteErrorLog("INFO: Device Name: " & SystemTools.GetSerialDeviceName(Transport.Name))
                End If
            End If

            'BLE startup
            If Transport.Transport = dc_transport_t.DC_TRANSPORT_BLE Then
                ' A new BluetoothLE per BLE download, given vendor and product so it can look for
                ' the matching device.
                Me.ConnectBLE = New BluetoothLE(Me.DevDevice.DeviceDesc.Vendor, Me.DevDevice.DeviceDesc.Product)
                Me.ConnectBLE.OwnerForm = OwnerForm
                Me.ConnectBLE.PairBLE = Me.PairBLE
                Me.ConnectBLE.UnpairBLE = Me.UnpairBLE
                ' FindBLEDevices is Async and not awaited, so Download returns while the
                ' connection is being made; the worker starts from there once it succeeds.
                Me.FindBLEDevices(Me.DevDevice.DeviceDesc, DeviceID)
                Exit Sub
            End If

            'Call as asynchronous worker
            If BWorker.IsBusy = False Then
                BWorker.RunWorkerAsync(Me.DevDevice.DeviceDesc)
            End If
        End Sub

        'Device open and download
        Private Function DcDownloadAsync(ByVal Desc As Descriptor) As dc_status_t
            ' Runs on the BackgroundWorker thread, so it reports status only through
            ' ReportProgress. The order is fixed: context, stream, device, events, then dump or
            ' foreach, then close. A failure after the stream opened also closes it. m_Device holds
            ' the listed device until dc_device_open replaces it with the open device (Zero when
            ' that fails); it is cleared where no stream opened, so no close takes it for a device.
            Dim Status As dc_status_t
            Dim events As UInteger

            'Initial progress update
            events = dc_event_type_t.DC_EVENT_DEVINFO Or dc_event_type_t.DC_EVENT_CLOCK Or dc_event_type_t.DC_EVENT_PROGRESS

            ' Reported before any native call, so the caller sees the open step at 0 percent.
            BWorker.ReportProgress(0, StatusMessage.DeviceOpen)

            'Create the context
            Dim loglevel As Integer     'DC_LOGLEVEL_NONE
            ' loglevel stays 0, DC_LOGLEVEL_NONE, unless logging is on; the log callback is
            ' registered either way.
            If Me.WriteToLogfile = True Then loglevel = dc_loglevel_t.DC_LOGLEVEL_ALL
            ' A fresh context per download; its log function is set before any device call so
            ' their messages reach LogCallback.
            dc_context_new(m_Context)
            dc_context_set_logfunc(m_Context, LogCB, IntPtr.Zero)
            dc_context_set_loglevel(m_Context, loglevel)

            'Search device
            Dim DevList As List(Of IntPtr) = FindDevices(Desc)

            ' No candidate device ends the run with NODEVICE before any stream or device exists.
            If DevList.Count = 0 Then
                Status = dc_status_t.DC_STATUS_NODEVICE
            ElseIf DevList.Count = 1 Then
                'Single device
                m_Device = DevList(0)
                'Open the data stream
                Status = OpenStream(Desc)
                If ConfirmSuccess(Status) = False Then m_Device = IntPtr.Zero : Return Status
                ' dc_device_open takes m_Device ByRef and, on success, replaces the listed handle
                ' with the opened device; the shared check after the branches handles its failure.
                Status = dc_device_open(m_Device, m_Context, Desc.Descriptor, m_Stream)
            Else
                'Multiple devices
                For m = 0 To DevList.Count - 1
                    ' Candidates are tried in list order; the first whose stream opens is used,
                    ' even if dc_device_open then fails on it.
                    m_Device = DevList(m)
                    'Open the data stream
                    Status = OpenStream(Desc)
                    If Status = dc_status_t.DC_STATUS_SUCCESS Then
                        Status = dc_device_open(m_Device, m_Context, Desc.Descriptor, m_Stream)
                        Exit For
                    End If
                    ' Reached only when the stream failed, so m_Device keeps no handle that was
                    ' never opened.
                    m_Device = IntPtr.Zero
                Next
                ' After the loop Status is that of the last attempt; when every stream failed it
                ' is the last OpenStream result.
                If ConfirmSuccess(Status) = False Then CloseDevice() : Return Status
            End If

            'Open the device
            If ConfirmSuccess(Status) = False Then CloseDevice() : Return Status

            'Register the event handler
            Status = dc_device_set_events(m_Device, events, EventCB, Nothing)
            ' Events are registered before the transfer, so events raised during it, such as
            ' DEVINFO, which sets the fingerprint, reach EventCallback.
            If ConfirmSuccess(Status) = False Then CloseDevice() : Return Status

            ' WriteToBinary switches the run to a raw memory dump; no dives are parsed in that
            ' mode.
            If Me.WriteToBinary Then
                'Dump
                BWorker.ReportProgress(0, StatusMessage.DeviceDump)
                Status = DcDumpAsync()
            Else
                'Foreach
                BWorker.ReportProgress(0, StatusMessage.DeviceForEach)
                ' Dives arrive through DiveCallback into DataList and are parsed only after
                ' enumeration ends. ParseData runs whatever the status, so dives received before a
                ' failure are still parsed while the returned status reports the failure.
                Status = dc_device_foreach(m_Device, DiveCB, Nothing)
                'Parse data
                ParseData()
            End If

            'Close the device
            CloseDevice()

            ' KeepAlive marks the delegates and handles as reachable up to this point, after every
            ' native call that may use them.
            GC.KeepAlive(DiveCB)
            GC.KeepAlive(EventCB)
            GC.KeepAlive(LogCB)
            GC.KeepAlive(m_Context)
            GC.KeepAlive(m_Stream)
            GC.KeepAlive(m_Device)
            Return Status
        End Function

        'Dump memory
        Private Function DcDumpAsync() As dc_status_t
            ' Dumps the whole device memory into a library buffer, copies it into a managed array
            ' and writes it to BinaryOutputfile; the library buffer is freed on both the error and
            ' the success path.
            Dim Status As dc_status_t
            Dim MemBuffer As IntPtr
            MemBuffer = dc_buffer_new(UIntPtr.Zero)

            Status = dc_device_dump(m_Device, MemBuffer)
            If ConfirmSuccess(Status) = False Then dc_buffer_free(MemBuffer) : Return Status

            Dim data As IntPtr = dc_buffer_get_data(MemBuffer)
            Dim size As UIntPtr = dc_buffer_get_size(MemBuffer)

            Dim ByteData(0) As Byte
            ' The pointer and size are checked before copying; for a size of 4096 the array is
            ' redimensioned to indices 0 to 4095 and Marshal.Copy fills all of them.
            If data <> IntPtr.Zero AndAlso size <> UIntPtr.Zero AndAlso CType(size.ToUInt32(), Int64) > 0 Then
                ReDim ByteData(CType(size.ToUInt32(), Int64) - 1)
                Marshal.Copy(data, ByteData, 0, size.ToUInt32())
            End If
            dc_buffer_free(MemBuffer)

            ' FileMode.Create truncates an existing file, so each run leaves only the latest
            ' memory image.
            If BinaryOutputfile <> "" And ByteData.Length > 0 Then
                Dim BWrite As New FileStream(BinaryOutputfile, FileMode.Create, FileAccess.Write)
                Dim w As New BinaryWriter(BWrite)
                w.Write(ByteData)
                w.Close()
                BWrite.Close()
            End If

            Return Status
        End Function

        ''' <summary>
        ''' True only for DC_STATUS_SUCCESS; DC_STATUS_DONE, which is positive, counts as failure
        ''' here.
        ''' </summary>
        Private Function ConfirmSuccess(ByVal Status As dc_status_t) As Boolean
            If Status = dc_status_t.DC_STATUS_SUCCESS Then
                Return True
            Else
                Return False
            End If
        End Function

        'Save Fingerprint to sqlite db file
        Public Sub SaveFingerprint(ByVal Data As Byte(), Optional ByVal TableName As String = "Fingerprint")

            ' Stores Data for the current device in Downloader.db, in a table named by TableName
            ' whose blob column has the same name, so one routine serves fingerprints and BLE
            ' access codes. The newest row for this manufacturer, model and serial is updated,
            ' otherwise a new row is added.
            Dim DC As New DBConn()
            Dim DBFile As String = Common.AppDataPath & "Downloader.db"
            Dim TableOK As Boolean = IO.File.Exists(DBFile)
            Dim SQL As String
            Dim row As DataRow
            Dim id As Integer
            Dim Version As String = ""
            Dim Err As Boolean = False

            Try

                DC.DBType = DBConn.DBTypes.SQLiteDB
                DC.DBFile = DBFile
                ' Early exits on a failed open or a missing device leave the database unchanged.
                If DC.OpenDB() = False Then Exit Sub

                If DevDevice Is Nothing Then DC.CloseDB() : Exit Sub
                Version = GetVersion()

                'Check Sqlite DB and table
                If TableOK = False OrElse DC.TableExists(TableName) = False Then

                    'Table does not exist
                    'Create table
                    SQL = String.Format("CREATE TABLE {0}(" &
                                        "ID INTEGER PRIMARY KEY, " &
                                        "DLDate TEXT, " &
                                        "Manufacturer TEXT, " &
                                        "Model TEXT, " &
                                        "Serial TEXT, " &
                                        "Version TEXT, " &
                                        "{1} BLOB" &
                                        ")", TableName, TableName)

                    ' A result of -1 from SQLQuery is taken as failure; the database is closed
                    ' without writing a row.
                    If DC.SQLQuery(SQL) = -1 Then DC.CloseDB() : Exit Sub
                    id = 1

                Else
                    id = DC.GetNextSQLiteID(TableName)
                End If

                'Load data
                SQL = String.Format("SELECT * FROM {0} WHERE Manufacturer='{1}' AND Model='{2}' AND Serial='{3}' ORDER BY DLDate DESC",
                                    TableName, Replace(DevDevice.Manufacturer, "'", "''"), Replace(DevDevice.DeviceName, "'", "''"), DevInfo.Serial)
                ' Quotes in manufacturer and model are doubled for the SQL literals; the serial is
                ' a number. DLDate sorts newest first as text because its fixed-width format runs
                ' from year down to second.
                DC.LoadData(SQL, TableName)

                'Edit or add row
                If DC.DBTable.Rows.Count = 0 Then
                    row = DC.DBTable.NewRow
                    row("ID") = id
                Else
                    row = DC.DBTable.Rows(0)
                End If
                ' UTC with escaped colons, so the culture's time separator is never used and text
                ' order matches time order.
                row("DLDate") = Date.UtcNow.ToString("yyyy-MM-ddTHH\:mm\:ss")
                row("Manufacturer") = DevDevice.Manufacturer
                row("Model") = DevDevice.DeviceName
                row("Serial") = DevInfo.Serial
                row("Version") = Version
                row(TableName) = Data

                ' Only a new row is added; an existing row has already been edited in place.
                If DC.DBTable.Rows.Count = 0 Then DC.DBTable.Rows.Add(row)

                DC.UpdateData(DC.DBTable)

            Catch ex As Exception
                ' Any exception deletes the whole database file below, removing every stored
                ' fingerprint and access code; errors while deleting or closing are ignored.
                Err = True
            End Try

            'Close and save log file
            Try
                If Err = True Then IO.File.Delete(DBFile)
                DC.CloseDB()
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Looks for any row with this manufacturer and model, ignoring serial, unlike
        ''' GetFingerprint; a missing file, a failed open or a missing table all give False.
        ''' </summary>
        Public Function FingerprintAvailable(ByVal Manufacturer As String, ByVal Model As String, Optional ByVal TableName As String = "Fingerprint") As Boolean
            Dim DC As New DBConn()
            Dim DBFile As String = Common.AppDataPath & "Downloader.db"
            Dim SQL As String
            Dim Avail As Boolean = False

            If IO.File.Exists(DBFile) = False Then Return False
            DC.DBType = DBConn.DBTypes.SQLiteDB
            DC.DBFile = DBFile
            If DC.OpenDB() = False Then Return False
            If DC.TableExists(TableName) = False Then DC.CloseDB() : Return False

            SQL = String.Format("SELECT * FROM {0} WHERE Manufacturer='{1}' AND Model='{2}'",
                                TableName, Replace(Manufacturer, "'", "''"), Replace(Model, "'", "''"))
            DC.LoadData(SQL, TableName)
            If DC.DBTable.Rows.Count > 0 Then Avail = True

            DC.CloseDB()

            Return Avail
        End Function

        ''' <summary>
        ''' Passes the stored bytes to the open device through m_Device, so it only works while the
        ''' device is open, as during the DEVINFO event.
        ''' </summary>
        Private Function SetFingerprint(ByVal Fingerprint() As Byte) As dc_status_t
            Return dc_device_set_fingerprint(m_Device, Fingerprint, Fingerprint.Length)
        End Function

        'Load Fingerprint from sqlite db file
        Private Function GetFingerprint(Optional ByVal TableName As String = "Fingerprint") As Byte()
            ' Returns the blob from the newest row matching manufacturer, model and the serial
            ' from the last DEVINFO event, or Nothing when file, device, table or row is missing.
            Dim DC As New DBConn()
            Dim DBFile As String = Common.AppDataPath & "Downloader.db"
            Dim SQL As String

            If IO.File.Exists(DBFile) = False Then Return Nothing
            If DevDevice Is Nothing Then Return Nothing

            DC.DBType = DBConn.DBTypes.SQLiteDB
            DC.DBFile = DBFile
            If DC.OpenDB() = False Then Return Nothing
            If DC.TableExists(TableName) = False Then DC.CloseDB() : Return Nothing

            'Load data
            SQL = String.Format("SELECT * FROM {0} WHERE Manufacturer='{1}' AND Model='{2}' AND Serial='{3}' ORDER BY DLDate DESC",
                                TableName, Replace(DevDevice.Manufacturer, "'", "''"), Replace(DevDevice.DeviceName, "'", "''"), DevInfo.Serial)
            DC.LoadData(SQL, TableName)

            If DC.DBTable.Rows.Count = 0 Then DC.CloseDB() : Return Nothing

            ' The blob column has the table's name, as created by SaveFingerprint.
            Dim Data As Byte() = DC.DBTable.Rows(0)(TableName)
            DC.CloseDB()

            Return Data
        End Function

        'Common functions
        Public Function GetVersion() As String
            ' dc_version fills the numeric parts and returns a pointer to the version text, which
            ' is copied as an ANSI string.
            Dim version As New dc_version_t

            Return Marshal.PtrToStringAnsi(dc_version(version))
        End Function

        ''' <summary>
        ''' Returns the internal list itself, so changes by the caller alter DeviceList.
        ''' </summary>
        Public Function GetDeviceList() As List(Of Device)
            Return DeviceList
        End Function

        ''' <summary>
        ''' Returns a new list holding only entries whose manufacturer equals the argument.
        ''' </summary>
        Public Function GetDeviceList(ByVal Manufacturer As String) As List(Of Device)
            Dim List As New List(Of Device)
            For Each d As Device In DeviceList
                If d.Manufacturer = Manufacturer Then
                    List.Add(d)
                End If
            Next
            Return List
        End Function

        ''' <summary>
        ''' The dictionary removes duplicate manufacturer names before the list is sorted
        ''' alphabetically.
        ''' </summary>
        Public Function GetManufacturerList() As List(Of String)
            Dim Dict As New Dictionary(Of String, String)
            For Each d As Device In DeviceList
                If Dict.ContainsKey(d.Manufacturer) = False Then
                    Dict.Add(d.Manufacturer, d.Manufacturer)
                End If
            Next
            Dim List As New List(Of String)(Dict.Values)
            List.Sort()
            Return List
        End Function

        ''' <summary>
        ''' Reads the library's transport mask using a Zero context handle and converts it with
        ''' GetDeviceTransportList.
        ''' </summary>
        Public Function GetSupportedTransports() As List(Of Transport)
            Dim Context As IntPtr = IntPtr.Zero
            Dim TransP As dc_transport_t
            TransP = CType(dc_context_get_transports(Context), dc_transport_t)

            Return Transport.GetDeviceTransportList(TransP)
        End Function

        ''' <summary>
        ''' Walks the descriptor iterator until dc_iterator_next returns anything but success. Each
        ''' Descriptor wraps the native pointer and reads vendor, product and type from it on every
        ''' access, so the pointer must stay valid as long as the Descriptor is used.
        ''' </summary>
        Private Function GetDevices() As List(Of Descriptor)
            Dim rc As dc_status_t = dc_status_t.DC_STATUS_SUCCESS
            Dim Iterator As IntPtr = IntPtr.Zero
            Dim Desc As IntPtr = IntPtr.Zero

            Dim List As New List(Of Descriptor)

            dc_descriptor_iterator(Iterator)
            rc = dc_iterator_next(Iterator, Desc)
            While rc = dc_status_t.DC_STATUS_SUCCESS
                List.Add(New Descriptor(Desc))
                rc = dc_iterator_next(Iterator, Desc)
            End While
            dc_iterator_free(Iterator)
            Return List
        End Function

        ''' <summary>
        ''' Errors while deleting are ignored so a locked log does not stop a download.
        ''' </summary>
        Public Sub DeleteLogFile()
            Try
                If IO.File.Exists(Me.Logfile) Then IO.File.Delete(Me.Logfile)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Zips the current log and binary dump into a file the user picks; each is added at the
        ''' archive root only when it exists.
        ''' </summary>
        Public Sub SaveDumpZipFile()
            Dim DialogBox As New System.Windows.Forms.SaveFileDialog()
            DialogBox.Filter = "Zip File (*.zip)|*.zip"
            DialogBox.FileName = "Downloader.zip"
            If DialogBox.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Try
                    If IO.File.Exists(DialogBox.FileName) Then IO.File.Delete(DialogBox.FileName)
                    Dim zip As New Ionic.Zip.ZipFile(DialogBox.FileName)

                    If IO.File.Exists(Logfile) Then zip.AddFile(Logfile, "")
                    If IO.File.Exists(BinaryOutputfile) Then zip.AddFile(BinaryOutputfile, "")

                    zip.Save()

                Catch ex As Exception
                    MessageBox.Show("File could not be saved to " & DialogBox.FileName, "Save Dump File", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Eight families are excluded from dumps; any other family allows one, and a device
        ''' without a descriptor does not.
        ''' </summary>
        Public Function DumpAvailable(ByVal Computer As Device) As Boolean
            If Computer.DeviceDesc IsNot Nothing Then
                Select Case Computer.DeviceDesc.Type
                    Case dc_family_t.DC_FAMILY_ATOMICS_COBALT, dc_family_t.DC_FAMILY_HW_FROG, dc_family_t.DC_FAMILY_SUUNTO_EONSTEEL, dc_family_t.DC_FAMILY_DIVESYSTEM_IDIVE, dc_family_t.DC_FAMILY_SHEARWATER_PETREL,
                        dc_family_t.DC_FAMILY_DEEPSIX_EXCURSION, dc_family_t.DC_FAMILY_DEEPBLU_COSMIQ, dc_family_t.DC_FAMILY_OCEANS_S1
                        Return False
                    Case Else
                        Return True
                End Select
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Appends one line prefixed by the elapsed time as minutes, seconds and milliseconds. The
        ''' mm part is only the minutes field of the TimeSpan, so after 1 h 2 min 3.004 s the prefix
        ''' reads 02:03:004.
        ''' </summary>
        Private Sub WriteErrorLog(ByVal Message As String)
            If WriteToLogfile = True Then
                SyncLock StatusLock
                    IO.File.AppendAllText(Me.Logfile, StatusTimer.Elapsed.ToString("mm\:ss\:fff") & "   " & Message & vbCrLf)
                End SyncLock
            End If
        End Sub

        'Device search and open
        Private Function FindDevices(ByVal Desc As Descriptor) As List(Of IntPtr)
            ' Lists candidate device handles for the selected transport. Serial enumeration passes
            ' no descriptor, while IrDA, Bluetooth, USB HID and USB pass it. BLE has no native
            ' iterator: one Zero entry is added so DcDownloadAsync takes its single-device path,
            ' and the stream is built from callbacks instead.
            Dim Status As dc_status_t = dc_status_t.DC_STATUS_SUCCESS
            Dim List As New List(Of IntPtr)
            Dim Iterator As IntPtr = IntPtr.Zero
            Dim DevPtr As IntPtr = IntPtr.Zero

            Select Case Desc.SelectedTransport
                Case dc_transport_t.DC_TRANSPORT_SERIAL
                    Status = dc_serial_iterator_new(Iterator, m_Context, IntPtr.Zero)
                Case dc_transport_t.DC_TRANSPORT_IRDA
                    Status = dc_irda_iterator_new(Iterator, m_Context, Desc.Descriptor)
                Case dc_transport_t.DC_TRANSPORT_BLUETOOTH
                    Status = dc_bluetooth_iterator_new(Iterator, m_Context, Desc.Descriptor)
                Case dc_transport_t.DC_TRANSPORT_USBHID
                    Status = dc_usbhid_iterator_new(Iterator, m_Context, Desc.Descriptor)
                Case dc_transport_t.DC_TRANSPORT_USB
                    Status = dc_usb_iterator_new(Iterator, m_Context, Desc.Descriptor)
                Case dc_transport_t.DC_TRANSPORT_BLE
                    List.Add(DevPtr)
            End Select

            ' Every handle the iterator yields is collected until it stops returning success; the
            ' iterator is freed afterwards.
            Status = dc_iterator_next(Iterator, DevPtr)
            While Status = dc_status_t.DC_STATUS_SUCCESS
                List.Add(DevPtr)
                Status = dc_iterator_next(Iterator, DevPtr)
            End While
            dc_iterator_free(Iterator)

            Return List
        End Function

        ''' <summary>
        ''' Opens the I/O stream for m_Device on the selected transport into m_Stream, which is
        ''' cleared first so a failed open leaves no earlier handle behind.
        ''' </summary>
        Private Function OpenStream(ByVal Desc As Descriptor) As dc_status_t
            m_Stream = IntPtr.Zero
            Dim Status As dc_status_t

            Select Case Desc.SelectedTransport
                Case dc_transport_t.DC_TRANSPORT_SERIAL
                    ' A non-empty PortName takes priority over the iterated device; the
                    ' constructor sets COM1, so the other branch needs PortName cleared, and then
                    ' an ANSI string is read from the iterated handle.
                    If PortName <> "" Then
                        Status = dc_serial_open(m_Stream, m_Context, PortName)
                    Else
                        Status = dc_serial_open(m_Stream, m_Context, Marshal.PtrToStringAnsi(m_Device))
                    End If
                Case dc_transport_t.DC_TRANSPORT_IRDA
                    ' Opens by the address read from the iterated device.
                    Status = dc_irda_open(m_Stream, m_Context, dc_irda_device_get_address(m_Device), 1)
                Case dc_transport_t.DC_TRANSPORT_BLUETOOTH
                    Status = dc_bluetooth_open(m_Stream, m_Context, dc_bluetooth_device_get_address(m_Device), 0)
                Case dc_transport_t.DC_TRANSPORT_USBHID
                    Status = dc_usbhid_open(m_Stream, m_Context, m_Device)
                Case dc_transport_t.DC_TRANSPORT_USB
                    Status = dc_usb_open(m_Stream, m_Context, m_Device)
                Case dc_transport_t.DC_TRANSPORT_BLE
                    ' The BLE stream is a custom stream whose I/O goes through the nine delegates
                    ' set here; the other fields stay Nothing and reach the library as null
                    ' pointers. Storing the struct in m_callbacks keeps the delegates alive while
                    ' the stream is open.
                    m_callbacks = New dc_custom_cbs_t
                    m_callbacks.set_timeout = New dc_custom_cbs_t.set_timeoutDelegate(AddressOf BLE_SetTimeout)
                    m_callbacks.get_available = New dc_custom_cbs_t.get_availableDelegate(AddressOf BLE_GetReceived)
                    m_callbacks.poll = New dc_custom_cbs_t.pollDelegate(AddressOf BLE_Poll)
                    m_callbacks.read = New dc_custom_cbs_t.readDelegate(AddressOf BLE_Read)
                    m_callbacks.write = New dc_custom_cbs_t.writeDelegate(AddressOf BLE_Write)
                    m_callbacks.ioctl = New dc_custom_cbs_t.ioctlDelegate(AddressOf BLE_Ioctl)
                    m_callbacks.purge = New dc_custom_cbs_t.purgeDelegate(AddressOf BLE_Purge)
                    m_callbacks.sleep = New dc_custom_cbs_t.sleepDelegate(AddressOf BLE_Sleep)
                    m_callbacks.close = New dc_custom_cbs_t.closeDelegate(AddressOf BLE_Close)
                    Status = dc_custom_open(m_Stream, m_Context, dc_transport_t.DC_TRANSPORT_BLE, m_callbacks, IntPtr.Zero)
                    ' A new timer and an empty queue per stream, so data left from an earlier
                    ' session is never read.
                    BLETimer = New Stopwatch()
                    BLETimer.Start()
                    SyncLock BufferList
                        BufferPos = 0
                        BufferList.Clear()
                    End SyncLock
            End Select

            Return Status
        End Function

        'Device close
        Private Function CloseDevice() As dc_status_t
            ' The device is closed before its stream. Both handles are cleared, so a later close
            ' does not free them again.
            dc_device_close(m_Device)
            m_Device = IntPtr.Zero
            ' Closing a BLE stream calls back into BLE_Close, which disposes the BluetoothLE
            ' connection and stops the timers.
            Dim Status As dc_status_t = dc_iostream_close(m_Stream)
            m_Stream = IntPtr.Zero
            Return Status
        End Function

        ''' <summary>
        ''' Runs when the library closes the BLE stream. ConnectBLE is disposed only when BLE is
        ''' supported; both stopwatches are stopped, so later log lines carry a frozen elapsed time.
        ''' </summary>
        Private Sub CloseBLE()
            If ConnectBLE IsNot Nothing AndAlso BluetoothLE.IsSupported() = True Then
                WriteErrorLog("INFO: BLE disconnect")
                ConnectBLE.Dispose()
            End If
            If BLETimer IsNot Nothing Then BLETimer.Stop()
            If StatusTimer IsNot Nothing Then StatusTimer.Stop()
        End Sub

        ''' <summary>
        ''' Family codes are a group number shifted left by 16 plus a running index: a member set to
        ''' (&amp;H3 &lt;&lt; 16) = 196608 is followed by 196609, 196610 and so on. Descriptor.Type
        ''' casts the native value straight to this enum, so the values must equal the library's.
        ''' </summary>
        Public Enum dc_family_t
            DC_FAMILY_NULL = 0
            DC_FAMILY_SUUNTO_SOLUTION = (&H1 << 16)
            DC_FAMILY_SUUNTO_EON
            DC_FAMILY_SUUNTO_VYPER
            DC_FAMILY_SUUNTO_VYPER2
            DC_FAMILY_SUUNTO_D9
            DC_FAMILY_SUUNTO_EONSTEEL
            DC_FAMILY_REEFNET_SENSUS = (&H2 << 16)
            DC_FAMILY_REEFNET_SENSUSPRO
            DC_FAMILY_REEFNET_SENSUSULTRA
            DC_FAMILY_UWATEC_ALADIN = (&H3 << 16)
            DC_FAMILY_UWATEC_MEMOMOUSE
            DC_FAMILY_UWATEC_SMART
            DC_FAMILY_UWATEC_MERIDIAN
            DC_FAMILY_UWATEC_G2
            DC_FAMILY_OCEANIC_VTPRO = (&H4 << 16)
            DC_FAMILY_OCEANIC_VEO250
            DC_FAMILY_OCEANIC_ATOM2
            DC_FAMILY_PELAGIC_I330R
            DC_FAMILY_MARES_NEMO = (&H5 << 16)
            DC_FAMILY_MARES_PUCK
            DC_FAMILY_MARES_DARWIN
            DC_FAMILY_MARES_ICONHD
            DC_FAMILY_HW_OSTC = (&H6 << 16)
            DC_FAMILY_HW_FROG
            DC_FAMILY_HW_OSTC3
            DC_FAMILY_CRESSI_EDY = (&H7 << 16)
            DC_FAMILY_CRESSI_LEONARDO
            DC_FAMILY_CRESSI_GOA
            DC_FAMILY_ZEAGLE_N2ITION3 = (&H8 << 16)
            DC_FAMILY_ATOMICS_COBALT = (&H9 << 16)
            DC_FAMILY_SHEARWATER_PREDATOR = (&HA << 16)
            DC_FAMILY_SHEARWATER_PETREL
            DC_FAMILY_DIVERITE_NITEKQ = (&HB << 16)
            DC_FAMILY_CITIZEN_AQUALAND = (&HC << 16)
            DC_FAMILY_DIVESYSTEM_IDIVE = (&HD << 16)
            DC_FAMILY_COCHRAN_COMMANDER = (&HE << 16)
            DC_FAMILY_TECDIVING_DIVECOMPUTEREU = (&HF << 16)
            DC_FAMILY_MCLEAN_EXTREME = (&H10 << 16)
            DC_FAMILY_LIQUIVISION_LYNX = (&H11 << 16)
            DC_FAMILY_SPORASUB_SP2 = (&H12 << 16)
            DC_FAMILY_DEEPSIX_EXCURSION = (&H13 << 16)
            DC_FAMILY_SEAC_SCREEN = (&H14 << 16)
            DC_FAMILY_DEEPBLU_COSMIQ = (&H15 << 16)
            DC_FAMILY_OCEANS_S1 = (&H16 << 16)
            DC_FAMILY_DIVESOFT_FREEDOM = (&H17 << 16)
        End Enum

        ''' <summary>
        ''' Wraps one native parser handle and turns its samples into a ProfileBuilder. The sample
        ''' fields hold the latest value of each kind and are written as one profile row whenever a
        ''' depth sample arrives. One Parser is reused across dives, with CreateParser and
        ''' CloseParser bracketing each.
        ''' </summary>
        Public Class Parser
            Private dr As IntPtr
            Private ProfileB As New Logbook.ProfileBuilder()
            Private TempDive As Logbook.Dive
            ''' <summary>
            ''' Sample times in arrival order; the first two give the interval and the last one
            ''' stamps bookmarks.
            ''' </summary>
            Private TimeValues As New List(Of Integer)
            Private DepthValue As Double
            Private TempValue As Double
            Private PresValue1 As Single
            Private PresValue2 As Single
            Private PresValue3 As Single
            Private TankID As Integer
            ''' <summary>
            ''' IDs already given to header tanks, kept sorted so the last entry is the highest.
            ''' </summary>
            Private TankIDList As New List(Of Integer)
            Private O2 As Integer
            Private He As Integer
            Private RBTValue As Integer
            ''' <summary>
            ''' Five-character flag string stored with each row; an event replaces the whole string
            ''' rather than single positions.
            ''' </summary>
            Private WarningFlags As String
            Private Heartbeat As Integer
            Private Bearing As Integer
            Private Setpoint As Single
            Private CNS As Single
            Private PPO2 As Single
            Private DecoTime As Single
            Private StopTime As Single
            Private StopDepth As Single
            Private Rebreather As Boolean

#Region "Parser to get basic data"

            ''' <summary>
            ''' Creates the parser on an open device handle; callers keep the array behind address
            ''' pinned until CloseParser.
            ''' </summary>
            Public Sub CreateParser(ByVal Device As IntPtr, ByRef address As IntPtr, ByRef size As UInteger)
                dc_parser_new(dr, Device, address, size)
            End Sub

            ''' <summary>
            ''' Builds the parser from context and descriptor instead; the Device argument is not
            ''' passed on.
            ''' </summary>
            Public Sub CreateParser(ByVal Device As IntPtr, ByVal Context As IntPtr, ByVal Descriptor As IntPtr, ByRef address As IntPtr, ByRef size As UInteger)
                dc_parser_new2(dr, Context, Descriptor, address, size)
            End Sub

            Public Sub SetClock(ByVal DevTime As UInteger, ByVal SysTime As UInteger)
                dc_parser_set_clock(dr, DevTime, SysTime)
            End Sub

            Public Sub CloseParser()
                dc_parser_destroy(dr)
            End Sub

            ''' <summary>
            ''' Converts the parser's date fields to a Date, ignoring time zone. Out-of-range
            ''' fields, such as month 0 in a fresh dc_datetime_t, make the constructor throw, and
            ''' False is returned.
            ''' </summary>
            Public Function GetDateTime(ByRef TempDate As DateTime) As Boolean
                Dim datetime As New Downloader.dc_datetime_t

                dc_parser_get_datetime(dr, datetime)
                Try
                    TempDate = New Date(datetime.year, datetime.month, datetime.day, datetime.hour, datetime.minute, datetime.second)
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End Function

            ''' <summary>
            ''' Flags 0 selects the first entry for indexed fields.
            ''' </summary>
            Public Function GetHeaderValue(ByVal FieldType As dc_field_type_t) As Object
                Return GetHeaderValue(FieldType, 0)
            End Function

            ''' <summary>
            ''' Reads one summary field, boxed as a type chosen by the field: UInteger for time and
            ''' counts, Double for depths, temperatures and pressure, Logbook types for gas mix,
            ''' tank, water and dive mode, Nothing otherwise. Flags is the index for GASMIX and
            ''' TANK.
            ''' </summary>
            Public Function GetHeaderValue(ByVal FieldType As dc_field_type_t, ByVal Flags As UInteger) As Object
                Dim divetime As UInteger
                Dim MaxDepth As Double
                Dim gasmix As dc_gasmix_t
                Dim Tank As Logbook.Tank
                Dim Salinity As dc_salinity_t
                Dim DCTank As dc_tank_t
                Dim OurTank As Logbook.Tank
                Dim Mode As UInteger

                Select Case FieldType
                    'Time
                    Case dc_field_type_t.DC_FIELD_DIVETIME, dc_field_type_t.DC_FIELD_GASMIX_COUNT, dc_field_type_t.DC_FIELD_TANK_COUNT
                        ' The variable's type picks the UInt32 overload; if the read fails the
                        ' value stays 0, which callers read as no time or no entries.
                        dc_parser_get_field(dr, FieldType, Flags, divetime)
                        Return divetime
                        'Depth
                    Case dc_field_type_t.DC_FIELD_MAXDEPTH, dc_field_type_t.DC_FIELD_AVGDEPTH, dc_field_type_t.DC_FIELD_ATMOSPHERIC, dc_field_type_t.DC_FIELD_TEMPERATURE_SURFACE, dc_field_type_t.DC_FIELD_TEMPERATURE_MINIMUM, dc_field_type_t.DC_FIELD_TEMPERATURE_MAXIMUM
                        ' One Double overload serves depths, temperatures and atmospheric
                        ' pressure; the variable name reflects only the first field.
                        dc_parser_get_field(dr, FieldType, Flags, MaxDepth)
                        Return MaxDepth
                        'Tank (gasmix)
                    Case dc_field_type_t.DC_FIELD_GASMIX
                        Tank = New Logbook.Tank()
                        dc_parser_get_field(dr, FieldType, Flags, gasmix)
                        ' Fractions become percent, so oxygen 0.32 gives 32. The tank ID starts as
                        ' the mix index and is replaced by the ID the profile gave that mix, so
                        ' header tanks match the profile's tank numbers.
                        Tank = New Logbook.Tank(Flags, "", gasmix.oxygen * 100, gasmix.helium * 100)
                        If ProfileB.TankIDsDict.ContainsKey(Flags) = True Then
                            Tank.ID = ProfileB.TankIDsDict(Flags)
                        End If
                        Return Tank

                        'Salinity
                    Case dc_field_type_t.DC_FIELD_SALINITY
                        ' A failed read or any other water type yields Unknown.
                        If dc_parser_get_field(dr, FieldType, Flags, Salinity) = dc_status_t.DC_STATUS_SUCCESS Then
                            If Salinity.type = dc_water_t.DC_WATER_FRESH Then
                                Return Logbook.eWaterType.Fresh
                            ElseIf Salinity.type = dc_water_t.DC_WATER_SALT Then
                                Return Logbook.eWaterType.Salt
                            Else
                                Return Logbook.eWaterType.Unknown
                            End If
                        Else
                            Return Logbook.eWaterType.Unknown
                        End If

                        'Tank Pressure
                    Case dc_field_type_t.DC_FIELD_TANK
                        OurTank = New Logbook.Tank()
                        If dc_parser_get_field(dr, FieldType, Flags, DCTank) = dc_status_t.DC_STATUS_SUCCESS Then
                            'Get Tank ID
                            If DCTank.gasmix = DC_GASMIX_UNKNOWN Then
                                OurTank.ID = 0
                            ElseIf ProfileB.TankIDsDict.ContainsKey(DCTank.gasmix) = True Then
                                OurTank.ID = ProfileB.TankIDsDict(DCTank.gasmix)
                            Else
                                OurTank.ID = DCTank.gasmix
                            End If
                            ' From the second tank on, a repeated ID moves past the highest so
                            ' far: two tanks on mix 0 get IDs 0 and 1, and with 0 and 1 taken a
                            ' third on mix 1 becomes 2.
                            If Flags > 0 AndAlso TankIDList.Contains(OurTank.ID) = True Then
                                OurTank.ID = TankIDList(TankIDList.Count - 1) + 1
                            End If
                            ' Sorting keeps the highest ID at the end for the rule above.
                            TankIDList.Add(OurTank.ID)
                            TankIDList.Sort()

                            'Get tank pressures
                            OurTank.PresS = DCTank.beginpressure
                            OurTank.PresE = DCTank.endpressure
                            ' Volume is copied for metric and imperial tanks; working pressure
                            ' only for imperial ones.
                            If DCTank.type = dc_tankvolume_t.DC_TANKVOLUME_IMPERIAL Then
                                OurTank.Tanksize = CType(DCTank.volume, Double?)
                                OurTank.PresW = DCTank.workpressure
                            ElseIf DCTank.type = dc_tankvolume_t.DC_TANKVOLUME_METRIC Then
                                OurTank.Tanksize = CType(DCTank.volume, Double?)
                            End If
                        Else
                            ' Nothing marks a failed read; ParseData skips such entries.
                            OurTank = Nothing
                        End If
                        Return OurTank

                        'Divemode
                    Case dc_field_type_t.DC_FIELD_DIVEMODE
                        ' CCR and SCR map to their supply types; every other mode, and a failed
                        ' read, count as open circuit.
                        If dc_parser_get_field(dr, FieldType, Flags, Mode) = dc_status_t.DC_STATUS_SUCCESS Then
                            If Mode = dc_divemode_t.DC_DIVEMODE_CCR Then
                                Return Logbook.eSupplyType.CCR
                            ElseIf Mode = dc_divemode_t.DC_DIVEMODE_SCR Then
                                Return Logbook.eSupplyType.SCR
                            Else
                                Return Logbook.eSupplyType.OC
                            End If
                        Else
                            Return Logbook.eSupplyType.OC
                        End If

                    Case Else
                        Return Nothing
                End Select
            End Function

#End Region

            ''' <summary>
            ''' Runs all samples of the current dive through ParserCallback into a fresh
            ''' ProfileBuilder and returns it. pDive is kept so bookmark events can be added to it.
            ''' An exception during the sample walk is swallowed, keeping the rows gathered so far.
            ''' </summary>
            Public Function GetProfile(ByRef pDive As Logbook.Dive) As Logbook.ProfileBuilder
                ' Local delegate for the native call; GC.KeepAlive below keeps it reachable until
                ' dc_parser_samples_foreach has returned.
                Dim callback As parser_cb = New parser_cb(AddressOf ParserCallback)

                ' Resets per-dive state first so the previous dive's values do not leak into the
                ' first rows.
                ClearValues()
                ProfileB.Clear()
                ProfileB = New Logbook.ProfileBuilder
                TempDive = pDive

                Try
                    dc_parser_samples_foreach(dr, callback, IntPtr.Zero)
                Catch ex As Exception
                    'Stop reading profile
                End Try


                'Calculate values
                If TimeValues.Count > 1 Then ProfileB.Interval = Math.Round((TimeValues(1) - TimeValues(0)) / 1000)
                ' The interval is the gap between the first two times in milliseconds, rounded to
                ' seconds: 0 and 10000 give 10. Math.Round rounds half to even, so a 500 ms gap
                ' gives 0, raised here to 1; with fewer than two times the builder's own value is
                ' kept, also at least 1.
                If ProfileB.Interval < 1 Then ProfileB.Interval = 1
                ' These run after all samples are in, so they see the whole profile.
                ProfileB.EnsureZeroDepthEnd()
                ProfileB.FixZeroValuesAtStart()
                ProfileB.CalcValues()

                GC.KeepAlive(callback)

                Return ProfileB
            End Function

            ''' <summary>
            ''' Called by the library once per sample value. Each kind updates its field; a depth
            ''' sample writes one row with the current values of all fields, so values arriving
            ''' after the depth within the same time step appear in the next row.
            ''' </summary>
            Private Sub ParserCallback(ByVal type As dc_sample_type_t, ByRef value As dc_sample_value_t, ByVal userdata As IntPtr)
                Select Case type
                    Case dc_sample_type_t.DC_SAMPLE_TIME
                        ' Times are only collected; they do not start a row.
                        TimeValues.Add(value.time)
                    Case dc_sample_type_t.DC_SAMPLE_DEPTH
                        ' The five Append calls together form one row; their order and arguments
                        ' are the row layout ProfileBuilder expects.
                        ProfileB.Append1(value.depth, WarningFlags)
                        ProfileB.Append2(TempValue, PresValue1, TankID, RBTValue)
                        ProfileB.Append3(PresValue2, PresValue3, Heartbeat, Bearing)
                        ProfileB.Append4(DecoTime, StopTime, StopDepth)
                        ProfileB.Append5(PPO2, 0, 0, 0, CNS, Setpoint)
                        ' After the row, flags reset to 00000 unless a deco stop is pending, in
                        ' which case 10000 carries on to the next row.
                        If StopTime > 0 Then
                            WarningFlags = "10000"
                        Else
                            WarningFlags = "00000"
                        End If
                    Case dc_sample_type_t.DC_SAMPLE_EVENT
                        Select Case value.event_type
                            Case parser_sample_event_t.SAMPLE_EVENT_DECOSTOP
                                ' DECOSTOP sets the first position, ASCENT the third and CEILING
                                ' the fourth, each replacing the whole string.
                                WarningFlags = "10000"
                            Case parser_sample_event_t.SAMPLE_EVENT_ASCENT
                                WarningFlags = "00100"
                            Case parser_sample_event_t.SAMPLE_EVENT_CEILING
                                WarningFlags = "00010"
                            Case parser_sample_event_t.SAMPLE_EVENT_GASCHANGE
                                ' GetBytes and ToUInt16 use the same byte order, so offset 0
                                ' yields the low 16 bits as oxygen; helium is reset to 0.
                                Dim b() As Byte = BitConverter.GetBytes(value.event_value)
                                O2 = BitConverter.ToUInt16(b, 0)
                                He = 0
                            Case parser_sample_event_t.SAMPLE_EVENT_GASCHANGE2
                                ' Low 16 bits give oxygen and high 16 bits helium: a value of (35
                                ' << 16) Or 21 gives O2 21 and He 35.
                                Dim bytes() As Byte = BitConverter.GetBytes(value.event_value)
                                O2 = BitConverter.ToUInt16(bytes, 0)
                                He = BitConverter.ToUInt16(bytes, 2)
                            Case parser_sample_event_t.SAMPLE_EVENT_BOOKMARK 'Bookmark
                                ' The bookmark takes the most recent time sample, so at least one
                                ' time sample must precede it.
                                TempDive.BookmarkList.Add(New Logbook.Bookmark("Bookmark", Logbook.Bookmark.eBookmarkType.Bookmark, TimeValues(TimeValues.Count - 1)))
                            Case parser_sample_event_t.SAMPLE_EVENT_HEADING 'Bearing
                                Bearing = value.event_value
                        End Select
                    Case dc_sample_type_t.DC_SAMPLE_GASMIX
                        'Tank ID
                        If ProfileB.TankIDsDict.ContainsKey(value.gasmix) = True Then
                            TankID = ProfileB.TankIDsDict(value.gasmix)
                        Else
                            ' When the current TankID is not in ProfileB.TankIDs, the most
                            ' recently added mapping is dropped first and its number reused: mixes
                            ' 0 and 2 get IDs 0 and 1; if ID 1 is absent when mix 1 arrives, mix 2
                            ' is removed and mix 1 gets ID 1.
                            If ProfileB.TankIDsDict.Count > 0 AndAlso ProfileB.TankIDs.Contains(TankID) = False Then ProfileB.TankIDsDict.Remove(ProfileB.TankIDsDict.Last.Key)
                            TankID = ProfileB.TankIDsDict.Count
                            ProfileB.TankIDsDict.Add(value.gasmix, TankID)
                        End If
                    Case dc_sample_type_t.DC_SAMPLE_TEMPERATURE
                        ' Only readings above zero are kept; others leave the previous temperature
                        ' in the following rows.
                        If value.temperature > 0 Then TempValue = value.temperature
                    Case dc_sample_type_t.DC_SAMPLE_PRESSURE
                        'Pressure
                        If value.pressure_value > 0 Then
                            ' Tank index 1 and 2 fill the second and third pressure columns; index
                            ' 0 and any other fill the first. Pressures of zero or less are
                            ' ignored.
                            Select Case value.pressure_tank
                                Case 1
                                    PresValue2 = value.pressure_value
                                Case 2
                                    PresValue3 = value.pressure_value
                                Case Else
                                    PresValue1 = value.pressure_value
                            End Select
                        End If
                    Case dc_sample_type_t.DC_SAMPLE_RBT
                        'RBT
                        RBTValue = value.rbt
                    Case dc_sample_type_t.DC_SAMPLE_HEARTBEAT
                        'Heartbeat
                        Heartbeat = value.heartbeat
                    Case dc_sample_type_t.DC_SAMPLE_BEARING
                        'Bearing
                        Bearing = value.bearing

                    Case dc_sample_type_t.DC_SAMPLE_SETPOINT
                        'Setpoint
                        Setpoint = value.setpoint

                    ' CNS arrives as a fraction and is stored as percent: 0.15 becomes 15.
                    Case dc_sample_type_t.DC_SAMPLE_CNS
                        'CNS
                        CNS = value.cns * 100

                    Case dc_sample_type_t.DC_SAMPLE_PPO2
                        'PPO2
                        PPO2 = value.ppo2.value

                    ' Times arrive in seconds and are stored in minutes: 180 s gives 3. A deco or
                    ' deep stop sets stop time and depth and marks the dive as deco; NDL stores
                    ' the no-stop time and clears the stop time. Other deco types leave all values
                    ' unchanged.
                    Case dc_sample_type_t.DC_SAMPLE_DECO
                        Select Case value.deco.type
                            Case dc_sample_deco_t.decotype.DC_DECO_DECOSTOP, dc_sample_deco_t.decotype.DC_DECO_DEEPSTOP
                                DecoTime = 0
                                StopTime = value.deco.time / 60
                                StopDepth = value.deco.depth
                                WarningFlags = "10000"
                                ProfileB.DecoDive = True
                            Case dc_sample_deco_t.decotype.DC_DECO_NDL
                                DecoTime = value.deco.time / 60
                                StopTime = 0
                                StopDepth = value.deco.depth
                        End Select
                End Select
            End Sub

            ''' <summary>
            ''' O2 starts at 21 and flags at 00000; everything else starts at zero or empty.
            ''' </summary>
            Private Sub ClearValues()
                TimeValues.Clear()
                DepthValue = 0
                TempValue = 0
                PresValue1 = 0
                PresValue2 = 0
                PresValue3 = 0
                TankID = 0
                TankIDList.Clear()
                RBTValue = 0
                O2 = 21
                He = 0
                WarningFlags = "00000"
                Heartbeat = 0
                Bearing = 0
                Setpoint = 0
                CNS = 0
                PPO2 = 0
                DecoTime = 0
                StopTime = 0
                StopDepth = 0
                Rebreather = False
            End Sub

            ''' <summary>
            ''' Creates a separate library context, independent of the one DcDownloadAsync uses.
            ''' </summary>
            Public Shared Function GetNewContext() As IntPtr
                Dim Context As IntPtr

                dc_context_new(Context)

                Return Context
            End Function
        End Class


#Region "Parser"
        ''' <summary>
        ''' Turns each buffered dive in DataList into a Logbook.Dive in m_DiveList. The bytes are
        ''' pinned and parsed on the open device; the profile is built before header fields are
        ''' read, so the profile's tank IDs are known when header tanks are matched. Empty header
        ''' values are then filled from profile statistics.
        ''' </summary>
        Private Sub ParseData()
            Dim Dive As Logbook.Dive
            Dim divetime As DateTime
            Dim Profile As Logbook.ProfileBuilder
            Dim handle As Runtime.InteropServices.GCHandle
            Dim ptr As IntPtr
            ' One Parser is reused; its native handle is replaced for each dive.
            Dim Parser As New Parser()
            Dim NumGases As Integer
            Dim Tank As Logbook.Tank
            Dim TankPres As Logbook.Tank
            Dim TankCount As Integer
            Dim Pressure As Double
            Dim size As UInteger

            For Each dat As DeviceData In DataList

                ' Pinned so the address given to the parser stays valid; the pin is freed only
                ' after CloseParser.
                handle = Runtime.InteropServices.GCHandle.Alloc(dat.Data, Runtime.InteropServices.GCHandleType.Pinned)
                ptr = handle.AddrOfPinnedObject()
                size = dat.Data.Length
                Parser.CreateParser(m_Device, ptr, size)

                'Create Dive object
                If Parser.GetDateTime(divetime) = False Then divetime = DateTime.Now
                Dive = New Logbook.Dive()

                'Get MaxDepth
                Parser.GetHeaderValue(dc_field_type_t.DC_FIELD_MAXDEPTH)

                'Get Profile
                Profile = Parser.GetProfile(Dive)

                Dive.Depth = Parser.GetHeaderValue(dc_field_type_t.DC_FIELD_MAXDEPTH)
                ' Dive time arrives in seconds and is stored in minutes: 2700 gives 45.
                Dive.Divetime = Parser.GetHeaderValue(dc_field_type_t.DC_FIELD_DIVETIME) / 60
                Dive.Water = CInt(Parser.GetHeaderValue(dc_field_type_t.DC_FIELD_SALINITY))
                Dive.SupplyType = CInt(Parser.GetHeaderValue(dc_field_type_t.DC_FIELD_DIVEMODE))
                Dive.Watertemp = Parser.GetHeaderValue(dc_field_type_t.DC_FIELD_TEMPERATURE_MINIMUM)
                Dive.Airtemp = Parser.GetHeaderValue(dc_field_type_t.DC_FIELD_TEMPERATURE_SURFACE)
                ' Atmospheric pressure in bar times 1000 gives millibar for the conversion to
                ' metres; a result of zero or less leaves Altitude unset.
                Pressure = Calculations.Units.mBarToMeter(Parser.GetHeaderValue(dc_field_type_t.DC_FIELD_ATMOSPHERIC) * 1000)
                If Pressure > 0 Then
                    If Common.UnitFeet = True Then
                        Dive.Altitude = Math.Round(Calculations.Units.ToFeet(Pressure)) & " ft"
                    Else
                        Dive.Altitude = Math.Round(Pressure) & " m"
                    End If
                End If

                ' Header gas mixes are read only while the dive has no gases yet.
                If Dive.TankList.Count = 0 AndAlso Dive.O2 Is Nothing Then
                    'GasMix
                    NumGases = Parser.GetHeaderValue(dc_field_type_t.DC_FIELD_GASMIX_COUNT)
                    If NumGases > 0 Then
                        For j = 0 To NumGases - 1
                            ' A mix is imported when the profile used its tank ID, when the
                            ' profile had no gas mix samples at all, or when ImportAllTanks is
                            ' set.
                            If (Profile.TankIDsDict.ContainsKey(j) AndAlso Profile.TankIDs.Contains(Profile.TankIDsDict(j))) OrElse Profile.TankIDsDict.Count = 0 OrElse ImportAllTanks = True Then
                                ' A tank with ID 0 becomes the dive's own gas; any other is
                                ' appended to TankList.
                                Tank = Parser.GetHeaderValue(dc_field_type_t.DC_FIELD_GASMIX, j)

                                'Add gases
                                If Tank.ID = 0 Then
                                    'Add to dive gases
                                    Dive.O2 = Tank.O2
                                    Dive.He = Tank.He
                                Else
                                    'Add to tank list
                                    Dive.TankList.Add(Tank)
                                End If
                            End If
                        Next
                    End If
                End If

                'Tank Pressure
                TankCount = Parser.GetHeaderValue(dc_field_type_t.DC_FIELD_TANK_COUNT)
                If TankCount > 0 Then
                    For j = 0 To TankCount - 1
                        TankPres = Parser.GetHeaderValue(dc_field_type_t.DC_FIELD_TANK, j)
                        If TankPres IsNot Nothing Then
                            ' Pressures attach by ID: 0 or below go to the dive itself, 1 to
                            ' TankList.Count fill TankList(ID - 1), and a higher ID appends a tank
                            ' numbered Count + 1. With two tanks listed, ID 1 fills TankList(0)
                            ' and ID 4 adds tank 3.
                            If TankPres.ID <= 0 Then
                                Dive.PresS = TankPres.PresS
                                Dive.PresE = TankPres.PresE
                                Dive.PresW = TankPres.PresW
                                Dive.Tanksize = TankPres.Tanksize
                            ElseIf TankPres.ID <= Dive.TankList.Count Then
                                Dive.TankList(TankPres.ID - 1).PresS = TankPres.PresS
                                Dive.TankList(TankPres.ID - 1).PresE = TankPres.PresE
                                Dive.TankList(TankPres.ID - 1).PresW = TankPres.PresW
                                Dive.TankList(TankPres.ID - 1).Tanksize = TankPres.Tanksize
                            Else
                                Tank = New Logbook.Tank()
                                Tank.ID = Dive.TankList.Count + 1
                                Tank.PresS = TankPres.PresS
                                Tank.PresE = TankPres.PresE
                                Tank.PresW = TankPres.PresW
                                Tank.Tanksize = TankPres.Tanksize
                                Dive.TankList.Add(Tank)
                            End If
                        End If
                    Next
                End If

                'Add fingerprint
                Dive.Tag = dat.Fingerprint

                'Dive date
                Dive.Computer = Me.DevDevice.DeviceName
                ' Date and entry time both take the parsed time, or the current time when the date
                ' could not be read.
                Dive.Divedate = divetime
                Dive.Entrytime = divetime
                ' A zero water or air temperature from the header is replaced by the profile's
                ' lowest or highest temperature when that is above zero.
                If Dive.Watertemp IsNot Nothing AndAlso Dive.Watertemp = 0 OrElse Dive.Watertemp Is Nothing Then
                    If Profile.MinTemp(True) > 0 AndAlso Dive.Watertemp IsNot Nothing Then Dive.Watertemp = Profile.MinTemp(True)
                End If
                If Dive.Airtemp IsNot Nothing AndAlso Dive.Airtemp = 0 OrElse Dive.Airtemp Is Nothing Then
                    If Profile.MaxTemp(True) > 0 AndAlso Dive.Airtemp IsNot Nothing Then Dive.Airtemp = Profile.MaxTemp(True)
                End If
                If Dive.CNS = "" AndAlso Profile.MaxCNS > 0 Then Dive.CNS = Profile.MaxCNS

                'Set start pressure
                If Dive.PresS IsNot Nothing AndAlso Dive.PresS = 0 OrElse Dive.PresS Is Nothing Then
                    ' A missing or zero start pressure takes the profile's highest first-tank
                    ' pressure; the end pressure below likewise takes its lowest.
                    If Profile.MaxPress1(True) > 0 Then Dive.PresS = Profile.MaxPress1(True)
                End If

                'Set end pressure
                If Dive.PresE IsNot Nothing AndAlso Dive.PresE = 0 OrElse Dive.PresE Is Nothing Then
                    If Profile.MinPress1(True) > 0 Then Dive.PresE = Profile.MinPress1(True)
                End If

                'Set start pressure 2
                If Dive.TankList.Count > 0 AndAlso (Dive.TankList(0).PresS Is Nothing OrElse Dive.TankList(0).PresS = 0) Then
                    ' The profile's second pressure column fills the first entry of TankList.
                    If Profile.MaxPress2(True) > 0 Then Dive.TankList(0).PresS = Profile.MaxPress2(True)
                End If


                'Set end pressure 2
                If Dive.TankList.Count > 0 AndAlso (Dive.TankList(0).PresE Is Nothing OrElse Dive.TankList(0).PresE = 0) Then
                    If Profile.MinPress2(True) > 0 Then Dive.TankList(0).PresE = Profile.MinPress2(True)
                End If


                'Enable deco view if necessary
                Dive.Deco = Profile.DecoDive

                'Set interval
                Dive.ProfileInt = Profile.Interval
                If Me.DevDevice.DeviceDesc.Type = Downloader.dc_family_t.DC_FAMILY_SUUNTO_EONSTEEL Then
                    ' One family gets a fixed interval of 10 instead of the measured one.
                    Dive.ProfileInt = 10
                End If

                'Set profiles
                Dive.Profile = Profile(1)
                ' The first series is always stored; the others only when they hold data.
                If Profile.IsEmptyProfile(2) = False Then
                    Dive.Profile2 = Profile(2)
                End If
                If Profile.IsEmptyProfile(3) = False Then
                    Dive.Profile3 = Profile(3)
                End If
                If Profile.IsEmptyProfile(4) = False Then
                    Dive.Profile4 = Profile(4)
                End If
                If Profile.IsEmptyProfile(5) = False Then
                    Dive.Profile5 = Profile(5)
                End If

                'Add to list
                m_DiveList.Insert(0, Dive)
                ' Each dive was inserted at the front, reversing the callback order. The parser is
                ' closed before the pin is freed, because it reads from the pinned address.
                Parser.CloseParser()
                handle.Free()
                GC.KeepAlive(dat)

            Next

            GC.KeepAlive(Me.DevDevice)

            'Set dive number
            For i = 0 To m_DiveList.Count - 1
                ' Numbers follow list position, starting at 1.
                m_DiveList(i).Number = i + 1
            Next
        End Sub
#End Region

        'Callback functions
#Region "CallBack Functions"
        ''' <summary>
        ''' Called by the library for each dive during dc_device_foreach. Returning 1 continues the
        ''' enumeration; returning 0 stops it, and that dive is not buffered. The arrays are managed
        ''' arrays built by the marshaller from size and fsize, so they can be kept after the call.
        ''' </summary>
        Private Function DiveCallback(ByVal data As Byte(), ByVal size As UInteger,
                                      ByVal fingerprint As Byte(), ByVal fsize As UInteger,
                                      ByVal userdata As IntPtr) As Integer
            Dim Status As Integer = 1
            Dim divetime As DateTime
            Dim parser As Parser
            Dim handle As Runtime.InteropServices.GCHandle
            Dim ptr As IntPtr
            Dim size_parser As UInteger

            'Check if dive is too old
            If Me.OnlyNewDives = True AndAlso Me.FPAvailable = False Then
                parser = New Parser()
                handle = Runtime.InteropServices.GCHandle.Alloc(data, Runtime.InteropServices.GCHandleType.Pinned)
                ptr = handle.AddrOfPinnedObject()
                size_parser = data.Length
                parser.CreateParser(m_Device, ptr, size_parser)
                ' A DateDiff in minutes of 0 or less, as for a dive at exactly LastDiveDate or
                ' five minutes before it, stops the enumeration; a dive whose date cannot be read
                ' is kept.
                If parser.GetDateTime(divetime) = True Then
                    'Add only new dives to database
                    If DateDiff(DateInterval.Minute, Me.LastDiveDate, divetime) <= 0 Then Status = 0
                End If
                parser.CloseParser()
                handle.Free()
            End If

            'Add to list
            If Status = 1 Then DataList.Add(New DeviceData(data, fingerprint))

            Return Status
        End Function

        ''' <summary>
        ''' Handles the events registered in DcDownloadAsync; data points to a different structure
        ''' per event type and is read with Marshal.PtrToStructure accordingly. Every call reports
        ''' progress, with 0 for events other than PROGRESS.
        ''' </summary>
        Private Sub EventCallback(ByRef device As IntPtr, ByVal [event] As dc_event_type_t, ByVal data As IntPtr, ByVal userdata As IntPtr)
            Dim progress As dc_event_progress_t
            Dim Percentage As Integer

            Select Case [event]
                Case dc_event_type_t.DC_EVENT_PROGRESS
                    progress = Marshal.PtrToStructure(data, GetType(dc_event_progress_t))
                    ' Current over Maximum times 100: 512 of 2048 gives 25.
                    Percentage = CType((CType(progress.Current, Double) / CType(progress.Maximum, Double)) * 100, Integer)
                Case dc_event_type_t.DC_EVENT_DEVINFO
                    ' DEVINFO brings the serial number that keys stored fingerprints, so the
                    ' lookup and dc_device_set_fingerprint can only happen once the device has
                    ' identified itself.
                    DevInfo = Marshal.PtrToStructure(data, GetType(dc_event_devinfo_t))


                    'Set fingerprint
                    If Me.OnlyNewDives = True Then
                        Dim Fingerprint As Byte() = GetFingerprint()
                        If Fingerprint IsNot Nothing Then
                            Me.FPAvailable = True
                            SetFingerprint(Fingerprint)
                            WriteErrorLog("INFO: Set Fingerprint: " & BitConverter.ToString(Fingerprint).Replace("-", ""))
                        Else
                            Me.FPAvailable = False
                        End If
                    End If

                Case dc_event_type_t.DC_EVENT_CLOCK
                    DevClock = Marshal.PtrToStructure(data, GetType(dc_event_clock_t))
            End Select

            ' Reported as DeviceForEach in dump mode as well.
            BWorker.ReportProgress(Percentage, StatusMessage.DeviceForEach)
        End Sub

        ''' <summary>
        ''' INFO and DEBUG lines show level and text; other levels add file, line and function in
        ''' brackets. The level name loses its DC_LOGLEVEL_ prefix, so DC_LOGLEVEL_ERROR is written
        ''' as ERROR.
        ''' </summary>
        Private Sub LogCallback(ByVal context As IntPtr, ByVal loglevel As dc_loglevel_t, ByVal file As String, ByVal line As UInteger, ByVal [function] As String, ByVal message As String, ByVal userdata As IntPtr)
            Dim msg As String
            If loglevel = dc_loglevel_t.DC_LOGLEVEL_INFO OrElse loglevel = dc_loglevel_t.DC_LOGLEVEL_DEBUG Then
                msg = String.Format("{0}: {1}", loglevel.ToString.Replace("DC_LOGLEVEL_", ""), message)
            Else
                msg = String.Format("{0}: {1} [in {2}:{3} ({4})]", loglevel.ToString.Replace("DC_LOGLEVEL_", ""), message, file, line, [function])
            End If
            WriteErrorLog(msg)
        End Sub

#End Region

        'Async download
#Region "Async Download"
        ''' <summary>
        ''' Runs on a thread-pool thread; the returned status becomes e.Result for
        ''' RunWorkerCompleted.
        ''' </summary>
        Private Sub BWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles BWorker.DoWork
            Dim Status As dc_status_t
            Dim Desc As Descriptor = CType(e.Argument, Descriptor)

            Status = DcDownloadAsync(Desc)
            e.Result = Status
        End Sub

        ''' <summary>
        ''' UserState carries the StatusMessage passed to ReportProgress and is cast back through
        ''' Integer.
        ''' </summary>
        Private Sub BWorker_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) Handles BWorker.ProgressChanged
            Dim msg As StatusMessage = CType(CType(e.UserState, Integer), StatusMessage)
            RaiseEvent StatusUpdate(e.ProgressPercentage, msg, False)
        End Sub

        ''' <summary>
        ''' On failure DownloadError is raised first; DownloadComplete follows in every case, so a
        ''' handler of DownloadComplete alone must check the status.
        ''' </summary>
        Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
            Dim ErrNr As dc_status_t = CType(CType(e.Result, Integer), dc_status_t)
            If ErrNr <> dc_status_t.DC_STATUS_SUCCESS Then
                WriteErrorLog("ERROR: " & ErrNr.ToString)
                RaiseEvent DownloadError(ErrNr)
            Else
                WriteErrorLog("INFO: " & ErrNr.ToString)
            End If

            RaiseEvent DownloadComplete(ErrNr)
        End Sub

#End Region


        ''' <summary>
        ''' One selectable dive computer: manufacturer and display name over a library descriptor
        ''' that several entries may share. Equality uses manufacturer and name; ordering uses name
        ''' only.
        ''' </summary>
        Public Class Device
            Implements IComparable
            Implements IEquatable(Of Device)


            Public Sub New(ByVal pManufacturer As String, ByVal pDeviceDesc As Descriptor, ByVal pDeviceName As String)
                Me.DeviceName = pDeviceName
                Me.DeviceDesc = pDeviceDesc
                Me.Manufacturer = pManufacturer
                Me.PortRequired = True
                Me.Bluetooth = False
                Me.USBOTG = False
            End Sub

            Public Sub New(ByVal pManufacturer As String, ByVal pDeviceDesc As Descriptor, ByVal pDeviceName As String, ByVal pPortRequired As Boolean)
                Me.DeviceName = pDeviceName
                Me.DeviceDesc = pDeviceDesc
                Me.Manufacturer = pManufacturer
                Me.PortRequired = pPortRequired
                Me.Bluetooth = False
                Me.USBOTG = False
            End Sub

            Public Sub New(ByVal pManufacturer As String, ByVal pDeviceDesc As Descriptor, ByVal pDeviceName As String, ByVal pPortRequired As Boolean, ByVal pBluetooth As Boolean, ByVal pUSBOTG As Boolean)
                Me.DeviceName = pDeviceName
                Me.DeviceDesc = pDeviceDesc
                Me.Manufacturer = pManufacturer
                Me.PortRequired = pPortRequired
                Me.Bluetooth = pBluetooth
                Me.USBOTG = pUSBOTG
            End Sub

            Public Overrides Function ToString() As String
                Return DeviceName
            End Function

            'Properties
            Public Property Manufacturer() As String
            Public Property DeviceDesc() As Descriptor
            Public Property DeviceName() As String
            Public Property PortRequired() As Boolean
            Public Property Bluetooth() As Boolean
            Public Property USBOTG() As Boolean

            ''' <summary>
            ''' Built from the descriptor's transport mask on every read, plus USB OTG when flagged;
            ''' Nothing for entries without a descriptor.
            ''' </summary>
            Public ReadOnly Property Transports() As List(Of Transport)
                Get
                    If DeviceDesc IsNot Nothing Then
                        Dim TransportList As List(Of Transport)
                        TransportList = Transport.GetDeviceTransportList(DeviceDesc.AvailableTransports)
                        If Me.USBOTG = True Then TransportList.Add(New Transport("USB OTG", dc_transport_t.DC_TRANSPORT_USBOTG))
                        Return TransportList
                    Else
                        Return Nothing
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Throws for anything that is not a Device, so a sorted list must hold only Devices.
            ''' </summary>
            Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
                If TypeOf obj Is Device Then
                    Dim s As Device = CType(obj, Device)
                    Return Me.DeviceName.CompareTo(s.DeviceName)
                End If
                Throw New ArgumentException("Object is not a Device")
            End Function


            ''' <summary>
            ''' Used by List.Contains in the Downloader constructor to keep duplicates out.
            ''' </summary>
            Public Overloads Function Equals(other As Device) As Boolean Implements IEquatable(Of Device).Equals
                If Me.Manufacturer = other.Manufacturer AndAlso Me.DeviceName = other.DeviceName Then
                    Return True
                Else
                    Return False
                End If
            End Function
        End Class

        ''' <summary>
        ''' Bit values match the library's transport mask; USBOTG at -1 is local and never part of
        ''' that mask, and NONE, following it without a value, becomes 0.
        ''' </summary>
        Public Enum dc_transport_t
            DC_TRANSPORT_USBOTG = (-1)
            DC_TRANSPORT_NONE
            DC_TRANSPORT_SERIAL = (1 << 0)
            DC_TRANSPORT_USB = (1 << 1)
            DC_TRANSPORT_USBHID = (1 << 2)
            DC_TRANSPORT_IRDA = (1 << 3)
            DC_TRANSPORT_BLUETOOTH = (1 << 4)
            DC_TRANSPORT_BLE = (1 << 5)
        End Enum

        ''' <summary>
        ''' A transport choice shown to the user: display name plus library flag. For serial ports
        ''' the name can be a port such as COM3, which Parse keeps.
        ''' </summary>
        Public Class Transport
            Implements IComparable
            Implements IEquatable(Of Transport)

            Public Property Name() As String
            Public Property Transport() As dc_transport_t

            Public Sub New()
                Me.Name = ""
                Me.Transport = dc_transport_t.DC_TRANSPORT_NONE
            End Sub

            Public Sub New(ByVal t As dc_transport_t)
                Me.Name = ToString(t)
                Me.Transport = t
            End Sub

            Public Sub New(ByVal TransportName As String, ByVal t As dc_transport_t)
                Me.Name = TransportName
                Me.Transport = t
            End Sub

            Public Overloads Overrides Function ToString() As String
                Return Name
            End Function

            ''' <summary>
            ''' Maps one flag to its display name; a combined mask or USBOTG gives Unknown.
            ''' </summary>
            Public Overloads Shared Function ToString(ByVal t As dc_transport_t) As String
                Select Case t
                    Case dc_transport_t.DC_TRANSPORT_NONE
                        Return "None"
                    Case dc_transport_t.DC_TRANSPORT_SERIAL
                        Return "Serial"
                    Case dc_transport_t.DC_TRANSPORT_USB
                        Return "USB"
                    Case dc_transport_t.DC_TRANSPORT_USBHID
                        Return "USB HID"
                    Case dc_transport_t.DC_TRANSPORT_IRDA
                        Return "IRDA"
                    Case dc_transport_t.DC_TRANSPORT_BLUETOOTH
                        Return "Bluetooth"
                    Case dc_transport_t.DC_TRANSPORT_BLE
                        Return "BLE"
                    Case Else
                        Return "Unknown"
                End Select
            End Function

            ''' <summary>
            ''' Orders by flag value, so USB OTG at -1 sorts first, then serial, USB, USB HID, IrDA,
            ''' Bluetooth and BLE.
            ''' </summary>
            Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
                If TypeOf obj Is Transport Then
                    Dim s As Transport = CType(obj, Transport)
                    Return Me.Transport.CompareTo(s.Transport)
                End If
                Throw New ArgumentException("Object is not a DeviceTransport")
            End Function

            ''' <summary>
            ''' Expands a mask into one Transport per set bit in fixed order; a mask with serial and
            ''' BLE gives Serial then BLE.
            ''' </summary>
            Public Shared Function GetDeviceTransportList(ByVal TransP As dc_transport_t) As List(Of Transport)
                Dim List As New List(Of Transport)

                If TransP.HasFlag(dc_transport_t.DC_TRANSPORT_SERIAL) = True Then
                    List.Add(New Transport(dc_transport_t.DC_TRANSPORT_SERIAL))
                End If
                If TransP.HasFlag(dc_transport_t.DC_TRANSPORT_USB) = True Then
                    List.Add(New Transport(dc_transport_t.DC_TRANSPORT_USB))
                End If
                If TransP.HasFlag(dc_transport_t.DC_TRANSPORT_USBHID) = True Then
                    List.Add(New Transport(dc_transport_t.DC_TRANSPORT_USBHID))
                End If
                If TransP.HasFlag(dc_transport_t.DC_TRANSPORT_IRDA) Then
                    List.Add(New Transport(dc_transport_t.DC_TRANSPORT_IRDA))
                End If
                If TransP.HasFlag(dc_transport_t.DC_TRANSPORT_BLUETOOTH) Then
                    List.Add(New Transport(dc_transport_t.DC_TRANSPORT_BLUETOOTH))
                End If
                If TransP.HasFlag(dc_transport_t.DC_TRANSPORT_BLE) Then
                    List.Add(New Transport(dc_transport_t.DC_TRANSPORT_BLE))
                End If

                Return List
            End Function

            ''' <summary>
            ''' Flag and name must both match, so two COM ports with the serial flag are different
            ''' transports.
            ''' </summary>
            Public Overloads Function Equals(other As Transport) As Boolean Implements IEquatable(Of Transport).Equals
                If Me.Transport = other.Transport AndAlso Me.Name = other.Name Then
                    Return True
                Else
                    Return False
                End If
            End Function

            ''' <summary>
            ''' Inverse of the display names plus USB OTG; a name starting with COM becomes serial
            ''' with the port as its name, and Nothing or any other text becomes NONE.
            ''' </summary>
            Public Shared Function Parse(ByVal Name As String) As Transport
                Select Case Name
                    Case "Serial"
                        Return New Transport(Name, dc_transport_t.DC_TRANSPORT_SERIAL)
                    Case "USB"
                        Return New Transport(Name, dc_transport_t.DC_TRANSPORT_USB)
                    Case "USB HID"
                        Return New Transport(Name, dc_transport_t.DC_TRANSPORT_USBHID)
                    Case "IRDA"
                        Return New Transport(Name, dc_transport_t.DC_TRANSPORT_IRDA)
                    Case "Bluetooth"
                        Return New Transport(Name, dc_transport_t.DC_TRANSPORT_BLUETOOTH)
                    Case "BLE"
                        Return New Transport(Name, dc_transport_t.DC_TRANSPORT_BLE)
                    Case "USB OTG"
                        Return New Transport(Name, dc_transport_t.DC_TRANSPORT_USBOTG)
                    Case Else
                        If Name Is Nothing Then
                            Return New Transport(Name, dc_transport_t.DC_TRANSPORT_NONE)
                        ElseIf Name.StartsWith("COM") = True Then
                            Return New Transport(Name, dc_transport_t.DC_TRANSPORT_SERIAL)
                        Else
                            Return New Transport(Name, dc_transport_t.DC_TRANSPORT_NONE)
                        End If
                End Select
            End Function
        End Class

        ''' <summary>
        ''' Wraps a native descriptor pointer; each property calls the library again, so the pointer
        ''' must stay valid. SelectedTransport is its only own state, set by Download.
        ''' </summary>
        Public Class Descriptor
            Private m_Descriptor As IntPtr


            Public Sub New(ByVal pDescriptor As IntPtr)
                Me.m_Descriptor = pDescriptor
            End Sub

            Public ReadOnly Property Type() As dc_family_t
                Get
                    Return dc_descriptor_get_type(m_Descriptor)
                End Get
            End Property

            Public ReadOnly Property Model() As UInteger
                Get
                    Return dc_descriptor_get_model(m_Descriptor)
                End Get
            End Property

            Public ReadOnly Property Vendor() As String
                Get
                    ' Vendor and product are native ANSI strings copied on every read.
                    Return Marshal.PtrToStringAnsi(dc_descriptor_get_vendor(m_Descriptor))
                End Get
            End Property

            Public ReadOnly Property Product() As String
                Get
                    Return Marshal.PtrToStringAnsi(dc_descriptor_get_product(m_Descriptor))
                End Get
            End Property

            Public ReadOnly Property AvailableTransports() As dc_transport_t
                Get
                    Return CType(dc_descriptor_get_transports(m_Descriptor), dc_transport_t)
                End Get
            End Property

            Public ReadOnly Property Descriptor() As IntPtr
                Get
                    Return m_Descriptor
                End Get
            End Property

            Public Property SelectedTransport() As dc_transport_t = dc_transport_t.DC_TRANSPORT_NONE

            Public Function ToTransportString() As String
                Return Transport.ToString(SelectedTransport)
            End Function

            ''' <summary>
            ''' Linear search for an exact vendor and product match; the iterator is freed on both
            ''' exits, and Zero is returned when nothing matches.
            ''' </summary>
            Public Shared Function GetDescriptor(ByVal Manufacturer As String, ByVal DeviceName As String) As IntPtr
                Dim rc As dc_status_t = dc_status_t.DC_STATUS_SUCCESS
                Dim Iterator As IntPtr = IntPtr.Zero
                Dim Desc As IntPtr = IntPtr.Zero
                Dim Computer As Descriptor

                dc_descriptor_iterator(Iterator)
                rc = dc_iterator_next(Iterator, Desc)
                While rc = dc_status_t.DC_STATUS_SUCCESS
                    Computer = New Descriptor(Desc)
                    If Computer.Vendor = Manufacturer AndAlso Computer.Product = DeviceName Then
                        dc_iterator_free(Iterator)
                        Return Computer.Descriptor
                    End If
                    rc = dc_iterator_next(Iterator, Desc)
                End While
                dc_iterator_free(Iterator)
                Return IntPtr.Zero
            End Function
        End Class


        'Bluetooth LE callbacks
        Private Async Function FindBLEDevices(ByVal Desc As Descriptor, Optional ByVal DeviceID As String = "") As Task(Of dc_status_t)
            ' Connects over BLE, then starts the worker. Without a DeviceID BluetoothLE connects
            ' to a device it finds; with one it waits 500 ms and connects to that ID. An exception
            ' or missing BLE support gives NOACCESS; any non-success raises DownloadError and
            ' DownloadComplete, as the worker's completion would.
            Dim Status As dc_status_t

            If Desc.SelectedTransport = dc_transport_t.DC_TRANSPORT_BLE AndAlso BluetoothLE.IsSupported() = True Then

                ' IsIndeterminate is True because the search reports no progress.
                RaiseEvent StatusUpdate(0, StatusMessage.DeviceSearch, True)

                Try
                    If DeviceID = "" Then
                        'Connect unknown device
                        Status = CType(Await Me.ConnectBLE.Connect(True), dc_status_t)
                    Else
                        'Connect known device (e.g. when paired)
                        Await Task.Delay(500)
                        ' The result is cast to dc_status_t, so BluetoothLE's success value must
                        ' be 0.
                        Status = CType(Await Me.ConnectBLE.Connect(DeviceID), dc_status_t)
                    End If
                Catch ex As Exception
                    WriteErrorLog("ERROR: " & ex.Message)
                    Status = dc_status_t.DC_STATUS_NOACCESS
                End Try
            Else
                Status = dc_status_t.DC_STATUS_NOACCESS
            End If

            If Status = dc_status_t.DC_STATUS_SUCCESS Then
                'Call as asynchronous worker
                If BWorker.IsBusy = False Then
                    BWorker.RunWorkerAsync(Desc)
                End If
            Else
                ' Resets both native handles before the failure is reported.
                CloseDevice()
                WriteErrorLog("ERROR: " & Status.ToString)
                RaiseEvent DownloadError(Status)
                RaiseEvent DownloadComplete(Status)
            End If

            Return Status
        End Function

        ''' <summary>
        ''' Starts a scan whose results arrive through BLEDeviceReceived; ConnectBLE is created for
        ''' the chosen computer's vendor and product when none exists. Errors are shown in a message
        ''' box with a localized title.
        ''' </summary>
        Public Sub BLEStartDiscover(ByVal Computer As Device, ByVal WithFilter As Boolean)
            If BluetoothLE.IsSupported() = True Then
                Try
                    If Me.ConnectBLE Is Nothing Then Me.ConnectBLE = New BluetoothLE(Computer.DeviceDesc.Vendor, Computer.DeviceDesc.Product)
                    ConnectBLE.StartDiscover(WithFilter)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, Common.lngDLL.LoadText(20102),
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Creates ConnectBLE when needed, as BLEStartDiscover does, before stopping the scan.
        ''' </summary>
        Public Sub BLEStopDiscover(ByVal Computer As Device)
            If BluetoothLE.IsSupported() = True Then
                If ConnectBLE Is Nothing Then ConnectBLE = New BluetoothLE(Computer.DeviceDesc.Vendor, Computer.DeviceDesc.Product)
                ConnectBLE.StopDiscover()
            End If
        End Sub

        ''' <summary>
        ''' Lists paired devices; results arrive through BLEDeviceReceived like scan results.
        ''' </summary>
        Public Sub BLEFindPaired(ByVal Computer As Device, ByVal WithFilter As Boolean)
            If BluetoothLE.IsSupported() = True Then
                If ConnectBLE Is Nothing Then ConnectBLE = New BluetoothLE(Computer.DeviceDesc.Vendor, Computer.DeviceDesc.Product)
                ConnectBLE.FindPaired(WithFilter)
            End If
        End Sub

        'Bluetooth LE handlers
        Private Sub ConnectBLE_DataReceived(ByVal Data() As Byte) Handles ConnectBLE.DataReceived
            ' Each non-empty notification becomes its own chunk; BLE_Read consumes chunks in
            ' arrival order.
            SyncLock BufferList
                If Data.Length > 0 Then BufferList.Add(Data)
            End SyncLock
        End Sub

        Private Sub ConnectBLE_DeviceReceived(ByVal Name As String, ByVal DeviceID As String, ByVal IsPaired As Boolean) Handles ConnectBLE.DeviceReceived
            RaiseEvent BLEDeviceReceived(Name, DeviceID, IsPaired)
        End Sub

        ''' <summary>
        ''' BluetoothLE status and error texts go to the log only.
        ''' </summary>
        Private Sub ConnectBLE_StatusChanged(ByVal Message As String) Handles ConnectBLE.StatusChanged
            WriteErrorLog(Message)
        End Sub

        Private Sub ConnectBLE_ErrorReceived(ByVal Message As String) Handles ConnectBLE.ErrorReceived
            WriteErrorLog(Message)
        End Sub


        'Custom io callbacks
#Region "Custom callbacks"
        ''' <summary>
        ''' True while an unread chunk remains after BufferPos.
        ''' </summary>
        Private Function IsNotEmpty() As Boolean
            Dim EOF As Boolean
            SyncLock BufferList
                If BufferList.Count > BufferPos Then
                    EOF = True
                Else
                    EOF = False
                End If
            End SyncLock
            Return EOF
        End Function

        ''' <summary>
        ''' Only stores the value; BLE_Read and BLE_Write apply it while waiting.
        ''' </summary>
        Private Function BLE_SetTimeout(userdata As IntPtr, timeout As Integer) As dc_status_t
            m_Timeout = timeout
            Return dc_status_t.DC_STATUS_SUCCESS
        End Function


        ''' <summary>
        ''' Counts unread chunks, not bytes: 5 chunks with BufferPos 3 give 2.
        ''' </summary>
        Private Function BLE_GetReceived(ByVal [userdata] As IntPtr, ByRef value As Integer) As dc_status_t
            value = BufferList.Count - BufferPos
            Return dc_status_t.DC_STATUS_SUCCESS
        End Function

        ''' <summary>
        ''' Timeout 0 checks once; a positive timeout restarts BLETimer and checks every 10 ms until
        ''' data arrives or the time passes, so 1000 ms means at most about 100 checks.
        ''' </summary>
        Private Function BLE_Poll(ByVal [userdata] As IntPtr, ByVal timeout As Integer) As dc_status_t
            If timeout = 0 Then
                If IsNotEmpty() = True Then Return dc_status_t.DC_STATUS_SUCCESS Else Return dc_status_t.DC_STATUS_TIMEOUT
            ElseIf timeout > 0 Then
                BLETimer.Restart()
                Do While IsNotEmpty() = False AndAlso BLETimer.ElapsedMilliseconds < timeout
                    System.Threading.Thread.Sleep(10)
                Loop
                If IsNotEmpty() = True Then Return dc_status_t.DC_STATUS_SUCCESS Else Return dc_status_t.DC_STATUS_TIMEOUT
            End If
        End Function

        ''' <summary>
        ''' Waits in 10 ms steps until a chunk is queued or m_Timeout ms have passed since BLETimer
        ''' last restarted, then copies at most one chunk into data. A chunk larger than size is
        ''' split: its first size bytes are returned and the rest stays at BufferPos for the next
        ''' read.
        ''' </summary>
        Private Function BLE_Read(ByVal [userdata] As IntPtr, ByVal data As IntPtr, ByVal size As UIntPtr, ByRef actual As UIntPtr) As dc_status_t
            Dim size_data As Int32
            Dim OverFlow As Boolean = False

            Do While IsNotEmpty() = False AndAlso BLETimer.ElapsedMilliseconds < m_Timeout
                System.Threading.Thread.Sleep(10)
            Loop

            SyncLock BufferList
                If BufferList.Count > BufferPos Then
                    'Read data
                    size_data = BufferList(BufferPos).Length
                    ' With a 244-byte chunk and size 100, 100 bytes are copied and a 144-byte
                    ' remainder replaces the chunk.
                    If size_data > size.ToUInt32 Then
                        size_data = size.ToUInt32
                        OverFlow = True
                        WriteErrorLog("ERROR: Buffer Overflow: " & size_data & "/" & size.ToUInt32)
                    End If

                    Marshal.Copy(BufferList(BufferPos), 0, data, size_data)
                    actual = New UIntPtr(CType(size_data, UInt32))
                    'Go to next buffer
                    If OverFlow = False Then
                        BufferPos += 1
                    Else
                        ' The upper bound Length - size_data - 1 gives exactly the unread
                        ' remainder.
                        Dim NewBuf(BufferList(BufferPos).Length - size_data - 1) As Byte
                        Array.Copy(BufferList(BufferPos), size_data, NewBuf, 0, NewBuf.Length)
                        BufferList(BufferPos) = NewBuf
                    End If
                    ' Success restarts the timer, so the next wait counts from this read.
                    BLETimer.Restart()
                    Return dc_status_t.DC_STATUS_SUCCESS
                Else
                    ' No chunk within the wait gives TIMEOUT and also restarts the timer.
                    WriteErrorLog("ERROR: BLE read timeout")
                    BLETimer.Restart()
                    Return dc_status_t.DC_STATUS_TIMEOUT
                End If
            End SyncLock
        End Function

        ''' <summary>
        ''' Sends the whole array, then waits in 10 ms steps until BluetoothLE reports the write
        ''' done or m_Timeout ms pass. actual is the full length on success and 0 otherwise.
        ''' EventResult is cast straight to dc_status_t, so BluetoothLE.DeviceStatusEnum numbers
        ''' must match the library's codes.
        ''' </summary>
        Private Function BLE_Write(ByVal [userdata] As IntPtr, ByVal data() As Byte, ByVal size As UIntPtr, ByRef actual As UIntPtr) As dc_status_t
            BLETimer.Restart()
            Me.ConnectBLE.WriteData(data)
            Do While Me.ConnectBLE.EventCompleted = False AndAlso BLETimer.ElapsedMilliseconds < m_Timeout
                System.Threading.Thread.Sleep(10)
            Loop

            If ConnectBLE.EventResult = BluetoothLE.DeviceStatusEnum.Success Then
                actual = New UIntPtr(CType(data.Length, UInt32))
            Else
                actual = UIntPtr.Zero
            End If

            BLETimer.Restart()
            Return CType(ConnectBLE.EventResult, dc_status_t)
        End Function

        ''' <summary>
        ''' Serves the library's BLE requests for device name, PIN code, and reading or storing the
        ''' access code; strings are written as ASCII with a terminating zero byte.
        ''' </summary>
        Private Function BLE_Ioctl(ByVal userdata As IntPtr, ByVal [request] As Integer, ByVal data As IntPtr, ByVal size As UIntPtr) As dc_status_t
            Select Case request
                Case DC_IOCTL_BLE_GET_NAME
                    WriteErrorLog("INFO: DC_IOCTL_BLE_GET_NAME: name=" & Me.ConnectBLE.BluetoothDeviceName)
                    If Me.ConnectBLE.BluetoothDeviceName IsNot Nothing Then
                        Dim btName As String = Me.ConnectBLE.BluetoothDeviceName
                        ' The name is cut to size - 1 characters so the terminating zero still
                        ' fits: with size 32, at most 31 characters plus the zero are written.
                        If btName.Length > size.ToUInt32 - 1 Then
                            btName = btName.Substring(0, size.ToUInt32 - 1)
                        End If
                        Dim bytes() As Byte = Encoding.ASCII.GetBytes(btName & Chr(0))
                        Marshal.Copy(bytes, 0, data, bytes.Length)
                        Return dc_status_t.DC_STATUS_SUCCESS
                    Else
                        ' No name available gives DATAFORMAT.
                        Return dc_status_t.DC_STATUS_DATAFORMAT
                    End If
                Case DC_IOCTL_BLE_GET_PINCODE
                    Dim PinCode As String = ""
                    WriteErrorLog("INFO: DC_IOCTL_BLE_GET_PINCODE: requesting code")
                    ' This runs on the worker thread, so the WPF dialog is shown through the
                    ' owner's Dispatcher; Invoke waits for it, so PinCode is set before the check
                    ' below.
                    If m_OwnerForm IsNot Nothing Then
                        m_OwnerForm.Dispatcher.Invoke(Sub()
                                                          Dim dlg As New frmTaskDialog
                                                          dlg.Owner = m_OwnerForm
                                                          dlg.Title = "PIN Code"
                                                          dlg.lblHeader.Text = "PIN Code"
                                                          dlg.lblMessage.Text = "Enter the PIN Code which is displayed on the device:"
                                                          dlg.picIcon.Source = SystemTools.GetImageFromResource("Tools\Images\Key.png")
                                                          If dlg.ShowDialog = True Then PinCode = dlg.txtInput.Text
                                                      End Sub)
                    Else
                        PinCode = InputBox("Enter the PIN Code which is displayed on the device:", "PIN Code")
                    End If
                    ' An empty code, as from a cancelled dialog, gives DATAFORMAT; the log shows
                    ' one asterisk per character.
                    If PinCode <> "" Then
                        WriteErrorLog("INFO: DC_IOCTL_BLE_GET_PINCODE: code=" & New String("*"c, PinCode.Length))
                        If PinCode.Length > size.ToUInt32 - 1 Then
                            PinCode = PinCode.Substring(0, size.ToUInt32 - 1)
                        End If
                        Dim bytes() As Byte = Encoding.ASCII.GetBytes(PinCode & Chr(0))
                        Marshal.Copy(bytes, 0, data, bytes.Length)
                        Return dc_status_t.DC_STATUS_SUCCESS
                    Else
                        Return dc_status_t.DC_STATUS_DATAFORMAT
                    End If
                Case DC_IOCTL_BLE_GET_ACCESSCODE
                    Dim AccessCode As String = ""
                    ' Access codes reuse the fingerprint store under the table "Accesscode".
                    ' Success is returned even when nothing is stored for this serial, in which
                    ' case the buffer is left untouched.
                    If FingerprintAvailable(Me.DevDevice.Manufacturer, Me.DevDevice.DeviceName, "Accesscode") = True Then
                        Dim bytes() As Byte = GetFingerprint("Accesscode")
                        If bytes IsNot Nothing Then
                            ' The stored bytes are copied raw; the hex string only sets the masked
                            ' log length, two asterisks per byte, so 16 bytes log as 32.
                            AccessCode = BitConverter.ToString(bytes).Replace("-", "")
                            Marshal.Copy(bytes, 0, data, bytes.Length)
                        End If
                    End If
                    WriteErrorLog("INFO: DC_IOCTL_BLE_GET_ACCESSCODE: size=" & size.ToUInt32 & ", data=" & New String("*"c, AccessCode.Length))
                    Return dc_status_t.DC_STATUS_SUCCESS
                Case DC_IOCTL_BLE_SET_ACCESSCODE
                    ' All size bytes are copied and stored under manufacturer, model and the
                    ' serial from the last DEVINFO event.
                    Dim bytes(size - 1) As Byte
                    Marshal.Copy(data, bytes, 0, size.ToUInt32)
                    WriteErrorLog("INFO: DC_IOCTL_BLE_SET_ACCESSCODE: size=" & size.ToUInt32 & ", data=" & New String("*"c, bytes.Length * 2))
                    SaveFingerprint(bytes, "Accesscode")
                    Return dc_status_t.DC_STATUS_SUCCESS
            End Select
            ' Any other request, including DC_IOCTL_SERIAL_SET_LATENCY, is reported as
            ' unsupported.
            Return dc_status_t.DC_STATUS_UNSUPPORTED
        End Function

        ''' <summary>
        ''' Input or both directions empty the receive queue and reset BufferPos; output alone needs
        ''' nothing, since writes are not buffered here.
        ''' </summary>
        Private Function BLE_Purge(ByVal userdata As IntPtr, ByVal direction As dc_custom_cbs_t.dc_direction_t) As dc_status_t
            If direction = dc_custom_cbs_t.dc_direction_t.DC_DIRECTION_INPUT Or direction = dc_custom_cbs_t.dc_direction_t.DC_DIRECTION_ALL Then
                SyncLock BufferList
                    BufferPos = 0
                    BufferList.Clear()
                End SyncLock
            End If
            Return dc_status_t.DC_STATUS_SUCCESS
        End Function

        ''' <summary>
        ''' Blocks the calling worker thread for the requested time.
        ''' </summary>
        Private Function BLE_Sleep(ByVal userdata As IntPtr, ByVal milliseconds As UInteger) As dc_status_t
            System.Threading.Thread.Sleep(milliseconds)
            Return dc_status_t.DC_STATUS_SUCCESS
        End Function

        ''' <summary>
        ''' Called when the library closes the custom stream, through dc_iostream_close in
        ''' CloseDevice; it ends the BLE connection.
        ''' </summary>
        Private Function BLE_Close(ByVal userdata As IntPtr) As dc_status_t
            CloseBLE()
            Return dc_status_t.DC_STATUS_SUCCESS
        End Function
#End Region


#Region "Declarations"

        ''' <summary>
        ''' The two arrays are marshalled with lengths taken from parameters 1 and 3, size and
        ''' fsize.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Private Delegate Function dive_cb(<[In]()> <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=1)>
                                          ByVal data As Byte(), ByVal size As UInt32,
                                          <[In]()> <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=3)>
                                          ByVal fingerprint As Byte(), ByVal fsize As UInt32, ByVal userdata As IntPtr) As Integer

        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Private Delegate Sub event_cb(ByRef device As IntPtr, ByVal [event] As dc_event_type_t, ByVal data As IntPtr, ByVal userdata As IntPtr)

        ''' <summary>
        ''' File, function and message are marshalled from native char pointers.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Private Delegate Sub logfunc(ByVal context As IntPtr, ByVal loglevel As dc_loglevel_t, ByVal file As String, ByVal line As UInt32, ByVal [function] As String,
                                     ByVal message As String, ByVal userdata As IntPtr)

#End Region

#Region "DLL Interface: Devices"

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_version(ByRef version As dc_version_t) As IntPtr
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_version_check(ByVal major As UInt32, ByVal minor As UInt32, ByVal micro As UInt32) As Integer
        End Function

        ''' <summary>
        ''' Returns success while items remain; callers loop until any other status.
        ''' </summary>
        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_iterator_next(ByVal iterator As IntPtr, ByRef item As IntPtr) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_iterator_free(ByVal iterator As IntPtr) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_descriptor_iterator(ByRef iterator As IntPtr) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_descriptor_get_type(ByVal descriptor As IntPtr) As dc_family_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_descriptor_get_model(ByVal descriptor As IntPtr) As UInt32
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_descriptor_get_vendor(ByVal descriptor As IntPtr) As IntPtr
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_descriptor_get_product(ByVal descriptor As IntPtr) As IntPtr
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_descriptor_get_transports(ByVal descriptor As IntPtr) As UInteger
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Sub dc_descriptor_free(ByVal descriptor As IntPtr)
        End Sub
#End Region

#Region "DLL Interface: Context"

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_context_new(ByRef context As IntPtr) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_context_set_loglevel(ByVal context As IntPtr, ByVal loglevel As dc_loglevel_t) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_context_set_logfunc(ByVal context As IntPtr, ByVal logfunc As logfunc, ByVal userdata As IntPtr) As dc_status_t
        End Function

        ''' <summary>
        ''' Takes the context ByRef; GetSupportedTransports passes a Zero handle.
        ''' </summary>
        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_context_get_transports(ByRef context As IntPtr) As UInteger
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_context_free(ByVal context As IntPtr) As dc_status_t
        End Function
#End Region

#Region "DLL Interface: Device"

        ''' <summary>
        ''' device is ByRef: it goes in as the listed device and comes back as the opened one, which
        ''' is how m_Device changes meaning in DcDownloadAsync.
        ''' </summary>
        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_device_open(ByRef device As IntPtr, ByVal context As IntPtr, ByVal descriptor As IntPtr, ByVal iostream As IntPtr) As dc_status_t
        End Function

        ''' <summary>
        ''' Size is the array length, passed separately.
        ''' </summary>
        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_device_set_fingerprint(ByVal device As IntPtr, ByVal data() As Byte, ByVal size As UInt32) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_device_set_events(ByVal device As IntPtr, ByVal events As UInt32, ByVal callback As event_cb, ByVal userdata As IntPtr) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_device_foreach(ByVal device As IntPtr, ByVal callback As dive_cb, ByVal userdata As IntPtr) As dc_status_t
        End Function
#End Region

#Region "DLL Interface: Custom IO"

        ''' <summary>
        ''' callbacks ByRef passes the struct's address with its delegates converted to function
        ''' pointers.
        ''' </summary>
        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_custom_open(ByRef iostream As IntPtr, ByVal context As IntPtr, ByVal transport As dc_transport_t, ByRef callbacks As dc_custom_cbs_t, ByVal userdata As IntPtr) As dc_status_t
        End Function

#End Region

#Region "DLL Interface: Device Close"
        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_device_close(ByVal device As IntPtr) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_iostream_close(ByVal iostream As IntPtr) As dc_status_t
        End Function
#End Region

#Region "DLL Interface: Serial IO"

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_serial_iterator_new(ByRef iterator As IntPtr, ByVal context As IntPtr, ByVal descriptor As IntPtr) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_serial_open(ByRef iostream As IntPtr, ByVal context As IntPtr, ByVal name As String) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_serial_device_free(ByVal device As IntPtr) As dc_status_t
        End Function
#End Region

#Region "DLL Interface: Usb IO"

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_usb_iterator_new(ByRef iterator As IntPtr, ByVal context As IntPtr, ByVal descriptor As IntPtr) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_usb_open(ByRef iostream As IntPtr, ByVal context As IntPtr, ByVal device As IntPtr) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_usb_device_get_vid(ByVal device As IntPtr) As UInt32
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_usb_device_get_pid(ByVal device As IntPtr) As UInt32
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_usb_device_free(ByVal device As IntPtr) As dc_status_t
        End Function

#End Region

#Region "DLL Interface: Usb HID IO"
        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_usbhid_iterator_new(ByRef iterator As IntPtr, ByVal context As IntPtr, ByVal descriptor As IntPtr) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_usbhid_open(ByRef iostream As IntPtr, ByVal context As IntPtr, ByVal device As IntPtr) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_usbhid_device_get_vid(ByVal device As IntPtr) As UInt32
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_usbhid_device_get_pid(ByVal device As IntPtr) As UInt32
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_usbhid_device_free(ByVal device As IntPtr) As dc_status_t
        End Function
#End Region

#Region "DLL Interface: Irda IO"

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_irda_iterator_new(ByRef iterator As IntPtr, ByVal context As IntPtr, ByVal descriptor As IntPtr) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_irda_open(ByRef iostream As IntPtr, ByVal context As IntPtr, ByVal address As UInt32, ByVal lsap As UInt32) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_irda_device_get_address(ByVal device As IntPtr) As UInt32
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_irda_device_get_name(ByVal device As IntPtr) As IntPtr
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_irda_device_free(ByVal device As IntPtr) As dc_status_t
        End Function
#End Region

#Region "DLL Interface: Bluetooth IO"

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_bluetooth_iterator_new(ByRef iterator As IntPtr, ByVal context As IntPtr, ByVal descriptor As IntPtr) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_bluetooth_open(ByRef iostream As IntPtr, ByVal context As IntPtr, ByVal address As UInt64, ByVal port As UInt32) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_bluetooth_device_get_address(ByVal device As IntPtr) As UInt64
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_bluetooth_device_get_name(ByVal device As IntPtr) As String
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_bluetooth_device_free(ByVal device As IntPtr) As dc_status_t
        End Function
#End Region

#Region "DLL Interface: Parser"

        ''' <summary>
        ''' value is ByRef so the callback reads the native sample union through dc_sample_value_t.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Private Delegate Sub parser_cb(ByVal type As dc_sample_type_t, ByRef value As dc_sample_value_t, ByVal userdata As IntPtr)

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_parser_new(ByRef parser As IntPtr, ByVal device As IntPtr, ByVal data As IntPtr, ByVal size As UInt32) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_parser_new2(ByRef parser As IntPtr, ByVal context As IntPtr, ByVal descriptor As IntPtr, ByVal data As IntPtr, ByVal size As UInt32) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_parser_set_clock(ByVal parser As IntPtr, ByVal devtime As UInt32, ByVal systime As UInt32) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_parser_get_datetime(ByVal parser As IntPtr, ByRef datetime As dc_datetime_t) As dc_status_t
        End Function

        ''' <summary>
        ''' The overloads differ only in output type; the caller's variable picks one, and it must
        ''' match what the library writes for that field.
        ''' </summary>
        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_parser_get_field(ByVal parser As IntPtr, ByVal type As dc_field_type_t, ByVal flags As UInt32, ByRef value As UInt32) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_parser_get_field(ByVal parser As IntPtr, ByVal type As dc_field_type_t, ByVal flags As UInt32, ByRef value As Double) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_parser_get_field(ByVal parser As IntPtr, ByVal type As dc_field_type_t, ByVal flags As UInt32, ByRef value As dc_gasmix_t) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_parser_get_field(ByVal parser As IntPtr, ByVal type As dc_field_type_t, ByVal flags As UInt32, ByRef value As dc_salinity_t) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_parser_get_field(ByVal parser As IntPtr, ByVal type As dc_field_type_t, ByVal flags As UInt32, ByRef value As dc_tank_t) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_parser_samples_foreach(ByVal parser As IntPtr, ByVal callback As parser_cb, ByVal userdata As IntPtr) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_parser_destroy(ByVal parser As IntPtr) As dc_status_t
        End Function

#End Region

        'Dump
#Region "DLL Interface: Dump"
        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_device_dump(ByVal device As IntPtr, ByVal buffer As IntPtr) As dc_status_t
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_buffer_new(ByVal capacity As UIntPtr) As IntPtr
        End Function


        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_buffer_get_size(ByVal buffer As IntPtr) As UIntPtr
        End Function


        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_buffer_get_data(ByVal buffer As IntPtr) As IntPtr
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Sub dc_buffer_free(ByVal buffer As IntPtr)
        End Sub
#End Region

#Region "Declarations: parser"

        ''' <summary>
        ''' Numbered from 0 in library order; ParserCallback switches on it and has no case for
        ''' DC_SAMPLE_VENDOR.
        ''' </summary>
        Private Enum dc_sample_type_t As Integer
            DC_SAMPLE_TIME
            DC_SAMPLE_DEPTH
            DC_SAMPLE_PRESSURE
            DC_SAMPLE_TEMPERATURE
            DC_SAMPLE_EVENT
            DC_SAMPLE_RBT
            DC_SAMPLE_HEARTBEAT
            DC_SAMPLE_BEARING
            DC_SAMPLE_VENDOR
            DC_SAMPLE_SETPOINT
            DC_SAMPLE_PPO2
            DC_SAMPLE_CNS
            DC_SAMPLE_DECO
            DC_SAMPLE_GASMIX
        End Enum

        ''' <summary>
        ''' Mirrors the library's sample union: fields at offset 0 overlap, so only the one matching
        ''' the sample type is meaningful. Pressure keeps tank at 0 and value at 8; events spread
        ''' type, time, flags and value over offsets 0, 4, 8 and 12.
        ''' </summary>
        <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Explicit, Size:=16)>
        Private Structure dc_sample_value_t
            <Runtime.InteropServices.FieldOffset(0)> Public time As UInteger
            <Runtime.InteropServices.FieldOffset(0)> Public depth As Double
            <Runtime.InteropServices.FieldOffset(0)> Public pressure_tank As UInteger
            <Runtime.InteropServices.FieldOffset(8)> Public pressure_value As Double
            <Runtime.InteropServices.FieldOffset(0)> Public temperature As Double
            <Runtime.InteropServices.FieldOffset(0)> Public event_type As UInteger
            <Runtime.InteropServices.FieldOffset(4)> Public event_time As UInteger
            <Runtime.InteropServices.FieldOffset(8)> Public event_flags As UInteger
            <Runtime.InteropServices.FieldOffset(12)> Public event_value As UInteger
            <Runtime.InteropServices.FieldOffset(0)> Public rbt As UInteger
            <Runtime.InteropServices.FieldOffset(0)> Public heartbeat As UInteger
            <Runtime.InteropServices.FieldOffset(0)> Public bearing As UInteger
            <Runtime.InteropServices.FieldOffset(0)> Public vendor_type As UInteger
            <Runtime.InteropServices.FieldOffset(4)> Public vendor_size As UInteger
            <Runtime.InteropServices.FieldOffset(8)> Public vendor_data As IntPtr
            <Runtime.InteropServices.FieldOffset(0)> Public setpoint As Double
            <Runtime.InteropServices.FieldOffset(0)> Public ppo2 As dc_sample_ppo2_t
            <Runtime.InteropServices.FieldOffset(0)> Public cns As Double
            <Runtime.InteropServices.FieldOffset(0)> Public deco As dc_sample_deco_t
            <Runtime.InteropServices.FieldOffset(0)> Public gasmix As UInteger
        End Structure

        Private Structure dc_sample_event_t
            Public type As UInteger
            Public time As UInteger
            Public flags As UInteger
            Public value As UInteger
        End Structure

        Private Structure dc_sample_ppo2_t
            Public sensor As UInteger
            Public value As Double
        End Structure

        Private Structure dc_sample_pressure_t
            Public tank As UInteger
            Public value As Double
        End Structure

        ''' <summary>
        ''' Fields in native order; ParserCallback reads type, time and depth.
        ''' </summary>
        Private Structure dc_sample_deco_t

            Public type As decotype
            Public time As UInteger
            Public depth As Double
            Public tts As UInteger

            Public Enum decotype As Integer
                DC_DECO_NDL
                DC_DECO_SAFETYSTOP
                DC_DECO_DECOSTOP
                DC_DECO_DEEPSTOP
            End Enum

        End Structure

        Private Structure dc_sample_vendor_t
            Public type As UInteger
            Public size As UInteger
            Public data As IntPtr
        End Structure

        ''' <summary>
        ''' Numbered from 0 and passed by value to dc_parser_get_field, so the order must match the
        ''' library's list.
        ''' </summary>
        Public Enum dc_field_type_t
            DC_FIELD_DIVETIME
            DC_FIELD_MAXDEPTH
            DC_FIELD_AVGDEPTH
            DC_FIELD_GASMIX_COUNT
            DC_FIELD_GASMIX
            DC_FIELD_SALINITY
            DC_FIELD_ATMOSPHERIC
            DC_FIELD_TEMPERATURE_SURFACE
            DC_FIELD_TEMPERATURE_MINIMUM
            DC_FIELD_TEMPERATURE_MAXIMUM
            DC_FIELD_TANK_COUNT
            DC_FIELD_TANK
            DC_FIELD_DIVEMODE
            DC_FIELD_DECOMODEL
        End Enum

        ''' <summary>
        ''' Fractions between 0 and 1; GetHeaderValue multiplies oxygen and helium by 100.
        ''' </summary>
        Private Structure dc_gasmix_t
            Public helium As Double
            Public oxygen As Double
            Public nitrogen As Double
            Public usage As dc_usage_t
        End Structure

        ''' <summary>
        ''' ALL is 5 and is set when logging; LogCallback strips the DC_LOGLEVEL_ prefix from these
        ''' names.
        ''' </summary>
        Private Enum dc_loglevel_t
            DC_LOGLEVEL_NONE
            DC_LOGLEVEL_ERROR
            DC_LOGLEVEL_WARNING
            DC_LOGLEVEL_INFO
            DC_LOGLEVEL_DEBUG
            DC_LOGLEVEL_ALL
        End Enum

        Private Structure dc_salinity_t
            Public type As dc_water_t
            Public density As Double
        End Structure

        Private Enum dc_tankvolume_t
            DC_TANKVOLUME_NONE
            DC_TANKVOLUME_METRIC
            DC_TANKVOLUME_IMPERIAL
        End Enum

        ''' <summary>
        ''' Filled for DC_FIELD_TANK; gasmix is an index into the dive's mixes or DC_GASMIX_UNKNOWN.
        ''' </summary>
        Private Structure dc_tank_t
            Public gasmix As UInteger
            Public [type] As dc_tankvolume_t
            Public volume As Double
            Public workpressure As Double
            Public beginpressure As Double
            Public endpressure As Double
            Public usage As dc_usage_t
        End Structure

        Private Enum dc_divemode_t
            DC_DIVEMODE_FREEDIVE
            DC_DIVEMODE_GAUGE
            DC_DIVEMODE_OC
            DC_DIVEMODE_CCR
            DC_DIVEMODE_SCR
        End Enum

        Private Enum dc_decomodel_type_t
            DC_DECOMODEL_NONE
            DC_DECOMODEL_BUHLMANN
            DC_DECOMODEL_VPM
            DC_DECOMODEL_RGBM
            DC_DECOMODEL_DCIEM
        End Enum

#End Region

#Region "Downloader restart"

        ''' <summary>
        ''' Library status codes: 0 success, 1 done, negatives are errors; Downloader passes them
        ''' out through its events, and BluetoothLE results are cast into this enum too.
        ''' </summary>
        Public Enum dc_status_t As Integer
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
        ''' Marshalled as a sequential struct of function pointers, so field order must match the
        ''' library's callback table; OpenStream fills nine of the fifteen fields and the six left
        ''' Nothing reach native code as null.
        ''' </summary>
        Private Structure dc_custom_cbs_t
            Public set_timeout As set_timeoutDelegate
            Public set_break As set_breakDelegate
            Public set_dtr As set_dtrDelegate
            Public set_rts As set_rtsDelegate
            Public get_lines As get_linesDelegate
            Public get_available As get_availableDelegate
            Public configure As configureDelegate
            Public poll As pollDelegate
            Public read As readDelegate
            Public write As writeDelegate
            Public ioctl As ioctlDelegate
            Public flush As flushDelegate
            Public purge As purgeDelegate
            Public sleep As sleepDelegate
            Public close As closeDelegate

            ''' <summary>
            ''' ALL is 1 Or 2 = 3, so BLE_Purge compares against INPUT and ALL separately.
            ''' </summary>
            Public Enum dc_direction_t As Integer
                DC_DIRECTION_INPUT = &H1
                DC_DIRECTION_OUTPUT = &H2
                DC_DIRECTION_ALL = (DC_DIRECTION_INPUT Or DC_DIRECTION_OUTPUT)
            End Enum

            Public Enum dc_parity_t As Integer
                DC_PARITY_NONE
                DC_PARITY_ODD
                DC_PARITY_EVEN
                DC_PARITY_MARK
                DC_PARITY_SPACE
            End Enum

            Public Enum dc_flowcontrol_t As Integer
                DC_FLOWCONTROL_NONE
                DC_FLOWCONTROL_HARDWARE
                DC_FLOWCONTROL_SOFTWARE
            End Enum

            Public Enum dc_stopbits_t As Integer
                DC_STOPBITS_ONE
                DC_STOPBITS_ONEPOINTFIVE
                DC_STOPBITS_TWO
            End Enum

#Region "Delegates"
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Public Delegate Function set_timeoutDelegate(userdata As IntPtr, timeout As Integer) As dc_status_t
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Public Delegate Function set_breakDelegate(userdata As IntPtr, value As UInteger) As dc_status_t
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Public Delegate Function set_dtrDelegate(userdata As IntPtr, value As UInteger) As dc_status_t
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Public Delegate Function set_rtsDelegate(userdata As IntPtr, value As UInteger) As dc_status_t
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Public Delegate Function get_linesDelegate(userdata As IntPtr, ByRef value As UInteger) As dc_status_t
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Public Delegate Function get_availableDelegate(userdata As IntPtr, ByRef value As UInteger) As dc_status_t
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Public Delegate Function configureDelegate(userdata As IntPtr, baudrate As UInteger, databits As UInteger, parity As dc_parity_t, stopbits As dc_stopbits_t, flowcontrol As dc_flowcontrol_t) As dc_status_t
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Public Delegate Function pollDelegate(userdata As IntPtr, timeout As Integer) As dc_status_t
            ''' <summary>
            ''' data is a library-owned buffer of size bytes; actual reports how many bytes were
            ''' written into it.
            ''' </summary>
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Public Delegate Function readDelegate(userdata As IntPtr, <Out()> data As IntPtr, size As UIntPtr, <Out()> ByRef actual As UIntPtr) As dc_status_t
            ''' <summary>
            ''' data arrives as a managed array sized by parameter 2.
            ''' </summary>
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Public Delegate Function writeDelegate(userdata As IntPtr, <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=2)> data As Byte(), size As UIntPtr, ByRef actual As UIntPtr) As dc_status_t
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Public Delegate Function ioctlDelegate(userdata As IntPtr, request As Integer, <Out()> data As IntPtr, size As UIntPtr) As dc_status_t
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Public Delegate Function flushDelegate(userdata As IntPtr) As dc_status_t
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Public Delegate Function purgeDelegate(userdata As IntPtr, direction As dc_direction_t) As dc_status_t
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Public Delegate Function sleepDelegate(userdata As IntPtr, milliseconds As UInteger) As dc_status_t
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Public Delegate Function closeDelegate(userdata As IntPtr) As dc_status_t
#End Region

        End Structure

        Private Enum dc_water_t
            DC_WATER_FRESH
            DC_WATER_SALT
        End Enum

        Private Enum dc_usage_t
            DC_USAGE_NONE
            DC_USAGE_OXYGEN
            DC_USAGE_DILUENT
            DC_USAGE_SIDEMOUNT
        End Enum

        Private Structure dc_version_t
            Public major As UInteger
            Public minor As UInteger
            Public micro As UInteger
        End Structure

#End Region

    End Class
End Namespace
