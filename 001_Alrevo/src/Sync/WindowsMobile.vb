' Moves a logbook database between a desktop Access file and a Windows Mobile device over RAPI,
' converting through an intermediate SQLite file. A send converts Access to SQLite on a
' BackgroundWorker, and the completion handler then starts the copy to the device. A receive
' copies the device file down, and the completion handler then imports it into Access. Each step's
' name is passed as the worker argument and echoed back as its result, which drives the chain,
' while the shared Command field tells the two progress timers which estimate to make. A 2-second
' search timer polls for devices, connects and reads partnership details from the registry.
Imports Microsoft.Win32

Namespace Alrevo.Sync

    ''' <summary>
    ''' Windows Mobile sync class.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class WindowsMobile

#Region "Protected Enums"

        ''' <summary>
        ''' Names the four worker steps; the worker and timers themselves dispatch on the matching
        ''' strings held in Command.
        ''' </summary>
        Private Enum eCommand
            Receive
            Send
            AccessToSQLite
            SQLiteToAccess
        End Enum

#End Region

#Region "Protected Variables"

        ''' <summary>
        ''' RAPI link used for every device query, copy and connect call in this class.
        ''' </summary>
        Private WithEvents WMRapi As New OpenNETCF.Desktop.Communication.RAPI
        Private WithEvents ActiveS As OpenNETCF.Desktop.Communication.ActiveSync
        ''' <summary>
        ''' Runs each conversion or copy step off the calling thread; it reports progress and can be
        ''' cancelled.
        ''' </summary>
        Private WithEvents BWorker As New System.ComponentModel.BackgroundWorker
        ''' <summary>
        ''' Polls for device arrival or removal once started by GetDevices.
        ''' </summary>
        Private WithEvents SearchTimer As New System.Windows.Forms.Timer
        ''' <summary>
        ''' During a receive it measures the growing local file; during a send it advances an
        ''' estimate using TransferRate.
        ''' </summary>
        Private WithEvents ProgressTimer1 As New System.Windows.Forms.Timer
        ''' <summary>
        ''' Used only while sending: it measures how much device free space has been consumed to
        ''' derive a transfer rate for ProgressTimer1.
        ''' </summary>
        Private WithEvents ProgressTimer2 As New System.Windows.Forms.Timer
        Private WithEvents clsSQLiteExp As New Export.SQLite
        Private WithEvents clsSQLiteImp As New Import.SQLite
        ''' <summary>
        ''' Name of the step currently running; the timers read it to decide which progress estimate
        ''' applies.
        ''' </summary>
        Private Command As String
        ''' <summary>
        ''' Highest percentage forwarded in the current step; DoWork resets it to 0 so each step
        ''' starts afresh.
        ''' </summary>
        Private LastProgress As Integer
        ''' <summary>
        ''' Device free space captured before a send; used for the space check and as the baseline
        ''' for measuring bytes written.
        ''' </summary>
        Private FreeSpaceBefore As Integer
        Private LocalFileSize As Long
        ''' <summary>
        ''' During a receive this is the device file size; during a send it is the estimated number
        ''' of bytes already on the device.
        ''' </summary>
        Private RemoteFileSize As Long
        Private TransferRate As Integer
        ''' <summary>
        ''' Seconds counted by ProgressTimer2 since the send copy began, used as the divisor for
        ''' TransferRate.
        ''' </summary>
        Private TimeElapsed As Single
        ''' <summary>
        ''' Last seen presence state, so the search timer raises connect and disconnect events only
        ''' on a change.
        ''' </summary>
        Private PreviousConnectState As Boolean = False

#End Region

#Region "Public Enums"


#End Region

#Region "Public Events"

        ''' <summary>
        ''' Event raised when a device is connected.
        ''' </summary>
        ''' <remarks></remarks>
        Public Event DeviceConnected()

        ''' <summary>
        ''' Event raised when a device is disconnected.
        ''' </summary>
        ''' <remarks></remarks>
        Public Event DeviceDisconnected()

        ''' <summary>
        ''' Event raised on transfer progress.
        ''' </summary>
        ''' <param name="Progress">Integer (0 to 100) for how many percent done.</param>
        ''' <param name="Message">Additional info about progress. Usually just a display tag.</param>
        ''' <remarks></remarks>
        Public Event ProgressChanged(ByVal Progress As Integer, ByVal Message As String)

        ''' <summary>
        ''' Event raised when progress is not available. Typically when device connection is lost.
        ''' </summary>
        ''' <remarks></remarks>
        Public Event ProgressNotAvailable()

        ''' <summary>
        ''' Event raised when a file transfer is complete.
        ''' </summary>
        ''' <remarks></remarks>
        Public Event TransferComplete()

        ''' <summary>
        ''' Event raised when a connection error occurs.
        ''' </summary>
        ''' <param name="ErrMessage">Error message.</param>
        ''' <remarks></remarks>
        Public Event ConnectionError(ByVal ErrMessage As String)

        ''' <summary>
        ''' Event raised when a file transfer error occurs.
        ''' </summary>
        ''' <param name="ErrMessage">Error message.</param>
        ''' <remarks></remarks>
        Public Event FileError(ByVal ErrMessage As String)

#End Region

#Region "Public Shared Variables"

        Private m_SQLiteLocalDB As String = ""
        ''' <summary>
        ''' Default device path for the database; any path containing "Storage" is treated as memory
        ''' card storage when sending.
        ''' </summary>
        Private m_SQLiteDeviceDB As String = "\My Documents\Logbook.sql"
        Private m_AccessDB As String = ""
        ''' <summary>
        ''' When True, the local SQLite file is deleted after a successful send step.
        ''' </summary>
        Private m_DeleteSQLiteDB As Boolean = True
        ''' <summary>
        ''' When True, SendFile skips the free-space check against device main storage.
        ''' </summary>
        Private m_StorageCard As Boolean = False
        Private m_PartnershipName As String
        Private m_PartnershipImage As Bitmap
        Private m_PartnershipGuid As Guid

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Constructor.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            BWorker.WorkerReportsProgress = True
            BWorker.WorkerSupportsCancellation = True
            ' Polls every 2 seconds, but stays disabled until GetDevices starts it.
            SearchTimer.Interval = 2000
            SearchTimer.Enabled = False
            ProgressTimer1.Enabled = False
            ProgressTimer2.Enabled = False
        End Sub

#End Region

#Region "Public Shared Properties"

        ''' <summary>
        ''' Local SQLite file used for transfers.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SQLiteLocalDB() As String
            Get
                SQLiteLocalDB = m_SQLiteLocalDB
            End Get
            Set(ByVal value As String)
                m_SQLiteLocalDB = value
            End Set
        End Property

        ''' <summary>
        ''' Device SQLite file used to transfer to.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SQLiteDeviceDB() As String
            Get
                SQLiteDeviceDB = m_SQLiteDeviceDB
            End Get
            Set(ByVal value As String)
                m_SQLiteDeviceDB = value
            End Set
        End Property

        ''' <summary>
        ''' Local Access database used for transfers and as the basis of the SQLite file name.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property AccessDB() As String
            Get
                AccessDB = m_AccessDB
            End Get
            Set(ByVal value As String)
                m_AccessDB = value
            End Set
        End Property

        ''' <summary>
        ''' True to delete the PC SQLite file on transfer completion.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property DeleteSQLiteDB() As Boolean
            Get
                DeleteSQLiteDB = m_DeleteSQLiteDB
            End Get
            Set(ByVal value As Boolean)
                m_DeleteSQLiteDB = value
            End Set
        End Property

        ''' <summary>
        ''' True to use a memory card to store the DB.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property StorageCard() As Boolean
            Get
                StorageCard = m_StorageCard
            End Get
            Set(ByVal value As Boolean)
                m_StorageCard = value
            End Set
        End Property

        ''' <summary>
        ''' Name of the device partnership.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property PartnershipName() As String
            Get
                PartnershipName = m_PartnershipName
            End Get
        End Property

        ''' <summary>
        ''' Image representing the device partnership.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property PartnershipImage() As Bitmap
            Get
                PartnershipImage = m_PartnershipImage
            End Get
        End Property

        ''' <summary>
        ''' GUID of the device connection.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property PartnershipGuid() As Guid
            Get
                PartnershipGuid = m_PartnershipGuid
            End Get
        End Property

        ''' <summary>
        ''' Connection status of device.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>Devices must be already connected for this value to be True.</remarks>
        Public ReadOnly Property DeviceIsConnected() As Boolean
            Get
                ' Reflects the live RAPI link, not the PreviousConnectState flag.
                DeviceIsConnected = WMRapi.Connected
            End Get
        End Property

        ''' <summary>
        ''' Connection status of device.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>If present, attempts will be made to connect.</remarks>
        Public ReadOnly Property DeviceIsPresent() As Boolean
            Get
                DeviceIsPresent = WMRapi.DevicePresent
            End Get
        End Property

#End Region

#Region "Public Shared Functions"

        ''' <summary>
        ''' Get sync analytics to help in debugging.
        ''' </summary>
        ''' <returns>Report of analytic information as a String.</returns>
        ''' <remarks></remarks>
        Public Function GetAnalytics() As String
            ' A separate info object with its own connection is used, so the report does not
            ' disturb this class's RAPI link.
            Dim DevInfo As New WindowsMobileInfo
            Dim FilePath As String
            Dim Version As String = ""
            Dim VInfo As FileVersionInfo

            DevInfo.Connect()

            ' Builds the report as one string: a header, then connection state, versions, the sync
            ' setting, and versions of the desktop sync components and libraries.
            Version = "Windows Mobile Sync Analytics - " & Now.ToString & ControlChars.NewLine & ControlChars.NewLine

            ' Add connection status
            If Not DevInfo.DeviceIsConnected Then
                If DevInfo.DeviceIsPresent Then
                    Version += "Device not connected, but present" & ControlChars.NewLine & ControlChars.NewLine
                Else
                    Version += "Device not connected!" & ControlChars.NewLine & ControlChars.NewLine
                End If
            End If

            ' Add Alrevo versions
            Version = Version & "PC Version: " & My.Application.Info.Version.ToString & ControlChars.NewLine
            ' DevInfo's values are read even when the device is not connected, so these lines may
            ' show whatever DevInfo returns in that state.
            Version = Version & "Mobile Version: " & DevInfo.AlrevoVersion & ControlChars.NewLine & ControlChars.NewLine

            ' Add various version info
            Version = Version & "Device Name: " & DevInfo.DeviceName & ControlChars.NewLine
            Version = Version & "Windows CE Version: " & DevInfo.DeviceVersion & ControlChars.NewLine
            Version = Version & "Windows CE Name: " & DevInfo.DeviceVersionName & ControlChars.NewLine
            Version = Version & "Windows Version: " & System.Environment.OSVersion.Version.ToString & ControlChars.NewLine
            Version = Version & "Windows Name: " & Tools.SystemTools.GetWindowsVersion() & ControlChars.NewLine
            Version = Version & ".NET CF Version: " & DevInfo.FrameworkVersion & ControlChars.NewLine
            ' Maps the device's RAPI policy to a labelled line; any other value prints the label
            ' with no value.
            Select Case DevInfo.RapiSetting
                Case WindowsMobileInfo.eRapiSetting.Blocked
                    Version += "Sync Setting: 0 = Blocked" & ControlChars.NewLine & ControlChars.NewLine
                Case WindowsMobileInfo.eRapiSetting.Allowed
                    Version += "Sync Setting: 1 = Allowed" & ControlChars.NewLine & ControlChars.NewLine
                Case WindowsMobileInfo.eRapiSetting.Standard
                    Version += "Sync Setting: 2 = Standard" & ControlChars.NewLine & ControlChars.NewLine
                Case Else
                    Version += "Sync Setting:" & ControlChars.NewLine & ControlChars.NewLine
            End Select

            ' Add synchronizatoin info
            FilePath = Tools.File.GetSpecialFolder(Environment.SpecialFolder.ProgramFiles) & "\Microsoft ActiveSync\WCESMgr.exe"
            If System.IO.File.Exists(FilePath) Then
                VInfo = FileVersionInfo.GetVersionInfo(FilePath)
                Version = Version & "ActiveSync: " & VInfo.FileVersion & ControlChars.NewLine
            Else
                Version = Version & "ActiveSync: Not Found" & ControlChars.NewLine
            End If
            FilePath = Tools.File.GetWindowsFolder(False) & "\WindowsMobile\wmdc.exe"
            If System.IO.File.Exists(FilePath) Then
                VInfo = FileVersionInfo.GetVersionInfo(FilePath)
                Version = Version & "Windows Mobile Device Center: " & VInfo.FileVersion & ControlChars.NewLine
            Else
                Version = Version & "Windows Mobile Device Center: Not Found" & ControlChars.NewLine
            End If
            FilePath = Tools.File.GetSystemFolder(False) & "\rapi.dll"
            If System.IO.File.Exists(FilePath) Then
                VInfo = FileVersionInfo.GetVersionInfo(FilePath)
                Version = Version & "Rapi.dll: " & VInfo.FileVersion & ControlChars.NewLine
            Else
                Version = Version & "Rapi.dll: Not Found" & ControlChars.NewLine
            End If
            FilePath = AlreVo.Common.AppPath & "OpenNETCF.Desktop.Communication.dll"
            If System.IO.File.Exists(FilePath) Then
                VInfo = FileVersionInfo.GetVersionInfo(FilePath)
                Version = Version & "OpenNETCF.Desktop.Communication.dll: " & VInfo.FileVersion & ControlChars.NewLine
            Else
                Version = Version & "OpenNETCF.Desktop.Communication.dll: Not Found" & ControlChars.NewLine
            End If
            ' This last entry ends without a newline, so the report has no trailing line break.
            FilePath = AlreVo.Common.AppPath & "System.Data.SQLite.dll"
            If System.IO.File.Exists(FilePath) Then
                VInfo = FileVersionInfo.GetVersionInfo(FilePath)
                Version = Version & "System.Data.SQLite.dll: " & VInfo.FileVersion
            Else
                Version = Version & "System.Data.SQLite.dll: Not Found!"
            End If

            ' Closes the separate connection opened at the start of this function.
            DevInfo.Disconnect()

            GetAnalytics = Version
        End Function

        ''' <summary>
        ''' Device file exists.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>If true, Windows Mobile device is connected.</remarks>
        Public Function DeviceFileExists() As Boolean
            ' When not connected the function falls through and returns the Boolean default,
            ' False.
            If WMRapi.Connected Then
                DeviceFileExists = WMRapi.DeviceFileExists(m_SQLiteDeviceDB)
            End If
        End Function

#End Region

#Region "Public Shared Subs"

        ''' <summary>
        ''' Get attached Windows Mobile devices.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub GetDevices()
            ' Clearing the flag first means a present device always gets connected and announced
            ' here, even if it was already seen; the ElseIf cannot fire on this call, so
            ' disconnects are left to the timer.
            PreviousConnectState = False
            ' Starts the 2-second polling that SearchTimer_Tick continues.
            SearchTimer.Enabled = True
            If WMRapi.DevicePresent And Not PreviousConnectState Then
                PreviousConnectState = True
                Connect()
                GetDeviceInfo()
                RaiseEvent DeviceConnected()
            ElseIf Not WMRapi.DevicePresent And PreviousConnectState Then
                PreviousConnectState = False
                RaiseEvent DeviceDisconnected()
            End If
        End Sub

        ''' <summary>
        ''' Stop searching for devices.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub StopSearch()
            ' Stop automatic scanning
            SearchTimer.Enabled = False
        End Sub

        ''' <summary>
        ''' Get information about the attached Windows Mobile device.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub GetDeviceInfo()
            Dim DeviceGuid As Guid
            Dim PartnerGuid As Guid
            Dim SubKey As String
            Dim SubKeys As String()
            Dim PartnerIcons As System.Drawing.IconLib.MultiIcon
            Dim PartnerKey As RegistryKey
            Dim RegKey As RegistryKey = Nothing

            PartnerIcons = New System.Drawing.IconLib.MultiIcon

            Dim RegValue As String

            Try
                ' If the key is missing, OpenSubKey returns Nothing and GetValue then throws, so
                ' the Catch turns a missing key into an empty value.
                RegKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows CE Services")
                RegValue = RegKey.GetValue("DeviceHardwareId", "").ToString
            Catch ex As Exception
                RegValue = ""
            End Try

            ' Without a hardware id from the desktop registry there is nothing to match against,
            ' so the partnership fields keep their earlier values.
            If RegValue <> "" And Not IsNothing(RegKey) Then
                Try
                    ' A value that does not parse as a GUID becomes Guid.Empty, which skips the
                    ' partner search below.
                    DeviceGuid = New Guid(RegValue)
                    m_PartnershipGuid = DeviceGuid
                Catch ex As Exception
                    DeviceGuid = New Guid
                    m_PartnershipGuid = New Guid
                End Try

                ' Cleared before the search so a device that matches no partner ends with an empty
                ' name and no image.
                m_PartnershipName = ""
                m_PartnershipImage = Nothing

                If DeviceGuid <> Guid.Empty Then
                    Using PartnersKey As RegistryKey = RegKey.OpenSubKey("Partners")
                        SubKeys = PartnersKey.GetSubKeyNames
                    End Using
                    ' Each subkey under Partners is one known partnership; the one whose hardware
                    ' id equals the current device's id supplies name and icon.
                    For Each SubKey In SubKeys
                        PartnerKey = RegKey.OpenSubKey("Partners\" & SubKey)
                        Try
                            ' A partner without an id gets a fresh random GUID, so it can never
                            ' match the device; an unparsable id becomes Guid.Empty.
                            PartnerGuid = New Guid(PartnerKey.GetValue("DeviceHardwareId", Guid.NewGuid.ToString).ToString)
                        Catch ex As Exception
                            PartnerGuid = New Guid
                        End Try

                        If DeviceGuid = PartnerGuid Then
                            ' Name fallback order: the partnership name, then the device's own
                            ' ident Name read over RAPI, then OemInfo, then DisplayName.
                            m_PartnershipName = PartnerKey.GetValue("PartnershipName", "").ToString
                            If m_PartnershipName = "" Then
                                Dim IdentKey As OpenNETCF.Desktop.Communication.CERegistryKey = OpenNETCF.Desktop.Communication.CERegistry.LocalMachine.OpenSubKey("ident")
                                m_PartnershipName = CType(IdentKey.GetValue("Name", ""), String)
                                IdentKey.Close()
                            End If
                            If m_PartnershipName = "" Then
                                m_PartnershipName = PartnerKey.GetValue("OemInfo", "").ToString
                            End If
                            If m_PartnershipName = "" Then
                                m_PartnershipName = PartnerKey.GetValue("DisplayName", "").ToString
                            End If
                            ' Icon path is the user's application data folder plus the partner's
                            ' DataFolder (default Microsoft\ActiveSync\Profiles\<subkey>) plus the
                            ' icon file name (default Sync.ico).
                            RegValue = Tools.File.GetSpecialFolder(Environment.SpecialFolder.ApplicationData)
                            RegValue &= PartnerKey.GetValue("DataFolder", "\Microsoft\ActiveSync\Profiles\" & SubKey).ToString
                            RegValue &= "\" & PartnerKey.GetValue("DeviceIconFile", "Sync.ico").ToString

                            If System.IO.File.Exists(RegValue) Then
                                Try
                                    PartnerIcons.Load(RegValue)
                                    ' Scans the images of the first icon in the file; every image
                                    ' wider than 128 pixels overwrites the result, so the last
                                    ' such image is kept.
                                    For Each IconImg As System.Drawing.IconLib.IconImage In PartnerIcons.Item(0)
                                        'Bitmap device icon
                                        If IconImg.Size.Width > 128 Then
                                            m_PartnershipImage = IconImg.Icon.ToBitmap
                                        End If
                                    Next
                                Catch ex As Exception
                                    ' If the icon library fails to load or read the file, the
                                    ' standard Icon class is asked for a 256 by 256 image from the
                                    ' same file.
                                    m_PartnershipImage = New System.Drawing.Icon(RegValue, 256, 256).ToBitmap
                                End Try
                            End If
                        End If
                        ' Each partner key is closed inside the loop, whether or not it matched.
                        If PartnerKey IsNot Nothing Then PartnerKey.Close()
                    Next
                End If
            End If
            If RegKey IsNot Nothing Then RegKey.Close()
        End Sub

        ''' <summary>
        ''' Connect to Windows Mobile device.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Connect()
            ' Connecting is attempted only when a device is present; otherwise the call does
            ' nothing.
            If WMRapi.DevicePresent Then WMRapi.Connect()
        End Sub

        ''' <summary>
        ''' Disconnect from connected Windows Mobile device.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Disconnect()
            WMRapi.Disconnect()
        End Sub

        ''' <summary>
        ''' Export file to device.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub SendToDevice()
            ' When no local SQLite path was set, it is derived from the Access database's folder
            ' and the FileOnly result with ".sql" appended, and it is kept for later calls.
            If m_SQLiteLocalDB = "" Then m_SQLiteLocalDB = Tools.File.PathOnly(m_AccessDB) & "\" & Tools.File.FileOnly(m_AccessDB, True) & ".sql"
            clsSQLiteExp.ExportFile = m_SQLiteLocalDB
            clsSQLiteExp.RTF2Plaintext = True

            ' The export settings above are applied even when the device turns out not to be
            ' connected.
            If Not WMRapi.Connected Then
                RaiseEvent ConnectionError("Device not connected.")
                Exit Sub
            End If

            ' The old device copy is removed first; a RAPI failure here is treated as the file
            ' being open on the device, and TransferComplete is raised so callers can reset.
            If WMRapi.DeviceFileExists(m_SQLiteDeviceDB) Then
                Try
                    WMRapi.DeleteDeviceFile(m_SQLiteDeviceDB)
                Catch Ex As OpenNETCF.Desktop.Communication.RAPIException
                    RaiseEvent ConnectionError("Please close Diving Log on the device.")
                    RaiseEvent TransferComplete()
                    Exit Sub
                Catch Ex As Exception
                    RaiseEvent ConnectionError(Ex.Message)
                    RaiseEvent TransferComplete()
                    Exit Sub
                End Try
            End If

            ' Example: "\Storage Card\Logbook.sql" turns the memory-card flag on, while the
            ' default "\My Documents\Logbook.sql" leaves it as it was; this code only ever sets it
            ' to True.
            If m_SQLiteDeviceDB.Contains("Storage") Then
                m_StorageCard = True
            End If

            TimeElapsed = 0
            TransferRate = 0
            ' Free space is taken before conversion starts, so ProgressTimer2 can later measure
            ' how much the copy has written.
            FreeSpaceBefore = FreeSpace()

            ProgressTimer1.Interval = 500
            ProgressTimer2.Interval = 500

            ' ProgressTimer2 is enabled now but does nothing until Command becomes "Send" after
            ' the conversion step finishes.
            ProgressTimer2.Enabled = True

            Command = "AccessToSQLite"
            ' If the worker is already busy the request is dropped, though the timer above is
            ' already running.
            If Not BWorker.IsBusy Then BWorker.RunWorkerAsync(Command)

        End Sub

        ''' <summary>
        ''' Import file from device.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ReceiveFromDevice()
            If m_SQLiteLocalDB = "" Then m_SQLiteLocalDB = Tools.File.PathOnly(m_AccessDB) & "\" & Tools.File.FileOnly(m_AccessDB, True) & ".sql"
            clsSQLiteImp.ImportFile = m_SQLiteLocalDB

            If Not WMRapi.Connected Then
                RaiseEvent ConnectionError("Device not connected.")
                Exit Sub
            End If

            ' The stale local copy is removed so ProgressTimer1's length reading counts only the
            ' new download.
            If System.IO.File.Exists(m_SQLiteLocalDB) Then
                System.IO.File.Delete(m_SQLiteLocalDB)
            End If

            ' Example: a 2,000,000-byte device file with 500,000 bytes already copied locally
            ' gives ProgressTimer1 a reading of 25.
            RemoteFileSize = GetFilesize(m_SQLiteDeviceDB)

            ' With no known remote size a percentage cannot be computed, so listeners are told
            ' progress is unavailable instead.
            If RemoteFileSize > 0 Then
                ProgressTimer1.Interval = 500
                ProgressTimer1.Enabled = True
            Else
                RaiseEvent ProgressNotAvailable()
            End If

            Command = "Receive"
            If Not BWorker.IsBusy Then BWorker.RunWorkerAsync(Command)

        End Sub

        ''' <summary>
        ''' Load SQLite DB to Access DB. For debug use only.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub DebugImport()
            ' Runs only the import step. Its completion falls to the Case Else branch, which
            ' raises TransferComplete.
            If m_SQLiteLocalDB = "" Then m_SQLiteLocalDB = Tools.File.PathOnly(m_AccessDB) & "\" & Tools.File.FileOnly(m_AccessDB, True) & ".sql"
            clsSQLiteImp.ImportFile = m_SQLiteLocalDB

            Command = "SQLiteToAccess"
            If Not BWorker.IsBusy Then BWorker.RunWorkerAsync(Command)
        End Sub

        ''' <summary>
        ''' Load Access DB to SQLite DB. For debug use only.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub DebugExport()
            ' Runs the conversion only, but its completion is handled like any "AccessToSQLite"
            ' result and so chains into a "Send" step.
            If m_SQLiteLocalDB = "" Then m_SQLiteLocalDB = Tools.File.PathOnly(m_AccessDB) & "\" & Tools.File.FileOnly(m_AccessDB, True) & ".sql"
            clsSQLiteExp.ExportFile = m_SQLiteLocalDB
            clsSQLiteExp.RTF2Plaintext = True

            Command = "AccessToSQLite"
            If Not BWorker.IsBusy Then BWorker.RunWorkerAsync(Command)
        End Sub

#End Region

#Region "Private Shared Subs"

        ''' <summary>
        ''' Copy file to device.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub SendFile()
            ' Runs on the worker thread; failures are raised as ConnectionError rather than
            ' thrown, so the completion handler still treats the step as a finished "Send".
            If WMRapi.Connected Then
                If System.IO.File.Exists(m_SQLiteLocalDB) Then
                    Dim FI As New System.IO.FileInfo(m_SQLiteLocalDB)
                    LocalFileSize = FI.Length
                    ' The free-space check is skipped for memory card storage. A FreeSpace result
                    ' of 0 fails the check for any non-empty file.
                    If FreeSpaceBefore >= LocalFileSize Or m_StorageCard Then
                        ' DeviceFileExists is used here on the folder part of the device path; a
                        ' missing folder is created before copying.
                        If Not WMRapi.DeviceFileExists(Tools.File.PathOnly(m_SQLiteDeviceDB)) Then
                            Try
                                WMRapi.CreateDeviceDirectory(Tools.File.PathOnly(m_SQLiteDeviceDB))
                            Catch Ex As Exception
                                RaiseEvent ConnectionError("Device folder doesn't exist.")
                                Exit Sub
                            End Try
                        End If

                        Try
                            ' A 0 "Sending" report passes the progress filter because DoWork reset
                            ' LastProgress to 0.
                            BWorker.ReportProgress(0, "Sending")
                            ' The final True argument allows an existing device file to be
                            ' overwritten.
                            WMRapi.CopyFileToDevice(m_SQLiteLocalDB, m_SQLiteDeviceDB, True)
                        Catch Ex As Exception
                            RaiseEvent ConnectionError(Ex.Message)
                        End Try
                    Else
                        RaiseEvent ConnectionError("Not enough free space on device.")
                    End If
                Else
                    RaiseEvent ConnectionError("Local SQLite DB not found.")
                End If
            Else
                RaiseEvent ConnectionError("Device not connected.")
            End If
        End Sub

        ''' <summary>
        ''' Copy file from device.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ReceiveFile()
            ' Like SendFile, errors are only raised as events, so the completion handler still
            ' moves on to the import step.
            If WMRapi.Connected Then
                If WMRapi.DeviceFileExists(m_SQLiteDeviceDB) Then
                    Try
                        ' A RAPI failure during the copy is reported as the database being open on
                        ' the device.
                        WMRapi.CopyFileFromDevice(m_SQLiteLocalDB, m_SQLiteDeviceDB, True)
                    Catch Ex As OpenNETCF.Desktop.Communication.RAPIException
                        RaiseEvent ConnectionError("Please close Diving Log on the device.")
                    Catch Ex As Exception
                        RaiseEvent ConnectionError(Ex.Message)
                    End Try
                Else
                    RaiseEvent ConnectionError("Remote SQLite DB not found.")
                End If
            Else
                RaiseEvent ConnectionError("Device not connected.")
            End If
        End Sub

        ''' <summary>
        ''' Get free space on device.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function FreeSpace() As Integer
            ' Returns 0 both when not connected and when the query fails; the failure also raises
            ' ConnectionError.
            If WMRapi.Connected Then
                Dim Storeinfo As OpenNETCF.Desktop.Communication.STORE_INFORMATION
                Try
                    WMRapi.GetDeviceStoreInformation(Storeinfo)
                    FreeSpace = Storeinfo.dwFreeSize
                Catch Ex As Exception
                    RaiseEvent ConnectionError(Ex.Message)
                    FreeSpace = 0
                End Try
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Get filesize of PC or device file.
        ''' </summary>
        ''' <param name="FileName">Name of file to get size of.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetFilesize(ByVal FileName As String) As Long
            ' Returns 0 when not connected, when the device database is missing, or when the size
            ' query fails.
            If WMRapi.Connected Then
                If WMRapi.DeviceFileExists(m_SQLiteDeviceDB) Then
                    Try
                        GetFilesize = WMRapi.GetDeviceFileSize(FileName)
                    Catch Ex As Exception
                        RaiseEvent ConnectionError(Ex.Message)
                        GetFilesize = 0
                    End Try
                Else
                    GetFilesize = 0
                End If
            Else
                GetFilesize = 0
            End If
        End Function

#End Region

#Region "BWorker Events"

        ''' <summary>
        ''' Called when BWorker.RunWorkerAsync is called.
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub BWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
            ' The argument string is returned unchanged as the result, so RunWorkerCompleted can
            ' tell which step just ran.
            Dim Result As String = CType(e.Argument, String)

            LastProgress = 0

            ' An unrecognised argument does no work but still completes, which ends in the Case
            ' Else branch and TransferComplete.
            Select Case e.Argument.ToString
                Case "AccessToSQLite"
                    clsSQLiteExp.Export()
                Case "SQLiteToAccess"
                    clsSQLiteImp.Import()
                Case "Receive"
                    ReceiveFile()
                Case "Send"
                    SendFile()
            End Select

            e.Result = Result

        End Sub

        ''' <summary>
        ''' Called when BWorker reports progress.
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub BWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged

            'Hack fix to Windows bug in ActiveSync where it doesn't handle sharing violations of communication port very well. If progress
            'decreases we ignore whatever ticks occured in the last second (0 to 3 ticks).
            'It is important for the user to understand that that activesync copy took scratch and another take must be tried.
            '    See http://www.codeproject.com/useritems/ActiveSync_Bug.asp for more details.
            If e.ProgressPercentage >= LastProgress Then
                ' Decreasing values are dropped, so a percentage shown to listeners never goes
                ' backwards within one step.
                LastProgress = e.ProgressPercentage
                ' Only the three known tags are forwarded; reports with any other tag are
                ' swallowed.
                Select Case e.UserState.ToString
                    Case "Converting"
                        RaiseEvent ProgressChanged(e.ProgressPercentage, CType(e.UserState, String))
                    Case "Receiving"
                        RaiseEvent ProgressChanged(e.ProgressPercentage, CType(e.UserState, String))
                    Case "Sending"
                        RaiseEvent ProgressChanged(e.ProgressPercentage, CType(e.UserState, String))
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Called when BWorker has finished a command.
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
            ' Result must not be read when Error is set, because reading it then throws; so the
            ' error path stops both timers and exits first.
            If e.Error IsNot Nothing Then
                ProgressTimer2.Enabled = False
                ProgressTimer1.Enabled = False
                RaiseEvent FileError(e.Error.Message)
                RaiseEvent TransferComplete()
                Exit Sub
            End If
            ' Chaining: "AccessToSQLite" leads to "Send", and "Receive" leads to "SQLiteToAccess".
            ' "Send" and every other step end the transfer.
            Select Case e.Result.ToString
                Case "AccessToSQLite"
                    Command = "Send"
                    ' By the time this handler runs the worker is no longer busy, so the next step
                    ' can start without an IsBusy check.
                    BWorker.RunWorkerAsync(Command)
                Case "Send"
                    If System.IO.File.Exists(m_SQLiteLocalDB) And m_DeleteSQLiteDB Then
                        Try
                            ' A failed delete is ignored so the transfer still completes.
                            System.IO.File.Delete(m_SQLiteLocalDB)
                        Catch Ex As Exception
                        End Try
                    End If
                    ProgressTimer2.Enabled = False
                    ProgressTimer1.Enabled = False
                    RaiseEvent TransferComplete()
                Case "Receive"
                    ' Only the receive timer is stopped; the import that follows reports its own
                    ' "Converting" progress.
                    ProgressTimer1.Enabled = False
                    Command = "SQLiteToAccess"
                    BWorker.RunWorkerAsync(Command)
                Case Else
                    RaiseEvent TransferComplete()
            End Select
        End Sub

        ''' <summary>
        ''' Same edge detection as in GetDevices, but the flag is kept between ticks, so each change
        ''' raises one connect or disconnect event.
        ''' </summary>
        Private Sub SearchTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles SearchTimer.Tick
            If WMRapi.DevicePresent And Not PreviousConnectState Then
                PreviousConnectState = True
                Connect()
                GetDeviceInfo()
                RaiseEvent DeviceConnected()
            ElseIf Not WMRapi.DevicePresent And PreviousConnectState Then
                PreviousConnectState = False
                RaiseEvent DeviceDisconnected()
            End If

        End Sub

        ''' <summary>
        ''' Progress tick
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub ProgressTimer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ProgressTimer1.Tick
            Dim Progress As Integer
            Dim FI As System.IO.FileInfo

            ' The commands are compared against Command, which changes as the worker chain moves
            ' through its steps.
            Select Case Command
                Case "Send"
                    If LocalFileSize > 0 Then
                        ' Estimate between measurements: at 1,000,000 per second and a 500 ms
                        ' interval, each tick adds 500,000; with 1,000,000 estimated out of a
                        ' 4,000,000-byte file it reports 25.
                        RemoteFileSize += TransferRate * (ProgressTimer1.Interval / 1000)
                        Progress = CType(RemoteFileSize / LocalFileSize * 100, Integer)
                        ' The estimate can overshoot the real size, so the value is capped at 100.
                        If Progress > 100 Then Progress = 100
                        ' Reports go through the worker so they pass the same decreasing-value
                        ' filter as the worker's own reports.
                        If BWorker.IsBusy Then BWorker.ReportProgress(Progress, "Sending")
                    End If
                Case "Receive"
                    If RemoteFileSize > 0 And System.IO.File.Exists(m_SQLiteLocalDB) Then
                        FI = New System.IO.FileInfo(m_SQLiteLocalDB)
                        LocalFileSize = FI.Length
                        ' Progress is the share of the device file size that has appeared locally
                        ' so far.
                        Progress = CType(LocalFileSize / RemoteFileSize * 100, Integer)
                        If Progress > 100 Then Progress = 100
                        If BWorker.IsBusy Then BWorker.ReportProgress(Progress, "Receiving")
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Progress tick
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub ProgressTimer2_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ProgressTimer2.Tick
            If Command = "Send" Then
                Dim FreeSpaceNow As Integer
                ' Adds the current interval, which is 0.5 seconds on the first tick and 3 seconds
                ' once a rate has been seen.
                TimeElapsed += ProgressTimer2.Interval / 1000
                FreeSpaceNow = FreeSpace()
                ' Bytes written are measured as free space consumed. For example, 10,000,000 free
                ' before and 9,500,000 now gives 500,000; after 0.5 seconds that is a TransferRate
                ' of 1,000,000.
                RemoteFileSize = FreeSpaceBefore - FreeSpaceNow
                ' Free space can rise during a copy, so negative differences are treated as
                ' nothing written.
                If RemoteFileSize < 0 Then RemoteFileSize = 0
                TransferRate = CType(RemoteFileSize / TimeElapsed, Integer)
                ' Once a rate exists, ProgressTimer1 interpolates and this timer slows to 3
                ' seconds to re-measure; each measurement replaces the estimated RemoteFileSize.
                If TransferRate > 0 Then
                    If Not ProgressTimer1.Enabled Then ProgressTimer1.Enabled = True
                    If ProgressTimer2.Interval < 3000 Then ProgressTimer2.Interval = 3000
                Else
                    ' If no space has been consumed yet, as on a memory card whose space is not
                    ' measured here, both timers stop and progress is reported as unavailable.
                    ProgressTimer1.Enabled = False
                    ProgressTimer2.Enabled = False
                    RaiseEvent ProgressNotAvailable()
                End If
            End If
        End Sub

        Private Sub clsSQLiteExp_ExportProgress(ByVal CurCount As Integer, ByVal Count As Integer) Handles clsSQLiteExp.ExportProgress
            ' Converts record counts to a percentage, e.g. 25 of 200 gives 12.5, which CType
            ' rounds to 12; Count is expected to be above zero.
            BWorker.ReportProgress(CType(CurCount / Count * 100, Integer), "Converting")
        End Sub

        Private Sub clsSQLiteImp_ImportProgress(ByVal CurCount As Integer, ByVal Count As Integer) Handles clsSQLiteImp.ImportProgress
            ' Import progress uses the same "Converting" tag and calculation as export, so
            ' listeners cannot tell the two steps apart by tag.
            BWorker.ReportProgress(CType(CurCount / Count * 100, Integer), "Converting")
        End Sub

#End Region

    End Class

End Namespace
