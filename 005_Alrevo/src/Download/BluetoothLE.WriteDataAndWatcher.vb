' Sends an outgoing byte buffer through a vendor-specific routine and reports on Bluetooth LE
' devices heard during discovery. WriteData picks the send routine from ManufacturerName, and
' sometimes DeviceName. It stores the outcome in the shared m_EventCompleted and m_EventResult
' fields, then raises WriteComplete. The advertisement handler turns each advertisement into a
' device object. It either keeps the device as the unpaired device being searched for, stopping
' the timer and discovery, or reports it through DeviceReceived.
Imports Windows.Storage.Streams
Imports Windows.Devices.Bluetooth.Advertisement
Imports Alrevo.Alrevo
Imports Alrevo.Tools
Imports Windows.Foundation
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Enumeration
Imports Windows.Devices.Bluetooth.GenericAttributeProfile
Imports Alrevo.Library
Imports System.Collections.Concurrent

Namespace Download
Partial Public Class BluetoothLE
    Implements IDisposable

    Public Async Function WriteData(Data() As Byte) As Task(Of DeviceStatusEnum)
        ' Clears the completion flag and presets a timeout status, so a reader of these fields
        ' sees timeout rather than a stale result until a routine returns.
        m_EventCompleted = False
        m_EventResult = DeviceStatusEnum.DC_STATUS_TIMEOUT

        Select Case ManufacturerName

            Case "Heinrichs Weikamp"
                m_EventResult = Await OSTCSendData(Data)

            Case "Shearwater"
                m_EventResult = Await ShearwaterSendData(Data)

            Case "Scubapro"
                m_EventResult = Await ScubaproSendData(Data)

            Case "Suunto"
                m_EventResult = Await SuuntoSendData(Data)

            Case "Mares"
                m_EventResult = Await MaresSendData(Data)

            Case "Oceanic", "Aqualung", "Sherwood", "Apeks"
                ' Within these four brands, only the names i330R and DSX use the Apeks routine;
                ' every other name goes to the Oceanic routine.
                If DeviceName = "i330R" OrElse DeviceName = "DSX" Then
                    m_EventResult = Await ApeksSendData(Data)
                Else
                    m_EventResult = Await OceanicSendData(Data)
                End If

            Case "Cressi"
                m_EventResult = Await CressiSendData(Data)

            Case "Ratio"
                m_EventResult = Await RatioSendData(Data)

            Case "McLean"
                m_EventResult = Await McLeanSendData(Data)

            Case "Deep Six", "Crest", "Genesis", "Tusa", "Scorpena"
                m_EventResult = Await DeepSixSendData(Data)

            Case "Deepblu", "Oceans"
                m_EventResult = Await DeepbluSendData(Data)

            Case "Divesoft"
                m_EventResult = Await DivesoftSendData(Data)

            Case Else
                ' An unmatched manufacturer sends nothing, but WriteComplete is still raised with
                ' this status.
                m_EventResult = DeviceStatusEnum.DC_STATUS_UNSUPPORTED

        End Select

        ' The flag is set only after the result is stored, and the same value is raised and
        ' returned.
        m_EventCompleted = True
        RaiseEvent WriteComplete(m_EventResult)

        Return m_EventResult
    End Function

    Private Async Sub BLEWatcher_Received(sender As BluetoothLEAdvertisementWatcher, args As BluetoothLEAdvertisementReceivedEventArgs) Handles BLEWatcher.Received
        Dim BluetoothLEDevice As Windows.Devices.Bluetooth.BluetoothLEDevice = Await Windows.Devices.Bluetooth.BluetoothLEDevice.FromBluetoothAddressAsync(args.BluetoothAddress)

        If BluetoothLEDevice IsNot Nothing Then
            RaiseEvent StatusChanged("INFO: BLE device found: Name=" & BluetoothLEDevice.Name & ", DeviceId=" & BluetoothLEDevice.DeviceId)

            ' During an unpaired search, the first device with an accepted name is kept. Clearing
            ' the flag stops later advertisements from replacing it.
            If SearchUnpairedDevices = True AndAlso CheckDeviceName(BluetoothLEDevice.Name) = True Then
                UnpairedDevice = BluetoothLEDevice
                SearchUnpairedDevices = False
                BLETimer.Stop()
                StopDiscover()
            Else
                ' With manufacturer data in the watcher's filter, names are checked; otherwise
                ' every resolved device is reported.
                If sender.AdvertisementFilter.Advertisement.ManufacturerData.Count > 0 Then
                    If CheckDeviceName(BluetoothLEDevice.Name) = True Then
                        RaiseEvent DeviceReceived(BluetoothLEDevice.Name, BluetoothLEDevice.DeviceId, False)
                    End If
                Else
                    RaiseEvent DeviceReceived(BluetoothLEDevice.Name, BluetoothLEDevice.DeviceId, False)
                End If
                ' Only the name and id are passed on, so the reported device is disposed here,
                ' unlike the kept unpaired one.
                BluetoothLEDevice.Dispose()
            End If
        End If
    End Sub

End Class
End Namespace
