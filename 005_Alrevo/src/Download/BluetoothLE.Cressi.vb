' Opens a connection to the device and sends command bytes to it over Bluetooth LE GATT.
' CressiConnect connects and pairs, finds one GATT service and its write and read characteristics,
' waits for the link to report Connected, then turns on notifications on the read characteristic.
' It keeps the service and both characteristics in shared fields. CressiSendData writes to the
' write characteristic, so it needs a successful CressiConnect first.
Imports System
Imports System.Runtime.InteropServices.WindowsRuntime
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.GenericAttributeProfile
Imports Windows.Foundation
Imports Windows.Storage.Streams

Namespace Download
Partial Public Class BluetoothLE
    Implements IDisposable

    ''' <summary>
    ''' Returns DC_STATUS_SUCCESS only when every step succeeds, and each failed step returns its
    ''' own status. Any exception raises ErrorReceived and returns DC_STATUS_PROTOCOL.
    ''' </summary>
    Private Async Function CressiConnect(DeviceID As String) As Task(Of DeviceStatusEnum)
        Try
            ' Clearing the field first means an early return never leaves behind a service from an
            ' earlier connection.
            GattService = Nothing

            DataCounter = 0

            Dim ConnectResult As DeviceStatusEnum = Await ConnectAndPair(DeviceID, PairBLE, UnpairBLE, Windows.Devices.Enumeration.DevicePairingKinds.ConfirmOnly)
            If ConnectResult <> DeviceStatusEnum.DC_STATUS_SUCCESS Then
                Return ConnectResult
            End If

            Await ListServices()

            GattService = Await GetService(New Guid("6e400001-b5a3-f393-e0a9-e50e24dcca9e"))

            If GattService IsNot Nothing Then
                RaiseEvent StatusChanged("INFO: Connected to service: " + GattService.Uuid.ToString)
            Else
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            Await ListCharacteristics()

            ' Both characteristics are looked up in the service just found, and if either is
            ' missing the result is DC_STATUS_IO.
            Cressi_Write_Character = Await GetCharacteristic(New Guid("6e400002-b5a3-f393-e0a9-e50e24dcca9e"))
            Cressi_Read_Character = Await GetCharacteristic(New Guid("6e400003-b5a3-f393-e0a9-e50e24dcca9e"))

            If Cressi_Write_Character Is Nothing OrElse Cressi_Read_Character Is Nothing Then
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            Dim Attempts As Integer = 0
            ' Checks every 100 ms for up to 200 tries, so it waits about 20 seconds at most before
            ' returning DC_STATUS_TIMEOUT.
            Do While BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected AndAlso Attempts < 200
                Await Task.Delay(100)
                Attempts = Attempts + 1
            Loop

            If BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected Then
                RaiseEvent StatusChanged("ERROR: Failed to connect to device: " + DeviceID)
                Return DeviceStatusEnum.DC_STATUS_TIMEOUT
            End If

            Dim NotifyStatus As GattCommunicationStatus

            'Sometimes it fails to set notify
            'Therefore, try 5 times
            Attempts = 0
            ' Starting at Unreachable makes the loop write at least once. It writes up to 5 times
            ' with no delay between tries.
            NotifyStatus = GattCommunicationStatus.Unreachable
            Do While NotifyStatus <> GattCommunicationStatus.Success AndAlso Attempts < 5
                NotifyStatus = Await Cressi_Read_Character.WriteClientCharacteristicConfigurationDescriptorAsync(GattClientCharacteristicConfigurationDescriptorValue.Notify)
                Attempts = Attempts + 1
            Loop

            RaiseEvent StatusChanged(String.Format("INFO: Set Notify: {0}: {1}", Cressi_Read_Character.Uuid, NotifyStatus.ToString))

            ' Only the status of the last try counts.
            If NotifyStatus <> GattCommunicationStatus.Success Then
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            Return DeviceStatusEnum.DC_STATUS_SUCCESS

        Catch ex As Exception
            RaiseEvent ErrorReceived("ERROR: Cressi connect: " + ex.Message)
            Return DeviceStatusEnum.DC_STATUS_PROTOCOL
        End Try

    End Function

    ''' <summary>
    ''' Returns DC_STATUS_SUCCESS or DC_STATUS_IO. Without a response, Success only means the local
    ''' stack accepted the write.
    ''' </summary>
    Private Async Function CressiSendData(Data As Byte()) As Task(Of DeviceStatusEnum)

        Dim Status As GattCommunicationStatus

        Try
            Status = Await Cressi_Write_Character.WriteValueAsync(Data.AsBuffer, GattWriteOption.WriteWithoutResponse)
        Catch ex As Exception
            RaiseEvent ErrorReceived("ERROR: Cressi send: " + ex.Message)
            Status = GattCommunicationStatus.Unreachable
        End Try

        If Status = GattCommunicationStatus.Success Then
            Return DeviceStatusEnum.DC_STATUS_SUCCESS
        End If

        Return DeviceStatusEnum.DC_STATUS_IO

    End Function


End Class
End Namespace
