' Shares a logbook between computers through the local folder of a desktop sync client. An upload
' runs on a BackgroundWorker: it exports the logbook to SQL, copies the result into the Obtavan
' subfolder and rewrites this logbook's entry in the shared XML index. A download imports the .sql
' file that entry names. ReadMetadataFile alone fills SyncInfo, and it runs at construction, after
' each transfer and whenever the FileSystemWatcher sees the Obtavan folder change. Progress and
' outcome reach callers through the base class's event helpers, and a failure comes back as the
' worker's result string.
Imports Ionic.Zip
Imports System.Security
Imports System.Xml
Imports System.IO
Imports Alrevo.Common
Imports System.Net.NetworkInformation

Namespace Alrevo.Sync
''' <summary>
''' Keeps the logbook in step through the Dropbox folder on this computer. It exports the logbook to
''' a .sql file in a Obtavan subfolder and records that file in ObtavanSync.xml, which every
''' computer shares. GDrive and iCloud reuse all of this and only find a different local folder.
''' </summary>
Public Class Dropbox
    Inherits WebAPI
    ''' <summary>
    ''' Raised at the end of every ReadMetadataFile, whether or not anything changed, so it can
    ''' arrive on the worker thread or on a FileSystemWatcher thread rather than the caller's
    ''' thread.
    ''' </summary>
    Public Event SyncInfoChanged()
    ''' <summary>
    ''' Runs one transfer at a time; its string argument selects "Upload" or "Download".
    ''' </summary>
    Private WithEvents BWorker As New System.ComponentModel.BackgroundWorker
    Private WithEvents clsSQLiteExp As New Export.SQLite
    Private WithEvents clsSQLiteImp As New Import.SQLite
    Private WithEvents FileW As FileSystemWatcher
    ''' <summary>
    ''' Written into each index entry as DeviceName; it is the DNS host name, or the machine name if
    ''' that lookup throws.
    ''' </summary>
    Private CompName As String

    ''' <summary>
    ''' Shape used to deserialize the client's info.json; only Personal.path is read. Json.NET
    ''' matches the lowercase JSON keys to these members case-insensitively.
    ''' </summary>
    Private Class DropboxInfo
        Structure sPersonal
            Dim path As String
            Dim host As String
        End Structure

        Property Personal As sPersonal
    End Class

    ''' <summary>
    ''' Mirrors one File entry in ObtavanSync.xml. Updated is held in local time, while the file
    ''' stores it in UTC.
    ''' </summary>
    Public Structure MetaFile
        Dim Available As Boolean
        Dim UUID As Guid
        Dim AccessFile As String
        Dim SqliteFile As String
        Dim MD5 As String
        Dim DeviceName As String
        Dim Updated As DateTime
        Dim FileSize As Long
        Dim WPPushURL As String
    End Structure

    Private m_UploadSQLite As Boolean
    Private m_UploadAccess As Boolean
    Private m_UploadWP As Boolean
    Private m_SecretKey As String
    ''' <summary>
    ''' Protected so derived classes can see the folder their constructor passed in.
    ''' </summary>
    Protected m_SyncFolder As String
    Private m_ObtavanFolder As String
    Private m_MetadataFile As String
    ''' <summary>
    ''' A value-type structure, so the SyncInfo property hands callers a copy and their changes
    ''' never reach this field.
    ''' </summary>
    Private m_SyncInfo As MetaFile

    Public Property UploadSQLite As Boolean
        Get
            Return m_UploadSQLite
        End Get
        Set
            m_UploadSQLite = Value
        End Set
    End Property

    Public Property UploadAccess As Boolean
        Get
            Return m_UploadAccess
        End Get
        Set
            m_UploadAccess = Value
        End Set
    End Property

    Public Property UploadWP As Boolean
        Get
            Return m_UploadWP
        End Get
        Set
            m_UploadWP = Value
        End Set
    End Property

    Public ReadOnly Property SecretKey() As String
        Get
            Return m_SecretKey
        End Get
    End Property

    Public ReadOnly Property SyncFolder() As String
        Get
            Return m_SyncFolder
        End Get
    End Property

    Public ReadOnly Property ObtavanFolder() As String
        Get
            Return m_ObtavanFolder
        End Get
    End Property

    Public ReadOnly Property MetadataFile() As String
        Get
            Return m_MetadataFile
        End Get
    End Property

    Public ReadOnly Property SyncInfo() As MetaFile
        Get
            Return m_SyncInfo
        End Get
    End Property

#Region "Constructor / Destructor"
    Public Sub New()
        ' The folder is looked up before the main constructor runs, so an empty result leads to no
        ' Obtavan folder and no metadata path.
        Me.New(GetDropboxFolder())
    End Sub

    Public Sub New(DropboxFolder As String)
        m_APIKey = "YOUR_DROPBOX_APP_KEY"
        m_SecretKey = "YOUR_DROPBOX_APP_SECRET"
        m_Website = "https://www.dropbox.com"
        m_RegisterUrl = "https://www.dropbox.com/register"
        m_ProfileUrl = "https://www.dropbox.com/home"
        m_WebsiteName = "Dropbox"

        m_UploadSQLite = True
        m_UploadAccess = False
        m_UploadWP = False

        m_SyncFolder = DropboxFolder
        CreateObtavanFolder()
        ' Without a Obtavan folder, m_MetadataFile stays Nothing, so File.Exists in
        ' ReadMetadataFile returns False and SyncInfo stays unavailable.
        If m_SyncFolder <> "" AndAlso System.IO.Directory.Exists(m_ObtavanFolder) Then
            Try
                FileW = New FileSystemWatcher(m_ObtavanFolder)
                FileW.EnableRaisingEvents = True
            Catch ex As Exception

            End Try
            m_MetadataFile = m_ObtavanFolder + "\ObtavanSync.xml"
            ' When a GDrive or iCloud object is being built, this virtual call already runs the
            ' derived override, which returns "", before the derived constructor body executes.
            m_Username = GetAccountName()
        End If

        ' Progress reports and cancellation must be enabled before RunWorkerAsync; otherwise
        ' ReportProgress from the import or export handlers throws.
        BWorker.WorkerReportsProgress = True
        BWorker.WorkerSupportsCancellation = True
        ReadMetadataFile()
        Try
            CompName = System.Net.Dns.GetHostName()
        Catch ex As Exception
            CompName = Environment.MachineName
        End Try
    End Sub
#End Region
    Public Sub UploadToCloud()
        ' A request made while a transfer is running is dropped without notice rather than queued.
        If Not BWorker.IsBusy Then
            BWorker.RunWorkerAsync("Upload")
        End If
    End Sub

    Public Sub ImportFromCloud()
        If Not BWorker.IsBusy Then
            BWorker.RunWorkerAsync("Download")
        End If
    End Sub

    Public Sub ImportFromCloud(ByVal SqliteFile As String)
        ' The name is stored even when the worker is busy and the request is dropped, and any
        ' later ReadMetadataFile that finds an entry replaces it.
        m_SyncInfo.SqliteFile = SqliteFile
        ImportFromCloud()
    End Sub

    Public Function SyncClientInstalled() As Boolean
        Return System.IO.Directory.Exists(m_SyncFolder)
    End Function

    Public Shared Function GetDropboxFolder() As String
        ' Ends in a backslash, so client file names such as config.db can be appended directly.
        Dim LocalFolder As String = Converter.Format.ToNormalString(Tools.File.GetSpecialFolder(Environment.SpecialFolder.ApplicationData)) + "\Dropbox\"
        Dim DefaultFolder As String = Converter.Format.ToNormalString(Tools.File.GetSpecialFolder(Environment.SpecialFolder.MyDocuments)) + "\Dropbox"
        Dim tmpFolder As String = ""

        ' A folder saved in settings wins over all detection, but only if it still exists.
        tmpFolder = Settings.GetString("Sync", "FolderDropbox", "")
        If IO.Directory.Exists(tmpFolder) Then
            DefaultFolder = tmpFolder
            GetDropboxFolder = DefaultFolder
        Else
            Try
                If Not System.IO.Directory.Exists(DefaultFolder) Then
                    ' Second guess: a Dropbox folder beside Documents in Documents' parent folder.
                    DefaultFolder = System.IO.Directory.GetParent(Tools.File.GetSpecialFolder(Environment.SpecialFolder.MyDocuments)).ToString() + "\Dropbox"
                End If
            Catch ex As Exception
            End Try

            Try
                If Not System.IO.Directory.Exists(DefaultFolder) Then DefaultFolder = ""
            Catch ex As Exception
            End Try

            ' Each client file below can override the default guess: first config.db, then the
            ' last line of host.db, then info.json. Each source returns only a folder that exists,
            ' so a stale entry falls through to the next one.
            If System.IO.Directory.Exists(LocalFolder) Then
                Try
                    Dim clsDB As New DBConn
                    clsDB.DBType = DBConn.DBTypes.SQLiteDB
                    clsDB.DBFile = LocalFolder + "config.db"
                    If IO.File.Exists(clsDB.DBFile) Then
                        clsDB.OpenDB()
                        clsDB.LoadData("SELECT value FROM config WHERE key = 'dropbox_path'", "Config")
                    End If
                    ' Exactly one row is required; if config.db was absent no query ran, so
                    ' DBTable is still Nothing and this check skips it.
                    If Not clsDB.DBTable Is Nothing AndAlso clsDB.DBTable.Rows.Count = 1 Then
                        ' The value column is read as bytes and decoded as UTF-8.
                        tmpFolder = Text.Encoding.UTF8.GetString(clsDB.DBTable.Rows(0).Item("value"))
                    End If
                    If clsDB.IsOpen Then clsDB.CloseDB()
                    If System.IO.Directory.Exists(tmpFolder) Then
                        Return tmpFolder
                    End If
                Catch ex As Exception

                End Try

                Try
                    If System.IO.File.Exists(LocalFolder + "host.db") Then
                        Dim lines As String() = System.IO.File.ReadAllLines(LocalFolder + "host.db")
                        ' Only the last line of host.db is Base64-decoded; earlier lines are
                        ' ignored.
                        tmpFolder = Text.Encoding.UTF8.GetString(Convert.FromBase64String(lines(lines.Length - 1)))
                        If System.IO.Directory.Exists(tmpFolder) Then Return tmpFolder
                    End If
                Catch ex As Exception

                End Try

                Try
                    If System.IO.File.Exists(LocalFolder + "info.json") Then
                        Dim SerializeObj As DropboxInfo
                        SerializeObj = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DropboxInfo)(System.IO.File.ReadAllText(LocalFolder + "info.json"))
                        If Not SerializeObj Is Nothing Then
                            tmpFolder = SerializeObj.Personal.path
                        End If
                        If System.IO.Directory.Exists(tmpFolder) Then Return tmpFolder
                    End If
                Catch ex As Exception

                End Try
            End If
            ' Reached when no client file gave an existing folder; the result is the default guess
            ' or "".
            GetDropboxFolder = DefaultFolder
        End If
    End Function

    ''' <summary>
    ''' Reads the account e-mail from the client's config.db; "" when the client folder, the file or
    ''' a single matching row is missing.
    ''' </summary>
    Public Overridable Function GetAccountName() As String
        Dim LocalFolder As String = Tools.File.GetSpecialFolder(Environment.SpecialFolder.ApplicationData) + "\Dropbox\"
        Dim clsDB As New DBConn

        If IO.Directory.Exists(LocalFolder) Then
            clsDB.DBType = DBConn.DBTypes.SQLiteDB
            clsDB.DBFile = LocalFolder + "config.db"
            If IO.File.Exists(clsDB.DBFile) Then
                clsDB.OpenDB()
                clsDB.LoadData("SELECT value FROM config WHERE key = 'email'", "Config")
            End If
            If Not clsDB.DBTable Is Nothing AndAlso clsDB.DBTable.Rows.Count = 1 Then
                Return Text.Encoding.UTF8.GetString(clsDB.DBTable.Rows(0).Item("value"))
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' m_ObtavanFolder is set only when the sync folder exists, so with no client it stays Nothing
    ''' and the constructor skips the watcher and metadata setup.
    ''' </summary>
    Private Sub CreateObtavanFolder()
        Try
            If System.IO.Directory.Exists(m_SyncFolder) Then
                m_ObtavanFolder = m_SyncFolder + "\Obtavan"
                If System.IO.Directory.Exists(m_ObtavanFolder) = False Then System.IO.Directory.CreateDirectory(m_ObtavanFolder)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites this logbook's entry in the shared index and keeps every other entry as it is. It
    ''' must run after the .sql copy in BWorker_DoWork, because MD5 and FileSize are read from that
    ''' copy.
    ''' </summary>
    Private Sub CreateMetadataFile()
        Dim xmlDoc As XmlDocument = New XmlDocument()
        Dim xmlDeclaration As XmlDeclaration
        Dim xmlRoot As XmlElement
        Dim xmlElem As XmlElement
        Dim xmlSubElem As XmlElement

        Dim UUID As Guid
        ' Unlike ReadMetadataFile, nothing catches a UUID that doesn't parse here; the exception
        ' ends DoWork and RunWorkerCompleted reports it through e.Error.
        UUID = New Guid(LogDB.SQLScalar("SELECT First(UUID) AS UUID FROM DBInfo", -1).ToString())
        ' Only the file name goes into the index, for example a logbook Logbook.mdb is listed as
        ' Logbook.sql, so each computer resolves it against its own Obtavan folder.
        Dim SqliteFilename As String = Tools.File.FileOnly(System.IO.Path.ChangeExtension(LogFile, "sql"))
        ' The document is saved to a local copy first and then copied over the shared file, so the
        ' sync folder only ever receives a fully written index.
        Dim FilePath As String = AppDataPath & Tools.File.FileOnly(m_MetadataFile)

        If Not Directory.Exists(Tools.File.PathOnly(m_MetadataFile)) Then
            Exit Sub
        End If

        If File.Exists(m_MetadataFile) Then
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(m_MetadataFile)
            xmlRoot = xmlDoc.SelectSingleNode("/Sync")
            ' Only the first entry whose UUID matches is removed. Exit For stops the loop right
            ' after the node list has been changed.
            For Each xmlElem In xmlRoot.SelectNodes("File")
                If xmlElem.GetAttribute("UUID") = UUID.ToString("D").ToUpper() Then
                    xmlRoot.RemoveChild(xmlElem)
                    Exit For
                End If
            Next
        Else
            xmlRoot = xmlDoc.CreateElement("Sync")
            ' A new index starts with a Sync root and a UTF-8 declaration; an existing one keeps
            ' its own header.
            xmlRoot.SetAttribute("Version", "1.0")
            xmlDoc.AppendChild(xmlRoot)
            xmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
            xmlDoc.InsertBefore(xmlDeclaration, xmlRoot)
        End If

        xmlElem = xmlDoc.CreateElement("File")
        ' Written as the 36-character hyphenated form in upper case, which is exactly the form
        ' ReadMetadataFile compares against.
        xmlElem.SetAttribute("UUID", UUID.ToString("D").ToUpper())
        xmlRoot.AppendChild(xmlElem)

        xmlSubElem = xmlDoc.CreateElement("AccessFilename")
        xmlSubElem.InnerText = Tools.File.FileOnly(LogFile)
        xmlElem.AppendChild(xmlSubElem)

        xmlSubElem = xmlDoc.CreateElement("SqliteFilename")
        xmlSubElem.InnerText = SqliteFilename
        xmlElem.AppendChild(xmlSubElem)

        xmlSubElem = xmlDoc.CreateElement("MD5")
        xmlSubElem.InnerText = Calculations.Encryption.MD5FileHash(m_ObtavanFolder + "\" + SqliteFilename)
        xmlElem.AppendChild(xmlSubElem)

        xmlSubElem = xmlDoc.CreateElement("DeviceName")
        xmlSubElem.InnerText = CompName
        xmlElem.AppendChild(xmlSubElem)

        xmlSubElem = xmlDoc.CreateElement("Updated")
        ' Written in UTC with no offset marker, so every computer stores the same clock;
        ' ReadMetadataFile converts it back to local time.
        xmlSubElem.InnerText = Date.UtcNow.ToString("yyyy-MM-ddTHH\:mm\:ss")
        xmlElem.AppendChild(xmlSubElem)

        xmlSubElem = xmlDoc.CreateElement("FileSize")
        xmlSubElem.InnerText = Tools.File.GetFileSize(m_ObtavanFolder + "\" + SqliteFilename)
        xmlElem.AppendChild(xmlSubElem)

        xmlSubElem = xmlDoc.CreateElement("WPPushURL")
        ' Carried over from the last reading of the index, because nothing in this class sets it
        ' otherwise.
        xmlSubElem.InnerText = m_SyncInfo.WPPushURL
        xmlElem.AppendChild(xmlSubElem)

        xmlDoc.Save(FilePath)
        File.Copy(FilePath, m_MetadataFile, True)
    End Sub

    Private Sub ReadMetadataFile()
        Dim xmlDoc As XmlDocument = New XmlDocument
        Dim xmlRoot As XmlElement, xmlElem As XmlElement
        Dim UUID As Guid

        ' Cleared first, so any path that finds no usable entry leaves SyncInfo unavailable. The
        ' other fields keep their values from the previous read.
        m_SyncInfo.Available = False
        Try
            UUID = New Guid(Converter.Format.ToNormalString(LogDB.SQLScalar("SELECT First(UUID) AS UUID FROM DBInfo", -1)))
        Catch ex As Exception
            ' A fresh random GUID matches no entry, so a logbook whose UUID can't be read ends up
            ' unavailable.
            UUID = Guid.NewGuid
        End Try

        If File.Exists(m_MetadataFile) Then
            Try
                xmlDoc.XmlResolver = Nothing
                xmlDoc.Load(m_MetadataFile)
                xmlRoot = xmlDoc.SelectSingleNode("/Sync")
                For Each xmlElem In xmlRoot.SelectNodes("File")
                    ' An entry counts only when its .sql file has already arrived in the Obtavan
                    ' folder. If the index syncs before the data file, the entry is ignored until
                    ' the watcher fires again. A missing SqliteFilename node throws, and the Catch
                    ' then leaves it unavailable.
                    If xmlElem.GetAttribute("UUID") = UUID.ToString("D").ToUpper() AndAlso File.Exists(m_ObtavanFolder + "\" + xmlElem.SelectSingleNode("SqliteFilename").InnerText) Then
                        m_SyncInfo.Available = True
                        m_SyncInfo.UUID = New Guid(xmlElem.GetAttribute("UUID"))
                        m_SyncInfo.AccessFile = xmlElem.SelectSingleNode("AccessFilename").InnerText
                        m_SyncInfo.SqliteFile = xmlElem.SelectSingleNode("SqliteFilename").InnerText
                        m_SyncInfo.MD5 = xmlElem.SelectSingleNode("MD5").InnerText
                        m_SyncInfo.DeviceName = xmlElem.SelectSingleNode("DeviceName").InnerText
                        ' The stored string has no offset, so DateTime.Parse returns Kind
                        ' Unspecified, and ToLocalTime treats that as UTC. For example, 10:00
                        ' written in UTC shows as 12:00 on a computer at UTC+2.
                        m_SyncInfo.Updated = DateTime.Parse(xmlElem.SelectSingleNode("Updated").InnerText).ToLocalTime()
                        m_SyncInfo.FileSize = Converter.XML.GetXMLValue(xmlElem.SelectSingleNode("FileSize"), Converter.XML.NodeType.TypeLong)
                        m_SyncInfo.WPPushURL = Converter.XML.GetXMLValue(xmlElem.SelectSingleNode("WPPushURL"), Converter.XML.NodeType.TypeString)
                        Exit For
                    End If
                Next
            Catch ex As Exception
                m_SyncInfo.Available = False
            End Try
        End If
        ' Raised from the constructor too, but no handler can be attached yet then, so that first
        ' event reaches nobody.
        RaiseEvent SyncInfoChanged()
    End Sub

    'Worker Table    
    Private Sub BWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
        ' Action doubles as the result: it keeps "Upload" or "Download" on success, and an error
        ' message replaces it on failure.
        Dim Action As String = e.Argument
        Dim SyncFile As String = m_ObtavanFolder + "\" + Tools.File.FileOnly(LogFile)
        ' The export is built in the local application folder and only then copied into the sync
        ' folder, so the client never uploads a half-written file.
        Dim UploadFile As String = AppDataPath & Tools.File.FileOnly(LogFile)

        If Action = "Upload" Then
            If m_UploadSQLite Then
                clsSQLiteExp.ExportFile = System.IO.Path.ChangeExtension(UploadFile, "sql")
                clsSQLiteExp.RTF2Plaintext = True
                Try
                    ' An earlier export is deleted so this run never starts from an old file.
                    If System.IO.File.Exists(clsSQLiteExp.ExportFile) Then System.IO.File.Delete(clsSQLiteExp.ExportFile)
                    clsSQLiteExp.Export()
                    System.IO.File.Copy(clsSQLiteExp.ExportFile, System.IO.Path.ChangeExtension(SyncFile, "sql"), True)
                Catch ex As IOException
                    ' Must come before the general Exception catch, or that catch would take IO
                    ' errors too.
                    Action = "Cannot write sync file, please try again."
                Catch ex As Exception
                    Action = ex.Message
                End Try
            End If

            ' Copies the logbook file itself under its own name, independent of whether the SQLite
            ' export above succeeded.
            If m_UploadAccess Then
                System.IO.File.Copy(LogFile, SyncFile, True)
            End If

            CreateMetadataFile()
            ReadMetadataFile()
        ElseIf Action = "Download" Then
            ' An index entry holds only a file name, which is taken from the sync folder; a full
            ' path passed to ImportFromCloud stays as it is. The fallback is the sync-folder copy
            ' named after the local logbook.
            clsSQLiteImp.ImportFile = System.IO.Path.Combine(m_ObtavanFolder, Converter.Format.ToNormalString(SyncInfo.SqliteFile))
            ' Tried when SqliteFile is empty or names a file not in the folder.
            If Not System.IO.File.Exists(clsSQLiteImp.ImportFile) Then clsSQLiteImp.ImportFile = System.IO.Path.ChangeExtension(SyncFile, "sql")
            ' With no file found, nothing is imported, but Action stays "Download" and completion
            ' reports success.
            If System.IO.File.Exists(clsSQLiteImp.ImportFile) Then
                clsSQLiteImp.Import()
            End If
            ReadMetadataFile()
        End If
        ' RunWorkerCompleted treats any value other than the two action words as an error message.
        e.Result = Action
    End Sub

    Private Sub BWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
        Dim Action As String

        Action = e.UserState.ToString
        ' The import and export handlers both report with the "Converting" state, and only that
        ' state is forwarded.
        If Action = "Converting" Then
            EventProgressChanged(e.ProgressPercentage, e.UserState, False)
        End If
    End Sub

    Private Sub BWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        ' e.Error is set only by exceptions that escape DoWork; errors caught there arrive as the
        ' result string.
        If e.Error IsNot Nothing Then
            EventErrorOccurred(e.Error.Message)
        ElseIf e.Result.ToString = "Upload" OrElse e.Result.ToString = "Download" Then
            EventProgressChanged(100, "Done!", False)
            EventTransferComplete()
        Else
            EventErrorOccurred(e.Result.ToString)
        End If
    End Sub


    Private Sub clsSQLiteExp_ExportProgress(CurCount As Integer, Count As Integer) Handles clsSQLiteExp.ExportProgress
        ' Integer division is avoided because / yields a Double; for 25 of 200 rows it gives 12.5,
        ' which VB rounds to even, 12, when passing it as the Integer percent.
        BWorker.ReportProgress((CurCount / Count) * 100, "Converting")
    End Sub

    Private Sub clsSQLiteImp_ImportProgress(CurCount As Integer, Count As Integer) Handles clsSQLiteImp.ImportProgress
        BWorker.ReportProgress((CurCount / Count) * 100, "Converting")
    End Sub

    ''' <summary>
    ''' Left empty: transfers finish through RunWorkerCompleted instead of this base-class hook.
    ''' </summary>
    Protected Overrides Sub AsyncComplete(ByVal Result As String)
    End Sub

    Private Sub FileW_Changed(sender As Object, e As FileSystemEventArgs) Handles FileW.Changed
        ' Any change in the Obtavan folder rereads the index, including the arrival of a .sql
        ' file, which can make a waiting entry available.
        ReadMetadataFile()
    End Sub

    Private Sub FileW_Created(sender As Object, e As FileSystemEventArgs) Handles FileW.Created
        ReadMetadataFile()
    End Sub

    Private Sub FileW_Deleted(sender As Object, e As FileSystemEventArgs) Handles FileW.Deleted
        ReadMetadataFile()
    End Sub


End Class

''' <summary>
''' Reuses all of the folder-based sync and changes only how the local folder is found and which
''' site details are shown.
''' </summary>
Public Class GDrive
    Inherits Dropbox

#Region "Constructor / Destructor"
    Public Sub New()
        ' MyClass binds to this class's constructor, and GetLocalFolder here is GDrive's shared
        ' function, not Dropbox's GetDropboxFolder.
        MyClass.New(GetLocalFolder())
    End Sub

    Public Sub New(LocalFolder As String)
        MyBase.New(LocalFolder)
        ' Runs after the base constructor has set the Dropbox values, so these assignments replace
        ' them.
        m_Website = "https://drive.google.com"
        m_RegisterUrl = "https://drive.google.com"
        m_ProfileUrl = "https://drive.google.com"
        m_WebsiteName = "Google Drive"
    End Sub
#End Region

    Public Shared Function GetLocalFolder() As String
        Dim clsDB As New DBConn
        Dim LocalFolder As String
        Dim tmpFolder As String

        ' A folder saved in settings wins if it exists; otherwise Google Drive is looked for in
        ' Documents, then in Documents' parent folder.
        tmpFolder = Settings.GetString("Sync", "FolderGDrive", "")
        If IO.Directory.Exists(tmpFolder) Then
            LocalFolder = tmpFolder
            GetLocalFolder = LocalFolder
        Else
            LocalFolder = Tools.File.GetSpecialFolder(Environment.SpecialFolder.MyDocuments).ToString + "\Google Drive"
            If Not System.IO.Directory.Exists(LocalFolder) Then LocalFolder = System.IO.Directory.GetParent(Tools.File.GetSpecialFolder(Environment.SpecialFolder.MyDocuments)).ToString + "\Google Drive"
            If Not System.IO.Directory.Exists(LocalFolder) Then LocalFolder = ""
            ' When neither candidate exists, the result is "". The base constructor then finds no
            ' sync folder, and SyncClientInstalled returns False.
            If LocalFolder = "" Then
                tmpFolder = ""
                If System.IO.Directory.Exists(tmpFolder) Then
                    GetLocalFolder = tmpFolder
                Else
                    GetLocalFolder = LocalFolder
                End If
            Else
                GetLocalFolder = LocalFolder
            End If
        End If
    End Function

    ''' <summary>
    ''' No account lookup is done for this client, so the base constructor stores an empty user
    ''' name.
    ''' </summary>
    Public Overrides Function GetAccountName() As String
        Return ""
    End Function
End Class

''' <summary>
''' Same folder-based sync as GDrive, with its own folder lookup and site details.
''' </summary>
Public Class iCloud
    Inherits Dropbox

#Region "Constructor / Destructor"
    Public Sub New()
        MyClass.New(GetLocalFolder())
    End Sub

    Public Sub New(LocalFolder As String)
        MyBase.New(LocalFolder)
        m_Website = "https://www.icloud.com/"
        m_RegisterUrl = "https://www.icloud.com/"
        m_ProfileUrl = "https://www.icloud.com/"
        m_WebsiteName = "Apple iCloud"
    End Sub
#End Region

    Public Shared Function GetLocalFolder() As String
        Dim clsDB As New DBConn
        Dim LocalFolder As String
        Dim tmpFolder As String

        tmpFolder = Settings.GetString("Sync", "FolderiCloud", "")
        If IO.Directory.Exists(tmpFolder) Then
            LocalFolder = tmpFolder
            GetLocalFolder = LocalFolder
        Else
            ' Only one fallback is tried: an iCloudDrive folder in Documents' parent folder, or ""
            ' if that doesn't exist.
            LocalFolder = System.IO.Directory.GetParent(Tools.File.GetSpecialFolder(Environment.SpecialFolder.MyDocuments)).ToString + "\iCloudDrive"
            If Not System.IO.Directory.Exists(LocalFolder) Then LocalFolder = ""
            GetLocalFolder = LocalFolder
        End If
    End Function

    ''' <summary>
    ''' Returns "" because no local account source is read for this client.
    ''' </summary>
    Public Overrides Function GetAccountName() As String
        Return ""
    End Function


End Class

End Namespace
