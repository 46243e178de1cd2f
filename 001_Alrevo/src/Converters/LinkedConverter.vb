Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports Alrevo.Converter

Namespace Alrevo.Converters
''' <summary>
''' Lets a WPF binding show an image in place of a flag. Only the Convert direction yields a value.
''' </summary>
Public Class LinkedConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Both images are loaded on every call. A true value shows the link image, a false one the
        ' pencil.
        Dim imageUri1 As BitmapImage = Tools.SystemTools.GetImageFromResource("/Controls/Images/Pencil.png")
        Dim imageUri2 As BitmapImage = Tools.SystemTools.GetImageFromResource("/Controls/Images/Link.png")

        ' Format.ToBoolean alone decides the image, so whatever it returns for null or non-boolean
        ' input picks the one shown.
        If Format.ToBoolean(value) Then
            Return imageUri2
        Else
            Return imageUri1
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' No image is ever turned back into a flag; any input gives Nothing.
        Return Nothing
    End Function
End Class
End Namespace
