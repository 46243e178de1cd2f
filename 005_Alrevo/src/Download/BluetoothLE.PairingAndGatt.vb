' Connects to a Bluetooth LE device by its id, optionally pairs or unpairs it, and checks that its
' GATT services can be reached, reporting each step through StatusChanged. ConnectAndPair stores
' the opened device in the shared BluetoothDevice field, which ListServices, GetService and
' Unpairing then read. ListCharacteristics and GetCharacteristic read the GattService field
' instead, so a service must be assigned there before they can return anything. Pairing uses
' custom pairing, and its PairingRequested handler either accepts the request directly or asks the
' user for a PIN. MillisecondsLeft reads BLETimer to report the time remaining in a one-minute
' window.
Imports Windows.Devices.Enumeration
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.Rfcomm
Imports Windows.Devices.Bluetooth.GenericAttributeProfile
Imports Windows.Storage.Streams
Imports System.Threading.CancellationTokenSource
Imports System.Security.Cryptography

Namespace Download
Partial Public Class BluetoothLE
    Implements IDisposable
    ''' <summary>
    ''' Handles the PairingRequested event that ConnectAndPair attaches for the duration of
    ''' PairAsync, logging the requested kind and the pin the system supplies.
    ''' </summary>
    Private Async Sub CustomPairing_PairingRequested(sender As DeviceInformationCustomPairing, args As DevicePairingRequestedEventArgs)
        RaiseEvent StatusChanged("INFO: Custom Pairing Kind: " + [Enum].GetName(GetType(DevicePairingKinds), args.PairingKind))
        RaiseEvent StatusChanged("INFO: Custom Pairing Pin: " + args.Pin)

        ' Any kind other than ProvidePin, for example ConfirmOnly, is accepted at once without
        ' asking the user.
        If args.PairingKind <> DevicePairingKinds.ProvidePin Then
            args.Accept()
        Else
            Try
                If Not OwnerForm Is Nothing Then
                    ' The deferral keeps the pairing request open while the dialog runs on the
                    ' owner form's dispatcher. Complete is called whether or not a PIN was typed,
                    ' and an empty entry leaves the request unaccepted.
                    Dim deferral As DevicePairingRequestedEventDeferral = args.GetDeferral()
                    Await OwnerForm.Dispatcher.InvokeAsync(
                    Sub()
                        Dim fpin As String = InputBox("Enter the PIN Code which is displayed on the device:", "PIN Code")
                        If fpin <> "" Then
                            args.Accept(fpin)
                        End If
                        deferral.Complete()
                    End Sub)
                Else
                    ' Without an owner form the dialog is shown on the current thread and no
                    ' deferral is taken.
                    Dim cpin As String = InputBox("Enter the PIN Code which is displayed on the device:", "PIN Code")
                    If cpin <> "" Then
                        args.Accept(cpin)
                    End If
                End If
            Catch ex As Exception
                ' Exceptions happen at start of pairing {they seem to be normal, even in microsoft examples}
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Opens the device and returns a DeviceStatusEnum. When Unpair is set, only unpairing is done.
    ''' When Pair is set, the device is paired first, then its GATT services are queried. At most
    ''' two attempts are made, within a 60-second budget.
    ''' </summary>
    Private Async Function ConnectAndPair(DeviceID As String, Optional Pair As Boolean = False, Optional Unpair As Boolean = False, Optional PairingKinds As DevicePairingKinds = DevicePairingKinds.ConfirmOnly) As Task(Of DeviceStatusEnum)
        Dim TimeStamp1 As Date = Date.Now
        Dim CustomPairing As DeviceInformationCustomPairing = Nothing

        BluetoothDevice = Await BluetoothLEDevice.FromIdAsync(DeviceID)
        If BluetoothDevice Is Nothing Then Return DeviceStatusEnum.NoConnection
        AddHandler BluetoothDevice.ConnectionStatusChanged, AddressOf BluetoothDevice_ConnectionStatusChanged

        If Unpair Then
            ' Unpairing takes precedence over Pair. It runs only after BluetoothDevice has been
            ' assigned, because Unpairing reads that field.
            Return Await Unpairing(DeviceID)
        End If

        ' According to Microsoft, it is very possible to get a OperationAborted
        ' (which may result in a Access Denied) here because of the interaction
        ' with Bluetooth stack in the OS. Therefore, try it at least twice and
        ' delay one second before failing {btw, "Access Denied is a common error when
        ' the device was unpaired (removed) from Windows, but Windows thinks it is still}
        For i = 1 To 2
            ' The budget is measured from the start of the call. For example, if a first PairAsync
            ' took 61 seconds and the loop retried, the second pass returns Timeout before trying
            ' again.
            If TimeStamp1.AddSeconds(60) < Date.Now Then Return DeviceStatusEnum.Timeout

            If Pair Then
                Dim cpa As DeviceInformationPairing = BluetoothDevice.DeviceInformation.Pairing
                ' A device that is already paired skips pairing and goes straight to the GATT
                ' check.
                If cpa.IsPaired = True Then
                ElseIf cpa.IsPairingSupported Then
                    RaiseEvent StatusChanged("INFO: Pairing is supported")
                    CustomPairing = cpa.Custom
                    AddHandler CustomPairing.PairingRequested, AddressOf CustomPairing_PairingRequested

                    ' Careful: Once PairAsync is called, make sure to do an unpairing
                    Dim pr As DevicePairingResult
                    Try
                        pr = Await cpa.Custom.PairAsync(PairingKinds, DevicePairingProtectionLevel.Default)
                        ' The handler is detached on both success and failure, so a later attempt
                        ' does not attach it a second time.
                        RemoveHandler CustomPairing.PairingRequested, AddressOf CustomPairing_PairingRequested
                    Catch ex As Exception
                        pr = Nothing
                        RemoveHandler CustomPairing.PairingRequested, AddressOf CustomPairing_PairingRequested
                        RaiseEvent StatusChanged("ERROR: Cannot pair: " + ex.Message)
                    End Try
                    If pr Is Nothing Then Return DeviceStatusEnum.CouldNotConnect

                    ' Paired and AlreadyPaired leave the loop and report Connected without
                    ' querying GATT. Failed returns CouldNotConnect, and any other status falls
                    ' through to the GATT check.
                    Select Case pr.Status
                        Case DevicePairingResultStatus.Paired
                            RaiseEvent StatusChanged(pr.Status.ToString)
                            Exit For
                        Case DevicePairingResultStatus.AlreadyPaired
                            RaiseEvent StatusChanged(pr.Status.ToString + String.Format(" {0}", i))
                            Exit For
                        Case Else
                            RaiseEvent StatusChanged(pr.Status.ToString + String.Format(" {0}", i))
                            If pr.Status = DevicePairingResultStatus.Failed Then Return DeviceStatusEnum.CouldNotConnect
                    End Select
                Else
                    ' Pairing was requested, but the device cannot be paired.
                    Return DeviceStatusEnum.NoConnection
                End If
            End If

            ' A successful service query is what counts as connected when no pairing result ended
            ' the loop earlier.
            Dim gdsr As GattDeviceServicesResult = Await BluetoothDevice.GetGattServicesAsync
            Select Case gdsr.Status
                Case GattCommunicationStatus.Success
                    RaiseEvent StatusChanged("CONNECTED")
                    Exit For
                Case Else
                    ' Retry
                    Try
                        ' If pairing was attempted in this call, it is undone before retrying or
                        ' failing. Errors from unpairing are ignored.
                        If Not CustomPairing Is Nothing Then Await BluetoothDevice.DeviceInformation.Pairing.UnpairAsync()
                    Catch ex As Exception
                    End Try
                    ' AccessDenied is the only status that is retried. On the first pass the
                    ' thread sleeps one second and loops, and on the second pass the call returns
                    ' CouldNotConnect.
                    If gdsr.Status = GattCommunicationStatus.AccessDenied Then
                        RaiseEvent StatusChanged(gdsr.Status.ToString + String.Format(" {0}", i))
                        If i = 2 Then Return DeviceStatusEnum.CouldNotConnect
                        System.Threading.Thread.Sleep(1000)
                    Else
                        RaiseEvent StatusChanged(gdsr.Status.ToString + String.Format(" {0}", i))
                        ' Other statuses end the call at once: NotSupported maps to NoConnection,
                        ' Unreachable to OutOfRange, and anything else to CouldNotConnect.
                        If gdsr.Status = GattCommunicationStatus.NotSupported Then Return DeviceStatusEnum.NoConnection
                        If gdsr.Status = GattCommunicationStatus.Unreachable Then Return DeviceStatusEnum.OutOfRange
                        Return DeviceStatusEnum.CouldNotConnect
                    End If
            End Select
        Next i

        ' Formats the remaining time as minutes and seconds. For example, with 44,500 ms left,
        ' 44500 \ 60000 = 0 and (44500 \ 1000) Mod 60 = 44, giving "CONNECTED to 00:44".
        RaiseEvent StatusChanged(String.Format("CONNECTED to {0:d2}:{1:d2}", MillisecondsLeft() \ 60000, (MillisecondsLeft() \ 1000) Mod 60))
        Return DeviceStatusEnum.Connected
    End Function

    Private Async Function Unpairing(DeviceID As String) As Task(Of DeviceStatusEnum)
        ' Every status except Failed, including the case where the device was not paired, is
        ' reported as Success.
        Dim Result As DeviceUnpairingResult = Await BluetoothDevice.DeviceInformation.Pairing.UnpairAsync()
        RaiseEvent StatusChanged("INFO: Unpairing " & DeviceID & ": " & Result.Status.ToString)
        If Result.Status = DeviceUnpairingResultStatus.Failed Then Return DeviceStatusEnum.CouldNotConnect
        Return DeviceStatusEnum.Success
    End Function

    ''' <summary>Milliseconds left of the one-minute search for an unpaired device.</summary>
    Private Function MillisecondsLeft() As Long
        ' Without a timer no time is reported as left.
        If BLETimer Is Nothing Then Return 0
        ' The result is clamped at zero once more than 60,000 ms have elapsed.
        Return Math.Max(0, 60000 - BLETimer.ElapsedMilliseconds)
    End Function

    ''' <summary>
    ''' Logs every service of the connected device and returns True if any service UUID equals
    ''' CheckForUUID. The loop does not stop at a match, so the full list is always reported. It
    ''' returns False when there is no device or the query fails.
    ''' </summary>
    Private Async Function ListServices(Optional CheckForUUID As Guid = Nothing) As Task(Of Boolean)
        Dim res As Boolean = False
        If Not BluetoothDevice Is Nothing Then
            Dim gdsr As GattDeviceServicesResult = Await BluetoothDevice.GetGattServicesAsync
            If gdsr.Status = GattCommunicationStatus.Success Then
                Dim services As IReadOnlyList(Of GattDeviceService) = gdsr.Services
                RaiseEvent StatusChanged("INFO: " + CStr(services.Count) + " services found")
                For Each service As GattDeviceService In services
                    If service.Uuid = CheckForUUID Then
                        res = True
                    End If
                    RaiseEvent StatusChanged("INFO: " + service.Uuid.ToString)
                Next
            Else
                RaiseEvent StatusChanged("ERROR: Cannot list services: " + [Enum].GetName(GetType(GattCommunicationStatus), gdsr.Status))
            End If
        End If

        Return res
    End Function

    ''' <summary>
    ''' Logs each characteristic of GattService with its property text. It returns Nothing when
    ''' GattService is unset or the query fails, and otherwise returns the list.
    ''' </summary>
    Private Async Function ListCharacteristics() As Task(Of IReadOnlyList(Of GattCharacteristic))
        Dim ch As IReadOnlyList(Of GattCharacteristic) = Nothing
        If Not GattService Is Nothing Then
            Dim gcr As GattCharacteristicsResult = Await GattService.GetCharacteristicsAsync()
            If gcr.Status = GattCommunicationStatus.Success Then
                ch = gcr.Characteristics
                RaiseEvent StatusChanged("INFO: " + CStr(ch.Count) + " characteristics found")
                For Each ch1 As GattCharacteristic In ch
                    RaiseEvent StatusChanged("INFO: " + ch1.Uuid.ToString + " (" + GetCharacteristicProperties(ch1) + ")")
                Next
            Else
                RaiseEvent StatusChanged("ERROR: Cannot list characteristics: " + [Enum].GetName(GetType(GattCommunicationStatus), gcr.Status))
            End If
        End If
        Return ch
    End Function

    Private Async Function GetService(UUID As Guid) As Task(Of GattDeviceService)
        ' Returns the first service of BluetoothDevice whose Uuid matches. If none matches, it
        ' reports the UUID and returns Nothing. The caller must have connected first, because
        ' BluetoothDevice is used without a check.
        Dim gdsr As GattDeviceServicesResult = Await BluetoothDevice.GetGattServicesAsync()
        For Each service As GattDeviceService In gdsr.Services
            If service.Uuid = UUID Then
                Return service
            End If
        Next
        RaiseEvent StatusChanged("ERROR: Service not found: " + UUID.ToString)
        Return Nothing
    End Function

    Private Async Function GetCharacteristic(UUID As Guid) As Task(Of GattCharacteristic)
        If Not GattService Is Nothing Then
            ' Only the first characteristic with the given UUID is returned. Nothing is returned
            ' when GattService is unset or no characteristic matches.
            Dim gcr As GattCharacteristicsResult = Await GattService.GetCharacteristicsForUuidAsync(UUID)
            Dim chs As IReadOnlyList(Of GattCharacteristic) = gcr.Characteristics
            If chs.Count > 0 Then
                Return chs(0)
            Else
                RaiseEvent StatusChanged("ERROR: Characteristic not found: " + UUID.ToString)
            End If
        End If
        Return Nothing
    End Function

End Class
End Namespace
