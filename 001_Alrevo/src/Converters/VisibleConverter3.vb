' Maps whether a value equals the empty string to WPF Visibility, and the parameter chooses which
' case is shown.
Imports System.Windows
Imports System.Windows.Data

Namespace Alrevo.Converters
''' <summary>
''' Zeigt Elemente, die leer sind, nicht an
''' </summary>
Public Class VisibleConverter3
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' A true parameter shows only empty values; otherwise empty values collapse and anything
        ' else shows. The comparison with "" is late-bound, so a Nothing value also counts as
        ' empty: Nothing with a false parameter gives Collapsed.
        If Converter.Format.ToBoolean(parameter) Then
            If value = "" Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        Else
            If value = "" Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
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
