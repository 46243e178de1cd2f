' Provides shared helpers for web and mail tasks. They launch the browser or mail client with a
' clipboard fallback, download data into memory, and validate addresses. They also pull links and
' image sources out of HTML with regular expressions, build YouTube thumbnail addresses and look
' up titles, and build proxy, user-agent and scheme values from application settings. The methods
' keep no shared state: each one works from its arguments or reads the Settings store on every
' call. Failures are handled per method, so some show a message box, some return an empty string
' or False, and WebDownload lets exceptions propagate.
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Windows

Namespace Alrevo.Tools
Public Class Web

#Region "Open Website - Create Email - Web Download"
    Public Shared Sub OpenWebsite(ByVal URL As String)
        Try
            If URL = "" Then Exit Sub
            If Not URL.ToLower.StartsWith("http://") AndAlso Not URL.ToLower.StartsWith("https://") Then URL = "http://" & URL
            Process.Start(URL)
        Catch ex As Exception
            ' If the launch throws, the URL is put on the clipboard so that the message can tell
            ' the user to paste it.
            Dim msg = "Your browser could not be started. Please open it manually and paste this URL (it has been copied to the clipboard):" & vbCrLf & vbCrLf & URL
            My.Computer.Clipboard.SetText(URL)
            MessageBox.Show(msg, "Open Website", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' The mailto: prefix makes the shell open the default mail handler; on failure the address is
    ''' copied and shown in the same way as in OpenWebsite.
    ''' </summary>
    Public Shared Sub OpenEmail(ByVal Email As String)
        Try
            If Email = "" Then Exit Sub
            Process.Start("mailto:" + Email)
        Catch ex As Exception
            Dim msg = "Your email application could not be started. Please open it manually and enter this address (it has been copied to the clipboard):" & vbCrLf & vbCrLf & Email
            My.Computer.Clipboard.SetText(Email)
            MessageBox.Show(msg, "Create Email", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Buffers the whole response before the client is disposed, so the returned stream is still
    ''' readable after the Using block and starts at position 0; network errors are not caught.
    ''' </summary>
    Public Shared Function WebDownload(ByVal URL As String) As Stream
        Using objWeb As New System.Net.WebClient()
            Dim raw As Byte() = objWeb.DownloadData(URL)
            Return New MemoryStream(raw)
        End Using
    End Function
#End Region

#Region "Is Valid Email or URL"
    ''' <summary>
    ''' Accepts a local part made of letters, digits, "_", "-" and ".". The domain is either a
    ''' bracketed numeric prefix or dotted labels, ending in 2 to 4 letters or 1 to 3 digits, with
    ''' an optional closing bracket. A Nothing argument throws from IsMatch.
    ''' </summary>
    Public Shared Function IsEmail(ByVal Email As String) As Boolean
        Dim sRegex As String = "^([a-zA-Z0-9_\-\.]+)@((\[[0-9]{1,3}\." & _
                           "[0-9]{1,3}\.[0-9]{1,3}\.)|(([a-zA-Z0-9\-]+\" & _
                           ".)+))([a-zA-Z]{2,4}|[0-9]{1,3})(\]?)$"
        Dim re As New Regex(sRegex)
        If re.IsMatch(Email) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Only absolute URIs pass; a relative path such as "docs/a.html" returns False and leaves
    ''' Result as Nothing.
    ''' </summary>
    Public Shared Function IsURI(ByVal URL As String, Optional ByRef Result As Uri = Nothing) As Boolean
        Return Uri.TryCreate(URL, UriKind.Absolute, Result)
    End Function
#End Region

#Region "Find Links and Images in HTML"
    ''' <summary>
    ''' Extracts all links from the Html
    ''' </summary>
    ''' <param name="HtmlSource">The full Html source.</param>
    ''' <param name="BaseUrl">The Base URL to add to any links needing it.</param>
    ''' <returns>Returns a List(Of String) of links.</returns>

    Public Shared Function GetLinks(ByVal HtmlSource As String, ByVal BaseUrl As String) As List(Of String)
        ' Parameter
        Dim tag_pattern As String = "<a\b[^>]*>(.*?)</a>"
        ' The lazy .*? stops at the first quote mark of either kind, so href="a" and href='a' both
        ' give a.
        Dim attr_pattern As String = "href\s*=\s*[""'].*?[""']"
        Dim matches As MatchCollection = System.Text.RegularExpressions.Regex.Matches(HtmlSource, tag_pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline)
        Dim tmplist As New List(Of String)
        For Each match As Match In matches
            ' Takes the first href in the anchor, then strips the "href=" prefix and every quote
            ' mark; an anchor without href yields an empty string.
            Dim tmp As String = System.Text.RegularExpressions.Regex.Replace(System.Text.RegularExpressions.Regex.Match(match.Value, attr_pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline).Value, "href\s*=\s*[""']", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline)
            tmp = System.Text.RegularExpressions.Regex.Replace(tmp, "[""']", "")

            ' Relative values get BaseUrl prepended with no slash added, so "page.html" with
            ' BaseUrl B becomes B & "page.html". Absolute http(s) and javascript: links are kept
            ' unchanged, and an empty value becomes BaseUrl itself.
            If Not tmp.ToLower.StartsWith("http://") AndAlso Not tmp.ToLower.StartsWith("https://") AndAlso Not tmp.ToLower.StartsWith("javascript:") Then tmp = BaseUrl & tmp
            tmplist.Add(tmp)
        Next
        Return tmplist
    End Function
    ''' <summary>
    ''' Accepts HTML as a String or a MemoryStream; any other type leaves the source empty and
    ''' returns "". Only the first double-quoted src value in the text is returned.
    ''' </summary>
    Public Shared Function GetImageSource(ByVal HtmlSource As Object) As String
        Dim strSource As String = String.Empty
        Dim retVal As String = ""
        If TypeOf (HtmlSource) Is String Then
            strSource = HtmlSource
        ElseIf TypeOf (HtmlSource) Is MemoryStream Then
            Dim memStream As MemoryStream = HtmlSource
            Dim arrByte(memStream.Length - 1) As Byte
            memStream.Read(arrByte, 0, memStream.Length)
            ' A zero second byte is read as UTF-16 little-endian text, because ASCII markup would
            ' have a character there; otherwise the bytes are decoded as ASCII.
            If arrByte(1) = 0 Then
                strSource = System.Text.Encoding.Unicode.GetString(arrByte)
            Else
                strSource = System.Text.Encoding.ASCII.GetString(arrByte)
            End If
        End If
        Dim tmpRegex As New Regex("src\s*=\s*""(.+?)""")
        Dim tmpMatch As Match = tmpRegex.Match(strSource)
        If tmpMatch.Success Then
            retVal = tmpMatch.Groups(1).Value
        End If
        Return retVal
    End Function
#End Region

#Region "YouTube Helper"
    ''' <summary>
    ''' The pattern captures the 11-character video ID from watch, embed, v/, nocookie and youtu.be
    ''' forms. Quality indexes size from 0 (default) to 4 (maxresdefault), and other values throw. A
    ''' URL that does not match returns "".
    ''' </summary>
    Public Shared Function GetYouTubeThumbnail(ByVal VideoURL As String, Optional Quality As Integer = 0) As String
        Dim size As String() = New String() {"default", "hqdefault", "mqdefault", "sddefault", "maxresdefault"}

        Dim rx = New Regex("(?:youtube(?:-nocookie)?\.com/(?:[^/]+/.+/|(?:v|e(?:mbed)?)/|.*[?&]v=)|youtu\.be/)([^""&?/\s]{11})")
        Dim tmpMatch As Match = rx.Match(VideoURL)
        Dim ThumbNail As String = ""

        If tmpMatch.Success Then
            Dim VideoID As String = tmpMatch.Groups(1).Value

            ThumbNail = String.Format("https://img.youtube.com/vi/{0}/{1}.jpg", VideoID, size(Quality))
        End If

        Return ThumbNail
    End Function

    Public Shared Function GetYouTubeTitle(VideoURL As String) As String
        Dim Title As String = ""
        Try
            Dim rx = New Regex("(?:youtube(?:-nocookie)?\.com/(?:[^/]+/.+/|(?:v|e(?:mbed)?)/|.*[?&]v=)|youtu\.be/)([^""&?/\s]{11})")
            Dim tmpMatch As Match = rx.Match(VideoURL)
            If tmpMatch.Success Then
                Dim VideoID = tmpMatch.Groups(1).Value

                Using Client As New WebClient With {.Encoding = System.Text.Encoding.UTF8}
                    ' Reads the "title" field from the public noembed service's JSON for the
                    ' video's watch address; a failed match, a network error or a parse error all
                    ' return "".
                    Title = CType(JObject.Parse(Client.DownloadString($"https://noembed.com/embed?url=https://www.youtube.com/watch?v={VideoID}"))("title"), String)
                End Using
            End If
        Catch ex As Exception

        End Try

        Return Title
    End Function
#End Region

#Region "GetProxy - GetUserAgent - GetHTTP"
    ''' <summary>
    ''' Builds the proxy from the Sync settings on every call. Disabled returns Nothing. Manual uses
    ''' ProxyHost and ProxyPort when a host is set, and adds credentials only when both the username
    ''' and the password are non-empty. Any other setting returns a WebProxy with no address.
    ''' </summary>
    Public Shared Function GetProxy() As WebProxy
        Dim Proxy As New WebProxy()
        Dim ProxySetting As Sync.WebAPI.eProxySetting = Converter.Format.ToNumericInt(Settings.GetString("Sync", "ProxySetting", "0"))
        Dim ProxyHost As String = Settings.GetString("Sync", "ProxyHost", "")
        Dim ProxyPort As Integer = Converter.Format.ToNumericInt(Settings.GetString("Sync", "ProxyPort", "0"))
        Dim ProxyUsername As String = Settings.GetString("Sync", "ProxyUsername", "")
        Dim Proxypassword As String = Settings.GetString("Sync", "ProxyPassword", "")

        Select Case ProxySetting
            Case Sync.WebAPI.eProxySetting.Disabled
                Proxy = Nothing
            Case Sync.WebAPI.eProxySetting.Manual
                Try
                    ' With an empty host the default WebProxy is kept, and credentials can still
                    ' be attached to it.
                    If ProxyHost <> "" Then Proxy = New WebProxy(ProxyHost, ProxyPort)
                    If ProxyUsername <> "" AndAlso Proxypassword <> "" Then Proxy.Credentials = New NetworkCredential(ProxyUsername, Proxypassword)
                Catch ex As Exception
                    ' On error the message is shown and the proxy built so far is returned.
                    MessageBox.Show(ex.Message, "Get Proxy", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
        End Select
        Return Proxy
    End Function

    Public Shared Function GetUserAgent() As String
        ' Uses the three-part application version (major.minor.build) and the Windows version
        ' string inside the parentheses.
        Return "AlreVo/" & My.Application.Info.Version.ToString(3) & " (" & SystemTools.GetWindowsVersion() & "; softwarevendor.example)"
    End Function

    Public Shared Function GetHTTP() As String
        ' The setting defaults to "1", so HTTPS is used unless Update/UseSSL converts to False.
        If Converter.Format.ToBoolean(Settings.GetString("Update", "UseSSL", "1")) Then
            Return "https://"
        Else
            Return "http://"
        End If
    End Function

    Public Shared Function GetRedirectURL(ID As Integer) As String
        Return "https://www.softwarevendor.example/redirect.php?ID=" & ID
    End Function

    Public Shared Function GetAlreVoURL() As String
        Return "https://www.softwarevendor.example"
    End Function

    Public Shared Function GetAlreVoEmail() As String
        Return "info@softwarevendor.example"
    End Function

    Public Shared Function GetStoreURL() As String
        Return "https://apps.microsoft.com/store/detail/STORE_APP_ID"
    End Function
#End Region

#Region "IsConnected"
    ''' <summary>
    ''' Only checks that DNS can resolve a well-known host name; any exception gives False, and the
    ''' result says nothing about whether HTTP requests will succeed.
    ''' </summary>
    Public Shared Async Function IsConnected() As Task(Of Boolean)
        Try
            Await Dns.GetHostEntryAsync("www.google.com")
            Return True
        Catch
            Return False
        End Try
    End Function
#End Region

End Class
End Namespace
