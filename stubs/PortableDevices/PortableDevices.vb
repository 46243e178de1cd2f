' Stand-in for the PortableDevices wrapper of Windows Portable Devices (WPD, MTP phones and
' watches), which is the Windows host: only the members the program calls. This machine has no
' WPD service, so Refresh finds no device.
Imports System.Collections.ObjectModel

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

Public Class PortableDevice
    Public ReadOnly Property FriendlyName As String = ""
    Public ReadOnly Property DeviceType As String = ""
    Public ReadOnly Property IsConnected As Boolean

    Private ReadOnly Root As New PortableDeviceFolder With {.Id = "DEVICE", .Name = ""}

    Public Sub Connect()
        _IsConnected = True
    End Sub

    Public Sub Disconnect()
        _IsConnected = False
    End Sub

    Public Function GetContents() As PortableDeviceFolder
        Return Root
    End Function

    ''' <summary>The folder at a path of names below the root separated by "\", or Nothing.</summary>
    Public Function GetFolder(Path As String) As PortableDeviceFolder
        Dim Folder As PortableDeviceFolder = Root
        For Each Name In Path.Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)
            Folder = TryCast(Folder.Files.Find(Function(Item) String.Equals(Item.Name, Name, StringComparison.OrdinalIgnoreCase)), PortableDeviceFolder)
            If Folder Is Nothing Then Return Nothing
        Next
        Return Folder
    End Function

    Public Function GetFile(Folder As PortableDeviceFolder, Name As String) As PortableDeviceFile
        Return TryCast(Folder.Files.Find(Function(Item) String.Equals(Item.Name, Name, StringComparison.OrdinalIgnoreCase)), PortableDeviceFile)
    End Function

    Public Function FileExists(Folder As PortableDeviceFolder, Name As String) As Boolean
        Return GetFile(Folder, Name) IsNot Nothing
    End Function

    Public Sub CopyFromDevice(File As PortableDeviceFile, Path As String)
        Throw New IO.IOException("No portable device is connected.")
    End Sub

    Public Sub CopyToDevice(Path As String, ParentId As String)
        Throw New IO.IOException("No portable device is connected.")
    End Sub

    Public Sub DeleteFile(File As PortableDeviceFile)
        Throw New IO.IOException("No portable device is connected.")
    End Sub
End Class
