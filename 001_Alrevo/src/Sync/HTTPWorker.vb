Imports System.IO
Imports System.Net
Imports System.Text

Namespace Alrevo.Sync

    ''' <summary>
    ''' Sends one HTTP request with form values and files. Setting Url starts a new request, so
    ''' RequestObject can be adjusted before SendRequest; cookies are kept from one request to the
    ''' next, so a login carries over to the following requests of the same worker.
    ''' </summary>
    Public Class HTTPWorker

        ''' <summary>
        ''' Pairs are kept in the order added and duplicate names are allowed, each becoming its own
        ''' field; the list is emptied whenever Url is set.
        ''' </summary>
        Private m_Values As New List(Of KeyValuePair(Of String, String))
        ''' <summary>
        ''' Holds field name and local path only; the file itself is read when SendRequest builds a
        ''' multipart body.
        ''' </summary>
        Private m_Files As New List(Of KeyValuePair(Of String, String))
        ''' <summary>
        ''' This one container is given to every request the Url setter creates, so cookies a
        ''' response sets are sent again on later requests of this worker.
        ''' </summary>
        Private m_Cookies As New CookieContainer

        ''' <summary>
        ''' Read only in SendRequest; any value other than Post or MultipartPost sends a GET that
        ''' carries no values and no files.
        ''' </summary>
        Public Property Type As HTTPRequestType = HTTPRequestType.Get
        Public Property RequestObject As HttpWebRequest
        Public Property ResponseText As String = ""

        Private m_Url As String
        Public Property Url As String
            Get
                Return m_Url
            End Get
            Set(value As String)
                m_Url = value
                ' Values and files are cleared here, so Url must be set before AddValue and
                ' AddFile, or the added pairs are lost.
                m_Values.Clear()
                m_Files.Clear()
                ' A new HttpWebRequest is created on each set, because one request object sends
                ' only once; RequestObject can be changed between this and SendRequest.
                RequestObject = CType(WebRequest.Create(value), HttpWebRequest)
                RequestObject.CookieContainer = m_Cookies
            End Set
        End Property

        Public Sub AddValue(Name As String, Value As String)
            m_Values.Add(New KeyValuePair(Of String, String)(Name, Value))
        End Sub

        Public Sub AddFile(Name As String, FileName As String)
            m_Files.Add(New KeyValuePair(Of String, String)(Name, FileName))
        End Sub

        Public Function SendRequest() As HttpWebResponse
            Dim Body() As Byte = Nothing

            Select Case Type
                Case HTTPRequestType.Post
                    RequestObject.Method = "POST"
                    RequestObject.ContentType = "application/x-www-form-urlencoded"
                    ' Keys and values are percent-escaped and a Nothing value is sent empty, so
                    ' ("a b", "x&y") becomes "a%20b=x%26y"; files are not sent in this mode.
                    Body = Encoding.UTF8.GetBytes(String.Join("&", m_Values.Select(Function(v) Uri.EscapeDataString(v.Key) & "=" & Uri.EscapeDataString(If(v.Value, "")))))
                Case HTTPRequestType.MultipartPost
                    ' The boundary is "----" followed by the current tick count in hexadecimal.
                    Dim Boundary As String = "----" & DateTime.Now.Ticks.ToString("x")
                    RequestObject.Method = "POST"
                    RequestObject.ContentType = "multipart/form-data; boundary=" & Boundary
                    Using ms As New MemoryStream
                        For Each v In m_Values
                            ' Each value part is a boundary line, its header, a blank line, the
                            ' raw value and a CRLF.
                            WriteText(ms, String.Format("--{0}{1}Content-Disposition: form-data; name=""{2}""{1}{1}{3}{1}", Boundary, vbCrLf, v.Key, v.Value))
                        Next
                        For Each f In m_Files
                            WriteText(ms, String.Format("--{0}{1}Content-Disposition: form-data; name=""{2}""; filename=""{3}""{1}Content-Type: application/octet-stream{1}{1}", Boundary, vbCrLf, f.Key, Path.GetFileName(f.Value)))
                            ' The whole file is read into memory; a missing file throws here,
                            ' before anything is sent.
                            Dim Data() As Byte = File.ReadAllBytes(f.Value)
                            ms.Write(Data, 0, Data.Length)
                            WriteText(ms, vbCrLf)
                        Next
                        ' The closing boundary ends in "--".
                        WriteText(ms, "--" & Boundary & "--" & vbCrLf)
                        Body = ms.ToArray
                    End Using
                Case Else
                    RequestObject.Method = "GET"
            End Select

            If Body IsNot Nothing Then
                ' ContentLength has to be set before the request stream is opened.
                RequestObject.ContentLength = Body.Length
                Using rs As Stream = RequestObject.GetRequestStream()
                    rs.Write(Body, 0, Body.Length)
                End Using
            End If

            ' GetResponse throws a WebException for error status codes, so ResponseText is then
            ' left from the previous request.
            Dim Response As HttpWebResponse = CType(RequestObject.GetResponse(), HttpWebResponse)
            ' The body is decoded as UTF-8 whatever charset the response declares; the returned
            ' response has its stream already read.
            Using sr As New StreamReader(Response.GetResponseStream(), Encoding.UTF8)
                ResponseText = sr.ReadToEnd()
            End Using
            Return Response
        End Function

        Private Shared Sub WriteText(ms As MemoryStream, Text As String)
            Dim Data() As Byte = Encoding.UTF8.GetBytes(Text)
            ms.Write(Data, 0, Data.Length)
        End Sub

    End Class

End Namespace
