' Connects to a Bluetooth LE device, finds one GATT service with its write and notify
' characteristics, and turns on notifications; a second method sends bytes through the write
' characteristic. Sending relies on the characteristic that the connect method stores in class
' state, so connect must succeed first. Both methods return a DeviceStatusEnum code instead of
' throwing and report exceptions through ErrorReceived.
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.GenericAttributeProfile
Imports Windows.Devices.Enumeration
Imports Windows.Foundation
Imports Windows.Security.Cryptography
Imports Windows.UI.Core
Imports Windows.UI.Popups
Imports Windows.Storage.Streams
Imports System.Runtime.InteropServices.WindowsRuntime

Namespace Download
Partial Public Class BluetoothLE
    Implements IDisposable

#Region "Enumerations"
#End Region

#Region "Local Variables"
#End Region

#Region "Properties"
#End Region

#Region "Events"
#End Region

#Region "Constructors"
#End Region

#Region "Destructors"
#End Region

#Region "Public Methods"
#End Region

#Region "Private Methods"
    Private Async Function SuuntoConnect(DeviceID As String) As Task(Of DeviceStatusEnum)
        Dim Result As DeviceStatusEnum
        Dim RetryCount As Integer

        Try
            ' Resets state shared with the rest of the class before reconnecting, so an early
            ' return leaves no service from an earlier connection.
            GattService = Nothing
            DataCounter = 0

            ' Any result other than success from ConnectAndPair is handed straight back to the
            ' caller unchanged.
            Result = Await ConnectAndPair(DeviceID, PairBLE, False, DevicePairingKinds.ConfirmOnly)
            If Result <> DeviceStatusEnum.DC_STATUS_SUCCESS Then Return Result  ' Connect to device

            Await ListServices(Nothing) ' Get services (for debugging purposes)

            ' A missing service is reported as an I/O status rather than raised as an error.
            GattService = Await GetService(New Guid("98ae7120-e62e-11e3-badd-0002a5d5c51b"))  ' Check if service is available
            If GattService IsNot Nothing Then
                RaiseEvent StatusChanged("INFO: Connected to service: " & GattService.Uuid.ToString)
            Else
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            Await ListCharacteristics()

            Suunto_Write_Character = Await GetCharacteristic(New Guid("c6339440-e62e-11e3-a5b3-0002a5d5c51b")) ' Check if write characteristic is available

            Suunto_Read_Character = Await GetCharacteristic(New Guid("d0fd6b80-e62e-11e3-a2e9-0002a5d5c51b")) ' Check if notify characteristic is available

            ' Both characteristics are required; if either lookup returns Nothing, the connection
            ' counts as an I/O failure.
            If Suunto_Write_Character Is Nothing OrElse Suunto_Read_Character Is Nothing Then
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            Dim Status As GattCommunicationStatus

            RetryCount = 0
            ' Polls every 100 ms for at most 200 rounds, so it waits about 20 seconds for the link
            ' before returning a timeout status.
            Do While BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected AndAlso RetryCount < 200
                Await Task.Delay(100)
                RetryCount += 1
            Loop
            If BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected Then
                RaiseEvent StatusChanged("ERROR: Failed to connect to device: " & DeviceID)
                Return DeviceStatusEnum.DC_STATUS_TIMEOUT
            End If

            RetryCount = 0
            ' Starting at Unreachable makes the loop run at least once; the Notify descriptor
            ' write is tried up to 5 times with no delay between attempts.
            Status = GattCommunicationStatus.Unreachable
            Do While Status <> GattCommunicationStatus.Success AndAlso RetryCount < 5
                Status = Await Suunto_Read_Character.WriteClientCharacteristicConfigurationDescriptorAsync(GattClientCharacteristicConfigurationDescriptorValue.Notify)
                RetryCount += 1
            Loop
            ' Reports the final descriptor status whether or not it succeeded.
            RaiseEvent StatusChanged(String.Format("INFO: Set Notify: {0}: {1}", Suunto_Read_Character.Uuid, Status.ToString))

            If Status <> GattCommunicationStatus.Success Then
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            Return DeviceStatusEnum.DC_STATUS_SUCCESS
        Catch ex As Exception
            RaiseEvent ErrorReceived("ERROR: Suunto connect: " & ex.Message)
            Return DeviceStatusEnum.DC_STATUS_PROTOCOL
        End Try
    End Function

    Private Async Function SuuntoSendData(Data() As Byte) As Task(Of DeviceStatusEnum)
        Dim Status As GattCommunicationStatus
        Try
            ' With WriteWithoutResponse the device sends no acknowledgement, so Success only means
            ' the local stack accepted the write.
            Status = Await Suunto_Write_Character.WriteValueAsync(Data.AsBuffer(), GattWriteOption.WriteWithoutResponse)
        Catch ex As Exception
            RaiseEvent ErrorReceived("ERROR: Suunto send: " & ex.Message)
            ' Folding exceptions into Unreachable makes them return the same I/O status as a
            ' failed write.
            Status = GattCommunicationStatus.Unreachable
        End Try
        If Status = GattCommunicationStatus.Success Then
            Return DeviceStatusEnum.DC_STATUS_SUCCESS
        Else
            Return DeviceStatusEnum.DC_STATUS_IO
        End If
    End Function
#End Region

#Region "Event Handlers"
#End Region

#Region "IDisposable Support"
#End Region
End Class
End Namespace
