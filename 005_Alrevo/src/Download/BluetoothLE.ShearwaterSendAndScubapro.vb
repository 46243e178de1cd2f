' Sends byte blocks to Bluetooth LE dive computers and sets up the link for one device kind over
' GATT, mapping each outcome onto DeviceStatusEnum. ScubaproConnect pairs, finds a fixed service
' and two characteristics, waits for the link, and turns on notifications for the read
' characteristic. ScubaproSendData then writes to the write characteristic it found.
' ShearwaterSendData needs Shearwater_Character to already hold a characteristic. Exceptions are
' reported through ErrorReceived and turned into status codes instead of being rethrown.
Imports System.Runtime.InteropServices.WindowsRuntime
Imports Windows.Storage.Streams
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Enumeration
Imports Windows.Devices.Bluetooth.GenericAttributeProfile


Namespace Download
Partial Public Class BluetoothLE
    Implements IDisposable

    ''' <summary>
    ''' Writes without response, so Success only means the write was handed off, not that the device
    ''' acknowledged it.
    ''' </summary>
    Private Async Function ShearwaterSendData(Data As Byte()) As Task(Of DeviceStatusEnum)
        Dim I As GattCommunicationStatus
        Dim buffer As IBuffer

        Try
            buffer = Data.AsBuffer()

            I = Await Shearwater_Character.WriteValueAsync(buffer, GattWriteOption.WriteWithoutResponse)

        Catch ex As Exception
            RaiseEvent ErrorReceived("ERROR: Shearwater send: " & ex.Message)
            ' Setting Unreachable sends any exception, including a missing characteristic, down
            ' the same DC_STATUS_IO path as a failed write.
            I = GattCommunicationStatus.Unreachable

        End Try

        If I = GattCommunicationStatus.Success Then
            Return DeviceStatusEnum.DC_STATUS_SUCCESS
        Else
            Return DeviceStatusEnum.DC_STATUS_IO
        End If

    End Function
    Private Async Function ScubaproConnect(DeviceID As String) As Task(Of DeviceStatusEnum)
        Dim I As Integer
        Dim Status As DeviceStatusEnum
        Dim J As GattCommunicationStatus


        Try
            ' Clearing the service and counter first keeps a failed attempt from leaving a
            ' previous session's service in place.
            GattService = Nothing
            DataCounter = 0

            ' Pairing asks for a PIN, and any status other than success from pairing is handed
            ' back unchanged.
            Status = Await ConnectAndPair(DeviceID, PairBLE, False, DevicePairingKinds.ProvidePin)

            If Status <> DeviceStatusEnum.DC_STATUS_SUCCESS Then
                Return Status
            End If

            Await ListServices(Nothing)

            GattService = Await GetService(New Guid("fdcdeaaa-295d-470e-bf15-04217b7aa0a0"))

            If Not GattService Is Nothing Then
                RaiseEvent StatusChanged("INFO: Connected to service: " & GattService.Uuid.ToString())
            Else
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            Await ListCharacteristics()

            Scubapro_Write_Character = Await GetCharacteristic(New Guid("a188b7dd-debb-449a-852d-c243d46b4b1a"))
            Scubapro_Read_Character = Await GetCharacteristic(New Guid("aa0c68f0-ea9c-493d-8112-62879e72af68"))

            ' Both characteristics are required, since one carries outgoing writes and the other
            ' carries notifications.
            If Scubapro_Write_Character Is Nothing Then
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            If Scubapro_Read_Character Is Nothing Then
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            ' Polls up to 200 times at 100 ms intervals, so it waits about 20 seconds at most
            ' before giving up with DC_STATUS_TIMEOUT.
            For I = 0 To 199
                If BluetoothDevice.ConnectionStatus = BluetoothConnectionStatus.Connected Then
                    Exit For
                End If

                Await Task.Delay(100)
            Next I

            If BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected Then
                RaiseEvent StatusChanged("ERROR: Failed to connect to device: " & DeviceID)
                Return DeviceStatusEnum.DC_STATUS_TIMEOUT
            End If

            ' Set notify

            J = GattCommunicationStatus.Unreachable

            ' Tries up to five times with no pause between attempts, and J keeps the last result
            ' for the check below.
            For I = 0 To 4
                J = Await Scubapro_Read_Character.WriteClientCharacteristicConfigurationDescriptorAsync(GattClientCharacteristicConfigurationDescriptorValue.Notify)

                If J = GattCommunicationStatus.Success Then
                    Exit For
                End If

            Next

            RaiseEvent StatusChanged($"INFO: Set Notify: {Scubapro_Read_Character.Uuid}: {J.ToString()}")

            If J <> GattCommunicationStatus.Success Then
                Return DeviceStatusEnum.DC_STATUS_IO
            Else
                Return DeviceStatusEnum.DC_STATUS_SUCCESS
            End If

        Catch ex As Exception
            ' Exceptions during connect map to DC_STATUS_PROTOCOL, while the send functions map
            ' theirs to DC_STATUS_IO.
            RaiseEvent ErrorReceived("ERROR: Scubapro connect: " & ex.Message)
            Return DeviceStatusEnum.DC_STATUS_PROTOCOL
        End Try

    End Function
    Private Async Function ScubaproSendData(Data As Byte()) As Task(Of DeviceStatusEnum)
        Dim I As GattCommunicationStatus
        Dim buffer As IBuffer

        Try
            buffer = Data.AsBuffer()

            ' Writes with response, so Success means the device acknowledged the write, unlike the
            ' Shearwater send.
            I = Await Scubapro_Write_Character.WriteValueAsync(buffer, GattWriteOption.WriteWithResponse)

        Catch ex As Exception
            RaiseEvent ErrorReceived("ERROR: Scubapro send: " & ex.Message)
            I = GattCommunicationStatus.Unreachable

        End Try

        If I = GattCommunicationStatus.Success Then
            Return DeviceStatusEnum.DC_STATUS_SUCCESS
        Else
            Return DeviceStatusEnum.DC_STATUS_IO
        End If

    End Function

End Class
End Namespace
