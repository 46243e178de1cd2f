' Connects to a device over Bluetooth LE and writes command bytes to it, within the partial
' BluetoothLE class. DeepbluConnect pairs, finds the service and its write and notify
' characteristics, waits for the link, then subscribes to notifications. The characteristic fields
' it stores are shared with DeepbluSendData, so a successful connect must come before any send.
' Failures map to DC_STATUS_IO for missing parts or failed writes, DC_STATUS_TIMEOUT for no link,
' and DC_STATUS_PROTOCOL for exceptions.
Option Strict On
Option Explicit On
Option Infer Off


Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.Advertisement
Imports Windows.Devices.Bluetooth.GenericAttributeProfile
Imports Windows.Devices.Enumeration
Imports Windows.Storage.Streams
Imports System.Runtime.InteropServices.WindowsRuntime
Imports Windows.Security.Cryptography


Namespace Download

Partial Public Class BluetoothLE
    Implements IDisposable


#Region "Deepblu"


    Private Async Function DeepbluConnect(ByVal DeviceID As String) As Task(Of DeviceStatusEnum)
        Try
            ' Clearing these first means a failed attempt leaves GattService as Nothing rather
            ' than a handle from an earlier connection.
            GattService = Nothing
            DataCounter = 0

            'Connect
            Dim LocalStatus As DeviceStatusEnum = Await ConnectAndPair(DeviceID, PairBLE, UnpairBLE, DevicePairingKinds.ConfirmOnly)
            ' A pairing failure status is passed back to the caller unchanged.
            If Not LocalStatus = DeviceStatusEnum.DC_STATUS_SUCCESS Then
                Return LocalStatus
            End If

            'List services
            Await ListServices(Nothing)

            'Get service
            GattService = Await GetService(New Guid("6e400001-b5a3-f393-e0a9-e50e24dcca9e"))

            If GattService Is Nothing Then
                Return DeviceStatusEnum.DC_STATUS_IO
            Else
                RaiseEvent StatusChanged("INFO: Connected to service: " & GattService.Uuid.ToString)
            End If

            'List characteristics
            Await ListCharacteristics()

            'Get characteristics
            Deepblu_Write_Character = Await GetCharacteristic(New Guid("6e400002-b5a3-f393-e0a9-e50e24dcca9e"))
            ' Commands go to the ...0002 characteristic and replies arrive as notifications on
            ' ...0003; both must be found or connecting reports DC_STATUS_IO.
            Deepblu_Read_Character = Await GetCharacteristic(New Guid("6e400003-b5a3-f393-e0a9-e50e24dcca9e"))

            If Deepblu_Write_Character Is Nothing OrElse Deepblu_Read_Character Is Nothing Then
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            'Wait for device to connect
            For i As Integer = 0 To 200 - 1
                ' Polls every 100 ms for up to 200 passes, so the wait lasts at most about 20
                ' seconds.
                If BluetoothDevice.ConnectionStatus = BluetoothConnectionStatus.Connected Then
                    Exit For
                End If
                Await Task.Delay(100)
            Next

            'Check if device is connected
            If BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected Then
                RaiseEvent StatusChanged("ERROR: Failed to connect to device: " & DeviceID)
                Return DeviceStatusEnum.DC_STATUS_TIMEOUT
            End If

            'Allow notifications
            Dim RetStatus As GattCommunicationStatus = GattCommunicationStatus.Unreachable
            ' Subscribing is tried up to five times with no delay between tries, and only the last
            ' status decides the outcome.
            For i As Integer = 0 To 5 - 1
                RetStatus = Await Deepblu_Read_Character.WriteClientCharacteristicConfigurationDescriptorAsync(GattClientCharacteristicConfigurationDescriptorValue.Notify)
                If RetStatus = GattCommunicationStatus.Success Then
                    Exit For
                End If
            Next

            RaiseEvent StatusChanged(String.Format("INFO: Set Notify: {0}: {1}", Deepblu_Read_Character.Uuid, RetStatus.ToString))

            If RetStatus <> GattCommunicationStatus.Success Then
                Return DeviceStatusEnum.DC_STATUS_IO
            End If

            Return DeviceStatusEnum.DC_STATUS_SUCCESS
        Catch ex As Exception
            ' Every exception here, whatever its cause, is reported and mapped to
            ' DC_STATUS_PROTOCOL.
            RaiseEvent ErrorReceived("ERROR: Deepblu connect: " & ex.Message)
            Return DeviceStatusEnum.DC_STATUS_PROTOCOL
        End Try
    End Function


    Private Async Function DeepbluSendData(ByVal Data() As Byte) As Task(Of DeviceStatusEnum)
        Dim RetStatus As GattCommunicationStatus
        Try
            ' WriteWithResponse makes the await finish after the device acknowledges the write, so
            ' the status reflects delivery; calling this before a successful connect throws and
            ' ends as DC_STATUS_IO.
            RetStatus = Await Deepblu_Write_Character.WriteValueAsync(Data.AsBuffer, GattWriteOption.WriteWithResponse)
        Catch ex As Exception
            RaiseEvent ErrorReceived("ERROR: Deepblu send: " & ex.Message)
            ' Treating an exception as unreachable makes it end in DC_STATUS_IO instead of
            ' propagating.
            RetStatus = GattCommunicationStatus.Unreachable
        End Try

        If RetStatus = GattCommunicationStatus.Success Then
            Return DeviceStatusEnum.DC_STATUS_SUCCESS
        Else
            Return DeviceStatusEnum.DC_STATUS_IO
        End If
    End Function


#End Region


End Class

End Namespace
