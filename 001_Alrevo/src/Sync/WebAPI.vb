' Forms the base for web sync clients: it keeps login details, proxy settings, site information
' and downloaded dive data, and owns a single WebClient. The completion events of the client's
' async calls are all sent into the abstract AsyncComplete, so a derived class gets each response
' as text. Any failure, including one thrown inside AsyncComplete, is raised as ErrorOccurred.
' Progress events pass through only while ProgressActive is True, and each completion resets that
' flag. WebClientSettings replaces the client and applies the proxy settings, so it has to run
' before a request starts.
Imports System.ComponentModel

Namespace Alrevo.Sync
Public MustInherit Class WebAPI
    Implements IWebApi

    Public Event ProfileComplete()
    Public Event DiveListComplete(Result As String)
    Public Event TransferComplete()
    Public Event ErrorOccurred(Result As String)
    Public Event ProgressChanged(Percentage As Integer, Status As String, IsIndeterminate As Boolean)
    Public Enum eProxySetting
        Disabled = 0
        Auto = 1
        Manual = 2
    End Enum

    ''' <summary>
    ''' WithEvents ties the Handles methods below to whichever client this field holds, including
    ''' each new one that WebClientSettings assigns.
    ''' </summary>
    Protected WithEvents WebC As New Net.WebClient
    ''' <summary>
    ''' Controls progress reporting: progress events are forwarded only while this is True, and
    ''' every completion handler sets it back to False.
    ''' </summary>
    Protected ProgressActive As Boolean = False
    ''' <summary>
    ''' This is passed as the indeterminate flag for upload progress only; download progress always
    ''' reports False.
    ''' </summary>
    Protected ProgressIsIndeterminate As Boolean = False

    ''' <summary>
    ''' Receives the response text of whichever async call has finished. An exception thrown here is
    ''' caught by the calling handler and raised as ErrorOccurred.
    ''' </summary>
    Protected MustOverride Sub AsyncComplete(ByVal Result As String)

    Protected m_Username As String
    Public Property Username As String Implements IWebApi.Username
        Get
            Return m_Username
        End Get
        Set(value As String)
            m_Username = value
        End Set
    End Property
    Protected m_Password As String
    <PasswordPropertyText(True)>
    Public Property Password As String Implements IWebApi.Password
        Get
            Return m_Password
        End Get
        Set(value As String)
            m_Password = value
        End Set
    End Property

    Protected m_APIKey As String
    Public ReadOnly Property APIKey As String
        Get
            Return m_APIKey
        End Get
    End Property

    Protected m_APIUrl As String
    Public ReadOnly Property APIUrl As String
        Get
            Return m_APIUrl
        End Get
    End Property

    Protected m_Website As String
    Public ReadOnly Property Website As String Implements IWebApi.Website
        Get
            Return m_Website
        End Get
    End Property

    Protected m_UserAgent As String = ProgramTitle
    Public ReadOnly Property UserAgent As String
        Get
            Return m_UserAgent
        End Get
    End Property

    Protected m_LocSeperator As String = ", "
    Public Property LocSeperator As String
        Get
            Return m_LocSeperator
        End Get
        Set(value As String)
            m_LocSeperator = value
        End Set
    End Property

    Protected m_DiveTable As DataTable
    Public Property DiveTable As DataTable Implements IWebApi.DiveTable
        Get
            Return m_DiveTable
        End Get
        Set(value As DataTable)
            m_DiveTable = value
        End Set
    End Property
    Protected m_DiveResult As Alrevo.Logbook.Dive
    Public Property DiveResult As Alrevo.Logbook.Dive Implements IWebApi.DiveResult
        Get
            Return m_DiveResult
        End Get
        Set(value As Alrevo.Logbook.Dive)
            m_DiveResult = value
        End Set
    End Property
    Protected m_DiveList As New List(Of Alrevo.Logbook.Dive)
    Public Property DiveList As List(Of Alrevo.Logbook.Dive) Implements IWebApi.DiveList
        Get
            Return m_DiveList
        End Get
        Set(value As List(Of Alrevo.Logbook.Dive))
            m_DiveList = value
        End Set
    End Property
    ''' <summary>
    ''' Returns 0 instead of failing when DiveList has been set to Nothing.
    ''' </summary>
    Public ReadOnly Property DivesDownloaded As Integer Implements IWebApi.DivesDownloaded
        Get
            If IsNothing(m_DiveList) Then
                Return 0
            Else
                Return m_DiveList.Count
            End If
        End Get
    End Property

    Protected m_ProxySetting As eProxySetting = eProxySetting.Disabled
    Public Property ProxySetting As eProxySetting Implements IWebApi.ProxySetting
        Get
            Return m_ProxySetting
        End Get
        Set(value As eProxySetting)
            m_ProxySetting = value
        End Set
    End Property
    Protected m_ProxyHost As String
    Public Property ProxyHost As String Implements IWebApi.ProxyHost
        Get
            Return m_ProxyHost
        End Get
        Set(value As String)
            m_ProxyHost = value
        End Set
    End Property
    Protected m_ProxyPort As Integer
    Public Property ProxyPort As Integer Implements IWebApi.ProxyPort
        Get
            Return m_ProxyPort
        End Get
        Set(value As Integer)
            m_ProxyPort = value
        End Set
    End Property
    Protected m_ProxyUsername As String
    Public Property ProxyUsername As String Implements IWebApi.ProxyUsername
        Get
            Return m_ProxyUsername
        End Get
        Set(value As String)
            m_ProxyUsername = value
        End Set
    End Property
    Protected m_ProxyPassword As String
    Public Property ProxyPassword As String Implements IWebApi.ProxyPassword
        Get
            Return m_ProxyPassword
        End Get
        Set(value As String)
            m_ProxyPassword = value
        End Set
    End Property

    Protected m_SelectedDive As Alrevo.Logbook.Dive
    Public ReadOnly Property SelectedDive As Alrevo.Logbook.Dive Implements IWebApi.SelectedDive
        Get
            Return m_SelectedDive
        End Get
    End Property
    Protected m_ProfileImage As System.Drawing.Image
    Public ReadOnly Property ProfileImage As System.Drawing.Image Implements IWebApi.ProfileImage
        Get
            Return m_ProfileImage
        End Get
    End Property
    ''' <summary>
    ''' Defaults to 32 by 32. The property has no setter, so only derived classes can change the
    ''' size, through this field.
    ''' </summary>
    Protected m_ProfileImageSize As New System.Windows.Size(32, 32)
    Public ReadOnly Property ProfileImageSize As System.Windows.Size Implements IWebApi.ProfileImageSize
        Get
            Return m_ProfileImageSize
        End Get
    End Property
    Protected m_ProfileUrl As String
    Public ReadOnly Property ProfileUrl As String Implements IWebApi.ProfileUrl
        Get
            Return m_ProfileUrl
        End Get
    End Property
    Protected m_RegisterUrl As String
    Public ReadOnly Property RegisterUrl As String Implements IWebApi.RegisterUrl
        Get
            Return m_RegisterUrl
        End Get
    End Property
    Protected m_WebsiteName As String
    Public ReadOnly Property WebsiteName As String Implements IWebApi.WebsiteName
        Get
            Return m_WebsiteName
        End Get
    End Property
    Protected m_ErrorLog As String
    Public ReadOnly Property ErrorLog As String Implements IWebApi.ErrorLog
        Get
            Return m_ErrorLog
        End Get
    End Property


    Private Sub WebC_UploadStringCompleted(ByVal sender As Object, e As Net.UploadStringCompletedEventArgs) Handles WebC.UploadStringCompleted
        Try
            Me.ProgressActive = False
            ' Reading e.Result throws when the request failed or was cancelled. Network errors
            ' therefore also land in the Catch and reach listeners as ErrorOccurred with the
            ' exception message.
            AsyncComplete(e.Result)
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex.Message)
        End Try
    End Sub
    Private Sub WebC_DownloadStringCompleted(ByVal sender As Object, e As Net.DownloadStringCompletedEventArgs) Handles WebC.DownloadStringCompleted
        Try
            Me.ProgressActive = False
            AsyncComplete(e.Result)
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex.Message)
        End Try
    End Sub
    Private Sub WebC_UploadFileCompleted(ByVal sender As Object, e As Net.UploadFileCompletedEventArgs) Handles WebC.UploadFileCompleted
        Try
            Me.ProgressActive = False
            ' Upload results arrive as raw bytes and are decoded with Encoding.Default before they
            ' reach AsyncComplete.
            AsyncComplete(System.Text.Encoding.Default.GetString(e.Result))
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex.Message)
        End Try
    End Sub
    Private Sub WebC_UploadValuesCompleted(ByVal sender As Object, e As Net.UploadValuesCompletedEventArgs) Handles WebC.UploadValuesCompleted
        Try
            Me.ProgressActive = False
            AsyncComplete(System.Text.Encoding.Default.GetString(e.Result))
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex.Message)
        End Try
    End Sub
    Private Sub WebC_UploadProgressChanged(sender As Object, e As Net.UploadProgressChangedEventArgs) Handles WebC.UploadProgressChanged
        If Me.ProgressActive Then
            ' Updates outside 0 to 100 are dropped, so listeners only ever get a percentage in
            ' that range.
            If e.ProgressPercentage >= 0 AndAlso e.ProgressPercentage <= 100 Then
                ' UserState is the token given when the async call was started; it is turned into
                ' the status text.
                RaiseEvent ProgressChanged(e.ProgressPercentage, Converter.Format.ToNormalString(e.UserState), Me.ProgressIsIndeterminate)
            End If
        End If
    End Sub
    Private Sub WebC_DownloadProgressChanged(sender As Object, e As Net.DownloadProgressChangedEventArgs) Handles WebC.DownloadProgressChanged
        If Me.ProgressActive Then
            If e.ProgressPercentage >= 0 AndAlso e.ProgressPercentage <= 100 Then
                ' Download progress is always reported as determinate, whatever
                ' ProgressIsIndeterminate holds.
                RaiseEvent ProgressChanged(e.ProgressPercentage, Converter.Format.ToNormalString(e.UserState), False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A Visual Basic event can only be raised by the class that declares it, so derived classes
    ''' call these wrappers to notify listeners.
    ''' </summary>
    Protected Sub EventProfileComplete()
        RaiseEvent ProfileComplete()
    End Sub
    Protected Sub EventDiveListComplete(ByVal Result As String)
        RaiseEvent DiveListComplete(Result)
    End Sub
    Protected Sub EventTransferComplete()
        RaiseEvent TransferComplete()
    End Sub
    Protected Sub EventErrorOccurred(ByVal Result As String)
        RaiseEvent ErrorOccurred(Result)
    End Sub
    Protected Sub EventProgressChanged(ByVal Percentage As Integer, ByVal Status As String, ByVal IsIndeterminate As Boolean)
        RaiseEvent ProgressChanged(Percentage, Status, IsIndeterminate)
    End Sub

    Protected Sub WebClientSettings()
        ' A new client replaces the old one, so headers, proxy and credentials from an earlier
        ' request do not carry over, and WithEvents moves the handlers to the new client. Proxy
        ' properties changed after this call do not reach the client until it is called again.
        WebC = New Net.WebClient
        ' This is a process-wide setting: it turns off the Expect: 100-continue handshake for
        ' every later HTTP request in the application, not just for this client.
        Net.ServicePointManager.Expect100Continue = False

        'Proxy Settings
        Select Case m_ProxySetting
            Case eProxySetting.Disabled
                ' With no proxy, requests go directly to the server and bypass any system proxy.
                WebC.Proxy = Nothing
            Case eProxySetting.Manual
                ' With an empty host, the new client keeps its default proxy, and the credential
                ' step below is then applied to that proxy.
                If m_ProxyHost <> "" Then
                    WebC.Proxy = New Net.WebProxy(m_ProxyHost, m_ProxyPort)
                End If
                ' Credentials are set only when both the username and the password are non-empty.
                If m_ProxyUsername <> "" AndAlso m_ProxyPassword <> "" Then
                    WebC.Proxy.Credentials = New Net.NetworkCredential(m_ProxyUsername, m_ProxyPassword)
                End If
            ' Auto leaves the new client's default proxy in place.
            Case eProxySetting.Auto
                'Do nothing, probably already changed to Auto.
        End Select

    End Sub

End Class
End Namespace
