' Connects to a Bluetooth LE device and sets up a credit-based data channel over GATT on either a
' Stollmann or a u-Blox service. It pairs with the device, picks the service, resolves four
' characteristics, waits for the link, subscribes to the credits and data characteristics, sends
' the initial credits, and then waits for credits to come back. Each step depends on fields set by
' the one before it, so the order matters. Failures return a DeviceStatusEnum code rather than
' throwing.
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.GenericAttributeProfile
Imports Windows.Devices.Enumeration

Namespace Download
Partial Public Class BluetoothLE
    Implements IDisposable
    ' BLE Services: Stollmann
    Private Async Function OSTCConnect(DeviceID As String) As Task(Of DeviceStatusEnum)
        Try
            ' Reset
            Me.GattService = Nothing
            ' Resets the counters on every connect so that values from an earlier session can't
            ' satisfy the checks below. MaxCredits (80) is the amount granted after subscribing.
            Me.DataCounter = 0
            Me.CreditsRX = 0
            Me.MinCredits = 30
            Me.MaxCredits = 80

            ' Pairing uses ConfirmOnly. Any status other than success from ConnectAndPair goes
            ' back to the caller unchanged.
            Dim ret = Await Me.ConnectAndPair(DeviceID, Me.PairBLE, False, DevicePairingKinds.ConfirmOnly)
            If ret <> DeviceStatusEnum.DC_STATUS_SUCCESS Then
                Return ret
            End If

            ' Determine services
            Me.IsStollmann = Await Me.ListServices(New Guid("0000fefb-0000-1000-8000-00805f9b34fb")) ' Stollmann
            ' The Stollmann service is used when ListServices finds it. Otherwise the u-Blox
            ' service is requested without a prior check, and a Nothing result leads to
            ' DC_STATUS_IO below.
            If Me.IsStollmann Then
                Me.GattService = Await Me.GetService(New Guid("0000fefb-0000-1000-8000-00805f9b34fb"))    ' Stollmann
            Else
                Me.GattService = Await Me.GetService(New Guid("2456e1b9-26e2-8f83-e744-f34f01e9d701"))    ' u-Blox
            End If
            If Me.GattService IsNot Nothing Then
                RaiseEvent StatusChanged(String.Format("INFO: Connected to {0} service: ", IIf(Me.IsStollmann, "Stollmann", "u-Blox")) & Me.GattService.Uuid.ToString)
            Else
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            ' Read characteristics
            Await Me.ListCharacteristics()

            ' Get characteristics
            Dim _dataTxDescriptorValue As GattClientCharacteristicConfigurationDescriptorValue
            Dim _creditsTxDescriptorValue As GattClientCharacteristicConfigurationDescriptorValue
            ' The subscription modes differ by variant. Stollmann credits TX uses Indicate and
            ' u-Blox uses Notify, while data TX uses Notify in both.
            If Me.IsStollmann Then
                Me.OSTC_DATA_RX_Character = Await Me.GetCharacteristic(New Guid("00000001-0000-1000-8000-008025000000"))   ' ToOstcCharacteristicUuid
                Me.OSTC_DATA_TX_Character = Await Me.GetCharacteristic(New Guid("00000002-0000-1000-8000-008025000000"))   ' FromOstcCharacteristicUuid
                Me.OSTC_CREDITS_RX_Character = Await Me.GetCharacteristic(New Guid("00000003-0000-1000-8000-008025000000"))   ' ToOstcCreditsCharacteristicUuid
                Me.OSTC_CREDITS_TX_Character = Await Me.GetCharacteristic(New Guid("00000004-0000-1000-8000-008025000000"))   ' FromOstcCreditsCharacteristicUuid
                _dataTxDescriptorValue = GattClientCharacteristicConfigurationDescriptorValue.Notify
                _creditsTxDescriptorValue = GattClientCharacteristicConfigurationDescriptorValue.Indicate
            Else
                Me.OSTC_DATA_RX_Character = Await Me.GetCharacteristic(New Guid("2456e1b9-26e2-8f83-e744-f34f01e9d703"))     ' UArtCharacteristicRXUuid
                Me.OSTC_DATA_TX_Character = Await Me.GetCharacteristic(New Guid("2456e1b9-26e2-8f83-e744-f34f01e9d703"))     ' UArtCharacteristicTXUuid
                Me.OSTC_CREDITS_RX_Character = Await Me.GetCharacteristic(New Guid("2456e1b9-26e2-8f83-e744-f34f01e9d704")) ' UArtCharacteristicRXCreditsUuid
                Me.OSTC_CREDITS_TX_Character = Await Me.GetCharacteristic(New Guid("2456e1b9-26e2-8f83-e744-f34f01e9d704")) ' UArtCharacteristicTXCreditsUuid
                _dataTxDescriptorValue = GattClientCharacteristicConfigurationDescriptorValue.Notify
                _creditsTxDescriptorValue = GattClientCharacteristicConfigurationDescriptorValue.Notify
            End If

            ' Check characteristics
            If Me.OSTC_DATA_RX_Character Is Nothing OrElse
                    Me.OSTC_DATA_TX_Character Is Nothing OrElse
                    Me.OSTC_CREDITS_RX_Character Is Nothing OrElse
                    Me.OSTC_CREDITS_TX_Character Is Nothing Then

                ' All four characteristics must resolve. If any one is missing, the method aborts
                ' before any descriptor is written.
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            Dim _characteristicWaitCount = 0
            ' Polls every 100 ms for up to 20 * 10 = 200 rounds, about 20 seconds. If the device
            ' is still not Connected after that, the result is DC_STATUS_TIMEOUT.
            While Me.BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected AndAlso _characteristicWaitCount < 20 * 10
                Await Task.Delay(100)
                _characteristicWaitCount += 1
            End While
            If Me.BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected Then
                RaiseEvent StatusChanged("ERROR: Failed to connect to device: " & DeviceID)
                Return DeviceStatusEnum.DC_STATUS_TIMEOUT
            End If

            ' CreditsTX
            Dim st As GattCommunicationStatus = GattCommunicationStatus.Unreachable
            _characteristicWaitCount = 0
            ' st starts as Unreachable, so the write runs at least once. It is retried up to 5
            ' times back to back with no delay, and only the status of the last attempt is
            ' reported and checked.
            While st <> GattCommunicationStatus.Success AndAlso _characteristicWaitCount < 5
                st = Await Me.OSTC_CREDITS_TX_Character.WriteClientCharacteristicConfigurationDescriptorAsync(_creditsTxDescriptorValue)
                _characteristicWaitCount += 1
            End While

            RaiseEvent StatusChanged(String.Format("INFO: Set {0}: {1}: {2}", IIf(_creditsTxDescriptorValue = GattClientCharacteristicConfigurationDescriptorValue.Indicate, "Indicate", "Notify"), Me.OSTC_CREDITS_TX_Character.Uuid, st.ToString))
            If st <> GattCommunicationStatus.Success Then Return DeviceStatusEnum.DC_STATUS_IO

            ' DataTX
            st = Await Me.OSTC_DATA_TX_Character.WriteClientCharacteristicConfigurationDescriptorAsync(_dataTxDescriptorValue)
            RaiseEvent StatusChanged(String.Format("INFO: Set {0}: {1}: {2}", IIf(_dataTxDescriptorValue = GattClientCharacteristicConfigurationDescriptorValue.Indicate, "Indicate", "Notify"), Me.OSTC_DATA_TX_Character.Uuid, st.ToString))
            If st <> GattCommunicationStatus.Success Then Return DeviceStatusEnum.DC_STATUS_IO

            ' Credits
            st = Await Me.OSTCSendCredits()
            If st = GattCommunicationStatus.Success Then
                RaiseEvent StatusChanged("INFO: Write CREDITS_RX: " & Me.MaxCredits)
                Me.CreditsTX = Me.MaxCredits
            Else
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            ' Wait for credits
            Dim _creditsWaitCount = 0
            ' Waits up to 10 * 10 rounds of 100 ms, about 10 seconds. Because CreditsRX was reset
            ' to 0 above and this method never raises it, the loop ends early only if CreditsRX
            ' turns positive while the method is awaiting.
            While Me.CreditsRX <= 0 AndAlso _creditsWaitCount < 10 * 10
                Await Task.Delay(100)
                _creditsWaitCount += 1
            End While
            If Me.CreditsRX > 0 Then
                Return DeviceStatusEnum.DC_STATUS_SUCCESS
            Else
                RaiseEvent ErrorReceived("ERROR: Did not receive credits")
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

        Catch ex As Exception
            ' Any exception from the awaited calls is reported through ErrorReceived and mapped to
            ' DC_STATUS_PROTOCOL. This keeps it distinct from the IO and TIMEOUT codes returned
            ' for handled failures.
            RaiseEvent ErrorReceived("ERROR: OSTC connect: " & ex.Message)
            Return DeviceStatusEnum.DC_STATUS_PROTOCOL
        End Try

    End Function

End Class
End Namespace
