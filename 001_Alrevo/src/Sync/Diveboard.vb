' Synchronizes the local dive logbook with the Diveboard web service. Callers start one of four
' jobs: list download, dive download, dive upload or spot search. Each public starter stores a
' command string and launches a single BackgroundWorker, whose DoWork handler reads that command
' to pick the request and parse its result. RunWorkerCompleted reads the same command to choose
' which completion event to raise. Nested classes mirror the JSON shapes that Newtonsoft.Json
' reads and writes. Conversion goes both ways: Logbook, Tank and Place rows become upload JSON,
' and downloaded dives become new Logbook rows. Authentication is a token obtained once by email
' login and reused until it is cleared.
Imports System.ComponentModel
Imports System.IO
Imports Newtonsoft.Json
Imports System.Net
Imports System.Text
Imports System.Collections.Specialized
Imports Alrevo.Logbook
Imports Alrevo.Tools
Imports Alrevo.Converter

Namespace Alrevo.Sync
    Public Class Diveboard
        Inherits WebAPI
        ''' <summary>
        ''' Shape of the login_email response that LoginEmail deserializes; only success, error,
        ''' token, expiration and id are read.
        ''' </summary>
        Private Class JDBLogin
            Public Structure JDBLoginUnit
                Public distance As String
                Public weight As String
                Public temperature As String
                Public pressure As String
            End Structure

            Public success As Boolean
            Public [error] As String
            Public error_tag As String
            Public token As String
            Public expiration As Date
            Public vanity_url_defined As Boolean
            Public units As JDBLoginUnit
            Public id As String
        End Class

        ''' <summary>
        ''' Shape of the user/me response with the user_with_dives flavour; ParseProfile reads
        ''' full_permalink and picture_small, and ParseDiveList reads dives_abstract.
        ''' </summary>
        Private Class JDBUser
            Public Structure JDBUserData
                Public flavour As String
                Public id As Integer
                Public shaken_id As String
                Public vanity_url As String
                Public picture As String
                Public picture_small As String
                Public picture_large As String
                Public full_permalink As String
                Public total_nb_dives As Integer
                Public public_nb_dives As Integer
                Public public_dive_ids() As Integer
                Public location As String
                Public nickname As String
                Public dives_abstract() As JDBUserDives
            End Structure
            Public Structure JDBUserDives
                Public id As Integer
                Public time_in As String
            End Structure

            Public success As Boolean
            ''' <summary>
            ''' Here error is an array, unlike the single string in JDBLogin and
            ''' JDBSearchSpotResult, so the worker stores the array itself in e.Result.
            ''' </summary>
            Public [error]() As String
            Public error_tag As String
            Public result As JDBUserData
            Public user_authentified As Boolean
        End Class

        ''' <summary>
        ''' Response of the V2/dive download; each element of result becomes one new Logbook row in
        ''' ParseDives.
        ''' </summary>
        Private Class JDBDives
            Public success As Boolean
            Public [error]() As String
            Public error_tag As String
            Public result() As JDBDive
            Public user_authentified As Boolean
        End Class

#Region "Dive-Class-Definition"
        ''' <summary>
        ''' Serves both directions: GetDiveJSON fills it for upload and ParseDives reads it after
        ''' download. Upload uses NullValueHandling.Ignore, so nullable fields, arrays and the spot
        ''' left as Nothing are left out of the JSON.
        ''' </summary>
        Private Class JDBDive
            Public Structure JDBDiveBuddy
                Public name As String
                Public nickname As String
            End Structure
            Public Structure JDBDiveProfile
                Public seconds As Integer
                Public depth As Double?
                Public current_water_temperature As Double?
                Public main_cylinder_pressure As Double?
                Public heart_beats As Double?
                Public deco_violation As Boolean
                Public deco_start As Boolean
                Public ascent_violation As Boolean
            End Structure
            Public Structure JDBDiveShop
                Public name As String
                Public lat As Double?
                Public lng As Double?
                Public address As String
                Public email As String
                Public web As String
                Public phone As String
                Public logo_url As String
            End Structure
            Public Structure JDBDiveTank
                Public material As String
                Public gas As String
                Public volume As Double?
                Public multitank As Integer?
                Public o2 As Integer?
                Public n2 As Integer?
                Public he As Integer?
                Public time_start As Integer?
                Public p_start As Double?
                Public p_end As Double?
            End Structure
            Public flavour As String
            Public shaken_id As String
            Public time_in As String
            Public duration As Double
            Public maxdepth As Double
            Public user_id As String
            Public temp_surface As Double?
            Public temp_bottom As Double?
            Public privacy As Integer?
            Public weights As Double?
            Public altitude As Double?
            Public divetype() As String
            Public favorite As Boolean?
            Public visibility As String
            Public trip_name As String
            Public water As String
            Public fullpermalink As String
            Public permalink As String
            Public complete As Boolean
            Public thumbnail_image_url As String
            Public thumbnail_profile_url As String
            Public guide As String
            Public notes As String
            Public public_notes As String
            Public current As String
            Public number As Integer?
            Public tanks() As JDBDiveTank
            Public [date] As String
            Public time As String
            Public spot As JDBSpot
            Public buddies() As JDBDiveBuddy
            Public raw_profile() As JDBDiveProfile

        End Class
#End Region
        ''' <summary>
        ''' Minimal reply to an upload; only success and error are checked.
        ''' </summary>
        Private Class JDBDiveResult
            Public success As Boolean
            Public [error]() As Object
        End Class

        ''' <summary>
        ''' A dive site as sent inside a dive and as returned by spot search; location and region
        ''' are nested structures holding just a name.
        ''' </summary>
        Private Class JDBSpot
            Public Structure JDBLocation
                Public name As String
            End Structure
            Public Structure JDBRegion
                Public name As String
            End Structure
            Public name As String
            Public lat As Double
            Public lng As Double
            Public zoom As Double
            Public location As JDBLocation
            Public region As JDBRegion
            Public country_name As String
        End Class

        ''' <summary>
        ''' Spot search reply; each data entry carries a display name and a JDBSpot whose
        ''' coordinates ParseSearchResult converts.
        ''' </summary>
        Private Class JDBSearchSpotResult
            Public Structure JDBData
                Public name As String
                Public id As Integer
                Public data As JDBSpot
            End Structure
            Public success As Boolean
            Public [error] As String
            Public data() As JDBData
        End Class

        ''' <summary>
        ''' Raised from RunWorkerCompleted only when a SearchSpot job finishes without an error
        ''' result; PlaceList then holds the hits.
        ''' </summary>
        Public Event SearchComplete()

        'Worker And Variables for synchronizing
        Private Command As String
        Private WithEvents BWorker As New System.ComponentModel.BackgroundWorker
        Private WithEvents ProfileWorker As New System.ComponentModel.BackgroundWorker
        ''' <summary>
        ''' Set by a successful email login and written into each uploaded dive as user_id; it stays
        ''' Nothing when a stored token is reused without a fresh login.
        ''' </summary>
        Private UserID As String
        Private m_UserToken As String
        Private m_UserTokenExp As Date
        ''' <summary>
        ''' Maps each Diveboard dive id from the last list download to its parsed dive date;
        ''' ParseDiveList rebuilds it on every list download.
        ''' </summary>
        Private m_IndexList As New Dictionary(Of Long, Date)
        ''' <summary>
        ''' Filled by ParseSearchResult and cleared at the start of every search, so it holds only
        ''' the latest search's hits.
        ''' </summary>
        Private m_PlaceList As New List(Of Place)
        ''' <summary>
        ''' When True, each raw request or response body is also written to a text file under
        ''' AppDataPath, overwriting the previous one.
        ''' </summary>
        Private m_SaveJSON As Boolean


        Public Property UserToken As String
            Get
                Return m_UserToken
            End Get
            Set(value As String)
                m_UserToken = value
            End Set
        End Property
        Public Property UserTokenExp As Date
            Get
                Return m_UserTokenExp
            End Get
            Set(value As Date)
                m_UserTokenExp = value
            End Set
        End Property
        Public Property IndexList As Dictionary(Of Long, Date)
            Get
                Return m_IndexList
            End Get
            Set(value As Dictionary(Of Long, Date))
                m_IndexList = value
            End Set
        End Property
        Public ReadOnly Property PlaceList As List(Of Place)
            Get
                Return m_PlaceList
            End Get
        End Property
        Public Property SaveJSON As Boolean
            Get
                Return m_SaveJSON
            End Get
            Set(value As Boolean)
                m_SaveJSON = value
            End Set
        End Property

        Public Sub New()
            m_APIUrl = "https://www.diveboard.com/api/"
            m_APIKey = "YOUR_DIVEBOARD_API_KEY"
            m_Website = "https://www.diveboard.com"
            m_RegisterUrl = "https://www.diveboard.com/login/register"
            ' The profile URL and picture path are the values ParseProfile stored after the last
            ' successful picture download, so the account appears before any new request.
            m_ProfileUrl = Settings.GetString("Sync", "DiveboardUserUrl", "https://www.diveboard.com")
            m_WebsiteName = "Diveboard"
            m_UserToken = ""
            m_ErrorLog = AppDataPath & "DiveboardError.txt"
            m_SaveJSON = False
            BWorker.WorkerReportsProgress = True
            BWorker.WorkerSupportsCancellation = True
            Dim ProfilePicPath As String = Settings.GetString("Sync", "DiveboardUserPic", "")
            ' The stored path is cleared when the picture download fails, and a path that no
            ' longer exists is skipped, so no stale image loads.
            If IO.File.Exists(ProfilePicPath) Then
                Dim fs As New IO.FileStream(ProfilePicPath, IO.FileMode.Open, IO.FileAccess.Read)
                ' The thumbnail is generated while the stream is still open, and the stream is
                ' closed afterwards.
                m_ProfileImage = Graphic.GenerateThumbnail(System.Drawing.Image.FromStream(fs), m_ProfileImageSize, True)
                fs.Close()
            End If
        End Sub

#Region "Public functions"
        Public Sub DownloadDiveList()
            ' Returning early while busy keeps Command from being overwritten under a running job.
            If BWorker.IsBusy Then Exit Sub
            Command = "DownloadList"
            WebClientSettings()
            If Not BWorker.IsBusy Then BWorker.RunWorkerAsync()
        End Sub
        ''' <summary>
        ''' An empty id list or a busy worker silently does nothing; the list travels to DoWork as
        ''' e.Argument.
        ''' </summary>
        Public Sub DownloadDives(ByVal IDs As List(Of Integer))
            If IDs.Count <> 0 AndAlso Not BWorker.IsBusy Then
                Command = "DownloadDives"
                WebClientSettings()
                If Not BWorker.IsBusy Then BWorker.RunWorkerAsync(IDs)
            End If
        End Sub

        ''' <summary>
        ''' Each id is a local Logbook ID; DoWork turns each one into JSON through GetDiveJSON and
        ''' posts it separately.
        ''' </summary>
        Public Sub UploadDives(ByVal IDs As List(Of Integer))
            If IDs.Count <> 0 AndAlso Not BWorker.IsBusy Then
                Command = "UploadDives"
                WebClientSettings()
                If Not BWorker.IsBusy Then BWorker.RunWorkerAsync(IDs)
            End If
        End Sub

        ''' <summary>
        ''' The name is URI-escaped and handed to DoWork as a finished query fragment, for example
        ''' "q=Blue%20Hole", which is appended to the search/spot URL.
        ''' </summary>
        Public Sub SearchPlace(ByVal PlaceName As String)
            If PlaceName = "" OrElse BWorker.IsBusy Then Exit Sub
            Command = "SearchSpot"
            m_PlaceList.Clear()
            WebClientSettings()
            If Not BWorker.IsBusy Then BWorker.RunWorkerAsync("q=" & Uri.EscapeDataString(PlaceName))
        End Sub
        ''' <summary>
        ''' The exact pair 0,0 is treated as no position and ignored; otherwise the query becomes
        ''' "lat=..&amp;lng=.." with both values passed through CommaToPeriod.
        ''' </summary>
        Public Sub SearchPlace(ByVal Lat As Double, ByVal Lon As Double)
            If (Lat = 0 AndAlso Lon = 0) OrElse BWorker.IsBusy Then Exit Sub
            Command = "SearchSpot"
            m_PlaceList.Clear()
            WebClientSettings()
            If Not BWorker.IsBusy Then BWorker.RunWorkerAsync(String.Format("lat={0}&lng={1}", CommaToPeriod(Lat), CommaToPeriod(Lon)))
        End Sub

#Region "Debug"
        ''' <summary>
        ''' Feeds a saved list response, such as one written while SaveJSON is on, through the same
        ''' parsing and completion events as a live download, without any network call.
        ''' </summary>
        Public Sub DebugImportList(ByVal DiveboardList As String)
            If IO.File.Exists(DiveboardList) Then
                Dim Filecontent As String = IO.File.ReadAllText(DiveboardList)
                Dim User As JDBUser = JsonConvert.DeserializeObject(Of JDBUser)(Filecontent)
                ParseProfile(User)
                ParseDiveList(User)
                EventProfileComplete()
                ' Command is passed as it currently stands, which is whatever the last started job
                ' set.
                EventDiveListComplete(Command)
            End If
        End Sub

        ''' <summary>
        ''' Replays a saved dive download response, so its dives are inserted into the Logbook
        ''' exactly as a live download would insert them.
        ''' </summary>
        Public Sub DebugImportDives(ByVal DiveboardDownload As String)
            If IO.File.Exists(DiveboardDownload) Then
                Dim Filecontent As String = IO.File.ReadAllText(DiveboardDownload)
                Dim Dives As JDBDives = JsonConvert.DeserializeObject(Of JDBDives)(Filecontent)
                ParseDives(Dives)
                EventTransferComplete()
            End If
        End Sub
#End Region

#End Region

#Region "Private functions"
        ''' <summary>
        ''' Builds the form fields posted with every request. Spot search needs only the apikey;
        ''' every other job needs auth_token plus apikey, and logs in by email first when no token
        ''' is held. When the login fails an empty collection is returned, and DoWork then sends
        ''' nothing; LoginEmail has already reported the error.
        ''' </summary>
        Private Function GetCredentials() As NameValueCollection
            Dim col As New NameValueCollection
            WebC.Headers.Add("user-agent", m_UserAgent)
            ' Search does not touch the token, so it works without a logged-in account.
            If Command = "SearchSpot" Then
                col.Add("apikey", m_APIKey)
            Else
                If m_UserToken = "" Then
                    col.Add("email", m_Username)
                    col.Add("password", m_Password)
                    col.Add("apikey", m_APIKey)
                    ' On success LoginEmail has stored the new token in m_UserToken, so the
                    ' credential fields are replaced by that token.
                    If LoginEmail(col) Then
                        col.Clear()
                        col.Add("auth_token", m_UserToken)
                        col.Add("apikey", m_APIKey)
                    Else
                        col.Clear()
                    End If
                Else
                    col.Add("auth_token", m_UserToken)
                    col.Add("apikey", m_APIKey)
                End If
            End If
            Return col
        End Function

        ''' <summary>
        ''' Turns one Logbook record into the JSON body posted to V2/dive. It reads the Logbook row,
        ''' its Tank rows and its Place row, and includes the profile when one is stored. Returns an
        ''' empty string when the ID does not match exactly one Logbook row.
        ''' </summary>
        Private Function GetDiveJSON(ByVal ID As Integer) As String
            Dim row As DataRow
            'row for additional Tanks
            Dim arow As DataRow
            Dim DoubleTime As Date
            Dim pb As New ProfileBuilder
            Dim bdGrp As BuddyGroup
            Dim i As Integer
            Const qry As String = "SELECT * FROM Logbook WHERE ID = "
            Dim Filecontent As String = ""

            'Create DiveboardDiveObject
            Dim DBDive As New JDBDive
            Dim DBProfile As New JDBDive.JDBDiveProfile
            Dim DBBuddy As New JDBDive.JDBDiveBuddy
            Dim DBTank As JDBDive.JDBDiveTank
            Dim DBSpot As New JDBSpot

            '1. Load DiveData
            LogDB.LoadData(qry & ID.ToString, "Logbook")
            ' row is kept from this first query. Each later LoadData call is followed by reads of
            ' LogDB.DBTable for that query's result, while dive fields keep coming from row.
            If LogDB.DBTable.Rows.Count <> 1 Then Return "" Else row = LogDB.DBTable.Rows(0)
            ' privacy is always sent as 1 for uploaded dives.
            DBDive.user_id = UserID
            DBDive.privacy = 1

            ' Date and time come from separate columns and are combined once; time_in, date and
            ' time are all formatted from the same value.
            DoubleTime = CombineDateTime(row("Divedate"), row("Entrytime"))

            'Diveboard set time as UTC not as localtime, missing timezone
            DBDive.time_in = DoubleTime.ToString("yyyy-MM-ddTHH:mm:ssZ", System.Globalization.CultureInfo.InvariantCulture)
            ' date and time are sent in the current culture's calendar, whereas time_in uses the
            ' invariant culture.
            DBDive.date = DoubleTime.ToString("yyyy-MM-dd")
            DBDive.time = DoubleTime.ToString("HH:mm")
            DBDive.duration = ToNumericDbl(row("Divetime"))
            DBDive.maxdepth = ToNumericDbl(row("Depth"))
            DBDive.guide = ToNormalString(row("Divemaster"))
            DBDive.notes = RTF.ToText(ToNormalString(row("Comments")))
            DBDive.number = ToNothingOrInteger(row("Number"))
            DBDive.temp_bottom = ToNothingOrDouble(row("Watertemp"))
            DBDive.temp_surface = ToNothingOrDouble(row("Airtemp"))
            DBDive.weights = ToNothingOrDouble(row("Weight"))
            ' TripName is looked up by the row's TripID; -1 is passed to SQLScalar along with the
            ' query.
            DBDive.trip_name = ToNormalString(LogDB.SQLScalar("SELECT First(TripName) FROM Trip WHERE ID=" & ToNumericInt(row("TripID")), -1))

            ' Water and visibility values outside the listed enum members leave the field Nothing,
            ' so it is omitted from the JSON.
            Select Case ToNumericInt(row("Water"))
                Case eWaterType.Salt : DBDive.water = "salt"
                Case eWaterType.Fresh : DBDive.water = "fresh"
            End Select

            Select Case ToNumericInt(row("Visibility"))
                Case eVisibility.Good : DBDive.visibility = "good"
                Case eVisibility.Average : DBDive.visibility = "average"
                Case eVisibility.Bad : DBDive.visibility = "bad"
            End Select


            ' The current is stored as localized text, so it is compared with the texts lngDLL
            ' loads for each strength; text that matches none of them leaves current unset.
            Select Case ToNormalString(row("UWCurrent"))
                Case lngDLL.LoadText(18180) : DBDive.current = "none"
                Case lngDLL.LoadText(18181) : DBDive.current = "light"
                Case lngDLL.LoadText(18182) : DBDive.current = "medium"
                Case lngDLL.LoadText(18183) : DBDive.current = "strong"
            End Select

            ' Buddy names are split by BuddyGroup and sent as name only; the download side reads
            ' nickname instead.
            If ToNormalString(row("Buddy")) <> "" Then

                bdGrp = New BuddyGroup(ToNormalString(row("Buddy")))
                ReDim DBDive.buddies(bdGrp.Buddies.Count - 1)

                For i = 0 To bdGrp.Buddies.Count - 1
                    DBBuddy.name = bdGrp.Buddies.Item(i).ToString
                    ' DBBuddy is a structure, so each array slot receives a copy, and reusing the
                    ' same variable on the next pass does not alter earlier entries.
                    DBDive.buddies(i) = DBBuddy
                Next
            End If

            '2. Load Tanks
            LogDB.LoadData("SELECT * FROM Tank WHERE LogID=" & row("ID").ToString & " ORDER BY SortOrd", "Tanks")

            'First tank embedded into Logbook Table
            ReDim DBDive.tanks(LogDB.DBTable.Rows.Count)
            ' The array has one slot more than the Tank rows because the first tank lives in the
            ' Logbook row itself; for example, two Tank rows give tanks(0) to tanks(2).
            DBTank = New JDBDive.JDBDiveTank
            DBTank.volume = ToNumericDbl(row("Tanksize"))
            DBTank.multitank = ToBooleanInt(row("DblTank"), 2, 1)
            DBTank.gas = "custom"
            DBTank.o2 = ToNumericDbl(row("O2"))
            DBTank.he = ToNumericDbl(row("He"))
            ' Nitrogen is whatever remains of 100 percent; with O2 32 and He 0 this gives 68.
            DBTank.n2 = 100 - DBTank.o2 - DBTank.he
            DBTank.p_start = ToNumericDbl(row("PresS"))
            DBTank.p_end = ToNumericDbl(row("PresE"))
            ' Tanktype 1 is sent as aluminium and 2 as steel, mirroring ToTank; any other value
            ' leaves material Nothing and omits it.
            Select Case ToNumericInt(row("Tanktype"))
                Case 1 : DBTank.material = "aluminium"
                Case 2 : DBTank.material = "steel"
            End Select
            DBDive.tanks(0) = DBTank

            ' Extra tanks follow the SortOrd order of the Tank query and fill slots from index 1.
            For i = 0 To LogDB.DBTable.Rows.Count - 1
                arow = LogDB.DBTable.Rows(i)
                DBTank = New JDBDive.JDBDiveTank
                DBTank.volume = ToNumericDbl(arow("Tanksize"))
                DBTank.multitank = ToBooleanInt(arow("DblTank"), 2, 1)
                DBTank.gas = "custom"
                DBTank.o2 = ToNumericDbl(arow("O2"))
                DBTank.he = ToNumericDbl(arow("He"))
                DBTank.n2 = 100 - DBTank.o2 - DBTank.he
                DBTank.p_start = ToNumericDbl(arow("PresS"))
                DBTank.p_end = ToNumericDbl(arow("PresE"))
                Select Case ToNumericInt(arow("Tanktype"))
                    Case 1 : DBTank.material = "aluminium"
                    Case 2 : DBTank.material = "steel"
                End Select
                DBDive.tanks(i + 1) = DBTank
            Next

            '3. Load Spot
            LogDB.LoadData("SELECT * FROM Place WHERE ID=" & ToNumericInt(row("PlaceID")), "Place")
            ' A linked Place record supplies name and converted coordinates with a fixed zoom of
            ' 10. Country and city still come from the Logbook row, and the city also fills
            ' region.
            If LogDB.DBTable.Rows.Count = 1 Then
                arow = LogDB.DBTable.Rows(0)
                DBSpot.name = ToNormalString(arow("Place"))
                DBSpot.lat = Geo.WG84ToDouble(ToNormalString(arow("Lat")))
                DBSpot.lng = Geo.WG84ToDouble(ToNormalString(arow("Lon")))
                DBSpot.zoom = 10
                DBSpot.country_name = ToNormalString(row("Country"))
                ' location and region are structure fields of a class instance, so their name can
                ' be set in place.
                DBSpot.location.name = ToNormalString(row("City"))
                DBSpot.region.name = ToNormalString(row("City"))
            ElseIf ToNormalString(row("Place")) <> "" Then
                ' Without a linked Place record, only the free-text place name, country and city
                ' are sent, with no coordinates.
                DBSpot.name = ToNormalString(row("Place"))
                DBSpot.country_name = ToNormalString(row("Country"))
                DBSpot.location.name = ToNormalString(row("City"))
            Else
                ' With neither a Place record nor a place name, spot stays Nothing and the
                ' serializer drops it.
                DBSpot = Nothing
            End If
            DBDive.spot = DBSpot

            '4. Load Profile
            If ToNormalString(row("Profile")) <> "" Then

                ' The three stored profile strings and the interval are loaded into the builder
                ' before CalcProfilePoints, so the point count and per-point getters read the
                ' stored data.
                pb.Interval = ToNumericInt(row("ProfileInt"))
                pb(1) = ToNormalString(row("Profile"))
                pb(2) = ToNormalString(row("Profile2"))
                pb(3) = ToNormalString(row("Profile3"))
                pb.CalcProfilePoints()

                ' The array holds ProfilePoints(1) entries; a count of 0 gives an empty array and
                ' the loop below does not run.
                ReDim DBDive.raw_profile(CInt(pb.ProfilePoints(1) - 1))
                For i = 0 To CInt(pb.ProfilePoints(1) - 1)
                    ' Each point's time is its index times the interval; for a 20 second interval,
                    ' point 3 is at 60 seconds.
                    DBProfile.seconds = i * pb.Interval
                    ' Depth and temperature are rounded to one decimal place and pressure to whole
                    ' units.
                    DBProfile.depth = Math.Round(pb.GetDepth(i, True), 1)
                    DBProfile.current_water_temperature = Math.Round(pb.GetTemperature(i, True), 1)
                    DBProfile.main_cylinder_pressure = Math.Round(pb.GetPress1(i, True))
                    DBProfile.heart_beats = pb.GetHeartrate(i)
                    DBProfile.ascent_violation = pb.IsWarning(i, ProfileBuilder.eWarningType.Ascent)
                    DBProfile.deco_start = pb.IsWarning(i, ProfileBuilder.eWarningType.Deco)
                    DBProfile.deco_violation = pb.IsWarning(i, ProfileBuilder.eWarningType.DecoIgnored)
                    DBDive.raw_profile(i) = DBProfile
                Next
            End If


            'Finished, Serialize DBDive and create Filestream
            Dim s As JsonSerializerSettings = New JsonSerializerSettings
            ' Ignoring nulls keeps unset nullable numbers, arrays and the spot out of the posted
            ' JSON instead of sending them as null.
            s.NullValueHandling = NullValueHandling.Ignore
            Filecontent = JsonConvert.SerializeObject(DBDive, Formatting.None, s)

            Return Filecontent

        End Function

        ''' <summary>
        ''' Posts the email, password and apikey in col to login_email. On success it keeps the
        ''' token, its expiration and the user id for later requests. On a refused login or any
        ''' exception it clears the token so the next job logs in again, reports the message and
        ''' returns False.
        ''' </summary>
        Private Function LoginEmail(ByVal col As NameValueCollection) As Boolean
            Dim UserAccount As JDBLogin
            Dim strArr As Byte()
            Dim RawResult As String
            Try
                strArr = WebC.UploadValues(New Uri(m_APIUrl & "login_email"), "POST", col)
                RawResult = Encoding.UTF8.GetString(strArr)
                UserAccount = JsonConvert.DeserializeObject(Of JDBLogin)(RawResult)
                If UserAccount.success = True Then
                    m_UserToken = UserAccount.token
                    m_UserTokenExp = UserAccount.expiration
                    UserID = UserAccount.id
                    Return True
                Else
                    m_UserToken = ""
                    EventErrorOccurred(UserAccount.error)
                    Return False
                End If
            Catch ex As Exception
                m_UserToken = ""
                EventErrorOccurred(ex.Message)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Uses the user/me result to refresh the profile URL and the account picture. It builds
        ''' its own WebClient with the same proxy settings as the shared one. The picture is saved
        ''' as Diveboard.png and its path is recorded, so the constructor can show it on the next
        ''' start.
        ''' </summary>
        Private Sub ParseProfile(ByVal User As JDBUser)
            Dim Profile As JDBUser.JDBUserData = User.result
            Dim wc As New System.Net.WebClient
            ' A proxy setting other than Disabled or Manual leaves the WebClient's default proxy
            ' in place.
            Select Case m_ProxySetting
                Case eProxySetting.Disabled
                    wc.Proxy = Nothing
                Case eProxySetting.Manual
                    wc.Proxy = New WebProxy(m_ProxyHost, m_ProxyPort)
                    If m_ProxyUsername <> "" AndAlso m_ProxyPassword <> "" Then wc.Proxy.Credentials = New NetworkCredential(m_ProxyUsername, m_ProxyPassword)
            End Select

            ' The profile URL is updated even when there is no picture to download.
            m_ProfileUrl = Profile.full_permalink
            wc.Headers.Add("user-agent", m_UserAgent)
            ' Only the small picture is fetched; an empty value skips the download and leaves the
            ' saved settings as they were.
            If ToNormalString(Profile.picture_small) <> "" Then
                Try
                    Dim strArr As Byte()
                    strArr = wc.DownloadData(Profile.picture_small)
                    Dim ms As New MemoryStream(strArr)
                    m_ProfileImage = Graphic.GenerateThumbnail(System.Drawing.Image.FromStream(ms), m_ProfileImageSize, True)
                    ' The downloaded bytes are written unchanged, whatever image format the
                    ' service returns.
                    Dim ProfilePath As String = AppDataPath & "Diveboard.png"
                    Dim fs As New FileStream(ProfilePath, FileMode.Create, FileAccess.Write)
                    Dim bw As New BinaryWriter(fs)
                    bw.Write(strArr)
                    bw.Close()
                    fs.Close()
                    Settings.SaveString("Sync", "DiveboardUserUrl", Profile.full_permalink)
                    Settings.SaveString("Sync", "DiveboardUserPic", ProfilePath)
                Catch ex As Exception
                    ' Any failure while fetching, decoding or saving the picture blanks both
                    ' settings, so the constructor will not try to load a partial file.
                    Settings.SaveString("Sync", "DiveboardUserUrl", "")
                    Settings.SaveString("Sync", "DiveboardUserPic", "")
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the dive list and the id-to-date index from the user's dive abstracts. The
        ''' array is walked from its last element to its first and numbered upward from 1; with
        ''' three abstracts, the last one becomes dive 1 and the first becomes dive 3.
        ''' </summary>
        Private Sub ParseDiveList(ByVal User As JDBUser)
            Dim i As Integer = 1
            Dim d As JDBUser.JDBUserDives
            Dim dive As Dive
            m_DiveList.Clear()
            m_IndexList.Clear()
            For index As Integer = User.result.dives_abstract.Length - 1 To 0 Step -1
                d = User.result.dives_abstract(index)
                dive = New Dive
                dive.ID = d.id
                'Diveboard set Timezone as informationless UTC. So I have to remove that, because wrong informatione
                If Not Date.TryParse(d.time_in.Replace(" UTC", ""), dive.Divedate) Then dive.Divedate = Date.Now
                dive.Number = i
                m_DiveList.Add(dive)
                ' Dictionary.Add throws on a repeated key, so two abstracts with the same id would
                ' abort the parse.
                m_IndexList.Add(dive.ID, dive.Divedate)
                i += 1
            Next
        End Sub

        ''' <summary>
        ''' Inserts every downloaded dive as a new Logbook row, with its first tank embedded and any
        ''' extra tanks in the Tank table. Numbers continue after the last local dive and IDs start
        ''' at the next free Logbook ID. All rows are written in one UpdateData call at the end.
        ''' </summary>
        Private Sub ParseDives(ByVal Dives As JDBDives)
            With Dives
                Dim row As DataRow
                Dim divenum As Integer
                Dim count As Integer
                Dim buddies As String
                Dim pb As New ProfileBuilder
                Dim tempDate As DateTime
                Dim tnk As Tank

                'Start with incremented number and incremented ID
                divenum = Info.LastDive + 1
                ' count is both the new row's ID and the LogID given to extra tanks, so it must
                ' advance once per dive.
                count = CInt(LogDB.GetNextID("Logbook"))

                'Load Empty table and create new rows
                LogDB.LoadData("SELECT * FROM Logbook WHERE ID=-1", "Logbook")

                ' The ID=-1 query returns no rows, so DBTable has the Logbook columns with nothing
                ' in it, ready for NewRow.
                For Each d As JDBDive In Dives.result

                    row = LogDB.DBTable.NewRow()

                    row("ID") = count
                    row("Number") = divenum
                    ' Each imported dive gets a fresh UUID and a UTC update stamp.
                    row("UUID") = Guid.NewGuid
                    row("Updated") = Date.UtcNow
                    ' The trailing Z is stripped so the time is taken as the clock time it shows
                    ' rather than converted from UTC; for example, 2014-05-01T10:30:00Z becomes
                    ' 10:30 on that date.
                    If Date.TryParse(d.time_in.Replace("Z", ""), tempDate) Then
                        row("Divedate") = tempDate.Date.ToShortDateString
                        row("Entrytime") = tempDate.ToShortTimeString
                    Else
                        ' When time_in does not parse, the separate date and time strings are used
                        ' instead.
                        Date.TryParse(d.date, row("Divedate"))
                        row("Entrytime") = ToDBNullOrTime(d.time)
                    End If
                    row("Divetime") = d.duration
                    row("Depth") = d.maxdepth
                    row("Divemaster") = d.guide
                    row("Comments") = d.notes
                    row("Watertemp") = ToDBNullOrDouble(d.temp_bottom)
                    row("Airtemp") = ToDBNullOrDouble(d.temp_surface)
                    row("Weight") = ToDBNullOrDouble(d.weights)
                    ' Unknown or missing water types are stored as Unknown, whereas unmatched
                    ' visibility and current values leave the column unset.
                    Select Case d.water
                        Case "salt" : row("Water") = eWaterType.Salt
                        Case "fresh" : row("Water") = eWaterType.Fresh
                        Case Else : row("Water") = eWaterType.Unknown
                    End Select
                    Select Case d.visibility
                        ' Diveboard's excellent has no local level of its own, so it is stored as
                        ' Good; likewise extreme current is stored as the strongest level below.
                        Case "good", "excellent" : row("Visibility") = eVisibility.Good
                        Case "average" : row("Visibility") = eVisibility.Average
                        Case "bad" : row("Visibility") = eVisibility.Bad
                    End Select
                    Select Case d.current
                        Case "none" : row("UWCurrent") = lngDLL.LoadText(18180)
                        Case "light" : row("UWCurrent") = lngDLL.LoadText(18181)
                        Case "medium" : row("UWCurrent") = lngDLL.LoadText(18182)
                        Case "strong", "extreme" : row("UWCurrent") = lngDLL.LoadText(18183)
                    End Select


                    ' Buddies are joined from their nicknames; with Ann and Bob the string is
                    ' built as "Ann, Bob, " and trimmed to "Ann, Bob". No buddies give an empty
                    ' string.
                    buddies = ""
                    If d.buddies IsNot Nothing Then
                        For Each b As JDBDive.JDBDiveBuddy In d.buddies
                            buddies &= b.nickname & ", "
                        Next
                    End If
                    ' TrimEnd removes every trailing comma and space character, including any that
                    ' end the last nickname itself.
                    row("Buddy") = buddies.TrimEnd(", ".ToCharArray)

                    ' Without a spot, Country, City and Place are left unset.
                    If d.spot IsNot Nothing Then
                        row("Country") = d.spot.country_name
                        row("City") = d.spot.location.name
                        row("Place") = d.spot.name
                    End If


                    If d.tanks IsNot Nothing Then
                        'Fill in embedded tank
                        For i As Integer = 0 To d.tanks.Length - 1
                            ' Every tank is converted first, so the embedded first tank and the
                            ' extra tanks get the same gas and material mapping.
                            tnk = ToTank(d.tanks(i))

                            If i = 0 Then
                                row("Tanksize") = ToDBNullOrDouble(tnk.Tanksize)
                                row("DblTank") = tnk.DblTank
                                row("PresS") = ToDBNullOrDouble(tnk.PresS)
                                row("PresE") = ToDBNullOrDouble(tnk.PresE)
                                row("Tanktype") = ToDBNullOrInteger(tnk.Tanktype)
                                row("O2") = ToDBNullOrDouble(tnk.O2)
                                row("He") = ToDBNullOrDouble(tnk.He)
                            Else
                                ' Extra tanks go to the Tank table under the new row's ID; the
                                ' embedded tank in the Logbook row counts as the first.
                                Import.ImportBase.AddTankToTable(count, tnk)
                            End If
                        Next
                    End If


                    ' The builder is cleared for each dive because one instance is reused across
                    ' the loop.
                    If d.raw_profile IsNot Nothing Then
                        pb.Clear()
                        Dim time As Integer
                        ' The interval is the seconds value of the first sample, or of the second
                        ' when the first is at 0. For samples at 0, 20 and 40 this gives 20; for a
                        ' single sample at 0 it stays 0.
                        If d.raw_profile.Length > 0 Then time = d.raw_profile(0).seconds
                        If d.raw_profile.Length > 1 AndAlso time = 0 Then time = d.raw_profile(1).seconds
                        pb.Interval = time

                        For Each p As JDBDive.JDBDiveProfile In d.raw_profile
                            pb.Append1(CSng(ToNumericDbl(p.depth)), p.deco_start, False, p.ascent_violation, p.deco_violation, False)
                            ' The second channel gets temperature and cylinder pressure only when
                            ' a point has at least one of them; a missing one is written as 0.
                            If p.current_water_temperature IsNot Nothing OrElse p.main_cylinder_pressure IsNot Nothing Then pb.Append2(CSng(ToNumericDbl(p.current_water_temperature)), CSng(ToNumericDbl(p.main_cylinder_pressure)), 0, 0)
                            ' The third channel is appended only for points that carry a heart
                            ' rate.
                            If p.heart_beats IsNot Nothing Then pb.Append3(0, 0, CInt(ToNumericDbl(p.heart_beats.Value)), 0)
                        Next

                        ' The interval and the three profile strings are read back from the
                        ' builder after all points are appended.
                        row("ProfileInt") = pb.Interval
                        row("Profile") = pb(1)
                        row("Profile2") = pb(2)
                        row("Profile3") = pb(3)
                    End If


                    ' Both counters advance before the row is added, so the next dive gets the
                    ' next ID and number.
                    count += 1
                    divenum += 1

                    LogDB.DBTable.Rows.Add(row)

                Next
                ' Nothing reaches the database until this call; an exception before it leaves all
                ' of this download's rows unsaved.
                LogDB.UpdateData(LogDB.DBTable)
            End With
        End Sub

        ''' <summary>
        ''' Converts each search hit into a Place named after the hit, with decimal coordinates
        ''' turned into WG84 text for latitude and longitude.
        ''' </summary>
        Private Sub ParseSearchResult(ByVal Result As JDBSearchSpotResult)
            Dim Place As Place
            m_PlaceList.Clear()
            For Each data In Result.data
                Place = New Place(data.name)
                Place.Lat = Geo.DoubleToWG84(data.data.lat, Geo.eCoordinateType.Latitude)
                Place.Lon = Geo.DoubleToWG84(data.data.lng, Geo.eCoordinateType.Longitude)
                m_PlaceList.Add(Place)

            Next
        End Sub

        ''' <summary>
        ''' Runs the job named by Command on the worker thread. Any failure is returned as a
        ''' non-empty e.Result string or array, and the raw response or exception is written to the
        ''' error log. Because WriteAllText replaces the file, the log holds only the last failure.
        ''' An empty credential collection skips the whole job.
        ''' </summary>
        Private Sub BWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
            Dim strArr As Byte()
            Dim RawResult As String = ""
            Dim col As NameValueCollection = GetCredentials()

            If col.Count > 0 Then
                Select Case Command

                    ' The list request also delivers profile data, so ParseProfile and
                    ' ParseDiveList both run on a single response.
                    Case "DownloadList"
                        Dim User As JDBUser
                        BWorker.ReportProgress(0, "Download Dive List")
                        Try
                            ' RawResult is kept outside the Try so the catch block can log
                            ' whatever was received before the failure.
                            strArr = WebC.UploadValues(New Uri(m_APIUrl & "V2/user/me?flavour=user_with_dives"), "POST", col)
                            RawResult = Encoding.UTF8.GetString(strArr)
                            If m_SaveJSON Then IO.File.WriteAllText(AppDataPath & "DiveboardList.txt", RawResult)
                            User = JsonConvert.DeserializeObject(Of JDBUser)(RawResult)
                            If User.success Then
                                ParseProfile(User)
                                ParseDiveList(User)
                            Else
                                e.Result = User.error
                                IO.File.WriteAllText(m_ErrorLog, Command & ": " & RawResult)
                            End If
                        Catch ex As Exception
                            e.Result = ex.Message
                            IO.File.WriteAllText(m_ErrorLog, Command & ": " & ex.Message & vbNewLine & RawResult)
                        End Try

                    ' The requested ids are sent as a JSON array in the arg form field, with
                    ' private, public and profile data requested through the flavour query.
                    Case "DownloadDives"
                        Dim IDs As List(Of Integer)
                        Dim Dives As JDBDives

                        BWorker.ReportProgress(0, lngDLL.LoadText(12039))
                        Try
                            IDs = DirectCast(e.Argument, List(Of Integer))
                            ' For ids 5 and 7 this builds "[{"id": 5},{"id": 7}," and the trim
                            ' below leaves "[{"id": 5},{"id": 7}]".
                            RawResult = "["
                            For i As Integer = 0 To IDs.Count - 1
                                RawResult &= "{""id"": " & IDs(i) & "},"
                            Next
                            RawResult = RawResult.TrimEnd(","c) & "]"
                            col.Add("arg", RawResult)
                            strArr = WebC.UploadValues(New Uri(m_APIUrl & "V2/dive?flavour=private,public,dive_profile"), "POST", col)
                            RawResult = Encoding.UTF8.GetString(strArr)
                            If m_SaveJSON Then IO.File.WriteAllText(AppDataPath & "DiveboardDownload.txt", RawResult)
                            Dives = JsonConvert.DeserializeObject(Of JDBDives)(RawResult)
                            If Dives.success Then
                                ParseDives(Dives)
                            Else
                                e.Result = Dives.error
                                IO.File.WriteAllText(m_ErrorLog, Command & ": " & RawResult)
                            End If
                        Catch ex As Exception
                            e.Result = ex.Message
                            IO.File.WriteAllText(m_ErrorLog, Command & ": " & ex.Message & vbNewLine & RawResult)
                        End Try
                        BWorker.ReportProgress(100, lngDLL.LoadText(20094))

                    ' Dives are posted one at a time. A refusal from the server records the error
                    ' and moves on to the next dive, while an exception stops the loop and leaves
                    ' later dives unsent.
                    Case "UploadDives"
                        BWorker.ReportProgress(0, lngDLL.LoadText(12037))
                        Dim IDs As List(Of Integer) = DirectCast(e.Argument, List(Of Integer))
                        Dim i As Integer = 0
                        Dim Result As JDBDiveResult
                        ' The arg field is created once and its value replaced for each dive, so
                        ' the credential fields stay in place.
                        col.Add("arg", "")
                        For Each s In IDs
                            Try
                                RawResult = GetDiveJSON(s)
                                If m_SaveJSON Then IO.File.WriteAllText(AppDataPath & "DiveboardUpload.txt", RawResult)
                                ' RawResult holds the outgoing JSON here and is then reused for
                                ' the reply, so a logged failure shows the reply when one was
                                ' received.
                                col("arg") = RawResult

                                strArr = WebC.UploadValues(New Uri(m_APIUrl & "V2/dive"), "POST", col)
                                RawResult = Encoding.UTF8.GetString(strArr)
                                Result = JsonConvert.DeserializeObject(Of JDBDiveResult)(RawResult)
                                If Not Result.success Then
                                    e.Result = Result.error
                                    IO.File.WriteAllText(m_ErrorLog, Command & ": " & RawResult)
                                End If
                            Catch ex As Exception
                                e.Result = ex.Message
                                IO.File.WriteAllText(m_ErrorLog, Command & ": " & ex.Message & vbNewLine & RawResult)
                                Exit For
                            End Try
                            i += 1
                            ' Progress is the share of ids handled so far, counting refused ones;
                            ' after 3 of 4 dives it is CInt(0.75 * 100) = 75.
                            BWorker.ReportProgress(CInt(i / IDs.Count * 100), lngDLL.LoadText(12037))
                        Next
                        BWorker.ReportProgress(100, lngDLL.LoadText(12038))

                    ' Search sends only the apikey and puts the query fragment prepared by
                    ' SearchPlace into the URL.
                    Case "SearchSpot"
                        Dim Result As JDBSearchSpotResult
                        BWorker.ReportProgress(0, "Download Dive List")
                        Try
                            strArr = WebC.UploadValues(New Uri(m_APIUrl & "search/spot?" & e.Argument.ToString), "POST", col)
                            RawResult = Encoding.UTF8.GetString(strArr)
                            Result = JsonConvert.DeserializeObject(Of JDBSearchSpotResult)(RawResult)
                            If Result.success Then
                                ParseSearchResult(Result)
                            Else
                                e.Result = Result.error
                                IO.File.WriteAllText(m_ErrorLog, Command & ": " & RawResult)
                            End If
                        Catch ex As Exception
                            e.Result = ex.Message
                            IO.File.WriteAllText(m_ErrorLog, Command & ": " & ex.Message & vbNewLine & RawResult)
                        End Try
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Forwards worker progress to the base events. The flag is True only for the two download
        ''' status texts; spot search reports the same "Download Dive List" text, so it gets True as
        ''' well.
        ''' </summary>
        Private Sub BWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
            If e.UserState.ToString = "Download Dive List" OrElse e.UserState.ToString = lngDLL.LoadText(12039) Then
                EventProgressChanged(e.ProgressPercentage, e.UserState.ToString, True)
            Else
                EventProgressChanged(e.ProgressPercentage, e.UserState.ToString, False)
            End If
        End Sub

        ''' <summary>
        ''' Raised on the calling thread once DoWork returns. An empty result means success, and the
        ''' completion events are chosen by the same Command that DoWork used; any other result is
        ''' reported as an error message.
        ''' </summary>
        Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
            If ToNormalString(e.Result) = "" Then
                Select Case Command
                    Case "DownloadList"
                        EventProfileComplete()
                        EventDiveListComplete(Command)
                    Case "SearchSpot"
                        RaiseEvent SearchComplete()
                    Case Else
                        ' Both DownloadDives and UploadDives end here on success.
                        EventTransferComplete()
                End Select
            Else
                EventErrorOccurred(e.Result.ToString)
            End If
        End Sub

        Protected Overrides Sub AsyncComplete(ByVal Result As String)
        End Sub

        ''' <summary>
        ''' Maps a downloaded tank to a local Tank. Material reverses the aluminium 1 and steel 2
        ''' mapping used on upload. Named gases set only O2; custom gas copies O2 and He; any other
        ''' gas name leaves both unset.
        ''' </summary>
        Private Function ToTank(ByVal t As JDBDive.JDBDiveTank) As Tank
            Dim tnk As New Tank
            tnk.Tanksize = t.volume
            ' The double-tank flag is set only when multitank has a value, and it is derived by
            ' comparing that value's text with "2".
            If t.multitank.HasValue Then tnk.DblTank = ToBoolean(CStr(t.multitank.Value), "2")
            tnk.PresS = t.p_start
            tnk.PresE = t.p_end
            Select Case t.material
                Case "aluminium" : tnk.Tanktype = 1
                Case "steel" : tnk.Tanktype = 2
            End Select
            Select Case t.gas
                Case "air" : tnk.O2 = 21
                Case "EANx32" : tnk.O2 = 32
                Case "EANx36" : tnk.O2 = 36
                Case "EANx40" : tnk.O2 = 40
                Case "custom"
                    tnk.O2 = ToNumericSng(t.o2)
                    tnk.He = ToNumericSng(t.he)
            End Select
            Return tnk
        End Function
#End Region

    End Class
End Namespace
