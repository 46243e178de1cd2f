' Multiplies the values of a WPF multi-binding into one Double, for one-way bindings only.
Imports System.Windows.Data

Namespace Alrevo.Converters
Public Class MultiplyConverter
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        ' The product starts at 1.0, the neutral factor. Values that are not boxed Doubles, such
        ' as an Integer or an unset value, are skipped rather than zeroing the result, so with no
        ' Doubles the result is 1.0.
        Dim result As Double = 1.0
        For i As Integer = 0 To values.Length - 1 Step +1
            If (TypeOf values(i) Is [Double]) Then
                result *= DirectCast(values(i), [Double])
            End If
        Next

        Return result
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        ' Any two-way use throws.
        Throw New System.Exception("Not implemented")
    End Function
End Class
End Namespace
