' Implements the OSTC credit-based data flow and the Shearwater connection sequence for a BLE
' dive-computer link. Each OSTC notification is passed to listeners and uses up one transmit
' credit. When CreditsTX falls to MinCredits, a top-up of MaxCredits is written back to the
' device, and CreditsPending ensures only one top-up runs at a time. Outgoing OSTC writes spend
' one CreditsRX each and are refused when none remain. ShearwaterConnect pairs, resolves a fixed
' service and characteristic, waits for a real link, then enables notifications.
Imports Windows.Devices
Imports Windows.Devices.Enumeration
Imports Windows.Foundation
Imports Windows.Storage.Streams
Imports System.Runtime.InteropServices.WindowsRuntime
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.Advertisement
Imports Windows.Devices.Bluetooth.GenericAttributeProfile

Namespace Download

    Partial Public Class BluetoothLE
        Implements IDisposable

        ''' <summary>
        ''' Acts as a flag: 1 while a credit top-up is in flight, 0 otherwise, so overlapping
        ''' notification callbacks cannot each start their own top-up.
        ''' </summary>
        Private CreditsPending As Integer


#Region "PROTECTED FUNCTIONS"


        ' Call-backs from asynchronous looped BLE notify characteristic read
        Private Async Sub OSTC_DATA_TX_Character_ValueChanged(sender As GattCharacteristic, args As GattValueChangedEventArgs) Handles OSTC_DATA_TX_Character.ValueChanged
            Dim RxData As Byte() = args.CharacteristicValue.ToArray

            ' Each notification consumes one credit the device was granted, and DataCounter
            ' accumulates total payload bytes since ShearwaterConnect reset it.
            CreditsTX -= 1
            DataCounter += RxData.Length

            ' Data is delivered to listeners before any top-up is awaited, so a slow credit write
            ' does not delay delivery of this packet.
            RaiseEvent DataReceived(RxData)

            ' A top-up is requested whenever the count is at or below MinCredits and no other
            ' top-up is in progress.
            If CreditsTX <= MinCredits AndAlso System.Threading.Interlocked.Exchange(CreditsPending, 1) = 0 Then
                Try
                    ' OSTCSendCredits traps its own exceptions, and the Finally clears the flag in
                    ' any case so later notifications can trigger the next top-up.
                    Await OSTCSendCredits()
                Finally
                    System.Threading.Interlocked.Exchange(CreditsPending, 0)
                End Try
            End If

        End Sub


#End Region
#Region "PRIVATE FUNCTIONS"


        Private Async Function OSTCSendCredits() As Task(Of GattCommunicationStatus)
            ' MaxCredits is converted with CByte, so it must lie within 0 to 255 or the conversion
            ' throws before the Try is reached.
            Dim CreditData As Byte()
            Dim writeStatus As GattCommunicationStatus

            REM Send credits
            CreditData = {CByte(MaxCredits)}
            Try
                ' Written with response, so the status reflects whether the device accepted the
                ' grant; for example, with CreditsTX at 3, success makes it 3 + MaxCredits, while
                ' failure leaves it at 3.
                writeStatus = Await OSTC_CREDITS_RX_Character.WriteValueAsync(CreditData.AsBuffer, GattWriteOption.WriteWithResponse)
                REM Check for error
                If writeStatus = GattCommunicationStatus.Success Then
                    REM MaxCredits more packets
                    CreditsTX += MaxCredits
                End If

            Catch excp As Exception
                RaiseEvent ErrorReceived("ERROR: OSTC send credits: " & excp.Message)
                ' Exceptions are reported through ErrorReceived and turned into a failure status,
                ' so callers never see an exception from this method.
                writeStatus = GattCommunicationStatus.Unreachable
            End Try

            Return writeStatus

        End Function


        Private Async Function OSTCSendData(Data() As Byte) As Task(Of DeviceStatusEnum)
            Dim GattStatus As GattCommunicationStatus

            Try
                REM Check for credits
                If CreditsRX > 0 Then
                    ' One receive credit is spent per write; with none left, nothing is sent and
                    ' the caller gets DC_STATUS_IO.
                    CreditsRX -= 1
                    REM Send data
                    GattStatus = Await OSTC_DATA_RX_Character.WriteValueAsync(Data.AsBuffer, GattWriteOption.WriteWithoutResponse)
                Else
                    REM Flag as problem..
                    GattStatus = GattCommunicationStatus.Unreachable
                End If
            Catch excp As Exception
                RaiseEvent ErrorReceived("ERROR: OSTC send: " & excp.Message)
                GattStatus = GattCommunicationStatus.Unreachable
            End Try

            REM Check for error
            If GattStatus = GattCommunicationStatus.Success Then
                Return DeviceStatusEnum.DC_STATUS_SUCCESS
            Else
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

        End Function


        Private Async Function ShearwaterConnect(DeviceID As String) As Task(Of DeviceStatusEnum)
            Dim Timeout As Integer
            Dim Status As GattCommunicationStatus
            Dim NotifyStatus As DeviceStatusEnum

            Try
                REM Reset connection data
                GattService = Nothing
                ' Clearing GattService first means an early return cannot leave a service from an
                ' earlier connection in place.
                DataCounter = 0

                REM Connect & pair device
                NotifyStatus = Await ConnectAndPair(DeviceID, PairBLE, UnpairBLE, DevicePairingKinds.ConfirmOnly)

                REM Check for connection error
                If NotifyStatus <> DeviceStatusEnum.DC_STATUS_SUCCESS Then
                    Return NotifyStatus
                End If

                REM List services
                Await ListServices(Nothing)

                REM Get our dedicated service
                GattService = Await GetService(New Guid("fe25c237-0ece-443c-b0aa-e02033e7029d"))

                REM Check service in case of error
                If GattService IsNot Nothing Then
                    RaiseEvent StatusChanged("INFO: Connected to service: " & GattService.Uuid.ToString)
                Else
                    Return DeviceStatusEnum.DC_STATUS_IO
                End If

                REM List characteristics
                Await ListCharacteristics()

                REM Get our dedicated command characteristic
                Shearwater_Character = Await GetCharacteristic(New Guid("27b7570b-359e-45a3-91bb-cf7e70049bd2"))

                REM Check error
                If Shearwater_Character Is Nothing Then
                    Return DeviceStatusEnum.DC_STATUS_IO
                End If

                REM Connecton is async, but we need a REAL connection..
                Timeout = 0
                ' Polls every 100 ms for at most 200 rounds, which gives a limit of about 20
                ' seconds before reporting a timeout.
                While BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected AndAlso Timeout < 200
                    Await Task.Delay(100)
                    Timeout += 1
                End While

                REM Check error
                If BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected Then
                    RaiseEvent StatusChanged("ERROR: Failed to connect to device: " & DeviceID)
                    Return DeviceStatusEnum.DC_STATUS_TIMEOUT
                End If

                REM Enable RX data
                Timeout = 0
                Status = GattCommunicationStatus.Unreachable
                ' The notification subscription is retried up to five times back to back with no
                ' delay; data only arrives from the characteristic once this succeeds.
                While Status <> GattCommunicationStatus.Success AndAlso Timeout < 5
                    Status = Await Shearwater_Character.WriteClientCharacteristicConfigurationDescriptorAsync(GattClientCharacteristicConfigurationDescriptorValue.Notify)
                    Timeout += 1
                End While
                RaiseEvent StatusChanged(String.Format("INFO: Set Notify: {0}: {1}", Shearwater_Character.Uuid, Status.ToString))
                If Status <> GattCommunicationStatus.Success Then
                    Return DeviceStatusEnum.DC_STATUS_IO
                End If

                REM All good, done.
                Return DeviceStatusEnum.DC_STATUS_SUCCESS


            Catch excp As Exception
                RaiseEvent ErrorReceived("ERROR: Shearwater connect: " & excp.Message)
                ' Unexpected exceptions anywhere in the sequence map to DC_STATUS_PROTOCOL, which
                ' separates them from the IO and timeout returns above.
                Return DeviceStatusEnum.DC_STATUS_PROTOCOL
            End Try

        End Function


#End Region


    End Class


End Namespace
