' Sets up a Bluetooth LE link to a device that offers one custom GATT service, and sends raw byte
' packets to it. ApeksConnect pairs with the device, finds the service and its two
' characteristics, and stores them in shared fields. It then waits for the link to report
' Connected and enables notifications on the read characteristic. ApeksSendData writes through the
' stored write characteristic, so ApeksConnect must succeed first. Both methods report their
' result as a DeviceStatusEnum value and raise StatusChanged or ErrorReceived events.
Imports System.Runtime.InteropServices.WindowsRuntime
Imports System.Runtime.Remoting.Contexts
Imports System.Runtime.Remoting.Services
Imports Windows.Devices
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.GenericAttributeProfile
Imports Windows.Devices.Bluetooth.Rfcomm
Imports Windows.Devices.Enumeration
Imports Windows.Devices.Usb
Imports Windows.Foundation
Imports Windows.Networking.Sockets
Imports Windows.Security.Cryptography.Core
Imports Windows.Storage.Streams
Imports Windows.System
Imports Windows.UI.Xaml.Shapes

Namespace Download
    Partial Public Class BluetoothLE
        Implements IDisposable



        Private Async Function ApeksConnect(DeviceID As String) As Task(Of DeviceStatusEnum)

            Try
                ' Clearing the service handle and counter first means a failed attempt cannot
                ' leave a stale handle from an earlier session.
                GattService = Nothing
                DataCounter = 0
                Dim res As DeviceStatusEnum = Await ConnectAndPair(DeviceID, PairBLE, False, DevicePairingKinds.ConfirmOnly)
                If res <> DeviceStatusEnum.DC_STATUS_SUCCESS Then Return res
                Await ListServices(Nothing)
                GattService = Await GetService(New Guid("ca7b0001-f785-4c38-b599-c7c5fbadb034"))
                If GattService Is Nothing Then
                    Return DeviceStatusEnum.DC_STATUS_IO
                Else
                    RaiseEvent StatusChanged("INFO: Connected to service: " & GattService.Uuid.ToString())
                End If
                Await ListCharacteristics()
                Apeks_Write_Character = Await GetCharacteristic(New Guid("ca7b0003-f785-4c38-b599-c7c5fbadb034"))
                Apeks_Read_Character = Await GetCharacteristic(New Guid("ca7b0002-f785-4c38-b599-c7c5fbadb034"))
                ' Both characteristics are needed: one carries outgoing writes, and the other is
                ' subscribed for notifications below.
                If Apeks_Write_Character Is Nothing OrElse Apeks_Read_Character Is Nothing Then
                    Return DeviceStatusEnum.DC_STATUS_IO
                End If
                ' is ussing notify 
                Dim i As Integer = 0
                ' Polls every 100 ms for at most 200 rounds, so the wait for Connected is capped
                ' at about 20 seconds before DC_STATUS_TIMEOUT is returned.
                Do While BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected AndAlso i < 200
                    Await Task.Delay(100)
                    i += 1
                Loop
                If BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected Then
                    RaiseEvent StatusChanged("ERROR: Failed to connect to device: " & DeviceID)
                    Return DeviceStatusEnum.DC_STATUS_TIMEOUT
                End If
                i = 0
                Dim Status As GattCommunicationStatus = GattCommunicationStatus.Unreachable
                ' The descriptor write is retried up to five times with no delay between tries,
                ' and only a Success status ends the loop early.
                Do While Status <> GattCommunicationStatus.Success AndAlso i < 5
                    Status = Await Apeks_Read_Character.WriteClientCharacteristicConfigurationDescriptorAsync(GattClientCharacteristicConfigurationDescriptorValue.Notify)
                    i += 1
                Loop
                RaiseEvent StatusChanged($"INFO: Set Notify: {Apeks_Read_Character.Uuid}: {Status.ToString()}")
                If Status = GattCommunicationStatus.Success Then
                    Return DeviceStatusEnum.DC_STATUS_SUCCESS
                Else
                    Return DeviceStatusEnum.DC_STATUS_IO
                End If
            Catch Ex As Exception
                ' Any exception here maps to DC_STATUS_PROTOCOL, unlike the IO status returned for
                ' a missing service or characteristic.
                RaiseEvent ErrorReceived("ERROR: Apeks connect:" & Ex.Message)
                Return DeviceStatusEnum.DC_STATUS_PROTOCOL
            End Try

        End Function

        Private Async Function ApeksSendData(Data As Byte()) As Task(Of DeviceStatusEnum)
            Dim res As GattCommunicationStatus
            Try
                ' No acknowledgement is requested from the device. If the characteristic was never
                ' set, the exception is caught and the call returns DC_STATUS_IO.
                res = Await Apeks_Write_Character.WriteValueAsync(Data.AsBuffer(), GattWriteOption.WriteWithoutResponse)
            Catch ex As Exception
                RaiseEvent ErrorReceived("ERROR: Apeks send: " & ex.Message)
                res = GattCommunicationStatus.Unreachable
            End Try
            If res = GattCommunicationStatus.Success Then
                Return DeviceStatusEnum.DC_STATUS_SUCCESS
            Else
                Return DeviceStatusEnum.DC_STATUS_IO
            End If
        End Function

    End Class
End Namespace
