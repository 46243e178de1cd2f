' Connects to a Bluetooth LE device, finds one GATT service with a write characteristic and a
' notify characteristic, and sends raw bytes through the write characteristic. MaresConnect must
' succeed before MaresSendData, since it sets Mares_Write_Character, Mares_Read_Character and
' GattService. Both methods report failures as DeviceStatusEnum codes rather than throwing.
Imports System.Runtime.InteropServices.WindowsRuntime
Imports System.Threading.Tasks
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.Advertisement
Imports Windows.Devices.Bluetooth.GenericAttributeProfile
Imports Windows.Devices.Enumeration
Imports Windows.Storage.Streams

Namespace Download
Partial Public Class BluetoothLE
    Implements IDisposable

    ''' <summary>
    ''' Each step that fails returns its own code: the pairing result, DC_STATUS_IO for a missing
    ''' service, characteristic or notify setup, and DC_STATUS_TIMEOUT if the link never reports
    ''' connected.
    ''' </summary>
    Private Async Function MaresConnect(DeviceID As String) As Task(Of DeviceStatusEnum)
        Try
            ' Clears state from any earlier session so a failed attempt leaves no stale service
            ' behind.
            GattService = Nothing
            DataCounter = 0

            Dim ConnectStatus As DeviceStatusEnum = Await ConnectAndPair(DeviceID, PairBLE, False, DevicePairingKinds.ConfirmOnly)
            If ConnectStatus <> DeviceStatusEnum.DC_STATUS_SUCCESS Then
                Return ConnectStatus
            End If

            Await ListServices(Nothing)

            GattService = Await GetService(New Guid("544e326b-5b72-c6b0-1c46-41c1bc448118"))
            If GattService IsNot Nothing Then
                RaiseEvent StatusChanged("INFO: Connected to service: " + GattService.Uuid.ToString())
            Else
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            Await ListCharacteristics()

            Mares_Write_Character = Await GetCharacteristic(New Guid("99a91ebd-b21f-1689-bb43-681f1f55e966"))
            Mares_Read_Character = Await GetCharacteristic(New Guid("1d1aae28-d2a8-91a1-1242-9d2973fbe571"))

            If Mares_Write_Character Is Nothing OrElse Mares_Read_Character Is Nothing Then
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            Dim NotSuccessful As Integer = 0
            ' Polls every 100 ms for at most 200 rounds, so it waits about 20 seconds before
            ' giving up.
            While (BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected AndAlso NotSuccessful < 200)
                Await Task.Delay(100)
                NotSuccessful = NotSuccessful + 1
            End While

            If BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected Then
                RaiseEvent StatusChanged("ERROR: Failed to connect to device: " + DeviceID)
                Return DeviceStatusEnum.DC_STATUS_TIMEOUT
            End If

            NotSuccessful = 0
            Dim status As GattCommunicationStatus = GattCommunicationStatus.Unreachable
            ' Status starts as Unreachable so the loop runs at least once; it retries the
            ' subscription up to 5 times with no delay between tries.
            While (status <> GattCommunicationStatus.Success AndAlso NotSuccessful < 5)
                status = Await Mares_Read_Character.WriteClientCharacteristicConfigurationDescriptorAsync(GattClientCharacteristicConfigurationDescriptorValue.Notify)
                NotSuccessful = NotSuccessful + 1
            End While
            ' Reports only the status of the last attempt.
            RaiseEvent StatusChanged($"INFO: Set Notify: {Mares_Read_Character.Uuid}: {status.ToString()}")
            If status <> GattCommunicationStatus.Success Then
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            Return DeviceStatusEnum.DC_STATUS_SUCCESS

        Catch ex As Exception
            RaiseEvent ErrorReceived("ERROR: Mares connect: " + ex.Message)
            Return DeviceStatusEnum.DC_STATUS_PROTOCOL
        End Try
    End Function

    Private Async Function MaresSendData(Data() As Byte) As Task(Of DeviceStatusEnum)
        Dim status As GattCommunicationStatus
        Try
            ' With WriteWithoutResponse the device sends no acknowledgement, so Success means only
            ' that the write went out.
            status = Await Mares_Write_Character.WriteValueAsync(Data.AsBuffer, GattWriteOption.WriteWithoutResponse)
        Catch ex As Exception
            RaiseEvent ErrorReceived("ERROR: Mares send: " + ex.Message)
            ' Maps an exception to a non-success status so it falls through to DC_STATUS_IO below.
            status = GattCommunicationStatus.Unreachable
        End Try

        If status <> GattCommunicationStatus.Success Then
            Return DeviceStatusEnum.DC_STATUS_IO
        Else
            Return DeviceStatusEnum.DC_STATUS_SUCCESS
        End If
    End Function


End Class
End Namespace
