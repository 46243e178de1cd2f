' Wraps Windows Runtime Bluetooth LE discovery for a device chosen by manufacturer and device
' name, and reports progress through its StatusChanged event. The constructor fixes both names.
' StartDiscover then builds a fresh advertisement watcher, optionally adds a manufacturer-data
' filter picked by ManufacturerName, and starts it. StopDiscover stops and releases that watcher.
' Connection changes on a BluetoothLEDevice are turned into connected or disconnected status
' messages, and results are exposed through read-only properties backed by private fields.
Imports System.Runtime.InteropServices.WindowsRuntime
Imports System.Windows
Imports Windows.Foundation
Imports Windows.Storage.Streams
Imports Windows.ApplicationModel
Imports Windows.Data.Xml.Dom
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.GenericAttributeProfile
Imports Windows.Devices.Bluetooth.Advertisement
Imports Windows.Devices.Bluetooth.BluetoothError
Imports Windows.Devices.Enumeration
Imports Alrevo.Tools

Namespace Download
Partial Public Class BluetoothLE
    Implements IDisposable

    Public Event DeviceReceived As DeviceReceivedEventHandler
    Public Event DataReceived As DataReceivedEventHandler
    Public Event StatusChanged As StatusChangedEventHandler
    Public Event ErrorReceived As ErrorReceivedEventHandler
    Public Event WriteComplete As WriteCompleteEventHandler

    Public Property OwnerForm As Window
    Public Property PairBLE As Boolean = False
    Public Property UnpairBLE As Boolean = False
    Public ReadOnly Property ManufacturerName As String
    Public ReadOnly Property DeviceName As String

    Public ReadOnly Property EventCompleted As Boolean
        Get
            Return m_EventCompleted
        End Get
    End Property

    Public ReadOnly Property EventResult As DeviceStatusEnum
        Get
            Return m_EventResult
        End Get
    End Property

#Region " Locale Variables "

    Private WithEvents BLEWatcher As BluetoothLEAdvertisementWatcher
    Private BluetoothDevice As BluetoothLEDevice
    Private GattService As GattDeviceService
    Private SearchUnpairedDevices As Boolean

    Private UnpairedDevice As BluetoothLEDevice
    Private BLETimer As Stopwatch

    Private m_EventCompleted As Boolean
    Private m_EventResult As DeviceStatusEnum

    Private OSTC_DATA_RX_Character As GattCharacteristic
    Private OSTC_CREDITS_RX_Character As GattCharacteristic
    Private CreditsTX, CreditsRX As Integer
    Private DataCounter As Integer
    Private MaxCredits, MinCredits As Integer
    Private IsStollmann As Boolean

    Private disposedValue As Boolean

#End Region

    ''' <summary>
    ''' Sets the read-only auto-property backing fields directly; ManufacturerName later decides
    ''' which advertisement filter StartDiscover applies.
    ''' </summary>
    Public Sub New(ManufacturerName As String, DeviceName As String)
        _ManufacturerName = ManufacturerName
        _DeviceName = DeviceName
    End Sub

    Public Shared Function IsSupported() As Boolean
        Return SystemTools.RunsOnWin8()
    End Function

    Public ReadOnly Property BluetoothDeviceName As String
        Get
            ' Returns an empty string rather than Nothing while no device is held, so callers can
            ' display it without a null check.
            If BluetoothDevice IsNot Nothing Then
                Return BluetoothDevice.Name
            End If
            Return ""
        End Get
    End Property

#Region " Bluetooth Discovering "

    Public Sub StartDiscover(ByVal WithFilter As Boolean)

        ' A new watcher is created on every call; because the field is WithEvents, assigning it
        ' moves the Stopped handler onto the new instance.
        BLEWatcher = New BluetoothLEAdvertisementWatcher()

        If WithFilter = True Then

            ' Set manufacturer specific filters
            Select Case ManufacturerName
                ' Only this manufacturer gets a filter, so the watcher reports just advertisements
                ' whose manufacturer data carries company ID &H8F. Every other listed name adds no
                ' filter, so all advertisements pass even though the "with Filter" status is still
                ' raised.
                Case "Heinrichs Weikamp"
                    Dim manufacturerData = New BluetoothLEManufacturerData()
                    manufacturerData.CompanyId = &H8F
                    BLEWatcher.AdvertisementFilter.Advertisement.ManufacturerData.Add(manufacturerData)
                Case "Shearwater"
                Case "Scubapro"
                Case "Suunto"
                Case "Mares"
                Case "Oceanic"
                Case "Aqualung"
                Case "Sherwood"
                Case "Apeks"
                Case "Cressi"
                Case "Ratio"
                Case "McLean"
            End Select

            RaiseEvent StatusChanged("INFO: Searching BLE devices with Filter")

        Else

            RaiseEvent StatusChanged("INFO: Searching BLE devices")

        End If

        BLEWatcher.Start()

    End Sub

    Public Sub StopDiscover()
        ' Returns without doing anything when discovery was never started or has already been
        ' stopped, so repeated calls have no effect.
        If Me.BLEWatcher Is Nothing Then Return
        RaiseEvent StatusChanged("INFO: Stop discovering")
        Me.BLEWatcher.Stop()
        ' Clearing the WithEvents field detaches the Stopped handler and lets the next
        ' StartDiscover begin from a fresh watcher.
        Me.BLEWatcher = Nothing
    End Sub

    Private Sub BLEWatcher_Stopped(sender As BluetoothLEAdvertisementWatcher, args As BluetoothLEAdvertisementWatcherStoppedEventArgs) Handles BLEWatcher.Stopped

    End Sub

#End Region

    Private Sub BluetoothDevice_ConnectionStatusChanged(ByVal sender As BluetoothLEDevice, ByVal args As Object)
        ' Any status other than Connected is reported as a disconnect.
        If sender.ConnectionStatus = BluetoothConnectionStatus.Connected Then
            RaiseEvent StatusChanged("INFO: BLE connected")
        Else
            RaiseEvent StatusChanged("INFO: BLE disconnected")
        End If
    End Sub

End Class
End Namespace
