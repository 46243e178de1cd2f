Imports System.Drawing.Printing

Namespace Alrevo.Printing
    ''' <summary>
    ''' Prints one image at the top left of the margin bounds, shrunk to fit and never enlarged. It
    ''' owns the image and disposes it in Dispose.
    ''' </summary>
    Public Class PrintImage
        Inherits PrintObjectBase
        Implements IDisposable

        Dim Img As System.Drawing.Image

        ''' <summary>
        ''' The image is not copied. Disposing this object disposes the caller's image.
        ''' </summary>
        Public Sub New(ImageToPrint As System.Drawing.Image)
            Img = ImageToPrint
        End Sub

        Private Sub PD_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PD.PrintPage
            If Not Img Is Nothing Then
                Dim ImageWidth As Integer
                Dim ImageHeight As Integer

                ' Margin bounds are in hundredths of an inch and are compared directly with the
                ' pixel size. A 650-pixel-wide image therefore fills 6.5 inches.
                Dim AreaSize As System.Windows.Size = New System.Windows.Size(e.MarginBounds.Width, e.MarginBounds.Height)

                Dim ScaleWidth As Single = AreaSize.Width / Img.Width * 100
                Dim ScaleHeigth As Single = AreaSize.Height / Img.Height * 100

                ' The original size is kept only when both sides fit. Otherwise the smaller scale
                ' applies to both sides to keep the aspect ratio. For example, a 650x900 area and
                ' a 1300x900 image give scales 50 and 100, so the image prints at 650x450.
                If ScaleWidth > 100 And ScaleHeigth > 100 Then
                    ImageWidth = Img.Width
                    ImageHeight = Img.Height
                ElseIf ScaleWidth < ScaleHeigth Then
                    ImageWidth = CInt(Img.Width * ScaleWidth / 100)
                    ImageHeight = CInt(Img.Height * ScaleWidth / 100)
                Else
                    ImageWidth = CInt(Img.Width * ScaleHeigth / 100)
                    ImageHeight = CInt(Img.Height * ScaleHeigth / 100)
                End If

                ' Draw the image
                e.Graphics.DrawImage(Img, e.MarginBounds.X, e.MarginBounds.Y, ImageWidth, ImageHeight)
            End If

        End Sub

#Region " IDisposable Support "
        ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        Private disposedValue As Boolean ' Ermittelt, ob Objekt mehrfach aufgerufen wird.

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' The flag makes a second Dispose a no-op.
            If Not Me.disposedValue Then
                If disposing Then
                    ' The image is released only on an explicit Dispose. There is no finalizer
                    ' path.
                    If Img IsNot Nothing Then Img.Dispose()
                End If


            End If
            Me.disposedValue = True
        End Sub

        ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode oben in der Dispose(ByVal disposing As Boolean)-Überladung ein.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
