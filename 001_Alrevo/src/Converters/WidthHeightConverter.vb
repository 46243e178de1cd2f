Imports System.Windows.Data

Namespace Alrevo.Converters
''' <summary>
''' Scales a bound size, such as a width or height, by a factor passed as the binding's
''' ConverterParameter.
''' </summary>
Public Class WidthHeightConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' The result is value times parameter. Example: value 200 with parameter 0.5 gives 100.
        Dim Multiplier As Double = Converter.Format.ToComma(parameter)
        ' The bound value is read through ToNumericDbl, and the product is returned as a Double.
        Return Converter.Format.ToNumericDbl(value) * Multiplier
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Only one direction is supported; any input gives Nothing.
        Return Nothing
    End Function
End Class
End Namespace
