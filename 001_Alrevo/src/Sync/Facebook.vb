' Connects the application to a Facebook account through the FacebookClient of the Facebook SDK
' and posts a composed image there. A token saved in Settings is reused on construction; otherwise
' GetLoginURL builds a token login URL, and ParseLoginURL takes the token from the redirect, saves
' it and loads the user's name, timeline link and picture. GetPreview draws diving profiles on the
' left and a column of photo files on the right into one image, which PostMessage uploads as a
' JPEG and then attaches to a feed post. Results come back only through events: ShowError for
' failures, ShowLogin when the granted permissions are missing, and MessageSent on success. Logout
' revokes the app's permissions and clears the saved token.
Imports System.Windows.Media.Imaging
Imports Facebook
Imports System.IO
Imports System.Windows.Media
Imports Alrevo.Tools
Imports System.Web
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Alrevo.Sync
Public Class Facebook

    Public Event ShowLogin()
    Public Event ShowError(ByVal Message As String)
    Public Event MessageSent()

    Private Const AppID As String = "YOUR_FACEBOOK_APP_ID"
    ''' <summary>
    ''' Sent as the login scope, and also split on commas by CheckPermissions, where every entry
    ''' must be granted.
    ''' </summary>
    Private Const Permissions As String = "publish_actions,user_photos"
    ''' <summary>
    ''' CheckAlbum matches this against album names exactly, and uses it as the name when it creates
    ''' the album.
    ''' </summary>
    Private Const AlbumName As String = "Diving Log Photos"

    ''' <summary>
    ''' Replaced by a new client whenever a token is obtained, so every Graph call uses the current
    ''' token.
    ''' </summary>
    Private WithEvents fb As FacebookClient
    Private AccessToken As String
    ''' <summary>
    ''' Filled by CheckAlbum with the found or created album's id, and emptied again by Logout.
    ''' </summary>
    Private AlbumID As String

    Private m_LoggedIn As Boolean = False
    Public ReadOnly Property LoggedIn() As Boolean
        Get
            Return m_LoggedIn
        End Get
    End Property

    Private m_UserName As String = ""
    Public ReadOnly Property UserName() As String
        Get
            Return m_UserName
        End Get
    End Property

    Private m_UserImage As BitmapSource = Nothing
    Public ReadOnly Property UserImage() As BitmapSource
        Get
            Return m_UserImage
        End Get
    End Property

    Private m_UserTimeline As String
    Public ReadOnly Property UserTimeline() As String
        Get
            Return m_UserTimeline
        End Get
    End Property

    Private m_AlbumExists As Boolean = False
    Public ReadOnly Property AlbumExists() As Boolean
        Get
            Return m_AlbumExists
        End Get
    End Property

    ''' <summary>
    ''' When set, the second and third profiles are drawn as 80-pixel strips below the first
    ''' profile.
    ''' </summary>
    Public Property IncludeProfile2() As Boolean = True
    Public Property IncludeProfile3() As Boolean = True
    Public Property IncludeWebsite() As Boolean = False
    ''' <summary>
    ''' Size of the image GetPreview produces, in pixels.
    ''' </summary>
    Public Property ImageSize() As System.Windows.Size = New System.Windows.Size(1024, 540)

    ''' <summary>
    ''' The client is marked logged in before LoadUserInfo runs and is downgraded if the required
    ''' permissions are missing. Without a saved token, a client without a token is enough for
    ''' building and parsing login URLs.
    ''' </summary>
    Public Sub New()
        AlbumID = ""
        AccessToken = Settings.GetString("Sync", "FacebookToken", "")
        If AccessToken <> "" Then
            fb = New FacebookClient(AccessToken)
            m_LoggedIn = True
            LoadUserInfo()
            If Not CheckPermissions() Then
                m_LoggedIn = False
                RaiseEvent ShowLogin()
            End If
        Else
            fb = New FacebookClient
        End If

    End Sub

    ''' <summary>
    ''' With response_type "token", the access token returns in the redirect URL itself. A hosting
    ''' browser can watch for the login_success page and hand that URL to ParseLoginURL.
    ''' </summary>
    Public Function GetLoginURL() As Uri

        Dim args As New Dictionary(Of String, Object)
        args.Add("response_type", "token")
        args.Add("client_id", AppID)
        args.Add("scope", Permissions)
        args.Add("display", "popup")
        args.Add("redirect_uri", "https://www.facebook.com/connect/login_success.html")
        Return fb.GetLoginUrl(args)

    End Function

    ''' <summary>
    ''' Returns False without an event when the result is not a success, for example when the user
    ''' cancels. The token is saved and the client is rebuilt before LoadUserInfo, because /me must
    ''' be queried with the new token.
    ''' </summary>
    Public Function ParseLoginURL(ByVal LoginURL As Uri) As Boolean

        Try
            Dim fb_result As FacebookOAuthResult = fb.ParseOAuthCallbackUrl(LoginURL)
            If fb_result.IsSuccess Then
                AccessToken = fb_result.AccessToken
                Settings.SaveString("Sync", "FacebookToken", AccessToken)
                fb = New FacebookClient(AccessToken)
                m_LoggedIn = True
                LoadUserInfo()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            RaiseEvent ShowError(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing when no profile is given. Photos form a right-hand column 200 pixels wide
    ''' with each photo's aspect ratio kept, and the profiles fill the rest of the width.
    ''' </summary>
    Public Function GetPreview(ByVal Profiles As List(Of Alrevo.Controls.Profile), ByVal Photos As List(Of String)) As ImageSource
        Dim ProfileImage As ImageSource = Nothing
        Dim ProfileImage2 As ImageSource = Nothing
        Dim ProfileImage3 As ImageSource = Nothing

        Dim FinalSize As New Size(ImageSize.Width, ImageSize.Height)
        Dim ProfileWidth As Integer
        Dim PhotoWidth As Integer
        Dim MarginTop As Integer
        Dim MarginPhotos As Integer = 2
        Dim MarginProfile As Integer = 12
        Dim YRemaining As Integer
        Dim YProfile2 As Integer = 80
        Dim YProfile3 As Integer

        Dim nwImage As Bitmap
        Dim GR As Graphics
        Dim img As System.Drawing.Image = Nothing

        Dim ImageList As New List(Of System.Drawing.Image)
        Dim TotalImageHeight As Integer = 0

        Dim fntARIAL As System.Drawing.Font
        Dim sf As System.Drawing.StringFormat

        MarginTop = 7
        PhotoWidth = 200
        ' Both values start at the full height, and each 80-pixel strip is subtracted from them.
        YRemaining = FinalSize.Height
        YProfile3 = FinalSize.Height

        fntARIAL = New System.Drawing.Font("Arial", 10)
        sf = New System.Drawing.StringFormat

        ' With no photos and only the first profile wanted, that profile is rendered at the full
        ' size and no compositing happens.
        If Photos.Count = 0 AndAlso Profiles.Count > 0 AndAlso Not IncludeProfile2 AndAlso Not IncludeProfile3 Then
            Return Profiles(0).GetBitmap(New System.Windows.Size(FinalSize.Width, FinalSize.Height), False)
        ElseIf Profiles.Count = 0 Then
            Return Nothing
        End If

        ' A zero-width photo column lets the profiles take the whole width.
        If Photos.Count = 0 Then
            PhotoWidth = 0
        End If

        ' With only the main profile shown, photos start lower and the shrink step below reserves
        ' 30 pixels instead of 12.
        If Not IncludeProfile2 AndAlso Not IncludeProfile3 Then
            MarginTop = 10
            MarginProfile = 30
        End If

        ' The Finally block disposes every photo loaded so far, even when a later file fails to
        ' load or drawing throws. Image.FromFile keeps each file locked until its image is
        ' disposed.
        Try
        For Each File As String In Photos
            img = System.Drawing.Image.FromFile(File)
            ' Scaled heights are summed with rounding at each step. Example: 800x600 scales to 150
            ' and 600x800 to 266.67, giving CInt(416.67) = 417, which fits in 540.
            TotalImageHeight = CInt(TotalImageHeight + img.Height * (PhotoWidth / img.Width))
            ImageList.Add(img)
        Next

        If TotalImageHeight > FinalSize.Height Then
            ' Shrinks the column so the photos and their gaps fit the height. Example: three
            ' 400x400 photos total 600 > 540, so the width becomes CInt(200 * (540 - 12 - 4) /
            ' 600) = 175.
            PhotoWidth = CInt(PhotoWidth * ((FinalSize.Height - MarginProfile - (MarginPhotos * (Photos.Count - 1))) / TotalImageHeight))
        End If

        ' Count 0 cannot reach here, and Case Else indexes Profiles(2), so it needs at least three
        ' profiles. With two profiles, IncludeProfile3 has no effect.
        Select Case Profiles.Count
            Case 1
                ProfileWidth = FinalSize.Width - PhotoWidth
                ProfileImage = Profiles(0).GetBitmap(New System.Windows.Size(ProfileWidth, FinalSize.Height), False)
            Case 2
                If IncludeProfile2 Then
                    ProfileWidth = FinalSize.Width - PhotoWidth
                    ProfileImage2 = Profiles(1).GetBitmap(New System.Windows.Size(ProfileWidth, YProfile2), False)
                    YRemaining -= YProfile2
                End If
                ProfileWidth = FinalSize.Width - PhotoWidth
                ProfileImage = Profiles(0).GetBitmap(New System.Windows.Size(ProfileWidth, YRemaining), False)
            Case Else
                If IncludeProfile2 Then
                    ProfileWidth = FinalSize.Width - PhotoWidth
                    ProfileImage2 = Profiles(1).GetBitmap(New System.Windows.Size(ProfileWidth, YProfile2), False)
                    YRemaining -= YProfile2
                End If
                If IncludeProfile3 Then
                    ProfileWidth = FinalSize.Width - PhotoWidth
                    ProfileImage3 = Profiles(2).GetBitmap(New System.Windows.Size(ProfileWidth, YProfile2), False)
                    YRemaining -= YProfile2
                End If
                ProfileWidth = FinalSize.Width - PhotoWidth
                ' Example: with both strips included, YRemaining = 540 - 80 - 80 = 380, so the
                ' main profile is rendered (1024 - PhotoWidth) pixels wide and 380 high.
                ProfileImage = Profiles(0).GetBitmap(New System.Windows.Size(ProfileWidth, YRemaining), False)
        End Select

        nwImage = New Bitmap(FinalSize.Width, FinalSize.Height)
        GR = Graphics.FromImage(nwImage)
        GR.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        GR.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        'Fill white
        GR.FillRectangle(System.Drawing.Brushes.White, 0, 0, FinalSize.Width, FinalSize.Height)

        sf.Alignment = StringAlignment.Far

        'Profile
        If ProfileImage2 IsNot Nothing Then YProfile3 -= ProfileImage2.Height
        ' After this, YProfile3 is both the height of the main profile drawing and the top of the
        ' first strip.
        If ProfileImage3 IsNot Nothing Then YProfile3 -= ProfileImage3.Height
        ' The main profile is stretched to fill the area left of the photo column.
        Using ProfileBitmap As System.Drawing.Image = Graphic.BitmapSourceToBitmap(ProfileImage)
            GR.DrawImage(ProfileBitmap, 0, 0, FinalSize.Width - PhotoWidth, YProfile3)
        End Using
        If IncludeWebsite Then
            ' The text is right-aligned, so it ends 25 pixels left of the photo column and sits 40
            ' pixels above the strips.
            GR.DrawString("www.logbook.example", fntARIAL, System.Drawing.Brushes.DarkGray, FinalSize.Width - PhotoWidth - 25, YProfile3 - 40, sf)
        End If
        If ProfileImage2 IsNot Nothing Then
            Using ProfileBitmap2 As System.Drawing.Image = Graphic.BitmapSourceToBitmap(ProfileImage2)
                GR.DrawImage(ProfileBitmap2, 0, YProfile3, FinalSize.Width - PhotoWidth, CInt(ProfileImage2.Height))
            End Using
            ' Moves down past the second strip so the third one is drawn directly below it.
            YProfile3 += CInt(ProfileImage2.Height)
        End If
        If ProfileImage3 IsNot Nothing Then
            Using ProfileBitmap3 As System.Drawing.Image = Graphic.BitmapSourceToBitmap(ProfileImage3)
                GR.DrawImage(ProfileBitmap3, 0, YProfile3, FinalSize.Width - PhotoWidth, CInt(ProfileImage3.Height))
            End Using
        End If

        'Photos
        For Each photo As System.Drawing.Image In ImageList
            ' Each photo is scaled to the column width, and the next photo starts after its height
            ' plus the 2-pixel gap.
            Dim x As Integer = FinalSize.Width - PhotoWidth
            Dim NewW As Integer = PhotoWidth
            Dim newH As Integer = CInt(photo.Height * (NewW / photo.Width))
            GR.DrawImage(photo, x, MarginTop, PhotoWidth, newH)
            MarginTop += newH + MarginPhotos
        Next

        fntARIAL.Dispose()
        sf.Dispose()
        GR.Dispose()

        Dim Preview As ImageSource = Graphic.Bitmap2BitmapImage(nwImage)
        nwImage.Dispose()
        Return Preview
        Finally
        For Each photo As System.Drawing.Image In ImageList
            photo.Dispose()
        Next
        End Try
    End Function

    ''' <summary>
    ''' Requests the fields id, name, picture and link from /me, where the picture URL is nested
    ''' under picture.data.url. On any failure the name, link and image are cleared and ShowError is
    ''' raised, while LoggedIn is left unchanged.
    ''' </summary>
    Public Sub LoadUserInfo()
        Dim parameters As New Dictionary(Of String, Object)
        Try
            parameters.Clear()
            parameters.Add("fields", "id,name,picture,link")
            Dim UserInfo As JsonObject = CType(fb.Get("/me", parameters), JsonObject)
            m_UserName = CType(UserInfo("name"), String)
            m_UserTimeline = CType(UserInfo("link"), String)
            m_UserImage = New BitmapImage(New Uri(CType(CType(CType(UserInfo("picture"), JsonObject)("data"), JsonObject)("url"), String)))
        Catch ex As Exception
            m_UserName = ""
            m_UserTimeline = ""
            m_UserImage = Nothing
            RaiseEvent ShowError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Permissions are checked on every call, and ShowLogin is raised if they are missing. The
    ''' photo is uploaded first with no_story "true" so the upload makes no story of its own. It is
    ''' then attached by its id to a /me/feed post that carries the message.
    ''' </summary>
    Public Sub PostMessage(ByVal Message As String, ByVal Image As BitmapImage)
        Dim parameters As New Dictionary(Of String, Object)
        Dim PhotoID As String = ""
        Dim res As JsonObject
        If CheckPermissions() Then
            Try
                Dim mo As New FacebookMediaObject
                mo.FileName = "AlreVoProfile.jpg"
                mo.ContentType = "image/jpg"
                ' The image is encoded as JPEG, which matches the declared content type.
                mo.SetValue(GetBytesJPG(Image))
                parameters.Add("source", mo)
                parameters.Add("caption", Message)
                parameters.Add("no_story", "true")
                res = CType(fb.Post("/me/photos", parameters), JsonObject)
                PhotoID = CType(res("id"), String)
                ' An empty id means the upload gave no photo, so no feed post is tried.
                If PhotoID <> "" Then
                    parameters.Clear()
                    parameters.Add("object_attachment", PhotoID)
                    parameters.Add("message", Message)
                    res = CType(fb.Post("/me/feed", parameters), JsonObject)
                    If res("id") <> "" Then
                        RaiseEvent MessageSent()
                    Else
                        RaiseEvent ShowError("Could not post message.")
                    End If
                Else
                    RaiseEvent ShowError("Could not upload image.")
                End If
            Catch ex As Exception
                RaiseEvent ShowError(ex.Message)
            End Try
        Else
            RaiseEvent ShowLogin()
        End If
    End Sub

    ''' <summary>
    ''' A failed revoke call is ignored, so the local state is cleared even when Facebook cannot be
    ''' reached.
    ''' </summary>
    Public Sub Logout()
        Try
            Dim res As JsonObject = CType(fb.Delete("/me/permissions"), JsonObject)
        Catch ex As Exception

        End Try

        m_LoggedIn = False
        m_UserName = ""
        m_UserImage = Nothing
        m_AlbumExists = False
        AlbumID = ""
        AccessToken = ""
        ' Saving the empty token makes the next construction start logged out.
        Settings.SaveString("Sync", "FacebookToken", AccessToken)
    End Sub

    ''' <summary>
    ''' Counts each required permission that appears with status "granted", and returns True only
    ''' when the count equals the number required. Example: publish_actions granted and user_photos
    ''' declined gives 1 of 2, so False. Errors raise ShowError and also return False.
    ''' </summary>
    Private Function CheckPermissions() As Boolean
        Dim counter As Integer = 0
        Dim PermissionList() As String = Permissions.Split(","c)
        Dim res As JsonObject
        Dim data As JsonArray
        Try
            res = CType(fb.Get("/me/permissions"), JsonObject)
            data = CType(res("data"), JsonArray)
            For Each ps As String In PermissionList
                For Each p As JsonObject In data
                    If p("permission") = ps AndAlso p("status") = "granted" Then
                        counter += 1
                    End If
                Next
            Next
            If counter = PermissionList.Length Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            RaiseEvent ShowError(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Takes the first album whose name matches exactly and stores its id. If none matches, it
    ''' creates the album when CreateAlbum is True and stores the new id. It returns False when
    ''' nothing is found and no album is created, or when a call fails.
    ''' </summary>
    Private Function CheckAlbum(ByVal CreateAlbum As Boolean) As Boolean
        Dim parameters As New Dictionary(Of String, Object)
        Dim album As JsonObject
        Dim data As JsonArray
        Dim ID As String = ""
        Try
            parameters.Add("fields", "id,name")
            album = CType(fb.Get("/me/albums", parameters), JsonObject)
            data = CType(album("data"), JsonArray)
            For Each entry As JsonObject In data
                If entry("name") = AlbumName Then
                    ID = CType(entry("id"), String)
                    Exit For
                End If
            Next
            If ID = "" Then
                'Not found - check if we need to create it.
                If CreateAlbum Then
                    parameters.Clear()
                    parameters.Add("name", AlbumName)
                    album = CType(fb.Post("/me/albums", parameters), JsonObject)
                    AlbumID = CType(album("id"), String)
                    Return True
                Else
                    Return False
                End If
            Else
                'Found - store ID
                AlbumID = ID
                Return True
            End If
        Catch ex As Exception
            RaiseEvent ShowError(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Encodes the image as a single PNG frame into an in-memory byte array.
    ''' </summary>
    Private Function GetBytesPNG(ByVal img As BitmapImage) As Byte()
        Dim encoder As New PngBitmapEncoder
        encoder.Frames.Add(BitmapFrame.Create(img))
        Using ms As New MemoryStream
            encoder.Save(ms)
            Return ms.ToArray
        End Using
    End Function

    ''' <summary>
    ''' Same as GetBytesPNG but with JPEG encoding, and this is the form PostMessage uploads.
    ''' </summary>
    Private Function GetBytesJPG(ByVal img As BitmapImage) As Byte()
        Dim encoder As New JpegBitmapEncoder
        encoder.Frames.Add(BitmapFrame.Create(img))
        Using ms As New MemoryStream
            encoder.Save(ms)
            Return ms.ToArray
        End Using
    End Function

End Class
End Namespace
