' Manages the Bluetooth radio and finds paired Bluetooth LE devices for this partial BluetoothLE
' class. IsSwitchedOn checks the radios and turns Bluetooth on if needed. FindPaired and Connect
' enumerate devices with the BluetoothLEDevice selector and report progress through StatusChanged.
' Connect can also start a discovery run and wait on the shared SearchUnpairedDevices,
' UnpairedDevice and BLETimer fields before connecting by device id.
Imports System
Imports System.Diagnostics
Imports System.Runtime.InteropServices.WindowsRuntime
Imports System.Threading
Imports System.Threading.Tasks
Imports Windows.Devices
Imports Windows.Devices.Radios
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.GenericAttributeProfile
Imports Windows.Devices.Enumeration
Imports Windows.Storage.Streams
Imports Windows.Foundation
Imports Windows.Security.Cryptography
Namespace Download
Partial Public Class BluetoothLE
    Implements IDisposable

#Region "Static functions"

    ''' <summary>
    ''' Checks the Bluetooth radio and switches it on if it is off
    ''' Radios are not supported on Windows 8 and Raspberry Pi
    ''' </summary>
    ''' <returns>True if Bluetooth radio is activated</returns>
    Public Shared Async Function IsSwitchedOn() As Task(Of Boolean)
        ' Returns False at once unless RunsOnWin8 reports True, so no radio access is requested in
        ' that case.
        If Not Tools.SystemTools.RunsOnWin8() Then
            Return False
        End If

        ' reference: check if bluetooth is active
        ' https://docs.microsoft.com/en-us/windows/iot-core/learn-about-hardware/bluetooth#active-status
        Dim access = Await Radios.Radio.RequestAccessAsync()

        ' If radio access is denied, the method falls through to the final Return False.
        If access = RadioAccessStatus.Allowed Then
            Dim radioList = Await Radios.Radio.GetRadiosAsync()

            ' Only the first Bluetooth radio in the list decides the result; radios of other kinds
            ' are skipped.
            For Each item In radioList
                If (item.Kind = Radios.RadioKind.Bluetooth AndAlso item.State = Radios.RadioState.On) Then
                    Return True
                Else
                    If (item.Kind = Radios.RadioKind.Bluetooth AndAlso item.State = Radios.RadioState.Off) Then
                        ' If switching an off radio does not leave it On, the method returns False
                        ' without checking any later radios.
                        Dim result As RadioAccessStatus = Await item.SetStateAsync(Radios.RadioState.On)
                        If result = RadioAccessStatus.Allowed AndAlso item.State = Radios.RadioState.On Then
                            Return True
                        Else
                            Return False
                        End If
                    End If
                End If
            Next
        End If
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Find already paired devices using the search filter
    ''' </summary>
    ''' <param name="WithFilter">search with filter True/False</param>
    Public Async Sub FindPaired(WithFilter As Boolean)
        'https://stackoverflow.com/questions/33132174/enumerating-paired-bluetooth-devices-in-win-10-uwp
        Dim bluetooth_devices As DeviceInformationCollection = Await DeviceInformation.FindAllAsync(BluetoothLEDevice.GetDeviceSelector())

        ' Async Sub cannot be awaited, so callers learn the results only through the StatusChanged
        ' and DeviceReceived events.
        RaiseEvent StatusChanged("INFO: Paired Bluetooth devices found: " & bluetooth_devices.Count)
        For Each device In bluetooth_devices
            RaiseEvent StatusChanged("INFO: Paired device: Name=" & device.Name & ", Address=" & device.Id)
            ' Read device information
            If WithFilter = True Then
                ' With the filter on, only names accepted by CheckDeviceName are raised; with it
                ' off, every enumerated device is raised.
                If CheckDeviceName(device.Name) Then
                    RaiseEvent DeviceReceived(device.Name, device.Id, True)
                End If
            Else
                RaiseEvent DeviceReceived(device.Name, device.Id, True)
            End If

        Next
    End Sub


    Public Async Function Connect(SearchUnpaired As Boolean) As Task(Of DeviceStatusEnum)
        Dim bluetooth_devices As DeviceInformationCollection = Await DeviceInformation.FindAllAsync(BluetoothLEDevice.GetDeviceSelector())

        Dim NextDevice As DeviceInformation = Nothing
        Dim Found As Boolean = False
        RaiseEvent StatusChanged("INFO: Paired Bluetooth devices found: " & bluetooth_devices.Count)

        For Each device In bluetooth_devices
            RaiseEvent StatusChanged("INFO: Paired device: Name=" & device.Name & ", Address=" & device.Id)
            ' Read device information

            NextDevice = device
            ' The first device accepted by CheckDeviceName is kept. Found, not NextDevice, decides
            ' whether a match exists, because NextDevice is assigned on every pass.
            If CheckDeviceName(device.Name) Then
                Found = True
                Exit For
            End If
        Next

        If (Not Found) And SearchUnpaired Then
            ' These fields are reset before discovery starts, so a result from an earlier run
            ' cannot count as a new find.
            SearchUnpairedDevices = True
            UnpairedDevice = Nothing
            BLETimer = New Stopwatch()
            BLETimer.Start()
            StartDiscover(False)
            ' Polls every 500 ms for up to 60000 ms. Stopping BLETimer ends the wait early.
            While BLETimer.ElapsedMilliseconds < 60000 AndAlso BLETimer.IsRunning
                Await Task.Delay(500)
            End While
            'fern discover(nach 60 sec timer oder nach Connect im HandleDiscoveredDevice)
            If (Not SearchUnpairedDevices) AndAlso (Not UnpairedDevice Is Nothing) Then
                ' Connects only if SearchUnpairedDevices was cleared and UnpairedDevice was set
                ' during the wait.
                Return Await Connect(UnpairedDevice.DeviceId) 'versuche connecten unpaired device
            End If
        End If

        ' If no paired match was found and the unpaired search found nothing, for example after a
        ' 60000 ms timeout, Found is still False and the method returns DC_STATUS_NODEVICE.
        If Found AndAlso Not NextDevice Is Nothing Then
            Return Await Connect(NextDevice.Id)
        Else
            RaiseEvent StatusChanged("ERROR: No paired device found!")
            Return DeviceStatusEnum.DC_STATUS_NODEVICE
        End If

    End Function
End Class
End Namespace
