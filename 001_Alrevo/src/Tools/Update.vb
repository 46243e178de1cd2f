Imports System.ComponentModel
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Text
Imports Ionic.Zip
Imports System.Xml
Imports System.Globalization
Imports System.IO
Imports System.Windows

Namespace Alrevo.Tools
''' <summary>
''' Checks a remote XML feed for a newer desktop build and asks the user through a dialog. On
''' confirmation it downloads the listed update archives one after another, unpacks them into the
''' update folder, starts the external updater and shuts the application down. A separate download
''' chain fetches missing layout, stylesheet, template and report files plus a manual. The version
''' check runs on a BackgroundWorker started by DownloadVersionInfoAsync; all UI work happens in the
''' worker's completion handler and the WebClient completion handlers.
''' </summary>
Public Class Update
    ''' <summary>
    ''' Raised in the worker's completion handler after every version check, successful or not,
    ''' before any dialog is shown.
    ''' </summary>
    Public Event VersionInfoReceived()
    ''' <summary>
    ''' Raised with the parsed desktop version info only when the remote version is newer or
    ''' DebugCheck is set; the update dialog follows right after.
    ''' </summary>
    Public Event UpdateAvailable(ByVal ver As VersionInfo)
    ''' <summary>
    ''' Forwarded from the update-archive client only; progress of document downloads is not
    ''' re-raised.
    ''' </summary>
    Public Event DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
    ''' <summary>
    ''' Raised once the update-archive chain ends, either after the last archive is extracted or on
    ''' the first error, so e may carry an error.
    ''' </summary>
    Public Event DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    ''' <summary>
    ''' Selects which download page OpenUpdateWebsite opens.
    ''' </summary>
    Public Enum eProgram
        Desktop
        Android
        WindowsPhone
        iOS
    End Enum

    ''' <summary>
    ''' Holds the result of one version check; ProgramVersion starts as 0.0, so UpdateRequired is
    ''' False until a successful check replaces it.
    ''' </summary>
    Public Class VersionInfo
        Private m_ProgramName As String
        Private m_ProgramVersion As Version
        Private m_ProgramDate As DateTime

        Public Property ProgramName() As String
            Get
                Return m_ProgramName
            End Get
            Set(ByVal value As String)
                m_ProgramName = value
            End Set
        End Property

        Public Property ProgramVersion() As Version
            Get
                Return m_ProgramVersion
            End Get
            Set(ByVal value As Version)
                m_ProgramVersion = value
            End Set
        End Property

        Public Property ProgramDate() As DateTime
            Get
                Return m_ProgramDate
            End Get
            Set(ByVal value As DateTime)
                m_ProgramDate = value
            End Set
        End Property

        Public Property FullSetup As String

        Public Property UpdateSetup As String

        ''' <summary>
        ''' Update archives still to download, in download order; the completion handler removes
        ''' entry 0 after each extracted archive, so the list shrinks to empty as the chain
        ''' finishes.
        ''' </summary>
        Public Property FileList As List(Of UpdateFile)

        ''' <summary>
        ''' FileList is created here so Add and Count work without null checks; New Version gives
        ''' 0.0.
        ''' </summary>
        Public Sub New()
            _FileList = New List(Of UpdateFile)
            m_ProgramVersion = New Version
        End Sub
    End Class

    ''' <summary>
    ''' One downloadable archive from the feed; all three versions are parsed from required
    ''' attributes, so a missing attribute throws and DownloadVersionInfo marks the check as failed.
    ''' </summary>
    Public Class UpdateFile
        Public Property Filename As String

        Public Property Url As String

        ''' <summary>
        ''' Lowest installed version this archive can be applied to; used to drop older archives
        ''' that a later one already covers.
        ''' </summary>
        Public Property MinVersion As Version
        Public Property FileVersion As Version

        ''' <summary>
        ''' Archives whose minimum Windows version is above Environment.OSVersion.Version are
        ''' skipped entirely and never downloaded.
        ''' </summary>
        Public Property MinWinVersion As Version
    End Class

    ''' <summary>
    ''' Feed location; DownloadVersionInfo reads the "Update/Program" nodes from it.
    ''' </summary>
    Private Const UpdateXML As String = "https://updates.example/update60/update.xml"
    ''' <summary>
    ''' Only the Program node whose Name attribute equals this text exactly is read; other program
    ''' entries in the feed are ignored.
    ''' </summary>
    Private Const DesktopString As String = "Diving Log 6.0"

    ''' <summary>
    ''' Replaced by a fresh empty instance whenever a check fails, which resets ProgramVersion to
    ''' 0.0 and clears FileList.
    ''' </summary>
    Private m_DesktopVersion As New VersionInfo
    Public ReadOnly Property DesktopVersion As VersionInfo
        Get
            Return m_DesktopVersion
        End Get
    End Property

    ''' <summary>
    ''' Runs DownloadVersionInfo off the UI thread; its Argument carries the ShowResult flag through
    ''' to RunWorkerCompleted.
    ''' </summary>
    Private WithEvents BWorker As New BackgroundWorker
    ''' <summary>
    ''' Three clients are needed because one WebClient cannot run two async operations at once: WebC
    ''' fetches the feed and update archives, WebCDocs fetches documents, and WebCChangelog fetches
    ''' changelog text while the dialog is open.
    ''' </summary>
    Private WithEvents WebC As New WebClient
    Private WithEvents WebCDocs As New WebClient
    Private WithEvents WebCChangelog As New WebClient

    ''' <summary>
    ''' Progress dialog shared by the update and manual downloads; the progress handlers touch it
    ''' only when it is set, and it is not reset to Nothing after being closed.
    ''' </summary>
    Private frmProgress As frmTaskDialog

    ''' <summary>
    ''' Pending document downloads keyed by local target path, with the source URL as value; the
    ''' chain always takes First and removes that key after a successful download.
    ''' </summary>
    Private DocFilesDict As New Dictionary(Of String, String)

    ''' <summary>
    ''' Set when a check fails so ShowUpdateForm shows the failure message instead of the up-to-date
    ''' message.
    ''' </summary>
    Private UpdateFailed As Boolean = False

    ''' <summary>
    ''' When True, the update dialog is always shown, the daily interval is ignored, a placeholder
    ''' archive is used if the list is empty, and downloaded zips are not extracted.
    ''' </summary>
    Private DebugCheck As Boolean = False

    Public Sub New()
        ' UTF-8 decoding applies to DownloadString results, i.e. the feed and the changelog;
        ' WebCDocs only writes files, so its encoding does not matter.
        WebC.Encoding = Encoding.UTF8
        WebCChangelog.Encoding = Encoding.UTF8
    End Sub

    Public Property OwnerForm As Window

    ''' <summary>
    ''' Call before starting downloads so that all three clients use the proxy returned by
    ''' Web.GetProxy.
    ''' </summary>
    Public Sub SetupProxy()
        WebC.Proxy = Web.GetProxy
        WebCDocs.Proxy = Web.GetProxy
        WebCChangelog.Proxy = Web.GetProxy
    End Sub

    ''' <summary>
    ''' Synchronous: blocks until the feed is downloaded, which is why BWorker_DoWork calls it. On
    ''' success it fills m_DesktopVersion and resets the stored failure count; on any failure
    ''' m_DesktopVersion is emptied.
    ''' </summary>
    Public Sub DownloadVersionInfo()
        Dim x As New XmlDocument
        Dim xmlContent As String
        Dim nList As XmlNodeList
        Dim xNode As XmlNode
        Dim nFileNode As XmlNode

        Dim fi As UpdateFile
        Dim i As Integer
        Dim VersionSet As Boolean = False

        ' Version of the running assembly; archives are filtered against it below.
        Dim CurrentProgramVersion As Version = My.Application.Info.Version

        ' Consecutive failed network attempts, persisted across runs; this conversion sits before
        ' the Try, so a non-numeric stored value throws to the caller.
        Dim FailCount As Integer = CInt(Settings.GetString("Update", "FailCount", "0"))

        ' Cleared first so a failure flag from an earlier check does not carry over.
        UpdateFailed = False

        Try
            xmlContent = WebC.DownloadString(UpdateXML) 'download XML file with version info

            ' With no resolver, DTDs and external entities referenced by the feed are not fetched
            ' while parsing.
            x.XmlResolver = Nothing
            x.LoadXml(xmlContent)

            nList = x.SelectNodes("Update/Program")

            For Each xNode In nList
                'get Desktop information
                If xNode.Attributes("Name").Value = DesktopString Then
                    m_DesktopVersion.ProgramName = DesktopString

                    ' Feed version; overwritten below by each accepted archive's FileVersion, so
                    ' the final value is that of the last archive passing the OS check, or this
                    ' value if none did.
                    m_DesktopVersion.ProgramVersion = New Version(xNode.SelectSingleNode("Version").InnerText)
                    ' Parsed with the German date format, so the day precedes the month in the
                    ' feed; an unparseable date throws and is handled as a general failure.
                    m_DesktopVersion.ProgramDate = Date.Parse(xNode.SelectSingleNode("Date").InnerText,
                                             New CultureInfo("de-DE", False).DateTimeFormat)

                    m_DesktopVersion.FullSetup = xNode.SelectSingleNode("FullSetup").InnerText
                    m_DesktopVersion.UpdateSetup = xNode.SelectSingleNode("UpdateSetup").InnerText

                    'get list of downloadable files
                    nList = xNode.SelectNodes("Files/File")

                    ' Feed order matters: the last accepted archive sets ProgramVersion, and the
                    ' pruning loop below keeps the last archive whose MinVersion the running
                    ' version satisfies.
                    For Each nFileNode In nList
                        fi = New UpdateFile
                        fi.Url = nFileNode.InnerText
                        ' Local file name is the last segment of the URL; DownloadFileAsync uses
                        ' the same call to build the target path in the update folder.
                        fi.Filename = File.FileOnly(fi.Url)
                        fi.MinVersion = New Version(nFileNode.Attributes("MinVersion").Value)
                        fi.FileVersion = New Version(nFileNode.Attributes("Version").Value)
                        fi.MinWinVersion = New Version(nFileNode.Attributes("MinWinVersion").Value)

                        If Environment.OSVersion.Version >= fi.MinWinVersion Then
                            m_DesktopVersion.ProgramVersion = fi.FileVersion 'always set program version to filesversion (filesversion > programversion => download necessary)

                            m_DesktopVersion.FileList.Add(fi)
                        End If
                    Next

                    'find all necessary updates (multiple versions)
                    For i = m_DesktopVersion.FileList.Count - 1 To 0 Step -1
                        'only add filenames if CurrentVersion = File.MinVersion or CurrentVersion > File.MinVersion (multiple versions)
                        If m_DesktopVersion.FileList(i).MinVersion <= CurrentProgramVersion Then
                            ' Walking backwards keeps indices valid while removing. The first
                            ' archive met whose MinVersion is at or below the running version is
                            ' kept, every earlier such archive is removed, and archives with a
                            ' higher MinVersion stay. Example: running 6.0.5 with A(min 6.0.0),
                            ' B(min 6.0.0), C(min 6.0.9): C stays, B sets VersionSet, A is
                            ' removed, leaving B then C to download.
                            If VersionSet Then
                                'remove unnecessary files (has already a higher file)
                                m_DesktopVersion.FileList.RemoveAt(i)
                            Else
                                'set MinDownloadVersion (first of possible updates)
                                VersionSet = True
                            End If
                        End If
                    Next

                    ' Only the first matching program entry is processed.
                    Exit For
                End If
            Next

            ' Read back by CheckRequired with Date.TryParse; Now.ToString writes it in the current
            ' culture's format.
            Settings.SaveString("Update", "LastCheck", Now.ToString)
            Settings.SaveString("Update", "FailCount", "0")
        Catch wex As WebException
            ' A WebException empties the version info but flags UpdateFailed only after enough
            ' consecutive failures, so short outages pass without a failure message.
            m_DesktopVersion = New VersionInfo

            ' Example: a stored count of 10 means ten earlier failures; this call saves 11 and,
            ' since 10 >= 10, sets UpdateFailed. Stored counts 0 to 9 only increment.
            Settings.SaveString("Update", "FailCount", FailCount + 1)

            'set UpdateFailed True if HTTP-Request failed more than 10 times
            If FailCount >= 10 Then UpdateFailed = True
        Catch ex As Exception
            ' Parse errors, missing nodes or attributes and other non-network errors flag failure
            ' at once without touching the stored count.
            m_DesktopVersion = New VersionInfo

            UpdateFailed = True
        End Try
    End Sub

    ''' <summary>
    ''' German UI gets one redirect target and every other language another; the mobile values open
    ''' the matching store page.
    ''' </summary>
    Public Sub OpenUpdateWebsite(ByVal Program As eProgram)
        Select Case Program
            Case eProgram.Desktop
                If lngDLL.SelectedLanguage = Language.eLanguages.German Then
                    Web.OpenWebsite(Web.GetRedirectURL(156))
                Else
                    Web.OpenWebsite(Web.GetRedirectURL(157))
                End If
            Case eProgram.Android
                Web.OpenWebsite("https://play.google.com/store/apps/details?id=YOUR_APP_ID")
            Case eProgram.WindowsPhone
                Web.OpenWebsite("http://www.windowsphone.com/s?appId=YOUR_APP_ID")
            Case eProgram.iOS
                Web.OpenWebsite("http://itunes.apple.com/WebObjects/MZStore.woa/wa/viewSoftware?id=YOUR_APP_ID&mt=8")
            Case Else
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' Returns False when automatic checking is off; otherwise True once at least one day has
    ''' passed since LastCheck, or always when DebugCheck is set.
    ''' </summary>
    Public Function CheckRequired() As Boolean
        Dim CheckLastDate As New TimeSpan(1, 0, 0, 0)
        Dim dtLastCheck As DateTime

        If Converter.Format.ToBoolean(Settings.GetString("Update", "CheckAuto", "1")) = False Then
            Return False
        End If

        ' A missing or unreadable LastCheck becomes exactly one day ago, so the comparison below
        ' is True and the first run checks immediately.
        If Date.TryParse(Settings.GetString("Update", "LastCheck", ""), dtLastCheck) = False Then dtLastCheck = Now.Subtract(CheckLastDate)

        If DebugCheck Then Return True

        If Now.Subtract(dtLastCheck) >= CheckLastDate Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' After a failed check ProgramVersion is 0.0, so this returns False.
    ''' </summary>
    Public Function UpdateRequired() As Boolean
        Return (My.Application.Info.Version < m_DesktopVersion.ProgramVersion)
    End Function

    ''' <summary>
    ''' If the updater is absent nothing starts and no error is shown, while the caller still shuts
    ''' the application down afterwards.
    ''' </summary>
    Public Sub LaunchUpdater()
        Dim UpdatePath As String = Common.AppPath & "Update.exe"

        If IO.File.Exists(UpdatePath) Then
            Process.Start(UpdatePath)
        End If
    End Sub

    ''' <summary>
    ''' Empties the update folder before a new download; each delete failure is ignored so one
    ''' locked file does not stop the rest, while a missing folder makes GetFiles throw to the
    ''' caller.
    ''' </summary>
    Public Sub ClearUpdateFolder()
        Dim FileName As String

        For Each FileName In Directory.GetFiles(Common.AppUpdatePath)
            Try
                IO.File.Delete(FileName)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Queues every expected document missing locally and starts the first download on WebCDocs;
    ''' the completion handler works through the rest. No progress dialog is opened here.
    ''' </summary>
    Public Sub DownloadDocuments()
        DocFilesDict.Clear()

        ' The two main layouts are also re-downloaded when present with a byte size other than the
        ' expected one, replacing the local copy; their source names differ from the local names.
        If IO.File.Exists(Common.AppLayoutPath & "Default.lay") = False OrElse _
            File.GetFileSize((Common.AppLayoutPath & "Default.lay")) <> 11508 Then
            DocFilesDict.Add(Common.AppLayoutPath & "Default.lay", GetDocumentsURL() & "layouts/Default2.lay")
        End If

        If IO.File.Exists(Common.AppLayoutPath & "Empty.lay") = False Then
            DocFilesDict.Add(Common.AppLayoutPath & "Empty.lay", GetDocumentsURL() & "layouts/Empty.lay")
        End If

        If IO.File.Exists(Common.AppLayoutPath & "Extended.lay") = False OrElse
            File.GetFileSize((Common.AppLayoutPath & "Extended.lay")) <> 12289 Then
            DocFilesDict.Add(Common.AppLayoutPath & "Extended.lay", GetDocumentsURL() & "layouts/Extended2.lay")
        End If

        If IO.File.Exists(Common.AppLayoutPath & "Full Console.lay") = False Then
            DocFilesDict.Add(Common.AppLayoutPath & "Full Console.lay", GetDocumentsURL() & "layouts/FullConsole.lay")
        End If

        If IO.File.Exists(Common.AppLayoutPath & "List On Top.lay") = False Then
            DocFilesDict.Add(Common.AppLayoutPath & "List On Top.lay", GetDocumentsURL() & "layouts/ListOnTop.lay")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "CSS\Blue.css") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "CSS\Blue.css", GetDocumentsURL() & "css/Blue.css")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "CSS\Green.css") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "CSS\Green.css", GetDocumentsURL() & "css/Green.css")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "CSS\Grey.css") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "CSS\Grey.css", GetDocumentsURL() & "css/Grey.css")
        End If

        If IO.File.Exists(Common.AppTemplatePath & "(Blank).xml") = False Then
            DocFilesDict.Add(Common.AppTemplatePath & "(Blank).xml", GetDocumentsURL() & "templates/(Blank).xml")
        End If

#Region "Reports"
        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\Buddy.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\Buddy.lst", GetDocumentsURL() & "reports/english/Buddy.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\Check-Off.jpg") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\Check-Off.jpg", GetDocumentsURL() & "reports/english/Check-Off.jpg")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\Check-On.jpg") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\Check-On.jpg", GetDocumentsURL() & "reports/english/Check-On.jpg")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\CityIsland.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\CityIsland.lst", GetDocumentsURL() & "reports/english/CityIsland.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\Country.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\Country.lst", GetDocumentsURL() & "reports/english/Country.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\Equipment.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\Equipment.lst", GetDocumentsURL() & "reports/english/Equipment.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\Fish.crd") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\Fish.crd", GetDocumentsURL() & "reports/english/Fish.crd")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\Logbook.crd") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\Logbook.crd", GetDocumentsURL() & "reports/english/Logbook.crd")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\Logbook.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\Logbook.lst", GetDocumentsURL() & "reports/english/Logbook.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\Place.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\Place.lst", GetDocumentsURL() & "reports/english/Place.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\Shop.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\Shop.lst", GetDocumentsURL() & "reports/english/Shop.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\Star1.jpg") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\Star1.jpg", GetDocumentsURL() & "reports/english/Star1.jpg")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\Star2.jpg") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\Star2.jpg", GetDocumentsURL() & "reports/english/Star2.jpg")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\Star3.jpg") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\Star3.jpg", GetDocumentsURL() & "reports/english/Star3.jpg")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\Statistics.crd") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\Statistics.crd", GetDocumentsURL() & "reports/english/Statistics.crd")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\Trip.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\Trip.lst", GetDocumentsURL() & "reports/english/Trip.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\English\User.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\English\User.lst", GetDocumentsURL() & "reports/english/User.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\Buddy.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\Buddy.lst", GetDocumentsURL() & "reports/german/Buddy.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\Check-Off.jpg") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\Check-Off.jpg", GetDocumentsURL() & "reports/german/Check-Off.jpg")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\Check-On.jpg") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\Check-On.jpg", GetDocumentsURL() & "reports/german/Check-On.jpg")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\CityIsland.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\CityIsland.lst", GetDocumentsURL() & "reports/german/CityIsland.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\Country.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\Country.lst", GetDocumentsURL() & "reports/german/Country.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\Equipment.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\Equipment.lst", GetDocumentsURL() & "reports/german/Equipment.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\Fish.crd") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\Fish.crd", GetDocumentsURL() & "reports/german/Fish.crd")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\Logbook.crd") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\Logbook.crd", GetDocumentsURL() & "reports/german/Logbook.crd")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\Logbook.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\Logbook.lst", GetDocumentsURL() & "reports/german/Logbook.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\Place.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\Place.lst", GetDocumentsURL() & "reports/german/Place.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\Shop.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\Shop.lst", GetDocumentsURL() & "reports/german/Shop.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\Star1.jpg") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\Star1.jpg", GetDocumentsURL() & "reports/german/Star1.jpg")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\Star2.jpg") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\Star2.jpg", GetDocumentsURL() & "reports/german/Star2.jpg")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\Star3.jpg") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\Star3.jpg", GetDocumentsURL() & "reports/german/Star3.jpg")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\Statistics.crd") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\Statistics.crd", GetDocumentsURL() & "reports/german/Statistics.crd")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\Trip.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\Trip.lst", GetDocumentsURL() & "reports/german/Trip.lst")
        End If

        If IO.File.Exists(Common.AppDocumentsPath & "Reports\German\User.lst") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Reports\German\User.lst", GetDocumentsURL() & "reports/german/User.lst")
        End If
#End Region

        ' Starting only the first entry keeps a single download in flight, as one WebClient
        ' allows.
        If DocFilesDict.Count > 0 Then
            DownloadFileAsync(DocFilesDict.First.Value, DocFilesDict.First.Key)
        End If
    End Sub

    ''' <summary>
    ''' Opens a progress dialog and downloads the manual only if it is not already present; the
    ''' completion handler opens it when done. If the file exists, the method does nothing.
    ''' </summary>
    Public Sub DownloadManual()
        DocFilesDict.Clear()

        If IO.File.Exists(Common.AppDocumentsPath & "Designer.pdf") = False Then
            DocFilesDict.Add(Common.AppDocumentsPath & "Designer.pdf", GetDocumentsURL() & "Designer.pdf")
        End If

        If DocFilesDict.Count > 0 Then
            frmProgress = New frmTaskDialog

            frmProgress.picIcon.Source = SystemTools.GetImageFromResource("Tools/Images/Update32x32.png")

            frmProgress.ProgressBar1.Visibility = Visibility.Visible
            frmProgress.txtInput.Visibility = Visibility.Hidden

            frmProgress.Title = "Report Designer Manual"
            frmProgress.lblHeader.Text = lngDLL.LoadText(1601)

            'disable ok button
            frmProgress.btnOK.Visibility = Visibility.Hidden
            ' Neither button can dismiss the dialog; WebCDocs_DownloadFileCompleted closes it when
            ' the queue empties, and on an error leaves it open showing the message.
            frmProgress.btnCancel.IsEnabled = False

            frmProgress.Owner = OwnerForm

            frmProgress.Show()

            DownloadFileAsync(DocFilesDict.First.Value, DocFilesDict.First.Key)
        End If
    End Sub

    Public Function GetChangelogURL() As String
        Return GetChangelogURL(m_DesktopVersion.ProgramVersion)
    End Function

    ''' <summary>
    ''' Builds the changelog request: lang is 1 for German UI and 0 otherwise, followed by major,
    ''' minor and build. Example: version 6.0.12 in English gives lang=0, ver1=6, ver2=0, ver3=12.
    ''' </summary>
    Public Function GetChangelogURL(ByVal ver As Version) As String
        Const cURL As String = "https://updates.example/api/changelog.php?lang={0}&ver1={1}&ver2={2}&ver3={3}&format=1"

        If lngDLL.SelectedLanguage = Language.eLanguages.German Then
            Return String.Format(cURL, 1, ver.Major, ver.Minor, ver.Build)
        Else
            Return String.Format(cURL, 0, ver.Major, ver.Minor, ver.Build)
        End If
    End Function

    ''' <summary>
    ''' Base for all document downloads; relative paths are appended with forward slashes.
    ''' </summary>
    Public Function GetDocumentsURL() As String
        Return "https://updates.example/documents/"
    End Function

    ''' <summary>
    ''' Runs on a worker thread, so no UI is touched here; the ShowResult flag passed as Argument is
    ''' handed back as Result for the completion handler.
    ''' </summary>
    Private Sub BWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles BWorker.DoWork
        DownloadVersionInfo()

        e.Result = e.Argument
    End Sub

    ''' <summary>
    ''' Raised through the synchronization context of the starting thread, the UI thread when
    ''' started from it, so dialogs may be created here. A found update always shows the dialog;
    ''' otherwise it appears only for a user-requested check (Result True), covering both the
    ''' up-to-date and failure messages. Automatic checks without an update stay silent.
    ''' </summary>
    Private Sub BWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        RaiseEvent VersionInfoReceived()

        If UpdateRequired() OrElse DebugCheck Then
            RaiseEvent UpdateAvailable(m_DesktopVersion)

            ShowUpdateForm()
        Else
            'user pressed button
            If e.Result = True Then ShowUpdateForm()
        End If
    End Sub

    ''' <summary>
    ''' Picks one of three dialog states: update available (Yes/No), check failed (OK with link), or
    ''' up to date (OK). On Yes with archives listed it clears the update folder, opens the progress
    ''' dialog and starts the archive chain. Any exception closes the progress dialog, shows an
    ''' error and opens the download page.
    ''' </summary>
    Private Sub ShowUpdateForm()
        Dim frm As New frmUpdate
        Dim Message As String

        Try
            If UpdateRequired() OrElse DebugCheck Then
                frm.picIcon.Source = SystemTools.GetImageFromResource("Tools/Images/Update32x32.png")
                frm.lblHeader.Text = lngDLL.LoadText(3110)
                frm.Buttons = System.Windows.Forms.MessageBoxButtons.YesNo
                frm.chkOption.Visibility = Visibility.Visible

                Message = lngDLL.LoadText(3115)

                ' Website link and changelog appear only when the build number differs; running
                ' 6.0.5 against remote 6.1.5 does not show them.
                If My.Application.Info.Version.Build <> m_DesktopVersion.ProgramVersion.Build OrElse DebugCheck Then
                    ' The dialog is passed as user state so the changelog handler can write into
                    ' it when the text arrives.
                    frm.ShowWebsite = True

                    'download changelog
                    WebCChangelog.DownloadStringAsync(New Uri(GetChangelogURL()), frm)
                Else
                    frm.ShowWebsite = False
                End If
            Else
                If UpdateFailed Then
                    frm.picIcon.Source = SystemTools.GetImageFromResource("Tools/Images/Error32x32.png")
                    frm.lblHeader.Text = lngDLL.LoadText(3122)
                    frm.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    frm.ShowWebsite = False
                    frm.ShowLink = True

                    frm.chkOption.Visibility = Visibility.Hidden

                    Message = lngDLL.LoadText(3123)
                Else
                    Message = lngDLL.LoadText(3114, My.Application.Info.Version.ToString(3))

                    frm.lblHeader.Text = lngDLL.LoadText(3113)
                    frm.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    frm.ShowWebsite = False

                    frm.chkOption.Visibility = Visibility.Visible
                End If
            End If

            ' Prefers the active window as owner; SingleOrDefault throws if more than one window
            ' reports active, which lands in the Catch and falls back to OwnerForm.
            Try
                'show message at foreground window
                frm.Owner = Windows.Application.Current.Windows.OfType(Of Window).SingleOrDefault(Function(x) x.IsActive)

                'if no form is active (prompt after running for more than 10 sec), set owner to mainform
                If frm.Owner Is Nothing AndAlso OwnerForm IsNot Nothing Then frm.Owner = OwnerForm
            Catch ex As Exception
                If OwnerForm IsNot Nothing Then frm.Owner = OwnerForm
            End Try

            frm.Title = lngDLL.LoadText(3109)
            frm.lblMessage.Text = Message
            frm.chkOption.Content = lngDLL.LoadText(3111)
            ' Checkbox mirrors the auto-check setting and is written back after the dialog closes,
            ' whichever button was pressed.
            frm.chkOption.IsChecked = Converter.Format.ToBoolean(Settings.GetString("Update", "CheckAuto", "1"))

            ' ShowDialog returns a nullable Boolean; only True can start a download, and every
            ' other result goes to Case Else.
            Select Case frm.ShowDialog()
                Case True
                    ' With no archives listed, for example when every archive was filtered out by
                    ' OS version, a confirmed dialog does nothing further.
                    If m_DesktopVersion.FileList.Count > 0 OrElse DebugCheck Then
                        'first clear update folder
                        ClearUpdateFolder()

                        'create download progress dialog
                        frmProgress = New frmTaskDialog

                        frmProgress.picIcon.Source = SystemTools.GetImageFromResource("Tools/Images/Update32x32.png")

                        frmProgress.ProgressBar1.Visibility = Visibility.Visible
                        frmProgress.txtInput.Visibility = Visibility.Hidden

                        frmProgress.Title = lngDLL.LoadText(3117)
                        frmProgress.lblHeader.Text = lngDLL.LoadText(3116)

                        'disable ok button
                        frmProgress.btnOK.Visibility = Visibility.Hidden
                        frmProgress.btnCancel.IsEnabled = False

                        frmProgress.Owner = OwnerForm

                        frmProgress.Show()

                        ' With DebugCheck and no archives, a placeholder entry is added so the
                        ' download path runs; its zip is not extracted because the completion
                        ' handler skips zips under DebugCheck.
                        If DebugCheck AndAlso m_DesktopVersion.FileList.Count = 0 Then
                            'add dummy download file
                            m_DesktopVersion.FileList.Add(
                                New UpdateFile With {
                                    .Url = "https://updates.example/update60/ObtavanLatest.zip"
                                    }
                                )
                        End If

                        ' Only the first archive is started here; WebC_DownloadFileCompleted
                        ' removes it and starts the next.
                        DownloadFileAsync(m_DesktopVersion.FileList(0).Url)
                    End If
                Case Else
                    'focus was set to open website, set the focus back to main window
                    OwnerForm.Focus()
            End Select

            'save value
            Settings.SaveString("Update", "CheckAuto", Converter.Format.ToBooleanString(frm.chkOption.IsChecked, "1", "0"))
        Catch ex As Exception
            If frmProgress IsNot Nothing Then frmProgress.Close()
            MessageBox.Show(lngDLL.LoadText(3121), lngDLL.LoadText(3117), MessageBoxButton.OK, MessageBoxImage.Error)
            OpenUpdateWebsite(eProgram.Desktop)
        End Try
    End Sub

    ''' <summary>
    ''' Target is the update folder plus the URL's last segment; the local path is also passed as
    ''' user state so the completion handler knows which file to open.
    ''' </summary>
    Private Sub DownloadFileAsync(ByVal Url As String)
        Dim LocalFile As String = Common.AppUpdatePath & File.FileOnly(Url)

        WebC.DownloadFileAsync(New Uri(Url), LocalFile, LocalFile)
    End Sub

    ''' <summary>
    ''' The target path doubles as user state, used at the end of the chain to recognise the manual.
    ''' </summary>
    Private Sub DownloadFileAsync(ByVal Url As String, ByVal LocalFile As String)
        WebCDocs.DownloadFileAsync(New Uri(Url), LocalFile, LocalFile)
    End Sub

    ''' <summary>
    ''' Updates the progress bar and size text for archive downloads when a progress dialog exists.
    ''' </summary>
    Private Sub WebC_DownloadProgressChanged(sender As Object, e As System.Net.DownloadProgressChangedEventArgs) Handles WebC.DownloadProgressChanged
        RaiseEvent DownloadProgressChanged(sender, e)

        If frmProgress IsNot Nothing Then
            frmProgress.ProgressBar1.Value = e.ProgressPercentage
            frmProgress.lblMessage.Text = lngDLL.LoadText(3119, File.FormatFileSize(e.BytesReceived), File.FormatFileSize(e.TotalBytesToReceive))
        End If
    End Sub

    ''' <summary>
    ''' Runs once per archive. A downloaded zip is extracted over the update folder, deleted, and
    ''' removed from the head of FileList, then the next one starts; after the last, the updater is
    ''' launched and the application shuts down. A non-zip file, DebugCheck, any exception or a
    ''' download error each end the chain with an error message and the download page.
    ''' </summary>
    Private Sub WebC_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs) Handles WebC.DownloadFileCompleted
        If e.Error Is Nothing Then
            Try
                Dim FileName As String = e.UserState

                If FileName.ToLower.EndsWith(".zip") AndAlso Not DebugCheck Then
                    ' Dispose in Finally releases the archive's file handle even if extraction
                    ' throws, which must happen before the Delete below can succeed.
                    Dim ZipFile As New Ionic.Zip.ZipFile(FileName)

                    Try
                        ZipFile.ExtractAll(Common.AppUpdatePath, True)
                    Finally
                        ZipFile.Dispose()
                    End Try

                    'delete zip file
                    IO.File.Delete(FileName)

                    ' Head removal keeps FileList(0) as the next archive to fetch.
                    m_DesktopVersion.FileList.RemoveAt(0)

                    'download next file
                    If m_DesktopVersion.FileList.Count > 0 Then
                        DownloadFileAsync(m_DesktopVersion.FileList(0).Url)
                    Else
                        RaiseEvent DownloadFileCompleted(sender, e)

                        frmProgress.Close()

                        OwnerForm.Focus()

                        MessageBox.Show(lngDLL.LoadText(3120), lngDLL.LoadText(3117), MessageBoxButton.OK, MessageBoxImage.Information)

                        ' The updater is started before Shutdown so it runs while the application
                        ' closes.
                        LaunchUpdater()

                        Windows.Application.Current.Shutdown()
                    End If
                Else
                    RaiseEvent DownloadFileCompleted(sender, e)

                    frmProgress.Close()

                    OwnerForm.Focus()

                    MessageBox.Show(lngDLL.LoadText(3121), lngDLL.LoadText(3117), MessageBoxButton.OK, MessageBoxImage.Error)

                    OpenUpdateWebsite(eProgram.Desktop)
                End If
            Catch ex As Exception
                RaiseEvent DownloadFileCompleted(sender, e)

                frmProgress.Close()

                OwnerForm.Focus()

                MessageBox.Show(lngDLL.LoadText(3121), lngDLL.LoadText(3117), MessageBoxButton.OK, MessageBoxImage.Error)

                OpenUpdateWebsite(eProgram.Desktop)
            End Try
        Else
            RaiseEvent DownloadFileCompleted(sender, e)

            frmProgress.Close()

            OwnerForm.Focus()

            MessageBox.Show(lngDLL.LoadText(3121), lngDLL.LoadText(3117), MessageBoxButton.OK, MessageBoxImage.Error)

            OpenUpdateWebsite(eProgram.Desktop)
        End If
    End Sub

    ''' <summary>
    ''' Failed or cancelled changelog requests are ignored, leaving the dialog's changelog area
    ''' unchanged.
    ''' </summary>
    Private Sub WebC_DownloadStringCompleted(sender As Object, e As System.Net.DownloadStringCompletedEventArgs) Handles WebCChangelog.DownloadStringCompleted
        If e.Error IsNot Nothing OrElse e.Cancelled Then Exit Sub

        Dim frm As frmUpdate = DirectCast(e.UserState, frmUpdate)

        ' Line-break tags are removed from the returned text, and a heading line plus a blank line
        ' are put in front.
        frm.lblChangelog.Text = lngDLL.LoadText(3118) & vbCrLf & vbCrLf & e.Result.Replace("<br />", "")
    End Sub

    Private Sub WebCDocs_DownloadProgressChanged(sender As Object, e As System.Net.DownloadProgressChangedEventArgs) Handles WebCDocs.DownloadProgressChanged
        If frmProgress IsNot Nothing Then
            frmProgress.ProgressBar1.Value = e.ProgressPercentage
            frmProgress.lblMessage.Text = lngDLL.LoadText(3119, File.FormatFileSize(e.BytesReceived), File.FormatFileSize(e.TotalBytesToReceive))
        End If
    End Sub

    ''' <summary>
    ''' Removes the finished entry and starts the next; when the queue is empty and a progress
    ''' dialog exists it closes it and, if the last file was the manual, opens it. Exceptions while
    ''' continuing the chain are swallowed, which ends the chain silently.
    ''' </summary>
    Private Sub WebCDocs_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs) Handles WebCDocs.DownloadFileCompleted
        If e.Error Is Nothing Then
            Try
                DocFilesDict.Remove(DocFilesDict.First.Key)

                If DocFilesDict.Count > 0 Then
                    DownloadFileAsync(DocFilesDict.First.Value, DocFilesDict.First.Key)
                Else 'files ready
                    If frmProgress IsNot Nothing Then
                        frmProgress.Close()

                        OwnerForm.Focus()

                        If e.UserState.ToString.EndsWith("Designer.pdf") Then
                            'Designer.pdf
                            File.OpenFile(e.UserState.ToString)
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        Else
            ' On a download error the chain stops with the failed entry still queued; the error
            ' text shows only when a progress dialog exists.
            If frmProgress IsNot Nothing Then
                frmProgress.lblMessage.Text = "Error: " & e.Error.Message
            End If
        End If
    End Sub

#Region "Async Methods"
    ''' <summary>
    ''' Entry point for both automatic and user-triggered checks; for a user request, a missing
    ''' connection shows the failure dialog at once without starting the worker.
    ''' </summary>
    Public Async Sub DownloadVersionInfoAsync(ShowResult As Boolean)
        If ShowResult = True Then
            If Await Web.IsConnected() = False Then
                UpdateFailed = True

                ShowUpdateForm()

                Exit Sub
            End If
        End If

        ' A check already running is not restarted, so a second request while busy is dropped
        ' along with its ShowResult flag.
        If BWorker.IsBusy <> True Then BWorker.RunWorkerAsync(ShowResult)
    End Sub

#End Region
End Class
End Namespace
