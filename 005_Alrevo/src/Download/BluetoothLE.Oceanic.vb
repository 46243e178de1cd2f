' Connects to an Oceanic device over Bluetooth LE and sends bytes to it. OceanicConnect pairs with
' confirmation only, then finds a GATT service by a fixed UUID and, within it, a write
' characteristic and a read characteristic. It waits for the link to report Connected and then
' turns on notifications for the read characteristic. OceanicSendData writes through the
' characteristic that OceanicConnect stored, so a successful connect must come first.
Imports System.Runtime.InteropServices.WindowsRuntime
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.GenericAttributeProfile
Imports Windows.Devices.Enumeration

Namespace Download
Partial Public Class BluetoothLE
    Implements IDisposable

#Region "Methods"

    ' Oceanic connection handler
    Private Async Function OceanicConnect(DeviceID As String) As Task(Of DeviceStatusEnum)
        ' Any exception in the sequence is raised through ErrorReceived and turned into
        ' DC_STATUS_PROTOCOL, so callers always get a status value.
        Try
            ' Clear service
            GattService = Nothing
            DataCounter = 0

            ' Connect with Pairing
            Dim Result As DeviceStatusEnum = Await ConnectAndPair(DeviceID, PairBLE, UnpairBLE, DevicePairingKinds.ConfirmOnly)
            ' Only a successful pairing goes on; any other result is returned to the caller
            ' unchanged.
            Select Case Result
                Case DeviceStatusEnum.DC_STATUS_SUCCESS
                    ' Continue getting service and characteristics
                Case Else
                    Return Result
            End Select

            ' Get services
            Await ListServices(Nothing)

            ' Get service object
            GattService = Await GetService(New Guid("cb3c4555-d670-4670-bc20-b61dbc851e9a"))

            ' Check the service
            If GattService Is Nothing = False Then
                RaiseEvent StatusChanged("INFO: Connected to service: " & GattService.Uuid.ToString)
            Else
                ' A missing service ends the attempt with DC_STATUS_IO before any characteristic
                ' lookup.
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            ' Get Characteristics
            Await ListCharacteristics()

            ' Get read and write characteristics
            Oceanic_Write_Character = Await GetCharacteristic(New Guid("6606ab42-89d5-4a00-a8ce-4eb5e1414ee0"))
            Oceanic_Read_Character = Await GetCharacteristic(New Guid("a60b8e5c-b267-44d7-9764-837caf96489e"))

            ' Check characteristics
            If (Not Oceanic_Write_Character Is Nothing) AndAlso (Not Oceanic_Read_Character Is Nothing) Then
            Else
                ' Reached when either characteristic lookup returned Nothing; sending and
                ' notifications both need the two of them.
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            ' Wait for connection
            Dim count As Integer
            ' Polls ConnectionStatus every 100 ms and gives up after 200 checks, about 20 seconds
            ' in all, returning DC_STATUS_TIMEOUT.
            While True
                Select Case BluetoothDevice.ConnectionStatus
                    Case BluetoothConnectionStatus.Connected
                        Exit While
                End Select

                If count >= 200 Then
                    RaiseEvent StatusChanged("ERROR: Failed to connect to device: " & DeviceID)
                    Return DeviceStatusEnum.DC_STATUS_TIMEOUT
                End If
                Await Task.Delay(100)
                count += 1
            End While

            ' Attempt to Enable notifications using ClientCharacteristicConfigurationDescriptor
            Dim tries As Integer = 0
            Dim Status As GattCommunicationStatus = GattCommunicationStatus.Unreachable
            ' Writes the descriptor at most five times and stops at the first success; after five
            ' failures Status holds the last failure.
            While Status <> GattCommunicationStatus.Success
                Status = Await Oceanic_Read_Character.WriteClientCharacteristicConfigurationDescriptorAsync(GattClientCharacteristicConfigurationDescriptorValue.Notify)
                tries += 1
                If tries >= 5 Then
                    Exit While
                End If
            End While
            ' The final notify status is reported whether or not it succeeded.
            RaiseEvent StatusChanged(String.Format("INFO: Set Notify: {0}: {1}", Oceanic_Read_Character.Uuid, Status.ToString))
            If Status <> GattCommunicationStatus.Success Then
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            Return DeviceStatusEnum.DC_STATUS_SUCCESS

        Catch ex As System.Exception
            ' Connect has failed, stop trying
            RaiseEvent ErrorReceived("ERROR: Oceanic connect:" & ex.Message)
            Return DeviceStatusEnum.DC_STATUS_PROTOCOL
        End Try
    End Function

    ' Oceanic send handler
    Private Async Function OceanicSendData(Data() As Byte) As Task(Of DeviceStatusEnum)

        Dim Status As GattCommunicationStatus
        Try
            ' If OceanicConnect has not set Oceanic_Write_Character, the call throws and is caught
            ' below. WriteWithoutResponse means Success only shows that the write was sent, not
            ' that the device acknowledged it.
            Status = Await Oceanic_Write_Character.WriteValueAsync(Data.AsBuffer, GattWriteOption.WriteWithoutResponse)

        Catch ex As Exception
            RaiseEvent ErrorReceived("ERROR: Oceanic send: " & ex.Message)
            ' Treating an exception as Unreachable routes it to DC_STATUS_IO below.
            Status = GattCommunicationStatus.Unreachable
        End Try

        If Status = GattCommunicationStatus.Success Then
            Return DeviceStatusEnum.DC_STATUS_SUCCESS
        Else
            Return DeviceStatusEnum.DC_STATUS_IO
        End If
    End Function

#End Region

End Class
End Namespace
