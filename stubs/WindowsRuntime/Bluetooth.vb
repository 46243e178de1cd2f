' Stand-in for the Windows Runtime (the Windows host): Bluetooth LE, device enumeration and pairing,
' and radios, only the members the program calls. This machine has no Bluetooth radio for the
' program: no radio, paired device or advertisement is ever found.
Imports System.Collections.ObjectModel
Imports Windows.Devices.Bluetooth.GenericAttributeProfile
Imports Windows.Devices.Enumeration
Imports Windows.Foundation
Imports Windows.Storage.Streams

Namespace Windows.Devices.Bluetooth
    Public Enum BluetoothConnectionStatus
        Disconnected
        Connected
    End Enum

    Public Class BluetoothLEDevice
        Implements IDisposable

        Public ReadOnly Property Name As String
        Public ReadOnly Property DeviceId As String
        Public ReadOnly Property ConnectionStatus As BluetoothConnectionStatus
        Public ReadOnly Property DeviceInformation As DeviceInformation
        Public Event ConnectionStatusChanged As TypedEventHandler(Of BluetoothLEDevice, Object)

        Private Sub New()
        End Sub

        Public Shared Function GetDeviceSelector() As String
            Return "System.Devices.Aep.ProtocolId:=""{bb7bb05e-5972-42b5-94fc-76eaa7084d49}"""
        End Function

        ''' <summary>Nothing: no device answers at any address.</summary>
        Public Shared Function FromBluetoothAddressAsync(BluetoothAddress As ULong) As IAsyncOperation(Of BluetoothLEDevice)
            Return New AsyncOperation(Of BluetoothLEDevice)(Nothing)
        End Function

        ''' <summary>Nothing: no device answers to any id.</summary>
        Public Shared Function FromIdAsync(DeviceId As String) As IAsyncOperation(Of BluetoothLEDevice)
            Return New AsyncOperation(Of BluetoothLEDevice)(Nothing)
        End Function

        Public Function GetGattServicesAsync() As IAsyncOperation(Of GattDeviceServicesResult)
            Return New AsyncOperation(Of GattDeviceServicesResult)(New GattDeviceServicesResult)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Windows.Devices.Bluetooth.Advertisement
    Public Class BluetoothLEManufacturerData
        Public Property CompanyId As UShort
    End Class

    Public Class BluetoothLEAdvertisement
        Public ReadOnly Property ManufacturerData As IList(Of BluetoothLEManufacturerData) = New List(Of BluetoothLEManufacturerData)
    End Class

    Public Class BluetoothLEAdvertisementFilter
        Public Property Advertisement As New BluetoothLEAdvertisement
    End Class

    Public Class BluetoothLEAdvertisementReceivedEventArgs
        Public ReadOnly Property BluetoothAddress As ULong
    End Class

    Public Class BluetoothLEAdvertisementWatcherStoppedEventArgs
    End Class

    Public Class BluetoothLEAdvertisementWatcher
        Public Property AdvertisementFilter As New BluetoothLEAdvertisementFilter
        Public Event Received As TypedEventHandler(Of BluetoothLEAdvertisementWatcher, BluetoothLEAdvertisementReceivedEventArgs)
        Public Event Stopped As TypedEventHandler(Of BluetoothLEAdvertisementWatcher, BluetoothLEAdvertisementWatcherStoppedEventArgs)

        ''' <summary>
        ''' Start raises no Received event here, so no advertisement ever arrives, while in Windows
        ''' the watcher begins scanning and raises Received for each advertisement that passes the
        ''' filter.
        ''' </summary>
        Public Sub Start()
        End Sub

        ''' <summary>
        ''' Stopped is raised here before Stop returns, on the caller's thread, while Windows raises
        ''' it from the watcher once scanning has ended.
        ''' </summary>
        Public Sub [Stop]()
            RaiseEvent Stopped(Me, New BluetoothLEAdvertisementWatcherStoppedEventArgs)
        End Sub
    End Class
End Namespace

Namespace Windows.Devices.Bluetooth.GenericAttributeProfile
    Public Enum GattCommunicationStatus
        Success
        Unreachable
        AccessDenied
        NotSupported
    End Enum

    <Flags>
    Public Enum GattCharacteristicProperties
        None = 0
        Read = 2
        WriteWithoutResponse = 4
        Write = 8
        Notify = 16
        Indicate = 32
    End Enum

    Public Enum GattWriteOption
        WriteWithResponse
        WriteWithoutResponse
    End Enum

    Public Enum GattClientCharacteristicConfigurationDescriptorValue
        None
        Notify
        Indicate
    End Enum

    Public Class GattValueChangedEventArgs
        Public ReadOnly Property CharacteristicValue As IBuffer
    End Class

    Public Class GattCharacteristic
        Public ReadOnly Property Uuid As Guid
        Public ReadOnly Property CharacteristicProperties As GattCharacteristicProperties
        Public Event ValueChanged As TypedEventHandler(Of GattCharacteristic, GattValueChangedEventArgs)

        Public Function WriteValueAsync(Value As IBuffer, WriteOption As GattWriteOption) As IAsyncOperation(Of GattCommunicationStatus)
            ' Every write reports Unreachable here and the value goes nowhere, while Windows sends
            ' it to the device and reports how that went.
            Return New AsyncOperation(Of GattCommunicationStatus)(GattCommunicationStatus.Unreachable)
        End Function

        Public Function WriteClientCharacteristicConfigurationDescriptorAsync(Value As GattClientCharacteristicConfigurationDescriptorValue) As IAsyncOperation(Of GattCommunicationStatus)
            Return New AsyncOperation(Of GattCommunicationStatus)(GattCommunicationStatus.Unreachable)
        End Function
    End Class

    Public Class GattCharacteristicsResult
        Public ReadOnly Property Status As GattCommunicationStatus = GattCommunicationStatus.Unreachable
        Public ReadOnly Property Characteristics As IReadOnlyList(Of GattCharacteristic) = New List(Of GattCharacteristic)
    End Class

    Public Class GattDeviceServicesResult
        Public ReadOnly Property Status As GattCommunicationStatus = GattCommunicationStatus.Unreachable
        Public ReadOnly Property Services As IReadOnlyList(Of GattDeviceService) = New List(Of GattDeviceService)
    End Class

    Public Class GattDeviceService
        Implements IDisposable

        Public ReadOnly Property Uuid As Guid

        Public Function GetCharacteristicsAsync() As IAsyncOperation(Of GattCharacteristicsResult)
            Return New AsyncOperation(Of GattCharacteristicsResult)(New GattCharacteristicsResult)
        End Function

        Public Function GetCharacteristicsForUuidAsync(Uuid As Guid) As IAsyncOperation(Of GattCharacteristicsResult)
            Return New AsyncOperation(Of GattCharacteristicsResult)(New GattCharacteristicsResult)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Windows.Devices.Enumeration
    <Flags>
    Public Enum DevicePairingKinds
        None = 0
        ConfirmOnly = 1
        ProvidePin = 4
    End Enum

    Public Enum DevicePairingProtectionLevel
        [Default]
    End Enum

    Public Enum DevicePairingResultStatus
        Paired
        AlreadyPaired
        Failed
    End Enum

    Public Enum DeviceUnpairingResultStatus
        Unpaired
        AlreadyUnpaired
        Failed
    End Enum

    Public Class DeviceInformation
        Public ReadOnly Property Name As String
        Public ReadOnly Property Id As String
        Public ReadOnly Property Pairing As New DeviceInformationPairing

        ''' <summary>An empty collection: no device is paired with this machine.</summary>
        Public Shared Function FindAllAsync(Selector As String) As IAsyncOperation(Of DeviceInformationCollection)
            Return New AsyncOperation(Of DeviceInformationCollection)(New DeviceInformationCollection(New List(Of DeviceInformation)))
        End Function
    End Class

    Public Class DeviceInformationCollection
        Inherits ReadOnlyCollection(Of DeviceInformation)

        Friend Sub New(Devices As IList(Of DeviceInformation))
            MyBase.New(Devices)
        End Sub
    End Class

    Public Class DevicePairingResult
        Public ReadOnly Property Status As DevicePairingResultStatus = DevicePairingResultStatus.Failed
    End Class

    Public Class DeviceUnpairingResult
        Public ReadOnly Property Status As DeviceUnpairingResultStatus = DeviceUnpairingResultStatus.AlreadyUnpaired
    End Class

    Public Class DeviceInformationPairing
        Public ReadOnly Property IsPaired As Boolean
        Public ReadOnly Property IsPairingSupported As Boolean
        Public ReadOnly Property Custom As New DeviceInformationCustomPairing

        Public Function UnpairAsync() As IAsyncOperation(Of DeviceUnpairingResult)
            Return New AsyncOperation(Of DeviceUnpairingResult)(New DeviceUnpairingResult)
        End Function
    End Class

    Public Class DeviceInformationCustomPairing
        Public Event PairingRequested As TypedEventHandler(Of DeviceInformationCustomPairing, DevicePairingRequestedEventArgs)

        Public Function PairAsync(PairingKindsSupported As DevicePairingKinds, MinProtectionLevel As DevicePairingProtectionLevel) As IAsyncOperation(Of DevicePairingResult)
            ' Pairing always fails here and PairingRequested is never raised, so no handler is
            ' asked to accept, while Windows raises it during pairing when the device needs a
            ' confirmation or PIN.
            Return New AsyncOperation(Of DevicePairingResult)(New DevicePairingResult)
        End Function
    End Class

    Public Class DevicePairingRequestedEventDeferral
        Public Sub Complete()
        End Sub
    End Class

    Public Class DevicePairingRequestedEventArgs
        Public ReadOnly Property PairingKind As DevicePairingKinds
        Public ReadOnly Property Pin As String = ""

        Public Sub Accept()
        End Sub

        Public Sub Accept(Pin As String)
        End Sub

        Public Function GetDeferral() As DevicePairingRequestedEventDeferral
            Return New DevicePairingRequestedEventDeferral
        End Function
    End Class
End Namespace

Namespace Windows.Devices.Radios
    Public Enum RadioKind
        Other
        Bluetooth
    End Enum

    Public Enum RadioState
        Off
        [On]
    End Enum

    Public Enum RadioAccessStatus
        Unspecified
        Allowed
    End Enum

    Public Class Radio
        Public ReadOnly Property Kind As RadioKind
        Public ReadOnly Property State As RadioState

        Public Shared Function RequestAccessAsync() As IAsyncOperation(Of RadioAccessStatus)
            ' Access is granted here without asking anyone, while Windows can also report that
            ' radio access was denied.
            Return New AsyncOperation(Of RadioAccessStatus)(RadioAccessStatus.Allowed)
        End Function

        ''' <summary>An empty list: this machine has no radio for the program.</summary>
        Public Shared Function GetRadiosAsync() As IAsyncOperation(Of IReadOnlyList(Of Radio))
            Return New AsyncOperation(Of IReadOnlyList(Of Radio))(New List(Of Radio))
        End Function

        Public Function SetStateAsync(Value As RadioState) As IAsyncOperation(Of RadioAccessStatus)
            _State = Value
            Return New AsyncOperation(Of RadioAccessStatus)(RadioAccessStatus.Allowed)
        End Function
    End Class
End Namespace
