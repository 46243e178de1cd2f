' Pairs with a Bluetooth LE device using a PIN, finds one fixed GATT service and its write and
' read characteristics, waits for the link to come up, then turns on notifications for the read
' characteristic. RatioSendData writes raw bytes to the write characteristic, which RatioConnect
' stores in a shared field, so a successful connect must come first. Both methods return
' DeviceStatusEnum values and report progress or errors through the StatusChanged and
' ErrorReceived events.
Imports Windows.Devices
Imports Windows.Devices.Enumeration
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.Advertisement
Imports Windows.Devices.Bluetooth.GenericAttributeProfile
Imports Windows.Storage.Streams
Imports System.Runtime.InteropServices.WindowsRuntime

Namespace Download
Partial Public Class BluetoothLE
    Implements IDisposable

    Private Async Function RatioConnect(ByVal DeviceID As String) As Task(Of DeviceStatusEnum)
        Dim gattResult As GattCommunicationStatus

        Try
            ' Clears the previous service and the counter, so an attempt that fails early leaves
            ' no stale service from an earlier connection.
            GattService = Nothing
            DataCounter = 0

            ' Connect and pair device
            Dim state = Await Me.ConnectAndPair(DeviceID, PairBLE, UnpairBLE, DevicePairingKinds.ProvidePin)
            ' Any failure from pairing is passed straight back to the caller unchanged.
            If (state <> DeviceStatusEnum.DC_STATUS_SUCCESS) Then
                ' Return error state
                Return state
            End If

            ' Connect to services
            Await Me.ListServices(Nothing)

            ' Connect to service
            GattService = Await Me.GetService(New Guid("49535343-fe7d-4ae5-8fa9-9fafd205e455"))

            ' Notify device has not connected
            If GattService Is Nothing Then
                ' Failed
                Return DeviceStatusEnum.DC_STATUS_IO
            Else
                ' Notify
                RaiseEvent StatusChanged("INFO: Connected to service: " & GattService.Uuid.ToString)
            End If

            ' Connect to characteristics
            Await Me.ListCharacteristics()

            ' Connect to charcteristics
            Ratio_Write_Character = Await Me.GetCharacteristic(New Guid("49535343-8841-43f4-a8d4-ecbe34729bb3"))
            ' Both characteristics must be found; if either is missing, the connection is treated
            ' as an I/O failure.
            Ratio_Read_Character = Await Me.GetCharacteristic(New Guid("49535343-1e4d-4bd9-ba61-23c647249616"))

            ' Check
            If Ratio_Write_Character Is Nothing OrElse Ratio_Read_Character Is Nothing Then
                ' Failed
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            ' Wait until the device is connected
            Dim i As Integer
            i = 0
            ' Polls every 100 ms up to 200 times, so the wait gives up after about 20 seconds
            ' without reaching Connected.
            Do While BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected AndAlso i < 200

                ' Wait
                Await Task.Delay(100)
                i += 1

            Loop
            If BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected Then
                ' Failed check
                RaiseEvent StatusChanged("ERROR: Failed to connect to device: " & DeviceID)
                Return DeviceStatusEnum.DC_STATUS_TIMEOUT
            End If

            ' Enable notifications
            i = 0
            ' Starts with a failing value so the loop body runs at least once.
            gattResult = GattCommunicationStatus.Unreachable
            ' Tries to write the notify descriptor up to five times, and keeps only the last
            ' result for the check below.
            Do While gattResult <> GattCommunicationStatus.Success AndAlso i < 5

                ' Enable notify
                gattResult = Await Ratio_Read_Character.WriteClientCharacteristicConfigurationDescriptorAsync(GattClientCharacteristicConfigurationDescriptorValue.Notify)
                i += 1

            Loop
            ' Set ok
            RaiseEvent StatusChanged(
                String.Format("INFO: Set Notify: {0}: {1}", Ratio_Read_Character.Uuid, gattResult.ToString)
                )
            If gattResult <> GattCommunicationStatus.Success Then
                ' Failed
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            ' Ok
            Return DeviceStatusEnum.DC_STATUS_SUCCESS

        Catch ex As Exception
            ' Failed
            RaiseEvent ErrorReceived("ERROR: Ratio connect: " & ex.Message)
            ' An exception at any step maps to a protocol status after its message is reported.
            Return DeviceStatusEnum.DC_STATUS_PROTOCOL
        End Try

    End Function

    ''' <summary>
    ''' Writes with response, so success means the device acknowledged the write; exceptions and any
    ''' other status both become DC_STATUS_IO.
    ''' </summary>
    Private Async Function RatioSendData(ByVal Data() As Byte) As Task(Of DeviceStatusEnum)
        Dim result As GattCommunicationStatus

        Try
            ' Write data
            result = Await Ratio_Write_Character.WriteValueAsync(Data.AsBuffer, GattWriteOption.WriteWithResponse)
        Catch ex As Exception
            RaiseEvent ErrorReceived("ERROR: Ratio send: " & ex.Message)
            ' Setting Unreachable sends an exception down the same I/O failure return as a
            ' rejected write.
            result = GattCommunicationStatus.Unreachable
        End Try
        If result = GattCommunicationStatus.Success Then
            Return DeviceStatusEnum.DC_STATUS_SUCCESS
        Else
            Return DeviceStatusEnum.DC_STATUS_IO
        End If

    End Function

End Class
End Namespace
