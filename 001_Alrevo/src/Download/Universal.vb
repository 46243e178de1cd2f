' Downloads dive logs from dive computers through a libdivecomputer wrapper and turns each raw
' dive block into a Dive object. The constructor builds a sorted device catalog from library
' descriptors plus a few hand-added entries. Download stores the chosen device and transport,
' configures fresh wrapper objects and starts the transfer. For BLE with no connected device it
' first runs a connection through LibdivecomputerIO, whose completion handler calls Download
' again. The event handlers record clock and device info, optionally hand a stored fingerprint
' back to the library, and collect blocks into DataList, which is parsed, numbered and reported
' when the library signals completion.
Imports Alrevo.Logbook
Imports GeoFramework.Gps.Serial
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.Timer
Imports Alrevo.Calculations
Imports GeoFramework
Imports System.Data.SQLite
Imports Alrevo.Import.UDDF
Imports System.IO
Imports Alrevo.Import.SmartShared
Imports System.Data.SqlClient
Imports ZeroconfService

Namespace Alrevo.Download
''' <summary>
''' One instance holds one download session at a time: DevDevice, DevTransport, DevClock, DevInfo
''' and DataList are overwritten by each Download call and are then read by the event handlers and
''' parsers that follow it.
''' </summary>
Public Class Universal
    Inherits DownloadBase

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below follow whichever instance is assigned;
    ''' SetupLibDC assigns a new LibDC and LibParser on every download, which moves the handlers
    ''' onto the new objects.
    ''' </summary>
    Private WithEvents LibDC As Libdivecomputer
    Private WithEvents LibParser As LibdivecomputerParser
    ''' <summary>
    ''' Created only when needed, by the BLE branch of Download or by the discover and find-paired
    ''' methods, and reused by those methods while it is not Nothing.
    ''' </summary>
    Private WithEvents LibBLE As LibdivecomputerIO

    ''' <summary>
    ''' One catalog entry shown to the user. Several entries can share one library descriptor under
    ''' different display names, and some entries have no descriptor at all.
    ''' </summary>
    Public Class Device
        Implements IComparable
        Implements IEquatable(Of Device)

        Private m_Manufacturer As String
        Private m_DeviceDesc As LibdivecomputerDescriptor
        Private m_DeviceName As String
        ''' <summary>
        ''' When True, SetupLibDC copies m_PortName into the wrapper; the three-argument constructor
        ''' defaults it to True.
        ''' </summary>
        Private m_PortRequired As Boolean
        ''' <summary>
        ''' The main constructor sets this from the descriptor's classic Bluetooth flag only; a
        ''' BLE-only descriptor leaves it False.
        ''' </summary>
        Private m_Bluetooth As Boolean

        Public Property Manufacturer() As String
            Get
                Return m_Manufacturer
            End Get
            Set(ByVal value As String)
                m_Manufacturer = value
            End Set
        End Property

        Public Property DeviceDesc() As LibdivecomputerDescriptor
            Get
                Return m_DeviceDesc
            End Get
            Set(ByVal value As LibdivecomputerDescriptor)
                m_DeviceDesc = value
            End Set
        End Property

        Public Property DeviceName() As String
            Get
                Return m_DeviceName
            End Get
            Set(ByVal value As String)
                m_DeviceName = value
            End Set
        End Property

        Public Property PortRequired() As Boolean
            Get
                Return m_PortRequired
            End Get
            Set(ByVal value As Boolean)
                m_PortRequired = value
            End Set
        End Property

        Public Property Bluetooth() As Boolean
            Get
                Return m_Bluetooth
            End Get
            Set(ByVal value As Boolean)
                m_Bluetooth = value
            End Set
        End Property

        ''' <summary>
        ''' Expands the descriptor's transport flags into one DeviceTransport per set flag, in the
        ''' fixed order of GetDeviceTransportList. Entries without a descriptor return Nothing
        ''' rather than an empty list, so callers must test for it.
        ''' </summary>
        Public ReadOnly Property Transports As List(Of DeviceTransport)
            Get
                If Not m_DeviceDesc Is Nothing Then
                    Return DeviceTransport.GetDeviceTransportList(m_DeviceDesc.AvailableTransports)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Shortest form: assumes a port is needed and no classic Bluetooth.
        ''' </summary>
        Public Sub New(ByVal pManufacturer As String, ByVal pDeviceDesc As LibdivecomputerDescriptor, ByVal pDeviceName As String)
            m_DeviceName = pDeviceName
            m_DeviceDesc = pDeviceDesc
            m_Manufacturer = pManufacturer
            m_PortRequired = True
            m_Bluetooth = False
        End Sub

        Public Sub New(ByVal pManufacturer As String, ByVal pDeviceDesc As LibdivecomputerDescriptor, ByVal pDeviceName As String, ByVal pPortRequired As Boolean)
            m_DeviceName = pDeviceName
            m_DeviceDesc = pDeviceDesc
            m_Manufacturer = pManufacturer
            m_PortRequired = pPortRequired
            m_Bluetooth = False
        End Sub

        Public Sub New(ByVal pManufacturer As String, ByVal pDeviceDesc As LibdivecomputerDescriptor, ByVal pDeviceName As String, ByVal pPortRequired As Boolean, ByVal pBluetooth As Boolean)
            m_DeviceName = pDeviceName
            m_DeviceDesc = pDeviceDesc
            m_Manufacturer = pManufacturer
            m_PortRequired = pPortRequired
            m_Bluetooth = pBluetooth
        End Sub

        Public Overrides Function ToString() As String
            Return m_DeviceName
        End Function

        ''' <summary>
        ''' Orders by display name alone, so DevList.Sort lists entries alphabetically by name
        ''' across all manufacturers. Comparing against anything that is not a Device throws
        ''' ArgumentException.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            If TypeOf obj Is Device Then
                Dim dev As Device = obj
                Return m_DeviceName.CompareTo(dev.m_DeviceName)
            End If

            Throw New ArgumentException("Object is not a Device")
        End Function

        ''' <summary>
        ''' Two entries are equal when manufacturer and display name match; descriptor and flags are
        ''' ignored. DevList.Contains uses this overload, so the constructor drops a second
        ''' descriptor that produces the same vendor and product. Passing Nothing raises a
        ''' NullReferenceException when reading other.Manufacturer.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As Device) As Boolean Implements System.IEquatable(Of Device).Equals
            If m_Manufacturer = other.Manufacturer AndAlso m_DeviceName = other.DeviceName Then
                Return True
            Else
                Return False
            End If
        End Function
    End Class

    ''' <summary>
    ''' Pairs a libdivecomputer transport flag with the text shown for it. Name and Transport
    ''' together define equality, so the same transport can appear under different names, such as a
    ''' serial port name.
    ''' </summary>
    Public Class DeviceTransport
        Implements IComparable
        Implements IEquatable(Of DeviceTransport)

        Public Property Name As String
        ''' <summary>
        ''' A flag enum value; GetDeviceTransportList tests it with HasFlag, and Download copies it
        ''' into the descriptor's SelectedTransport.
        ''' </summary>
        Public Property Transport As LibdivecomputerDescriptor.dc_transport_t

        ''' <summary>
        ''' Empty name with the NONE transport.
        ''' </summary>
        Public Sub New()
            Name = ""
            Transport = LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_NONE
        End Sub

        ''' <summary>
        ''' The names given here are exactly the strings Parse recognises, so New(t).Name fed to
        ''' Parse yields the same transport again; "None" and "Unknown" both come back as NONE
        ''' through Parse's fallback branch.
        ''' </summary>
        Public Sub New(ByVal t As LibdivecomputerDescriptor.dc_transport_t)
            Select Case t
                Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_NONE
                    Name = "None"
                Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_SERIAL
                    Name = "Serial"
                Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_USB
                    Name = "USB"
                Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_USBHID
                    Name = "USB HID"
                Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_IRDA
                    Name = "IRDA"
                Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLUETOOTH
                    Name = "Bluetooth"
                Case LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLE
                    Name = "BLE"
                Case Else
                    Name = "Unknown"
            End Select

            Transport = t
        End Sub

        ''' <summary>
        ''' Keeps the caller's name unchanged; Parse uses this so that a port name such as "COM3" is
        ''' kept as the Name.
        ''' </summary>
        Public Sub New(ByVal TransportName As String, ByVal t As LibdivecomputerDescriptor.dc_transport_t)
            Name = TransportName
            Transport = t
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function

        ''' <summary>
        ''' Orders by the numeric value of the transport flag, not by name.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            If TypeOf obj Is DeviceTransport Then
                Dim dev As DeviceTransport = obj
                Return Transport.CompareTo(dev.Transport)
            End If

            Throw New ArgumentException("Object is not a DeviceTransport")
        End Function

        ''' <summary>
        ''' Both transport and name must match: Parse("COM3") and New(DC_TRANSPORT_SERIAL) are both
        ''' serial yet unequal, because their names are "COM3" and "Serial". Passing Nothing throws.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As DeviceTransport) As Boolean Implements System.IEquatable(Of DeviceTransport).Equals
            If Transport = other.Transport AndAlso Name = other.Name Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Tests each known flag in a fixed order and adds one entry per set flag, so the list
        ''' always runs Serial, USB, USB HID, IRDA, Bluetooth, BLE, with NONE never added. For
        ''' example SERIAL or BLE combined gives [Serial, BLE]; a value with no known flag gives an
        ''' empty list.
        ''' </summary>
        Public Shared Function GetDeviceTransportList(ByVal TransP As LibdivecomputerDescriptor.dc_transport_t) As List(Of DeviceTransport)
            Dim DevTranList As New List(Of DeviceTransport)
            If TransP.HasFlag(LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_SERIAL) Then
                DevTranList.Add(New DeviceTransport(LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_SERIAL))
            End If
            If TransP.HasFlag(LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_USB) Then
                DevTranList.Add(New DeviceTransport(LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_USB))
            End If
            If TransP.HasFlag(LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_USBHID) Then
                DevTranList.Add(New DeviceTransport(LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_USBHID))
            End If
            If TransP.HasFlag(LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_IRDA) Then
                DevTranList.Add(New DeviceTransport(LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_IRDA))
            End If
            If TransP.HasFlag(LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLUETOOTH) Then
                DevTranList.Add(New DeviceTransport(LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLUETOOTH))
            End If
            If TransP.HasFlag(LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLE) Then
                DevTranList.Add(New DeviceTransport(LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLE))
            End If
            Return DevTranList
        End Function

        ''' <summary>
        ''' Exact, case-sensitive match on the six names produced by the flag constructor. Anything
        ''' else falls to Case Else: Nothing becomes NONE; a name starting with "COM" becomes SERIAL
        ''' and keeps the port name, so "COM4" gives Name "COM4" with SERIAL; "com4" or any other
        ''' text becomes NONE with the given name.
        ''' </summary>
        Public Shared Function Parse(ByVal Name As String) As DeviceTransport
            Select Case Name
                Case "Serial"
                    Return New DeviceTransport(Name, LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_SERIAL)
                Case "USB"
                    Return New DeviceTransport(Name, LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_USB)
                Case "USB HID"
                    Return New DeviceTransport(Name, LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_USBHID)
                Case "IRDA"
                    Return New DeviceTransport(Name, LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_IRDA)
                Case "Bluetooth"
                    Return New DeviceTransport(Name, LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLUETOOTH)
                Case "BLE"
                    Return New DeviceTransport(Name, LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLE)
                Case Else
                    If Name Is Nothing Then
                        Return New DeviceTransport(Name, LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_NONE)
                    ElseIf Name.StartsWith("COM") Then
                        Return New DeviceTransport(Name, LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_SERIAL)
                    Else
                        Return New DeviceTransport(Name, LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_NONE)
                    End If
            End Select
        End Function
    End Class

    ''' <summary>
    ''' One downloaded dive block together with the clock and device info that were current when it
    ''' arrived. LibDC_DataBlockReceived creates these and the two parse methods consume them after
    ''' the download ends.
    ''' </summary>
    Private Class DeviceData
        ''' <summary>
        ''' Whatever DevClock held when the block arrived; ParseSmartData reads the field DevClock
        ''' instead, not this property.
        ''' </summary>
        Private m_ClockInfo As Libdivecomputer.DeviceClock
        Private m_DeviceInfo As Libdivecomputer.DeviceDevinfo
        Private m_BinData As Byte()
        ''' <summary>
        ''' Ends up in Dive.Tag, so a caller can later pass the newest dive's fingerprint to
        ''' SaveFingerprint.
        ''' </summary>
        Private m_Fingerprint As Byte()

        Public Property ClockInfo() As Libdivecomputer.DeviceClock
            Get
                Return m_ClockInfo
            End Get
            Set(ByVal value As Libdivecomputer.DeviceClock)
                m_ClockInfo = value
            End Set
        End Property

        Public Property DeviceInfo() As Libdivecomputer.DeviceDevinfo
            Get
                Return m_DeviceInfo
            End Get
            Set(ByVal value As Libdivecomputer.DeviceDevinfo)
                m_DeviceInfo = value
            End Set
        End Property

        Public Property BinData() As Byte()
            Get
                Return m_BinData
            End Get
            Set(ByVal value As Byte())
                m_BinData = value
            End Set
        End Property

        Public Property Fingerprint() As Byte()
            Get
                Return m_Fingerprint
            End Get
            Set(ByVal value As Byte())
                m_Fingerprint = value
            End Set
        End Property

        Public Sub New(ByVal pClockInfo As Libdivecomputer.DeviceClock, ByVal pDeviceInfo As Libdivecomputer.DeviceDevinfo, ByVal pBinData As Byte(), ByVal pFingerprint As Byte())
            m_ClockInfo = pClockInfo
            m_DeviceInfo = pDeviceInfo
            m_BinData = pBinData
            m_Fingerprint = pFingerprint
        End Sub
    End Class

    ''' <summary>
    ''' Set by Download and read by nearly every later step; it stays Nothing until the first
    ''' Download, so DiveComputerName throws before then.
    ''' </summary>
    Dim DevDevice As Device
    Dim DevTransport As DeviceTransport
    ''' <summary>
    ''' Filled by the clock event; ParseSmartData derives the device-to-PC time offset from its
    ''' DevTime.
    ''' </summary>
    Dim DevClock As Libdivecomputer.DeviceClock
    ''' <summary>
    ''' Filled by the device info event; its Serial is part of the fingerprint key, and
    ''' ParseSmartData chooses the block format from its Model.
    ''' </summary>
    Dim DevInfo As Libdivecomputer.DeviceDevinfo
    ''' <summary>
    ''' Built once in the constructor and sorted by display name; the list methods below return this
    ''' list or subsets of it.
    ''' </summary>
    Dim DevList As New List(Of Device)
    ''' <summary>
    ''' Cleared at the start of every Download and appended to by each DataBlockReceived event.
    ''' </summary>
    Dim DataList As New List(Of DeviceData)
    ''' <summary>
    ''' Kept in a field so the context object has a reference for as long as the BLE session runs;
    ''' the parse methods also pass it to GC.KeepAlive.
    ''' </summary>
    Dim BLEContext As LibdivecomputerContext
    Public Event DownloadComplete()
    ''' <summary>
    ''' Raised just before DownloadComplete when the library reports a status other than success,
    ''' and also when a BLE connection fails.
    ''' </summary>
    Public Event DownloadError(ByVal ErrNr As Libdivecomputer.DeviceStatusEnum)
    Public Event StatusUpdate(ByVal Progress As Integer, ByVal Message As Libdivecomputer.StatusMessage)
    ''' <summary>
    ''' Forwarded unchanged from LibBLE during BLE discovery and paired-device searches.
    ''' </summary>
    Public Event DeviceReceived(ByVal Name As String, ByVal DeviceID As String, ByVal IsPaired As Boolean)

    Private m_DllFile As String
    Private m_DllInfo As String
    ''' <summary>
    ''' When True, the device info handler looks up the stored fingerprint for this computer and
    ''' serial and passes it to the library.
    ''' </summary>
    Private m_OnlyNewDives As Boolean
    ''' <summary>
    ''' In ParseData, lets gas mixes that the profile never references still be imported as tanks.
    ''' </summary>
    Private m_ImportAllTanks As Boolean
    ''' <summary>
    ''' Used only for the smart family tested in LibDC_DownloadComplete: True sends those blocks
    ''' through the libdivecomputer parser instead of ParseSmartData.
    ''' </summary>
    Private m_LibDCParser As Boolean

    ''' <summary>
    ''' Builds DevList from every library descriptor. The Select key is vendor and product joined
    ''' with no separator. Listed combinations become one or more hand-named entries, some under a
    ''' different manufacturer name, and one combination is left out. Every other descriptor gets
    ''' one entry whose PortRequired follows the SERIAL flag and whose Bluetooth follows the classic
    ''' BLUETOOTH flag; a descriptor with SERIAL and BLUETOOTH set yields PortRequired True and
    ''' Bluetooth True.
    ''' </summary>
    Public Sub New()
        Dim blebool As Boolean

        For Each desc In LibdivecomputerDescriptor.GetDevices()
            Select Case desc.Vendor & desc.Product
                Case "UwatecAladin Pro"
                    DevList.Add(New Device(desc.Vendor, desc, "Aladin Pro"))
                    DevList.Add(New Device(desc.Vendor, desc, "Aladin Pro Nitrox"))
                    DevList.Add(New Device(desc.Vendor, desc, "Aladin Air X"))
                    DevList.Add(New Device(desc.Vendor, desc, "Aladin Air X Nitrox"))
                    DevList.Add(New Device(desc.Vendor, desc, "Aladin Air X O2"))
                Case "UwatecAladin Air Twin"
                    DevList.Add(New Device(desc.Vendor, desc, "Aladin Air"))
                Case "UwatecGalileo Trimix"
                    ' Passing False for PortRequired means SetupLibDC does not hand m_PortName to
                    ' the wrapper for these entries.
                    DevList.Add(New Device(desc.Vendor, desc, "Galileo Luna Trimix", False))
                    DevList.Add(New Device(desc.Vendor, desc, "Galileo Sol Trimix", False))
                    DevList.Add(New Device(desc.Vendor, desc, "Galileo Terra Trimix", False))
                Case "SeemannXP5"
                    DevList.Add(New Device("Subgear", desc, "XP5"))
                Case "SubgearXP-10"
                    DevList.Add(New Device("Subgear", desc, "XP10", False))
                Case "OceanicVeo 1.0"
                    'Not working with No bluetooth
                Case Else
                    ' needserialport and blebool are assigned on both branches on every pass, so
                    ' no value carries over from the previous descriptor.
                    Dim needserialport As Boolean
                    If desc.AvailableTransports.HasFlag(LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_SERIAL) Then
                        needserialport = True
                    Else
                        needserialport = False
                    End If
                    If desc.AvailableTransports.HasFlag(LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLUETOOTH) Then
                        blebool = True
                    Else
                        blebool = False
                    End If

                    ' The equality test matches only descriptors whose sole transport is BLE. A
                    ' descriptor offering BLE and serial is kept even when BluetoothLE reports no
                    ' support.
                    If desc.AvailableTransports = LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLE AndAlso BluetoothLE.IsSupported() = False Then
                        'No BLE without nuget support
                        Continue For
                    End If
                    Dim d As New Device(desc.Vendor, desc, desc.Product, needserialport, blebool)
                    ' Contains uses Device.Equals, so a descriptor repeating an existing vendor
                    ' and product adds nothing.
                    If Not DevList.Contains(d) Then
                        DevList.Add(d)
                    End If
            End Select

        Next

        ' These entries carry no descriptor, so Transports returns Nothing for them, and
        ' SetupLibDC, which reads DeviceDesc.Type, cannot run for them.
        DevList.Add(New Device("Divesoft", Nothing, "CCR Liberty", False, False))
        DevList.Add(New Device("Divesoft", Nothing, "Freedom", False, False))

        'Add Manual
        DevList.Add(New Device("Garmin", Nothing, "Descent Mk1", False, False))

        ' Sorting happens after all additions, so the hand-added entries end up interleaved by
        ' name with the library ones.
        DevList.Sort()

        ' Defaults only; SetupLibDC replaces the log and binary paths with per-family names when a
        ' download starts.
        m_DllFile = Common.AppPath & "libdivecomputer-0.dll"
        m_Logfile = Common.AppDataPath & "Downloader.txt"
        m_BinaryOutputfile = Common.AppDataPath & "Downloader.bin"
        m_WriteToLogfile = False
        m_WriteToBinary = False
        m_SkipComputerInfo = True
        m_ImportAllTanks = False
        m_LibDCParser = False
        ' Used only for devices whose PortRequired is True.
        m_PortName = "COM1"
    End Sub

    ''' <summary>
    ''' Read only by SaveFingerprint, which stores this file's version string next to each
    ''' fingerprint.
    ''' </summary>
    Public Property DllFile() As String
        Get
            Return m_DllFile
        End Get
        Set(ByVal value As String)
            m_DllFile = value
        End Set
    End Property

    Public Property DllInfo() As String
        Get
            Return m_DllInfo
        End Get
        Set(ByVal value As String)
            m_DllInfo = value
        End Set
    End Property

    Public Property OnlyNewDives() As Boolean
        Get
            Return m_OnlyNewDives
        End Get
        Set(ByVal value As Boolean)
            m_OnlyNewDives = value
        End Set
    End Property

    Public Property ImportAllTanks() As Boolean
        Get
            Return m_ImportAllTanks
        End Get
        Set(ByVal value As Boolean)
            m_ImportAllTanks = value
        End Set
    End Property

    Public Property LibDCParser() As Boolean
        Get
            Return m_LibDCParser
        End Get
        Set(ByVal value As Boolean)
            m_LibDCParser = value
        End Set
    End Property

    ''' <summary>
    ''' Reads DevDevice, so it is valid only after Download has been called.
    ''' </summary>
    Public Overrides ReadOnly Property DiveComputerName As String
        Get
            Return DevDevice.DeviceName
        End Get
    End Property

    ''' <summary>
    ''' Gives each device family its own log and dump file, for example a family type whose name is
    ''' T writes AppDataPath &amp; "T.txt" and "T.bin". It then creates a new wrapper and parser and
    ''' copies the logging settings into both; the port is set only for entries that require one.
    ''' Download relies on this running before DeleteLogFile so the per-family log is the one
    ''' deleted.
    ''' </summary>
    Private Sub SetupLibDC()
        m_Logfile = Common.AppDataPath & DevDevice.DeviceDesc.Type.ToString & ".txt"
        m_BinaryOutputfile = Common.AppDataPath & DevDevice.DeviceDesc.Type.ToString & ".bin"
        ' Assigning a new instance to the WithEvents field detaches the handlers from the old
        ' wrapper and attaches them to this one.
        LibDC = New Libdivecomputer
        If DevDevice.PortRequired Then
            LibDC.PortName = m_PortName
        End If
        LibDC.WriteToLogfile = m_WriteToLogfile
        LibDC.WriteToBinary = m_WriteToBinary
        LibDC.Logfile = m_Logfile
        LibDC.BinaryOutputfile = m_BinaryOutputfile

        LibParser = New LibdivecomputerParser
        LibParser.WriteToLogfile = m_WriteToLogfile
        LibParser.Logfile = m_Logfile
    End Sub

    ''' <summary>
    ''' Starts a download and returns; results arrive through the handlers and the DownloadComplete
    ''' event. DeviceID and OwnerForm are used only on the BLE path when no connected device is
    ''' known yet.
    ''' </summary>
    Public Sub Download(ByVal Computer As Device, ByVal Transport As DeviceTransport, Optional ByVal DeviceID As String = "", Optional OwnerForm As Windows.Window = Nothing)
        DevDevice = Computer
        DevTransport = Transport

        ' SetupLibDC runs first so that DeleteLogFile removes this device's log, and both lists
        ' are cleared so dives or blocks from an earlier session cannot mix into this one.
        SetupLibDC()
        DeleteLogFile()
        m_DiveList.Clear()
        DataList.Clear()

        ' Writes to the descriptor object held in DevList, so the chosen transport stays on that
        ' catalog entry after this call.
        Computer.DeviceDesc.SelectedTransport = Transport.Transport

        ' BLE needs two passes. On the first, with no connected device in DeviceList,
        ' LibBLE.GetBLEDevices starts a search and connection; LibBLE_BLEConnectionCompleted then
        ' stores the connected device in DeviceList and calls Download again, which takes the Else
        ' branch and starts the real transfer.
        If Transport.Transport = LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLE Then
            'For bangle and eon core/steel need to find the device id before I can connect
            If DevDevice.DeviceDesc.DeviceList Is Nothing OrElse DevDevice.DeviceDesc.DeviceList.Count = 0 Then
                BLEContext = New LibdivecomputerContext
                LibBLE = New LibdivecomputerIO(IntPtr.Zero, BLEContext, CUInt(Computer.DeviceDesc.AvailableTransports), Computer.DeviceDesc, OwnerForm)
                LibBLE.WriteToLogfile = m_WriteToLogfile
                LibBLE.GetBLEDevices(Computer.DeviceDesc, DeviceID)
            Else
                LibDC.DownloadUniversal(Computer.DeviceDesc)
            End If
            ' Leaves here so the BLE path never reaches the general DownloadUniversal call below.
            Exit Sub
        End If

        LibDC.DownloadUniversal(Computer.DeviceDesc)
    End Sub

    ''' <summary>
    ''' Stores the given fingerprint in the SQLite file Downloader.db, keyed by manufacturer,
    ''' display name and the serial from DevInfo, so it needs a device info event from the current
    ''' session. The newest matching row is updated in place, otherwise a row is added. Any
    ''' exception during the database work deletes the whole file, which discards every stored
    ''' fingerprint; a later GetFingerprint then returns Nothing and the next download is not
    ''' limited.
    ''' </summary>
    Public Sub SaveFingerprint(ByVal Fingerprint As Byte())

        Dim FPRow As DataRow
        Dim dbc As New DBConn
        Dim db As String = Alrevo.Common.AppDataPath & "Downloader.db"
        ' Checked before OpenDB, so the table is created only when the file did not exist
        ' beforehand.
        Dim dbexists As Boolean = File.Exists(db)
        Dim errexists As Boolean
        Dim NewID As Integer
        Dim sqlquery As String
        Dim DllVersion As String = ""

        errexists = False

        Try
            dbc.DBType = DBConn.DBTypes.SQLiteDB
            dbc.DBFile = db
            If dbc.OpenDB() = False Then
                Exit Sub
            End If
            ' Without a selected device there is no key to store under.
            If DevDevice Is Nothing Then
                dbc.CloseDB()
                Exit Sub
            End If

            ' Version stays the empty string when the library file is missing.
            If File.Exists(m_DllFile) Then
                DllVersion = FileVersionInfo.GetVersionInfo(m_DllFile).FileVersion
            End If

            If Not dbexists Then
                sqlquery = "CREATE TABLE Fingerprint(ID INTEGER PRIMARY KEY, DLDate TEXT, Manufacturer TEXT, Model TEXT, Serial TEXT, Version TEXT, Fingerprint BLOB)"
                If dbc.SQLQuery(sqlquery) = -1 Then
                    dbc.CloseDB()
                    Exit Sub
                End If
                ' A freshly created table starts its IDs at 1; otherwise the next free ID is asked
                ' for.
                NewID = 1
            Else
                NewID = dbc.GetNextSQLiteID("Fingerprint")
            End If

            ' Manufacturer and model have single quotes doubled for the SQL literal; the serial is
            ' formatted in directly. Ordering by DLDate descending puts the newest row first.
            sqlquery = String.Format("SELECT * FROM Fingerprint WHERE Manufacturer='{0}' AND Model='{1}' AND Serial='{2}' ORDER BY DLDate DESC", Replace(DevDevice.Manufacturer, "'", "''"), Replace(DevDevice.DeviceName, "'", "''"), DevInfo.Serial)
            dbc.LoadData(sqlquery, "Fingerprint")
            If dbc.DBTable.Rows.Count = 0 Then
                FPRow = dbc.DBTable.NewRow
            Else
                FPRow = dbc.DBTable.Rows(0)
            End If
            FPRow("ID") = NewID
            ' UTC in a fixed-width year-first format, so text order of DLDate matches time order,
            ' which the DESC ordering in both queries depends on.
            FPRow("DLDate") = DateTime.UtcNow.ToString("yyyy-MM-ddTHH\:mm\:ss")
            FPRow("Manufacturer") = DevDevice.Manufacturer
            FPRow("Model") = DevDevice.DeviceName
            FPRow("Serial") = DevInfo.Serial
            FPRow("Version") = DllVersion
            FPRow("Fingerprint") = Fingerprint
            ' A zero row count here means FPRow is the new row built above and has to be added;
            ' otherwise the existing row was edited in place.
            If dbc.DBTable.Rows.Count = 0 Then
                dbc.DBTable.Rows.Add(FPRow)
            End If

            dbc.UpdateData(dbc.DBTable)
        Catch ex As Exception
            errexists = True
        End Try

        ' Cleanup errors, including a failed delete or close, are swallowed so the method never
        ' throws.
        Try
            If errexists Then
                System.IO.File.Delete(db)
            End If
            dbc.CloseDB()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the newest stored fingerprint for the current device and serial, or Nothing when the
    ''' database file is missing, no device is selected, the database cannot be opened or no row
    ''' matches. It is called from the device info handler, after DevInfo has been set, because the
    ''' serial is part of the key.
    ''' </summary>
    Private Function GetFingerprint() As Byte()
        Dim fingerprint As Byte()
        Dim dbc As New DBConn
        Dim db As String = Alrevo.Common.AppDataPath & "Downloader.db"
        Dim sqlquery As String

        If Not File.Exists(db) Then
            Return Nothing
        End If

        If DevDevice Is Nothing Then
            Return Nothing
        End If

        dbc.DBType = DBConn.DBTypes.SQLiteDB
        dbc.DBFile = db
        If dbc.OpenDB() = False Then
            Return Nothing
        End If

        sqlquery = String.Format("SELECT * FROM Fingerprint WHERE Manufacturer='{0}' AND Model='{1}' AND Serial='{2}' ORDER BY DLDate DESC", Replace(DevDevice.Manufacturer, "'", "''"), Replace(DevDevice.DeviceName, "'", "''"), DevInfo.Serial)
        dbc.LoadData(sqlquery, "Fingerprint")
        If dbc.DBTable.Rows.Count = 0 Then
            dbc.CloseDB()
            Return Nothing
        End If
        fingerprint = dbc.DBTable.Rows(0).Item("Fingerprint")

        dbc.CloseDB()
        Return fingerprint
    End Function

    ''' <summary>
    ''' Unlike GetFingerprint this ignores the serial and does not need DevDevice, so it can be
    ''' called before any Download: True when at least one row exists for this manufacturer and
    ''' model, False when the file is missing, cannot be opened or has no match.
    ''' </summary>
    Public Function FingerprintAvailable(ByVal Manufacturer As String, ByVal Model As String) As Boolean
        Dim dbc As New DBConn
        Dim db As String = Alrevo.Common.AppDataPath & "Downloader.db"
        Dim sqlquery As String

        If Not File.Exists(db) Then
            Return False
        End If

        dbc.DBType = DBConn.DBTypes.SQLiteDB
        dbc.DBFile = db
        If dbc.OpenDB() = False Then
            Return False
        End If

        sqlquery = String.Format("SELECT * FROM Fingerprint WHERE Manufacturer='{0}' AND Model='{1}'", Replace(Manufacturer, "'", "''"), Replace(Model, "'", "''"))
        dbc.LoadData(sqlquery, "Fingerprint")
        If dbc.DBTable.Rows.Count > 0 Then
            dbc.CloseDB()
            Return True
        End If
        dbc.CloseDB()
        Return False
    End Function

    ''' <summary>
    ''' Returns the catalog list itself, so changes a caller makes to it change DevList.
    ''' </summary>
    Public Function GetDeviceList() As List(Of Device)
        Return DevList
    End Function

    ''' <summary>
    ''' Exact, case-sensitive manufacturer match; the result keeps DevList's name order.
    ''' </summary>
    Public Function GetDeviceList(ByVal Manufacturer As String) As List(Of Device)
        Dim l As New List(Of Device)
        For Each dev As Device In DevList
            If dev.Manufacturer = Manufacturer Then
                l.Add(dev)
            End If
        Next
        Return l
    End Function

    ''' <summary>
    ''' The dictionary serves as a set of distinct names; for example entries made by B, A, B give
    ''' the sorted list [A, B].
    ''' </summary>
    Public Function GetManufacturerList() As List(Of String)
        Dim l As New Dictionary(Of String, String)

        For Each dev As Device In DevList
            If Not l.ContainsKey(dev.Manufacturer) Then
                l.Add(dev.Manufacturer, dev.Manufacturer)
            End If
        Next

        Dim ls As New List(Of String)(l.Values)
        ls.Sort()

        Return ls
    End Function

    ''' <summary>
    ''' Asks the library context which transports this machine supports and expands the flags in the
    ''' fixed order of GetDeviceTransportList.
    ''' </summary>
    Public Function GetSupportedTransports() As List(Of DeviceTransport)
        Return DeviceTransport.GetDeviceTransportList(LibdivecomputerContext.GetSupportedTransports)
    End Function

    ''' <summary>
    ''' Lets the user pick a zip path, replaces any existing file there and packs the current log
    ''' and binary dump at the archive root. Either file is skipped when absent, and any failure
    ''' shows an error box instead of throwing. Before the first Download the paths are the default
    ''' Downloader.txt and Downloader.bin.
    ''' </summary>
    Public Sub SaveLogDumpFile()
        Dim SaveFileDialog1 As New Windows.Forms.SaveFileDialog
        SaveFileDialog1.Filter = "Zip File (*.zip)|*.zip"
        SaveFileDialog1.FileName = "Downloader.zip"

        If SaveFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            Try
                If System.IO.File.Exists(SaveFileDialog1.FileName) Then
                    System.IO.File.Delete(SaveFileDialog1.FileName)
                End If
                ' The archive is only written to disk by Save; the delete above makes sure it
                ' starts from an empty file.
                Dim ZipFile As New Ionic.Zip.ZipFile(SaveFileDialog1.FileName)
                If System.IO.File.Exists(m_Logfile) Then
                    ZipFile.AddFile(m_Logfile, "")
                End If
                If System.IO.File.Exists(m_BinaryOutputfile) Then
                    ZipFile.AddFile(m_BinaryOutputfile, "")
                End If
                ZipFile.Save()
            Catch ex As Exception
                Windows.MessageBox.Show("File could not be saved to " & SaveFileDialog1.FileName, "Save Dump File", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The last clock report wins; ParseSmartData uses it for every block.
    ''' </summary>
    Private Sub LibDC_DeviceClockEvent(ByVal ClockInfo As Libdivecomputer.DeviceClock) Handles LibDC.DeviceClockEvent
        DevClock = ClockInfo
    End Sub

    ''' <summary>
    ''' DevInfo is stored before anything else because GetFingerprint keys on its serial and later
    ''' blocks copy it. A stored fingerprint is passed to the library only when OnlyNewDives is on
    ''' and one exists, and this happens inside the info event while the download is still running.
    ''' </summary>
    Private Sub LibDC_DeviceInfoEvent(ByVal DeviceInfo As Libdivecomputer.DeviceDevinfo) Handles LibDC.DeviceInfoEvent
        DevInfo = DeviceInfo
        If Not m_OnlyNewDives Then
            Exit Sub
        End If

        Dim fingerprint As Byte() = GetFingerprint()
        If fingerprint Is Nothing Then
            Exit Sub
        End If
        LibDC.SetFingerprint(fingerprint)
    End Sub

    Private Sub LibDC_StatusUpdate(ByVal Progress As Integer, ByVal Message As Libdivecomputer.StatusMessage) Handles LibDC.StatusUpdate
        RaiseEvent StatusUpdate(Progress, Message)
    End Sub

    ''' <summary>
    ''' Parsing is deferred: each block is just appended with the clock and info current at that
    ''' moment, and the parse methods walk DataList after DownloadComplete.
    ''' </summary>
    Private Sub LibDC_DataBlockReceived(ByVal BinData() As Byte, ByVal Fingerprint() As Byte) Handles LibDC.DataBlockReceived
        DataList.Add(New DeviceData(DevClock, DevInfo, BinData, Fingerprint))
    End Sub

    ''' <summary>
    ''' Chooses the parser, then numbers the dives in list order. Both parsers insert each dive at
    ''' index 0, so blocks A, B, C arriving in that order end as list C, B, A numbered 1, 2, 3.
    ''' Parsing runs even after a failed status, so blocks received before the failure still become
    ''' dives.
    ''' </summary>
    Private Sub LibDC_DownloadComplete(ByVal Status As Libdivecomputer.DeviceStatusEnum) Handles LibDC.DownloadComplete
        If DevDevice.DeviceDesc.Type = Libdivecomputer.eDeviceFamily.DC_FAMILY_UWATEC_SMART Then
            If m_LibDCParser Then
                ParseData()
            Else
                ParseSmartData()
            End If
        Else
            ParseData()
        End If

        For i As Integer = 0 To m_DiveList.Count - 1
            m_DiveList(i).Number = i + 1
        Next

        ' DownloadError is raised before DownloadComplete, so a listener handling both sees the
        ' error first.
        If Not Status = Libdivecomputer.DeviceStatusEnum.DC_STATUS_SUCCESS Then
            RaiseEvent DownloadError(Status)
        End If
        RaiseEvent DownloadComplete()
    End Sub

    ''' <summary>
    ''' On success the connected device becomes the descriptor's only DeviceList entry and Download
    ''' is rerun with the saved device and transport, this time taking the non-discovery branch. On
    ''' failure the device is closed and the same error-then-complete pair as a failed download is
    ''' raised.
    ''' </summary>
    Private Sub LibBLE_BLEConnectionCompleted(ByVal sender As LibdivecomputerIO, ByVal Result As Libdivecomputer.DeviceStatusEnum) Handles LibBLE.BLEConnectionCompleted
        If Result = Libdivecomputer.DeviceStatusEnum.DC_STATUS_SUCCESS Then
            DevDevice.DeviceDesc.DeviceList = New List(Of LibdivecomputerIO)
            DevDevice.DeviceDesc.DeviceList.Add(sender)
            Download(DevDevice, DevTransport)
        Else
            sender.CloseDevice()
            RaiseEvent DownloadError(Result)
            RaiseEvent DownloadComplete()
        End If
    End Sub

    Private Sub LibBLE_BLEDeviceReceived(ByVal Name As String, ByVal DeviceID As String, ByVal IsPaired As Boolean) Handles LibBLE.BLEDeviceReceived
        RaiseEvent DeviceReceived(Name, DeviceID, IsPaired)
    End Sub

    ''' <summary>
    ''' Creates LibBLE with no transport flags and no owner window only when none exists; an
    ''' existing instance, possibly created by Download for another device, is reused with the
    ''' descriptor it was given, and Computer is then not used.
    ''' </summary>
    Public Sub BLEStartDiscover(ByVal Computer As Device, ByVal WithFilter As Boolean)
        If LibBLE Is Nothing Then
            BLEContext = New LibdivecomputerContext
            LibBLE = New LibdivecomputerIO(IntPtr.Zero, BLEContext, 0UI, Computer.DeviceDesc, Nothing)
            LibBLE.WriteToLogfile = m_WriteToLogfile
        End If
        LibBLE.StartDiscoverBLE(WithFilter)
    End Sub

    ''' <summary>
    ''' Assumes LibBLE already exists from an earlier discover, find-paired or BLE Download call;
    ''' otherwise this throws a NullReferenceException.
    ''' </summary>
    Public Sub BLEStopDiscover()
        LibBLE.StopDiscoverBLE()
        LibBLE.CLoseBLE()
    End Sub

    ''' <summary>
    ''' Same lazy creation as BLEStartDiscover; then searches already paired devices instead of
    ''' scanning.
    ''' </summary>
    Public Sub BLEFindPaired(ByVal Computer As Device, ByVal WithFilter As Boolean)
        If LibBLE Is Nothing Then
            BLEContext = New LibdivecomputerContext
            LibBLE = New LibdivecomputerIO(IntPtr.Zero, BLEContext, 0UI, Computer.DeviceDesc, Nothing)
            LibBLE.WriteToLogfile = m_WriteToLogfile
        End If
        LibBLE.FindPairedBLE(WithFilter)
    End Sub

    ''' <summary>
    ''' Prefixes the BLE log with a heading and a CR LF line break; returns the empty string when no
    ''' BLE object was ever created.
    ''' </summary>
    Public Function GetLogBLE() As String
        If LibBLE IsNot Nothing Then
            Return "BLE Protocol:" & Chr(13) & Chr(10) & LibBLE.LogBLE
        End If
        Return ""
    End Function

    ''' <summary>
    ''' The parser is built from the current session's device handle LibDC.m_Device, so it must run
    ''' before ParseData closes the device.
    ''' </summary>
    Private Sub CreateParser(ByVal DevData As DeviceData)
        LibParser.CreateParser(LibDC.m_Device)
    End Sub

    ''' <summary>
    ''' For each block: pin the bytes, create a parser, read date, profile and header fields, build
    ''' gas mixes and tanks, fill gaps from the profile, insert the dive at the front, then close
    ''' the parser and unpin. The device is closed only after all blocks, because every parser is
    ''' created from its handle.
    ''' </summary>
    Private Sub ParseData()
        AddToLog("Parse " & DataList.Count & " Dives")
        For Each datapoint As DeviceData In DataList
            Dim binarr_ptr As IntPtr = IntPtr.Zero
            Dim gch As Runtime.InteropServices.GCHandle

            ' Pinned so the address handed to the native parser by SetData stays valid until
            ' gch.Free at the end of this iteration.
            gch = Runtime.InteropServices.GCHandle.Alloc(datapoint.BinData, Runtime.InteropServices.GCHandleType.Pinned)
            binarr_ptr = gch.AddrOfPinnedObject()

            AddToLog("Create Parser")
            'Create Parser
            CreateParser(datapoint)

            Dim tankcount As Integer
            Dim i As Integer
            Dim ProfileDive2 As Double
            Dim tank1 As Tank

            Dim divedate As Date
            LibParser.SetData(binarr_ptr, CUInt(datapoint.BinData.Length))

            ' A block without a readable date gets the current local time, so it still imports.
            If Not LibParser.GetDateTime(divedate) Then
                divedate = Now
            End If
            AddToLog("Parse Dive " & divedate.ToString)

            Dim nowdive As New Dive

            LibParser.GetHeaderValue(LibdivecomputerParser.parser_field_type_t.DC_FIELD_MAXDEPTH)
            Dim P As ProfileBuilder = LibParser.GetProfile(nowdive)

            AddToLog("Parse Header")
            nowdive.Depth = LibParser.GetHeaderValue(LibdivecomputerParser.parser_field_type_t.DC_FIELD_MAXDEPTH)
            ' The library reports dive time in seconds; dividing by 60 stores minutes, so 2700
            ' becomes 45.
            nowdive.Divetime = LibParser.GetHeaderValue(LibdivecomputerParser.parser_field_type_t.DC_FIELD_DIVETIME) / 60
            nowdive.Water = LibParser.GetHeaderValue(LibdivecomputerParser.parser_field_type_t.DC_FIELD_SALINITY)
            nowdive.SupplyType = LibParser.GetHeaderValue(LibdivecomputerParser.parser_field_type_t.DC_FIELD_DIVEMODE)
            nowdive.Watertemp = LibParser.GetHeaderValue(LibdivecomputerParser.parser_field_type_t.DC_FIELD_TEMPERATURE_MINIMUM)
            nowdive.Airtemp = LibParser.GetHeaderValue(LibdivecomputerParser.parser_field_type_t.DC_FIELD_TEMPERATURE_SURFACE)
            ' The atmospheric value is multiplied by 1000 to give millibar before conversion, so
            ' 0.9 becomes 900. Only a positive result is stored, rounded and labelled in feet or
            ' metres by Common.UnitFeet, for example 987.6 becomes "988 m".
            ProfileDive2 = Calculations.Units.mBarToMeter(LibParser.GetHeaderValue(LibdivecomputerParser.parser_field_type_t.DC_FIELD_ATMOSPHERIC) * 1000)
            If ProfileDive2 > 0 Then
                If Common.UnitFeet Then
                    nowdive.Altitude = Math.Round(Units.ToFeet(ProfileDive2)) & " ft"
                Else
                    nowdive.Altitude = Math.Round(ProfileDive2) & " m"
                End If
            End If

            AddToLog("Header Values: " & nowdive.Depth & " | " & nowdive.Divetime & " | " & nowdive.Water & " | " & nowdive.SupplyType & " | " & nowdive.Watertemp & " | " & nowdive.Airtemp)
            AddToLog(String.Format("TankList.Count={0}, O2.HasValue={1}", nowdive.TankList.Count, nowdive.O2.HasValue))
            ' Gas mixes are read from the header only when TankList is still empty and O2 has no
            ' value at this point.
            If nowdive.TankList.Count = 0 AndAlso Not nowdive.O2.HasValue Then
                tankcount = LibParser.GetHeaderValue(LibdivecomputerParser.parser_field_type_t.DC_FIELD_GASMIX_COUNT)
                AddToLog("Gas Mix Count: " & tankcount.ToString)
                If tankcount > 0 Then
                    ' Mix i is skipped when the profile does not reference it, meaning TankIDsDict
                    ' lacks i or its mapped ID is not in TankIDs, unless the profile has no
                    ' mapping at all or ImportAllTanks is on. With three mixes, a dict mapping 0
                    ' and 1 and both IDs used, mix 2 is skipped unless ImportAllTanks. A mix whose
                    ' ID is 0 sets the dive's own O2 and He; every other mix is appended to
                    ' TankList.
                    For i = 0 To tankcount - 1
                        If Not P.TankIDsDict.ContainsKey(i) OrElse Not P.TankIDs.Contains(P.TankIDsDict(i)) Then
                            ' The empty branch falls through to import the mix; Else skips it.
                            If P.TankIDsDict.Count = 0 OrElse m_ImportAllTanks Then
                                'No profile info, but no ID given and import all tanks
                            Else
                                Continue For
                            End If
                        End If
                        Dim gasmix As Tank = LibParser.GetHeaderValue(LibdivecomputerParser.parser_field_type_t.DC_FIELD_GASMIX, CUInt(i))
                        If gasmix.ID = 0 Then
                            nowdive.O2 = gasmix.O2
                            nowdive.He = gasmix.He
                        Else
                            nowdive.TankList.Add(gasmix)
                        End If
                    Next
                End If
            End If
            ' Tank ID 0 or less fills the dive's own pressures and size; IDs 1 to TankList.Count
            ' update TankList(ID - 1); a higher ID appends a new tank. With one tank in the list,
            ' ID 1 updates TankList(0) and ID 3 appends at index 1, not at ID - 1.
            tankcount = LibParser.GetHeaderValue(LibdivecomputerParser.parser_field_type_t.DC_FIELD_TANK_COUNT)
            AddToLog("Tank Count: " & tankcount.ToString)
            If tankcount > 0 Then
                For i = 0 To tankcount - 1
                    Dim tankdata As Tank = LibParser.GetHeaderValue(LibdivecomputerParser.parser_field_type_t.DC_FIELD_TANK, CUInt(i))
                    AddToLog("Tank found: ID=" & tankdata.ID)

                    If tankdata.ID <= 0 Then
                        nowdive.PresS = tankdata.PresS
                        nowdive.PresE = tankdata.PresE
                        nowdive.PresW = tankdata.PresW
                        nowdive.Tanksize = tankdata.Tanksize
                    ElseIf tankdata.ID <= nowdive.TankList.Count Then
                        nowdive.TankList(tankdata.ID - 1).PresS = tankdata.PresS
                        nowdive.TankList(tankdata.ID - 1).PresE = tankdata.PresE
                        nowdive.TankList(tankdata.ID - 1).PresW = tankdata.PresW
                        nowdive.TankList(tankdata.ID - 1).Tanksize = tankdata.Tanksize
                    Else

                        tank1 = New Tank
                        tank1.PresS = tankdata.PresS
                        tank1.PresE = tankdata.PresE
                        tank1.PresW = tankdata.PresW
                        tank1.Tanksize = tankdata.Tanksize
                        nowdive.TankList.Add(tank1)
                    End If
                Next
            End If

            ' The block fingerprint travels with the dive in Tag; entry time is the same value as
            ' the dive date.
            nowdive.Tag = datapoint.Fingerprint
            nowdive.Computer = DevDevice.DeviceName
            nowdive.Divedate = divedate
            nowdive.Entrytime = divedate

            ' Header values that came back as zero, empty or missing are filled from profile
            ' extremes: water temperature from the profile minimum, air temperature from the
            ' maximum, CNS from the maximum, and start and end pressures from the maximum and
            ' minimum of the first pressure series.
            If nowdive.Watertemp = 0 AndAlso P.MinTemp(True) > 0 Then
                nowdive.Watertemp = P.MinTemp(True)
            End If
            If nowdive.Airtemp = 0 AndAlso P.MaxTemp(True) > 0 Then
                nowdive.Airtemp = P.MaxTemp(True)
            End If
            If nowdive.CNS = "" AndAlso P.MaxCNS > 0 Then
                nowdive.CNS = P.MaxCNS
            End If
            If (nowdive.PresS = 0 OrElse Not nowdive.PresS.HasValue) AndAlso P.MaxPress1(True) > 0 Then
                nowdive.PresS = P.MaxPress1(True)
            End If
            If (nowdive.PresE = 0 OrElse Not nowdive.PresE.HasValue) AndAlso P.MinPress1(True) > 0 Then
                nowdive.PresE = P.MinPress1(True)
            End If
            ' The first extra tank takes its missing pressures from the second pressure series, by
            ' the same zero-or-missing rule.
            If nowdive.TankList.Count > 0 Then
                If (nowdive.TankList(0).PresS = 0 OrElse Not nowdive.TankList(0).PresS.HasValue) AndAlso P.MaxPress2(True) > 0 Then
                    nowdive.TankList(0).PresS = P.MaxPress2(True)
                End If
            End If
            If nowdive.TankList.Count > 0 Then
                If (nowdive.TankList(0).PresE = 0 OrElse Not nowdive.TankList(0).PresE.HasValue) AndAlso P.MinPress2(True) > 0 Then
                    nowdive.TankList(0).PresE = P.MinPress2(True)
                End If
            End If
            nowdive.Deco = P.DecoDive
            nowdive.ProfileInt = P.Interval

            ' For these two display names the interval is fixed at 10 whatever P.Interval
            ' reported.
            If DevDevice.DeviceName = "EON Steel" OrElse DevDevice.DeviceName = "EON Core" Then
                nowdive.ProfileInt = 10
            End If

            ' Profile 1 is always assigned; profiles 2 to 5 are assigned only when non-empty and
            ' otherwise keep the dive's existing values.
            nowdive.Profile = P.Profile(1)
            If Not P.IsEmptyProfile(2) Then
                nowdive.Profile2 = P.Profile(2)
            End If
            If Not P.IsEmptyProfile(3) Then
                nowdive.Profile3 = P.Profile(3)
            End If
            If Not P.IsEmptyProfile(4) Then
                nowdive.Profile4 = P.Profile(4)
            End If
            If Not P.IsEmptyProfile(5) Then
                nowdive.Profile5 = P.Profile(5)
            End If

            ' Inserting at index 0 reverses block order; LibDC_DownloadComplete numbers dives from
            ' this order.
            m_DiveList.Insert(0, nowdive)

            AddToLog("Parse Dive Complete")

            ' The parser is closed before the buffer is unpinned, so the bytes stay pinned for as
            ' long as the parser holds their address.
            LibParser.CloseParser()
            gch.Free()
            GC.KeepAlive(datapoint)
        Next
        ' Close errors are ignored so the parsed dives still reach LibDC_DownloadComplete.
        Try
            LibDC.CloseDevice()
        Catch ex As Exception

        End Try

        ' These calls keep the wrapper's native-backed objects, the BLE context and the device
        ' reachable until parsing and closing are done.
        GC.KeepAlive(LibDC.m_Device)
        GC.KeepAlive(LibDC.m_Context)
        GC.KeepAlive(BLEContext)
        GC.KeepAlive(DevDevice)

        AddToLog("Parse Complete")
    End Sub

    ''' <summary>
    ''' Parses smart-family blocks with the SmartShared readers, choosing the layout by
    ''' DevInfo.Model, which is the same for every block. Each block is split into a header of the
    ''' layout's fixed size and the profile bytes after it; the header is read only when the block
    ''' is at least that long, and the profile only when longer, otherwise an empty ProfileBuilder
    ''' is used. A block exactly the header size gives a dive with an empty profile; a shorter one
    ''' gives no dive.
    ''' </summary>
    Private Sub ParseSmartData()
        Dim Brand As Alrevo.Import.SmartShared.eBrand = SmartShared.eBrand.Uwatec
        AddToLog("Smart Parse " & DataList.Count & " Dives")

        Dim GalileoHDR As Import.SmartShared.GalileoType
        Dim HeadArr() As Byte
        Dim ProfileArr() As Byte
        ' The device time is DevTime / 2 seconds after midnight at the start of 2000; a DevTime of
        ' 7200 gives one hour past that point. TimeDiff, current local time minus that value, is
        ' computed once from the last clock report and passed to every header reader.
        Dim TimeStampDevice As DateTime = New DateTime(2000, 1, 1, 0, 0, 0)
        Dim TimeDiff As TimeSpan
        TimeStampDevice = TimeStampDevice.AddSeconds(DevClock.DevTime / 2)
        Dim CurrentTimeStamp As DateTime = Now()
        TimeDiff = CurrentTimeStamp.Subtract(TimeStampDevice)
        Dim nowdive As Dive
        Dim Profile As ProfileBuilder
        For Each datapoint As DeviceData In DataList
            Select Case CInt(DevInfo.Model)
                Case 16 'SmartPro
                    If datapoint.BinData.Length >= Import.SmartShared.HeaderSizeSmartPro Then
                        ReDim HeadArr(0 To Import.SmartShared.HeaderSizeSmartPro - 1)
                        Array.Copy(datapoint.BinData, 0, HeadArr, 0, Import.SmartShared.HeaderSizeSmartPro)
                        nowdive = Import.SmartShared.HeaderSmartPro(HeadArr, TimeDiff, Brand)
                    Else
                        nowdive = Nothing
                    End If
                    If datapoint.BinData.Length > Import.SmartShared.HeaderSizeSmartPro Then
                        ReDim ProfileArr(0 To datapoint.BinData.Length - Import.SmartShared.HeaderSizeSmartPro - 1)
                        Array.Copy(datapoint.BinData, Import.SmartShared.HeaderSizeSmartPro, ProfileArr, 0, datapoint.BinData.Length - Import.SmartShared.HeaderSizeSmartPro)
                        Profile = Import.SmartShared.ProfileSmartPro(ProfileArr)
                    Else
                        Profile = New ProfileBuilder
                    End If

                ' GalileoHDR is assigned only in this branch, from the header bytes, and is read
                ' again below to decide how tanks are built.
                Case 17, 21, 25, 32 'Galileo
                    If datapoint.BinData.Length >= Import.SmartShared.HeaderSizeGalileo Then
                        ReDim HeadArr(0 To Import.SmartShared.HeaderSizeGalileo - 1)
                        Array.Copy(datapoint.BinData, 0, HeadArr, 0, Import.SmartShared.HeaderSizeGalileo)
                        GalileoHDR = Import.SmartShared.GetGalileoType(HeadArr)
                        nowdive = Import.SmartShared.HeaderGalileo(HeadArr, TimeDiff, Brand, GalileoHDR)
                    Else
                        nowdive = Nothing
                    End If
                    If datapoint.BinData.Length > Import.SmartShared.HeaderSizeGalileo Then
                        ReDim ProfileArr(0 To datapoint.BinData.Length - Import.SmartShared.HeaderSizeGalileo - 1)
                        Array.Copy(datapoint.BinData, Import.SmartShared.HeaderSizeGalileo, ProfileArr, 0, datapoint.BinData.Length - Import.SmartShared.HeaderSizeGalileo)
                        Profile = Import.SmartShared.ProfileGalileo(ProfileArr, GalileoHDR)
                    Else
                        Profile = New ProfileBuilder
                    End If

                Case 18
                    If datapoint.BinData.Length >= Import.SmartShared.HeaderSizeAladinP12 Then
                        ReDim HeadArr(0 To Import.SmartShared.HeaderSizeAladinP12 - 1)
                        Array.Copy(datapoint.BinData, 0, HeadArr, 0, Import.SmartShared.HeaderSizeAladinP12)
                        nowdive = Import.SmartShared.HeaderAladinNew12(HeadArr, TimeDiff, Brand)
                    Else
                        nowdive = Nothing
                    End If
                    If datapoint.BinData.Length > Import.SmartShared.HeaderSizeAladinP12 Then
                        ReDim ProfileArr(0 To datapoint.BinData.Length - Import.SmartShared.HeaderSizeAladinP12 - 1)
                        Array.Copy(datapoint.BinData, Import.SmartShared.HeaderSizeAladinP12, ProfileArr, 0, datapoint.BinData.Length - Import.SmartShared.HeaderSizeAladinP12)
                        Profile = Import.SmartShared.ProfileAladinNew(ProfileArr)
                    Else
                        Profile = New ProfileBuilder
                    End If

                Case 19
                    If datapoint.BinData.Length >= Import.SmartShared.HeaderSizeAladinP13 Then
                        ReDim HeadArr(0 To Import.SmartShared.HeaderSizeAladinP13 - 1)
                        Array.Copy(datapoint.BinData, 0, HeadArr, 0, Import.SmartShared.HeaderSizeAladinP13)
                        nowdive = Import.SmartShared.HeaderAladinNew13(HeadArr, TimeDiff, Brand)
                    Else
                        nowdive = Nothing
                    End If
                    If datapoint.BinData.Length > Import.SmartShared.HeaderSizeAladinP13 Then
                        ReDim ProfileArr(0 To datapoint.BinData.Length - Import.SmartShared.HeaderSizeAladinP13 - 1)
                        Array.Copy(datapoint.BinData, Import.SmartShared.HeaderSizeAladinP13, ProfileArr, 0, datapoint.BinData.Length - Import.SmartShared.HeaderSizeAladinP13)
                        Profile = Import.SmartShared.ProfileAladinNew(ProfileArr)
                    Else
                        Profile = New ProfileBuilder
                    End If

                Case 20
                    If datapoint.BinData.Length >= Import.SmartShared.HeaderSizeSmartCom Then
                        ReDim HeadArr(0 To Import.SmartShared.HeaderSizeSmartCom - 1)
                        Array.Copy(datapoint.BinData, 0, HeadArr, 0, Import.SmartShared.HeaderSizeSmartCom)
                        nowdive = Import.SmartShared.HeaderSmartCom(HeadArr, TimeDiff, Brand)
                    Else
                        nowdive = Nothing
                    End If
                    If datapoint.BinData.Length > Import.SmartShared.HeaderSizeSmartCom Then
                        ReDim ProfileArr(0 To datapoint.BinData.Length - Import.SmartShared.HeaderSizeSmartCom - 1)
                        Array.Copy(datapoint.BinData, Import.SmartShared.HeaderSizeSmartCom, ProfileArr, 0, datapoint.BinData.Length - Import.SmartShared.HeaderSizeSmartCom)
                        Profile = Import.SmartShared.ProfileSmartCom(ProfileArr)
                    Else
                        Profile = New ProfileBuilder
                    End If

                Case 24, 28
                    If datapoint.BinData.Length >= Import.SmartShared.HeaderSizeSmartTecZ Then
                        ReDim HeadArr(0 To Import.SmartShared.HeaderSizeSmartTecZ - 1)
                        Array.Copy(datapoint.BinData, 0, HeadArr, 0, Import.SmartShared.HeaderSizeSmartTecZ)
                        nowdive = Import.SmartShared.HeaderSmartTecZ(HeadArr, TimeDiff, Brand)
                    Else
                        nowdive = Nothing
                    End If
                    If datapoint.BinData.Length > Import.SmartShared.HeaderSizeSmartTecZ Then
                        ReDim ProfileArr(0 To datapoint.BinData.Length - Import.SmartShared.HeaderSizeSmartTecZ - 1)
                        Array.Copy(datapoint.BinData, Import.SmartShared.HeaderSizeSmartTecZ, ProfileArr, 0, datapoint.BinData.Length - Import.SmartShared.HeaderSizeSmartTecZ)
                        Profile = Import.SmartShared.ProfileSmartTecZ(ProfileArr)
                    Else
                        Profile = New ProfileBuilder
                    End If
                Case Else
                    ' Any model not listed ends parsing of every remaining block, and the close
                    ' below still runs. Dives already inserted are kept.
                    Exit For
            End Select

            ' Blocks shorter than their header size leave nowdive as Nothing and are skipped.
            ' Profiles 1 to 3 are assigned without an emptiness check, and Number set here is
            ' replaced later by the numbering loop in LibDC_DownloadComplete.
            If nowdive IsNot Nothing Then
                nowdive.Tag = datapoint.Fingerprint
                nowdive.Computer = DevDevice.DeviceName
                nowdive.Number = m_DiveList.Count + 1
                nowdive.Profile = Profile.Profile(1)
                nowdive.Profile2 = Profile.Profile(2)
                nowdive.Profile3 = Profile.Profile(3)


                ' The profile's tank with ID 0 supplies the dive's own gas, pressures and PPO2
                ' limits; every other profile tank is appended to TankList.
                If GalileoHDR.Trimix Then
                    For Each Item As Tank In Profile.TankList
                        If Item.ID = 0 Then
                            nowdive.O2 = Item.O2
                            nowdive.He = Item.He
                            nowdive.PresS = Item.PresS
                            nowdive.PresE = Item.PresE
                            nowdive.MaxPPO2 = Item.MaxPPO2
                            nowdive.MinPPO2 = Item.MinPPO2
                        Else
                            nowdive.TankList.Add(Item)
                        End If
                    Next
                Else
                    ' Header tanks that the profile never references are dropped. Index 1 is
                    ' tested and removed before index 0 so that index 1 still means the second
                    ' tank; with TankList [A, B] and TankIDs holding only 2, A is removed and [B]
                    ' remains.
                    If Not Profile.TankIDs.Contains(2) AndAlso nowdive.TankList.Count > 1 Then
                        nowdive.TankList.RemoveAt(1)
                    End If
                    If Not Profile.TankIDs.Contains(1) AndAlso nowdive.TankList.Count > 0 Then
                        nowdive.TankList.RemoveAt(0)
                    End If
                End If

                ' Inserted at the front as in ParseData, so both parsers leave the list in the
                ' same reversed block order.
                m_DiveList.Insert(0, nowdive)
            End If

            GC.KeepAlive(datapoint)
        Next
        ' Close errors are ignored; no buffers were pinned here because the SmartShared readers
        ' take managed arrays.
        Try
            LibDC.CloseDevice()
        Catch ex As Exception

        End Try

        GC.KeepAlive(LibDC.m_Device)
        GC.KeepAlive(LibDC.m_Context)
        GC.KeepAlive(BLEContext)
        GC.KeepAlive(DevDevice)

        AddToLog("Smart Parse Complete")
    End Sub

    Private Sub AddToLog(ByVal Message As String)
    End Sub

    ''' <summary>
    ''' Deletes the current log file, which Download calls right after SetupLibDC has set the
    ''' per-family path; a missing file or a failed delete is ignored.
    ''' </summary>
    Public Sub DeleteLogFile()
        Try
            If File.Exists(m_Logfile) Then
                File.Delete(m_Logfile)
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
