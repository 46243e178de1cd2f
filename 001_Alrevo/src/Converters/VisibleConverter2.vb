' Maps whether a value is Nothing to WPF Visibility; empty strings or zero still count as present.
Imports System.Windows
Imports System.Windows.Data

Namespace Alrevo.Converters
''' <summary>
''' Zeigt Elemente, die leer sind, nicht an
''' </summary>
Public Class VisibleConverter2
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' With a true parameter, non-null values show and Nothing collapses. Otherwise the result
        ' is reversed, so only a Nothing value is visible, e.g. a bound empty string is then
        ' Collapsed.
        If Converter.Format.ToBoolean(parameter) Then
            If value Is Nothing Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        Else
            If value Is Nothing Then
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
