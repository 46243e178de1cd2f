' Finds Android phones that show up either as a drive letter or as MTP portable devices, and moves
' the dive logbook to and from them in one of several exchange formats. The AndroidFormat setter
' chooses the file name, the device folder and which directions work. GetDevices fills DeviceList,
' and the drive watcher handlers and a one-second timer call it again when hardware changes.
' SendToDevice and ReceiveFromDevice give the exchange path to the exporter and importer objects
' and start the BackgroundWorker with "Export" or "Import"; DoWork then dispatches by format, and
' RunWorkerCompleted copies an exported file to an MTP device before raising TransferComplete. For
' MTP devices the file passes through a local copy under Common.AppDataPath, and SetAlrevoFolder
' runs on the connected device before each folder loop because it can change m_ObtaVanFolder.
Imports System.IO
Imports PortableDevices
Imports System.Windows.Media.Imaging
Imports System.ComponentModel
Imports System.Data.OleDb

Namespace Alrevo.Sync
    Public Class Android
        Public Event DeviceConnected()
        Public Event DeviceDisconnected()
        Public Event ProgressChanged(ByVal Progress As Integer, ByVal Message As String)
        Public Event TransferComplete()
        Public Event ConnectionError(ByVal ErrMessage As String)

        ''' <summary>
        ''' Its DeviceArrived and DeviceRemoved events are handled near the end of the class; it is
        ''' created in New with the window and disposed by StopSearch.
        ''' </summary>
        Private WithEvents m_DeviceWatcher As Tools.USB.DriveDetector

        ''' <summary>
        ''' One converter per format, declared WithEvents so their progress events can be forwarded
        ''' through BWorker.ReportProgress by the handlers at the end of the class.
        ''' </summary>
        Private WithEvents clsAndroidExp As New Export.Android
        Private WithEvents clsAndroidImp As New Import.Android
        Private WithEvents clsSQLiteExp As New Export.SQLite
        Private WithEvents clsSQLiteImp As New Import.SQLite
        Private WithEvents clsDiveMateImp As New Import.DiveMate

        ''' <summary>
        ''' Runs export and import off the calling thread; the argument string "Export" or "Import"
        ''' selects the branch in DoWork and comes back as e.Result in RunWorkerCompleted.
        ''' </summary>
        Private WithEvents BWorker As New System.ComponentModel.BackgroundWorker
        ''' <summary>
        ''' A Windows Forms timer, so Tick runs on the UI thread; the watcher handlers start it for
        ''' non-volume changes, and its Tag holds the device count seen at that moment.
        ''' </summary>
        Private WithEvents MTPTimer As New System.Windows.Forms.Timer

        ''' <summary>
        ''' Timer counter
        ''' Every second
        ''' </summary>
        Private TimerCount As Integer

        ''' <summary>
        ''' Folder names relative to a drive or storage root. They are only set by the AlreVo
        ''' format.
        ''' </summary>
        Private AlrevoRootDir As String
        ''' <summary>
        ''' Both stay Nothing until AndroidFormat is set to AlreVo and keep their values after a
        ''' switch to another format; GetDevices and GetAnalytics test the root name with
        ''' IsNullOrEmpty before using it.
        ''' </summary>
        Private AlrevoSafeDir As String

        ''' <summary>
        ''' Sub DIR for Alrevo
        ''' </summary>
        Private m_ObtaVanFolder As String

        ''' <summary>
        ''' Logbook database
        ''' </summary>
        Private m_ObtaVanFile As String

        Public Property AndroidFormat As eAndroidFormat
            Get
                Return m_AndroidFormat
            End Get
            Set(value As eAndroidFormat)
                ' Sets file name, folder, available directions and website for the format. A
                ' non-empty exchange file keeps its folder and takes the new file name. Example:
                ' "E:\obtavan\old.sql" becomes "E:\obtavan\dives.txt" for ObtaVan.
                m_AndroidFormat = value
                ' Passed on so the Android exporter also knows the current format; FileFilter
                ' returns that exporter's SaveFileFilter for ObtaVan and ScubaLog.
                clsAndroidExp.AndroidFormat = m_AndroidFormat

                Select Case m_AndroidFormat
                    ' None empties the file, folder, exchange path and website and turns both
                    ' directions off.
                    Case eAndroidFormat.None
                        m_ObtaVanFile = ""
                        m_ObtaVanFolder = ""
                        m_ExportAvailable = False
                        m_ImportAvailable = False
                        m_ExchangeFile = ""
                        m_Website = ""
                    Case eAndroidFormat.ObtaVan
                        m_ObtaVanFile = "dives.txt"
                        m_ObtaVanFolder = "obtavan"
                        m_ExportAvailable = True
                        m_ImportAvailable = True
                        If m_ExchangeFile <> "" Then m_ExchangeFile = Tools.File.PathOnly(m_ExchangeFile) & "\" & m_ObtaVanFile
                        m_Website = "https://play.google.com/store/apps/details?id=com.shuffledbits.obtavankey.activity"
                    ' ScubaLog can only be sent, so ImportAvailable is False even though DoWork
                    ' has an import branch for it.
                    Case eAndroidFormat.ScubaLog
                        m_ObtaVanFile = "SCUBALog.db"
                        m_ObtaVanFolder = "ObtaVan"
                        m_ExportAvailable = True
                        m_ImportAvailable = False
                        If m_ExchangeFile <> "" Then m_ExchangeFile = Tools.File.PathOnly(m_ExchangeFile) & "\" & m_ObtaVanFile
                        m_Website = "https://play.google.com/store/apps/details?id=cc.coldbeer.scubalog"
                    Case eAndroidFormat.DiveMate
                        ' The file is named after the open logbook: Common.LogFile
                        ' "D:\Log\MyDives.mdb" gives "MyDives.sql".
                        m_ObtaVanFile = IO.Path.GetFileNameWithoutExtension(Common.LogFile) & ".sql"
                        m_ObtaVanFolder = "DiveMate\AlreVo"
                        m_ExportAvailable = True
                        m_ImportAvailable = True
                        If m_ExchangeFile <> "" Then m_ExchangeFile = Tools.File.PathOnly(m_ExchangeFile) & "\" & m_ObtaVanFile
                        m_Website = "https://www.divemate.de"
                    Case eAndroidFormat.AlreVo
                        m_ObtaVanFile = IO.Path.GetFileNameWithoutExtension(Common.LogFile) & ".sql"
                        ' Only this case fills AlrevoRootDir and AlrevoSafeDir; the folder starts
                        ' as the safe path, and GetDevices and SetAlrevoFolder may later switch it
                        ' to the root name.
                        AlrevoRootDir = "Diving Log"
                        AlrevoSafeDir = "Android\data\com.alrevo.obtavan\files\Logbook"
                        m_ObtaVanFolder = AlrevoSafeDir
                        m_ExportAvailable = True
                        m_ImportAvailable = True
                        If m_ExchangeFile <> "" Then m_ExchangeFile = Tools.File.PathOnly(m_ExchangeFile) & "\" & m_ObtaVanFile
                        m_Website = "https://play.google.com/store/apps/details?id=com.alrevo.obtavan"
                End Select
            End Set
        End Property
        Private m_AndroidFormat As eAndroidFormat


        ''' <summary>
        ''' Apart from None, each value differs only in the file name, folder, directions and
        ''' website that the AndroidFormat setter assigns.
        ''' </summary>
        Public Enum eAndroidFormat
            None
            ObtaVan
            ScubaLog
            DiveMate
            AlreVo
        End Enum

        ''' <summary>
        ''' Replacement exchange file
        ''' </summary>
        Public Property ExchangeFile As String
            Get
                Return m_ExchangeFile
            End Get
            Set(value As String)
                ' The value is stored unchecked; it is first tested when a transfer starts, and a
                ' later format change keeps its folder but swaps the file name.
                m_ExchangeFile = value
            End Set
        End Property
        Private m_ExchangeFile As String

        ''' <summary>
        ''' DeviceType of this device decides whether transfers go through an MTP copy or use the
        ''' exchange path directly.
        ''' </summary>
        Public Property SelectedDevice As AndroidDevice
            Get
                Return m_SelectedDevice
            End Get
            Set(value As AndroidDevice)
                m_SelectedDevice = value
            End Set
        End Property

        ''' <summary>
        ''' A folder name relative to a drive or storage root, not a full path.
        ''' </summary>
        Public ReadOnly Property ObtaVanFolder As String
            Get
                Return m_ObtaVanFolder
            End Get
        End Property

        Public ReadOnly Property ObtaVanFile As String
            Get
                Return m_ObtaVanFile
            End Get
        End Property

        ''' <summary>
        ''' Rebuilt by each GetDevices call; entries keep the order Picker, drive folders, MTP
        ''' devices.
        ''' </summary>
        Public ReadOnly Property DeviceList() As List(Of AndroidDevice)
            Get
                Return m_DeviceList
            End Get
        End Property

        ''' <summary>
        ''' Dialog filter string in "description|pattern" form; empty for None.
        ''' </summary>
        Public ReadOnly Property FileFilter As String
            Get
                Select Case m_AndroidFormat
                    Case eAndroidFormat.ObtaVan, eAndroidFormat.ScubaLog
                        Return clsAndroidExp.SaveFileFilter
                    Case eAndroidFormat.DiveMate
                        Return "SQLite (*.sql;*.sqlite;*.db3)|*.sql;*.sqlite;*.db3"
                    Case eAndroidFormat.AlreVo
                        Return "Diving Log (*.sql)|*.sql"
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        Public ReadOnly Property DeviceWatcher As Tools.USB.DriveDetector
            Get
                Return m_DeviceWatcher
            End Get
        End Property

        ''' <summary>
        ''' True once GetDevices found a drive folder or an MTP device accepted by SetAlrevoFolder;
        ''' the Picker entry alone leaves it False.
        ''' </summary>
        Public ReadOnly Property DeviceIsConnected As Boolean
            Get
                Return m_DeviceIsConnected
            End Get
        End Property

        Public ReadOnly Property ExportAvailable As Boolean
            Get
                Return m_ExportAvailable
            End Get
        End Property

        Public ReadOnly Property ImportAvailable As Boolean
            Get
                Return m_ImportAvailable
            End Get
        End Property

        Public ReadOnly Property Website As String
            Get
                Return m_Website
            End Get
        End Property

        Private m_DeviceIsConnected As Boolean
        Private m_SelectedDevice As AndroidDevice
        Private m_DeviceList As List(Of AndroidDevice)
        Private m_ExportAvailable As Boolean
        Private m_ImportAvailable As Boolean
        Private m_Website As String
        ''' <summary>
        ''' One DeviceList entry. What it carries depends on DeviceType: Drive entries hold the full
        ''' exchange file path in DevicePath, MTP entries hold the PortableDevice, and the Picker
        ''' entry holds neither.
        ''' </summary>
        Public Class AndroidDevice
            Public Property DeviceIcon As BitmapImage
            Public Property DeviceName As String
            Public Property DeviceType As eDeviceType
            Public Property DevicePath As String
            Public Property MTPDevice As PortableDevice

            Public Enum eDeviceType
                Picker
                Drive
                MTP
            End Enum

            ''' <summary>
            ''' Returning DeviceName lets a list control bound to DeviceList show the name.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return DeviceName
            End Function
        End Class

        ''' <summary>
        ''' AndroidFormat is set through the property so ObtaVan's file, folder and flags are
        ''' filled; m_ExchangeFile is still Nothing then, which VB compares equal to "", so the
        ''' setter leaves it unchanged.
        ''' </summary>
        Public Sub New(frm As Windows.Window)
            m_DeviceWatcher = New Tools.USB.DriveDetector(frm)
            m_DeviceIsConnected = False
            m_DeviceList = New List(Of AndroidDevice)
            ' SelectedDevice starts as a Picker entry so the transfer methods can read DeviceType
            ' before the user chooses anything.
            m_SelectedDevice = New AndroidDevice With {
                .DeviceType = AndroidDevice.eDeviceType.Picker
            }
            AndroidFormat = eAndroidFormat.ObtaVan

            BWorker.WorkerReportsProgress = True
            BWorker.WorkerSupportsCancellation = True
        End Sub

        ''' <summary>
        ''' Builds a plain-text report of the program and Windows versions, then, on Vista or later,
        ''' the name and type of each portable device, each one connected only long enough to read
        ''' them, then each logical drive with any format folder found on it.
        ''' </summary>
        Public Function GetAnalytics() As String
            Dim strText As String = "Android Sync Analytics - " & Now.ToString & vbNewLine & vbNewLine
            strText += "Diving Log Sync Version: " & My.Application.Info.Version.ToString & vbNewLine
            strText += "Windows Version: " & Tools.SystemTools.GetRealVersion().ToString & vbNewLine
            strText += "Windows Name: " & Tools.SystemTools.GetWindowsVersion() & vbNewLine
            Dim DeviceList As PortableDeviceCollection
            Dim Device As PortableDevice

            If Tools.SystemTools.RunsOnVista Then
                strText += vbNewLine & "Portable Devices: " & vbNewLine & vbNewLine
                DeviceList = New PortableDeviceCollection
                DeviceList.Refresh()
                For Each Device In DeviceList
                    Device.Connect()
                    strText += String.Format("{0} ({1})", Device.FriendlyName, Device.DeviceType) & vbNewLine
                    Device.Disconnect()
                Next
            End If

            strText += vbNewLine & "Logical Drives: " & vbNewLine & vbNewLine
            For Each strDir As String In Directory.GetLogicalDrives
                ' Drive roots come as "E:\", so the concatenation gives "E:\Android\data\..."
                ' directly; the safe folder is appended on the drive's own line, while the root
                ' folder gets a separate line.
                strText += strDir & IIf(Directory.Exists(strDir & AlrevoSafeDir), AlrevoSafeDir, "") & vbNewLine
                If Not String.IsNullOrEmpty(AlrevoRootDir) AndAlso Directory.Exists(strDir & AlrevoRootDir) Then
                    strText += strDir & AlrevoRootDir & vbNewLine
                End If
            Next

            Return strText
        End Function

        ''' <summary>
        ''' Clears ExchangeFile and DeviceIsConnected first, so a previous selection's path is lost
        ''' unless a drive folder sets it again below.
        ''' </summary>
        Public Sub GetDevices()
            m_ExchangeFile = ""
            m_DeviceIsConnected = False
            m_DeviceList.Clear()

            ' The Picker entry is always added first, before any drive or device search.
            m_DeviceList.Add(New AndroidDevice With {
                .DeviceName = Common.lngDLL.LoadText(3202),
                .DeviceType = AndroidDevice.eDeviceType.Picker,
                .DeviceIcon = Tools.SystemTools.GetImageFromResource("Logbook/Images/Ribbon/Open16x16.png")})

            ' Each drive is checked for both folders, so one drive can give two entries.
            ' m_ExchangeFile and m_ObtaVanFolder end up holding the last match. Each entry keeps
            ' its own path in DevicePath.
            For Each strDir As String In Directory.GetLogicalDrives
                ' Example for AlreVo with logbook "MyDives": drive "E:\" holding "Diving Log"
                ' gives the entry "E:\Diving Log" and the path "E:\Diving Log\MyDives.sql".
                If Not String.IsNullOrEmpty(AlrevoRootDir) AndAlso Directory.Exists(strDir & AlrevoRootDir) Then
                    m_ObtaVanFolder = AlrevoRootDir
                    m_ExchangeFile = strDir & m_ObtaVanFolder & "\" & m_ObtaVanFile
                    m_DeviceIsConnected = True

                    m_DeviceList.Add(New AndroidDevice With {
                        .DeviceName = strDir & m_ObtaVanFolder,
                        .DevicePath = m_ExchangeFile,
                        .DeviceType = AndroidDevice.eDeviceType.Drive,
                        .DeviceIcon = Tools.SystemTools.GetImageFromResource("Sync/Images/Drive16x16.png")})
                End If

                If Not String.IsNullOrEmpty(AlrevoSafeDir) AndAlso Directory.Exists(strDir & AlrevoSafeDir) Then
                    m_ObtaVanFolder = AlrevoSafeDir
                    m_ExchangeFile = strDir & m_ObtaVanFolder & "\" & m_ObtaVanFile
                    m_DeviceIsConnected = True

                    m_DeviceList.Add(New AndroidDevice With {
                        .DeviceName = strDir & m_ObtaVanFolder,
                        .DevicePath = m_ExchangeFile,
                        .DeviceType = AndroidDevice.eDeviceType.Drive,
                        .DeviceIcon = Tools.SystemTools.GetImageFromResource("Sync/Images/Drive16x16.png")})
                End If
            Next
            Dim MTPDevice As PortableDevice

            If Tools.SystemTools.RunsOnVista Then
                Dim DeviceList As New PortableDeviceCollection
                DeviceList.Refresh()
                For Each MTPDevice In DeviceList
                    ' Connected here and disconnected after the check for every device, matched or
                    ' not, so entries stored in the list hold a disconnected device that the
                    ' transfer methods connect again.
                    MTPDevice.Connect()

                    ' Only devices whose top-level storage holds a non-empty safe folder are
                    ' listed; for AlreVo the call also leaves m_ObtaVanFolder at the safe path.
                    If SetAlrevoFolder(MTPDevice) Then
                        m_DeviceIsConnected = True
                        m_DeviceList.Add(New AndroidDevice With {
                            .DeviceName = MTPDevice.FriendlyName,
                            .MTPDevice = MTPDevice,
                            .DeviceType = AndroidDevice.eDeviceType.MTP,
                            .DeviceIcon = Tools.SystemTools.GetImageFromResource("Sync/Images/Phone16x16.png")})
                    End If

                    MTPDevice.Disconnect()
                Next
            End If

            If m_DeviceList.Count > 0 Then
                RaiseEvent DeviceConnected()
            Else
                RaiseEvent DeviceDisconnected()
            End If
        End Sub

        ''' <summary>
        ''' After disposal no more arrival or removal events come, and nothing in this class creates
        ''' a new watcher.
        ''' </summary>
        Public Sub StopSearch()
            m_DeviceWatcher.Dispose()
        End Sub

        ''' <summary>
        ''' For MTP the export is written to a local file such as AppDataPath &amp; "dives.txt" and
        ''' copied to the phone only in RunWorkerCompleted; for drive entries it is written straight
        ''' to the drive path.
        ''' </summary>
        Public Sub SendToDevice()
            If m_SelectedDevice.DeviceType = AndroidDevice.eDeviceType.MTP Then m_ExchangeFile = Common.AppDataPath & m_ObtaVanFile

            If Directory.Exists(Tools.File.PathOnly(m_ExchangeFile)) = False Then
                RaiseEvent ConnectionError("ObtaVan folder not found")
                Exit Sub
            End If

            ' Both exporters get the same path; DoWork calls only the one matching the format.
            clsAndroidExp.ExportFile = m_ExchangeFile
            clsSQLiteExp.ExportFile = m_ExchangeFile
            clsSQLiteExp.RTF2Plaintext = True

            ' If the worker is already running, the call returns without raising any event.
            If Not BWorker.IsBusy Then BWorker.RunWorkerAsync("Export")
        End Sub

        ''' <summary>
        ''' The old local copy is deleted before copying, so if nothing is copied the File.Exists
        ''' check below fails and a stale file is not imported.
        ''' </summary>
        Public Sub ReceiveFromDevice()
            If m_SelectedDevice.DeviceType = AndroidDevice.eDeviceType.MTP Then
                Try
                    m_ExchangeFile = Common.AppDataPath & m_ObtaVanFile
                    If File.Exists(m_ExchangeFile) Then File.Delete(m_ExchangeFile)
                    Dim FileFound As Boolean = False
                    ' Holds the reason from the last top-level object checked; it is raised only
                    ' if no object yields the file.
                    Dim ErrMessage = "Error receiving from device"

                    m_SelectedDevice.MTPDevice.Connect()
                    ' Called for its effect on m_ObtaVanFolder; the return value is not used here.
                    SetAlrevoFolder(m_SelectedDevice.MTPDevice)

                    ' Each top-level object is tried as "name\folder", and the first one holding
                    ' the file is copied to the local path.
                    For Each SubDir As PortableDeviceObject In m_SelectedDevice.MTPDevice.GetContents.Files
                        Dim Folder As PortableDeviceFolder = m_SelectedDevice.MTPDevice.GetFolder(SubDir.Name & "\" & m_ObtaVanFolder)
                        If Folder IsNot Nothing Then
                            If m_SelectedDevice.MTPDevice.FileExists(Folder, Tools.File.FileOnly(m_ExchangeFile)) Then
                                Dim MTPFile As PortableDeviceFile = m_SelectedDevice.MTPDevice.GetFile(Folder, Tools.File.FileOnly(m_ExchangeFile))

                                If MTPFile IsNot Nothing Then
                                    m_SelectedDevice.MTPDevice.CopyFromDevice(MTPFile, m_ExchangeFile)
                                    FileFound = True
                                    Exit For
                                Else
                                    ErrMessage = "Logbook file not found: " & Tools.File.FileOnly(m_ExchangeFile)
                                End If
                            Else
                                ErrMessage = "Logbook file not found: " & Tools.File.FileOnly(m_ExchangeFile)
                            End If
                        Else
                            ErrMessage = "Device folder not found: " & m_ObtaVanFolder
                        End If
                    Next
                    If Not FileFound Then
                        RaiseEvent ConnectionError(ErrMessage)
                    End If
                    m_SelectedDevice.MTPDevice.Disconnect()

                Catch ex As Exception
                    ' After an exception the device is disconnected if still connected and the
                    ' message is raised; execution goes on to the File.Exists check, which raises
                    ' a second error if nothing was copied.
                    If m_SelectedDevice.MTPDevice IsNot Nothing AndAlso m_SelectedDevice.MTPDevice.IsConnected Then m_SelectedDevice.MTPDevice.Disconnect()
                    RaiseEvent ConnectionError(ex.Message)
                End Try
            End If

            ' For drive entries m_ExchangeFile is the path from GetDevices or from the
            ' ExchangeFile setter.
            If Not File.Exists(m_ExchangeFile) Then
                RaiseEvent ConnectionError("ObtaVan file not found")
                Exit Sub
            End If

            clsAndroidImp.ImportFile = m_ExchangeFile
            ' These settings are only read by the Android importer, which DoWork calls for ObtaVan
            ' and ScubaLog.
            clsAndroidImp.ImportAll = True
            clsAndroidImp.UpdateDives = True
            clsAndroidImp.UpdateIDs.Clear()
            clsSQLiteImp.ImportFile = m_ExchangeFile
            clsDiveMateImp.ImportFile = m_ExchangeFile

            If Not BWorker.IsBusy Then BWorker.RunWorkerAsync("Import")
        End Sub

        ''' <summary>
        ''' For the AlreVo format, resets m_ObtaVanFolder to the root folder name. Then searches each
        ''' top-level storage object for the safe folder. It returns True only if that folder holds
        ''' at least one file, and only then (AlreVo format only) switches m_ObtaVanFolder to the safe
        ''' path. The later MTP loops depend on this side effect. The device is left connected.
        ''' </summary>
        Public Function SetAlrevoFolder(Device As PortableDevice) As Boolean
            If m_AndroidFormat = eAndroidFormat.AlreVo Then m_ObtaVanFolder = AlrevoRootDir
            If Not Device.IsConnected Then Device.Connect()

            For Each SubDir As PortableDeviceObject In Device.GetContents.Files
                Dim Folder As PortableDeviceFolder = Device.GetFolder(SubDir.Name & "\" & AlrevoSafeDir)
                If Folder IsNot Nothing Then
                    If Folder.Files.Count > 0 Then
                        If m_AndroidFormat = eAndroidFormat.AlreVo Then m_ObtaVanFolder = AlrevoSafeDir
                        Return True
                    End If
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' For MTP, looks in m_ObtaVanFolder under each top-level object for a name built from
        ''' Common.LogFile with ".sql" appended, not from m_ObtaVanFile; other device types just
        ''' test the exchange path on disk.
        ''' </summary>
        Public Function DeviceFileExists() As Boolean
            If m_SelectedDevice.DeviceType = AndroidDevice.eDeviceType.MTP Then
                Dim Device As PortableDevice = m_SelectedDevice.MTPDevice
                Dim FileFound As Boolean = False

                Device.Connect()
                SetAlrevoFolder(Device)

                For Each SubDir As PortableDeviceObject In Device.GetContents.Files
                    Dim Folder As PortableDeviceFolder = Device.GetFolder(SubDir.Name & "\" & m_ObtaVanFolder)
                    If Folder IsNot Nothing Then
                        FileFound = Device.FileExists(Folder, Tools.File.FileOnly(Common.LogFile, True) & ".sql")
                        If FileFound Then Exit For
                    End If
                Next
                Device.Disconnect()

                Return FileFound
            Else
                Return File.Exists(m_ExchangeFile)
            End If
        End Function

        ''' <summary>
        ''' Volume arrivals rescan at once; other device types start the timer, which keeps calling
        ''' GetDevices each second.
        ''' </summary>
        Private Sub DeviceWatcher_DeviceArrived(sender As Object, e As Tools.USB.DriveDetectorEventArgs) Handles m_DeviceWatcher.DeviceArrived
            If e.DeviceType = Tools.USB.DriveDetectorEventArgs.eDeviceType.Volume Then
                GetDevices()
            Else
                TimerCount = 0
                ' Snapshot of the list length before polling; a change in length ends the polling
                ' early.
                MTPTimer.Tag = m_DeviceList.Count
                MTPTimer.Interval = 1000
                MTPTimer.Start()
            End If
        End Sub

        Private Sub DeviceWatcher_DeviceRemoved(sender As Object, e As Tools.USB.DriveDetectorEventArgs) Handles m_DeviceWatcher.DeviceRemoved
            If e.DeviceType = Tools.USB.DriveDetectorEventArgs.eDeviceType.Volume Then
                GetDevices()
            Else
                TimerCount = 0
                MTPTimer.Tag = m_DeviceList.Count
                MTPTimer.Interval = 1000
                MTPTimer.Start()
            End If
        End Sub

        Private Sub MTPTimer_Tick(sender As Object, e As EventArgs) Handles MTPTimer.Tick
            GetDevices()
            ' The Tag holds the boxed count and is compared late-bound; with no change, TimerCount
            ' goes 0 to 5 over five ticks and the sixth tick stops the timer, so at most six scans
            ' run.
            If MTPTimer.Tag <> m_DeviceList.Count OrElse TimerCount >= 5 Then
                MTPTimer.Stop()
            Else
                TimerCount += 1
            End If
        End Sub

        ''' <summary>
        ''' Runs on the worker thread. ObtaVan and ScubaLog go through the logbook table in LogDB,
        ''' while AlreVo and DiveMate leave all database work to their SQLite converters.
        ''' </summary>
        Private Sub BWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
            Dim ImportType As String = CStr(e.Argument)
            Select Case e.Argument.ToString
                Case "Export"
                    Select Case m_AndroidFormat
                        Case eAndroidFormat.ObtaVan, eAndroidFormat.ScubaLog
                            ' Place.Lat and Place.Lon come before the Logbook columns, and the
                            ' LEFT JOIN keeps dives with no matching place.
                            Common.LogDB.LoadData("SELECT Place.Lat, Place.Lon, Logbook.* FROM Logbook LEFT JOIN Place ON Logbook.PlaceID = Place.ID ORDER BY Number", "Logbook")
                            clsAndroidExp.DiveTable = Common.LogDB.DBTable
                            clsAndroidExp.Export()
                        Case eAndroidFormat.AlreVo, eAndroidFormat.DiveMate
                            clsSQLiteExp.Export()
                    End Select

                Case "Import"
                    Select Case m_AndroidFormat
                        Case eAndroidFormat.ObtaVan, eAndroidFormat.ScubaLog
                            Common.LogDB.LoadData("SELECT * FROM Logbook ORDER BY Number", "Logbook")
                            Dim DBDataSet = Common.LogDB.DBDataSet
                            Dim DBDataAdapterOLE = Common.LogDB.DBDataAdapterOle
                            clsAndroidImp.DiveTable = Common.LogDB.DBTable
                            clsAndroidImp.CreatePreview()
                            clsAndroidImp.Import()
                            ' The importer changed DiveTable in memory; this writes the data set
                            ' back through the adapter that loaded it.
                            Common.LogDB.UpdateData(DBDataSet, "Logbook", DBDataAdapterOLE)
                        Case eAndroidFormat.AlreVo
                            clsSQLiteImp.Import()
                        Case eAndroidFormat.DiveMate
                            clsDiveMateImp.Import()
                    End Select
            End Select
            ' The original argument string is returned so RunWorkerCompleted knows which direction
            ' finished.
            e.Result = ImportType
        End Sub

        Private Sub BWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BWorker.ProgressChanged
            ' BackgroundWorker raises ProgressChanged on the thread that started it, so
            ' subscribers can update the UI from this event.
            RaiseEvent ProgressChanged(e.ProgressPercentage, e.UserState)
        End Sub

        ''' <summary>
        ''' TransferComplete is raised in every case, after errors as well; only a successful export
        ''' to an MTP device needs an extra copy step.
        ''' </summary>
        Private Sub BWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
            If e.Error IsNot Nothing Then
                RaiseEvent ConnectionError(e.Error.Message)
            ElseIf e.Result = "Export" Then                ' Transfer file to device
                If m_SelectedDevice.DeviceType = AndroidDevice.eDeviceType.MTP Then
                    Try
                        Dim FileFound As Boolean = False

                        m_SelectedDevice.MTPDevice.Connect()
                        SetAlrevoFolder(m_SelectedDevice.MTPDevice)

                        ' The first top-level object containing m_ObtaVanFolder gets the file; an
                        ' existing file with that name is deleted first, then the local copy is
                        ' written into the folder.
                        For Each SubDir As PortableDeviceObject In m_SelectedDevice.MTPDevice.GetContents.Files
                            Dim Folder As PortableDeviceFolder = m_SelectedDevice.MTPDevice.GetFolder(SubDir.Name & "\" & m_ObtaVanFolder)
                            If Folder IsNot Nothing Then
                                If m_SelectedDevice.MTPDevice.FileExists(Folder, Tools.File.FileOnly(m_ExchangeFile)) Then
                                    Dim File As PortableDeviceFile = m_SelectedDevice.MTPDevice.GetFile(Folder, Tools.File.FileOnly(m_ExchangeFile))

                                    If File IsNot Nothing Then
                                        m_SelectedDevice.MTPDevice.DeleteFile(File)
                                    End If
                                End If
                                m_SelectedDevice.MTPDevice.CopyToDevice(m_ExchangeFile, Folder.Id)
                                FileFound = True
                                Exit For
                            End If
                        Next
                        If Not FileFound Then
                            RaiseEvent ConnectionError("Target folder not found: " & m_ObtaVanFolder)
                        End If
                        m_SelectedDevice.MTPDevice.Disconnect()
                    Catch ex As Exception
                        RaiseEvent ConnectionError(ex.Message)
                    End Try
                End If
            End If
            RaiseEvent TransferComplete()
        End Sub

        Private Sub clsAndroidExp_ExportProgress(Progress As Integer, Message As String) Handles clsAndroidExp.ExportProgress
            ' The exporter's own message is ignored; listeners always see "Exporting".
            BWorker.ReportProgress(Progress, "Exporting")
        End Sub

        Private Sub clsAndroidImp_ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer) Handles clsAndroidImp.ImportProgress
            ' Example: CurCount 25 of Count 200 gives 12.5, and CInt rounds half to even, giving
            ' 12.
            BWorker.ReportProgress(CInt(CurCount / Count * 100), "Importing")
        End Sub

        Private Sub clsSQLiteExp_ExportProgress(CurCount As Integer, Count As Integer) Handles clsSQLiteExp.ExportProgress
            ' The SQLite and DiveMate handlers compute the percentage the same way and report
            ' "Converting" in both directions.
            BWorker.ReportProgress(CInt(CurCount / Count * 100), "Converting")
        End Sub

        Private Sub clsSQLiteImp_ImportProgress(CurCount As Integer, Count As Integer) Handles clsSQLiteImp.ImportProgress
            BWorker.ReportProgress(CInt(CurCount / Count * 100), "Converting")
        End Sub

        Private Sub clsDiveMateImp_ImportProgress(CurCount As Integer, Count As Integer) Handles clsDiveMateImp.ImportProgress
            BWorker.ReportProgress(CInt(CurCount / Count * 100), "Converting")
        End Sub
    End Class
End Namespace
