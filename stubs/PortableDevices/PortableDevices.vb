' Stand-in for the PortableDevices wrapper of Windows Portable Devices (MTP phones and media
' devices; a Windows host service, not served). Only the members that Android sync, the Garmin/
' Divesoft mass-storage download and the Windows Mobile import call. No device manager is reached
' here, so Refresh finds no device and the callers go on with drives and file pickers.
Imports System.Collections.ObjectModel

Namespace PortableDevices

    Public Class PortableDeviceCollection
        Inherits Collection(Of PortableDevice)

        Public Sub Refresh()
            Clear()
        End Sub
    End Class

    Public Class PortableDeviceObject
        Public Property Id As String
        Public Property Name As String
    End Class

    Public Class PortableDeviceFile
        Inherits PortableDeviceObject
    End Class

    Public Class PortableDeviceFolder
        Inherits PortableDeviceObject
        Public ReadOnly Property Files As New List(Of PortableDeviceObject)
    End Class

    ''' <summary>A device that Refresh listed; none is listed here, so no call reaches one.</summary>
    Public Class PortableDevice
        Public Property FriendlyName As String = ""
        Public Property DeviceType As String = ""
        Public ReadOnly Property IsConnected As Boolean

        Public Sub Connect()
            _IsConnected = True
        End Sub

        Public Sub Disconnect()
            _IsConnected = False
        End Sub

        Public Function GetContents() As PortableDeviceFolder
            Return New PortableDeviceFolder With {.Id = "DEVICE", .Name = FriendlyName}
        End Function

        Public Function GetFolder(Path As String) As PortableDeviceFolder
            Return Nothing
        End Function

        Public Function GetFile(Folder As PortableDeviceFolder, Name As String) As PortableDeviceFile
            Return Nothing
        End Function

        Public Function FileExists(Folder As PortableDeviceFolder, Name As String) As Boolean
            Return False
        End Function

        Public Sub CopyFromDevice(File As PortableDeviceFile, Target As String)
            Throw New IO.FileNotFoundException("Not on the device", File.Name)
        End Sub

        Public Sub CopyToDevice(Source As String, ParentId As String)
            Throw New IO.DirectoryNotFoundException("No folder " & ParentId & " on the device")
        End Sub

        Public Sub DeleteFile(File As PortableDeviceFile)
            Throw New IO.FileNotFoundException("Not on the device", File.Name)
        End Sub
    End Class

End Namespace
