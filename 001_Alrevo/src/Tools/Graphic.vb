' Converts images between GDI+ (System.Drawing) and WPF bitmap types, scales and rotates images,
' saves them with an encoder picked from the file extension, builds file-dialog filter strings,
' reads display DPI, extracts shell icons and renders QR codes. Conversions in both directions
' pass through an in-memory BMP encoding, so each result owns its own pixel data. The
' GenerateThumbnail overloads that take an image turn their box into a scale percentage and hand
' the drawing to the percentage overload, which by default disposes the input image. The filter
' builders produce pipe-separated description/pattern pairs, and GetMediaExtensions splits the
' image and video filters to reuse their combined pattern lists. The QR helpers assemble a text
' payload for GetQRCode and return a blank 1x1 white image when their required input is empty or
' zero.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Alrevo
Imports Microsoft.WindowsAPICodePack.Shell
Imports ThoughtWorks.QRCode.Codec

Namespace Alrevo.Tools
Public Class Graphic

    ''' <summary>
    ''' Sequential layout with fixed 260- and 80-character strings lets the marshaller map this
    ''' structure onto the record SHGetFileInfo fills; hIcon receives an icon handle that
    ''' ExtractAssociatedIcon later destroys.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As Integer

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public szDisplayName As String

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)>
        Public szTypeName As String
    End Structure

#Region "******************** Private Methods ********************"
    ''' <summary>
    ''' The path is passed as VBByRefStr under the ANSI character set, so the marshaller hands the
    ''' native call a writable ANSI copy of the VB string; callers ignore the return value and read
    ''' shfi.hIcon instead.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHGetFileInfo", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function SHGetFileInfo(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszPath As String, dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, cbFileInfo As Integer, uFlags As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Releases the GDI handle made by GetHbitmap in Bitmap2BitmapImage; without this call each
    ''' conversion would leave a GDI object behind.
    ''' </summary>
    <DllImport("gdi32.dll")>
    Private Shared Function DeleteObject(hObject As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function
#End Region

#Region "******************** Public Methods (Static) ********************"
    ''' <summary>
    ''' Returns Nothing for a null input. The chain is HBITMAP to BitmapSource to BMP bytes to
    ''' BitmapImage, so the result is decoded from its own byte array and does not depend on the GDI
    ''' handle or the source Bitmap afterwards.
    ''' </summary>
    Public Shared Function Bitmap2BitmapImage(bitmap As System.Drawing.Bitmap) As BitmapImage
        If bitmap Is Nothing Then Return Nothing
        ' GetHbitmap allocates a new handle owned by this method; the Finally block releases it
        ' whether the conversion succeeds or throws.
        Dim hBitmap = bitmap.GetHbitmap()

        ' Creating the BitmapImage is wrapped inside a try/catch because of a FileFormatException I'm getting in some instances. The exception has no information with repect to where the error may be,
        ' which makes it very difficult to debug.
        Dim bmpImg As New BitmapImage

        ' Any exception is swallowed and the BitmapImage created above is returned in whatever
        ' state it had reached.
        Try
            Dim bmpSrc = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())
            Dim enc As New BmpBitmapEncoder()
            Dim ms As New System.IO.MemoryStream()
            enc.Frames.Add(BitmapFrame.Create(bmpSrc))
            enc.Save(ms)
            bmpImg.BeginInit()
            ' ToArray copies the encoded bytes into a second stream that stays referenced by
            ' StreamSource, so closing ms afterwards does not affect the image.
            bmpImg.StreamSource = New MemoryStream(ms.ToArray())
            bmpImg.EndInit()
            ms.Close()
        Catch ex As Exception
        Finally
            DeleteObject(hBitmap)
        End Try
        Return bmpImg
    End Function

    ''' <summary>
    ''' The variable ms is an encoder, not a stream. A GDI+ Bitmap decoded from a stream needs that
    ''' stream for its whole lifetime, so a copy is made with New Bitmap(tmp) before the temporary
    ''' bitmap and the stream are disposed; the returned copy stands alone.
    ''' </summary>
    Public Shared Function BitmapSourceToBitmap(Img As BitmapSource) As System.Drawing.Bitmap
        Dim ms As New BmpBitmapEncoder
        Using outStream As New MemoryStream()
            ms.Frames.Add(BitmapFrame.Create(Img))
            ms.Save(outStream)
            Using tmp As New System.Drawing.Bitmap(outStream)
                Return New System.Drawing.Bitmap(tmp)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Forwards with AllowExpand False, so an image smaller than MaxSize in both directions comes
    ''' back unchanged.
    ''' </summary>
    Public Shared Function GenerateThumbnail(Original As Image, MaxSize As System.Windows.Size, Optional DisposeOriginal As Boolean = True) As Image
        Return GenerateThumbnail(Original, MaxSize, False, DisposeOriginal)
    End Function

    ''' <summary>
    ''' Scaling by the smaller ratio keeps the aspect ratio and fits the box: 400x200 into 100x100
    ''' gives perwidth 25 and perheight 50, so 25 is used and the result is 100x50.
    ''' </summary>
    Public Shared Function GenerateThumbnail(Original As Image, MaxSize As System.Windows.Size, AllowExpand As Boolean, Optional DisposeOriginal As Boolean = True) As Image
        If Original Is Nothing Then Return Nothing

        Dim perwidth As Single = CType((MaxSize.Width / Original.Width * 100), Single)
        Dim perheight As Single = CType((MaxSize.Height / Original.Height * 100), Single)

        ' The early return needs both ratios above 100, e.g. 50x50 into 100x100 gives 200 and 200;
        ' Original is then returned as it is and not disposed, even when DisposeOriginal is True.
        ' A ratio of exactly 100 still redraws at the same size.
        If (perwidth > 100.0F And perheight > 100.0F) And AllowExpand = False Then
            Return Original
        End If

        ' When the ratios are equal the Else branch uses perheight, which is the same value.
        If perwidth < perheight Then
            Return GenerateThumbnail(Original, perwidth, DisposeOriginal)
        Else
            Return GenerateThumbnail(Original, perheight, DisposeOriginal)
        End If
    End Function

    Public Shared Function GenerateThumbnail(Original As Image, MaxWidth As Integer, MaxHeight As Integer, Optional DisposeOriginal As Boolean = True) As Image
        Return GenerateThumbnail(Original, New System.Windows.Size(CType(MaxWidth, Double), CType(MaxHeight, Double)), DisposeOriginal)
    End Function

    ''' <summary>
    ''' Same as the overload above but passes AllowExpand through, letting small images be enlarged
    ''' to fit the box.
    ''' </summary>
    Public Shared Function GenerateThumbnail(Original As Image, MaxWidth As Integer, MaxHeight As Integer, AllowExpand As Boolean, Optional DisposeOriginal As Boolean = True) As Image
        Return GenerateThumbnail(Original, New System.Windows.Size(CType(MaxWidth, Double), CType(MaxHeight, Double)), AllowExpand, DisposeOriginal)
    End Function

    ''' <summary>
    ''' Throws for percentages below 1. Both sizes are scaled by percentage/100 and converted with
    ''' CType, which rounds to the nearest integer instead of truncating: a width of 333 at 25%
    ''' gives about 83.25 and becomes 83.
    ''' </summary>
    Public Shared Function GenerateThumbnail(Original As Image, percentage As Single, Optional DisposeOriginal As Boolean = True) As Image
        If Original Is Nothing Then Return Nothing

        If percentage < 1 Then
            Throw New Exception("Thumbnail size must be at least 1% of the original size")
        End If
        Dim tn As New System.Drawing.Bitmap(CType(Original.Width * 0.01F * percentage, Integer), CType(Original.Height * 0.01F * percentage, Integer))
        Dim g As Graphics = Graphics.FromImage(tn)
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        ' The whole source rectangle is stretched into the whole new bitmap, so each axis is
        ' scaled from its own rounded size.
        g.DrawImage(Original, New Rectangle(0, 0, tn.Width, tn.Height), 0, 0, Original.Width, Original.Height, GraphicsUnit.Pixel)
        g.Dispose()
        ' With the default DisposeOriginal True the caller must not use Original after this call.
        If DisposeOriginal Then Original.Dispose()
        Return tn
    End Function

    ''' <summary>
    ''' Tries GDI+ first; any failure, such as a format GDI+ cannot decode or an unreadable file,
    ''' falls back to the shell thumbnail. If the shell also fails, its exception reaches the
    ''' caller.
    ''' </summary>
    Public Shared Function GenerateThumbnail(Path As String, MaxWidth As Integer, MaxHeight As Integer) As Image
        Dim img As Image = Nothing
        Try
            'Directly load bitmap from path, could throw NotSupportedException
            img = System.Drawing.Image.FromFile(Path)
            ' Overload resolution picks the four-argument integer overload without AllowExpand,
            ' since it needs no default value, so True fills DisposeOriginal and AllowExpand stays
            ' False.
            Return GenerateThumbnail(img, MaxWidth, MaxHeight, True)
        Catch ex As Exception
            ' Releases the loaded image when the failure came after loading, before the fallback
            ' takes over.
            If img IsNot Nothing Then img.Dispose()
            'Exception triggered, load using Windows 7 Shell API.
            Using file1 As ShellFile = ShellFile.FromFilePath(Path)
                ' The shell's extra-large thumbnail bitmap is passed in and disposed by the
                ' thumbnail call, since DisposeOriginal is True.
                Return GenerateThumbnail(file1.Thumbnail.ExtraLargeBitmap, MaxWidth, MaxHeight, True)
            End Using
        End Try
    End Function

    ''' <summary>
    ''' Draws Original onto a MaxSize canvas without a destination size and centres it on one axis
    ''' only: a wide image is centred vertically at x 0, e.g. 100x60 on 100x100 lands at y 50 - 30 =
    ''' 20, while a tall or square image is centred horizontally at y 0. Original is disposed in
    ''' every case.
    ''' </summary>
    Public Shared Function GetSquareImage(Original As Image, MaxSize As System.Windows.Size) As Image
        Dim tn As New System.Drawing.Bitmap(CType(MaxSize.Width, Integer), CType(MaxSize.Height, Integer))
        Dim g As Graphics = Graphics.FromImage(tn)
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        If Original.Width > Original.Height Then
            g.DrawImage(Original, 0, CType(MaxSize.Height / 2 - Original.Height / 2, Integer))
        Else
            g.DrawImage(Original, CType(MaxSize.Width / 2 - Original.Width / 2, Integer), 0)
        End If
        g.Dispose()
        Original.Dispose()
        Return tn
    End Function

    ''' <summary>
    ''' Returns the image resolution relative to 96 dpi, never below 1. It uses DpiY for portrait
    ''' images and DpiX otherwise, so a 300 dpi landscape photo gives 3.125. On any load failure the
    ''' result is 1.
    ''' </summary>
    Public Shared Function GetImageDPIFactor(ImgPath As String) As Double
        ' Starts at zero but is overwritten either by the Try branch or by the Catch default.
        Dim DPIScaling As Double

        Try
            'Retrieve resolution from image metadata
            Dim img = New BitmapImage(New Uri(ImgPath))
            ' Square images take the landscape branch and use DpiX.
            If img.PixelHeight > img.PixelWidth Then
                'Portrait format
                DPIScaling = Math.Max(img.DpiY / 96, 1)
            Else
                'Landscape format
                DPIScaling = Math.Max(img.DpiX / 96, 1)
            End If
        Catch ex As Exception
            DPIScaling = 1 'Default DPI factor
        End Try

        Return DPIScaling
    End Function

    ''' <summary>
    ''' Reads the EXIF orientation tag and rotates or flips Original in place; returns True only
    ''' when the image was changed. The tag's first two bytes are decoded with BitConverter in the
    ''' machine's byte order. Values 3/4 give 180°, 5/6 give 90°, 7/8 give 270°, and 2, 4, 5 and 7
    ''' add a horizontal flip; 1 or any value outside 2–8 leaves the image untouched.
    ''' </summary>
    Public Shared Function ExifRotate(Original As Image) As Boolean
        Dim Exif_Orientation As Integer = &H112

        If Original Is Nothing Then Return False
        If Original.PropertyIdList.Contains(Exif_Orientation) = False Then Return False

        Dim rot As Integer = BitConverter.ToUInt16(Original.GetPropertyItem(Exif_Orientation).Value, 0)

        Dim flip As RotateFlipType = RotateFlipType.RotateNoneFlipNone

        If rot = 3 OrElse rot = 4 Then
            flip = RotateFlipType.Rotate180FlipNone
        ElseIf rot = 5 OrElse rot = 6 Then
            flip = RotateFlipType.Rotate90FlipNone
        ElseIf rot = 7 OrElse rot = 8 Then
            flip = RotateFlipType.Rotate270FlipNone
        End If

        If rot = 2 OrElse rot = 4 OrElse rot = 5 OrElse rot = 7 Then
            ' RotateFlipType is laid out so that Or-ing RotateNoneFlipX (4) onto a rotation yields
            ' the matching flipped member: orientation 5 gives Rotate90FlipNone (1) Or 4 =
            ' Rotate90FlipX (5).
            flip = flip Or RotateFlipType.RotateNoneFlipX
        End If

        If flip <> RotateFlipType.RotateNoneFlipNone Then
            Original.RotateFlip(flip)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A file type as its filter index in the save dialog of SaveImage.
    ''' </summary>
    Public Enum ImageFormat
        ''' <summary>
        ''' Matches the dialog filter of SaveImage: without the combined entry and the optional
        ''' types the list is jpg, jpeg, png, gif, bmp, tif, and FilterIndex is 1-based, so png is
        ''' 3.
        ''' </summary>
        Png = 3
    End Enum

    ''' <summary>
    ''' FilterIndex 1 preselects the *.jpg entry.
    ''' </summary>
    Public Shared Sub SaveImage(Img As BitmapSource)
        SaveImage(Img, "Image", 1)
    End Sub

    Public Shared Sub SaveImage(Img As BitmapSource, DefaultFilename As String)
        SaveImage(Img, DefaultFilename, 1)
    End Sub

    ''' <summary>
    ''' Only a True dialog result proceeds; Cancel or closing the dialog writes nothing.
    ''' </summary>
    Public Shared Sub SaveImage(Img As BitmapSource, DefaultFilename As String, FilterIndex As Integer)
        Dim dlg As New Microsoft.Win32.SaveFileDialog
        dlg.FileName = DefaultFilename
        dlg.Filter = GetImageExtensions(False, "", False, False)
        dlg.FilterIndex = FilterIndex

        If dlg.ShowDialog = True Then
            Dim enc As BitmapEncoder

            ' The chosen extension picks the encoder, and .jpeg, .tiff or anything unlisted is
            ' written as JPEG. Write errors are shown to the user in a message box.
            Select Case Path.GetExtension(dlg.FileName).ToLower
                Case ".png" : enc = New PngBitmapEncoder
                Case ".gif" : enc = New GifBitmapEncoder
                Case ".bmp" : enc = New BmpBitmapEncoder
                Case ".tif" : enc = New TiffBitmapEncoder
                Case Else : enc = New JpegBitmapEncoder
            End Select

            Try
                ' FileMode.Create overwrites an existing file of the same name.
                Using sw As New FileStream(dlg.FileName, FileMode.Create)
                    enc.Frames.Add(BitmapFrame.Create(Img))
                    enc.Save(sw)
                End Using
            Catch ex As Exception
                System.Windows.MessageBox.Show(ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Uses the same extension-to-encoder mapping as SaveImage but with no dialog; exceptions are
    ''' swallowed, so the caller gets no sign of a failed write.
    ''' </summary>
    Public Shared Sub SaveImageToFile(Img As BitmapSource, Filename As String)
        Dim enc As BitmapEncoder

        Select Case Path.GetExtension(Filename).ToLower
            Case ".png" : enc = New PngBitmapEncoder
            Case ".gif" : enc = New GifBitmapEncoder
            Case ".bmp" : enc = New BmpBitmapEncoder
            Case ".tif" : enc = New TiffBitmapEncoder
            Case Else : enc = New JpegBitmapEncoder
        End Select

        Try
            Using sw As New FileStream(Filename, FileMode.Create)
                enc.Frames.Add(BitmapFrame.Create(Img))
                enc.Save(sw)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Invalid base64, a null string or image data WPF cannot decode all end in the Catch and
    ''' return Nothing. The MemoryStream is left open and stays referenced through StreamSource.
    ''' </summary>
    Public Shared Function GetImageFromBase64(Base64String As String) As BitmapImage
        Try
            Dim bytes = Convert.FromBase64String(Base64String)

            Dim ImgOut As New BitmapImage
            Dim strmImg As New MemoryStream(bytes)

            ImgOut.BeginInit()
            ImgOut.StreamSource = strmImg
            ImgOut.EndInit()

            Return ImgOut
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function GetDrawingImageFromBase64(Base64String As String) As Image
        Try
            Dim bytes = Convert.FromBase64String(Base64String)
            ' GDI+ needs the source stream for the image's lifetime, so this MemoryStream is not
            ' disposed here; undecodable data returns Nothing.
            Return Image.FromStream(New MemoryStream(bytes))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' TransformToDevice gives the device scale per axis (M11 horizontal, M22 vertical), e.g. 1.0
    ''' at 96 DPI and 1.5 at 144. A visual with no presentation source yields 0x0, and the overloads
    ''' below then return 0 as well.
    ''' </summary>
    Public Shared Function GetDPIFactor(ByVal gr As System.Windows.Media.Visual) As System.Windows.Size
        Dim source = PresentationSource.FromVisual(gr)

        If source IsNot Nothing Then
            Return New System.Windows.Size(source.CompositionTarget.TransformToDevice.M11, source.CompositionTarget.TransformToDevice.M22)
        Else
            Return New System.Windows.Size(0, 0)
        End If
    End Function

    ''' <summary>
    ''' Multiplies both axes by one factor: a scale of 1.25 with factor 200 gives 250x250.
    ''' </summary>
    Public Shared Function GetDPIFactor(ByVal gr As System.Windows.Media.Visual, factor As Double) As System.Windows.Size
        Dim dpi As System.Windows.Size = GetDPIFactor(gr)

        Return New System.Windows.Size(dpi.Width * factor, dpi.Height * factor)
    End Function

    Public Shared Function GetDPIFactor(ByVal gr As System.Windows.Media.Visual, factor As System.Windows.Size) As System.Windows.Size
        Dim dpi As System.Windows.Size = GetDPIFactor(gr)

        Return New System.Windows.Size(dpi.Width * factor.Width, dpi.Height * factor.Height)
    End Function

    ''' <summary>
    ''' Converts the scale back to dots per inch: 1.25 times 96 gives 120.
    ''' </summary>
    Public Shared Function GetDPI(ByVal gr As System.Windows.Media.Visual) As System.Windows.Size
        Dim fac As System.Windows.Size = GetDPIFactor(gr)

        Return New System.Windows.Size(fac.Width * 96, fac.Height * 96)
    End Function

    ''' <summary>
    ''' Reads the non-public static SystemParameters properties DpiX and Dpi by reflection, giving a
    ''' system-wide value instead of one per visual; if GetProperty finds no such member, the
    ''' GetValue call that follows throws.
    ''' </summary>
    Public Shared Function GetDPI() As System.Windows.Size
        Dim dpiXProperty As PropertyInfo = GetType(System.Windows.SystemParameters).[GetProperty]("DpiX", BindingFlags.NonPublic Or BindingFlags.[Static])
        Dim dpiYProperty As PropertyInfo = GetType(System.Windows.SystemParameters).[GetProperty]("Dpi", BindingFlags.NonPublic Or BindingFlags.[Static])
        Dim dpiX As Integer = CInt(Math.Truncate(dpiXProperty.GetValue(Nothing, Nothing)))
        Dim dpiY As Integer = CInt(Math.Truncate(dpiYProperty.GetValue(Nothing, Nothing)))

        Return New System.Windows.Size(CType(dpiX, Double), CType(dpiY, Double))
    End Function

    'Filter
    Public Shared Function GetImageExtensions() As String
        ' The shorter overloads default to the combined first entry and to including EMF/WMF and
        ' HEIC; an empty text is replaced by a localised string inside the full overload.
        Return GetImageExtensions(True, "", True, True)
    End Function

    Public Shared Function GetImageExtensions(AllImagesText As String) As String
        Return GetImageExtensions(True, AllImagesText, True, True)
    End Function

    Public Shared Function GetImageExtensions(AllImages As Boolean) As String
        Return GetImageExtensions(AllImages, "", True, True)
    End Function

    Public Shared Function GetImageExtensions(AllImages As Boolean, AllImagesText As String) As String
        Return GetImageExtensions(AllImages, AllImagesText, True, True)
    End Function

    ''' <summary>
    ''' Each extension serves as both description and pattern, so with both flags False the base is
    ''' "*.jpg|*.jpg|*.jpeg|*.jpeg|…|*.tif|*.tif". With AllImages a combined entry
    ''' "text|*.jpg;*.jpeg;…" is put first, which shifts every FilterIndex up by one.
    ''' </summary>
    Public Shared Function GetImageExtensions(AllImages As Boolean, AllImagesText As String, IncludeEmfWmf As Boolean, IncludeHeic As Boolean) As String
        Dim Extensions As New List(Of String) From {"*.jpg", "*.jpeg", "*.png", "*.gif", "*.bmp", "*.tif"}

        Dim AllImagesList As String = ""
        Dim strFilter As New StringBuilder
        If IncludeEmfWmf Then
            Extensions.Add("*.emf")
            Extensions.Add("*.wmf")
        End If
        If IncludeHeic Then
            Extensions.Add("*.heic")
        End If

        For i As Integer = 0 To Extensions.Count - 1
            strFilter.Append(Extensions(i)).Append("|")
            strFilter.Append(Extensions(i)).Append("|")
            AllImagesList = AllImagesList & Extensions(i) & ";"
        Next

        ' Drops the trailing pipe from the loop, and the next line drops the trailing semicolon;
        ' the list holds at least six entries, so neither string is empty here.
        strFilter.Remove(strFilter.Length - 1, 1)
        AllImagesList = AllImagesList.Remove(AllImagesList.Length - 1, 1)

        If AllImages Then
            If AllImagesText = "" Then AllImagesText = Common.lngDLL.LoadText(18545)
            ' The inserts at position 0 run in reverse, so the final order is text, pipe, combined
            ' list, pipe, then the single-extension entries.
            strFilter.Insert(0, "|")
            strFilter.Insert(0, AllImagesList)
            strFilter.Insert(0, "|")
            strFilter.Insert(0, AllImagesText)
        End If

        Return strFilter.ToString
    End Function

    'Filter
    Public Shared Function GetVideoExtensions(AllVideos As Boolean, AllVideosText As String) As String
        Dim Extensions As New List(Of String) From {"*.avi", "*.mp4", "*.mov", "*.mpeg", "*.mpg", "*.wmv"}

        Dim AllVideosList As String = ""
        Dim strFilter As New StringBuilder

        For i As Integer = 0 To Extensions.Count - 1
            strFilter.Append(Extensions(i)).Append("|")
            strFilter.Append(Extensions(i)).Append("|")
            AllVideosList = AllVideosList & Extensions(i) & ";"
        Next

        strFilter.Remove(strFilter.Length - 1, 1)
        AllVideosList = AllVideosList.Remove(AllVideosList.Length - 1, 1)

        If AllVideos Then
            If AllVideosText = "" Then AllVideosText = Common.lngDLL.LoadText(18546)
            strFilter.Insert(0, "|")
            strFilter.Insert(0, AllVideosList)
            strFilter.Insert(0, "|")
            strFilter.Insert(0, AllVideosText)
        End If

        Return strFilter.ToString
    End Function

    Public Shared Function GetMediaExtensions(AllFiles As Boolean) As String
        ' Both filters start with their combined entry, so after splitting on "|" index 0 is the
        ' description and index 1 the semicolon list; this depends on the localised texts
        ' containing no pipe.
        Dim ImageFilter As String() = GetImageExtensions(True, Common.lngDLL.LoadText(18545)).Split("|"c)
        Dim VideoFilter As String() = GetVideoExtensions(True, Common.lngDLL.LoadText(18546)).Split("|"c)

        Dim strFilter As New StringBuilder
        ' The result lists all media (image and video patterns joined by ";"), all images and all
        ' videos, then "*.*" if AllFiles; each block ends with a pipe and the last one is trimmed
        ' below.
        Dim FileString As String = Common.lngDLL.LoadText(18543)

        ' All media files
        strFilter.Append(Common.lngDLL.LoadText(18544)).Append("|").Append(ImageFilter(1) & ";" & VideoFilter(1)).Append("|")
        ' All Images
        strFilter.Append(ImageFilter(0)).Append("|").Append(ImageFilter(1)).Append("|")
        ' All videos
        strFilter.Append(VideoFilter(0)).Append("|").Append(VideoFilter(1)).Append("|")

        ' All files
        If AllFiles Then
            strFilter.Append(FileString).Append("|").Append("*.*").Append("|")
        End If

        ' Trim last pipe
        strFilter.Remove(strFilter.Length - 1, 1)

        Return strFilter.ToString
    End Function

    Public Shared Function ExtractAssociatedIcon(filePath As String) As ImageSource
        Return ExtractAssociatedIcon(filePath, False)
    End Function

    ''' <summary>
    ''' Returns the resource icon when the file is missing or the shell call throws; the flag passed
    ''' is 256 when Large and 257 otherwise.
    ''' </summary>
    Public Shared Function ExtractAssociatedIcon(filePath As String, Large As Boolean) As ImageSource
        Dim shfi As New SHFILEINFO

        ' Load default icon from external resource
        Dim DefaultIcon = SystemTools.GetImageFromResource("/Tools/Images/File16x16.png")

        ' If file does not exist, abort
        If IO.File.Exists(filePath) = False Then Return DefaultIcon

        Try
            If Large Then
                SHGetFileInfo(filePath, 0, shfi, Marshal.SizeOf(shfi), 256)
            Else
                SHGetFileInfo(filePath, 0, shfi, Marshal.SizeOf(shfi), 257)
            End If

            ' The icon is copied into a WPF BitmapSource before the Finally destroys the handle,
            ' so the returned image does not depend on it.
            Return System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(shfi.hIcon, System.Windows.Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())
        Catch ex As Exception
            Return DefaultIcon
        Finally
            ' Runs on both success and failure; the zero check skips DestroyIcon when no handle
            ' was returned.
            If shfi.hIcon <> IntPtr.Zero Then DestroyIcon(shfi.hIcon)
        End Try
    End Function

    ''' <summary>
    ''' Only the top-left pixel is set; the callers in this class pass 1x1, so the whole image takes
    ''' color c.
    ''' </summary>
    Public Shared Function GetEmptyImage(width As Integer, heigth As Integer, c As System.Drawing.Color) As Image
        Dim b1 As New System.Drawing.Bitmap(width, heigth)
        b1.SetPixel(0, 0, c)
        Return b1
    End Function

#Region "***** QR code - Common *****"
    ''' <summary>
    ''' Text must not be Nothing, since Trim runs outside the Try. Encoding uses byte mode, 3 pixels
    ''' per module, symbol version 7 and error correction M; empty or whitespace text and any
    ''' encoder exception, such as text too long for version 7, return a 1x1 white image.
    ''' </summary>
    Public Shared Function GetQRCode(Text As String) As Image
        If Not Text.Trim = String.Empty Then
            Try
                Dim qrEncoder As QRCodeEncoder = New QRCodeEncoder()
                qrEncoder.QRCodeEncodeMode = QRCodeEncoder.ENCODE_MODE.BYTE
                qrEncoder.QRCodeScale = 3
                qrEncoder.QRCodeVersion = 7
                qrEncoder.QRCodeErrorCorrect = QRCodeEncoder.ERROR_CORRECTION.M
                Return qrEncoder.Encode(Text)
            Catch ex As Exception
                Return Graphic.GetEmptyImage(1, 1, System.Drawing.Color.White)
            End Try
        End If
        Return Graphic.GetEmptyImage(1, 1, System.Drawing.Color.White)
    End Function

#End Region

#Region "***** QR code - Phone *****"
    Public Shared Function GetQRLocation(Lat As Double, Lon As Double) As Image
        ' A zero in either coordinate counts as missing, so points on the equator or the prime
        ' meridian give the blank image; otherwise each value passes through
        ' Converter.Format.CommaToPeriod into a "GEO:lat,lon" payload.
        If Not Lat = 0 AndAlso Not Lon = 0 Then
            Return GetQRCode(String.Format("GEO:{0},{1}", Converter.Format.CommaToPeriod(Lat), Converter.Format.CommaToPeriod(Lon)))
        End If

        Return GetEmptyImage(1, 1, System.Drawing.Color.White)
    End Function

    Public Shared Function GetQRLocation(Lat As String, Lon As String) As Image
        ' Empty strings give the blank image; otherwise both values are parsed with
        ' Converter.Geo.WG84ToDouble and the zero rule above then applies.
        If Not Lat = "" AndAlso Not Lon = "" Then
            Return GetQRLocation(Converter.Geo.WG84ToDouble(Lat), Converter.Geo.WG84ToDouble(Lon))
        End If

        Return GetEmptyImage(1, 1, System.Drawing.Color.White)
    End Function

    ''' <summary>
    ''' Builds a MECARD payload with fields appended as given and no escaping, so a ";" inside a
    ''' field splits it; empty optional fields stay as empty labels, e.g.
    ''' "MECARD:N:Shop;ADR:;TEL:123;EMAIL:;;".
    ''' </summary>
    Public Shared Function GetQRContact(Name As String, Address As String, Phone As String, Email As String) As Image
        If Not Name = "" Then
            Dim strContact As New StringBuilder
            strContact.Append("MECARD:N:").Append(Name)
            strContact.Append(";ADR:").Append(Address)
            strContact.Append(";TEL:").Append(Phone)
            strContact.Append(";EMAIL:").Append(Email).Append(";;")
            Return GetQRCode(strContact.ToString)
        End If
        Return GetEmptyImage(1, 1, System.Drawing.Color.White)
    End Function

    Public Shared Function GetQRPhone(Phone As String) As Image
        If Not Phone = "" Then
            Return GetQRCode("TEL:" & Phone)
        End If
        Return GetEmptyImage(1, 1, System.Drawing.Color.White)
    End Function

    ''' <summary>
    ''' The payload is "SMSTO:phone:text"; an empty Text still gives "SMSTO:123:".
    ''' </summary>
    Public Shared Function GetQRSMS(Phone As String, Text As String) As Image
        If Not Phone = "" Then
            Dim strSMS As New StringBuilder
            strSMS.Append("SMSTO:").Append(Phone)
            strSMS.Append(":").Append(Text)
            Return GetQRCode(strSMS.ToString)
        End If
        Return GetEmptyImage(1, 1, System.Drawing.Color.White)
    End Function

    Public Shared Function GetQREmail(Email As String) As Image
        If Not Email = "" Then
            Return GetQRCode("mailto:" & Email)
        End If
        Return GetEmptyImage(1, 1, System.Drawing.Color.White)
    End Function

    ''' <summary>
    ''' Builds a MATMSG payload in the same unescaped way as GetQRContact, ending with ";;".
    ''' </summary>
    Public Shared Function GetQREmail(Email As String, Subject As String, Body As String) As Image
        If Not Email = "" Then
            Dim strEmail As New StringBuilder
            strEmail.Append("MATMSG:TO:").Append(Email)
            strEmail.Append(";SUB:").Append(Subject)
            strEmail.Append(";BODY:").Append(Body).Append(";;")
            Return GetQRCode(strEmail.ToString)
        End If
        Return GetEmptyImage(1, 1, System.Drawing.Color.White)
    End Function

    Public Shared Function GetQRWebsite(URL As String) As Image
        If Not URL = "" Then
            If Not URL.ToLower.StartsWith("http://") AndAlso Not URL.ToLower.StartsWith("https://") Then
                URL = "http://" & URL
            End If
            Return GetQRCode(URL)
        End If
        Return GetEmptyImage(1, 1, System.Drawing.Color.White)
    End Function

#End Region

    ''' <summary>
    ''' BitConverter.GetBytes puts the lowest byte first on little-endian machines, so b(3) is alpha
    ''' and b(0) blue: &amp;H80FF0000 gives A 128, R 255, G 0, B 0.
    ''' </summary>
    Public Shared Function ColorFromArgb(iCol As Integer) As System.Windows.Media.Color
        Dim b = BitConverter.GetBytes(iCol)
        Return System.Windows.Media.Color.FromArgb(b(3), b(2), b(1), b(0))
    End Function

    Public Shared Function ColorToArgb(Col As System.Windows.Media.Color) As Integer
        ' Bytes in B, G, R, A order rebuild the integer ColorFromArgb takes apart, so the two
        ' calls round-trip.
        Return BitConverter.ToInt32({Col.B, Col.G, Col.R, Col.A}, 0)
    End Function

    Public Shared Function ColorFromDrawingColor(Col As System.Drawing.Color) As System.Windows.Media.Color
        Return System.Windows.Media.Color.FromArgb(Col.A, Col.R, Col.G, Col.B)
    End Function

    Public Shared Function ColorToDrawingColor(Col As System.Windows.Media.Color) As System.Drawing.Color
        Return System.Drawing.Color.FromArgb(Col.A, Col.R, Col.G, Col.B)
    End Function

    ''' <summary>
    ''' Stacks profile images vertically: each profile after the first gets a strip of 14% of the
    ''' final height and the first takes the rest. With height 500 and three profiles the strips are
    ''' 70, the first is 500 - 2*70 = 360, and the images start at y 0, 360 and 430.
    ''' </summary>
    Public Shared Function CombineProfileImages(FinalImageSize As System.Drawing.Size, Profiles As List(Of Controls.Profile)) As BitmapSource
        Dim MainImageHeight As Integer = CInt(FinalImageSize.Height * 0.14)
        Dim FirstImageHeight = FinalImageSize.Height - ((Profiles.Count - 1) * MainImageHeight)

        Dim MainSize As New System.Windows.Size(FinalImageSize.Width, FirstImageHeight)
        Dim ThumbSize As New System.Windows.Size(FinalImageSize.Width, MainImageHeight)


        Dim bmp As New System.Drawing.Bitmap(FinalImageSize.Width, FinalImageSize.Height)
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        g.FillRectangle(System.Drawing.Brushes.White, 0, 0, FinalImageSize.Width, FinalImageSize.Height)

        ' No profile selected
        If Profiles.Count = 0 Then
            ' Bitmap2BitmapImage copies the pixels through its own encoded bytes, so the white
            ' canvas can be disposed once it is converted.
            g.Dispose()
            Dim EmptyImage = Bitmap2BitmapImage(bmp)
            bmp.Dispose()
            Return EmptyImage
        End If

        ' One profile
        If Profiles.Count = 1 Then
            ' With one profile FirstImageHeight equals the full height, since (1 - 1) * strip is
            ' 0, so the profile's own bitmap at MainSize is returned and the canvas is discarded.
            g.Dispose()
            bmp.Dispose()
            Return Profiles(0).GetBitmap(MainSize, False)
        End If

        ' Multiple profiles
        Using FirstBitmap = BitmapSourceToBitmap(Profiles(0).GetBitmap(MainSize, False))
            ' Each BitmapSource is converted to a GDI+ bitmap, stretched into its slot and
            ' disposed by the Using block after drawing.
            g.DrawImage(FirstBitmap, 0, 0, FinalImageSize.Width, FirstImageHeight)
        End Using

        ' The strips start directly below the first image, and each one moves ypos down by one
        ' strip height.
        Dim ypos As Integer = FirstImageHeight
        For i As Integer = 1 To Profiles.Count - 1
            Using ThumbBitmap = BitmapSourceToBitmap(Profiles(i).GetBitmap(ThumbSize, False))
                g.DrawImage(ThumbBitmap, 0, ypos, FinalImageSize.Width, MainImageHeight)
            End Using
            ypos += MainImageHeight
        Next
        g.Dispose()
        Return Bitmap2BitmapImage(bmp)
    End Function
#End Region

End Class
End Namespace
