' Stand-in for the PortableDevices library (MTP access to devices such as a Garmin watch; Windows
' only, not served): the members the Garmin import calls. It finds no device, so the import falls
' back to picking .fit files by hand.

Public Class PortableDeviceObject
    Public Property Name As String = ""
End Class

Public Class PortableDeviceFolder
    Inherits PortableDeviceObject

    Public ReadOnly Property Files As New List(Of PortableDeviceObject)
End Class

Public Class PortableDevice
    Public Property FriendlyName As String = ""

    Public Sub Connect()
    End Sub

    Public Sub Disconnect()
    End Sub

    Public Function GetContents() As PortableDeviceFolder
        Return New PortableDeviceFolder
    End Function

    Public Function GetFolder(ByVal Path As String) As PortableDeviceFolder
        Return Nothing
    End Function

    Public Function GetFile(ByVal Folder As PortableDeviceFolder, ByVal Name As String) As PortableDeviceObject
        Return Folder.Files.Find(Function(f) f.Name = Name)
    End Function

    Public Sub CopyFromDevice(ByVal Source As PortableDeviceObject, ByVal Target As String)
    End Sub
End Class

Public Class PortableDeviceCollection
    Inherits List(Of PortableDevice)

    ''' <summary>Lists the connected devices; the stand-in sees none.</summary>
    Public Sub Refresh()
        Clear()
    End Sub
End Class
