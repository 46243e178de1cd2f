' Defines the status codes and event delegates for this part of the BluetoothLE class, plus the
' connect and send steps for one device type. DivesoftConnect pairs through ConnectAndPair, finds
' a fixed GATT service and its write and read characteristics, waits for the link and turns on
' notifications. DivesoftSendData relies on the write characteristic stored by that connect.
' Failures come back as DeviceStatusEnum values and are reported through StatusChanged or
' ErrorReceived rather than thrown.
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices.WindowsRuntime
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Enumeration
Imports Windows.Storage.Streams

Namespace Download
Partial Public Class BluetoothLE
  Implements IDisposable

  ''' <summary>
  ''' Zero means success and one means done; every error code is negative.
  ''' </summary>
  Public Enum DeviceStatusEnum
    DC_STATUS_SUCCESS = 0
    DC_STATUS_DONE = 1
    DC_STATUS_UNSUPPORTED = -1
    DC_STATUS_INVALIDARGS = -2
    DC_STATUS_NOMEMORY = -3
    DC_STATUS_NODEVICE = -4
    DC_STATUS_NOACCESS = -5
    DC_STATUS_IO = -6
    DC_STATUS_TIMEOUT = -7
    DC_STATUS_PROTOCOL = -8
    DC_STATUS_DATAFORMAT = -9
    DC_STATUS_CANCELLED = -10
    ' Names that the connect code and Downloader use for the same states.
    Success = DC_STATUS_SUCCESS
    ''' <summary>
    ''' The aliases reuse existing values, so NoConnection and OutOfRange are both -4 and cannot be
    ''' told apart once returned.
    ''' </summary>
    Connected = DC_STATUS_SUCCESS
    Timeout = DC_STATUS_TIMEOUT
    CouldNotConnect = DC_STATUS_IO
    NoConnection = DC_STATUS_NODEVICE
    OutOfRange = DC_STATUS_NODEVICE
  End Enum

  Public Delegate Sub WriteCompleteEventHandler(ByVal Result As DeviceStatusEnum)
  Public Delegate Sub DataReceivedEventHandler(ByVal Data() As Byte)

#Region "Scanner"
  Public Delegate Sub DeviceReceivedEventHandler(ByVal Name As String, ByVal DeviceID As String, ByVal IsPaired As Boolean)

#End Region


#Region "Device"
  Public Delegate Sub StatusChangedEventHandler(ByVal Message As String)
  Public Delegate Sub ErrorReceivedEventHandler(ByVal Message As String)


  Private Async Function DivesoftConnect(ByVal DeviceID As String) As Task(Of DeviceStatusEnum)
    Try
      GattService = Nothing
      DataCounter = 0

      ' Any non-success result from pairing is passed back to the caller unchanged.
      Dim Result As DeviceStatusEnum = Await ConnectAndPair(DeviceID, PairBLE, UnpairBLE, DevicePairingKinds.ConfirmOnly)
      If Result <> DeviceStatusEnum.DC_STATUS_SUCCESS Then Return Result

      Await ListServices(Nothing)

      GattService = Await GetService(System.Guid.Parse("0000fcef-0000-1000-8000-00805f9b34fb"))
      ' A missing service is reported as an I/O failure, the same code used for missing
      ' characteristics.
      If GattService Is Nothing Then Return DeviceStatusEnum.DC_STATUS_IO
      RaiseEvent StatusChanged("INFO: Connected to service: " & GattService.Uuid.ToString)

      Await ListCharacteristics()

      Divesoft_Write_Character = Await GetCharacteristic(System.Guid.Parse("6e400002-b5a3-f393-e0a9-e50e24dcca9e"))
      Divesoft_Read_Character = Await GetCharacteristic(System.Guid.Parse("6e400003-b5a3-f393-e0a9-e50e24dcca9e"))

      If Divesoft_Write_Character Is Nothing OrElse Divesoft_Read_Character Is Nothing Then Return DeviceStatusEnum.DC_STATUS_IO

      ' Polls at most 200 times with a 100 ms delay, so it waits about 20 seconds before returning
      ' a timeout.
      For Index = 0 To 199
        If BluetoothDevice.ConnectionStatus = BluetoothConnectionStatus.Connected Then Exit For
        Await Task.Delay(100)
      Next
      If BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected Then
        RaiseEvent StatusChanged("ERROR: Failed to connect to device: " & DeviceID)
        Return DeviceStatusEnum.DC_STATUS_TIMEOUT
      End If

      Dim status As GenericAttributeProfile.GattCommunicationStatus = GenericAttributeProfile.GattCommunicationStatus.Unreachable
      ' Makes up to five attempts with no delay between them, and the last status is the one
      ' reported.
      For i = 0 To 4
        status = Await Me.Divesoft_Read_Character.WriteClientCharacteristicConfigurationDescriptorAsync(GenericAttributeProfile.GattClientCharacteristicConfigurationDescriptorValue.Notify)
        If status = GenericAttributeProfile.GattCommunicationStatus.Success Then Exit For
      Next
      RaiseEvent StatusChanged(String.Format("INFO: Set Notify: {0}: {1}", Divesoft_Read_Character.Uuid, status.ToString))
      If status <> GenericAttributeProfile.GattCommunicationStatus.Success Then Return DeviceStatusEnum.DC_STATUS_IO

      Return DeviceStatusEnum.DC_STATUS_SUCCESS
    Catch ex As Exception
      RaiseEvent ErrorReceived("ERROR: Divesoft connect: " & ex.Message)
      Return DeviceStatusEnum.DC_STATUS_PROTOCOL
    End Try
  End Function

  ''' <summary>
  ''' Needs a successful DivesoftConnect first; if the write characteristic is Nothing, the call
  ''' throws inside the Try, which reports the error and returns the I/O code.
  ''' </summary>
  Private Async Function DivesoftSendData(ByVal Data As Byte()) As Task(Of DeviceStatusEnum)
    Dim Status As GenericAttributeProfile.GattCommunicationStatus
    Try
      ' With WriteWithResponse, Success means the device acknowledged the write.
      Status = Await Divesoft_Write_Character.WriteValueAsync(Data.AsBuffer, GenericAttributeProfile.GattWriteOption.WriteWithResponse)
    Catch ex As Exception
      RaiseEvent ErrorReceived("ERROR: Divesoft send: " & ex.Message)
      Status = GenericAttributeProfile.GattCommunicationStatus.Unreachable
    End Try
    If Status = GenericAttributeProfile.GattCommunicationStatus.Success Then Return DeviceStatusEnum.DC_STATUS_SUCCESS
    Return DeviceStatusEnum.DC_STATUS_IO
  End Function

#End Region

End Class
End Namespace
