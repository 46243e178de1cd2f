' Builds one shareable image from profiles and photos. The first profile fills the left area,
' optional second and third profiles become 80-pixel strips beneath it, and the photos are stacked
' in a right-hand column scaled to one common width. GetBitmap does all layout and drawing with
' GDI+ and returns a Bitmap the caller must dispose. GetImageSource wraps that result for WPF. The
' Include flags and ImageSize are read on each call, so they must be set beforehand. Two private
' helpers encode a WPF BitmapImage as PNG or JPEG bytes in memory.
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media.Imaging
Imports Alrevo.Controls
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Net.Mail
Imports System.Drawing.Imaging
Imports System.IO

Namespace Alrevo.Tools
    Public Class ShareDive
        ''' <summary>
        ''' When False, the second profile is not rendered even if present; with both flags off and
        ''' no photos, GetBitmap returns the first profile rendered alone.
        ''' </summary>
        Public Property IncludeProfile2 As Boolean = True
        Public Property IncludeProfile3 As Boolean = True
        Public Property IncludeWebsite As Boolean = False
        ''' <summary>
        ''' Canvas size in WPF units; GetBitmap converts it with CInt to whole pixels for the GDI+
        ''' canvas.
        ''' </summary>
        Public Property ImageSize As New System.Windows.Size(1024, 540)

        Public Function GetImageSource(Profiles As List(Of Profile), Photos As List(Of String)) As System.Windows.Media.ImageSource
            ' The GDI+ bitmap is only an intermediate and is disposed as soon as it has been
            ' converted.
            Using bmpSource As Bitmap = GetBitmap(Profiles, Photos)
                Return Graphic.Bitmap2BitmapImage(bmpSource)
            End Using
        End Function

        Public Function GetBitmap(Profiles As List(Of Profile), Photos As List(Of String)) As Bitmap
            Dim Tmp1, Tmp2, Tmp3 As System.Windows.Media.ImageSource
            Tmp1 = Nothing
            Tmp2 = Nothing
            Tmp3 = Nothing
            Dim Size As New System.Drawing.Size(CInt(ImageSize.Width), CInt(ImageSize.Height))
            ' Despite the names, PhotoRight is the y offset of the first photo and PhotoTop is the
            ' width of the photo column, in pixels.
            Dim PhotoRight As Integer = 7
            Dim PhotoTop As Integer = 200
            Dim PhotoGap As Integer = 2
            Dim FooterHeigth = 12
            Dim ProfileHeigt As Integer = Size.Height
            Dim ProfileXPos As Integer = 0
            Dim ProfileYPos As Integer = 0
            Dim ProfileKommentarHeigt As Integer = 80
            Dim ProfileKommentarYPos = Size.Height
            Dim img As Image = Nothing
            Dim ImgList As New List(Of Image)
            Dim PhotoHeigt As Integer = 0

            ' Shortcut when there is nothing else to compose: the first profile is rendered at
            ' full canvas size and converted directly; it needs at least one profile, so it runs
            ' before the empty-profiles guard.
            If Photos.Count = 0 AndAlso Profiles.Count > 0 AndAlso Not IncludeProfile2 AndAlso Not IncludeProfile3 Then
                Return Graphic.BitmapSourceToBitmap(Profiles.First.GetBitmap(New System.Windows.Size(Size.Width, Size.Height), False))
            End If

            If Profiles.Count = 0 Then Return Nothing

            ' Without photos the column width is zero, so the profiles span the whole canvas
            ' width.
            If Photos.Count = 0 Then
                PhotoTop = 0
            End If

            ' With no strips below, the photos start lower and a larger footer is reserved.
            If Not IncludeProfile2 AndAlso Not IncludeProfile3 Then
                PhotoRight = 10
                FooterHeigth = 30
            End If

            'Hole die Höhe der Bild mit der Übernahme der Bildbreite von PhotoTop
            Try
                ' Adds up each photo's height at column width, e.g. 800x600 at width 200 gives
                ' 600*200/800 = 150; the images stay open in ImgList until drawing ends.
                For Each f In Photos
                    img = Image.FromFile(f)
                    PhotoHeigt += img.Height * (PhotoTop / img.Width)
                    ImgList.Add(img)
                Next
            Catch
                For Each i In ImgList
                    i.Dispose()
                Next
                Throw
            End Try

            'Wenn die Bildhöhe grösser is als das Bild, dann berechne die Bildbreite in bezug auf die gesamte Fläche
            If PhotoHeigt > Size.Height Then
                ' Shrinks the column width in proportion so the stack fits the height minus footer
                ' and gaps: with height 540, footer 12, three photos (gaps 4) and a total of 900,
                ' this gives 200*524/900, stored as 116.
                PhotoTop = PhotoTop * ((Size.Height - FooterHeigth - (PhotoGap * (Photos.Count - 1))) / PhotoHeigt)
            End If

            ' Only the first three profiles are used; each strip for the second or third is 80
            ' high, and the first profile gets the remaining height.
            Select Case Profiles.Count
                Case 1
                    Tmp1 = Profiles(0).GetBitmap(New System.Windows.Size(Size.Width - PhotoTop, Size.Height), False)
                Case 2
                    If IncludeProfile2 Then
                        Tmp2 = Profiles.Item(1).GetBitmap(New System.Windows.Size(Size.Width - PhotoTop, ProfileKommentarHeigt), False)
                        ProfileHeigt = ProfileHeigt - ProfileKommentarHeigt
                    End If
                    Tmp1 = Profiles(0).GetBitmap(New System.Windows.Size(Size.Width - PhotoTop, ProfileHeigt), False)
                Case Else
                    If IncludeProfile2 Then
                        Tmp2 = Profiles.Item(1).GetBitmap(New System.Windows.Size(Size.Width - PhotoTop, ProfileKommentarHeigt), False)
                        ProfileHeigt = ProfileHeigt - ProfileKommentarHeigt
                    End If
                    If IncludeProfile3 Then
                        Tmp3 = Profiles.Item(2).GetBitmap(New System.Windows.Size(Size.Width - PhotoTop, ProfileKommentarHeigt), False)
                        ProfileHeigt = ProfileHeigt - ProfileKommentarHeigt
                    End If
                    Tmp1 = Profiles(0).GetBitmap(New System.Windows.Size(Size.Width - PhotoTop, ProfileHeigt), False)
            End Select

            Dim drawFont As New Font("Arial", 10)
            Dim strFormat As New StringFormat

            Dim bmp As New Bitmap(Size.Width, Size.Height)
            Dim g As Graphics = Graphics.FromImage(bmp)
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.FillRectangle(Brushes.White, 0, 0, Size.Width, Size.Height)
            strFormat.Alignment = StringAlignment.Far

            ' Moves the strip start up from the bottom by each rendered strip's height, so the
            ' first profile is drawn above them.
            If Tmp2 IsNot Nothing Then
                ProfileKommentarYPos = ProfileKommentarYPos - Tmp2.Height
            End If
            If Tmp3 IsNot Nothing Then
                ProfileKommentarYPos = ProfileKommentarYPos - Tmp3.Height
            End If
            Using b1 As Image = Graphic.BitmapSourceToBitmap(Tmp1)
                ' The first profile is stretched into the space above the strips and left of the
                ' photo column.
                g.DrawImage(b1, 0, 0, Size.Width - PhotoTop, ProfileKommentarYPos)
            End Using
            ' The caption is right-aligned to end 25 pixels left of the photo column and sits 40
            ' pixels above the strips or the canvas bottom.
            If IncludeWebsite Then g.DrawString("www.logbook.example", drawFont, Brushes.DarkGray, Size.Width - PhotoTop - 25, ProfileKommentarYPos - 40, strFormat)

            If Tmp2 IsNot Nothing Then
                Using b2 As Image = Graphic.BitmapSourceToBitmap(Tmp2)
                    g.DrawImage(b2, 0, ProfileKommentarYPos, Size.Width - PhotoTop, CInt(Tmp2.Height))
                End Using
                ' Advances the y position so the third strip is drawn directly under the second.
                ProfileKommentarYPos += CInt(Tmp2.Height)
            End If

            If Tmp3 IsNot Nothing Then
                Using b3 As Image = Graphic.BitmapSourceToBitmap(Tmp3)
                    g.DrawImage(b3, 0, ProfileKommentarYPos, Size.Width - PhotoTop, CInt(Tmp3.Height))
                End Using
            End If

            ' Photos are drawn top to bottom at column width with proportional height, each
            ' followed by a 2-pixel gap.
            For Each i In ImgList
                ProfileXPos = Size.Width - PhotoTop
                ProfileHeigt = i.Height * (PhotoTop / i.Width)
                g.DrawImage(i, ProfileXPos, PhotoRight, PhotoTop, ProfileHeigt)
                PhotoRight += ProfileHeigt + PhotoGap
            Next

            ' Releases the drawing resources and the loaded photos; bmp itself is returned, and
            ' the caller owns it.
            drawFont.Dispose()
            strFormat.Dispose()
            g.Dispose()
            For Each i In ImgList
                i.Dispose()
            Next
            Return bmp
        End Function

        ''' <summary>
        ''' Encodes the image as a single PNG frame into memory and returns the bytes.
        ''' </summary>
        Private Function GetBytesPNG(Img As BitmapImage) As Byte()
            Dim encoder As PngBitmapEncoder = New PngBitmapEncoder
            encoder.Frames.Add(BitmapFrame.Create(Img))
            Using stream As MemoryStream = New MemoryStream
                encoder.Save(stream)
                Return stream.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Same as GetBytesPNG, but uses JPEG encoding with the encoder's default settings.
        ''' </summary>
        Private Function GetBytesJPG(Img As BitmapImage) As Byte()
            Dim encoder As JpegBitmapEncoder = New JpegBitmapEncoder
            encoder.Frames.Add(BitmapFrame.Create(Img))
            Using stream As MemoryStream = New MemoryStream
                encoder.Save(stream)
                Return stream.ToArray()
            End Using
        End Function
    End Class
End Namespace
