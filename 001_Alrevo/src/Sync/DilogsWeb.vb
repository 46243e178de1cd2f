Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports System.Xml
Imports Alrevo.Converter
Imports Alrevo.Logbook

Namespace Alrevo.Sync
    ''' <summary>
    ''' Drives one remote dive-log web service through two background workers. BWorker runs
    ''' whichever job the shared Command field names: list download, single or batch download,
    ''' single or batch upload, or nearby-site search. ProfileWorker fetches the user profile and
    ''' avatar. Each worker stores an empty string in e.Result for success or an error text
    ''' otherwise, and its completion handler turns that into the base class events.
    ''' </summary>
    Public Class DilogsWeb
        Inherits WebAPI
        ''' <summary>
        ''' Set by the public starter methods just before BWorker.RunWorkerAsync, then read again in
        ''' DoWork and RunWorkerCompleted. The IsBusy guards keep it from being overwritten while a
        ''' run is in flight.
        ''' </summary>
        Private Command As String
        ''' <summary>
        ''' Session token spliced into every URL. An empty value means no session, so SetCredentials
        ''' fetches a new one; ContainsError clears it on an "Invalid token" reply, which forces a
        ''' fresh login on the next request.
        ''' </summary>
        Private Token As String
        Private WithEvents BWorker As New BackgroundWorker
        ''' <summary>
        ''' Separate from BWorker, so a profile fetch does not depend on whether a transfer is busy;
        ''' its DoWork handler builds its own WebClient.
        ''' </summary>
        Private WithEvents ProfileWorker As New BackgroundWorker

#Region "Values"
        Private m_Language As String
        Public Property Language() As String
            Get
                Return m_Language
            End Get
            Set(ByVal value As String)
                m_Language = value
            End Set
        End Property


        Private m_ApiVersion As String
        Public Property ApiVersion() As String
            Get
                Return m_ApiVersion
            End Get
            Set(ByVal value As String)
                m_ApiVersion = value
            End Set
        End Property

        ''' <summary>
        ''' Filled by ParseDiveList: maps each dive's local ID to the updated time given in the
        ''' listDives reply.
        ''' </summary>
        Private m_IndexList As New Dictionary(Of Long, DateTime)
        Public Property IndexList() As Dictionary(Of Long, DateTime)
            Get
                Return m_IndexList
            End Get
            Set(ByVal value As Dictionary(Of Long, DateTime))
                m_IndexList = value
            End Set
        End Property

        ''' <summary>
        ''' Cleared by SearchPlace before each search starts.
        ''' </summary>
        Private m_PlaceList As New List(Of Place)
        Public ReadOnly Property PlaceList() As List(Of Place)
            Get
                Return m_PlaceList
            End Get
        End Property
#End Region

        Sub New()
            ' GetURL replaces the bracketed placeholders; a request parameter, when present, is
            ' appended after the final slash.
            m_APIUrl = "http://www.dilogs.com/[language]/api/[APIVER]/[KEY]/[TOKEN]/[function]/"
            m_APIKey = "<API_KEY>"
            m_Website = "http://www.dilogs.com"
            m_RegisterUrl = "http://www.dilogs.com/en/users/register/"
            m_ProfileUrl = "http://www.dilogs.com"
            ' Only BWorker reports progress and supports cancellation; ProfileWorker keeps the
            ' defaults.
            BWorker.WorkerReportsProgress = True
            BWorker.WorkerSupportsCancellation = True
            m_Language = "en"
            m_ApiVersion = "10.9"
            m_WebsiteName = "Dilogs"
        End Sub

        Public Sub UserProfile()
            ' Marquee style is used because the profile fetch reports no percentage.
            EventProgressChanged(0, "Please wait, logging in...", System.Windows.Forms.ProgressBarStyle.Marquee)

            If Not ProfileWorker.IsBusy Then ProfileWorker.RunWorkerAsync()
        End Sub

        Public Sub DownloadDiveList()
            ' The early exit keeps a running transfer from having Command overwritten underneath
            ' it.
            If BWorker.IsBusy Then Exit Sub
            Command = "DownloadList"
            WebClientSettings()
            If Not BWorker.IsBusy Then BWorker.RunWorkerAsync()
        End Sub

        Public Sub DownloadDive(ByVal ID As Integer)
            If BWorker.IsBusy Then Exit Sub
            Command = "DownloadDive"
            WebClientSettings()
            BWorker.RunWorkerAsync(ID)
        End Sub

        Public Sub DownloadDives(ByVal IDs As List(Of Long))
            If IDs.Count = 0 OrElse BWorker.IsBusy Then Exit Sub
            ' Cleared before the worker starts, so no entries from an earlier list download
            ' remain.
            m_DiveList.Clear()
            Command = "DownloadDives"
            WebClientSettings()
            If Not BWorker.IsBusy Then BWorker.RunWorkerAsync(IDs)
        End Sub

        Public Sub UploadDive(ByVal ID As Integer)
            If BWorker.IsBusy Then Exit Sub
            Command = "UploadDive"
            WebClientSettings()
            If Not BWorker.IsBusy Then BWorker.RunWorkerAsync(ID)
        End Sub

        Public Sub UploadDives(ByVal IDs As List(Of Integer))
            If IDs.Count = 0 OrElse BWorker.IsBusy Then Exit Sub
            Command = "UploadDives"
            WebClientSettings()
            If Not BWorker.IsBusy Then BWorker.RunWorkerAsync(IDs)
        End Sub

        Public Sub SearchPlace(ByVal Lat As Double, ByVal Lon As Double)
            ' For a Double, comparing with Nothing means comparing with zero, so the search is
            ' skipped only when both coordinates are exactly 0.
            If Lat = Nothing AndAlso Lon = Nothing Then Exit Sub
            If BWorker.IsBusy Then Exit Sub
            Command = "SearchSpot"
            m_PlaceList.Clear()

            WebClientSettings()

            ' The worker argument is a single string in the form "lat:<lat>lng:<lon>", with no
            ' separator between the two parts. It is appended as-is to the listNearbySites URL.
            If Not BWorker.IsBusy Then BWorker.RunWorkerAsync(String.Format("lat:{0}lng:{1}", Alrevo.Converter.Format.CommaToPeriod(Lat), Alrevo.Converter.Format.CommaToPeriod(Lon)))
        End Sub

        Private Function SetCredentials() As Boolean
            ' Overload used by BWorker, which works through the shared WebC client.
            Return SetCredentials(WebC)
        End Function

        Private Function SetCredentials(ByVal Client As WebClient) As Boolean
            ' Clearing the headers removes any left over from an earlier request, such as the form
            ' Content-Type added for uploads.
            Client.Headers.Clear()
            Client.Headers.Add("user-agent", m_UserAgent)

            ' A token is fetched only when none is held. If the fetch still leaves it empty, the
            ' caller gets False. Exceptions from GetToken propagate to the caller.
            If Token = "" Then GetToken()
            If Token = "" Then
                Return False
            End If
            Return True
        End Function


        Private Sub GetToken()
            Dim Credentials As String
            Dim XMLDoc As New XmlDocument
            XMLDoc.XmlResolver = Nothing
            Dim sResult As String

            ' Temporary value so that GetURL, which splices Token into the [TOKEN] slot, builds
            ' the gettoken address. It is overwritten below by the real token or by an empty
            ' string.
            Token = "gettoken"
            ' The parameter is the username and the MD5 of the password, joined by a slash and
            ' appended after the function name.
            Credentials = String.Format("{0}/{1}", m_Username, Calculations.Encryption.CreatePasswordMD5(m_Password))

            Try
                sResult = WebC.DownloadString(GetURL("gettoken", Credentials))
            Catch
                Token = ""
                Throw
            End Try
            ' Any reply lacking a <token> element, including an "Invalid credentials" reply,
            ' leaves Token empty.
            If Not sResult.Contains("<token>") Then
                If sResult.Contains("Invalid credentials") Then
                    Token = ""
                Else
                    Token = ""
                End If
            Else
                XMLDoc.LoadXml(sResult)
                ' The token is read as the text of the gettoken/token node in the reply.
                Token = XMLDoc.SelectSingleNode("gettoken/token").InnerText
            End If
        End Sub

        ''' <summary>
        ''' Example: for strFunction "listDives", the result is the template with the lower-cased
        ''' language, the version, the key, the current token and "listDives" in the five bracketed
        ''' slots.
        ''' </summary>
        Private Function GetURL(ByVal strFunction As String) As String
            Dim URL As String = m_APIUrl
            URL = URL.Replace("[language]", m_Language.ToLower)
            URL = URL.Replace("[APIVER]", m_ApiVersion)
            URL = URL.Replace("[KEY]", m_APIKey)
            URL = URL.Replace("[TOKEN]", Token)
            URL = URL.Replace("[function]", strFunction)
            Return URL
        End Function

        Private Function GetURL(ByVal strFunction As String, ByVal Parameter As String) As String
            ' The parameter goes straight after the template's trailing slash, so getDive with
            ' "42" ends in "getDive/42". It is not URL-encoded here.
            Return GetURL(strFunction) & Parameter
        End Function

        ''' <summary>
        ''' Returns an empty string when the reply carries no error, which is why callers test
        ''' e.Result = "" for success.
        ''' </summary>
        Private Function ContainsError(ByVal Result As String) As String
            Dim ErrorMessage As String
            Dim XMLDoc As New XmlDocument
            XMLDoc.XmlResolver = Nothing

            ' A reply made only of the XML declaration and a line feed has no body to inspect, so
            ' it is reported as a generic error.
            If Result = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf Then
                Return "Unknown Error"
            End If
            If Result.Contains("<error>") Then
                XMLDoc.LoadXml(Result)
                ErrorMessage = XMLDoc.SelectSingleNode("error/message").InnerText
                If ErrorMessage = "Invalid token" Then
                    Token = ""
                End If
                Return ErrorMessage
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Builds the url-encoded form body for the postDive upload from one Logbook row joined
        ''' with its Place coordinates. Returns an empty string when the ID does not match exactly
        ''' one row.
        ''' </summary>
        Private Function GetDiveData(ByVal ID As Integer) As String
            Dim Data As StringBuilder
            Dim Row As DataRow
            Dim I As Integer
            Dim MaxPoints As Integer
            Dim Profile As New ProfileBuilder
            Dim Imperial As Boolean = False

            ' Caps how many profile samples are sent; see StepSize below.
            MaxPoints = 2000

            Common.LogDB.LoadData("SELECT Logbook.*, Place.Lat, Place.Lon FROM Logbook LEFT JOIN Place ON Logbook.PlaceID = Place.ID WHERE Logbook.ID = " & ID.ToString, "Logbook")
            If Common.LogDB.DBTable.Rows.Count <> 1 Then
                Return ""
            End If
            Row = Common.LogDB.DBTable.Rows(0)

            Data = New StringBuilder
            Data.Append("localdiveid=" & HttpUtility.UrlEncode(Row("ID").ToString))
            ' Imperial is fixed to False, so the unit sent is always "m".
            If Imperial Then
                Data.Append("&unit=" & HttpUtility.UrlEncode("im"))
            Else
                Data.Append("&unit=" & HttpUtility.UrlEncode("m"))
            End If

            Dim StepSize As Integer
            Dim DiveDate As DateTime = Format.CombineDateTime(CDate(Row("Divedate")), Row("Entrytime"))
            Data.Append("&datetime=" & HttpUtility.UrlEncode(DiveDate.ToString("yyyy-MM-dd HH:mm:ss")))
            ' Depth is sent with a comma as its decimal mark, while coordinates and profile depths
            ' use a period.
            Data.Append("&max-depth=" & HttpUtility.UrlEncode(Row("Depth").ToString.Replace(".", ",")))
            Data.Append("&dive-time=" & HttpUtility.UrlEncode(Row("Divetime").ToString))

            Dim Location As String = Format.ToNormalString(Row("Country"))
            Dim City As String = Format.ToNormalString(Row("City"))
            ' Location becomes the country alone, the city alone, or both joined by
            ' m_LocSeperator. If both are empty it stays empty.
            If Location = "" Then
                Location = City
            ElseIf Location <> "" And City <> "" Then
                Location = Location & m_LocSeperator & City
            End If
            Data.Append("&location=" & HttpUtility.UrlEncode(Location))
            Data.Append("&site=" & HttpUtility.UrlEncode(Format.ToNormalString(Row("Place"))))

            ' Coordinates are sent only when both Lat and Lon are present. The Location and City
            ' variables are reused to hold the converted decimal values, which are joined as
            ' "lat,lon".
            If Format.ToNormalString(Row("Lat")) <> "" And Format.ToNormalString(Row("Lon")) <> "" Then
                Location = Format.CommaToPeriod(Geo.WG84ToDouble(CStr(Row("Lat"))))
                City = Format.CommaToPeriod(Geo.WG84ToDouble(CStr(Row("Lon"))))
                Data.Append("&coordinates=" & HttpUtility.UrlEncode(Location & "," & City))
            End If

            Data.Append("&observations=" & HttpUtility.UrlEncode(RTF.ToText(Format.ToNormalString(Row("Comments")))))

            ' Water codes 1 and 2 pass through unchanged; any other value, including an empty one,
            ' becomes 0.
            If Format.ToNumericInt(Row("Water")) = 1 Then
                Data.Append("&media-type=" & HttpUtility.UrlEncode("1"))
            ElseIf Format.ToNumericInt(Row("Water")) = 2 Then
                Data.Append("&media-type=" & HttpUtility.UrlEncode("2"))
            Else
                Data.Append("&media-type=" & HttpUtility.UrlEncode("0"))
            End If

            ' Entry codes 1 and 2 are sent swapped, so 1 becomes 2 and 2 becomes 1; anything else
            ' becomes 0.
            If Format.ToNumericInt(Row("Entry")) = 1 Then
                Data.Append("&dive-access=" & HttpUtility.UrlEncode("2"))
            ElseIf Format.ToNumericInt(Row("Entry")) = 2 Then
                Data.Append("&dive-access=" & HttpUtility.UrlEncode("1"))
            Else
                Data.Append("&dive-access=" & HttpUtility.UrlEncode("0"))
            End If

            ' Each optional numeric field is added only when its stored text is non-empty, so a
            ' blank value sends no field at all.
            If Format.ToNormalString(Row("Airtemp")) <> "" Then
                Data.Append("&temperature-air=" & HttpUtility.UrlEncode(CStr(Format.ToNumericSng(Row("Airtemp")))))
            End If
            If Format.ToNormalString(Row("Watertemp")) <> "" Then
                Data.Append("&temperature-bottom=" & HttpUtility.UrlEncode(CStr(Format.ToNumericSng(Row("Watertemp")))))
            End If
            If Format.ToNormalString(Row("Tanksize")) <> "" Then
                ' Tank size goes through Tank.GetTanksize together with the DblTank flag, rather
                ' than being sent raw.
                Data.Append("&tank-size=" & HttpUtility.UrlEncode(CStr(Tank.GetTanksize(Row("Tanksize"), Row("DblTank")))))
            End If
            If Format.ToNormalString(Row("PresS")) <> "" Then
                Data.Append("&tank-ini-pressure=" & HttpUtility.UrlEncode(CStr(Format.ToNumericSng(Row("PresS")))))
            End If
            If Format.ToNormalString(Row("PresE")) <> "" Then
                Data.Append("&tank-end-pressure=" & HttpUtility.UrlEncode(CStr(Format.ToNumericSng(Row("PresE")))))
            End If
            If Format.ToNormalString(Row("Weight")) <> "" Then
                Data.Append("&lead-weight=" & HttpUtility.UrlEncode(CStr(Format.ToNumericSng(Row("Weight")))))
            End If
            If Format.ToNormalString(Row("Buddy")) <> "" Then
                Data.Append("&buddies=" & HttpUtility.UrlEncode(Format.ToNormalString(Row("Buddy"))))
            End If

            ' The profile text is loaded into a ProfileBuilder, and CalcValues runs before the Get
            ' accessors are used below.
            If Format.ToNormalString(Row("Profile")) <> "" Then
                Profile.Interval = Format.ToNumericInt(Row("ProfileInt"))
                Profile(1) = Format.ToNormalString(Row("Profile"))
                Profile(2) = Format.ToNormalString(Row("Profile2"))
                Profile.CalcValues()

                Location = ""
                ' StepSize is the ceiling of points divided by 2000. For example, 4500 points give
                ' a step of 3, so samples 1, 4, 7 … 4498 are sent, 1500 lines in all. With 2000
                ' points or fewer the step is 1 and every sample is sent.
                StepSize = CInt(Math.Ceiling(Profile.ProfilePoints(1) / MaxPoints))
                For I = 1 To Profile.ProfilePoints(1) Step StepSize
                    ' Each line is "time;depth;temperature;pressure;RBT" ending in a line feed.
                    ' Time is Interval times the sample index, and depth is forced to a period
                    ' decimal mark.
                    Location = Location & CStr(Profile.Interval * I) & ";"
                    Location = Location & Profile.GetDepth(I).ToString.Replace(",", ".") & ";"
                    Location = Location & CStr(Profile.GetTemperature(I)) & ";"
                    Location = Location & CStr(Profile.GetPress1(I)) & ";"
                    Location = Location & CStr(Profile.GetRBT(I)) & vbLf
                Next
                Data.Append("&profile=" & HttpUtility.UrlEncode(Location))
            End If

            Return Data.ToString
        End Function

        ''' <summary>
        ''' Replaces m_DiveList and m_IndexList with the contents of a listDives reply.
        ''' </summary>
        Private Sub ParseDiveList(ByVal xmlDoc As XmlDocument)
            m_DiveList.Clear()
            m_IndexList.Clear()

            Dim objList As XmlNodeList = xmlDoc.SelectNodes("dives/dive")
            Dim objNode As XmlNode
            For Each objNode In objList
                Dim Info As New Dive
                ' The localdiveid element fills ID and the id element fills Tag.
                Info.ID = XML.GetXMLValue(objNode.SelectSingleNode("localdiveid"), XML.NodeType.TypeInteger)
                Info.Tag = XML.GetXMLValue(objNode.SelectSingleNode("id"), XML.NodeType.TypeInteger)
                Info.Number = XML.GetXMLValue(objNode.SelectSingleNode("number"), XML.NodeType.TypeInteger)
                Info.Divedate = XML.GetXMLValue(objNode.SelectSingleNode("date-time-start"), XML.NodeType.TypeDate)
                Info.Updated = XML.GetXMLValue(objNode.SelectSingleNode("updated"), XML.NodeType.TypeDate)
                m_DiveList.Add(Info)
                ' Indexed assignment means a repeated local ID overwrites the earlier time instead
                ' of throwing, as Add would.
                m_IndexList(Info.ID) = Info.Updated
            Next
            ' The list is reversed after parsing, so it ends up in the opposite order to the
            ' reply.
            m_DiveList.Reverse()
        End Sub

        ''' <summary>
        ''' Writes one getDive reply into the Logbook table. It updates the row whose ID equals
        ''' localdiveid, or inserts a new row when none exists.
        ''' </summary>
        Private Sub ParseDive(ByVal xmlDoc As XmlDocument)
            Dim NewDive As DataRow
            Dim I As Integer

            Dim Profile As New ProfileBuilder

            Dim objNode As XmlNode = xmlDoc.SelectSingleNode("dive/dive")

            Dim LogbookID As Integer = XML.GetXMLValue(objNode.SelectSingleNode("localdiveid"), XML.NodeType.TypeInteger)
            Common.LogDB.LoadData(String.Format("SELECT * FROM Logbook WHERE ID = {0}", LogbookID.ToString), "Logbook")
            Dim Update As Boolean
            ' A new row gets the next free Logbook ID and a new GUID. The local ID from the reply
            ' is used only for the lookup, not as the new row's ID.
            If Common.LogDB.DBTable.Rows.Count = 0 Then
                NewDive = Common.LogDB.DBTable.NewRow
                Update = False
                NewDive("ID") = Common.LogDB.GetNextID("Logbook")
                NewDive("UUID") = Guid.NewGuid
            Else
                NewDive = Common.LogDB.DBTable.Rows(0)
                Update = True
            End If

            Dim DiveDate As Date = XML.GetXMLValue(objNode.SelectSingleNode("date-time-start"), XML.NodeType.TypeDate)
            ' The start time is split into the separate Divedate and Entrytime columns the table
            ' uses.
            NewDive("Divedate") = DiveDate.ToShortDateString
            NewDive("Entrytime") = Format.ToShortTimeString(DiveDate)

            NewDive("Place") = XML.GetXMLValue(objNode.SelectSingleNode("site/name"), XML.NodeType.TypeString)
            NewDive("City") = XML.GetXMLValue(objNode.SelectSingleNode("site/place/geoname/name"), XML.NodeType.TypeString)


            Dim ISO As String = XML.GetXMLValue(objNode.SelectSingleNode("site/place/countrycode"), XML.NodeType.TypeString)
            ' RegionInfo turns the country code into a display name. An unknown or empty code
            ' throws, the exception is swallowed, and Country keeps its previous value.
            Try
                Dim RegionInfo As New System.Globalization.RegionInfo(ISO)
                NewDive("Country") = RegionInfo.DisplayName
            Catch ex As Exception

            End Try

            NewDive("Depth") = XML.GetXMLValue(objNode.SelectSingleNode("max-depth"), XML.NodeType.TypeDouble)
            NewDive("Divetime") = XML.GetXMLValue(objNode.SelectSingleNode("dive-time"), XML.NodeType.TypeDouble)

            NewDive("Airtemp") = XML.GetXMLValue(objNode.SelectSingleNode("temperature-air"), XML.NodeType.TypeDouble)
            NewDive("Watertemp") = XML.GetXMLValue(objNode.SelectSingleNode("temperature-bottom"), XML.NodeType.TypeDouble)
            NewDive("Tanksize") = XML.GetXMLValue(objNode.SelectSingleNode("tank-size"), XML.NodeType.TypeDouble)
            NewDive("PresS") = XML.GetXMLValue(objNode.SelectSingleNode("tank-ini-pressure"), XML.NodeType.TypeDouble)
            NewDive("PresE") = XML.GetXMLValue(objNode.SelectSingleNode("tank-end-pressure"), XML.NodeType.TypeDouble)
            NewDive("Weight") = XML.GetXMLValue(objNode.SelectSingleNode("lead-weight"), XML.NodeType.TypeDouble)
            NewDive("Comments") = XML.GetXMLValue(objNode.SelectSingleNode("observations"), XML.NodeType.TypeString)

            NewDive("Buddy") = XML.GetXMLValue(objNode.SelectSingleNode("buddies"), XML.NodeType.TypeString)


            ' ISO is reused to hold the profile text: samples are separated by spaces and fields
            ' by semicolons, with the first field a time.
            ISO = XML.GetXMLValue(objNode.SelectSingleNode("profile/data"), XML.NodeType.TypeString)
            If ISO.Length > 0 Then
                Dim Result() As String = ISO.Split(" ")

                Profile.Clear()

                Dim Sinterval As Integer

                For I = 0 To UBound(Result)
                    Dim Row() As String = Result(I).Split(";")
                    ' Field 1 goes to the first channel. With exactly three fields, field 2 goes
                    ' to the second channel. With five or more, fields 2, 3 and 4 go to the second
                    ' channel with a 0 inserted as the third value. Four-field samples add nothing
                    ' to the second channel.
                    If UBound(Row) >= 1 Then Profile.Append1(Format.ToComma(Row(1)))
                    If UBound(Row) = 2 Then
                        Profile.Append2(Format.ToComma(Row(2)))
                    ElseIf UBound(Row) >= 4 Then
                        Profile.Append2(Format.ToComma(Row(2)), Format.ToComma(Row(3)), 0, Format.ToComma(Row(4)))
                    End If
                    If I = 0 Then Sinterval = Row(0)
                    If I = 1 Then Sinterval = Row(0) - Sinterval
                Next

                ' The sample interval is taken from the time-step element of the reply.
                NewDive("ProfileInt") = XML.GetXMLValue(objNode.SelectSingleNode("profile/time-step"), XML.NodeType.TypeInteger)
                NewDive("Profile") = Profile(1)
                NewDive("Profile2") = Profile(2)
            End If

            ' Stamped in UTC at import time, not copied from the reply's updated value.
            NewDive("Updated") = DateTime.UtcNow

            If Not Update Then
                ' A new dive is numbered one past Info.LastDive and only then added to the table;
                ' an existing row keeps its number.
                NewDive("Number") = Info.LastDive + 1
                Common.LogDB.DBTable.Rows.Add(NewDive)
            End If
            ' Writes the inserted or changed row back to the database.
            Common.LogDB.UpdateData(Common.LogDB.DBTable)
        End Sub

        Private Sub ProfileWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ProfileWorker.DoWork
            Dim Client As New WebClient
            ' Auto leaves the WebClient's default proxy in place. Manual adds proxy credentials
            ' only when both username and password are set.
            Select Case m_ProxySetting
                Case eProxySetting.Disabled
                    Client.Proxy = Nothing
                Case eProxySetting.Auto

                Case eProxySetting.Manual
                    Client.Proxy = New WebProxy(m_ProxyHost, m_ProxyPort)
                    If m_ProxyUsername <> "" AndAlso m_ProxyPassword <> "" Then
                        Client.Proxy.Credentials = New NetworkCredential(m_ProxyUsername, m_ProxyPassword)
                    End If
            End Select

            ' An empty token after the login attempt yields a localised error text as the result.
            ' Exceptions from the token fetch are not caught here, so they reach
            ' RunWorkerCompleted through e.Error.
            If Not SetCredentials(Client) Then
                e.Result = Common.lngDLL.LoadText(21502)
                Exit Sub
            End If
            Dim sResult As String
            Try
                sResult = Client.DownloadString(GetURL("userProfile"))
                e.Result = ContainsError(sResult)
            Catch ex As Exception
                sResult = ""
                e.Result = ex.Message
            End Try
            ' On the success path only, the user id is read and used to select the avatar image.
            If e.Result = "" Then
                Dim XMLDoc As New XmlDocument
                XMLDoc.XmlResolver = Nothing
                XMLDoc.LoadXml(sResult)
                Dim obj As XmlNode = XMLDoc.SelectSingleNode("user")
                Dim ID As Integer = XML.GetXMLValue(obj.SelectSingleNode("id"), XML.NodeType.TypeInteger)
                ' The profile URL is built from the username, not from the returned id.
                m_ProfileUrl = "http://www.dilogs.com/en/users/" & m_Username

                sResult = String.Format("http://www.dilogs.com/common/avatar/?{0}", ID)
                Dim ldata As Byte() = Client.DownloadData(sResult)

                Dim ms As New IO.MemoryStream(ldata)

                ' The avatar bytes are decoded into an image and shrunk to m_ProfileImageSize.
                m_ProfileImage = Tools.Graphic.GenerateThumbnail(System.Drawing.Image.FromStream(ms), m_ProfileImageSize)
            End If
        End Sub

        ''' <summary>
        ''' e.Error covers exceptions that escaped DoWork; a non-empty e.Result is an error text
        ''' that DoWork set itself.
        ''' </summary>
        Private Sub ProfileWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles ProfileWorker.RunWorkerCompleted
            If e.Error IsNot Nothing Then
                EventErrorOccurred(e.Error.Message)
            ElseIf Format.ToNormalString(e.Result) = "" Then
                EventProfileComplete()
            Else
                EventErrorOccurred(e.Result.ToString)
            End If
        End Sub

#Region "BWorker"

        ''' <summary>
        ''' Runs the job named by Command. Every branch leaves e.Result as "" on success or an error
        ''' text otherwise, and each branch stops at its first failing request.
        ''' </summary>
        Private Sub BWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
            Dim LstInteger As List(Of Long)
            Dim LstInt As List(Of Integer)

            Dim Updated As Integer
            Dim Added As Integer
            Dim Counter As Integer

            Dim Result As String

            Dim xmlDoc As New XmlDocument
            xmlDoc.XmlResolver = Nothing
            ' The nearby-site search skips the token step and sets its own user-agent header
            ' below.
            If Command <> "SearchSpot" Then
                Try
                    SetCredentials()
                Catch ex As Exception
                    ' An exception from the token fetch becomes the run's error text, and no
                    ' request is made.
                    e.Result = ex.Message
                    Exit Sub
                End Try
            End If

            Select Case Command
                Case "DownloadList"
                    BWorker.ReportProgress(0, "Download Dive List")
                    Try
                        Result = WebC.DownloadString(GetURL("listDives"))
                        e.Result = ContainsError(Result)
                    Catch ex As Exception
                        Result = ""
                        e.Result = ex.Message
                    End Try
                    If e.Result = "" Then
                        xmlDoc.LoadXml(Result)
                        ParseDiveList(xmlDoc)
                    End If
                Case "DownloadDive"
                    BWorker.ReportProgress(0, "Download Dive")
                    Try
                        ' The argument is the dive ID passed to DownloadDive, appended as the
                        ' getDive parameter.
                        Result = WebC.DownloadString(GetURL("getDive", e.Argument.ToString))
                        e.Result = ContainsError(Result)
                    Catch ex As Exception
                        Result = ""
                        e.Result = ex.Message
                    End Try
                    If e.Result = "" Then
                        xmlDoc.LoadXml(Result)
                        ' A reply whose dive element has no children is reported as a load error
                        ' instead of being parsed.
                        If Not xmlDoc.SelectSingleNode("dive").HasChildNodes Then
                            e.Result = "Error loading dive"
                        Else
                            ParseDive(xmlDoc)
                        End If
                    End If
                Case "DownloadDives"
                    ' Progress after each dive is Counter divided by Count, times 100. For
                    ' example, the third of four dives reports 75.
                    LstInteger = CType(e.Argument, List(Of Long))
                    Counter = 0
                    For Each DiveID As Long In LstInteger
                        Try
                            Result = WebC.DownloadString(GetURL("getDive", DiveID.ToString))
                            e.Result = ContainsError(Result)
                        Catch ex As Exception
                            Result = ""
                            e.Result = ex.Message
                        End Try
                        ' Stops at the first failed request; dives parsed before it stay written
                        ' to the database.
                        If e.Result <> "" Then Exit For

                        xmlDoc.LoadXml(Result)
                        If Not xmlDoc.SelectSingleNode("dive").HasChildNodes Then
                            e.Result = "Error loading dive"
                            Exit For
                        Else
                            ParseDive(xmlDoc)
                        End If
                        Counter += 1
                        BWorker.ReportProgress(CInt((Counter / LstInteger.Count) * 100), "Download Dives")
                    Next
                    If e.Result = "" Then BWorker.ReportProgress(100, "Download Complete")

                Case "UploadDive"
                    BWorker.ReportProgress(0, "Upload Dive")

                    Result = GetDiveData(CType(e.Argument, Integer))

                    ' The form body is encoded as UTF-8 bytes and posted with a form Content-Type.
                    Dim byteData As Byte() = UTF8Encoding.UTF8.GetBytes(Result)

                    WebC.Headers.Add(HttpRequestHeader.ContentType, "application/x-www-form-urlencoded")

                    Try
                        ' The reply bytes are decoded with the system default encoding.
                        Result = Encoding.Default.GetString(WebC.UploadData(GetURL("postDive"), "POST", byteData))
                        e.Result = ContainsError(Result)
                    Catch ex As Exception
                        Result = ""
                        e.Result = ex.Message
                    End Try
                    If e.Result = "" Then
                        If Result.Contains("</result>") Then
                            ' Anything after the closing </result> tag is cut off before parsing,
                            ' so trailing output does not break LoadXml.
                            Result = Result.Substring(0, Result.IndexOf("</result>") + "</result>".Length)
                            xmlDoc.LoadXml(Result)
                            ' "update" is tested before "add", so a reply text containing both
                            ' counts as an update.
                            If xmlDoc.InnerText.Contains("update") Then
                                Updated = 1
                            ElseIf xmlDoc.InnerText.Contains("add") Then
                                Added = 1
                            End If
                        End If
                    End If

                    ' The final message combines two localised texts, the second filled in with
                    ' the updated and added counts.
                    If e.Result = "" Then BWorker.ReportProgress(100, Common.lngDLL.LoadText(12038) & vbCrLf & Common.lngDLL.LoadText(21127, Updated.ToString, Added.ToString))
                Case "UploadDives"
                    BWorker.ReportProgress(0, "Upload Dives")

                    LstInt = CType(e.Argument, List(Of Integer))
                    Counter = 0
                    Added = 0
                    Updated = 0

                    ' Each dive gets the same post as UploadDive, but the counts accumulate. The
                    ' loop stops at the first error, and the counts from earlier dives are then
                    ' not reported.
                    For Each LoopID As Integer In LstInt
                        Result = GetDiveData(LoopID)



                        Dim byteData As Byte() = UTF8Encoding.UTF8.GetBytes(Result)
                        Try
                            WebC.Headers.Add(HttpRequestHeader.ContentType, "application/x-www-form-urlencoded")

                            Result = Encoding.Default.GetString(WebC.UploadData(GetURL("postDive"), "POST", byteData))
                            e.Result = ContainsError(Result)
                            If e.Result <> "" Then Exit For

                            If Result.Contains("</result>") Then
                                Result = Result.Substring(0, Result.IndexOf("</result>") + "</result>".Length)
                                xmlDoc.LoadXml(Result)
                                If xmlDoc.InnerText.Contains("update") Then
                                    Updated += 1
                                ElseIf xmlDoc.InnerText.Contains("add") Then
                                    Added += 1
                                End If
                            End If
                        Catch ex As Exception
                            e.Result = ex.Message
                            Exit For
                        End Try
                        Counter += 1
                        ' Progress follows the same Counter divided by Count rule as the batch
                        ' download.
                        BWorker.ReportProgress(CInt((Counter / LstInt.Count) * 100), "Upload Dives")
                    Next

                    If e.Result = "" Then
                        BWorker.ReportProgress(100, Common.lngDLL.LoadText(12038) & vbCrLf & Common.lngDLL.LoadText(21127, Updated.ToString, Added.ToString))
                    End If
                Case "SearchSpot"
                    Try
                        WebC.Headers.Clear()
                        WebC.Headers.Add("user-agent", m_UserAgent)
                        Result = WebC.DownloadString(GetURL("listNearbySites", e.Argument.ToString))
                        e.Result = ContainsError(Result)
                    Catch ex As Exception
                        Result = ""
                        e.Result = ex.Message
                    End Try
                    If e.Result = "" Then
                        xmlDoc.LoadXml(Result)
                        If Not xmlDoc.SelectSingleNode("dive").HasChildNodes Then
                            e.Result = "Error loading dive"
                        Else
                            ParseDive(xmlDoc)
                        End If
                    End If
            End Select
        End Sub

        Private Sub BWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
            ' The list download has no meaningful percentage, so it shows a marquee; every other
            ' message shows a block bar.
            If e.UserState.ToString = "Download Dive List" Then
                EventProgressChanged(e.ProgressPercentage, e.UserState.ToString, System.Windows.Forms.ProgressBarStyle.Marquee)
            Else
                EventProgressChanged(e.ProgressPercentage, e.UserState.ToString, System.Windows.Forms.ProgressBarStyle.Blocks)
            End If
        End Sub

        Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
            If e.Error IsNot Nothing Then
                EventErrorOccurred(e.Error.Message)
            ElseIf Format.ToNormalString(e.Result) = "" Then
                ' Command still holds the job just run, since the IsBusy guards prevent a new one
                ' from being set mid-run.
                If Command = "DownloadList" Then
                    EventDiveListComplete(Command)
                Else
                    EventTransferComplete()
                End If
            Else
                EventErrorOccurred(e.Result.ToString)
            End If
        End Sub

        ''' <summary>
        ''' Any asynchronous completion reported through the base class is treated as a finished
        ''' transfer.
        ''' </summary>
        Protected Overrides Sub AsyncComplete(ByVal Result As String)
            EventTransferComplete()
        End Sub

#End Region

    End Class
End Namespace
