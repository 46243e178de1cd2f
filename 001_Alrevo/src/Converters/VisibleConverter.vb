' Maps a value read as Boolean to WPF Visibility, and the converter parameter can invert that
' mapping.
Imports System.Windows
Imports System.Windows.Data

Namespace Alrevo.Converters
Public Class VisibleConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' A true parameter inverts the mapping: a true value collapses and a false one shows.
        ' Otherwise true shows and false collapses. Collapsed also frees the element's layout
        ' space.
        If Converter.Format.ToBoolean(parameter) Then
            If Converter.Format.ToBoolean(value) Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        Else
            If Converter.Format.ToBoolean(value) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End If
    End Function

    ''' <summary>
    ''' There is no reverse mapping; Nothing is returned.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
End Namespace
