Imports System.Text
Imports System.IO
Imports System.Net
Imports System.ComponentModel
Imports System.Xml
Imports System.Data.SQLite
Imports System.Web


Namespace Alrevo.Sync.Dilogs

#Region "Dilogs Connector Class"

    Public Class Dilogs
        ''' <summary>
        ''' Request URL template. Connect replaces the placeholders [language], [APIVER], [KEY] and
        ''' [function] in it to build every API request, and no other code here reads it.
        ''' </summary>
        Private ConnStr As String
        ''' <summary>
        ''' Substituted for the [KEY] placeholder of ConnStr in every API request that Connect
        ''' builds.
        ''' </summary>
        Private DevKey As String
        ''' <summary>
        ''' Caps the profile samples per uploaded dive. UploadWorker_DoWork steps through the
        ''' profile with a stride of Ceiling(points / MaxProfPoints), so roughly this many lines at
        ''' most go into the profile field.
        ''' </summary>
        Private MaxProfPoints As Integer
        ''' <summary>
        ''' Each public request method sets this just before starting its worker, and Connect reads
        ''' it on the worker thread. A cached response is used only when this is True, the cache is
        ''' enabled and the request is a GET. Post, delete, register and Refresh calls clear it.
        ''' </summary>
        Private ReadFromCache As Boolean
#If Not config = "linux" Then
        ''' <summary>
        ''' Runs UploadWorker_DoWork, which posts the non-deleted rows of m_DiveTable one request at
        ''' a time and reports progress through BulkProgress.
        ''' </summary>
        Private WithEvents UploadWorker As BackgroundWorker
        ''' <summary>
        ''' Handles one request per run. Every public get, postSite, register and delete call starts
        ''' it only when it is idle, so a call made while it is busy is dropped without any event.
        ''' </summary>
        Private WithEvents DownloadWorker As BackgroundWorker
        ''' <summary>
        ''' Sends an array of complete command paths one after another through Connect as GET
        ''' requests and counts the successful ones in m_BulkProcessed.
        ''' </summary>
        Private WithEvents BulkWorker As BackgroundWorker
        ''' <summary>
        ''' Fetches avatar images and KML files outside the workers. ReplaceBusyDownloadClient may
        ''' swap in a new instance, and because the field is WithEvents, the Handles bindings below
        ''' move to the new instance.
        ''' </summary>
        Private WithEvents DownloadClient As WebClient
#End If
        
        ''' <summary>
        ''' Holds the most recent get command with its arguments, except getUserProfile, as recorded
        ''' by DownloadWorker_DoWork. Refresh sends it again.
        ''' </summary>
        Private LastCommand As String
        ''' <summary>
        ''' Raised for upload and bulk progress with a percentage from 0 to 100. The second argument
        ''' is "postDive" for uploads, or the full bulk command that was just sent.
        ''' </summary>
        Public Event BulkProgress(ByVal ProgValue As Integer, ByVal strCommand As String)
        ''' <summary>
        ''' Raised when either the upload worker or the bulk worker finishes, whether it ran to the
        ''' end, stopped on an empty response or was cancelled.
        ''' </summary>
        Public Event UploadComplete()
        ''' <summary>
        ''' Carries the bare command name without arguments, such as "getSitesNear". Refresh raises
        ''' it with "" when there is nothing to repeat.
        ''' </summary>
        Public Event DownloadComplete(ByVal strCommand As String)
        ''' <summary>
        ''' Raised after a download run with the worker's exception message or with m_ErrorMessage,
        ''' and after an avatar download with the WebClient error message.
        ''' </summary>
        Public Event ConnError(ByVal strError As String)
        ''' <summary>
        ''' Delivers the image bytes together with the tag passed to getAvatar ("getAvatar",
        ''' "getProfileAvatar" or a caller's own), so listeners can tell several image requests
        ''' apart.
        ''' </summary>
        Public Event FileDataDownloaded(ByVal FileBytes As Byte(), ByVal FileCommand As String)
        ''' <summary>
        ''' Carries the local path that was passed to getKML.
        ''' </summary>
        Public Event FileDownloaded(ByVal strFile As String)
        ''' <summary>
        ''' Connect puts the username and password into the Basic Authorization header of each API
        ''' request. The password is first passed through Encryption.CreatePasswordMD5.
        ''' </summary>
        Private m_Username As String
        Private m_Password As String
        ''' <summary>
        ''' Lower-cased into the [language] placeholder of the request URL.
        ''' </summary>
        Private m_Language As String
        Private m_ApiVersion As String
        Private m_UserAgent As String
        ''' <summary>
        ''' Text placed between country and city in the location field of an uploaded dive when both
        ''' are set.
        ''' </summary>
        Private m_LocSeperator As String
        ''' <summary>
        ''' When True, fStr runs the site and place texts read by ParseSites through
        ''' Format.FormatText.
        ''' </summary>
        Private m_AutoFormatText As Boolean
        ''' <summary>
        ''' Target path for a copy of each successful network response while m_WriteToXMLFile is
        ''' set. Each new response overwrites it.
        ''' </summary>
        Private m_XMLFile As String
        Private m_WriteToXMLFile As Boolean
        ''' <summary>
        ''' With the cache enabled, each OK response is written as &lt;command&gt;.xml into
        ''' m_CacheDirectory and reused by GET calls while it is younger than m_CacheSpan. The
        ''' profile avatar image is cached in the same directory.
        ''' </summary>
        Private m_EnableCache As Boolean
        Private m_CacheDirectory As String
        Private m_CacheSpan As TimeSpan
        ''' <summary>
        ''' A proxy is applied only when the host is non-empty and the port is non-zero.
        ''' </summary>
        Private m_ProxyHost As String
        Private m_ProxyPort As Integer
        ''' <summary>
        ''' Dive rows that postDive uploads. UploadWorker_DoWork reads columns such as ID, Divedate,
        ''' Entrytime, Depth, Country, City, Place, Lat, Lon, Water, Entry and Profile by name.
        ''' </summary>
        Private m_DiveTable As DataTable

        'response variables
        Private m_StatusCode As HttpStatusCode
        ''' <summary>
        ''' Status of the last WebException caught in Connect. Success does not reset it, so read it
        ''' together with ErrorMessage.
        ''' </summary>
        Private m_WebExStatus As WebExceptionStatus
        ''' <summary>
        ''' Cleared at the start of each download and bulk run. The parsers fill it from an error
        ''' result, a missing result tag, an unknown result code (the whole XML is stored) or an XML
        ''' load failure. A non-empty value turns the download completion into ConnError instead of
        ''' DownloadComplete.
        ''' </summary>
        Private m_ErrorMessage As String
        ''' <summary>
        ''' Set to 1000 after a WebException in Connect; otherwise it takes the id attribute of an
        ''' error result.
        ''' </summary>
        Private m_ErrorID As Integer
        ''' <summary>
        ''' True when the last Connect call was answered from a cache file. m_CacheContentDate then
        ''' holds that file's last write time.
        ''' </summary>
        Private m_ContentFromCache As Boolean
        Private m_CacheContentDate As Date
        ''' <summary>
        ''' For a cache hit this is the file length in bytes, but for a network response it is the
        ''' character count of the decoded string. The two therefore differ for non-ASCII content.
        ''' </summary>
        Private m_TransferedBytes As Long

        'User Profile variables
        Private m_ProfileUserID As Integer
        ''' <summary>
        ''' ParseUserProfile fills the profile fields and ClearProfile resets them.
        ''' m_ProfileImperial decides the unit conversion and the unit code of uploads, and
        ''' m_ProfileUserID names the cached avatar file.
        ''' </summary>
        Private m_ProfileUsername As String
        Private m_ProfileEmail As String
        Private m_ProfileGravatar As String
        Private m_ProfileRegisterDate As Date
        Private m_ProfileGoogleLat As Double
        Private m_ProfileGoogleLon As Double
        Private m_ProfileLanguage As String
        Private m_ProfileImperial As Boolean
        Private m_ProfileDiveCount As Long
        Private m_ProfileName As String
        Private m_ProfileMobilePhone As String

        'Locale Variabels
        Private m_LocaleID As String
        ''' <summary>
        ''' Only ParseLocale sets the locale fields; they keep their values until the next
        ''' successful getLocale.
        ''' </summary>
        Private m_LocaleDecimal As String
        Private m_LocaleUnits As String
        Private m_LocaleDateFormat As String
        Private m_LocaleLocZoom As Integer
        Private m_LocaleLocLat As Double
        Private m_LocaleLocLon As Double
        Private m_LocaleCountryCode As String
        Private m_LocaleName As String

        'Post Variables
        Private m_PostDiveID As Integer
        ''' <summary>
        ''' Describes the last dive the server accepted during an upload: m_PostDiveID is the
        ''' server's ID, m_PostLocalID the echoed local ID and m_PostResult either "add" or
        ''' "update". m_PostUpdate and m_PostAdd count those two outcomes for the current upload
        ''' run.
        ''' </summary>
        Private m_PostLocalID As Integer
        Private m_PostResult As String
        Private m_PostUpdate As Integer
        Private m_PostAdd As Integer

        'Bulk Post Variables
        Private m_BulkProcessed As Integer
        ''' <summary>
        ''' m_BulkCount is the number of commands in the current bulk run, and m_BulkProcessed
        ''' counts how many of them returned "done".
        ''' </summary>
        Private m_BulkCount As Integer

        ''' <summary>
        ''' These result lists are filled on the worker thread. Each parser clears its list and
        ''' refills it only on a "done" result, so after an error the previous contents remain. The
        ''' properties hand out these same list objects.
        ''' </summary>
        Private m_Dives As List(Of DilogsDive)
        Private m_Users As List(Of DilogsUser)
        Private m_Events As List(Of DilogsEvent)
        Private m_Sites As List(Of DilogsSite)

#Region "Public Properties"

        ''' <summary>
        ''' Sent in the Basic Authorization header of every API request.
        ''' </summary>
        Public Property Username() As String
            Get
                Return m_Username
            End Get
            Set(ByVal value As String)
                m_Username = value
            End Set
        End Property

        ''' <summary>
        ''' PasswordPropertyText makes property grids mask the value.
        ''' </summary>
        <System.ComponentModel.PasswordPropertyText(True)> _
        Public Property Password() As String
            Get
                Return m_Password
            End Get
            Set(ByVal value As String)
                m_Password = value
            End Set
        End Property

        ''' <summary>
        ''' Lower-cased into the request URL, so "DE" and "de" produce the same request.
        ''' </summary>
        Public Property Language() As String
            Get
                Return m_Language
            End Get
            Set(ByVal value As String)
                m_Language = value
            End Set
        End Property

        ''' <summary>
        ''' Replaces the [APIVER] placeholder in the request URL.
        ''' </summary>
        Public Property ApiVersion() As String
            Get
                Return m_ApiVersion
            End Get
            Set(ByVal value As String)
                m_ApiVersion = value
            End Set
        End Property

        ''' <summary>
        ''' Sent as the User-Agent header of API requests. The WebClient downloads of avatars and
        ''' KML files do not use it.
        ''' </summary>
        Public Property UserAgent() As String
            Get
                Return m_UserAgent
            End Get
            Set(ByVal value As String)
                m_UserAgent = value
            End Set
        End Property

        ''' <summary>
        ''' UploadWorker_DoWork replaces this table with a converted one when the profile is
        ''' imperial, so reading it after such an upload returns the converted table.
        ''' </summary>
        Public Property DiveTable() As DataTable
            Get
                Return m_DiveTable
            End Get
            Set(ByVal value As DataTable)
                m_DiveTable = value
            End Set
        End Property

        ''' <summary>
        ''' Used only while building the location field of uploaded dives.
        ''' </summary>
        Public Property LocSeperator() As String
            Get
                Return m_LocSeperator
            End Get
            Set(ByVal value As String)
                m_LocSeperator = value
            End Set
        End Property

        Public Property AutoFormatText() As Boolean
            Get
                Return m_AutoFormatText
            End Get
            Set(ByVal value As Boolean)
                m_AutoFormatText = value
            End Set
        End Property

        ''' <summary>
        ''' Only written when WriteToXMLFile is True and the path is non-empty.
        ''' </summary>
        Public Property XMLFile() As String
            Get
                Return m_XMLFile
            End Get
            Set(ByVal value As String)
                m_XMLFile = value
            End Set
        End Property

        Public Property WriteToXMLFile() As Boolean
            Get
                Return m_WriteToXMLFile
            End Get
            Set(ByVal value As Boolean)
                m_WriteToXMLFile = value
            End Set
        End Property

        ''' <summary>
        ''' Also governs avatar caching in getAvatar and DownloadClient_DownloadDataCompleted.
        ''' </summary>
        Public Property EnableCache() As Boolean
            Get
                Return m_EnableCache
            End Get
            Set(ByVal value As Boolean)
                m_EnableCache = value
            End Set
        End Property

        ''' <summary>
        ''' Connect and getAvatar join file names to this path with a backslash. ClearCache empties
        ''' it.
        ''' </summary>
        Public Property CacheDirectory() As String
            Get
                Return m_CacheDirectory
            End Get
            Set(ByVal value As String)
                m_CacheDirectory = value
            End Set
        End Property

        ''' <summary>
        ''' A cache file is used while Now minus its last write time is below this span. With one
        ''' hour, a file written 59 minutes ago is read, while one written 61 minutes ago triggers a
        ''' new request. A zero span never serves cached content.
        ''' </summary>
        Public Property CacheSpan() As TimeSpan
            Get
                Return m_CacheSpan
            End Get
            Set(ByVal value As TimeSpan)
                m_CacheSpan = value
            End Set
        End Property

        ''' <summary>
        ''' Connect uses this for API requests, and it is also set on DownloadClient before avatar
        ''' and KML downloads.
        ''' </summary>
        Public Property ProxyHost() As String
            Get
                Return m_ProxyHost
            End Get
            Set(ByVal value As String)
                m_ProxyHost = value
            End Set
        End Property

        ''' <summary>
        ''' Zero disables the proxy even when a host is set.
        ''' </summary>
        Public Property ProxyPort() As Integer
            Get
                Return m_ProxyPort
            End Get
            Set(ByVal value As Integer)
                m_ProxyPort = value
            End Set
        End Property

        ''' <summary>
        ''' Status of the last response that reached Connect without a WebException. Cache hits
        ''' leave it unchanged.
        ''' </summary>
        Public ReadOnly Property StatusCode() As HttpStatusCode
            Get
                Return m_StatusCode
            End Get
        End Property

        Public ReadOnly Property WebExStatus() As WebExceptionStatus
            Get
                Return m_WebExStatus
            End Get
        End Property

        ''' <summary>
        ''' Holds the last error and is only cleared when a download or bulk run starts, so after an
        ''' upload it may still show an older message.
        ''' </summary>
        Public ReadOnly Property ErrorMessage() As String
            Get
                Return m_ErrorMessage
            End Get
        End Property

        Public ReadOnly Property ErrorID() As Integer
            Get
                Return m_ErrorID
            End Get
        End Property

        ''' <summary>
        ''' Tells callers whether the data behind the last DownloadComplete came from disk.
        ''' </summary>
        Public ReadOnly Property ContentFromCache() As Boolean
            Get
                Return m_ContentFromCache
            End Get
        End Property

        Public ReadOnly Property CacheContentDate() As Date
            Get
                Return m_CacheContentDate
            End Get
        End Property

        ''' <summary>
        ''' Bytes for cache hits, characters for network responses.
        ''' </summary>
        Public ReadOnly Property TransferedBytes() As Long
            Get
                Return m_TransferedBytes
            End Get
        End Property


        Public ReadOnly Property ProfileUserID() As Integer
            Get
                Return m_ProfileUserID
            End Get
        End Property

        Public ReadOnly Property ProfileUsername() As String
            Get
                Return m_ProfileUsername
            End Get
        End Property

        Public ReadOnly Property ProfileEmail() As String
            Get
                Return m_ProfileEmail
            End Get
        End Property

        Public ReadOnly Property ProfileGravatar() As String
            Get
                Return m_ProfileGravatar
            End Get
        End Property

        Public ReadOnly Property ProfileRegisterDate() As Date
            Get
                Return m_ProfileRegisterDate
            End Get
        End Property

        ''' <summary>
        ''' Latitude from the first comma-separated part of the profile's google-marker value. It
        ''' stays unchanged if that value has fewer than two parts.
        ''' </summary>
        Public ReadOnly Property ProfileGoogleLat() As Double
            Get
                Return m_ProfileGoogleLat
            End Get
        End Property


        Public ReadOnly Property ProfileGoogleLon() As Double
            Get
                Return m_ProfileGoogleLon
            End Get
        End Property

        Public ReadOnly Property ProfileLanguage() As String
            Get
                Return m_ProfileLanguage
            End Get
        End Property

        ''' <summary>
        ''' True only when the profile's measurement value is exactly "im". It decides whether
        ''' uploads convert the table and send unit "im".
        ''' </summary>
        Public ReadOnly Property ProfileImperial() As Boolean
            Get
                Return m_ProfileImperial
            End Get
        End Property

        Public ReadOnly Property ProfileDiveCount() As Long
            Get
                Return m_ProfileDiveCount
            End Get
        End Property

        Public ReadOnly Property ProfileName() As String
            Get
                Return m_ProfileName
            End Get
        End Property

        Public ReadOnly Property ProfileMobilePhone() As String
            Get
                Return m_ProfileMobilePhone
            End Get
        End Property

        Public ReadOnly Property LocaleID() As String
            Get
                Return m_LocaleID
            End Get
        End Property

        Public ReadOnly Property LocaleDecimal() As String
            Get
                Return m_LocaleDecimal
            End Get
        End Property

        Public ReadOnly Property LocaleUnits() As String
            Get
                Return m_LocaleUnits
            End Get
        End Property

        Public ReadOnly Property LocaleDateFormat() As String
            Get
                Return m_LocaleDateFormat
            End Get
        End Property

        Public ReadOnly Property LocaleLocZoom() As Integer
            Get
                Return m_LocaleLocZoom
            End Get
        End Property

        ''' <summary>
        ''' Latitude from the first part of the locale's geo-marker value, split the same way as the
        ''' profile marker.
        ''' </summary>
        Public ReadOnly Property LocaleLocLat() As Double
            Get
                Return m_LocaleLocLat
            End Get
        End Property

        Public ReadOnly Property LocaleLocLon() As Double
            Get
                Return m_LocaleLocLon
            End Get
        End Property

        Public ReadOnly Property LocaleCountryCode() As String
            Get
                Return m_LocaleCountryCode
            End Get
        End Property

        Public ReadOnly Property LocaleName() As String
            Get
                Return m_LocaleName
            End Get
        End Property

        Public ReadOnly Property PostDiveID() As Integer
            Get
                Return m_PostDiveID
            End Get
        End Property

        Public ReadOnly Property PostLocalID() As Integer
            Get
                Return m_PostLocalID
            End Get
        End Property

        ''' <summary>
        ''' "add" or "update" from the last accepted upload. Error results leave it unchanged.
        ''' </summary>
        Public ReadOnly Property PostResult() As String
            Get
                Return m_PostResult
            End Get
        End Property

        Public ReadOnly Property PostUpdate() As Integer
            Get
                Return m_PostUpdate
            End Get
        End Property

        Public ReadOnly Property PostAdd() As Integer
            Get
                Return m_PostAdd
            End Get
        End Property

        ''' <summary>
        ''' Counts bulk commands whose result code was "done". Compare it with BulkCount to see how
        ''' many failed.
        ''' </summary>
        Public ReadOnly Property BulkProcessed() As Integer
            Get
                Return m_BulkProcessed
            End Get
        End Property

        Public ReadOnly Property BulkCount() As Integer
            Get
                Return m_BulkCount
            End Get
        End Property

        ''' <summary>
        ''' Returns the list object itself, which DownloadWorker_DoWork clears and refills on its
        ''' thread. Read it after DownloadComplete.
        ''' </summary>
        Public ReadOnly Property Dives() As List(Of DilogsDive)
            Get
                Return m_Dives
            End Get
        End Property

        Public ReadOnly Property Users() As List(Of DilogsUser)
            Get
                Return m_Users
            End Get
        End Property

        Public ReadOnly Property Events() As List(Of DilogsEvent)
            Get
                Return m_Events
            End Get
        End Property

        Public ReadOnly Property Sites() As List(Of DilogsSite)
            Get
                Return m_Sites
            End Get
        End Property

        ''' <summary>
        ''' Resets the profile values loaded by ParseUserProfile but leaves m_ProfileRegisterDate
        ''' unchanged. With the user ID back at 0, getProfileAvatar does nothing until the profile
        ''' is loaded again.
        ''' </summary>
        Public Sub ClearProfile()
            m_ProfileUserID = 0
            m_ProfileUsername = ""
            m_ProfileEmail = ""
            m_ProfileGravatar = ""
            m_ProfileGoogleLat = 0
            m_ProfileGoogleLon = 0
            m_ProfileLanguage = ""
            m_ProfileImperial = False
            m_ProfileDiveCount = 0
            m_ProfileName = ""
            m_ProfileMobilePhone = ""
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Uploads the rows of DiveTable on UploadWorker and does nothing if an upload is already
        ''' running. Progress arrives through BulkProgress and the end through UploadComplete.
        ''' </summary>
        Public Sub postDive()
            ReadFromCache = False
#If Not config = "linux" Then
            If UploadWorker.IsBusy <> True Then
                UploadWorker.RunWorkerAsync()
            End If
#End If

        End Sub

        ''' <summary>
        ''' Sends a GET path of the form
        ''' "postSite/&lt;lat&gt;/&lt;lon&gt;/&lt;site&gt;/&lt;location&gt;". The coordinates go
        ''' through Format.CommaToPeriod, and the names are URL-encoded so that a slash inside them
        ''' stays within its own path segment.
        ''' </summary>
        Public Sub postSite(ByVal Lat As Double, ByVal Lon As Double, ByVal Site As String, ByVal Location As String)
            ReadFromCache = False
            Dim strCommand As String = "postSite/" & Alrevo.Converter.Format.CommaToPeriod(Lat) & "/"
            strCommand = strCommand & Alrevo.Converter.Format.CommaToPeriod(Lon) & "/"
            strCommand = strCommand & HttpUtility.UrlEncode(Site) & "/"
            strCommand = strCommand & HttpUtility.UrlEncode(Location)
#If Not config = "linux" Then
            If DownloadWorker.IsBusy <> True Then
                DownloadWorker.RunWorkerAsync(strCommand)
            End If
#End If

        End Sub

        ''' <summary>
        ''' Each entry must already hold the path that follows "postSite/". The prefix is written
        ''' back into the caller's array, and only when the bulk worker is idle; a call while it is
        ''' busy leaves both the array and the server untouched.
        ''' </summary>
        Public Sub postSite(ByVal strSites As String())
            ReadFromCache = False
#If Not config = "linux" Then
            If BulkWorker.IsBusy <> True Then
                For i As Integer = 0 To UBound(strSites)
                    strSites(i) = "postSite/" & strSites(i).ToString
                Next
                BulkWorker.RunWorkerAsync(strSites)
            End If
#End If
        End Sub

        ''' <summary>
        ''' Email and username are URL-encoded as two path segments. ParseRegisterUserResult handles
        ''' the reply.
        ''' </summary>
        Public Sub registerUser(ByVal Email As String, ByVal Username As String)
            ReadFromCache = False
            Dim strCommand As String = "registerUser/"
            strCommand = strCommand & HttpUtility.UrlEncode(Email) & "/"
            strCommand = strCommand & HttpUtility.UrlEncode(Username)
#If Not config = "linux" Then
            If DownloadWorker.IsBusy <> True Then
                DownloadWorker.RunWorkerAsync(strCommand)
            End If
#End If
        End Sub

        ''' <summary>
        ''' Takes no arguments; the request carries only the account in the Authorization header.
        ''' ParseDeleteResult handles the reply.
        ''' </summary>
        Public Sub deleteUser()
            ReadFromCache = False
            Dim strCommand As String = "deleteUser"
#If Not config = "linux" Then
            If DownloadWorker.IsBusy <> True Then
                DownloadWorker.RunWorkerAsync(strCommand)
            End If
#End If
        End Sub

        ''' <summary>
        ''' Takes the server-side dive ID; for example, 123 becomes "deleteDive/123". The reply goes
        ''' through ParseDeleteResult.
        ''' </summary>
        Public Sub deleteDive(ByVal DiveID As Long)
            ReadFromCache = False
#If Not config = "linux" Then
            If DownloadWorker.IsBusy <> True Then
                Dim strCommand As String = "deleteDive/"
                strCommand = strCommand & DiveID.ToString
                DownloadWorker.RunWorkerAsync(strCommand)
            End If
#End If
        End Sub

        ''' <summary>
        ''' Builds one "deleteDive/&lt;id&gt;" command per ID and runs them on the bulk worker. With
        ''' an empty array no request is made and BulkCount becomes 0.
        ''' </summary>
        Public Sub deleteDive(ByVal DiveIDs As Long())
            Dim strCommand(UBound(DiveIDs)) As String
            ReadFromCache = False
#If Not config = "linux" Then
            If BulkWorker.IsBusy <> True Then
                For i As Integer = 0 To UBound(DiveIDs)
                    strCommand(i) = "deleteDive/" & DiveIDs(i).ToString
                Next
                BulkWorker.RunWorkerAsync(strCommand)
            End If
#End If
        End Sub

        ''' <summary>
        ''' Only requests the stop: the upload loop checks for it before each row, so the row being
        ''' sent finishes first.
        ''' </summary>
        Public Sub CancelUpload()
#If Not config = "linux" Then
            UploadWorker.CancelAsync()
#End If
        End Sub

        ''' <summary>
        ''' The bulk loop checks this before each command, so the command in progress still
        ''' completes.
        ''' </summary>
        Public Sub CancelBulk()
#If Not config = "linux" Then
            BulkWorker.CancelAsync()
#End If
        End Sub

        ''' <summary>
        ''' Cache reads are allowed by default. getUserProfile is never stored in LastCommand, so
        ''' Refresh never repeats it.
        ''' </summary>
        Public Sub getUserProfile(Optional ByVal FromCache As Boolean = True)
            ReadFromCache = FromCache
#If Not config = "linux" Then
            If DownloadWorker.IsBusy <> True Then
                DownloadWorker.RunWorkerAsync("getUserProfile")
            End If
#End If
        End Sub

        ''' <summary>
        ''' Fills Dives through ParseDives and records the command for Refresh.
        ''' </summary>
        Public Sub getDives(Optional ByVal FromCache As Boolean = True)
            ReadFromCache = FromCache
#If Not config = "linux" Then
            If DownloadWorker.IsBusy <> True Then
                DownloadWorker.RunWorkerAsync("getDives")
            End If
#End If
        End Sub

        ''' <summary>
        ''' Fills Users through ParseUsers. getBuddies fills the same list.
        ''' </summary>
        Public Sub getUsers(Optional ByVal FromCache As Boolean = True)
            ReadFromCache = FromCache
#If Not config = "linux" Then
            If DownloadWorker.IsBusy <> True Then
                DownloadWorker.RunWorkerAsync("getUsers")
            End If
#End If
        End Sub

        ''' <summary>
        ''' getEvents and getMyEvents both fill the same Events list through ParseEvents.
        ''' </summary>
        Public Sub getEvents(Optional ByVal FromCache As Boolean = True)
            ReadFromCache = FromCache
#If Not config = "linux" Then
            If DownloadWorker.IsBusy <> True Then
                DownloadWorker.RunWorkerAsync("getEvents")
            End If
#End If
        End Sub

        Public Sub getMyEvents(Optional ByVal FromCache As Boolean = True)
            ReadFromCache = FromCache
#If Not config = "linux" Then
            If DownloadWorker.IsBusy <> True Then
                DownloadWorker.RunWorkerAsync("getMyEvents")
            End If
#End If
        End Sub

        ''' <summary>
        ''' Shares the Users list and ParseUsers with getUsers; whichever finished last defines the
        ''' list.
        ''' </summary>
        Public Sub getBuddies(Optional ByVal FromCache As Boolean = True)
            ReadFromCache = FromCache
#If Not config = "linux" Then
            If DownloadWorker.IsBusy <> True Then
                DownloadWorker.RunWorkerAsync("getBuddies")
            End If
#End If
        End Sub

        ''' <summary>
        ''' Defaults to skipping the cache. With FromCache True, Connect reads getSitesNear.xml,
        ''' which holds the last stored result of any getSitesNear query, whatever its arguments.
        ''' </summary>
        Public Sub getSitesNear(ByVal LocationName As String, Optional ByVal FromCache As Boolean = False)
            ReadFromCache = FromCache
#If Not config = "linux" Then
            If DownloadWorker.IsBusy <> True Then
                Dim strFile As String = "getSitesNear/"
                strFile = strFile & HttpUtility.UrlEncode(LocationName)
                DownloadWorker.RunWorkerAsync(strFile)
            End If
#End If
        End Sub

        ''' <summary>
        ''' Builds the path "getSitesNear/&lt;lat&gt;/&lt;lon&gt;". Both numbers go through
        ''' Format.CommaToPeriod before being joined with slashes.
        ''' </summary>
        Public Sub getSitesNear(ByVal Lat As Double, ByVal Lon As Double, Optional ByVal FromCache As Boolean = False)
            ReadFromCache = FromCache
#If Not config = "linux" Then
            If DownloadWorker.IsBusy <> True Then
                Dim strFile As String = "getSitesNear/"
                strFile = strFile & Converter.Format.CommaToPeriod(Lat) & "/" & Converter.Format.CommaToPeriod(Lon)
                DownloadWorker.RunWorkerAsync(strFile)
            End If
#End If
        End Sub

        ''' <summary>
        ''' Adds the distance as a third path segment, formatted like the coordinates.
        ''' </summary>
        Public Sub getSitesNear(ByVal Lat As Double, ByVal Lon As Double, ByVal Distance As Double, Optional ByVal FromCache As Boolean = False)
            ReadFromCache = FromCache
#If Not config = "linux" Then
            If DownloadWorker.IsBusy <> True Then
                Dim strFile As String = "getSitesNear/"
                strFile = strFile & Converter.Format.CommaToPeriod(Lat) & "/" & Converter.Format.CommaToPeriod(Lon) & "/" & Converter.Format.CommaToPeriod(Distance)
                DownloadWorker.RunWorkerAsync(strFile)
            End If
#End If
        End Sub

        ''' <summary>
        ''' Fills the same Sites list as getSitesNear, through ParseSites.
        ''' </summary>
        Public Sub getMySites(Optional ByVal FromCache As Boolean = True)
            ReadFromCache = FromCache
#If Not config = "linux" Then
            If DownloadWorker.IsBusy <> True Then
                DownloadWorker.RunWorkerAsync("getMySites")
            End If
#End If
        End Sub

        ''' <summary>
        ''' Fills the Locale properties through ParseLocale.
        ''' </summary>
        Public Sub getLocale(Optional ByVal FromCache As Boolean = True)
            ReadFromCache = FromCache
#If Not config = "linux" Then
            If DownloadWorker.IsBusy <> True Then
                DownloadWorker.RunWorkerAsync("getLocale")
            End If
#End If
        End Sub

        ''' <summary>
        ''' For the logged-in user's own avatar, a cached image younger than CacheSpan is returned
        ''' at once on the calling thread and no request is made. Any other request goes to
        ''' DownloadClient, with TempCommand as the user state, so the completion handler knows
        ''' which request finished and whether to cache it.
        ''' </summary>
        Public Sub getAvatar(ByVal AvatarID As Integer, Optional ByVal AvatarWidth As Integer = 0, Optional ByVal FromCache As Boolean = True, Optional ByVal TempCommand As String = "getAvatar")
            If m_EnableCache And FromCache And AvatarID = m_ProfileUserID Then
                ' Same name DownloadClient_DownloadDataCompleted writes: profile ID 42 gives
                ' Avatar42.jpg.
                Dim cachedFile As String = m_CacheDirectory & "\Avatar" & m_ProfileUserID.ToString & ".jpg"
                If File.Exists(cachedFile) Then
                    Dim LastWriteTime As Date = IO.File.GetLastWriteTime(cachedFile)
                    ' Same freshness rule as the XML cache in Connect.
                    If Now.Subtract(LastWriteTime) < m_CacheSpan Then
                        Dim fs As New FileStream(cachedFile, FileMode.Open, FileAccess.Read)
                        Dim br As New BinaryReader(fs)

                        ' The whole file is read, and the event fires before this method returns,
                        ' unlike the asynchronous path below.
                        RaiseEvent FileDataDownloaded(br.ReadBytes(CInt(fs.Length)), TempCommand)

                        br.Close()
                        fs.Close()
                        Exit Sub
                    End If
                End If
            End If

            ' The query holds the avatar ID, optionally followed by "&" and the width. ID 42 with
            ' width 80 gives "?42&80", and a width of 0 or less leaves the width out.
            Dim strFile As String = "http://www.dilogs.com/common/avatar/?"
            strFile = strFile & AvatarID.ToString
            If AvatarWidth > 0 Then
                strFile = strFile & "&" & AvatarWidth.ToString
            End If
            ' The proxy is set on the current client first, so ReplaceBusyDownloadClient carries
            ' it over to a new client. Without a host and port, the client keeps whatever proxy it
            ' already has.
            If Not m_ProxyHost.Length = 0 And Not m_ProxyPort = 0 Then
                Dim wProxy As WebProxy = New WebProxy(m_ProxyHost, m_ProxyPort)
                wProxy.BypassProxyOnLocal = True
                DownloadClient.Proxy = wProxy
            End If
#If Not config = "linux" Then
            ReplaceBusyDownloadClient()
#End If
            ' Asynchronous; the bytes arrive in DownloadClient_DownloadDataCompleted together with
            ' TempCommand.
            DownloadClient.DownloadDataAsync(New Uri(strFile), TempCommand)
        End Sub

        ''' <summary>
        ''' Does nothing while no profile is loaded (ID 0). The tag "getProfileAvatar" makes the
        ''' completion handler store the image in the cache.
        ''' </summary>
        Public Sub getProfileAvatar(Optional ByVal AvatarWidth As Integer = 0, Optional ByVal FromCache As Boolean = True)
            If m_ProfileUserID > 0 Then
                getAvatar(m_ProfileUserID, AvatarWidth, FromCache, "getProfileAvatar")
            End If
        End Sub

        ''' <summary>
        ''' Saves the fixed KML address to the local path strFile. The path also serves as the user
        ''' state, so FileDownloaded reports it back.
        ''' </summary>
        Public Sub getKML(ByVal strFile As String)
            Dim strURL As String = "http://www.dilogs.com/kml/"
            If Not m_ProxyHost.Length = 0 And Not m_ProxyPort = 0 Then
                Dim wProxy As WebProxy = New WebProxy(m_ProxyHost, m_ProxyPort)
                wProxy.BypassProxyOnLocal = True
                DownloadClient.Proxy = wProxy
            End If
#If Not config = "linux" Then
            ReplaceBusyDownloadClient()
#End If
            ' Asynchronous; completion arrives in DownloadClient_DownloadFileCompleted.
            DownloadClient.DownloadFileAsync(New Uri(strURL), strFile, strFile)
        End Sub

        ''' <summary>
        ''' CancelAsync ends the running download later, so a busy client is replaced by a new one
        ''' with the same proxy before the next download starts.
        ''' </summary>
        Private Sub ReplaceBusyDownloadClient()
            ' Assigning a new instance to the WithEvents field moves the Handles bindings to it,
            ' so the cancelled transfer's completion no longer reaches this class's handlers.
            If DownloadClient.IsBusy Then
                Dim oldProxy As IWebProxy = DownloadClient.Proxy
                DownloadClient.CancelAsync()
                DownloadClient = New WebClient
                DownloadClient.Proxy = oldProxy
            End If
        End Sub

        ''' <summary>
        ''' Sends the last list query again, skipping the cache. With no recorded command, it raises
        ''' DownloadComplete("") at once so callers' completion handling still runs.
        ''' </summary>
        Public Sub Refresh()
            If LastCommand.Length > 0 Then
                ReadFromCache = False
#If Not config = "linux" Then
                If DownloadWorker.IsBusy <> True Then
                    DownloadWorker.RunWorkerAsync(LastCommand)
                End If
#End If
            Else
                RaiseEvent DownloadComplete("")
            End If
        End Sub

        ''' <summary>
        ''' Deletes every file in the cache directory, XML responses and avatar images alike. A file
        ''' that cannot be deleted is skipped so that the rest are still removed.
        ''' </summary>
        Public Sub ClearCache()
            If Directory.Exists(m_CacheDirectory) Then
                For Each strFile As String In Directory.GetFiles(m_CacheDirectory)
                    Try
                        File.Delete(strFile)
                    Catch ex As Exception

                    End Try
                Next
            End If
        End Sub

        Public Sub CancelDownload()
#If Not config = "linux" Then
            DownloadWorker.CancelAsync()
#End If
        End Sub

#End Region

#Region "Parsing XML-Data Results"

        ''' <summary>
        ''' Fills the Profile fields from the user element of a "done" result. Like every parser
        ''' here, it loads with no XmlResolver, so DTDs and external entities are not fetched. XML
        ''' that fails to load stores the exception message; a missing result element or code
        ''' attribute gives "No result tag found!"; "error" stores the message and id; any other
        ''' code stores the whole XML as the error.
        ''' </summary>
        Private Sub ParseUserProfile(ByVal strXML As String)
            Dim xmlDoc As New XmlDocument
            Dim xmlNode As XmlNode
            Dim strResult As String
            Dim strValue As String
            Dim strGoogleMarker() As String

            xmlDoc.XmlResolver = Nothing
            Try
                xmlDoc.LoadXml(strXML)
            Catch ex As Exception
                m_ErrorMessage = ex.Message
                Exit Sub
            End Try

            xmlNode = xmlDoc.SelectSingleNode("/result")
            Try
                ' When /result is missing, xmlNode is Nothing and the attribute access throws. The
                ' Catch turns that into the "noresult" case as well.
                strResult = xmlNode.Attributes.GetNamedItem("code").InnerText
            Catch ex As Exception
                strResult = "noresult"

            End Try

            If strResult = "error" Then
                ' The text comes from the error child, while the number comes from the id
                ' attribute on the result element itself.
                m_ErrorMessage = xmlNode.SelectSingleNode("error").InnerText
                m_ErrorID = Converter.XML.GetXMLValue(xmlNode.Attributes.GetNamedItem("id"), Converter.XML.NodeType.TypeInteger)
            ElseIf strResult = "noresult" Then
                m_ErrorMessage = "No result tag found!"
            ElseIf strResult = "done" Then
                xmlNode = xmlNode.SelectSingleNode("user")
                m_ProfileUserID = Converter.XML.GetXMLValue(xmlNode.Attributes.GetNamedItem("id"), Converter.XML.NodeType.TypeInteger)
                m_ProfileUsername = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("username"), Converter.XML.NodeType.TypeString)
                m_ProfileEmail = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("email"), Converter.XML.NodeType.TypeString)
                m_ProfileGravatar = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("gravatar"), Converter.XML.NodeType.TypeString)
                m_ProfileRegisterDate = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("register-date"), Converter.XML.NodeType.TypeDate)
                strValue = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("google-marker"), Converter.XML.NodeType.TypeString)
                ' google-marker holds "lat,lon": "47.5,8.2" splits into two parts, each converted
                ' with Format.ToComma. With one part or an empty value, the previous coordinates
                ' are kept.
                strGoogleMarker = strValue.Split(Chr(44))
                If UBound(strGoogleMarker) > 0 Then
                    m_ProfileGoogleLat = Converter.Format.ToComma(strGoogleMarker(0))
                    m_ProfileGoogleLon = Converter.Format.ToComma(strGoogleMarker(1))
                End If
                m_ProfileLanguage = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("lanid"), Converter.XML.NodeType.TypeString)
                ' Any measurement value other than "im", including a missing one, means metric.
                If Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("measurement"), Converter.XML.NodeType.TypeString) = "im" Then
                    m_ProfileImperial = True
                Else
                    m_ProfileImperial = False
                End If
                m_ProfileDiveCount = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("divescount"), Converter.XML.NodeType.TypeInteger)
                m_ProfileName = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("profile-name"), Converter.XML.NodeType.TypeString)
                m_ProfileMobilePhone = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("profile-mobile-phone"), Converter.XML.NodeType.TypeString)
            Else
                ' An unknown code keeps the whole response as the message, so the completion
                ' raises ConnError with it.
                m_ErrorMessage = strXML
            End If

        End Sub

        ''' <summary>
        ''' Rebuilds Dives from each dive element. The date and start time are joined and parsed,
        ''' and the profile text is split into samples fed to a ProfileBuilder. The builder's two
        ''' series and the derived sample interval are then stored on the dive.
        ''' </summary>
        Private Sub ParseDives(ByVal strXML As String)
            Dim xmlDoc As New XmlDocument
            Dim xmlNode As XmlNode
            Dim xmlNodes As XmlNodeList
            Dim dive As New DilogsDive
            Dim strResult As String
            Dim profbuild As New Alrevo.Logbook.ProfileBuilder
            Dim strProf() As String
            Dim strProfPoint() As String
            Dim lngIntStart As Integer
            Dim intCounter As Integer
            Dim strHelp As String

            xmlDoc.XmlResolver = Nothing
            Try
                xmlDoc.LoadXml(strXML)
            Catch ex As Exception
                m_ErrorMessage = ex.Message
                Exit Sub
            End Try

            xmlNode = xmlDoc.SelectSingleNode("/result")
            Try
                strResult = xmlNode.Attributes.GetNamedItem("code").InnerText
            Catch ex As Exception
                strResult = "noresult"

            End Try

            If strResult = "error" Then
                m_ErrorMessage = xmlNode.SelectSingleNode("error").InnerText
                m_ErrorID = Converter.XML.GetXMLValue(xmlNode.Attributes.GetNamedItem("id"), Converter.XML.NodeType.TypeInteger)
            ElseIf strResult = "noresult" Then
                m_ErrorMessage = "No result tag found!"
            ElseIf strResult = "done" Then
                ' The list is cleared only on "done", so a failed request keeps the previous
                ' dives.
                Me.m_Dives.Clear()
                xmlNodes = xmlNode.SelectNodes("dive")
                For Each xmlNode In xmlNodes
                    dive = New DilogsDive
                    ' The id attribute is required. A dive without it throws out of DoWork, and
                    ' the failure is reported through ConnError via e.Error.
                    dive.ID = xmlNode.Attributes.GetNamedItem("id").InnerText
                    dive.LocID = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("localdiveid"), Converter.XML.NodeType.TypeInteger)
                    dive.Number = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("number"), Converter.XML.NodeType.TypeInteger)
                    ' The date value and the start time are joined with a space and parsed with
                    ' DateTime.TryParse in the current culture. If parsing fails, the dive gets
                    ' the current time.
                    strHelp = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("date"), Converter.XML.NodeType.TypeString)
                    strHelp = strHelp & " " & Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("time-start"), Converter.XML.NodeType.TypeString)
                    If Not DateTime.TryParse(strHelp, dive.DiveDateTime) Then
                        dive.DiveDateTime = Now
                    End If
                    dive.Unit = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("unit"), Converter.XML.NodeType.TypeString)
                    dive.Location = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("site/place/location"), Converter.XML.NodeType.TypeString)
                    dive.Site = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("site/name"), Converter.XML.NodeType.TypeString)
                    dive.MaxDepth = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("max-depth"), Converter.XML.NodeType.TypeDouble)
                    dive.Divetime = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("dive-time"), Converter.XML.NodeType.TypeInteger)
                    dive.Water = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("media-type"), Converter.XML.NodeType.TypeInteger)
                    dive.Entry = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("dive-access"), Converter.XML.NodeType.TypeInteger)
                    dive.Altitude = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("altitude"), Converter.XML.NodeType.TypeInteger)
                    dive.Visibility = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("visibility"), Converter.XML.NodeType.TypeInteger)
                    dive.Weather = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("weather"), Converter.XML.NodeType.TypeInteger)
                    dive.Current = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("current"), Converter.XML.NodeType.TypeInteger)
                    dive.Surface = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("surf"), Converter.XML.NodeType.TypeInteger)
                    dive.Airtemp = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("temperature-air"), Converter.XML.NodeType.TypeDouble)
                    dive.Watertemp = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("temperature-bottom"), Converter.XML.NodeType.TypeDouble)
                    dive.Tanksize = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("tank-size"), Converter.XML.NodeType.TypeInteger)
                    dive.PresS = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("tank-ini-pressure"), Converter.XML.NodeType.TypeInteger)
                    dive.PresE = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("tank-end-pressure"), Converter.XML.NodeType.TypeInteger)
                    dive.Weight = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("lead-weight"), Converter.XML.NodeType.TypeDouble)
                    dive.Comments = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("observations"), Converter.XML.NodeType.TypeString)
                    ' The profile text holds one sample per line, split on LF, with fields
                    ' separated by ";". Field 0 is the time stamp and field 1 goes to series 1.
                    strHelp = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("profile"), Converter.XML.NodeType.TypeString)
                    If strHelp.Length > 0 Then
                        strProf = strHelp.Split(Chr(10))
                        ' One builder is reused for all dives, so it is cleared before each
                        ' profile.
                        profbuild.Clear()
                        For intCounter = 0 To UBound(strProf)
                            strProfPoint = strProf(intCounter).Split(";"c)
                            ' A trailing line feed leaves an empty last line, which has no ";" and
                            ' adds nothing.
                            If UBound(strProfPoint) >= 1 Then
                                profbuild.Append1(Converter.Format.ToComma(strProfPoint(1)))
                            End If
                            ' Exactly three fields add one value to series 2. Five or more fields
                            ' add fields 2 and 3, a 0 and field 4 as an integer, which matches the
                            ' five-field lines UploadWorker_DoWork sends. Four fields add nothing
                            ' to series 2.
                            If UBound(strProfPoint) = 2 Then
                                profbuild.Append2(Converter.Format.ToComma(strProfPoint(2)))
                            ElseIf UBound(strProfPoint) >= 4 Then
                                profbuild.Append2(Converter.Format.ToComma(strProfPoint(2)), Converter.Format.ToComma(strProfPoint(3)), 0, CInt(Converter.Format.ToComma(strProfPoint(4))))
                            End If
                            ' The interval is the difference between the time fields of the first
                            ' two lines: "0;..." and "20;..." give 20. With a single line, it is
                            ' that line's time value.
                            If intCounter = 0 Then
                                lngIntStart = strProfPoint(0)
                            End If
                            If intCounter = 1 Then
                                lngIntStart = strProfPoint(0) - lngIntStart
                            End If

                        Next
                        dive.ProfileInt = lngIntStart
                        dive.Profile1 = profbuild(1)
                        dive.Profile2 = profbuild(2)
                    End If
                    ' Dives without a profile are still added, with their profile fields left at
                    ' defaults.
                    m_Dives.Add(dive)
                Next
            Else
                m_ErrorMessage = strXML
            End If

        End Sub

        ''' <summary>
        ''' Rebuilds Users from the user elements. Insert(0) makes the list order the reverse of the
        ''' XML order. Place data is optional and is flagged through GeoAvailable.
        ''' </summary>
        Private Sub ParseUsers(ByVal strXML As String)
            Dim xmlDoc As New XmlDocument
            Dim xmlNode As XmlNode
            Dim xmlNodes As XmlNodeList
            Dim user As DilogsUser
            Dim strResult As String

            xmlDoc.XmlResolver = Nothing
            Try
                xmlDoc.LoadXml(strXML)
            Catch ex As Exception
                m_ErrorMessage = ex.Message
                Exit Sub
            End Try

            xmlNode = xmlDoc.SelectSingleNode("/result")
            Try
                strResult = xmlNode.Attributes.GetNamedItem("code").InnerText
            Catch ex As Exception
                strResult = "noresult"

            End Try

            If strResult = "error" Then
                m_ErrorMessage = xmlNode.SelectSingleNode("error").InnerText
                m_ErrorID = Converter.XML.GetXMLValue(xmlNode.Attributes.GetNamedItem("id"), Converter.XML.NodeType.TypeInteger)
            ElseIf strResult = "noresult" Then
                m_ErrorMessage = "No result tag found!"
            ElseIf strResult = "done" Then
                Me.m_Users.Clear()
                xmlNodes = xmlNode.SelectNodes("user")
                For Each xmlNode In xmlNodes
                    user = New DilogsUser
                    user.ID = xmlNode.Attributes.GetNamedItem("id").InnerText
                    user.Username = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("username"), Converter.XML.NodeType.TypeString)
                    ' A user with id 17 and an empty username is shown as "User 17".
                    If user.Username = "" Then user.Username = "User " & user.ID.ToString
                    user.Language = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("language"), Converter.XML.NodeType.TypeString).ToString.ToUpper
                    ' GeoAvailable tells callers whether coordinates and geo names were present at
                    ' all.
                    If Not xmlNode.SelectSingleNode("place") Is Nothing Then
                        user.GeoAvailable = True
                        user.LocLat = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/lat"), Converter.XML.NodeType.TypeDouble)
                        user.LocLon = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/lng"), Converter.XML.NodeType.TypeDouble)
                        user.GeoName = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/geoname/name"), Converter.XML.NodeType.TypeString)
                        user.GeoCity = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/geoname/city"), Converter.XML.NodeType.TypeString)
                        user.GeoDivision = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/geoname/division"), Converter.XML.NodeType.TypeString)
                        user.GeoSubdivision = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/geoname/subdivision"), Converter.XML.NodeType.TypeString)
                        user.GeoCountrycode = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/geoname/countrycode"), Converter.XML.NodeType.TypeString).ToString.ToUpper
                    Else
                        user.GeoAvailable = False
                    End If
                    m_Users.Insert(0, user)
                Next
            Else
                m_ErrorMessage = strXML
            End If

        End Sub

        ''' <summary>
        ''' Rebuilds Events from the event elements in XML order. Missing child elements are left to
        ''' the defaults that Converter.XML.GetXMLValue returns.
        ''' </summary>
        Private Sub ParseEvents(ByVal strXML As String)
            Dim xmlDoc As New XmlDocument
            Dim xmlNode As XmlNode
            Dim xmlNodes As XmlNodeList
            Dim event1 As DilogsEvent
            Dim strResult As String

            xmlDoc.XmlResolver = Nothing
            Try
                xmlDoc.LoadXml(strXML)
            Catch ex As Exception
                m_ErrorMessage = ex.Message
                Exit Sub
            End Try

            xmlNode = xmlDoc.SelectSingleNode("/result")
            Try
                strResult = xmlNode.Attributes.GetNamedItem("code").InnerText
            Catch ex As Exception
                strResult = "noresult"

            End Try

            If strResult = "error" Then
                m_ErrorMessage = xmlNode.SelectSingleNode("error").InnerText
                m_ErrorID = Converter.XML.GetXMLValue(xmlNode.Attributes.GetNamedItem("id"), Converter.XML.NodeType.TypeInteger)
            ElseIf strResult = "noresult" Then
                m_ErrorMessage = "No result tag found!"
            ElseIf strResult = "done" Then
                Me.m_Events.Clear()
                xmlNodes = xmlNode.SelectNodes("event")
                For Each xmlNode In xmlNodes
                    event1 = New DilogsEvent
                    event1.ID = xmlNode.Attributes.GetNamedItem("id").InnerText
                    event1.Eventtitle = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("title"), Converter.XML.NodeType.TypeString)
                    event1.Eventtype = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("type"), Converter.XML.NodeType.TypeString)
                    ' Reading the owner's id attribute when there is no owner element would throw,
                    ' hence the check. Without an owner, OwnerID and Owner keep the DilogsEvent
                    ' defaults.
                    If Not IsNothing(xmlNode.SelectSingleNode("owner")) Then
                        event1.OwnerID = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("owner").Attributes.GetNamedItem("id"), Converter.XML.NodeType.TypeInteger)
                        event1.Owner = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("owner"), Converter.XML.NodeType.TypeString)
                    End If
                    event1.DateStart = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("date/start"), Converter.XML.NodeType.TypeDate)
                    event1.DateEnd = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("date/end"), Converter.XML.NodeType.TypeDate)
                    event1.DateDays = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("date/days"), Converter.XML.NodeType.TypeInteger)
                    event1.DateUpcoming = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("date/upcoming"), Converter.XML.NodeType.TypeInteger)
                    event1.Description = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("description"), Converter.XML.NodeType.TypeString)
                    event1.LocLat = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/lat"), Converter.XML.NodeType.TypeDouble)
                    event1.LocLon = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/lng"), Converter.XML.NodeType.TypeDouble)
                    event1.Location = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/location"), Converter.XML.NodeType.TypeString)
                    event1.URL = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("url"), Converter.XML.NodeType.TypeString)
                    event1.Tags = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("tags"), Converter.XML.NodeType.TypeString)
                    event1.Ranking = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("ranking"), Converter.XML.NodeType.TypeInteger)
                    m_Events.Add(event1)
                Next
            Else
                m_ErrorMessage = strXML
            End If

        End Sub

        ''' <summary>
        ''' Rebuilds Sites from the site elements. Names and place texts pass through fStr, and the
        ''' country code is only upper-cased. The distance element is read only when it is present.
        ''' </summary>
        Private Sub ParseSites(ByVal strXML As String)
            Dim xmlDoc As New XmlDocument
            Dim xmlNode As XmlNode
            Dim xmlNodes As XmlNodeList
            Dim site As DilogsSite
            Dim strResult As String
            xmlDoc.XmlResolver = Nothing
            Try
                xmlDoc.LoadXml(strXML)
            Catch ex As Exception
                m_ErrorMessage = ex.Message
                Exit Sub
            End Try

            xmlNode = xmlDoc.SelectSingleNode("/result")
            Try
                strResult = xmlNode.Attributes.GetNamedItem("code").InnerText
            Catch ex As Exception
                strResult = "noresult"
            End Try

            If strResult = "error" Then
                m_ErrorMessage = xmlNode.SelectSingleNode("error").InnerText
                m_ErrorID = Converter.XML.GetXMLValue(xmlNode.Attributes.GetNamedItem("id"), Converter.XML.NodeType.TypeInteger)
            ElseIf strResult = "noresult" Then
                m_ErrorMessage = "No result tag found!"
            ElseIf strResult = "done" Then
                Me.m_Sites.Clear()
                xmlNodes = xmlNode.SelectNodes("site")
                For Each xmlNode In xmlNodes
                    site = New DilogsSite
                    site.ID = xmlNode.Attributes.GetNamedItem("id").InnerText
                    ' The distance comes with a unit attribute. The element is checked first
                    ' because reading an attribute of a missing node would throw.
                    If Not IsNothing(xmlNode.SelectSingleNode("place/distance")) Then
                        site.DistanceUnit = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/distance").Attributes.GetNamedItem("unit"), Converter.XML.NodeType.TypeString)
                        site.Distance = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/distance"), Converter.XML.NodeType.TypeDouble)
                    End If
                    site.Site = fStr(Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("name"), Converter.XML.NodeType.TypeString))
                    If Not IsNothing(xmlNode.SelectSingleNode("owner")) Then
                        site.OwnerID = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("owner").Attributes.GetNamedItem("id"), Converter.XML.NodeType.TypeInteger)
                        site.Owner = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("owner"), Converter.XML.NodeType.TypeString)
                    End If
                    ' Without a place element, the location, coordinates and geo names keep the
                    ' DilogsSite defaults.
                    If Not xmlNode.SelectSingleNode("place") Is Nothing Then
                        site.Location = fStr(Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/location"), Converter.XML.NodeType.TypeString))
                        site.LocLat = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/lat"), Converter.XML.NodeType.TypeDouble)
                        site.LocLon = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/lng"), Converter.XML.NodeType.TypeDouble)
                        site.GeoName = fStr(Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/geoname/name"), Converter.XML.NodeType.TypeString))
                        site.GeoCity = fStr(Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/geoname/city"), Converter.XML.NodeType.TypeString))
                        site.GeoDivision = fStr(Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/geoname/division"), Converter.XML.NodeType.TypeString))
                        site.GeoSubdivision = fStr(Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/geoname/subdivision"), Converter.XML.NodeType.TypeString))
                        site.GeoCountrycode = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("place/geoname/countrycode"), Converter.XML.NodeType.TypeString).ToString.ToUpper
                    End If
                    m_Sites.Add(site)
                Next
            Else
                m_ErrorMessage = strXML
            End If
        End Sub

        ''' <summary>
        ''' Fills the Locale fields from the locale element. geo-marker is split on the comma the
        ''' same way as the profile's google-marker.
        ''' </summary>
        Private Sub ParseLocale(ByVal strXML As String)
            Dim xmlDoc As New XmlDocument
            Dim xmlNode As XmlNode
            Dim strResult As String
            Dim strValue As String
            Dim strGeoMarker() As String

            xmlDoc.XmlResolver = Nothing
            Try
                xmlDoc.LoadXml(strXML)
            Catch ex As Exception
                m_ErrorMessage = ex.Message
                Exit Sub
            End Try

            xmlNode = xmlDoc.SelectSingleNode("/result")
            Try
                strResult = xmlNode.Attributes.GetNamedItem("code").InnerText
            Catch ex As Exception
                strResult = "noresult"

            End Try

            If strResult = "error" Then
                m_ErrorMessage = xmlNode.SelectSingleNode("error").InnerText
                m_ErrorID = Converter.XML.GetXMLValue(xmlNode.Attributes.GetNamedItem("id"), Converter.XML.NodeType.TypeInteger)
            ElseIf strResult = "noresult" Then
                m_ErrorMessage = "No result tag found!"
            ElseIf strResult = "done" Then
                xmlNode = xmlNode.SelectSingleNode("locale")
                m_LocaleID = Converter.XML.GetXMLValue(xmlNode.Attributes.GetNamedItem("id"), Converter.XML.NodeType.TypeString)
                m_LocaleDecimal = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("decimal"), Converter.XML.NodeType.TypeString)
                m_LocaleUnits = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("measurement"), Converter.XML.NodeType.TypeString)
                m_LocaleDateFormat = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("dateformat"), Converter.XML.NodeType.TypeString)
                m_LocaleLocZoom = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("geo-zoom"), Converter.XML.NodeType.TypeInteger)
                strValue = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("geo-marker"), Converter.XML.NodeType.TypeString)
                strGeoMarker = strValue.Split(Chr(44))
                ' Fewer than two parts leave the previous locale coordinates in place.
                If UBound(strGeoMarker) > 0 Then
                    m_LocaleLocLat = Converter.Format.ToComma(strGeoMarker(0))
                    m_LocaleLocLon = Converter.Format.ToComma(strGeoMarker(1))
                End If
                m_LocaleCountryCode = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("countrycode"), Converter.XML.NodeType.TypeString)
                m_LocaleName = Converter.XML.GetXMLValue(xmlNode.SelectSingleNode("name"), Converter.XML.NodeType.TypeString)
            Else
                m_ErrorMessage = strXML
            End If

        End Sub

        ''' <summary>
        ''' Serves deleteDive and deleteUser. Success stores nothing; only the error outcomes
        ''' matter, since they set m_ErrorMessage and turn the completion into ConnError.
        ''' </summary>
        Private Sub ParseDeleteResult(ByVal strXML As String)
            Dim xmlDoc As New XmlDocument
            Dim xmlNode As XmlNode
            Dim strResult As String

            xmlDoc.XmlResolver = Nothing
            Try
                xmlDoc.LoadXml(strXML)
            Catch ex As Exception
                m_ErrorMessage = ex.Message
                Exit Sub
            End Try

            xmlNode = xmlDoc.SelectSingleNode("/result")
            Try
                strResult = xmlNode.Attributes.GetNamedItem("code").InnerText
            Catch ex As Exception
                strResult = "noresult"

            End Try

            If strResult = "error" Then
                m_ErrorMessage = xmlNode.SelectSingleNode("error").InnerText
                m_ErrorID = Converter.XML.GetXMLValue(xmlNode.Attributes.GetNamedItem("id"), Converter.XML.NodeType.TypeInteger)
            ElseIf strResult = "noresult" Then
                m_ErrorMessage = "No result tag found!"
            ElseIf strResult = "done" Then

            Else
                m_ErrorMessage = strXML
            End If

        End Sub

        ''' <summary>
        ''' postSite replies are only checked for errors; a "done" result stores nothing.
        ''' </summary>
        Private Sub ParsePostSiteResult(ByVal strXML As String)
            Dim xmlDoc As New XmlDocument
            Dim xmlNode As XmlNode
            Dim strResult As String

            xmlDoc.XmlResolver = Nothing
            Try
                xmlDoc.LoadXml(strXML)
            Catch ex As Exception
                m_ErrorMessage = ex.Message
                Exit Sub
            End Try

            xmlNode = xmlDoc.SelectSingleNode("/result")
            Try
                strResult = xmlNode.Attributes.GetNamedItem("code").InnerText
            Catch ex As Exception
                strResult = "noresult"

            End Try

            If strResult = "error" Then
                m_ErrorMessage = xmlNode.SelectSingleNode("error").InnerText
                m_ErrorID = Converter.XML.GetXMLValue(xmlNode.Attributes.GetNamedItem("id"), Converter.XML.NodeType.TypeInteger)
            ElseIf strResult = "noresult" Then
                m_ErrorMessage = "No result tag found!"
            ElseIf strResult = "done" Then

            Else
                m_ErrorMessage = strXML
            End If

        End Sub

        ''' <summary>
        ''' registerUser replies are only checked for errors; a "done" result stores nothing.
        ''' </summary>
        Private Sub ParseRegisterUserResult(ByVal strXML As String)
            Dim xmlDoc As New XmlDocument
            Dim xmlNode As XmlNode
            Dim strResult As String

            xmlDoc.XmlResolver = Nothing
            Try
                xmlDoc.LoadXml(strXML)
            Catch ex As Exception
                m_ErrorMessage = ex.Message
                Exit Sub
            End Try

            xmlNode = xmlDoc.SelectSingleNode("/result")
            Try
                strResult = xmlNode.Attributes.GetNamedItem("code").InnerText
            Catch ex As Exception
                strResult = "noresult"

            End Try

            If strResult = "error" Then
                m_ErrorMessage = xmlNode.SelectSingleNode("error").InnerText
                m_ErrorID = Converter.XML.GetXMLValue(xmlNode.Attributes.GetNamedItem("id"), Converter.XML.NodeType.TypeInteger)
            ElseIf strResult = "noresult" Then
                m_ErrorMessage = "No result tag found!"
            ElseIf strResult = "done" Then

            Else
                m_ErrorMessage = strXML
            End If

        End Sub

#End Region

        ''' <summary>
        ''' Handles every API call and runs on the worker threads. It first tries the cache for GET
        ''' requests. Otherwise it builds the URL from ConnStr, applies the proxy and Basic
        ''' authentication, writes the optional form body, reads the response as UTF-8 and stores
        ''' debug and cache copies. It returns "" on a non-OK status or a WebException, and callers
        ''' treat "" as failure.
        ''' </summary>
        Private Function Connect(ByVal strFunction As String, Optional ByVal strMethod As String = "GET", Optional ByVal strParam As String = "") As String
            Dim enc As System.Text.Encoding = System.Text.Encoding.UTF8
            Dim strAuth As String
            Dim byteAuth As Byte()
            Dim base64Auth As String
            Dim LastWriteTime As Date
            Dim xmlStr As String
            Dim readerStream As StreamReader
            Dim fInfo As System.IO.FileInfo
            Dim strConnectionString As String

            'Cache-Verzeichnis?
            If m_EnableCache And ReadFromCache And strMethod = "GET" Then
                ' The cache key is the command up to its first slash, so "getSitesNear/1/2" and
                ' "getSitesNear/abc" both map to getSitesNear.xml.
                strConnectionString = strFunction
                If strConnectionString.Contains("/") Then strConnectionString = strConnectionString.Substring(0, strConnectionString.IndexOf("/"))
                strConnectionString = m_CacheDirectory & "\" & strConnectionString & ".xml"
                If File.Exists(strConnectionString) Then
                    LastWriteTime = IO.File.GetLastWriteTime(strConnectionString)
                    If Now.Subtract(LastWriteTime) < m_CacheSpan Then
                        ' WriteXMLFile stores the file as UTF-8 with the byte order mark that
                        ' Encoding.UTF8 writes. Because detection is enabled, the reader picks
                        ' UTF-8 from that mark and falls back to the system default only without
                        ' one.
                        readerStream = New StreamReader(strConnectionString, System.Text.Encoding.Default, True)
                        fInfo = New IO.FileInfo(strConnectionString)
                        m_TransferedBytes = fInfo.Length
                        xmlStr = readerStream.ReadToEnd()
                        readerStream.Close()
                        m_ContentFromCache = True
                        m_CacheContentDate = LastWriteTime
                        Return xmlStr
                    End If
                End If
            End If
            ' Cleared before going to the network, so the flag always describes this call.
            m_ContentFromCache = False

            ' strFunction is inserted as it is; callers URL-encode their own path parts.
            strConnectionString = ConnStr.Replace("[language]", m_Language.ToLower)
            strConnectionString = strConnectionString.Replace("[APIVER]", m_ApiVersion)
            strConnectionString = strConnectionString.Replace("[KEY]", DevKey)
            strConnectionString = strConnectionString.Replace("[function]", strFunction)

            'Create WebRequest and WebResponse
            Dim webReq As HttpWebRequest = DirectCast(WebRequest.Create(strConnectionString), HttpWebRequest)
            ' "GET" for reads and bulk commands, "POST" for dive uploads and array arguments.
            webReq.Method = strMethod
            webReq.UserAgent = m_UserAgent

            'Proxy in Request definieren
            If Not m_ProxyHost.Length = 0 And Not m_ProxyPort = 0 Then
                ' A new proxy object is built for each request from the current host and port.
                Dim wProxy As WebProxy = New WebProxy(m_ProxyHost, m_ProxyPort)
                wProxy.BypassProxyOnLocal = True
                webReq.Proxy = wProxy
            End If

            'Login-Userdaten als Verbindungsinformationen mitgeben
            strAuth = String.Format("{0}:{1}", m_Username, Alrevo.Calculations.Encryption.CreatePasswordMD5(m_Password))
            ' The credential "user:<CreatePasswordMD5 result>" is encoded as ASCII and then Base64
            ' for a Basic header. ASCII encoding turns any non-ASCII character into "?".
            byteAuth = System.Text.Encoding.ASCII.GetBytes(strAuth)
            base64Auth = Convert.ToBase64String(byteAuth)
            webReq.Headers.Add("Authorization", "Basic " + base64Auth)

            ' A body is written only when parameters are given. ContentLength is the UTF-8 byte
            ' count, not the string length, because a multi-byte character would otherwise make
            ' the two differ.
            If strParam.Length > 0 Then
                Dim postData As Byte()
                Dim rStream As Stream
                rStream = Nothing

                postData = System.Text.Encoding.UTF8.GetBytes(strParam)
                webReq.ContentType = "application/x-www-form-urlencoded"
                webReq.ContentLength = postData.Length
                Try
                    rStream = webReq.GetRequestStream()
                    rStream.Write(postData, 0, postData.Length)
                Finally
                    ' Closes the request stream even when the write fails, and before GetResponse
                    ' is called.
                    If Not rStream Is Nothing Then rStream.Close()
                End Try
            End If

            Try
                ' Using disposes the response on every path, including the Returns inside the
                ' block.
                Using webResp As HttpWebResponse = DirectCast(webReq.GetResponse(), HttpWebResponse)
                m_StatusCode = webResp.StatusCode

                ' HttpWebRequest reports error statuses as a WebException, so this Else handles
                ' only other non-OK statuses and sets no message.
                If webResp.StatusCode = HttpStatusCode.OK Then

                    Dim stream As Stream
                    Dim reader As StreamReader

                    stream = webResp.GetResponseStream()
                    reader = New StreamReader(stream, enc)
                    xmlStr = reader.ReadToEnd()
                    ' Counts characters, not bytes.
                    m_TransferedBytes = xmlStr.Length
                    If m_WriteToXMLFile Then WriteXMLFile(xmlStr, m_XMLFile)

                    ' Every OK response is cached, POST replies included (for example
                    ' postDive.xml), under the same naming rule as the read path above.
                    If m_EnableCache Then
                        strConnectionString = strFunction
                        If strConnectionString.Contains("/") Then strConnectionString = strConnectionString.Substring(0, strConnectionString.IndexOf("/"))
                        If Not Directory.Exists(m_CacheDirectory) Then
                            Directory.CreateDirectory(m_CacheDirectory)
                        End If
                        WriteXMLFile(xmlStr, m_CacheDirectory & "\" & strConnectionString & ".xml")
                    End If

                    Return xmlStr
                Else
                    Return ""
                End If
                End Using

            Catch ex As WebException
                ' Closing the error response frees the connection, and id 1000 marks the network
                ' failure. The "" return lets the caller add "Empty XML Result" only when no
                ' message is set. Other exception types propagate to the worker's e.Error.
                If ex.Response IsNot Nothing Then ex.Response.Close()
                m_ErrorID = 1000
                m_WebExStatus = ex.Status
                m_ErrorMessage = ex.Message
                Return ""
            End Try

        End Function

        ''' <summary>
        ''' Returns the text unchanged unless AutoFormatText is set.
        ''' </summary>
        Private Function fStr(ByVal strValue As String) As String
            If m_AutoFormatText Then
                Return Converter.Format.FormatText(strValue)
            Else
                Return strValue
            End If
        End Function

        ''' <summary>
        ''' Skips empty content or an empty path. Otherwise it overwrites the file (append False)
        ''' and writes UTF-8.
        ''' </summary>
        Private Sub WriteXMLFile(ByVal strXML As String, ByVal strFile As String)
            If strXML.Length > 0 And strFile.Length > 0 Then
                Dim FileWriter As System.IO.StreamWriter
                FileWriter = New System.IO.StreamWriter(strFile, False, System.Text.Encoding.UTF8)
                FileWriter.Write(strXML)
                FileWriter.Close()
            End If
        End Sub

#Region "BackgroundWorker Code"

#If Not config = "linux" Then
        ''' <summary>
        ''' For each non-deleted row, it builds a form-encoded body, posts it as postDive through
        ''' Connect and reads the result code. The run stops on cancellation or on an empty
        ''' response. Progress is measured against the number of non-deleted rows.
        ''' </summary>
        Private Sub UploadWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles UploadWorker.DoWork
            'Variables
            Dim DivePostCmd As New StringBuilder
            Dim intCounter As Integer
            Dim intTableRows As Integer
            Dim strResult As String
            Dim strHelp As String = ""
            Dim xmlDoc As XmlDocument
            Dim dDivedate As Date
            Dim dDiveentrytime As Date
            Dim dDiveStart As Date
            Dim xmlNode As XmlNode
            Dim profbuild As New Alrevo.Logbook.ProfileBuilder
            Dim intProfil As Integer
            Dim intProfCounter As Integer
            Dim drRow As DataRow

            Dim strCity As String
            Dim strCountry As String

            'Convert Table-Values if imperial User
            If m_ProfileImperial = True Then
                ' The conversion replaces the table field before any row is read, so every value
                ' sent is in imperial units, matching the "im" unit code below.
                m_DiveTable = Alrevo.Calculations.Units.DataTableToImperial(m_DiveTable, CType(0, DataRowState))
            End If

            'Count successfull Posts 
            m_PostUpdate = 0
            ' Reset for each run, so PostUpdate and PostAdd describe this upload only.
            m_PostAdd = 0

            'Get Amount of Rows in m_DiveTable
            intTableRows = UBound(m_DiveTable.Select("", "", DataViewRowState.CurrentRows)) + 1

            'Upload Dives
            For intCounter = 0 To m_DiveTable.Rows.Count - 1
                ' Checked once per row, before the row's request is built.
                If UploadWorker.CancellationPending Then
                    e.Cancel = True
                    Exit Sub
                End If
                drRow = m_DiveTable.Rows(intCounter)

                ' Deleted rows remain in Rows until changes are accepted, and reading their items
                ' throws, so they are skipped and not uploaded.
                If Not drRow.RowState = DataRowState.Deleted Then

                    'Build Post Commands
                    DivePostCmd = New StringBuilder
                    ' The local ID is sent so the server reply can echo it back as localdiveid.
                    DivePostCmd.Append("localdiveid=" & HttpUtility.UrlEncode(drRow.Item("ID").ToString))

                    If m_ProfileImperial Then
                        DivePostCmd.Append("&unit=" & HttpUtility.UrlEncode("im"))
                    Else
                        DivePostCmd.Append("&unit=" & HttpUtility.UrlEncode("m"))
                    End If

                    ' The date part comes from Divedate and the time from Entrytime: an Entrytime
                    ' of 14:35:00 gives that day at 14:35:00. If Entrytime is not a date, the dive
                    ' starts at midnight.
                    dDivedate = CDate(drRow.Item("Divedate"))
                    If IsDate(drRow.Item("Entrytime")) Then
                        dDiveentrytime = CDate(drRow.Item("Entrytime"))
                        dDiveStart = New Date(dDivedate.Year, dDivedate.Month, dDivedate.Day, dDiveentrytime.Hour, dDiveentrytime.Minute, dDiveentrytime.Second)
                    Else
                        dDiveStart = New Date(dDivedate.Year, dDivedate.Month, dDivedate.Day)
                    End If
                    ' Sent as "yyyy-MM-dd HH:mm:ss", independent of the current culture.
                    DivePostCmd.Append("&datetime=" & HttpUtility.UrlEncode(dDiveStart.ToString("yyyy-MM-dd HH:mm:ss")))

                    ' Periods in the depth become commas, so "12.5" is sent as "12,5". The
                    ' coordinates below are formatted with periods instead.
                    DivePostCmd.Append("&max-depth=" & HttpUtility.UrlEncode(drRow.Item("Depth").ToString.Replace(".", ",")))
                    DivePostCmd.Append("&dive-time=" & HttpUtility.UrlEncode(drRow.Item("Divetime").ToString))

                    strCountry = Alrevo.Converter.Format.ToNormalString(drRow.Item("Country"))
                    strCity = Alrevo.Converter.Format.ToNormalString(drRow.Item("City"))
                    ' With country "A", city "B" and separator " - ", the result is "A - B". With
                    ' only a city it is "B", and with only a country it is "A".
                    If strCountry = "" Then
                        strCountry = strCity
                    ElseIf Not strCountry = "" And Not strCity = "" Then
                        strCountry = strCountry & m_LocSeperator & strCity
                    End If
                    DivePostCmd.Append("&location=" & HttpUtility.UrlEncode(strCountry))

                    DivePostCmd.Append("&site=" & HttpUtility.UrlEncode(Alrevo.Converter.Format.ToNormalString(drRow.Item("Place"))))
                    If Not Alrevo.Converter.Format.ToNormalString(drRow.Item("Lat")) = "" And Not Alrevo.Converter.Format.ToNormalString(drRow.Item("Lon")) = "" Then
                        ' Lat and Lon are converted by Geo.WG84ToDouble and CommaToPeriod, then
                        ' joined as "lat,lon". The two variables are reused here after the
                        ' location has already been appended.
                        strCountry = Alrevo.Converter.Format.CommaToPeriod(Alrevo.Converter.Geo.WG84ToDouble(CStr(drRow.Item("Lat"))))
                        strCity = Alrevo.Converter.Format.CommaToPeriod(Alrevo.Converter.Geo.WG84ToDouble(CStr(drRow.Item("Lon"))))
                        DivePostCmd.Append("&coordinates=" & HttpUtility.UrlEncode(strCountry & "," & strCity))
                    End If
                    ' Comments are stored as RTF and converted to plain text before sending.
                    DivePostCmd.Append("&observations=" & HttpUtility.UrlEncode(Alrevo.Converter.RTF.ToText(Alrevo.Converter.Format.ToNormalString(drRow.Item("Comments")))))

                    ' Water codes 1 and 2 pass through unchanged; any other value is sent as 0.
                    If Alrevo.Converter.Format.ToNumericInt(drRow.Item("Water")) = 1 Then
                        DivePostCmd.Append("&media-type=" & HttpUtility.UrlEncode("1"))
                    ElseIf Alrevo.Converter.Format.ToNumericInt(drRow.Item("Water")) = 2 Then
                        DivePostCmd.Append("&media-type=" & HttpUtility.UrlEncode("2"))
                    Else
                        DivePostCmd.Append("&media-type=" & HttpUtility.UrlEncode("0"))
                    End If

                    ' Entry codes are swapped: local 1 is sent as 2, local 2 as 1, and anything
                    ' else as 0.
                    If Alrevo.Converter.Format.ToNumericInt(drRow.Item("Entry")) = 1 Then
                        DivePostCmd.Append("&dive-access=" & HttpUtility.UrlEncode("2"))
                    ElseIf Alrevo.Converter.Format.ToNumericInt(drRow.Item("Entry")) = 2 Then
                        DivePostCmd.Append("&dive-access=" & HttpUtility.UrlEncode("1"))
                    Else
                        DivePostCmd.Append("&dive-access=" & HttpUtility.UrlEncode("0"))
                    End If

                    ' Each optional numeric field is appended only when its column is non-empty.
                    ' The value goes through ToNumericSng and then CStr, which uses the current
                    ' culture's decimal separator.
                    If Not Alrevo.Converter.Format.ToNormalString(drRow.Item("Airtemp")) = "" Then
                        DivePostCmd.Append("&temperature-air=" & HttpUtility.UrlEncode(CStr(Alrevo.Converter.Format.ToNumericSng(drRow.Item("Airtemp")))))
                    End If
                    If Not Alrevo.Converter.Format.ToNormalString(drRow.Item("Watertemp")) = "" Then
                        DivePostCmd.Append("&temperature-bottom=" & HttpUtility.UrlEncode(CStr(Alrevo.Converter.Format.ToNumericSng(drRow.Item("Watertemp")))))
                    End If
                    If Not Alrevo.Converter.Format.ToNormalString(drRow.Item("Tanksize")) = "" Then
                        DivePostCmd.Append("&tank-size=" & HttpUtility.UrlEncode(CStr(Alrevo.Converter.Format.ToNumericSng(drRow.Item("Tanksize")))))
                    End If
                    If Not Alrevo.Converter.Format.ToNormalString(drRow.Item("PresS")) = "" Then
                        DivePostCmd.Append("&tank-ini-pressure=" & HttpUtility.UrlEncode(CStr(Alrevo.Converter.Format.ToNumericSng(drRow.Item("PresS")))))
                    End If
                    If Not Alrevo.Converter.Format.ToNormalString(drRow.Item("PresE")) = "" Then
                        DivePostCmd.Append("&tank-end-pressure=" & HttpUtility.UrlEncode(CStr(Alrevo.Converter.Format.ToNumericSng(drRow.Item("PresE")))))
                    End If
                    If Not Alrevo.Converter.Format.ToNormalString(drRow.Item("Weight")) = "" Then
                        DivePostCmd.Append("&lead-weight=" & HttpUtility.UrlEncode(CStr(Alrevo.Converter.Format.ToNumericSng(drRow.Item("Weight")))))
                    End If

                    If Not Alrevo.Converter.Format.ToNormalString(drRow.Item("Profile")) = "" Then
                        ' The profile is rebuilt from the stored series and interval, then
                        ' resampled below.
                        profbuild.Interval = Alrevo.Converter.Format.ToNumericInt(drRow.Item("ProfileInt"))
                        profbuild(1) = Alrevo.Converter.Format.ToNormalString(drRow.Item("Profile"))
                        profbuild(2) = Alrevo.Converter.Format.ToNormalString(drRow.Item("Profile2"))
                        profbuild.CalcValues()
                        strHelp = ""
                        ' The stride is Ceiling(points / MaxProfPoints). 1000 points with
                        ' MaxProfPoints 250 give a stride of 4, so samples 1, 5, ..., 997 produce
                        ' 250 lines; 100 points give a stride of 1.
                        intProfil = CInt(Math.Ceiling(profbuild.ProfilePoints(1) / MaxProfPoints))
                        For intProfCounter = 1 To CInt(profbuild.ProfilePoints(1)) Step intProfil
                            ' Each line is "time;depth;GetTemperature;GetPress1;GetRBT" ending in
                            ' LF. Time is interval × sample index, so interval 10 at sample 5
                            ' gives 50. The depth is written with a period decimal.
                            strHelp = strHelp & profbuild.Interval * intProfCounter & ";"
                            strHelp = strHelp & profbuild.GetDepth(intProfCounter).ToString.Replace(",", ".") & ";"
                            strHelp = strHelp & profbuild.GetTemperature(intProfCounter) & ";"
                            strHelp = strHelp & profbuild.GetPress1(intProfCounter) & ";"
                            strHelp = strHelp & profbuild.GetRBT(intProfCounter) & Chr(10)
                        Next
                        DivePostCmd.Append("&profile=" & HttpUtility.UrlEncode(strHelp))
                    End If

                    'Connect to Server
                    strResult = Connect("postDive", "POST", DivePostCmd.ToString)
                    ' An empty response ends the whole upload: later rows are not sent, and
                    ' UploadComplete still fires.
                    If strResult.Length = 0 Then
                        Exit Sub
                    End If
                    xmlDoc = New XmlDocument
                    xmlDoc.XmlResolver = Nothing
                    xmlDoc.LoadXml(strResult)
                    xmlNode = xmlDoc.SelectSingleNode("/result")
                    ' Only "error", "update" and "add" are recognised. Anything else is kept as
                    ' the error message, and the loop continues with the next row.
                    strHelp = xmlNode.Attributes.GetNamedItem("code").InnerText
                    If strHelp = "error" Then
                        m_ErrorMessage = xmlNode.SelectSingleNode("error").InnerText
                        m_ErrorID = Converter.XML.GetXMLValue(xmlNode.Attributes.GetNamedItem("id"), Converter.XML.NodeType.TypeInteger)
                    ElseIf strHelp = "update" Then
                        m_PostResult = strHelp
                        xmlNode = xmlNode.SelectSingleNode("dive")
                        m_PostDiveID = xmlNode.Attributes.GetNamedItem("id").InnerText
                        m_PostLocalID = xmlNode.SelectSingleNode("localdiveid").InnerText
                        m_PostUpdate += 1
                    ElseIf strHelp = "add" Then
                        m_PostResult = strHelp
                        xmlNode = xmlNode.SelectSingleNode("dive")
                        m_PostDiveID = xmlNode.Attributes.GetNamedItem("id").InnerText
                        m_PostLocalID = xmlNode.SelectSingleNode("localdiveid").InnerText
                        m_PostAdd += 1
                    Else
                        m_ErrorMessage = strResult
                    End If

                    ' Error rows do not advance the progress. With 3 of 4 rows accepted after the
                    ' last one, it reports 75. The denominator counts only non-deleted rows.
                    UploadWorker.ReportProgress(CInt(((m_PostUpdate + m_PostAdd) / intTableRows) * 100), "postDive")

                End If

            Next
        End Sub

        ''' <summary>
        ''' Forwards upload progress with "postDive" as its command text.
        ''' </summary>
        Private Sub UploadWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles UploadWorker.ProgressChanged
            RaiseEvent BulkProgress(e.ProgressPercentage, e.UserState.ToString)
        End Sub

        Private Sub UploadWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles UploadWorker.RunWorkerCompleted
            ' Fires after a normal end, a cancellation, an early exit or an exception alike.
            RaiseEvent UploadComplete()
        End Sub

        ''' <summary>
        ''' Runs one request per worker start. The reply is dispatched by bare command name to a
        ''' parser that fills fields or lists, and that name is passed on through e.Result.
        ''' </summary>
        Private Sub DownloadWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles DownloadWorker.DoWork
            Dim strResult As String = ""
            Dim strCommand As String
            Dim strParameter As String
            Dim strMethod As String
            m_ErrorMessage = ""
            ' Defaults to "" so that a run ending early still has a result for the completed
            ' handler.
            e.Result = ""

            ' A string argument is sent as GET. A string array is sent as POST, with element 0 as
            ' the command and element 1 as the form body.
            If TypeOf (e.Argument) Is String() Then
                strCommand = e.Argument(0)
                strParameter = e.Argument(1)
                strMethod = "POST"
            Else
                strCommand = e.Argument.ToString
                strParameter = ""
                strMethod = "GET"
            End If

            'Letze "get" Anfrage für den Refresh speichern
            If strCommand.StartsWith("get") And Not strCommand = "getUserProfile" Then
                ' Arguments are kept so that Refresh repeats exactly the same query.
                LastCommand = strCommand
            End If

            strResult = Connect(strCommand, strMethod, strParameter)
            If strResult.Length = 0 Then
                ' The WebException message from Connect is kept; otherwise a generic text marks
                ' the failure.
                If m_ErrorMessage = "" Then m_ErrorMessage = "Empty XML Result"
                Exit Sub
            End If

            ' "deleteDive/123" becomes "deleteDive" for dispatch and for e.Result.
            If strCommand.Contains("/") Then strCommand = strCommand.Substring(0, strCommand.IndexOf("/"))

            ' Several commands share a parser and list: getEvents and getMyEvents fill Events,
            ' getUsers and getBuddies fill Users, getSitesNear and getMySites fill Sites.
            Select Case strCommand
                Case "getUserProfile"
                    ParseUserProfile(strResult)
                Case "getDives"
                    ParseDives(strResult)
                Case "deleteDive"
                    ParseDeleteResult(strResult)
                Case "getUsers"
                    ParseUsers(strResult)
                Case "getEvents"
                    ParseEvents(strResult)
                Case "getMyEvents"
                    ParseEvents(strResult)
                Case "getBuddies"
                    ParseUsers(strResult)
                Case "getSitesNear"
                    ParseSites(strResult)
                Case "getMySites"
                    ParseSites(strResult)
                Case "postSite"
                    ParsePostSiteResult(strResult)
                Case "getLocale"
                    ParseLocale(strResult)
                Case "registerUser"
                    ParseRegisterUserResult(strResult)
                Case "deleteUser"
                    ParseDeleteResult(strResult)
            End Select

            e.Result = strCommand
        End Sub

        Private Sub DownloadWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles DownloadWorker.RunWorkerCompleted
            ' An exception from DoWork, such as a parser reaching a missing element, takes
            ' precedence over m_ErrorMessage. Only a run with neither raises DownloadComplete.
            If e.Error IsNot Nothing Then
                RaiseEvent ConnError(e.Error.Message)
            ElseIf m_ErrorMessage <> "" Then
                RaiseEvent ConnError(m_ErrorMessage)
            Else
                RaiseEvent DownloadComplete(e.Result.ToString)
            End If
        End Sub

        ''' <summary>
        ''' Handles avatar downloads started by getAvatar.
        ''' </summary>
        Private Sub DownloadClient_DownloadDataCompleted(ByVal sender As System.Object, ByVal e As System.Net.DownloadDataCompletedEventArgs) Handles DownloadClient.DownloadDataCompleted
            Try
                ' A cancelled transfer produces no event at all.
                If e.Cancelled Then Exit Sub
                If e.Error IsNot Nothing Then
                    RaiseEvent ConnError(e.Error.Message)
                    Exit Sub
                End If
                ' Only the "getProfileAvatar" tag is cached. The file name uses the current
                ' profile ID, matching the name getAvatar reads.
                If m_EnableCache And e.UserState.ToString = "getProfileAvatar" Then
                    If Not Directory.Exists(m_CacheDirectory) Then
                        Directory.CreateDirectory(m_CacheDirectory)
                    End If
                    Dim fs As New FileStream(m_CacheDirectory & "\Avatar" & m_ProfileUserID.ToString & ".jpg", FileMode.Create, FileAccess.Write)
                    Dim bw As New BinaryWriter(fs)

                    bw.Write(e.Result)

                    bw.Close()
                    fs.Close()
                End If
                ' Also raised after the cache write. Any exception in this handler, including one
                ' thrown by a listener, is swallowed.
                RaiseEvent FileDataDownloaded(e.Result, e.UserState.ToString)
            Catch ex As Exception
            End Try

        End Sub

        Private Sub DownloadClient_DownloadFileCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles DownloadClient.DownloadFileCompleted
            Try
                ' Raised even when the download failed or was cancelled; the event carries only
                ' the path, not the outcome.
                RaiseEvent FileDownloaded(CStr(e.UserState))
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Sends each command as a GET in order. A failed command does not stop the loop, so
        ''' m_ErrorMessage ends up holding the message of the last failure.
        ''' </summary>
        Private Sub BulkWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BulkWorker.DoWork
            Dim strResult As String = ""
            Dim strCommands As String()
            Dim intCounter As Integer
            Dim xmlDoc As XmlDocument
            Dim xmlNode As XmlNode
            Dim strHelp As String

            m_ErrorMessage = ""
            e.Result = ""
            ' The argument must be a string array of complete command paths, as built by postSite
            ' and deleteDive.
            strCommands = e.Argument

            m_BulkProcessed = 0
            m_BulkCount = UBound(strCommands) + 1

            For intCounter = 0 To UBound(strCommands)
                If BulkWorker.CancellationPending Then
                    e.Cancel = True
                    Exit Sub
                End If
                ' Every bulk command goes out as a GET, including postSite and deleteDive.
                strResult = Connect(strCommands(intCounter), "GET", "")
                If strResult.Length = 0 Then
                    If m_ErrorMessage = "" Then m_ErrorMessage = "Empty XML Result"
                Else

                    xmlDoc = New XmlDocument
                    xmlDoc.XmlResolver = Nothing
                    xmlDoc.LoadXml(strResult)
                    xmlNode = xmlDoc.SelectSingleNode("/result")
                    strHelp = xmlNode.Attributes.GetNamedItem("code").InnerText
                    If strHelp = "error" Then
                        m_ErrorMessage = xmlNode.SelectSingleNode("error").InnerText
                        m_ErrorID = Converter.XML.GetXMLValue(xmlNode.Attributes.GetNamedItem("id"), Converter.XML.NodeType.TypeInteger)
                    ElseIf strHelp = "done" Then
                        ' Only "done" counts as processed; error and unknown codes set
                        ' m_ErrorMessage instead.
                        m_BulkProcessed += 1
                    Else
                        m_ErrorMessage = strResult
                    End If

                End If

                ' Progress follows position, not success: the 3rd of 8 commands gives 37.5, which
                ' CInt rounds to the even 38. The user state is the full command.
                BulkWorker.ReportProgress(CInt(((intCounter + 1) / (UBound(strCommands) + 1)) * 100), strCommands(intCounter))

            Next
        End Sub

        Private Sub BulkWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BulkWorker.ProgressChanged
            ' Forwards the command string so listeners can see which command was just sent.
            RaiseEvent BulkProgress(e.ProgressPercentage, e.UserState.ToString)
        End Sub

        Private Sub BulkWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BulkWorker.RunWorkerCompleted
            ' Bulk completion shares UploadComplete with uploads. Compare BulkProcessed with
            ' BulkCount to learn how many commands succeeded.
            RaiseEvent UploadComplete()
        End Sub
#End If

#End Region

    End Class

#End Region

End Namespace
