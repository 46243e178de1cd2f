' Stand-in for Microsoft.WindowsAPICodePack.Shell (the Windows shell; not served by any registry
' here): thumbnails are decoded from the file itself, which works for image files; the shell's media
' properties are not known here and read as Nothing.
Imports System.Windows.Media.Imaging

Namespace Microsoft.WindowsAPICodePack.Shell

    Public Class ShellFile
        Implements IDisposable

        Public ReadOnly Property Path As String
        Public ReadOnly Property Thumbnail As ShellThumbnail
        Public ReadOnly Property Properties As New ShellProperties

        Private Sub New(path As String)
            Me.Path = path
            Thumbnail = New ShellThumbnail(path)
        End Sub

        Public Shared Function FromFilePath(path As String) As ShellFile
            If Not IO.File.Exists(path) Then Throw New IO.FileNotFoundException(path)
            Return New ShellFile(path)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The picture of a file, at most 256 pixels wide and high.</summary>
    Public Class ShellThumbnail
        Private Const ExtraLargeSize As Integer = 256
        Private ReadOnly Path As String

        Friend Sub New(path As String)
            Me.Path = path
        End Sub

        Public ReadOnly Property BitmapSource As BitmapSource
            Get
                Return ExtraLargeBitmapSource
            End Get
        End Property

        ''' <summary>
        ''' Unlike the code pack's shell thumbnail of up to 1024 pixels, the file is decoded as an
        ''' image 256 pixels wide, with its height scaled to keep the shape; a file that is not an
        ''' image throws.
        ''' </summary>
        Public ReadOnly Property ExtraLargeBitmapSource As BitmapSource
            Get
                Dim image As New BitmapImage
                image.BeginInit()
                image.CacheOption = BitmapCacheOption.OnLoad
                image.UriSource = New Uri(IO.Path.GetFullPath(Path))
                image.DecodePixelWidth = ExtraLargeSize
                image.EndInit()
                image.Freeze()
                Return image
            End Get
        End Property

        ''' <summary>
        ''' The longer edge is at most 256 pixels and the picture is never enlarged: 1000 by 500
        ''' gives 256 by 128.
        ''' </summary>
        Public ReadOnly Property ExtraLargeBitmap As System.Drawing.Bitmap
            Get
                Using original = System.Drawing.Image.FromFile(Path)
                    Dim scale = Math.Min(1.0, ExtraLargeSize / Math.Max(original.Width, original.Height))
                    Return New System.Drawing.Bitmap(original, Math.Max(1, CInt(original.Width * scale)), Math.Max(1, CInt(original.Height * scale)))
                End Using
            End Get
        End Property
    End Class

    Public Class ShellProperties
        Public ReadOnly Property System As New ShellSystemProperties
    End Class

    Public Class ShellSystemProperties
        Public ReadOnly Property Media As New ShellMediaProperties
    End Class

    Public Class ShellMediaProperties
        ''' <summary>The play time in 100-nanosecond units; not known here.</summary>
        Public ReadOnly Property Duration As New ShellProperty(Of ULong?)
    End Class

    Public Class ShellProperty(Of T)
        Public Property Value As T
    End Class

    Public Enum StockIconIdentifier
        Shield
    End Enum

    Public Enum StockIconSize
        Small
        Large
        ShellSize
    End Enum

    ''' <summary>A system icon, taken from the system's own icons.</summary>
    Public Class StockIcon
        Public ReadOnly Property Identifier As StockIconIdentifier
        Public Property CurrentSize As StockIconSize = StockIconSize.Large

        Public Sub New(identifier As StockIconIdentifier)
            Me.Identifier = identifier
        End Sub

        Public ReadOnly Property BitmapSource As BitmapSource
            Get
                ' ShellSize gives 32 pixels here, as Large does, rather than the shell's own icon
                ' size.
                Dim size = If(CurrentSize = StockIconSize.Small, 16, 32)
                Using icon As New System.Drawing.Icon(System.Drawing.SystemIcons.Shield, size, size)
                    Return System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(icon.Handle, Int32Rect.Empty, BitmapSizeOptions.FromWidthAndHeight(size, size))
                End Using
            End Get
        End Property
    End Class

End Namespace
