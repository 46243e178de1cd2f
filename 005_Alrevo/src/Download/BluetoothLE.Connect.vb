' Sends a Bluetooth connection request to a brand-specific connect routine, chosen by the current
' ManufacturerName, and returns the device status that routine produces. Brands that share one
' routine are grouped in a single case. An unrecognised brand gets an unsupported status and no
' connection is attempted.
Imports Windows.Storage
Imports Windows.Storage.Streams
Imports System.Threading.Tasks
Imports System.Runtime.InteropServices.WindowsRuntime
Imports Windows.Devices.Bluetooth
Imports Windows.Devices.Bluetooth.Advertisement
Imports Windows.Devices.Bluetooth.Rfcomm
Imports Windows.Devices.Bluetooth.GenericAttributeProfile
Imports Windows.Devices.Enumeration
Imports Windows.Networking.Sockets
Imports System.Windows

Namespace Download
Partial Public Class BluetoothLE
    Implements IDisposable

    ''' <summary>
    ''' Awaits only the one routine picked below, passes DeviceID to it as given, and returns its
    ''' status unchanged.
    ''' </summary>
    Public Async Function Connect(DeviceID As String) As Task(Of DeviceStatusEnum)
        Select Case ManufacturerName
            Case "Heinrichs Weikamp"
                Return Await OSTCConnect(DeviceID)
            Case "Shearwater"
                Return Await ShearwaterConnect(DeviceID)
            Case "Scubapro"
                Return Await ScubaproConnect(DeviceID)
            Case "Suunto"
                Return Await SuuntoConnect(DeviceID)
            Case "Mares"
                Return Await MaresConnect(DeviceID)
            Case "Oceanic", "Aqualung", "Sherwood", "Apeks"
                ' In this brand group the i330R and DSX models use ApeksConnect. For example, an
                ' "Aqualung" with DeviceName "DSX" takes the Apeks path, while other models use
                ' OceanicConnect.
                If DeviceName = "i330R" OrElse DeviceName = "DSX" Then Return Await ApeksConnect(DeviceID)
                Return Await OceanicConnect(DeviceID)
            Case "Cressi"
                Return Await CressiConnect(DeviceID)
            Case "Ratio"
                Return Await RatioConnect(DeviceID)
            Case "McLean"
                Return Await McLeanConnect(DeviceID)
            Case "Deep Six", "Crest", "Genesis", "Tusa", "Scorpena"
                Return Await DeepSixConnect(DeviceID)
            Case "Deepblu", "Oceans"
                Return Await DeepbluConnect(DeviceID)
            Case "Divesoft"
                Return Await DivesoftConnect(DeviceID)

            ' Any other manufacturer name, including an empty one, ends up here and returns
            ' unsupported without awaiting anything.
            Case Else
                Return DeviceStatusEnum.DC_STATUS_UNSUPPORTED
        End Select
    End Function

End Class
End Namespace
