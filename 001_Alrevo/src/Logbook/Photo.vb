' Represents one picture or media entry of the logbook. Its path can be relative to the logbook
' folder, absolute, an http(s) URL or a YouTube link, and is resolved through GetAbsolutePath on
' each use. The shared classifiers (online photo, YouTube, photo extension, video extension) pick
' the route to an image. Online sources are first downloaded into AppCachePath by
' DownloadOnlinePhoto. Depending on the caller, the result is a WPF thumbnail raised through
' PropertyChanged, a full image or bitmap, or a file path in the cache. The thumbnail loaders
' delete their downloaded file afterwards; the other getters leave their downloads in the cache.
Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Alrevo.Common
Imports Alrevo.Converter
Imports Alrevo.Tools

Namespace Alrevo.Logbook
    ''' <summary>
    ''' The class holds an image (Photo).
    ''' The class implements the IComparable interface.
    ''' </summary>
    Public Class Photo
        Implements IComparable
        Implements INotifyPropertyChanged

        ' Attributes
        Private m_ID As Integer
        ''' <summary>
        ''' May be relative to the logbook folder, absolute, or a URL. Every classification check
        ''' and path resolution starts from this value.
        ''' </summary>
        Private m_Path As String
        Private m_Description As String
        ''' <summary>
        ''' Holds either an image given to a constructor or a thumbnail set by LoadThumb or
        ''' LoadShellThumb.
        ''' </summary>
        Private m_PhotoImage As BitmapSource
        Private m_Changed As Boolean = False ' Flag to indicate that the photo was added
        ''' <summary>
        ''' Set to True only after a thumbnail decode succeeds and never reset. A failed load leaves
        ''' it False.
        ''' </summary>
        Private m_ThumbLoaded As Boolean = False

        Public Property ID() As Integer
            Get
                Return m_ID
            End Get
            Set(Value As Integer)
                m_ID = Value
            End Set
        End Property
        Public Property Path() As String
            Get
                Return m_Path
            End Get
            Set(Value As String)
                m_Path = Value
            End Set
        End Property
        Public Property Description() As String
            Get
                Return m_Description
            End Get
            Set(Value As String)
                m_Description = Value
            End Set
        End Property
        Public Property PhotoImage() As BitmapSource
            Get
                Return m_PhotoImage
            End Get
            Set(Value As BitmapSource)
                m_PhotoImage = Value
            End Set
        End Property
        Public Property Changed() As Boolean
            Get
                Return m_Changed
            End Get
            Set(Value As Boolean)
                m_Changed = Value
            End Set
        End Property
        Public ReadOnly Property AbsolutePath() As String
            Get
                ' Resolved on every read, so changing the logbook file changes where a relative
                ' path points.
                Return GetAbsolutePath(m_Path)
            End Get
        End Property
        Public ReadOnly Property Filename() As String
            Get
                Dim strRet As String
                ' A YouTube link has no file name, so a fixed label is shown instead.
                If IsYouTubeVideo() Then
                    strRet = "YouTube"
                Else
                    strRet = File.FileOnly(AbsolutePath)
                End If
                Return strRet
            End Get
        End Property
        Public ReadOnly Property ThumbLoaded() As Boolean
            Get
                Return m_ThumbLoaded
            End Get
        End Property

        ''' <summary>
        ''' Constructor 1.
        ''' </summary>
        Public Sub New()
            ' Empty strings keep the path helpers below working on a fresh object, because they
            ' call ToLower and Contains on the path.
            m_Path = ""
            m_Description = ""
        End Sub

        ''' <summary>
        ''' Constructor 2.
        ''' </summary>
        Public Sub New(ByVal pID As Integer, ByVal pPath As String, ByVal pDescription As String)
            m_ID = pID
            m_Path = pPath
            m_Description = pDescription
        End Sub

        ''' <summary>
        ''' Constructor 3.
        ''' </summary>
        Public Sub New(ByVal pID As Integer, ByVal pPath As String, ByVal pDescription As String, ByVal pChanged As Boolean)
            m_ID = pID
            m_Path = pPath
            m_Description = pDescription
            m_Changed = pChanged
        End Sub

        ''' <summary>
        ''' Constructor 4.
        ''' </summary>
        Public Sub New(ByVal pImage As ImageSource, ByVal pDescription As String)
            m_PhotoImage = pImage
            m_Description = pDescription
        End Sub

        Public Sub New(ByVal pPath As String, ByVal pImage As ImageSource)
            m_Path = pPath
            m_PhotoImage = pImage
        End Sub

        Public Sub New(ByVal pPath As String, ByVal pImage As ImageSource, ByVal pDescription As String)
            m_Path = pPath
            m_PhotoImage = pImage
            m_Description = pDescription
        End Sub

        Public Sub New(ByVal pPath As String)
            m_Path = pPath
        End Sub

        ''' <summary>
        ''' Raised only by the two thumbnail loaders, with the name PhotoImage. The property setters
        ''' raise nothing.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Decodes the image at reduced size. GDI+ is opened only to read its orientation and DPI.
        ''' The longer side is decoded to ImageWidth times DPI/96, with the factor never below 1.
        ''' For ImageWidth 200, a 300-dpi landscape image gets DecodePixelWidth 625, and a 72-dpi
        ''' one gets 200.
        ''' </summary>
        Public Sub LoadThumb(ImageWidth As Integer)
            Dim strPath As String = AbsolutePath

            ' Check if this is an online photo
            If IsOnlinePhoto() Then
                ' Its an online photo, download the thumbnail
                If IsYouTubeVideo() Then
                    ' A YouTube link is first turned into a thumbnail URL, which is then
                    ' downloaded like any online photo. The cache name is the tick count, so each
                    ' call downloads again.
                    strPath = Web.GetYouTubeThumbnail(strPath, 2)
                End If
                strPath = DownloadOnlinePhoto(strPath, Date.Now.Ticks)
            End If

            ' A failed download returns the URL itself, which is not an existing file. In that
            ' case nothing is decoded and no event is raised.
            If IO.File.Exists(strPath) Then
                Try
                    Dim WPFImage As New BitmapImage()
                    ' Create GDI+ image
                    Dim GDIImage As System.Drawing.Image = System.Drawing.Image.FromFile(strPath)

                    WPFImage.BeginInit()
                    ' Set the View size
                    If GDIImage.Height > GDIImage.Width Then
                        ' High image
                        WPFImage.DecodePixelHeight = ImageWidth * Math.Max(GDIImage.VerticalResolution / 96.0, 1.0)
                    Else
                        ' Wide image
                        WPFImage.DecodePixelWidth = ImageWidth * Math.Max(GDIImage.HorizontalResolution / 96.0, 1.0)
                    End If
                    ' OnLoad reads the whole file during EndInit, so no handle stays open and the
                    ' Finally block can delete a downloaded file. Freeze lets the image be used
                    ' from other threads.
                    WPFImage.CacheOption = BitmapCacheOption.OnLoad
                    WPFImage.UriSource = New Uri(strPath)
                    WPFImage.EndInit()
                    WPFImage.Freeze()
                    GDIImage.Dispose()

                    m_PhotoImage = WPFImage
                    m_ThumbLoaded = True
                Catch ex As Exception
                Finally
                    ' Runs even when decoding threw, so bound views refresh either way. Only
                    ' downloaded copies are deleted; local files are never touched.
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PhotoImage"))
                    If IsOnlinePhoto() Then
                        IO.File.Delete(strPath)
                    End If
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Follows the same download and cleanup steps as LoadThumb, but lets the Windows shell
        ''' produce the thumbnail. Formats GDI+ cannot open can still get a picture this way.
        ''' </summary>
        Public Sub LoadShellThumb()
            Dim strPath As String = AbsolutePath

            ' Check if this is an online photo
            If IsOnlinePhoto() Then
                ' Its an online photo, download the thumbnail
                If IsYouTubeVideo() Then
                    strPath = Web.GetYouTubeThumbnail(strPath, 2)
                End If
                strPath = DownloadOnlinePhoto(strPath, Date.Now.Ticks)
            End If

            If IO.File.Exists(strPath) Then
                Try
                    Dim BitmapSource As ImageSource

                    Using ShellFile = Microsoft.WindowsAPICodePack.Shell.ShellFile.FromFilePath(strPath)
                        BitmapSource = ShellFile.Thumbnail.BitmapSource
                        ' Frozen while the ShellFile is still open, so the image can be used after
                        ' disposal and from other threads.
                        BitmapSource.Freeze()
                    End Using
                    m_PhotoImage = BitmapSource
                    m_ThumbLoaded = True
                Catch ex As Exception
                Finally
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PhotoImage"))
                    If IsOnlinePhoto() Then
                        IO.File.Delete(strPath)
                    End If
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Checks in order: a YouTube link loads its thumbnail directly, and an existing local
        ''' photo loads in full. Otherwise an online photo is downloaded. The first page is rendered
        ''' for a PDF, and anything else gets the shell's extra-large thumbnail. MaxSize affects
        ''' only the PDF case.
        ''' </summary>
        Public Function GetImageSource(Optional MaxSize As Integer = 1000) As BitmapSource
            Try
                Dim strPath As String

                strPath = AbsolutePath

                ' Check if this is a YouTube video
                If IsYouTubeVideo() Then
                    ' Its a YouTube Video, get the midsize thumbnail
                    Return SystemTools.GetImageFromFile(Web.GetYouTubeThumbnail(strPath, 4))
                Else
                    ' Check for a normal image
                    If IsPhoto() AndAlso Exists(strPath) Then
                        ' A local photo that is missing falls through. File.Exists then fails and
                        ' the result is Nothing.
                        Return SystemTools.GetImageFromFile(strPath)
                    End If
                End If

                ' Check for online photo
                If IsOnlinePhoto() Then
                    ' Its an online photo, download it
                    strPath = DownloadOnlinePhoto(strPath, Date.Now.Ticks)
                End If

                If IO.File.Exists(strPath) Then
                    ' Check if it is a PDF file
                    If strPath.ToLower.EndsWith(".pdf") Then
                        Using p As New DevExpress.Pdf.PdfDocumentProcessor
                            p.LoadDocument(strPath)
                            ' Renders page 1 with its longer edge MaxSize pixels long, then
                            ' converts the GDI bitmap for WPF.
                            Return Graphic.Bitmap2BitmapImage(p.CreateBitmap(1, MaxSize))
                        End Using
                    End If

                    Using ShellFile = Microsoft.WindowsAPICodePack.Shell.ShellFile.FromFilePath(strPath)
                        Return ShellFile.Thumbnail.ExtraLargeBitmapSource
                    End Using
                Else
                    ' Nothing found, return Nothing
                    Return Nothing
                End If
            Catch ex As Exception
                ' Any failure gives Nothing, so callers must handle Nothing, not an exception.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Online photos are downloaded to a cache file named by TempFileName and the tick count,
        ''' so each call gets its own download.
        ''' </summary>
        Public Function GetImage(Optional TempFileName As String = "TempPhoto", Optional MaxSize As Integer = 1000) As System.Drawing.Image
            ' Unlike GetImageSource, the YouTube thumbnail is downloaded to the cache first. HEIC
            ' is excluded from the direct GDI+ load, so HEIC files take the shell thumbnail route.
            ' The downloaded file is left in the cache.
            Try
                Dim strPath As String = AbsolutePath

                If IsYouTubeVideo() Then
                    ' Its a YouTube Video, get the midsize thumbnail
                    strPath = DownloadOnlinePhoto(Web.GetYouTubeThumbnail(strPath, 4), TempFileName & Date.Now.Ticks)
                Else
                    If IsOnlinePhoto() Then
                        ' Its an online photo, download it
                        strPath = DownloadOnlinePhoto(strPath, TempFileName & Date.Now.Ticks)
                    End If
                End If

                If IO.File.Exists(strPath) Then
                    ' Check for a normal image
                    If IsPhoto(strPath, False) Then
                        ' Image.FromFile keeps the file locked until the returned image is
                        ' disposed. The caller owns the image and must dispose it.
                        Dim img As System.Drawing.Image = System.Drawing.Image.FromFile(strPath)
                        ' Turns the pixels to match the EXIF orientation tag, so the image shows
                        ' upright.
                        Graphic.ExifRotate(img)
                        Return img
                    End If

                    ' Check if it is a PDF file
                    If strPath.ToLower.EndsWith(".pdf") Then
                        Using p As New DevExpress.Pdf.PdfDocumentProcessor
                            p.LoadDocument(strPath)
                            ' The bitmap is returned from inside the Using block, so it outlives
                            ' the disposed PDF processor.
                            Return p.CreateBitmap(1, MaxSize)
                        End Using
                    End If

                    Using shellFile = Microsoft.WindowsAPICodePack.Shell.ShellFile.FromFilePath(strPath)
                        Return shellFile.Thumbnail.ExtraLargeBitmap
                    End Using
                Else
                    ' Nothing found, return Nothing
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Follows the same routes as GetImage but returns a Bitmap. The constructor also locks the
        ''' source file until the bitmap is disposed.
        ''' </summary>
        Public Function GetBitmap(Optional TempFileName As String = "TempPhoto", Optional MaxSize As Integer = 1000) As System.Drawing.Bitmap
            Try
                Dim strPath As String = AbsolutePath

                If IsYouTubeVideo() Then
                    ' Its a YouTube Video, get the midsize thumbnail
                    strPath = DownloadOnlinePhoto(Web.GetYouTubeThumbnail(strPath, 4), TempFileName & Date.Now.Ticks)
                Else
                    If IsOnlinePhoto() Then
                        ' Its an online photo, download it
                        strPath = DownloadOnlinePhoto(strPath, TempFileName & Date.Now.Ticks)
                    End If
                End If

                If IO.File.Exists(strPath) Then
                    ' Check for a normal image
                    If IsPhoto(strPath, False) Then
                        Dim bmp As System.Drawing.Bitmap = New System.Drawing.Bitmap(strPath)
                        Graphic.ExifRotate(bmp)
                        Return bmp
                    End If

                    ' Check if it is a PDF file
                    If strPath.ToLower.EndsWith(".pdf") Then
                        Using p As New DevExpress.Pdf.PdfDocumentProcessor
                            p.LoadDocument(strPath)
                            Return p.CreateBitmap(1, MaxSize)
                        End Using
                    End If

                    Using shellFile = Microsoft.WindowsAPICodePack.Shell.ShellFile.FromFilePath(strPath)
                        Return shellFile.Thumbnail.ExtraLargeBitmap
                    End Using
                Else
                    ' Nothing found, return Nothing
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Function GetImageFile(TempFileName As String, Optional MaxSize As Integer = 1000) As String
            ' Passes the stored, possibly relative path. The shared overload resolves it itself.
            Return GetImageFile(m_Path, TempFileName, MaxSize)
        End Function

        ''' <summary>
        ''' Returns a zero TimeSpan for files that are not videos, when the property is missing, or
        ''' on any error.
        ''' </summary>
        Public Function GetVideoDuration() As TimeSpan
            GetVideoDuration = New TimeSpan

            Try
                If IsVideo() Then
                    Using ShellFile = Microsoft.WindowsAPICodePack.Shell.ShellFile.FromFilePath(AbsolutePath)
                        Dim media As ULong? = ShellFile.Properties.System.Media.Duration.Value

                        If media.HasValue AndAlso media > 0 Then
                            ' The shell reports duration in 100-nanosecond units. For example,
                            ' 900,000,000 divided by 10,000,000 is 90 seconds, which gives 1:30.
                            Dim seconds As Double? = media / 10000000
                            GetVideoDuration = TimeSpan.FromSeconds(seconds)
                        End If
                    End Using
                End If
            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' Online photos return the default Date. Photos use the EXIF original date, and other
        ''' files use the last write time.
        ''' </summary>
        Public Function GetDate() As Date
            GetDate = New Date

            If Not IsOnlinePhoto() Then
                If IsPhoto() Then
                    Using exif As New Exif(AbsolutePath)
                        GetDate = exif.DateTimeOriginal
                    End Using
                Else
                    GetDate = IO.File.GetLastWriteTime(AbsolutePath)
                End If
            End If
        End Function

        ''' <summary>
        ''' Implementation of the ICompare interface. Necessary to sort photos.
        ''' </summary>
        ''' <param name="obj">Another photo object.</param>
        ''' <returns>
        ''' Returns -1 when the ID of this photo is less than the ID of the other photo.
        ''' Returns 0 when both IDs are equal.
        ''' Returns 1 when the ID of this photo is greater than the ID of the other photo.
        ''' </returns>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim obj2 As Photo

            If TypeOf obj Is Photo Then
                obj2 = CType(obj, Photo)
                ' Sorting uses only the ID, so two photos with the same ID compare equal even if
                ' their paths differ.
                CompareTo = m_ID.CompareTo(obj2.m_ID)
            Else
                Throw New ArgumentException("Object is not a DivePhoto")
            End If
        End Function

        ''' <summary>
        ''' Method returns the path of the photo.
        ''' </summary>
        ''' <returns>Path.</returns>
        Public Overloads Overrides Function ToString() As String
            Return m_Path
        End Function

        Public Function IsAbsolutePath() As Boolean
            Return IsAbsolutePath(m_Path)
        End Function

        Public Function IsRelativePath() As Boolean
            Return IsRelativePath(m_Path)
        End Function

        Public Function IsOnlinePhoto() As Boolean
            Return IsOnlinePhoto(m_Path)
        End Function

        Public Function IsYouTubeVideo() As Boolean
            Return IsYouTubeVideo(m_Path)
        End Function

        Public Function IsPhoto(Optional IncludeHeic As Boolean = True) As Boolean
            Return IsPhoto(m_Path, IncludeHeic)
        End Function

        Public Function IsVideo() As Boolean
            Return IsVideo(m_Path)
        End Function

        Public Function Exists() As Boolean
            Return Exists(m_Path)
        End Function

        Public Shared Function GetRelativePath(Path As String) As String
            If Path <> "" AndAlso IsAbsolutePath(Path) AndAlso Not Path.StartsWith("file:///") AndAlso Not IsOnlinePhoto(Path) Then
                Try
                    ' The trailing backslash makes the logbook folder count as a directory in the
                    ' relative path calculation.
                    Return File.MakeRelativePath(File.PathOnly(LogFile) & "\", Path)
                Catch e As Exception
                    Return Path
                End Try
            Else
                Return Path
            End If
        End Function

        Public Shared Function GetAbsolutePath(Path As String) As String
            ' If the logbook folder is C:\Logs, "..\Pics\a.jpg" combines to C:\Logs\..\Pics\a.jpg,
            ' and GetFullPath normalizes that to C:\Pics\a.jpg.
            If Path <> "" AndAlso IsRelativePath(Path) AndAlso Not Path.StartsWith("file:///") AndAlso Not IsOnlinePhoto(Path) Then
                Try
                    Return IO.Path.GetFullPath(IO.Path.Combine(File.PathOnly(LogFile), Path))
                Catch e As Exception
                    Return Path
                End Try
            Else
                Return Path
            End If
        End Function

        ''' <summary>
        ''' An empty path follows the UseRelativePath setting, and online photo URLs count as
        ''' absolute. IsRelativePath returns exactly the opposite for every input.
        ''' </summary>
        Public Shared Function IsAbsolutePath(Path As String) As Boolean
            If Path = "" Then
                Return Not Common.UseRelativePath
            Else
                If IsOnlinePhoto(Path) Then
                    Return True
                Else
                    Return File.IsPathFullyQualified(Path)
                End If
            End If
        End Function

        Public Shared Function IsRelativePath(Path As String) As Boolean
            If Path = "" Then
                Return Common.UseRelativePath
            Else
                If IsOnlinePhoto(Path) Then
                    Return False
                Else
                    Return Not File.IsPathFullyQualified(Path)
                End If
            End If
        End Function

        Public Shared Function IsOnlinePhoto(Path As String) As Boolean
            ' The scheme test ignores case. YouTube links are excluded, so a path is never both an
            ' online photo and a YouTube video.
            If Path.ToLower.StartsWith("http://") OrElse Path.ToLower.StartsWith("https://") Then
                Return Not IsYouTubeVideo(Path)
            Else
                Return False
            End If
        End Function

        Public Shared Function IsYouTubeVideo(Path As String) As Boolean
            ' Matches the text anywhere in the path, including local file paths, not only in URLs.
            Return Path.ToLower.Contains("youtube") Or Path.ToLower.Contains("youtu.be")
        End Function

        Public Shared Function IsPhoto(Path As String, Optional IncludeHeic As Boolean = True) As Boolean
            ' The extension is taken from the last dot, including the dot, in lower case:
            ' "C:\a.b\IMG.JPG" gives ".jpg". For "C:\a.b\file" the text is ".b\file", which
            ' matches no extension.
            If Not Path.Contains(".") Then Return False
            Dim extension As String = (Path.Substring(Path.LastIndexOf("."))).ToLower()

            Return Graphic.GetImageExtensions(False, "", True, IncludeHeic).Contains(extension)
        End Function

        Public Shared Function IsVideo(Path As String) As Boolean
            If Not Path.Contains(".") Then Return False
            Dim extension As String = (Path.Substring(Path.LastIndexOf("."))).ToLower()

            Return Graphic.GetVideoExtensions(False, "").Contains(extension)
        End Function

        ''' <summary>
        ''' The cache file name is AppCachePath, then TempFileName, then the URL's extension. An
        ''' existing file with that name is reused without downloading. On failure the URL itself is
        ''' returned, so callers' File.Exists checks fail and they report nothing found.
        ''' </summary>
        Public Shared Function DownloadOnlinePhoto(ByVal URL As String, ByVal TempFileName As String) As String
            Dim WebClient As New Net.WebClient
            Dim TempPath As String

            Try
                TempPath = AppCachePath & TempFileName & IO.Path.GetExtension(URL)

                If IO.File.Exists(TempPath) Then
                    Return TempPath
                End If

                WebClient.DownloadFile(URL, TempPath)
                WebClient.Dispose()
            Catch ex As Exception
                TempPath = URL
            End Try
            Return TempPath
        End Function

        ''' <summary>
        ''' Returns a file path that can be shown. An unrotated local photo returns its own path,
        ''' and a YouTube thumbnail returns its downloaded file. Rotated photos, PDF pages and shell
        ''' thumbnails are saved as JPEG into AppCachePath under TempFileName. Errors give an empty
        ''' string.
        ''' </summary>
        Public Shared Function GetImageFile(ByVal Path As String, ByVal TempFileName As String, Optional MaxSize As Integer = 1000) As String
            Try
                Dim strPath As String

                strPath = GetAbsolutePath(Path)

                ' Check if this is an online photo
                If IsYouTubeVideo(strPath) Then
                    ' Its a YouTube Video, get the midsize thumbnail
                    strPath = DownloadOnlinePhoto(Web.GetYouTubeThumbnail(strPath, 4), TempFileName)
                    If IO.File.Exists(strPath) Then
                        Return strPath
                    End If
                ElseIf IsOnlinePhoto(strPath) Then
                    ' Its an online photo, download it
                    strPath = DownloadOnlinePhoto(strPath, TempFileName)
                    ' Keeps the JPEG written later from landing on the downloaded file, which is
                    ' still open while it is read. With TempFileName T and a .jpg URL, the
                    ' download is T.jpg and the output is T2.jpg.
                    TempFileName = TempFileName & "2"
                End If

                If IO.File.Exists(strPath) Then
                    ' Check if it is an normal image
                    If IsPhoto(strPath, False) Then
                        ' Leaving the Using block on Return releases the lock on the source file.
                        Using bmp As System.Drawing.Bitmap = New System.Drawing.Bitmap(strPath)
                            ' Exif rotation, only save if rotation was done to save resources and render time
                            If Graphic.ExifRotate(bmp) Then
                                ' Save to cache as jpeg
                                TempFileName = AppCachePath & TempFileName & ".jpg"
                                bmp.Save(TempFileName, System.Drawing.Imaging.ImageFormat.Jpeg)
                                Return TempFileName
                            Else
                                Return strPath
                            End If
                        End Using
                    End If

                    ' Check if it is a PDF file
                    If strPath.ToLower.EndsWith(".pdf") Then
                        Using p As New DevExpress.Pdf.PdfDocumentProcessor
                            p.LoadDocument(strPath)
                            strPath = AppCachePath & TempFileName & ".jpg"
                            With p.CreateBitmap(1, MaxSize)
                                .Save(strPath, System.Drawing.Imaging.ImageFormat.Jpeg)
                                .Dispose()
                            End With
                            Return strPath
                        End Using
                    End If

                    Using shellFile = Microsoft.WindowsAPICodePack.Shell.ShellFile.FromFilePath(strPath)
                        strPath = AppCachePath & TempFileName & ".jpg"
                        With shellFile.Thumbnail.ExtraLargeBitmap
                            .Save(strPath, System.Drawing.Imaging.ImageFormat.Jpeg)
                            .Dispose()
                        End With
                        Return strPath
                    End Using
                Else
                    ' Nothing found, return an empty string
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Online photos are assumed to exist, with no network check. Local paths are resolved
        ''' against the logbook folder before the file test.
        ''' </summary>
        Public Shared Function Exists(path As String) As Boolean
            If IsOnlinePhoto(path) Then
                Return True
            Else
                Return IO.File.Exists(GetAbsolutePath(path))
            End If
        End Function
    End Class
End Namespace
