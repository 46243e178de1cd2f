' Finds a sync app on an iOS device through Bonjour (DNS-SD), connects to it over TCP and moves a
' SQLite copy of the logbook in either direction. Discovery runs through NetServiceBrowser
' callbacks marshalled to the window's Dispatcher. GetDevices fills DeviceList, ResolveDevice
' picks one entry, and the resolve handler stores Address and Port for Connect. Transfers run on
' one BackgroundWorker driven by a command string: DoWork performs one step and RunWorkerCompleted
' starts the next, so a send is AccessToSQLite then Send and a receive is Receive then
' SQLiteToAccess. Each device command is one ASCII letter, answered by the same letter in upper
' case, and StatusLog collects a text trace for GetAnalytics.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports ZeroconfService
Imports System.Windows.Threading
Imports Alrevo.Tools

Namespace Alrevo.Sync
Public Class iPhone
    ''' <summary>
    ''' Filled from the device's reply to the 'k' command in GetSyncVersion; Unknown covers any
    ''' other reply and the default value.
    ''' </summary>
    Public Enum eDeviceType
        Unknown = 0
        iPhone_iPod = 1
        iPad = 2
    End Enum

    Private Enum eCommand
        Pair = 0 'Check if device is paired with Diving Log PC 
        Receive = 1 'Receive SQLite DB
        Send = 2 'Send SQLite DB
        AccessToSQLite = 3 'Export Access DB to SQLite
        SQLiteToAccess = 4 'Import SQLite to Access 
    End Enum

    ''' <summary>
    ''' Browses for ServiceType in ServiceDomain; its found and removed callbacks keep m_DeviceList
    ''' current.
    ''' </summary>
    Private WithEvents BJServiceBrowser As New NetServiceBrowser
    Public Event DeviceListUpdated()
    Public Event DeviceResolved(ByVal IPList As List(Of IPEndPoint))
    ''' <summary>
    ''' The service currently being resolved; set by ResolveDevice and released by StopSearch.
    ''' </summary>
    Private WithEvents BJService As NetService

    Public Event DeviceConnected()
    Public Event DeviceDisconnected()
    Public Event PairingRequired()
    Public Event ProgressChanged(ByVal Progress As Integer, ByVal Message As String)
    Public Event TransferComplete()
    Public Event ConnectionError(ByVal ErrMessage As String)
    Public Event FileError()


#Region " Properties "
    ''' <summary>
    ''' Runs every command off the UI thread; progress and completion come back through
    ''' ReportProgress and RunWorkerCompleted on the thread that started it.
    ''' </summary>
    Private WithEvents BWorker As New BackgroundWorker
    Private WithEvents clsSQLiteExp As New Export.SQLite
    Private WithEvents clsSQLiteImp As New Import.SQLite
    ''' <summary>
    ''' When True, a completed Receive ends the chain instead of going on to SQLiteToAccess; only
    ''' DebugReceiveFromDevice sets it.
    ''' </summary>
    Private BackupOnly As Boolean = False
    ''' <summary>
    ''' Set by ReceiveFile and SendFile when the whole database has been received or accepted by the device.
    ''' </summary>
    Private TransferOK As Boolean = False


    ''' <summary>
    ''' Name of the last command started or chained; RedoCommand reruns it, for example after
    ''' PairingRequired once a new PairCode is set.
    ''' </summary>
    Private Command As String
    Private Client As TcpClient
    Private NetStream As NetworkStream
    Private DebugLog As String

    ''' <summary>
    ''' Keyed by service name, so a second service announced under the same name is not added and
    ''' the first entry stays.
    ''' </summary>
    Private m_DeviceList As New Dictionary(Of String, NetService)

    Private m_Timeout As Integer = 10
    ''' <summary>
    ''' Passed to ResolveWithTimeout when a device is resolved.
    ''' </summary>
    Public Property Timeout As Integer
        Get
            Return m_Timeout
        End Get
        Set(value As Integer)
            m_Timeout = value
        End Set
    End Property

    Private m_SQLiteDB As String = ""
    ''' <summary>
    ''' Path of the SQLite file being moved; when empty, the public command methods derive it from
    ''' LogFile's folder and name with a .sql ending.
    ''' </summary>
    Public Property SQLiteDB As String
        Get
            Return m_SQLiteDB
        End Get
        Set(value As String)
            m_SQLiteDB = value
        End Set
    End Property

    Private m_DeleteSQLiteDB As Boolean = True
    ''' <summary>
    ''' When True, the SQLite file is deleted after a completed Send.
    ''' </summary>
    Public Property DeleteSQLiteDB As Boolean
        Get
            Return m_DeleteSQLiteDB
        End Get
        Set(value As Boolean)
            m_DeleteSQLiteDB = value
        End Set
    End Property

    'Bonjour
    Private m_ServiceType As String = "_obtavansync._tcp."
    Public Property ServiceType As String
        Get
            Return m_ServiceType
        End Get
        Set(value As String)
            m_ServiceType = value
        End Set
    End Property

    Private m_ServiceDomain As String = "local."
    Public Property ServiceDomain As String
        Get
            Return m_ServiceDomain
        End Get
        Set(value As String)
            m_ServiceDomain = value
        End Set
    End Property

    Private m_PairCode As String = "0000"
    ''' <summary>
    ''' Sent to the device by Pair; any value whose length is not 4 is replaced with "0000" before
    ''' sending.
    ''' </summary>
    Public Property PairCode As String
        Get
            Return m_PairCode
        End Get
        Set(value As String)
            m_PairCode = value
        End Set
    End Property

    Private m_Address As IPAddress
    ''' <summary>
    ''' Set by the resolve handler and used by Connect, whose TcpClient takes this address's family
    ''' so IPv4 and IPv6 both work.
    ''' </summary>
    Public Property Address As IPAddress
        Get
            Return m_Address
        End Get
        Set(value As IPAddress)
            m_Address = value
        End Set
    End Property

    Private m_Port As Integer = 0
    Public Property Port As Integer
        Get
            Return m_Port
        End Get
        Set(value As Integer)
            m_Port = value
        End Set
    End Property

    Private m_FirstDeviceName As String
    ''' <summary>
    ''' Name of the first service added after the list was last cleared, so a caller can preselect
    ''' it.
    ''' </summary>
    Public ReadOnly Property FirstDeviceName As String
        Get
            Return m_FirstDeviceName
        End Get
    End Property

    Public ReadOnly Property DeviceList As Dictionary(Of String, NetService)
        Get
            Return m_DeviceList
        End Get
    End Property

    Private m_HostName As String
    Public ReadOnly Property HostName As String
        Get
            Return m_HostName
        End Get
    End Property

    Private m_SyncVersion As Version
    Public ReadOnly Property SyncVersion As Version
        Get
            Return m_SyncVersion
        End Get
    End Property

    Private m_DeviceType As eDeviceType
    Public ReadOnly Property DeviceType As eDeviceType
        Get
            Return m_DeviceType
        End Get
    End Property

    Private m_Connected As Boolean = False
    Public ReadOnly Property Connected As Boolean
        Get
            Return m_Connected
        End Get
    End Property

    Private m_StatusLog As String = ""
    Public ReadOnly Property StatusLog As String
        Get
            Return m_StatusLog
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Starts with "Receive" as the command so RedoCommand has a valid value even before any
    ''' command runs.
    ''' </summary>
    Public Sub New()
        Command = "Receive"
        m_FirstDeviceName = ""
        BWorker.WorkerReportsProgress = True
        BWorker.WorkerSupportsCancellation = True
    End Sub

    ''' <summary>
    ''' Builds a plain-text report of versions, the resolved endpoint, the presence and file
    ''' versions of the native and managed libraries the sync needs, and the full status log.
    ''' </summary>
    Public Function GetAnalytics() As String
        'Get iPhone / iPad connection analytics
        Dim Analytics As String = "iOS Sync Analytics - " & Now.ToString & vbCrLf & vbCrLf

        Analytics &= "Diving Log Sync Version: " & My.Application.Info.Version.ToString & vbCrLf
        Analytics &= "Windows Version: " & SystemTools.GetRealVersion.ToString & vbCrLf
        Analytics &= "Windows Name: " & SystemTools.GetWindowsVersion() & vbCrLf & vbCrLf

        Analytics &= "iOS Device Name: " & m_FirstDeviceName & vbCrLf
        Analytics &= "Sync Version: " & Converter.Format.ToNormalString(m_SyncVersion) & vbCrLf
        Analytics &= "Device Type: " & m_DeviceType.ToString & vbCrLf
        Analytics &= "Host Name: " & m_HostName & vbCrLf
        If Not IsNothing(m_Address) Then Analytics &= "Local IP: " & m_Address.ToString & vbCrLf Else Analytics &= "Local IP:" & vbCrLf
        ' A port of 0 means no device has been resolved yet, so the value is left blank.
        If m_Port <> 0 Then Analytics &= "Port: " & m_Port.ToString & vbCrLf & vbCrLf Else Analytics &= "Port:" & vbCrLf & vbCrLf

        Dim dllFile As String = Tools.File.GetSpecialFolder(Environment.SpecialFolder.System) & "\dnssd.dll"
        If System.IO.File.Exists(dllFile) = True Then
            Dim fileInfo As System.Diagnostics.FileVersionInfo = FileVersionInfo.GetVersionInfo(dllFile)
            ' File versions of native DLLs can use commas as separators, so they are rewritten
            ' with dots.
            Analytics &= "dnssd.dll: " & fileInfo.FileVersion.Replace(",", ".") & vbCrLf
        Else
            Analytics &= "dnssd.dll: Not Found! Install iTunes or Bonjour for Windows to fix this problem:" & vbCrLf & vbCrLf
            Analytics &= "http://www.apple.com/itunes/download/" & vbCrLf
            Analytics &= "http://www.apple.com/support/downloads/bonjourforwindows.html" & vbCrLf & vbCrLf
        End If

        dllFile = Tools.File.GetSpecialFolder(Environment.SpecialFolder.System) & "\Ws2_32.dll"
        If System.IO.File.Exists(dllFile) = True Then
            Dim fileInfo As System.Diagnostics.FileVersionInfo = FileVersionInfo.GetVersionInfo(dllFile)
            Analytics &= "Ws2_32.dll: " & fileInfo.FileVersion & vbCrLf
        Else
            Analytics &= "Ws2_32.dll: Not Found!" & vbCrLf
        End If

        dllFile = Common.AppPath & "ZeroconfService.dll"
        If System.IO.File.Exists(dllFile) = True Then
            Dim fileInfo As System.Diagnostics.FileVersionInfo = FileVersionInfo.GetVersionInfo(dllFile)
            Analytics &= "ZeroconfService.dll: " & fileInfo.FileVersion & vbCrLf
        Else
            Analytics &= "ZeroconfService.dll: Not Found!" & vbCrLf
        End If

        dllFile = Common.AppPath & "System.Data.SQLite.dll"
        If System.IO.File.Exists(dllFile) = True Then
            Dim fileInfo As System.Diagnostics.FileVersionInfo = FileVersionInfo.GetVersionInfo(dllFile)
            Analytics &= "System.Data.SQLite.dll: " & fileInfo.FileVersion & vbCrLf & vbCrLf
        Else
            Analytics &= "System.Data.SQLite.dll: Not Found!" & vbCrLf & vbCrLf
        End If

        Analytics &= "Status Log:" & vbCrLf & vbCrLf & m_StatusLog

        Return Analytics

    End Function

    ''' <summary>
    ''' Checks only that the DNS-SD library is present in the system folder; it does not test
    ''' whether the service is running.
    ''' </summary>
    Public Shared Function BonjourAvailable() As Boolean
        Dim dllFile As String = Tools.File.GetSpecialFolder(Environment.SpecialFolder.System) & "\dnssd.dll"
        Return IO.File.Exists(dllFile)
    End Function

    ''' <summary>
    ''' Starts an asynchronous search; results arrive later through DidFindService and
    ''' DidRemoveService, not from this call.
    ''' </summary>
    Public Sub GetDevices(WindowDispatcher As Dispatcher)
        m_DeviceList.Clear()
        m_FirstDeviceName = ""

        Try
            'DNS Bonjour
            m_StatusLog &= "Search Bonjour devices" & vbCrLf
            ' Makes the browser invoke its callbacks through the window's Dispatcher, so the list
            ' and the events it raises are handled on the UI thread.
            BJServiceBrowser.InvokeableObject = New DispatcherPatcher(WindowDispatcher)
            BJServiceBrowser.SearchForService(m_ServiceType, m_ServiceDomain)

        Catch ex As Exception
            m_StatusLog &= "Device Search Error" & vbCrLf
            RaiseEvent ConnectionError("Device Search Error")
        End Try

    End Sub

    ''' <summary>
    ''' Stops both the browse and any resolve in progress; clearing BJService lets the next
    ''' ResolveDevice attach a fresh service.
    ''' </summary>
    Public Sub StopSearch()
        BJServiceBrowser.Stop()
        If Not IsNothing(BJService) Then
            m_StatusLog &= "Bonjour search stopped" & vbCrLf
            BJService.Stop()
            BJService = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Resolving finishes asynchronously in BJService_DidResolveService; a name not in DeviceList
    ''' throws here and is reported as "Resolve Error".
    ''' </summary>
    Public Sub ResolveDevice(DeviceName As String)
        If DeviceName.Length > 0 Then
            Try
                'Get info of selected device
                m_StatusLog &= "Resolve Bonjour devices" & vbCrLf
                BJService = m_DeviceList(DeviceName)
                BJService.ResolveWithTimeout(m_Timeout)

            Catch ex As Exception
                m_StatusLog &= "Resolve Error" & vbCrLf
                RaiseEvent ConnectionError("Resolve Error")
            End Try
        Else
            m_StatusLog &= "No device selected" & vbCrLf
            RaiseEvent ConnectionError("No device selected")
        End If
    End Sub

    ''' <summary>
    ''' Export must run first because Send reads the SQLite file; RunWorkerCompleted turns the
    ''' AccessToSQLite result into Send.
    ''' </summary>
    Public Sub SendToDevice()
        If m_SQLiteDB = "" Then m_SQLiteDB = Tools.File.PathOnly(LogFile) & "\" & Tools.File.FileOnly(LogFile, True) & ".sql"
        clsSQLiteExp.ExportFile = m_SQLiteDB
        clsSQLiteExp.RTF2Plaintext = True
        m_StatusLog &= "Send logbook to iOS device" & vbCrLf
        Command = "AccessToSQLite"
        ' Every public command is ignored while the worker is busy, so a second request during a
        ' transfer is dropped, not queued.
        If BWorker.IsBusy = False Then BWorker.RunWorkerAsync(Command)
    End Sub

    ''' <summary>
    ''' Receive writes the SQLite file, then RunWorkerCompleted chains SQLiteToAccess to import it,
    ''' because BackupOnly is cleared here.
    ''' </summary>
    Public Sub ReceiveFromDevice()
        ' ImportFile must match the file ReceiveFile writes; ReceiveFile updates both if it has to
        ' pick a new name.
        If m_SQLiteDB = "" Then m_SQLiteDB = Tools.File.PathOnly(LogFile) & "\" & Tools.File.FileOnly(LogFile, True) & ".sql"
        clsSQLiteImp.ImportFile = m_SQLiteDB
        m_StatusLog &= "Receive logbook from iOS device" & vbCrLf
        BackupOnly = False
        Command = "Receive"
        If BWorker.IsBusy = False Then BWorker.RunWorkerAsync(Command)
    End Sub

    Public Sub RedoCommand()
        If BWorker.IsBusy = False Then BWorker.RunWorkerAsync(Command)
    End Sub

    Public Sub DisconnectDevice()
        m_StatusLog &= "Disconnect" & vbCrLf
        Command = "Disconnect"
        If BWorker.IsBusy = False Then BWorker.RunWorkerAsync(Command)
    End Sub

    Public Sub DebugImport()
        If m_SQLiteDB = "" Then m_SQLiteDB = Tools.File.PathOnly(LogFile) & "\" & Tools.File.FileOnly(LogFile, True) & ".sql"
        clsSQLiteImp.ImportFile = m_SQLiteDB
        m_StatusLog &= "Debug Import" & vbCrLf
        Command = "SQLiteToAccess"
        If BWorker.IsBusy = False Then BWorker.RunWorkerAsync(Command)
    End Sub

    ''' <summary>
    ''' Same setup as SendToDevice, so a completed export here also chains into Send through
    ''' RunWorkerCompleted.
    ''' </summary>
    Public Sub DebugExport()
        If m_SQLiteDB = "" Then m_SQLiteDB = Tools.File.PathOnly(LogFile) & "\" & Tools.File.FileOnly(LogFile, True) & ".sql"
        clsSQLiteExp.ExportFile = m_SQLiteDB
        clsSQLiteExp.RTF2Plaintext = True
        m_StatusLog &= "Debug Export" & vbCrLf
        Command = "AccessToSQLite"
        If BWorker.IsBusy = False Then BWorker.RunWorkerAsync(Command)
    End Sub


    ''' <summary>
    ''' Sends the existing SQLite file as is, with no export step first.
    ''' </summary>
    Public Sub DebugSendToDevice()
        If m_SQLiteDB = "" Then m_SQLiteDB = Tools.File.PathOnly(LogFile) & "\" & Tools.File.FileOnly(LogFile, True) & ".sql"
        m_StatusLog &= "Debug Send" & vbCrLf
        Command = "Send"
        If BWorker.IsBusy = False Then BWorker.RunWorkerAsync(Command)
    End Sub

    Public Sub DebugReceiveFromDevice()
        If m_SQLiteDB = "" Then m_SQLiteDB = Tools.File.PathOnly(LogFile) & "\" & Tools.File.FileOnly(LogFile, True) & ".sql"
        m_StatusLog &= "Debug Receive" & vbCrLf
        ' Keeps the received SQLite file as a backup; RunWorkerCompleted skips the import when
        ' this is set.
        BackupOnly = True
        Command = "Receive"
        If BWorker.IsBusy = False Then BWorker.RunWorkerAsync(Command)
    End Sub

    ''' <summary>
    ''' The browser reports services one at a time; moreComing tells whether more callbacks follow
    ''' in the same batch.
    ''' </summary>
    Private Sub BJServiceBrowser_DidFindService(browser As NetServiceBrowser, service As NetService, moreComing As Boolean) Handles BJServiceBrowser.DidFindService
        'Bounjour list has new device found 
        Try
            m_StatusLog &= "Bonjour device found: " & service.Name & vbCrLf
            ' Add throws on a name already present; the exception is swallowed so the list keeps
            ' the first entry and the batch continues.
            m_DeviceList.Add(service.Name, service)

        Catch ex As Exception
        End Try

        ' Only the service that makes the count 1 is recorded, so later finds do not replace the
        ' preselected name.
        If m_DeviceList.Count = 1 Then m_FirstDeviceName = service.Name
        ' DeviceListUpdated is raised once per batch, on the last callback, not once per service.
        If moreComing = False Then RaiseEvent DeviceListUpdated()
    End Sub

    Private Sub BJServiceBrowser_DidRemoveService(browser As NetServiceBrowser, service As NetService, moreComing As Boolean) Handles BJServiceBrowser.DidRemoveService
        m_StatusLog &= "Bonjour device removed: " & service.Name & vbCrLf
        ' The key is checked first because Remove on a name never added would otherwise simply do
        ' nothing; the event still follows the same batching as finds.
        If m_DeviceList.ContainsKey(service.Name) = True Then m_DeviceList.Remove(service.Name)
        If moreComing = False Then RaiseEvent DeviceListUpdated()
    End Sub

    ''' <summary>
    ''' Publishes all IPv4 and IPv6 endpoints to the caller but keeps only one, in Address and Port,
    ''' for Connect.
    ''' </summary>
    Private Sub BJService_DidResolveService(service As NetService) Handles BJService.DidResolveService
        Dim ActualAddress As IPEndPoint
        Dim HasEndPoint As Boolean = False
        Dim IPList As New List(Of IPEndPoint)

        ' Address 0 is the fallback endpoint; it is replaced below by the first IPv4 or IPv6 entry
        ' when there is one.
        ActualAddress = service.Addresses(0)
        m_StatusLog &= "Bonjour service resolved (" & service.Addresses.Count & " addresses)" & vbCrLf
        m_StatusLog &= "IP: " & ActualAddress.Address.ToString & vbCrLf
        m_StatusLog &= "Port: " & ActualAddress.Port & vbCrLf


        ' For example, with addresses [other-family, IPv6 A, IPv4 B], IPList gets A and B and the
        ' endpoint used is A, the first one of either family.
        For Each Address As IPEndPoint In service.Addresses
            If Address.AddressFamily = AddressFamily.InterNetwork OrElse Address.AddressFamily = AddressFamily.InterNetworkV6 Then
                IPList.Add(Address)
                If HasEndPoint = False Then
                    ActualAddress = Address
                    HasEndPoint = True
                End If
            End If
        Next

        m_Address = ActualAddress.Address
        m_Port = ActualAddress.Port
        RaiseEvent DeviceResolved(IPList)
    End Sub

    ''' <summary>
    ''' The host name is only recorded for the status log and analytics; connecting uses the
    ''' resolved address.
    ''' </summary>
    Private Sub BJService_DidUpdateTXT(service As NetService) Handles BJService.DidUpdateTXT
        m_StatusLog &= "Bonjour Hostname: " & service.HostName & vbCrLf
        m_HostName = service.HostName
    End Sub

    ''' <summary>
    ''' Returns True at once if already connected, so chained commands do not open a second socket.
    ''' </summary>
    Private Function Connect() As Boolean
        If m_Connected = True Then
            m_StatusLog &= "Already connected" & vbCrLf
            Return True
        End If

        Try
            m_StatusLog &= "Connect to " & m_Address.ToString & ":" & m_Port & vbCrLf
            Client = New TcpClient(m_Address.AddressFamily)
            ' Connect blocks until the TCP handshake succeeds or fails; failures are logged,
            ' reported through ConnectionError and return False.
            Client.Connect(m_Address, m_Port)

        Catch ex As Exception
            m_StatusLog &= "Network Error: " & ex.Message & vbCrLf
            RaiseEvent ConnectionError("Network Error")
            Return False
        End Try

        NetStream = Client.GetStream
        If NetStream.CanWrite = True And NetStream.CanRead = True Then
            ' A 4,000,000-byte receive buffer lets the socket hold a large database reply while
            ' ReceiveFile is polling.
            Client.ReceiveBufferSize = 4000000 'Increase reive buffer to 4 mb
            ' Runs before m_Connected is set, so the version and device type are known before any
            ' pairing or transfer.
            GetSyncVersion()
            m_StatusLog &= "Connected" & vbCrLf
            ' Reported through the worker so DeviceConnected is raised on the UI thread by
            ' BWorker_ProgressChanged.
            BWorker.ReportProgress(0, "Connected")
            m_Connected = True
            Return True
        Else
            m_StatusLog &= "Stream Error" & vbCrLf
            RaiseEvent ConnectionError("Stream Error")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Safe to call with nothing open; the stream and client are closed only if they exist, and
    ''' DeviceDisconnected follows through progress reporting.
    ''' </summary>
    Private Sub Disconnect()
        If IsNothing(NetStream) = False Then NetStream.Close()
        If IsNothing(Client) = False AndAlso Client.Connected = True Then Client.Close()
        m_Connected = False
        m_StatusLog &= "Disconnected" & vbCrLf
        BWorker.ReportProgress(0, "Disconnected")
    End Sub

    ''' <summary>
    ''' Sends 'v' and reads a fixed 17-byte reply, then sends 'k' for the device type only when the
    ''' app's version is above 1.0.
    ''' </summary>
    Private Sub GetSyncVersion()
        'Get sync version, device type and app version to app (Since version 1.2)
        Dim myWriteBuffer() As Byte
        Dim myReadBuffer(0) As Byte
        Dim VersionInfo As String

        'Get app version
        If Client.Connected = False Then
            m_StatusLog &= "Cannot get sync version, device not connected" & vbCrLf
            RaiseEvent ConnectionError("Device not connected")
        End If

        m_StatusLog &= "Send command 'v'" & vbCrLf

        ' Each command is one ASCII byte, and the device answers with a fixed-length 17-byte reply
        ' read with ReadFull.
        myWriteBuffer = Encoding.ASCII.GetBytes("v")
        NetStream.Write(myWriteBuffer, 0, 1)

        myReadBuffer = New [Byte](16) {}
        ReadFull(myReadBuffer, 17)

        VersionInfo = Encoding.ASCII.GetString(myReadBuffer)
        m_StatusLog &= "Received '" & VersionInfo & "'" & vbCrLf

        If VersionInfo.StartsWith("V") Then
            ' Everything after the first space is parsed as a Version, e.g. text "1.2" after the
            ' space gives 1.2, which is above 1.0 so 'k' is sent next.
            VersionInfo = VersionInfo.Substring(VersionInfo.IndexOf(" ") + 1)
            m_SyncVersion = New Version(VersionInfo)
        Else
            ' Any reply not starting with "V" gives version 0.0, which skips the device-type query
            ' and leaves m_DeviceType as it was.
            m_SyncVersion = New Version()
        End If

        'Get device type
        If m_SyncVersion > New Version(1, 0) Then
            ' The 'k' reply is "K" plus 16 characters padded with spaces, so the cases below must
            ' match the 16-character padded text exactly.
            m_StatusLog &= "Send command 'k'" & vbCrLf
            myWriteBuffer = Encoding.ASCII.GetBytes("k")
            NetStream.Write(myWriteBuffer, 0, 1)

            myReadBuffer = New [Byte](16) {}
            ReadFull(myReadBuffer, 17)

            VersionInfo = Encoding.ASCII.GetString(myReadBuffer)
            m_StatusLog &= "Received '" & VersionInfo & "'" & vbCrLf
            If VersionInfo.StartsWith("K") Then
                VersionInfo = VersionInfo.Substring(1)

                Select Case VersionInfo
                    Case "ios phone       "
                        m_DeviceType = eDeviceType.iPhone_iPod
                    Case "ios pad         "
                        m_DeviceType = eDeviceType.iPad
                    Case Else
                        m_DeviceType = eDeviceType.Unknown
                End Select
            Else
                m_DeviceType = eDeviceType.Unknown
            End If

        End If

    End Sub

    ''' <summary>
    ''' Fills Buffer from offset 0; a read of zero bytes means the peer closed, and the exception
    ''' then reaches RunWorkerCompleted as e.Error.
    ''' </summary>
    Private Sub ReadFull(ByVal Buffer() As Byte, ByVal Count As Integer)
        'Read until Count bytes have arrived, as a reply may come in several TCP segments
        Dim Offset As Integer = 0
        While Offset < Count
            Dim Bytes As Integer = NetStream.Read(Buffer, Offset, Count - Offset)
            If Bytes <= 0 Then Throw New IO.EndOfStreamException("Connection closed")
            Offset += Bytes
        End While
    End Sub

    ''' <summary>
    ''' Returns True only on the 'M' reply; False with no ConnectionError means the device rejected
    ''' the code, which DoWork turns into "Pair" and PairingRequired.
    ''' </summary>
    Private Function Pair() As Boolean
        Dim myWriteBuffer() As Byte
        Dim myReadBuffer(0) As Byte
        Dim myCompleteMessage As String

        'Exit if device not connected 
        If Client.Connected = False Then
            m_StatusLog &= "Pairing failed, device not connected" & vbCrLf
            RaiseEvent ConnectionError("Device not connected")
            Return False
        End If

        'Pair iPhone sync with Diving Log PC
        If m_PairCode.Length <> 4 Then m_PairCode = "0000"
        m_StatusLog &= "Send command 'm" & PairCode.Substring(0, 4) & "'" & vbCrLf
        ' The message is exactly 5 bytes: 'm' followed by the four pair-code characters.
        myWriteBuffer = Encoding.ASCII.GetBytes("m" & m_PairCode.Substring(0, 4))

        'Send 4 digit paircode
        Try
            NetStream.Write(myWriteBuffer, 0, 5)
        Catch ex As Exception
            m_StatusLog &= "Pairing failed, write error" & vbCrLf
            RaiseEvent ConnectionError("Write Error")
            Return False
        End Try


        'Receive acknoledge message
        myReadBuffer = New [Byte](0) {}
        Try
            NetStream.Read(myReadBuffer, 0, 1)
        Catch ex As Exception
            m_StatusLog &= "Pairing failed, read error" & vbCrLf
            RaiseEvent ConnectionError("Read Error")
            Return False
        End Try

        myCompleteMessage = Encoding.ASCII.GetString(myReadBuffer, 0, 1)
        m_StatusLog &= "Received '" & myCompleteMessage & "'" & vbCrLf

        ' 'C' is the device's refusal of the code, so it is logged but not raised as a connection
        ' error.
        If myCompleteMessage = "M" Then
            m_StatusLog &= "Pairing successful" & vbCrLf
            Return True
        ElseIf myCompleteMessage = "C" Then
            m_StatusLog &= "Pairing not successful" & vbCrLf
            Return False
        Else
            m_StatusLog &= "Wrong pairing answer received" & vbCrLf
            RaiseEvent ConnectionError("Wrong pairing answer received: " & myCompleteMessage)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Protocol: send 'g', expect 'G', then a 4-byte big-endian length followed by that many bytes
    ''' of database, which are written to the SQLite file.
    ''' </summary>
    Private Sub ReceiveFile()
        'Receive SQLite database from iPhone
        Dim myWriteBuffer() As Byte
        Dim myReadBuffer(0) As Byte
        Dim myCompleteMessage As Byte() = New [Byte](1024) {}
        Dim Bytes As Integer = 0
        Dim myTotalLength As Integer
        Dim myLength As Integer

        TransferOK = False

        ' An old file is deleted first; if it is locked, a new name is used instead so the
        ' transfer can still proceed.
        If IO.File.Exists(m_SQLiteDB) = True Then
            Try
                m_StatusLog &= "Deleting old SQLite DB: " & m_SQLiteDB & vbCrLf
                IO.File.Delete(m_SQLiteDB)
            Catch ex As Exception
                ' For example "C:\x\log.sql" becomes "C:\x\log" plus the current tick count plus
                ' ".sql"; ImportFile follows so the later import reads the same file.
                m_SQLiteDB = System.IO.Path.ChangeExtension(m_SQLiteDB, Nothing) & Now.Ticks.ToString & ".sql"
                m_StatusLog &= "Deleting failed, using new file name: " & m_SQLiteDB & vbCrLf
                clsSQLiteImp.ImportFile = m_SQLiteDB
            End Try
        End If

        Dim SQLiteFile As IO.FileStream
        Dim SQLiteWriter As IO.BinaryWriter
        Try
            ' FileMode.Create truncates any file left at this path, so a partial earlier transfer
            ' is not appended to.
            SQLiteFile = New IO.FileStream(m_SQLiteDB, IO.FileMode.Create, IO.FileAccess.Write)
            SQLiteWriter = New IO.BinaryWriter(SQLiteFile)
        Catch ex As Exception
            m_StatusLog &= "Cannot create new SQLite DB" & vbCrLf
            RaiseEvent FileError()
            Exit Sub
        End Try

        Try
            If Client.Connected = False Then
                m_StatusLog &= "Receive failed, device not connected" & vbCrLf
                RaiseEvent ConnectionError("Device not connected")
                Exit Sub
            End If

            'Send command to iPhone sync
            m_StatusLog &= "Send command 'g'" & vbCrLf
            myWriteBuffer = Encoding.ASCII.GetBytes("g")
            NetStream.Write(myWriteBuffer, 0, 1)

            'Receive answer from iPhone sync
            myReadBuffer = New [Byte](4) {}
            ' The answer is one byte; anything other than 'G' ends the receive with TransferOK
            ' still False.
            NetStream.Read(myReadBuffer, 0, 1)
            Dim myCompleteMessage2 As String = Encoding.ASCII.GetString(myReadBuffer, 0, 1)
            m_StatusLog &= "Received '" & myCompleteMessage2 & "'" & vbCrLf

            If myCompleteMessage2 = "G" Then
                m_StatusLog &= "Writing SQLite DB" & vbCrLf

                'Await file stream from iPhone sync
                ReadFull(myReadBuffer, 4)
                ' The 4-byte length arrives in network (big-endian) order and is converted to the
                ' host's order before use.
                myTotalLength = BitConverter.ToInt32(myReadBuffer, 0)
                myTotalLength = IPAddress.NetworkToHostOrder(myTotalLength)

                'Wait for response from iOS
                myLength = myTotalLength
                ' myLength counts the bytes still expected; each chunk is at most the 1025-byte
                ' buffer or the remaining count, whichever is smaller.
                While myLength > 0
                    If NetStream.DataAvailable = True Then
                        Bytes = NetStream.Read(myCompleteMessage, 0, Math.Min(myCompleteMessage.Length, myLength))
                        If Bytes <= 0 Then Exit While
                        SQLiteWriter.Write(myCompleteMessage, 0, Bytes)
                        myLength -= Bytes
                    ElseIf Client.Client.Poll(0, SelectMode.SelectRead) AndAlso Client.Client.Available = 0 Then
                        'Connection closed by device
                        m_StatusLog &= "Connection closed, " & myLength & " bytes missing" & vbCrLf
                        Exit While
                    Else
                        ' No data yet and the connection still open, so wait 500 ms before
                        ' checking again.
                        System.Threading.Thread.Sleep(500)
                    End If
                    ' Percent received, e.g. total 10000 with 2500 left gives (7500 / 10000) * 100
                    ' = 75.
                    BWorker.ReportProgress(CInt((((myTotalLength - myLength) / myTotalLength) * 100)), "Receiving")
                End While

                ' Only a complete read of the announced length counts as success; a closed
                ' connection leaves myLength above 0 and TransferOK False.
                If myLength = 0 Then
                    m_StatusLog &= "SQLite DB successful saved: " & m_SQLiteDB & vbCrLf
                    TransferOK = True
                End If
            End If
        Finally
            ' The Finally block closes the file on every exit path, including the Exit Sub taken
            ' when the device is not connected.
            SQLiteWriter.Close()
            SQLiteFile.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Protocol: send 'p' with the 4-byte big-endian file length, expect 'P', send 'd' followed by
    ''' the whole file, then wait for 'D'.
    ''' </summary>
    Private Sub SendFile()
        'Send sqlite database to iPhone
        Dim myWriteBuffer() As Byte = New [Byte](4) {}
        Dim myReadBuffer(0) As Byte
        Dim myCompleteMessage As Byte() = New [Byte](1024) {}

        TransferOK = False
        ' Opened before the Try so the Finally block always has a stream to close; a missing file
        ' throws here and reaches RunWorkerCompleted as e.Error.
        Dim SQLiteFile As New IO.FileStream(m_SQLiteDB, IO.FileMode.Open, IO.FileAccess.Read)
        Dim SQLiteReader As New IO.BinaryReader(SQLiteFile)

        Try
            'Exit if device not connected 
            If Client.Connected = False Then
                m_StatusLog &= "Send file failed, device not connected" & vbCrLf
                RaiseEvent ConnectionError("Device not connected")
                Exit Sub
            End If

            Array.Copy(Encoding.ASCII.GetBytes("p"), 0, myWriteBuffer, 0, 1)
            ' For example a 1000-byte file gives length 0x000003E8, sent as the bytes 00 00 03 E8.
            Array.Copy(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(CInt(SQLiteFile.Length))), 0, myWriteBuffer, 1, 4)

            'Send command to iPhone sync
            m_StatusLog &= "Send command 'p'" & vbCrLf
            NetStream.Write(myWriteBuffer, 0, 5)

            'Receive answer from iPhone sync
            myReadBuffer = New [Byte](0) {}
            NetStream.Read(myReadBuffer, 0, 1)
            Dim myCompleteMessage2 As String = Encoding.ASCII.GetString(myReadBuffer, 0, 1)
            m_StatusLog &= "Received '" & myCompleteMessage2 & "'" & vbCrLf

            If myCompleteMessage2 = "P" Then
                ' Grows the buffer to length + 1 elements, e.g. 1001 for a 1000-byte file: the 'd'
                ' byte at index 0 and the file from index 1.
                ReDim Preserve myWriteBuffer(CInt(SQLiteFile.Length))
                Array.Copy(Encoding.ASCII.GetBytes("d"), 0, myWriteBuffer, 0, 1)
                ' The whole file is read into memory and sent in a single write, so progress is
                ' reported once as 100 before the write.
                SQLiteReader.Read(myWriteBuffer, 1, CInt(SQLiteFile.Length))

                BWorker.ReportProgress(100, "Sending")

                m_StatusLog &= "Send  command 'd'" & vbCrLf
                m_StatusLog &= "Sending " & myWriteBuffer.Length & " bytes" & vbCrLf
                NetStream.Write(myWriteBuffer, 0, myWriteBuffer.Length)

                'Wait for response from iOS
                myCompleteMessage2 = ""
                ' Waits until one reply byte arrives or the device closes the connection; an empty
                ' reply leaves TransferOK False.
                While myCompleteMessage2.Length <= 0
                    If NetStream.DataAvailable = True Then
                        NetStream.Read(myReadBuffer, 0, 1)
                        myCompleteMessage2 = Encoding.ASCII.GetString(myReadBuffer, 0, 1)
                    ElseIf Client.Client.Poll(0, SelectMode.SelectRead) AndAlso Client.Client.Available = 0 Then
                        'Connection closed by device
                        m_StatusLog &= "Connection closed, no answer received" & vbCrLf
                        Exit While
                    Else
                        System.Threading.Thread.Sleep(500)
                    End If
                End While

                m_StatusLog &= "Received '" & myCompleteMessage2 & "'" & vbCrLf

                ' 'D' is the device's acknowledgement that it stored the database.
                If myCompleteMessage2 = "D" Then
                    'Successfully imported 
                    TransferOK = True
                End If
            ElseIf myCompleteMessage2 = "N" Then
                'Wrong command, pairing lost (sent command was "p")
            End If
        Finally
            SQLiteReader.Close()
            SQLiteFile.Close()
        End Try
    End Sub

    Private Sub BWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles BWorker.DoWork
        ' The result is the command name unless pairing or the transfer failed. RunWorkerCompleted uses it to
        ' chain AccessToSQLite into Send, and Receive into SQLiteToAccess.
        Dim RetVal As String = e.Argument 'Return value, via e.Result passed to BWorker_RunWorkerCompleted
        m_StatusLog &= "Executing command '" & e.Argument.ToString & "'" & vbCrLf

        ' Receive and Send each connect, pair, transfer and disconnect in one run; the conversion
        ' commands only touch local files.
        Select Case e.Argument.ToString
            Case "AccessToSQLite"
                clsSQLiteExp.Export()
                ' The export may have changed the file name, so m_SQLiteDB is taken from the
                ' exporter for the following Send.
                m_SQLiteDB = clsSQLiteExp.ExportFile

            Case "SQLiteToAccess"
                clsSQLiteImp.Import()

            Case "Receive"
                If Connect() = True Then
                    If Pair() = True Then
                        ReceiveFile()
                        Disconnect()
                        If TransferOK = False Then RetVal = "Error"
                    Else
                        RetVal = "Pair"
                    End If
                Else
                    RetVal = "Error"
                End If

            Case "Send"
                If Connect() = True Then
                    If Pair() = True Then
                        SendFile()
                        Disconnect()
                        If TransferOK = False Then RetVal = "Error"
                    Else
                        RetVal = "Pair"
                    End If
                End If

            Case "Disconnect"
                Disconnect()

        End Select

        e.Result = RetVal
    End Sub

    ''' <summary>
    ''' Maps the worker's state text to the class's events on the UI thread; any other state text is
    ''' ignored.
    ''' </summary>
    Private Sub BWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BWorker.ProgressChanged
        Select Case e.UserState.ToString
            Case "Converting"
                RaiseEvent ProgressChanged(e.ProgressPercentage, e.UserState)
            Case "Connected"
                RaiseEvent DeviceConnected()
            Case "Receiving"
                RaiseEvent ProgressChanged(e.ProgressPercentage, e.UserState)
            Case "Sending"
                RaiseEvent ProgressChanged(e.ProgressPercentage, e.UserState)
            Case "Disconnected"
                RaiseEvent DeviceDisconnected()
        End Select
    End Sub

    ''' <summary>
    ''' Reads the finished command's result and either ends the chain with TransferComplete or
    ''' starts the next command.
    ''' </summary>
    Private Sub BWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        ' Process results 
        If IsNothing(e.Error) = False Then
            m_StatusLog &= "Error: " & e.Error.Message & vbCrLf
            RaiseEvent ConnectionError(e.Error.Message)
            ' Queues a Disconnect so a socket left open by the failed step is closed.
            DisconnectDevice()
            Exit Sub
        End If

        Select Case e.Result.ToString
            Case "Pair"
                m_StatusLog &= "Pairing required" & vbCrLf
                RaiseEvent PairingRequired()

            Case "AccessToSQLite"
                m_StatusLog &= "Command 'AccessToSQLite' > 'Send'" & vbCrLf
                Command = "Send"
                ' IsBusy is already False when RunWorkerCompleted runs, so the next command can be
                ' started from inside this handler.
                BWorker.RunWorkerAsync(Command)

            Case "Send"
                ' The SQLite file is only a transfer copy, so it is removed after a successful
                ' send unless DeleteSQLiteDB is False.
                If IO.File.Exists(m_SQLiteDB) = True And m_DeleteSQLiteDB = True Then
                    Try
                        m_StatusLog &= "Deleting old SQLite DB: " & m_SQLiteDB & vbCrLf
                        System.IO.File.Delete(m_SQLiteDB)
                    Catch ex As Exception
                        m_StatusLog &= "Deleting old SQLite DB failed" & vbCrLf
                    End Try
                End If

                m_StatusLog &= "Transfer complete" & vbCrLf
                RaiseEvent TransferComplete()

            Case "Receive"
                If BackupOnly = True Then
                    m_StatusLog &= "Transfer complete" & vbCrLf
                    RaiseEvent TransferComplete()
                Else
                    m_StatusLog &= "Command 'Receive' > 'SQLiteToAccess'" & vbCrLf
                    Command = "SQLiteToAccess"
                    BWorker.RunWorkerAsync(Command)
                End If

            ' "Error" raises both ConnectionError and TransferComplete, so a caller waiting for
            ' completion is released either way.
            Case "Error"
                m_StatusLog &= "Transfer failed" & vbCrLf
                RaiseEvent ConnectionError("Transfer failed")
                RaiseEvent TransferComplete()

            Case "Disconnect"
                m_StatusLog &= "Transfer complete" & vbCrLf
                RaiseEvent TransferComplete()

            ' Covers SQLiteToAccess, which ends a normal receive chain.
            Case Else
                m_StatusLog &= "Transfer complete" & vbCrLf
                RaiseEvent TransferComplete()

        End Select
    End Sub

    ''' <summary>
    ''' Converts the exporter's row counts to a percent, e.g. 30 of 120 gives 25, shown through the
    ''' "Converting" progress state.
    ''' </summary>
    Private Sub clsSQLiteExp_ExportProgress(CurCount As Integer, Count As Integer) Handles clsSQLiteExp.ExportProgress
        BWorker.ReportProgress(CInt((CurCount / Count) * 100), "Converting")
    End Sub

    Private Sub clsSQLiteImp_ImportProgress(CurCount As Integer, Count As Integer) Handles clsSQLiteImp.ImportProgress
        BWorker.ReportProgress(CInt((CurCount / Count) * 100), "Converting")
    End Sub

#Region "Dispatcher Patch"
    'Microsoft needs to update dnssd.dll to actual ws2_32.dll version 
    'http://www.codeproject.com/Questions/458324/How-to-handle-ZeroConfService-DNSService-on-Window
    'http://www.codeproject.com/Articles/3969/DLL-Hell-What-it-is-and-how-to-solve-it
    Private Class DispatcherPatcher
        Implements System.ComponentModel.ISynchronizeInvoke

        Private Disp As Dispatcher

        ''' <summary>
        ''' Wraps a WPF Dispatcher so NetServiceBrowser, which expects ISynchronizeInvoke, can run
        ''' its callbacks on that Dispatcher's thread.
        ''' </summary>
        Public Sub New(WindowDispatcher As Dispatcher)
            Disp = WindowDispatcher
        End Sub

        Public Function Invoke(method As [Delegate], args() As Object) As Object Implements System.ComponentModel.ISynchronizeInvoke.Invoke
            ' Dispatcher.Invoke runs the delegate synchronously on the Dispatcher's thread and
            ' returns its result.
            Return Disp.Invoke(method, args)
        End Function

        Public Function BeginInvoke(method As [Delegate], args() As Object) As System.IAsyncResult Implements System.ComponentModel.ISynchronizeInvoke.BeginInvoke
            ' Only Invoke is forwarded to the Dispatcher; this member and the others below throw
            ' NotImplementedException if called.
            Throw New NotImplementedException()
        End Function

        Public Function EndInvoke(result As System.IAsyncResult) As Object Implements System.ComponentModel.ISynchronizeInvoke.EndInvoke
            Throw New NotImplementedException()
        End Function

        Public ReadOnly Property InvokeRequired As Boolean Implements System.ComponentModel.ISynchronizeInvoke.InvokeRequired
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
#End Region

End Class
End Namespace
