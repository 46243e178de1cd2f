' Reports details of a connected device and edits a few of its registry settings through the
' OpenNETCF RAPI wrapper. Connect must succeed before any property returns real data. Each getter
' checks WMRapi.Connected, re-queries the device on every read, stores the result in its backing
' field and returns it. When no device is connected, or any step throws, getters fall back to ""
' for text, -1 for RapiSetting and 0 for FreeSpace, so callers cannot tell a failure from an empty
' value.
Imports OpenNETCF.Desktop.Communication
Imports System.Runtime.InteropServices

Namespace Alrevo.Sync
Public Class WindowsMobileInfo

#Region " Private Variables "
  ''' <summary>
  ''' Single RAPI wrapper shared by every property; all device access depends on its connection
  ''' state.
  ''' </summary>
  Private WMRapi As New RAPI
  Private m_RegistryPath As String
  Private m_RapiSetting As eRapiSetting
  Private m_AlrevoRegName As String = ""
  Private m_AlrevoRegCode As String = ""
  Private m_AlrevoVersion As String = ""
  Private m_DeviceVersion As String = ""
  Private m_DeviceVersionName As String = ""
  Private m_DeviceName As String = ""
  Private m_FrameworkVersion As String = ""
  Private m_FreeSpace As Int32
#End Region

#Region " Private Structures "

#Region " Structure CEOSVERSIONINFO "
  ' Gets the Pocket PC operating system version.
  <StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential, _
  CharSet:=System.Runtime.InteropServices.CharSet.Unicode)> _
  Private Structure CEOSVERSIONINFO
        ' The CEOSVERSIONINFO data structure contains the operating system version. 
        ' Variable dwOSVersionInfoSize must be set appropriately before use.
        Friend dwOSVersionInfoSize As Int32  ' Size of this structure, in bytes. 
        Dim dwMajorVersion As Int32       ' Major version. 
        Dim dwMinorVersion As Int32       ' Minor version. 
        Dim dwBuildNumber As Int32        ' Build number.
        Dim dwPlatformId As PlatformType  ' Operating system platform.
    ' Operating system version (for example, Pocket PC operating system version). 
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Dim szCSDVersion As String
  End Structure
#End Region

#End Region

#Region " Enumerations "

  ''' <summary>
  ''' Values stored under the policy entry. RapiSetting's getter can also return -1, which is not a
  ''' member, when the value cannot be read.
  ''' </summary>
  Public Enum eRapiSetting
    Blocked = 0
    Allowed = 1
    Standard = 2
  End Enum

#End Region

#Region " Properties "

  ''' <summary>
  ''' Key under LocalMachine used by the version, framework and registration properties; the
  ''' constructor sets its default.
  ''' </summary>
  Public Property RegistryPath() As String
    Get
      Return m_RegistryPath
    End Get
    Set(ByVal Value As String)
      m_RegistryPath = Value
    End Set
  End Property
  Public Property RapiSetting() As eRapiSetting
    Get
      If WMRapi.Connected Then
        Try
          Dim key As CERegistryKey = CERegistry.LocalMachine.OpenSubKey("Security\Policies\Policies")
          Try
            ' When the entry is missing, the default -1 is cast straight into the enum.
            m_RapiSetting = CType(key.GetValue("00001001", -1), eRapiSetting)
          Finally
            If Not key Is Nothing Then key.Close()
          End Try
        Catch ex As Exception
          m_RapiSetting = -1
        End Try
      Else
        m_RapiSetting = -1
      End If
      Return m_RapiSetting
    End Get
    Set(ByVal Value As eRapiSetting)
      ' Values outside 0 to 2 are ignored entirely. Valid ones update the field even when no
      ' device is connected, and any registry error is swallowed, so the caller gets no sign that
      ' the write failed.
      If Value >= 0 And Value <= 2 Then
        m_RapiSetting = Value
        Try
          Select Case m_RapiSetting
            Case eRapiSetting.Blocked
              If WMRapi.Connected Then
                Dim key As CERegistryKey = CERegistry.LocalMachine.OpenSubKey("Security\Policies\Policies")
                key.SetValue("00001001", 0)
                key.Close()
              End If
            Case eRapiSetting.Allowed
              If WMRapi.Connected Then
                Dim key As CERegistryKey = CERegistry.LocalMachine.OpenSubKey("Security\Policies\Policies")
                key.SetValue("00001001", 1)
                key.Close()
              End If
            Case eRapiSetting.Standard
              If WMRapi.Connected Then
                Dim key As CERegistryKey = CERegistry.LocalMachine.OpenSubKey("Security\Policies\Policies")
                key.SetValue("00001001", 2)
                key.Close()
              End If
          End Select
        Catch ex As Exception
        End Try
      End If
    End Set
  End Property

  Public ReadOnly Property AlrevoVersion() As String
    Get
      If WMRapi.Connected Then
        Try
          Dim key As CERegistryKey = CERegistry.LocalMachine.OpenSubKey(RegistryPath)
          Try
            m_AlrevoVersion = CType(key.GetValue("Version", ""), String)
          Finally
            If Not key Is Nothing Then key.Close()
          End Try
        Catch ex As Exception
          m_AlrevoVersion = ""
        End Try
      Else
        m_AlrevoVersion = ""
      End If
      Return m_AlrevoVersion
    End Get
  End Property
  Public ReadOnly Property DeviceVersion() As String
    Get
      If WMRapi.Connected Then
        Dim OSInfo As CEOSVERSIONINFO
        Try
          ' A failed CeGetVersionEx surfaces as the exception thrown in GetOSInfo and lands in the
          ' Catch, giving "". Otherwise version 5.2 build 20000 reads "5.2.20000".
          OSInfo = GetOSInfo(WMRapi)
          m_DeviceVersion = OSInfo.dwMajorVersion.ToString & "." & OSInfo.dwMinorVersion & "." & OSInfo.dwBuildNumber
        Catch ex As Exception
          m_DeviceVersion = ""
        End Try
      Else
        m_DeviceVersion = ""
      End If
      Return m_DeviceVersion
    End Get
  End Property
  Public ReadOnly Property DeviceVersionName() As String
    Get
      If WMRapi.Connected Then
        Try
          Dim OSInfo As CEOSVERSIONINFO
          OSInfo = GetOSInfo(WMRapi)
          ' Version numbers that GetOSName does not recognise give "" rather than an error.
          m_DeviceVersionName = GetOSName(OSInfo)
        Catch ex As Exception
          m_DeviceVersionName = ""
        End Try
      Else
        m_DeviceVersionName = ""
      End If
      Return m_DeviceVersionName
    End Get
  End Property
  Public ReadOnly Property DeviceName() As String
    Get
      If WMRapi.Connected Then
        Try
          ' The device name comes from the ident key, independent of RegistryPath.
          Dim key As CERegistryKey = CERegistry.LocalMachine.OpenSubKey("ident")
          Try
            m_DeviceName = CType(key.GetValue("Name", ""), String)
          Finally
            If Not key Is Nothing Then key.Close()
          End Try
        Catch ex As Exception
          m_DeviceName = ""
        End Try
      Else
        m_DeviceName = ""
      End If
      Return m_DeviceName
    End Get
  End Property
  ''' <summary>
  ''' Reads the same key as AlrevoVersion, differing only in the value name.
  ''' </summary>
  Public ReadOnly Property FrameworkVersion() As String
    Get
      If WMRapi.Connected Then
        Try
          Dim key As CERegistryKey = CERegistry.LocalMachine.OpenSubKey(m_RegistryPath)
          Try
            m_FrameworkVersion = CType(key.GetValue("CFVersion", ""), String)
          Finally
            If Not key Is Nothing Then key.Close()
          End Try
        Catch ex As Exception
          m_FrameworkVersion = ""
        End Try
      Else
        m_FrameworkVersion = ""
      End If
      Return m_FrameworkVersion
    End Get
  End Property
  Public Property AlrevoRegName() As String
    Get
      If WMRapi.Connected Then
        Try
          Dim key As CERegistryKey = CERegistry.LocalMachine.OpenSubKey(m_RegistryPath)
          Try
            ' If GetValue yields Nothing for a missing Name, ToString throws, and the Catch turns
            ' that into "".
            m_AlrevoRegName = key.GetValue("Name").ToString
          Finally
            If Not key Is Nothing Then key.Close()
          End Try
        Catch ex As Exception
          m_AlrevoRegName = ""
        End Try
      Else
        m_AlrevoRegName = ""
      End If
      Return m_AlrevoRegName
    End Get
    Set(ByVal Value As String)
      ' Unlike the getter, the setter has no Try, so registry errors reach the caller. The field
      ' is updated before the write, so it holds the new text even when the write throws or no
      ' device is connected.
      m_AlrevoRegName = Value
      If WMRapi.Connected Then
        Dim key As CERegistryKey = CERegistry.LocalMachine.OpenSubKey(m_RegistryPath)
        key.SetValue("Name", m_AlrevoRegName)
        key.Close()
      End If
    End Set
  End Property
  Public Property AlrevoRegCode() As String
    Get
      If WMRapi.Connected Then
        Try
          Dim key As CERegistryKey = CERegistry.LocalMachine.OpenSubKey(m_RegistryPath)
          Try
            m_AlrevoRegCode = key.GetValue("Code").ToString
          Finally
            If Not key Is Nothing Then key.Close()
          End Try
        Catch ex As Exception
          m_AlrevoRegCode = ""
        End Try
      Else
        m_AlrevoRegCode = ""
      End If
      Return m_AlrevoRegCode
    End Get
    Set(ByVal Value As String)
      ' Same order as the name setter: field first, then an unguarded write to the Code value.
      m_AlrevoRegCode = Value
      If WMRapi.Connected Then
        Dim key As CERegistryKey = CERegistry.LocalMachine.OpenSubKey(m_RegistryPath)
        key.SetValue("Code", m_AlrevoRegCode)
        key.Close()
      End If
    End Set
  End Property

  Public ReadOnly Property DeviceIsConnected() As Boolean
    Get
      Try
        ' Assigning to the property name sets its return value; any exception from the wrapper
        ' reads as not connected.
        DeviceIsConnected = WMRapi.Connected
      Catch ex As Exception
        DeviceIsConnected = False
      End Try
    End Get
  End Property
  Public ReadOnly Property DeviceIsPresent() As Boolean
    Get
      Try
        DeviceIsPresent = WMRapi.DevicePresent
      Catch ex As Exception
        DeviceIsPresent = False
      End Try
    End Get
  End Property
  ''' <summary>
  ''' Returns 0 both when disconnected and on error, the same value as a full store; otherwise it is
  ''' the store's dwFreeSize.
  ''' </summary>
  Public ReadOnly Property FreeSpace() As Int32
    Get
      Dim deviceStoreInformation As STORE_INFORMATION
      If WMRapi.Connected Then
        Try
          WMRapi.GetDeviceStoreInformation(deviceStoreInformation)
          m_FreeSpace = deviceStoreInformation.dwFreeSize
        Catch ex As Exception
          m_FreeSpace = 0
        End Try
      Else
        m_FreeSpace = 0
      End If
      Return m_FreeSpace
    End Get
  End Property

#End Region

  Public Sub New()
    RegistryPath = "Software\Alrevo40"
  End Sub
  ''' <summary>
  ''' Does nothing when no device is present and reports no result, so callers check
  ''' DeviceIsConnected afterwards.
  ''' </summary>
  Public Sub Connect()
    If WMRapi.DevicePresent Then
      WMRapi.Connect()
    End If
  End Sub
  Public Sub Disconnect()
    WMRapi.Disconnect()
  End Sub

  Public Function GetFilesize(ByVal FileName As String) As Long
    ' -1 marks no connection; otherwise the wrapper's size is returned as is.
    If WMRapi.Connected Then
      Return WMRapi.GetDeviceFileSize(FileName)
    Else
      Return -1
    End If
  End Function

  ''' <summary>
  ''' Shared check that only looks for rapi.dll in the system folder; it neither loads the library
  ''' nor contacts a device.
  ''' </summary>
  Public Shared Function RapiAvailable() As Boolean
    Return System.IO.File.Exists(Tools.File.GetSpecialFolder(System.Environment.SpecialFolder.System) & "\rapi.dll")
  End Function

#Region " Private Functions "

    Private Declare Unicode Function CeGetVersionEx Lib "rapi.dll" (ByRef lpVersionInformation As CEOSVERSIONINFO) As Int32

  ''' <summary>
  ''' The size field must be set before the native call. A zero return throws, and the property
  ''' getters' Catch blocks turn that into an empty result. Callers reach here only after checking
  ''' WMRapi.Connected.
  ''' </summary>
  Private Function GetOSInfo(ByVal rapi As RAPI) As CEOSVERSIONINFO
    Dim OSInfo As New CEOSVERSIONINFO
    OSInfo.dwOSVersionInfoSize = Marshal.SizeOf(OSInfo)
    If CeGetVersionEx(OSInfo) = 0 Then
      Throw New InvalidOperationException("CeGetVersionEx failed.")
    End If
    Return OSInfo
  End Function

  Private Function GetOSName(ByVal Version As CEOSVERSIONINFO) As String
    Dim strOSName As String = ""
    ' Each test may overwrite the name, but the conditions never overlap, so at most one applies.
    ' For example, 5.1 gives "Windows Mobile 5", 5.2 build 9000 gives "Windows Mobile 6", and 6.0
    ' matches none and gives "".
    If Version.dwMajorVersion = 3 And Version.dwMinorVersion = 0 And Version.dwBuildNumber <> 11171 Then strOSName = "Pocket PC 2000"
    If Version.dwMajorVersion = 3 And Version.dwMinorVersion = 0 And Version.dwBuildNumber = 11171 Then strOSName = "Pocket PC 2002"
    If Version.dwMajorVersion = 4 And Version.dwMinorVersion = 20 Then strOSName = "Windows Mobile 2003"
    If Version.dwMajorVersion = 4 And Version.dwMinorVersion = 21 Then strOSName = "Windows Mobile 2003 SE"
    If Version.dwMajorVersion = 5 And Version.dwMinorVersion < 2 Then strOSName = "Windows Mobile 5"
    If Version.dwMajorVersion = 5 And Version.dwMinorVersion = 2 And Version.dwBuildNumber < 10000 Then strOSName = "Windows Mobile 6"
    If Version.dwMajorVersion = 5 And Version.dwMinorVersion = 2 And Version.dwBuildNumber >= 10000 Then strOSName = "Windows Mobile 6.1"
    If Version.dwMajorVersion = 7 Then strOSName = "Windows Mobile 7"
    Return strOSName
  End Function

#End Region

End Class
End Namespace
