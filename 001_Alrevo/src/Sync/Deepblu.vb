' Downloads the user's dive logs from a web service and adds the ones not yet in the local
' logbook. DownloadDives records the newest logged dive and starts a BackgroundWorker, whose
' DoWork logs in, fetches pages of posts and hands each page to ParseDives. ParseDives turns the
' posts into Logbook.Dive objects and keeps them in a list sorted by date. Paging stops at the
' first page that is empty or adds no dive, and ImportDives then numbers the collected dives and
' writes them to the Logbook table. Progress and the final result reach the base class through its
' events, and the nested private classes mirror the JSON that Newtonsoft.Json reads and writes.
Imports System.ComponentModel
Imports System.Net

Namespace Alrevo.Sync
Public Class Deepblu
    Inherits WebAPI
    ''' <summary>
    ''' Selects the branch run by BWorker_DoWork, so it must be set before RunWorkerAsync is called.
    ''' </summary>
    Private Command As String
    Private APILogin As String
    Private APIDives As String
    Private APIDraft As String
    Private APIProfile As String
    ''' <summary>
    ''' Fills the {0} slot of APIDives. Login sets it from the account or from the username, and
    ''' clears it when login fails.
    ''' </summary>
    Private UserID As String

    Private DeepbluUser As DeepbluLogin
    ''' <summary>
    ''' Page size sent as {1} in APIDives, and also the amount Skip grows by after each page that
    ''' adds dives.
    ''' </summary>
    Private Limit As Integer = 10
    ''' <summary>
    ''' Paging offset sent as {2}. DoWork sets it to -1 to leave the download loop.
    ''' </summary>
    Private Skip As Integer
    ''' <summary>
    ''' Cutoff used by ParseDives when OnlyNewDives is on. Dives starting in the same minute as this
    ''' value or earlier are dropped.
    ''' </summary>
    Private LastDiveDate As DateTime
    ''' <summary>
    ''' Keyed by start time, so ImportDives gets the dives in ascending date order, and a second
    ''' post with the same start time is ignored.
    ''' </summary>
    Private DiveSortList As New SortedList(Of DateTime, Logbook.Dive)
    Private WithEvents BWorker As New BackgroundWorker
    ''' <summary>
    ''' When set, each downloaded page is written to DeepbluDownload.txt, overwriting the previous
    ''' page, so only the last page remains.
    ''' </summary>
    Public Property SaveJSON As Boolean = True
    Public Property OnlyNewDives As Boolean = True

    Sub New()
        m_APIUrl = "https://prodcdn.tritondive.co/apis/"
        APILogin = m_APIUrl + "user/v0/login"
        ' Format string with three slots: user id, page size and offset, filled in BWorker_DoWork.
        APIDives = m_APIUrl + "discover/v0/post/{0}/obtaVan?limit={1}&skip={2}"
        APIDraft = m_APIUrl + "obtavan/v0/getRawLogs?hide=0&type=1"
        APIProfile = m_APIUrl + "user/v0/profile/"
        m_Website = "https://www.deepblu.com"
        m_RegisterUrl = "https://www.deepblu.com"
        ' The profile link is restored from settings. Login overwrites and saves it once a user id
        ' is known.
        m_ProfileUrl = Settings.GetString("Sync", "DeepbluUserUrl", "https://www.deepblu.com")
        m_WebsiteName = "Deepblu"
        m_ErrorLog = Common.AppDataPath & "DeepbluError.txt"

        BWorker.WorkerReportsProgress = True
        BWorker.WorkerSupportsCancellation = True
    End Sub

    ''' <summary>
    ''' Runs on the caller's thread, so the last-dive cutoff is read from the database before the
    ''' worker starts. A second call while a download runs is ignored.
    ''' </summary>
    Public Sub DownloadDives()
        If BWorker.IsBusy Then Exit Sub
        GetLastDive()
        Command = "DownloadDives"
        WebClientSettings()
        If Not BWorker.IsBusy Then
            BWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Returns True when a user id is known. With an email and password it posts the credentials
    ''' and uses the returned token and owner id. With only a username it treats that username as
    ''' the user id and sends no authorization. Without a username it fails.
    ''' </summary>
    Private Function Login() As Boolean
        Dim LoginBody As New LoginData()
        Dim JSONString As String
        ' Starting from a fresh object means a failed request leaves statusCode at 0, so the check
        ' below returns False instead of reading a previous login.
        DeepbluUser = New DeepbluLogin()
        ' Clearing the headers keeps an authorization header from an earlier login from being sent
        ' twice.
        WebC.Headers.Clear()
        WebC.Headers.Add("content-type", "application/json; charset=utf-8")
        WebC.Headers.Add("accept-language", "en")
        If m_Username <> "" AndAlso m_Password <> "" Then
            LoginBody.email = m_Username
            LoginBody.password = m_Password
            Try
                ' LoginData is serialized with its property names as written, giving the email and
                ' password JSON keys.
                JSONString = WebC.UploadString(APILogin, "POST", Newtonsoft.Json.JsonConvert.SerializeObject(LoginBody))
                DeepbluUser = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DeepbluLogin)(JSONString)
            Catch ex As Exception
                ' The error log is overwritten, not appended, so it holds only the latest failure.
                IO.File.WriteAllText(m_ErrorLog, "Login: " & ex.ToString, System.Text.Encoding.UTF8)
            End Try
            If DeepbluUser.statusCode = 200 Then
                ' The access token is sent unchanged as the authorization header on every later
                ' request made through WebC.
                WebC.Headers.Add("authorization", DeepbluUser.result.accessToken)
                UserID = DeepbluUser.result.userInfo.ownerId
                m_ProfileUrl = "https://www.deepblu.com/user/" & UserID
                Settings.SaveString("Sync", "DeepbluUserUrl", m_ProfileUrl)
                Return True
            Else
                UserID = ""
                Return False
            End If
        ElseIf m_Username <> "" AndAlso m_Password = "" Then
            UserID = m_Username
            m_ProfileUrl = "https://www.deepblu.com/user/" & UserID
            Settings.SaveString("Sync", "DeepbluUserUrl", m_ProfileUrl)
            Return True
        Else
            UserID = ""
            Return False
        End If
    End Function

    ''' <summary>
    ''' Converts every post on one page into a Dive and returns True only if at least one was added
    ''' to DiveSortList. DoWork uses a False result to stop paging, so a page made up only of old or
    ''' duplicate dives ends the download.
    ''' </summary>
    Private Function ParseDives(ByVal Dives As DeepbluLog) As Boolean
        Dim Dive As Logbook.Dive
        Dim Profile As New Logbook.ProfileBuilder
        Dim DiveDate As DateTime
        Dim DateTimeArray() As String
        Dim Lat As Double, Lon As Double
        Dim Jobtavan As DeepbluLogObtavan
        Dim diveProfile As DeepbluLogDiveProfile
        ' Default ambient pressure used by GetDepth when a post carries none. It is reset for each
        ' post, so one post's value never carries over to the next.
        Dim AirPress As Integer = 1000
        Dim IsFresh As Boolean = False
        Dim bAddDive As Boolean
        Dim iCountAdded As Integer = 0

        For Each res In Dives.result.posts
            Jobtavan = res.obtaVan
            Dive = New Logbook.Dive()
            Dive.UUID = System.Guid.NewGuid()
            Dive.Updated = DateTime.UtcNow

            ' diveDTRaw is expected as six comma-separated integers in the order year, month, day,
            ' hour, minute, second, for example "2019,5,3,10,15,0".
            DateTimeArray = Jobtavan.diveDTRaw.Split(CChar(","))
            If DateTimeArray.Length = 6 Then
                DiveDate = New Date(CInt(DateTimeArray(0)), CInt(DateTimeArray(1)), CInt(DateTimeArray(2)), CInt(DateTimeArray(3)), CInt(DateTimeArray(4)), CInt(DateTimeArray(5)))
                ' The round trip through the short date string drops the time part, and Entrytime
                ' keeps the time separately.
                Dive.Divedate = CDate(DiveDate.ToShortDateString)
                Dive.Entrytime = Converter.Format.ToEntrytime(DiveDate)
                ' DateDiff counts whole minutes, so with LastDiveDate 10:15 a dive at 10:15 gives
                ' 0 and is skipped, while one at 10:16 gives 1 and is kept.
                If OnlyNewDives AndAlso DateDiff(DateInterval.Minute, LastDiveDate, DiveDate) <= 0 Then bAddDive = False Else bAddDive = True
            Else
                ' A date that cannot be split into six parts is still added, keyed by
                ' Date.MinValue. A later post with the same problem in the same run is then
                ' dropped as a duplicate key.
                DiveDate = Date.MinValue
                bAddDive = True
            End If

            If Jobtavan.airPressure > 0 Then
                AirPress = Jobtavan.airPressure
            Else
                AirPress = 1000
            End If
            ' A waterType of 1 marks fresh water, which sets Water to 2 and makes GetDepth use
            ' density 1. Any other value counts as salt water.
            If Jobtavan.waterType = 1 Then
                IsFresh = True
                Dive.Water = 2
            Else
                IsFresh = False
                Dive.Water = 1
            End If
            Dive.Computer = Jobtavan.diveComputer
            ' The value is divided by 10, so 245 becomes 24.5. Zero or negative readings leave
            ' Watertemp unset.
            If Jobtavan._DiveCondition.minWaterTemperature > 0 Then Dive.Watertemp = Jobtavan._DiveCondition.minWaterTemperature / 10
            If Jobtavan._DiveCondition.avgTemperature <> 0 Then Dive.Airtemp = Jobtavan._DiveCondition.avgTemperature
            Dive.Depth = GetDepth(Jobtavan.diveMaxDepth, AirPress, IsFresh)
            ' The value is divided by 60, so 2700 becomes 45.
            Dive.Divetime = Jobtavan.diveDuration / 60
            Dive.Comments = Jobtavan.notes
            If Jobtavan.divespot IsNot Nothing Then
                Dive.Country = Jobtavan.divespot.country
                Dive.City = Jobtavan.divespot.divesite
                Dive.Place = Jobtavan.divespot.divespot
                Lat = Jobtavan.divespot.gpsLocation.lat
                Lon = Jobtavan.divespot.gpsLocation.lng
                ' Coordinates are set only when both are nonzero, so a spot lying exactly on the
                ' equator or the prime meridian gets none.
                If Lat <> 0 AndAlso Lon <> 0 Then Import.ImportBase.ParseLatLon(Dive, Lat, Lon, True)
            End If
            If Jobtavan._DiveGear IsNot Nothing Then
                If Jobtavan._DiveGear.suitType <> "" AndAlso Jobtavan._DiveGear.thickness > 0 Then
                    ' Suit type and thickness are joined, for example "Wet" and 5 give "Wet 5mm".
                    ' Without a positive thickness only the type is stored.
                    Dive.Divesuit = Jobtavan._DiveGear.suitType & " " & Jobtavan._DiveGear.thickness & "mm"
                Else
                    Dive.Divesuit = Jobtavan._DiveGear.suitType
                End If
                If Jobtavan._DiveGear.weight > 0 Then Dive.Weight = Jobtavan._DiveGear.weight
                If Jobtavan._DiveGear.airMix > 0 Then Dive.O2 = Jobtavan._DiveGear.airMix
                If Jobtavan._DiveGear.startedBar > 0 Then Dive.PresS = Jobtavan._DiveGear.startedBar
                If Jobtavan._DiveGear.endBar > 0 Then Dive.PresE = Jobtavan._DiveGear.endBar
                If Jobtavan._DiveGear.airTank IsNot Nothing Then
                    If Jobtavan._DiveGear.airTank.volume > 0 Then Dive.Tanksize = Jobtavan._DiveGear.airTank.volume
                    ' Only these two material strings set Tanktype (2 and 1). Any other material
                    ' leaves it unchanged.
                    If Jobtavan._DiveGear.airTank.material = "Stainless" Then
                        Dive.Tanktype = 2
                    ElseIf Jobtavan._DiveGear.airTank.material = "Aluminium" Then
                        Dive.Tanktype = 1
                    End If
                End If
            End If
            ' Other entry types leave Entry at its default.
            If Jobtavan.diveInType = "Shore" Then
                Dive.Entry = 1
            ElseIf Jobtavan.diveInType = "Boat" Then
                Dive.Entry = 2
            End If

            ' The single builder is reused for every post, so it must be cleared before each
            ' dive's samples are added.
            Profile.Clear()
            Profile.Interval = Jobtavan.diveSampleInterval
            For Each diveProfile In Jobtavan._diveProfile
                ' Channel 1 holds depths converted with the same ambient pressure and water
                ' density as the maximum depth. Channel 2 holds temperatures divided by 10.
                Profile.Append1(CSng(GetDepth(diveProfile.pressure, AirPress, IsFresh)))
                Profile.Append2(CSng(diveProfile.temperature / 10))
            Next
            Profile.EnsureZeroDepthEnd()

            Dive.ProfileInt = Profile.Interval
            Dive.Profile = Profile(1)
            ' The temperature channel is stored only when the builder reports it has data.
            If Not Profile.IsEmptyProfile(2) Then
                Dive.Profile2 = Profile(2)
            End If

            ' Duplicate start times are skipped without counting, so they cannot keep paging
            ' alive.
            If Not DiveSortList.ContainsKey(DiveDate) Then
                If bAddDive Then
                    DiveSortList.Add(DiveDate, Dive)
                    iCountAdded += 1
                End If
            End If
        Next

        If iCountAdded > 0 Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Turns an absolute pressure into depth by subtracting ambient pressure and dividing by water
    ''' density and 100. For example, 3000 with ambient 1000 gives 2000 / 1.025 / 100 ≈ 19.51 in
    ''' salt water, and 20 in fresh water.
    ''' </summary>
    Private Function GetDepth(ByVal Press As Integer, ByVal AirPress As Integer, ByVal Fresh As Boolean) As Double
        Dim WaterDensity As Double
        If Fresh Then
            WaterDensity = 1
        Else
            WaterDensity = 1.025
        End If
        ' An ambient value outside 400 to 1100 is replaced by 1000, so a bad reading cannot shift
        ' every depth.
        If AirPress < 400 OrElse AirPress > 1100 Then AirPress = 1000
        Return (Press - AirPress) / WaterDensity / 100
    End Function

    Private Sub GetLastDive()
        ' Ordering by Number and then Entrytime, both descending, makes row 0 the highest-numbered
        ' dive in the logbook.
        Common.LogDB.LoadData("SELECT Divedate, Entrytime, Divetime FROM Logbook ORDER BY Number DESC, Entrytime DESC", "Logbook")
        If Common.LogDB.DBTable.Rows.Count > 0 Then
            Try
                LastDiveDate = Converter.Format.CombineDateTime(Common.LogDB.DBTable.Rows(0).Item("Divedate"), Common.LogDB.DBTable.Rows(0).Item("Entrytime"))
            Catch
                ' If the date and time cannot be combined, only the date is used, so dives later
                ' on that same day still pass the cutoff.
                LastDiveDate = Converter.Format.ToDateOrNow(Common.LogDB.DBTable.Rows(0).Item("Divedate"))
            End Try
        Else
            ' With an empty logbook the cutoff is 2000-01-01, so every dive after it counts as
            ' new.
            LastDiveDate = New Date(2000, 1, 1)
        End If
    End Sub

    ''' <summary>
    ''' Gives the collected dives consecutive numbers after the current last dive, in ascending date
    ''' order because DiveSortList is sorted by key. All rows are written in one UpdateData call.
    ''' </summary>
    Private Sub ImportDives()
        Dim DiveNum As Integer = Logbook.Info.LastDive + 1
        ' The next free table ID is given to ImportBase before any rows are added through
        ' AddDiveToTable.
        Import.ImportBase.NextID = Common.LogDB.GetNextID("Logbook")
        ' The ID=-1 filter loads the Logbook columns into DBTable as the target for the new rows,
        ' which are then written by UpdateData.
        Common.LogDB.LoadData("SELECT * FROM Logbook WHERE ID=-1", "Logbook")
        For Each Dive As Alrevo.Logbook.Dive In DiveSortList.Values
            Dive.Number = DiveNum
            Import.ImportBase.AddDiveToTable(Dive, Common.LogDB.DBTable)
            DiveNum += 1
        Next
        Common.LogDB.UpdateData(Common.LogDB.DBTable)
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It reports progress through ReportProgress and puts any error
    ''' text in e.Result, which BWorker_RunWorkerCompleted turns into the base class events.
    ''' </summary>
    Private Sub BWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
        Dim JSONString As String = ""

        Select Case Command
            Case "DownloadDives"
                BWorker.ReportProgress(0, "Logging in...")
                If Login() Then
                    BWorker.ReportProgress(0, Common.lngDLL.LoadText(12039))
                    Skip = 0
                    ' The list is emptied here and not after import, so it holds only the dives
                    ' from this run.
                    DiveSortList.Clear()
                    WebC.Encoding = System.Text.Encoding.UTF8
                    Dim Dives As DeepbluLog
                    ' The loop ends only when Skip becomes -1, which happens on an empty page, a
                    ' page that adds nothing or a non-200 status.
                    Do While Skip >= 0
                        JSONString = WebC.DownloadString(String.Format(APIDives, UserID, Limit, Skip))
                        If SaveJSON Then IO.File.WriteAllText(Common.AppDataPath & "DeepbluDownload.txt", JSONString, System.Text.Encoding.UTF8)
                        ' Deserialization errors, like network errors from DownloadString, are not
                        ' caught here, so they reach RunWorkerCompleted through e.Error.
                        Dives = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DeepbluLog)(JSONString)
                        If Dives.statusCode = 200 Then
                            If Dives.result.posts.Length > 0 Then
                                If ParseDives(Dives) Then
                                    ' The count shown is the offset plus this page's posts, so
                                    ' offset 10 with 10 posts shows 20.
                                    BWorker.ReportProgress(0, Common.lngDLL.LoadText(12039) & " (" & Skip + Dives.result.posts.Length & " " & Common.lngDLL.LoadText(22007) & ")")
                                    Skip += Limit
                                Else
                                    Skip = -1
                                    ' Importing happens only on this normal end of paging. Every
                                    ' dive collected so far, including those from earlier pages,
                                    ' is written at once.
                                    ImportDives()
                                    BWorker.ReportProgress(100, Common.lngDLL.LoadText(20094))
                                End If
                            Else
                                Skip = -1
                                ImportDives()
                                BWorker.ReportProgress(100, Common.lngDLL.LoadText(20094))
                            End If
                        Else
                            ' On a non-200 status nothing is imported, even if earlier pages
                            ' collected dives. The service's message becomes the error and the raw
                            ' response goes to the error log.
                            Skip = -1
                            e.Result = Dives.message
                            IO.File.WriteAllText(m_ErrorLog, Command & ": " & JSONString, System.Text.Encoding.UTF8)
                        End If
                    Loop
                Else
                    e.Result = Common.lngDLL.LoadText(21502)
                End If
        End Select
    End Sub

    Private Sub BWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BWorker.ProgressChanged
        ' UserState is always a String here, because every ReportProgress call passes one.
        EventProgressChanged(e.ProgressPercentage, e.UserState.ToString, True)
    End Sub

    Private Sub BWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        ' Exceptions take priority. An empty result means success, and any other result is passed
        ' on as the error message.
        If e.Error IsNot Nothing Then
            EventErrorOccurred(e.Error.Message)
        ElseIf Alrevo.Converter.Format.ToNormalString(e.Result) = "" Then
            EventTransferComplete()
        Else
            EventErrorOccurred(e.Result.ToString)
        End If
    End Sub

    Protected Overrides Sub AsyncComplete(Result As String)

    End Sub

    ''' <summary>
    ''' Request body for Login. The property names become the JSON keys unchanged, so their casing
    ''' must stay as it is.
    ''' </summary>
    Private Class LoginData
        Public Property email As String
        Public Property password As String
    End Class

    Private Class DeepbluLoginUserInfo
        Public Property ownerId As String
        Public Property deepbluId As String
        Public Property userName As String
        Public Property userImageUrl As String
        Public Property backgroundUrl As String
        Public Property unit As String
        Public Property pressureUnit As String
        Public Property userDiveType As String
        Public Property gender As String
        Public Property yearOfTeaching As Integer
        Public Property totalDives As Integer
        Public Property obtavancount As Integer
        Public Property mediacount As Integer
        Public Property shareImageUrl As String
        Public Property followingCount As Integer
        Public Property followerCount As Integer
        Public Property isFollowing As Integer
        Public Property buddyStatus As String
        Public Property email As String
        Public Property emailVerified As String
        Public Property entities As Object()
        Public Property token As String
        Public Property buddyCount As Integer
    End Class

    ''' <summary>
    ''' The login response payload. Login reads only accessToken and userInfo.ownerId.
    ''' </summary>
    Private Class DeepbluLoginResult
        Public Property accessToken As String
        Public Property key As String
        Public Property expireTime As Integer
        Public Property userInfo As DeepbluLoginUserInfo
    End Class

    ''' <summary>
    ''' The login response. Login treats statusCode 200 as success and does not read message.
    ''' </summary>
    Private Class DeepbluLogin
        Public Property statusCode As Integer
        Public Property message As String
        Public Property result As DeepbluLoginResult
    End Class

    Private Class DeepbluLogRegulator
        Public Property firstStage As Object()
        Public Property secondStage As Object()
    End Class

    Private Class DeepbluLogDiveComputer
        Public Property brand As String
        Public Property officialModel As String
    End Class

    Private Class DeepbluLogAirTank
        Public Property volume As Integer
        Public Property material As String
    End Class

    Private Class DeepbluLogDiveGear
        Public Property regulator As DeepbluLogRegulator
        Public Property BCD As Object()
        Public Property cameraLens As Object()
        Public Property camera As Object()
        Public Property lightTorch As Object()
        Public Property cameraStrobe As Object()
        Public Property suitType As String
        Public Property fins As Object()
        Public Property diveComputer As DeepbluLogDiveComputer()
        Public Property cameraLight As Object()
        Public Property airMix As Integer
        Public Property startedBar As Integer
        Public Property airTank As DeepbluLogAirTank
        Public Property thickness As Integer
        Public Property cameraHousing As Object()
        Public Property endBar As Integer
        Public Property weight As Double
    End Class

    ''' <summary>
    ''' ParseDives reads minWaterTemperature, divided by 10, and avgTemperature, used as is.
    ''' </summary>
    Private Class DeepbluLogDiveCondition
        Public Property weather As Integer
        Public Property avgTemperature As Double
        Public Property minWaterTemperature As Double
        Public Property averageDepth As Double
    End Class

    Private Class DeepbluLogGeoLocation
        Public Property coordinates As Double()
        Public Property type As String
    End Class

    ''' <summary>
    ''' One profile sample. ParseDives converts pressure to depth through GetDepth and divides
    ''' temperature by 10.
    ''' </summary>
    Private Class DeepbluLogDiveProfile
        Public Property pressure As Integer
        Public Property temperature As Integer
        Public Property time As Integer?
        Public Property id As String
    End Class

    ''' <summary>
    ''' A pair of zeros here means no coordinates are set on the dive.
    ''' </summary>
    Private Class DeepbluLogGpsLocation
        Public Property lat As Double
        Public Property lng As Double
    End Class

    Private Class DeepbluLogTimezone
        Public Property rawOffset As Integer
        Public Property offset As String
        Public Property timeZoneId As String
        Public Property timeZoneName As String
    End Class

    Private Class DeepbluLogDivespot
        Public Property _id As String
        Public Property spottype As String
        Public Property createDT As String
        Public Property createUser As String
        Public Property divespot As String
        Public Property divesite As String
        Public Property region As String
        Public Property country As String
        Public Property continent As String
        Public Property notes As String
        Public Property gpsLocation As DeepbluLogGpsLocation
        Public Property modifyDT As String
        Public Property modifyUser As String
        Public Property ratingSummary As Integer
        Public Property ratingCount As Integer
        Public Property countryCode As String
        Public Property createDTUTC As Integer
        Public Property modifyDTUTC As Integer
        Public Property hide As Integer
        Public Property timezone As DeepbluLogTimezone
        Public Property ratingStar1 As Integer
        Public Property ratingStar2 As Integer
        Public Property ratingStar3 As Integer
        Public Property ratingStar4 As Integer
        Public Property ratingStar5 As Integer
        Public Property ratingAvg As Double
        Public Property localRegion As String
        Public Property localSpot As String
        Public Property localSite As String
        Public Property logCount As Integer
        Public Property mediaCount As Integer
        Public Property regionId As String
        Public Property popularity As Double
        Public Property recommendCount As Integer
        Public Property staticMap As String
        Public Property staticMarker As String
        Public Property level2 As String
        Public Property level1 As String
        Public Property level2Local As String
        Public Property level1Local As String
        Public Property imageUrl As String
        Public Property mediaId As String
        Public Property sharedImage As String
        Public Property features As Object()
    End Class

    ''' <summary>
    ''' One logged dive inside a post. ParseDives reads diveDTRaw, the water, depth and duration
    ''' fields, the gear, the spot, the sample interval and the samples.
    ''' </summary>
    Private Class DeepbluLogObtavan
        Public Property _id As String
        Public Property groupIndex As Integer
        Public Property groupTotal As Integer
        Public Property diveComputer As String
        Public Property diveType As String
        Public Property diveSpotId As String
        Public Property _DiveGear As DeepbluLogDiveGear
        Public Property modifyDT As String
        Public Property postId As String
        Public Property _DiveCondition As DeepbluLogDiveCondition
        Public Property privacySetting As String
        Public Property diveBuddiesWaitList As Object()
        Public Property modifyDTUTC As Integer
        Public Property diveSampleInterval As Integer
        Public Property dataFromThirdParty As Integer
        Public Property _geoLocation As DeepbluLogGeoLocation
        Public Property diveSiteName As String
        Public Property diveComputerModel As String
        Public Property hide As Integer
        Public Property diveMaxDepth As Integer
        Public Property notes As String
        Public Property status As String
        Public Property appVersion As String
        Public Property diveDTRaw As String
        Public Property diveBuddiesInvited As Object()
        Public Property key As String
        Public Property ownerId As String
        Public Property createDT As String
        Public Property sharePhoto As String
        Public Property diveDT As String
        Public Property diveSpotName As String
        Public Property createDTUTC As Integer
        Public Property diveDuration As Integer
        Public Property version As Integer
        Public Property diveComputerBrand As String
        Public Property diveDTUTC As Integer
        Public Property diveDTRawUTC As Integer
        Public Property sourceType As String
        Public Property _diveProfile As DeepbluLogDiveProfile()
        Public Property diveInType As String
        Public Property dataVerify As String
        Public Property obtavanId As String
        Public Property diveTime As String
        Public Property diveBuddiesObj As Object()
        Public Property diveBuddiesWaitListObj As Object()
        Public Property medias As Object()
        Public Property divespot As DeepbluLogDivespot
        Public Property entityIcon As String
        Public Property entityId As String
        ''' <summary>
        ''' Ambient pressure passed to GetDepth. Zero or negative falls back to 1000 in ParseDives,
        ''' and values outside 400 to 1100 are replaced by 1000 in GetDepth.
        ''' </summary>
        Public Property airPressure As Integer
        Public Property altitude As Integer
        Public Property waterType As Integer
        Public Property diveMinTemperature As Integer
    End Class

    Private Class DeepbluLogPost
        Public Property postId As String
        Public Property obtaVanId As String
        Public Property publishTime As Integer
        Public Property createTime As Integer
        Public Property updateTime As Integer
        Public Property content As String
        Public Property postType As String
        Public Property userId As String
        Public Property privacy As String
        Public Property orgPostId As String
        Public Property groupId As String
        Public Property postHeaderUrl As String
        Public Property commentCount As Integer
        Public Property likeCount As Integer
        Public Property shareCount As Integer
        Public Property ogUrl As String
        Public Property ogTitle As String
        Public Property ogImageUrl As String
        Public Property ogDescription As String
        Public Property sharedEntityId As String
        Public Property sharedImageUrl As String
        Public Property topicId As String
        Public Property delFlag As String
        Public Property isTrending As String
        Public Property comments As Object()
        Public Property badgeUrl As String
        Public Property badgeDescriptionUrl As String
        Public Property onLogTop As Integer
        Public Property viewCount As Integer
        Public Property title As String
        Public Property digest As String
        Public Property htmlContent As String
        Public Property isLive As String
        Public Property badgeText As String
        Public Property kind As String
        Public Property entityId As String
        Public Property contentWithMention As String
        Public Property checkInSpotId As String
        Public Property tags As Object()
        Public Property userName As String
        Public Property userImageUrl As String
        Public Property backgroundUrl As String
        Public Property userDiveType As String
        Public Property medias As Object()
        Public Property isLiked As Integer
        ''' <summary>
        ''' The only member of a post that ParseDives reads.
        ''' </summary>
        Public Property obtaVan As DeepbluLogObtavan
        Public Property mentions As Object()
    End Class

    ''' <summary>
    ''' One page of the dive list. DoWork pages through posts using its own Skip and Limit rather
    ''' than the skip and limit echoed here.
    ''' </summary>
    Private Class DeepbluLogResult
        Public Property skip As Integer
        Public Property limit As Integer
        Public Property posts As DeepbluLogPost()
        Public Property logs As DeepbluLogPost()
    End Class

    ''' <summary>
    ''' Top-level response of the dive list. A statusCode other than 200 makes DoWork report message
    ''' as the error.
    ''' </summary>
    Private Class DeepbluLog
        Public Property statusCode As Integer
        Public Property message As String
        Public Property result As DeepbluLogResult
    End Class
End Class
End Namespace
