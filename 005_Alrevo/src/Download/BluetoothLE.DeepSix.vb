' Connects to a dive computer over Bluetooth LE and sends it bytes through one GATT
' characteristic. The connect routine runs in a fixed order: pair and connect, find the service by
' UUID, find the characteristic in that service, wait for the link to report Connected, then
' subscribe to notifications. Each failed step returns a status code. The characteristic it stores
' in DeepSix_Character is the one the send routine writes to, so connect must succeed before any
' send.
Imports System.IO.Ports
Imports System.Runtime.InteropServices.WindowsRuntime
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.GenericAttributeProfile
Imports Windows.Devices.Enumeration
Imports System.Threading.Tasks
Imports Windows.Storage.Streams
Imports Windows.UI

Namespace Download
Partial Public Class BluetoothLE
	Implements IDisposable

#Region "Device Interface"

	Private Async Function DeepSixConnect(ByVal DeviceID As String) As Task(Of DeviceStatusEnum)

		Try
			' Clears the previous session's service and resets DataCounter, so an exception before
			' the lookup below cannot leave a stale service in place.
			GattService = Nothing
			DataCounter = 0

			'####################################################################
			'     Connect To The Dive Computer
			'####################################################################
			Dim Status = Await ConnectAndPair(DeviceID, PairBLE, UnpairBLE, DevicePairingKinds.ConfirmOnly)
			If Status <> DeviceStatusEnum.DC_STATUS_SUCCESS Then
				Return Status
			End If

			'####################################################################
			'      Query Service
			'####################################################################

			Await Me.ListServices(Nothing)

			' A missing service ends the connect with an IO status rather than an exception.
			GattService = Await GetService(New Guid("f000ffe0-ab12-45ec-84c8-46483f4626e9"))
			If GattService IsNot Nothing Then
				RaiseEvent StatusChanged("INFO: Connected to service: " & GattService.Uuid.ToString())
			Else
				Return DeviceStatusEnum.DC_STATUS_IO
			End If

			'###################################################################
			'      Find Characteristics
			'###################################################################

			Await ListCharacteristics()

			' The characteristic is looked up in the service found above, so it depends on
			' GattService being set.
			DeepSix_Character = Await GetCharacteristic(New Guid("f000ffe1-ab12-45ec-84c8-46483f4626e9"))

			If DeepSix_Character Is Nothing Then
				Return DeviceStatusEnum.DC_STATUS_IO
			End If

			'###################################################################
			'      Check Device Is Connected
			'###################################################################
			Dim Attempts As Integer = 0
			' Polls every 100 ms for up to 200 tries, which is about 20 seconds, before reporting
			' a timeout.
			Do While BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected AndAlso Attempts < 200
				Await Task.Delay(100)
				Attempts += 1
			Loop

			If BluetoothDevice.ConnectionStatus <> BluetoothConnectionStatus.Connected Then
				RaiseEvent StatusChanged("ERROR: Failed to connect to device: " & DeviceID)
				Return DeviceStatusEnum.DC_STATUS_TIMEOUT
			End If

			'****************************************************************************
			'   Activate BLE Serial Service (DeepSix Dive Computers use a serial charactertic Protocol)

			'###################################################################
			'      Write CCCD
			'###################################################################

			Attempts = 0
			' Starting at Unreachable makes the retry loop run at least once.
			Dim Status5 As GattCommunicationStatus = GattCommunicationStatus.Unreachable

			' Retries the descriptor write up to 5 times with no delay between tries.
			Do While Status5 <> GattCommunicationStatus.Success AndAlso Attempts < 5
				Status5 = Await DeepSix_Character.WriteClientCharacteristicConfigurationDescriptorAsync(GattClientCharacteristicConfigurationDescriptorValue.Notify)
				Attempts += 1
			Loop

			RaiseEvent StatusChanged($"INFO: Set Notify: {DeepSix_Character.Uuid}: {Status5.ToString()}")
			If Status5 <> GattCommunicationStatus.Success Then
				Return DeviceStatusEnum.DC_STATUS_IO
			End If

		Catch ex As Exception
			RaiseEvent ErrorReceived("ERROR: DeepSix connect: " & ex.Message)
			' Thrown failures map to PROTOCOL, while failures the code detects map to IO or
			' TIMEOUT.
			Return DeviceStatusEnum.DC_STATUS_PROTOCOL
		End Try

		Return DeviceStatusEnum.DC_STATUS_SUCCESS
	End Function


	Private Async Function DeepSixSendData(ByVal Data As Byte()) As Task(Of DeviceStatusEnum)

		Dim Status2 As GattCommunicationStatus

		Try
			' With WriteWithResponse, the await finishes only after the device acknowledges the
			' write. An exception becomes Unreachable, so both kinds of failure return IO below.
			Status2 = Await DeepSix_Character.WriteValueAsync(Data.AsBuffer, GattWriteOption.WriteWithResponse)

		Catch ex As Exception
			RaiseEvent ErrorReceived("ERROR: DeepSix send: " & ex.Message)
			Status2 = GattCommunicationStatus.Unreachable
		End Try

		If Status2 <> GattCommunicationStatus.Success Then
			Return DeviceStatusEnum.DC_STATUS_IO
		End If

		Return DeviceStatusEnum.DC_STATUS_SUCCESS

	End Function

#End Region

End Class
End Namespace
