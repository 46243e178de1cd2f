' Connects over Bluetooth LE only when the descriptor selects BLE and BluetoothLE reports support,
' otherwise yields DC_STATUS_UNSUPPORTED; every path raises BLEConnectionCompleted with the status
' before returning it.
Option Explicit On
Imports Alrevo
Imports Newtonsoft.Json
Imports ThoughtWorks.QRCode.Codec
Imports System.Data.SQLite

Namespace Alrevo.Download
	Partial Public Class LibdivecomputerIO

		Public Async Function ConnectBLEAsync(descriptor As LibdivecomputerDescriptor, address As String) As Task(Of Libdivecomputer.DeviceStatusEnum)
			Dim status As Libdivecomputer.DeviceStatusEnum

			If descriptor.SelectedTransport = LibdivecomputerDescriptor.dc_transport_t.DC_TRANSPORT_BLE AndAlso BluetoothLE.IsSupported() Then
				If m_WriteToLogfile Then
					dw = New Stopwatch()
					dw.Start()
				End If

				' An empty address calls Connect with no argument; a given address is connected to
				' after a 500 ms delay.
				If address = "" Then
					status = Await ConnectBLE.Connect()
				Else
					Await Task.Delay(500)
					status = Await ConnectBLE.Connect(address)
				End If
			Else
				status = Libdivecomputer.DeviceStatusEnum.DC_STATUS_UNSUPPORTED
			End If

			RaiseEvent BLEConnectionCompleted(Me, status)
			Return status
		End Function

	End Class
End Namespace
