' Connects to a device over Bluetooth LE and sends it bytes. McLeanConnect pairs, finds one GATT
' service by a fixed UUID, and stores its write and read characteristics in the shared
' McLean_Write_Character and McLean_Read_Character fields. It then waits for the link and
' subscribes to notifications on the read characteristic. McLeanSendData writes through the stored
' write characteristic, so it depends on an earlier successful McLeanConnect. Both report outcomes
' as DeviceStatusEnum values and report errors through events instead of throwing.
Imports System.Runtime.InteropServices.WindowsRuntime
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.GenericAttributeProfile

Namespace Download
Partial Public Class BluetoothLE
    Implements IDisposable

#Region "McLean..."


    ''' <summary>
    ''' Returns DC_STATUS_SUCCESS only after pairing, the service, both characteristics and
    ''' notification setup all succeed, and any exception becomes DC_STATUS_PROTOCOL. The steps must
    ''' run in this order because each one uses what the step before it stored.
    ''' </summary>
    Private Async Function McLeanConnect(DeviceID As String) As Task(Of DeviceStatusEnum)
        Try
            Dim status As DeviceStatusEnum

            'clean up
            GattService = Nothing

            'reset counter
            Me.DataCounter = 0

            ' connect bluetooth + pair device
            status = Await ConnectAndPair(DeviceID, PairBLE, UnpairBLE, Windows.Devices.Enumeration.DevicePairingKinds.ConfirmOnly)
            ' A pairing failure status is passed straight back to the caller unchanged.
            If status <> DeviceStatusEnum.DC_STATUS_SUCCESS Then Return status

            ' list all services from device
            Await ListServices(Nothing)

            ' Get service
            GattService = Await GetService(New Guid("49535343-fe7d-4ae5-8fa9-9fafd205e455"))
            If GattService IsNot Nothing Then
                RaiseEvent StatusChanged("INFO: Connected to service: " & GattService.Uuid.ToString)
            Else
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            'List characteristic
            Await ListCharacteristics()

            'Get write characteristic
            Me.McLean_Write_Character = Await GetCharacteristic(New Guid("49535343-8841-43f4-a8d4-ecbe34729bb3"))

            ' get read characteristic
            McLean_Read_Character = Await GetCharacteristic(New Guid("49535343-1e4d-4bd9-ba61-23c647249616"))

            ' check if we got write and read characteristic
            If McLean_Write_Character Is Nothing OrElse McLean_Read_Character Is Nothing Then
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            ' Start reading with notifications
            Dim timeout As Integer = 0
            ' Polls every 100 ms up to 200 times, so it waits at most about 20 seconds for the
            ' device to report Connected.
            While BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected AndAlso timeout < 200
                Await Task.Delay(100)
                timeout += 1
            End While

            ' connected ?
            If BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected Then
                RaiseEvent StatusChanged("ERROR: Failed to connect to device: " & DeviceID)
                Return DeviceStatusEnum.DC_STATUS_TIMEOUT
            End If

            ' set to notify
            Dim communicationStatus As GattCommunicationStatus
            timeout = 0

            ' Starting from a non-Success value makes the loop below run at least once.
            communicationStatus = GattCommunicationStatus.Unreachable

            ' Tries to enable notifications up to 5 times, and only the last attempt's status
            ' decides the result.
            While communicationStatus <> GattCommunicationStatus.Success AndAlso timeout < 5

                communicationStatus = Await McLean_Read_Character.WriteClientCharacteristicConfigurationDescriptorAsync(GattClientCharacteristicConfigurationDescriptorValue.Notify)

                timeout = timeout + 1
            End While

            RaiseEvent StatusChanged($"INFO: Set Notify: {McLean_Read_Character.Uuid}: {communicationStatus.ToString}")

            If communicationStatus <> GattCommunicationStatus.Success Then
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            Return DeviceStatusEnum.DC_STATUS_SUCCESS

        Catch ex As Exception
            RaiseEvent ErrorReceived("ERROR: McLean connect: " & ex.Message)
            Return DeviceStatusEnum.DC_STATUS_PROTOCOL
        End Try
    End Function

    ''' <summary>
    ''' WriteWithResponse makes the returned status reflect the device's acknowledgement. If
    ''' McLeanConnect never set the write characteristic, the call throws and is caught below.
    ''' </summary>
    Private Async Function McLeanSendData(Data() As Byte) As Task(Of DeviceStatusEnum)
        Dim communicationStatus As GattCommunicationStatus

        Try
            communicationStatus = Await McLean_Write_Character.WriteValueAsync(Data.AsBuffer, GattWriteOption.WriteWithResponse)
        Catch ex As Exception
            RaiseEvent ErrorReceived("ERROR: McLean send: " & ex.Message)
            ' Treating exceptions as Unreachable sends them through the same DC_STATUS_IO return
            ' as a failed write.
            communicationStatus = GattCommunicationStatus.Unreachable
        End Try

        If communicationStatus = GattCommunicationStatus.Success Then
            Return DeviceStatusEnum.DC_STATUS_SUCCESS
        End If
        Return DeviceStatusEnum.DC_STATUS_IO
    End Function

#End Region

End Class
End Namespace
