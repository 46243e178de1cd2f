Imports System.Windows.Media.Imaging

Namespace Alrevo.Controls
''' <summary>
''' A flat button showing one image of the given size at Preview_Opacity.
''' </summary>
Public Class ImageButton
    Inherits Button

    Public Property ImagePath As String
    Public Property Width_Image As Double = 16
    Public Property Height_Image As Double = 16
    Public Property Preview_Opacity As Double = 1

    Private imgImage As New Image

    ''' <summary>
    ''' Clears the background and the border so that only the image shows. The Image is made the
    ''' Content here, before markup sets any of the properties above.
    ''' </summary>
    Public Sub New()
        Background = Brushes.Transparent
        BorderThickness = New Thickness(0)
        Content = imgImage
    End Sub

    ''' <summary>
    ''' Reads ImagePath, the size and the opacity once, after markup has set them, so changing them
    ''' later does not reach the image. With no ImagePath the image stays empty.
    ''' </summary>
    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        If Not String.IsNullOrEmpty(ImagePath) Then imgImage.Source = Tools.SystemTools.GetImageFromResource(ImagePath)
        imgImage.Width = Width_Image
        imgImage.Height = Height_Image
        imgImage.Opacity = Preview_Opacity
    End Sub
End Class
End Namespace
