Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Tasks
Imports Alrevo.Sync

' Job: web logbooks (Obtavans upload, Uemis login and lists) send their requests through HTTPWorker,
' set up as those callers do (no keep-alive).
Public Class SyncHTTPWorkerTests

    ''' <summary>Answers each request with its method, content type, cookie and body.</summary>
    Private Shared Function Serve(Count As Integer, ByRef Url As String) As Task
        ' Binding to port 0 lets the system pick a free port; the listener is stopped at once so
        ' HttpListener can take that port.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim Port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim h As New HttpListener
        Url = String.Format("http://127.0.0.1:{0}/", Port)
        h.Prefixes.Add(Url)
        ' The listener starts before the Task is returned, so a request sent right away already
        ' has a listener.
        h.Start()
        Return Task.Run(Sub()
                            For i = 1 To Count
                                ' GetContext blocks until the next request; after Count requests
                                ' the listener stops and the Task ends, which Server.Wait checks.
                                Dim c = h.GetContext()
                                Dim Body As String = New StreamReader(c.Request.InputStream, Encoding.UTF8).ReadToEnd()
                                ' Each answer sets a session cookie, so a later request shows
                                ' whether the client sends it back.
                                c.Response.SetCookie(New Cookie("session", "s1", "/"))
                                ' The answer joins the fields with '|', and the tests split on it:
                                ' 0 method, 1 content type, 2 Cookie header, 3 body.
                                Dim Answer = Encoding.UTF8.GetBytes(c.Request.HttpMethod & "|" & c.Request.ContentType & "|" & c.Request.Headers("Cookie") & "|" & Body)
                                ' The length is set before writing, so the response is sent with
                                ' Content-Length and not chunked.
                                c.Response.ContentLength64 = Answer.Length
                                c.Response.OutputStream.Write(Answer, 0, Answer.Length)
                                c.Response.Close()
                            Next
                            h.Stop()
                        End Sub)
    End Function

    <Fact>
    Public Sub FormPostEncodesValuesAndKeepsTheLoginCookie()
        ' Serve fills the Url in through its ByRef parameter.
        Dim Url As String = Nothing
        Dim Server = Serve(2, Url)
        Dim http As New HTTPWorker

        http.Url = Url & "user/login"
        http.Type = HTTPRequestType.Post
        ' KeepAlive is off, so each request opens its own connection.
        http.RequestObject.KeepAlive = False
        http.AddValue("Login", "a b&c")
        http.AddValue("Password", "ä=1")
        Assert.Equal(HttpStatusCode.OK, http.SendRequest().StatusCode)
        Dim Parts = http.ResponseText.Split("|"c)
        Assert.Equal("POST", Parts(0))
        Assert.StartsWith("application/x-www-form-urlencoded", Parts(1))
        ' Encoding traced: space gives %20, & gives %26, ä as UTF-8 bytes C3 A4 gives %C3%A4, =
        ' gives %3D, and the pairs are joined by &.
        Assert.Equal("Login=a%20b%26c&Password=%C3%A4%3D1", Parts(3))

        ' A new Url starts a new request without the old values, but with the session cookie.
        http.Url = Url & "list"
        ' RequestObject belongs to the new request, so Type and KeepAlive are set again.
        http.Type = HTTPRequestType.Post
        http.RequestObject.KeepAlive = False
        http.AddValue("Login", "x")
        http.SendRequest()
        Parts = http.ResponseText.Split("|"c)
        ' The cookie from the first response is expected back, while the body holds only the new
        ' value.
        Assert.Contains("session=s1", Parts(2))
        Assert.Equal("Login=x", Parts(3))
        ' The Wait confirms the server got both requests and ended.
        Assert.True(Server.Wait(10000))
    End Sub

    <Fact>
    Public Sub MultipartPostSendsValuesAndTheFile()
        Dim Url As String = Nothing
        ' The server answers this single request.
        Dim Server = Serve(1, Url)
        Dim TempFile = Path.Combine(Path.GetTempPath(), "upload" & Guid.NewGuid.ToString("N") & ".zip")
        File.WriteAllText(TempFile, "ZIPDATA")
        Try
            Dim http As New HTTPWorker
            http.Url = Url
            http.Type = HTTPRequestType.MultipartPost
            http.RequestObject.KeepAlive = False
            http.AddValue("user", "diver")
            http.AddFile("userfile", TempFile)
            http.SendRequest()

            Dim Parts = http.ResponseText.Split("|"c)
            Assert.StartsWith("multipart/form-data; boundary=", Parts(1))
            ' The boundary is read from the Content-Type header, so the closing line of the body
            ' can be checked.
            Dim Boundary = Parts(1).Substring(Parts(1).IndexOf("=") + 1)
            Dim Body = Parts(3)
            Assert.Contains("Content-Disposition: form-data; name=""user""" & vbCrLf & vbCrLf & "diver" & vbCrLf, Body)
            Assert.Contains("name=""userfile""; filename=""" & Path.GetFileName(TempFile) & """", Body)
            ' The file's bytes follow the blank line after its part headers, and the last part
            ' ends with the boundary plus "--".
            Assert.Contains(vbCrLf & vbCrLf & "ZIPDATA" & vbCrLf & "--" & Boundary & "--", Body)
        Finally
            File.Delete(TempFile)
        End Try
        ' The server is awaited after the temp file is gone, so a failed request still deletes the
        ' file.
        Assert.True(Server.Wait(10000))
    End Sub

End Class
