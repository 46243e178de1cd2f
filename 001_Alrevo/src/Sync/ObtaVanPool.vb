Imports Alrevo.Export

Namespace Alrevo.Sync
''' <summary>
''' Uploads the dive table to the web service in three stages: export it to an XML temp file, log in
''' with a background POST once the export finishes, then upload the file. The login reply goes to
''' AsyncComplete, which tells outcomes apart by text markers in the response. Upload depends on the
''' shared web client still holding the login response headers, so it only runs after a reply
''' containing "session!".
''' </summary>
Public Class ObtaVanPool

    Inherits WebAPI

    Private LoginUrl As String
    Private WithEvents BWorker As New ComponentModel.BackgroundWorker
    Private WithEvents clsXML As New XMLFile
    ''' <summary>
    ''' The same path is the export target and the upload source, so it should not change between
    ''' the two stages.
    ''' </summary>
    Private m_TempFile As String

    Public Property TempFile() As String
        Get
            Return m_TempFile
        End Get
        Set(ByVal value As String)
            m_TempFile = value
        End Set
    End Property

    Public Sub New()
        m_APIUrl = "http://www.obtavanpool.com/import/upload/uploader.php"
        LoginUrl = "http://www.obtavanpool.com/import/login/login.php"
        m_Website = "http://www.obtavanpool.com"
        m_RegisterUrl = m_Website
        m_ProfileUrl = m_Website
        m_WebsiteName = "Dive Log Pool"
        m_TempFile = AppDataPath & "ObtaVanPool.xml"
    End Sub

    Public Sub UploadDives()

        EventProgressChanged(0, lngDLL.LoadText(12032), ProgressBarStyle.Blocks)
        ProgressStyle = ProgressBarStyle.Blocks
        WebClientSettings()
        clsXML.ExportFile = m_TempFile
        clsXML.DiveTable = m_DiveTable
        clsXML.Export()

    End Sub

    Private Sub clsXML_ExportProgress(ByVal Progress As Integer, ByVal Message As String) Handles clsXML.ExportProgress

        EventProgressChanged(Progress, Message, ProgressBarStyle.Blocks)

    End Sub

    Private Sub clsXML_ExportComplete() Handles clsXML.ExportComplete

        EventProgressChanged(0, lngDLL.LoadText(12032), ProgressBarStyle.Marquee)

        ' RunWorkerAsync throws if the worker is still busy, so a second export finishing during a
        ' login starts no new login.
        If BWorker.IsBusy = False Then
            BWorker.RunWorkerAsync()
        End If

    End Sub
#Region "Login"
    Private Sub BWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork

        Dim oValues As New Specialized.NameValueCollection

        oValues.Add("username", m_Username)
        oValues.Add("password", m_Password)

        WebC.Headers.Add("user-agent", m_UserAgent)

        Try
            Dim Data = WebC.UploadValues(New Uri(LoginUrl), "POST", oValues)
            ' Bytes are decoded with the system default code page; the text reaches
            ' RunWorkerCompleted as e.Result.
            e.Result = System.Text.Encoding.Default.GetString(Data)
        Catch ex As Exception
            ' Rethrowing lets the BackgroundWorker put the exception in e.Error, so
            ' RunWorkerCompleted reports it instead of a result.
            Throw
        End Try

    End Sub

    Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted

        If e.Error IsNot Nothing Then
            EventErrorOccurred(e.Error.Message)
        Else
            AsyncComplete(e.Result.ToString)
        End If

    End Sub

    Private Sub Upload()

        ProgressActive = True

        ' The cookie comes from the login response still held by the web client; sending it back
        ' keeps the upload in that session.
        Dim Cookie As String = WebC.ResponseHeaders("Set-Cookie")

        WebC.Headers.Add(Net.HttpRequestHeader.Cookie, Cookie)
        WebC.Headers.Add("user-agent", m_UserAgent)

        Try
            WebC.UploadFileAsync(New Uri(m_APIUrl), "POST", m_TempFile, lngDLL.LoadText(12033))
        Catch ex As Exception
            EventErrorOccurred(ex.Message)
        End Try

    End Sub

#End Region

    Protected Overrides Sub AsyncComplete(ByVal Result As String)

        Dim Inserts As Integer
        Dim Updates As Integer

        If Result.Contains("session!") Then
            EventProgressChanged(0, lngDLL.LoadText(12033), ProgressBarStyle.Blocks)
            Upload()
        ElseIf Result.Contains("Incorrect") Then
            EventErrorOccurred(lngDLL.LoadText(21502))
        ElseIf Result.Contains("SAVED") OrElse Result.Contains("UPDATED") Then

            ' Splitting on a char array breaks at each of '<', 'b', 'r' and '>' separately, not at
            ' the tag. For "Wreck SAVED<br>Reef UPDATED" this gives "W", "eck SAVED", empty pieces
            ' and "Reef UPDATED". Since neither marker contains those characters, this still
            ' counts Inserts 1 and Updates 1.
            Dim Arr As String() = Result.Split("<br>".ToCharArray)

            For Each Itm As String In Arr
                If Itm.EndsWith("SAVED") Then
                    Inserts += 1
                ElseIf Itm.EndsWith("UPDATED") Then
                    Updates += 1
                End If
            Next

            Result = lngDLL.LoadText(12038) + ControlChars.CrLf
            Result += lngDLL.LoadText(21127, Updates.ToString, Inserts.ToString)

            EventProgressChanged(100, Result, ProgressBarStyle.Blocks)
            EventTransferComplete()
        Else
            ' Any other reply is shown unchanged at full progress and treated as finished.
            EventProgressChanged(100, Result, ProgressBarStyle.Blocks)
            EventTransferComplete()
        End If

    End Sub

End Class
End Namespace
