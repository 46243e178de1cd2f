' Stand-in for DevExpress WPF, namespace DevExpress.Xpf.Gauges: gauges are drawn by a renderer, so
' these hold their scales, needles and values and show the needles' values as text.
Imports System.Windows.Markup

Namespace DevExpress.Xpf.Gauges

    Public Class GaugeValueElement
        Inherits FrameworkElement

        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Double), GetType(GaugeValueElement), New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

        Public Property Value As Double
            Get
                Return CDbl(GetValue(ValueProperty))
            End Get
            Set(value As Double)
                SetValue(ValueProperty, value)
            End Set
        End Property
    End Class

    Public Class ArcScaleNeedle
        Inherits GaugeValueElement
    End Class

    Public Class ScaleCustomLabel
        Inherits GaugeValueElement

        Public Property Content As Object
    End Class

    Public Class ArcScaleLayer
        Inherits FrameworkElement
    End Class

    Public Class ArcScaleRange
        Inherits FrameworkElement

        Public Property StartValue As RangeValue
        Public Property EndValue As RangeValue
    End Class

    ''' <summary>A value of a range, given as a number.</summary>
    <ComponentModel.TypeConverter(GetType(RangeValueConverter))>
    Public Structure RangeValue
        Public ReadOnly Property Value As Double

        Public Sub New(value As Double)
            Me.Value = value
        End Sub
    End Structure

    Public Class RangeValueConverter
        Inherits ComponentModel.TypeConverter

        Public Overrides Function CanConvertFrom(context As ComponentModel.ITypeDescriptorContext, sourceType As Type) As Boolean
            Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertFrom(context As ComponentModel.ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object) As Object
            ' Only a plain number in the invariant culture is accepted here. A percent string such
            ' as "50%", which DevExpress's RangeValue reads as a share of the scale, makes
            ' Double.Parse throw a FormatException in this stub.
            Return New RangeValue(Double.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture))
        End Function
    End Class

    ''' <summary>A round scale: its needles, ranges, layers and labels, which are its logical children so their bindings find the gauge's names.</summary>
    Public Class ArcScale
        Inherits FrameworkElement

        Public Sub New()
            For Each list As Specialized.INotifyCollectionChanged In {Needles, Ranges, Layers, CustomElements}
                AddHandler list.CollectionChanged, Sub(sender, e) If e.NewItems IsNot Nothing Then e.NewItems.OfType(Of Object).ToList().ForEach(AddressOf AddLogicalChild)
            Next
        End Sub

        Public Property StartValue As Double
        Public Property EndValue As Double = 100
        Public Property StartAngle As Double
        Public Property EndAngle As Double
        Public Property MajorIntervalCount As Integer
        Public ReadOnly Property Needles As New ObjectModel.ObservableCollection(Of ArcScaleNeedle)
        Public ReadOnly Property Ranges As New ObjectModel.ObservableCollection(Of ArcScaleRange)
        Public ReadOnly Property Layers As New ObjectModel.ObservableCollection(Of ArcScaleLayer)
        Public ReadOnly Property CustomElements As New ObjectModel.ObservableCollection(Of FrameworkElement)
    End Class

    ''' <summary>Shows the values of its needles as text.</summary>
    <ContentProperty("Scales")>
    Public Class CircularGaugeControl
        Inherits ContentControl

        Public ReadOnly Property Scales As New ObjectModel.ObservableCollection(Of ArcScale)

        Public Sub New()
            Dim text As New TextBlock With {.HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
            Content = text
            AddHandler Scales.CollectionChanged,
                Sub(sender, e)
                    If e.NewItems IsNot Nothing Then e.NewItems.OfType(Of Object).ToList().ForEach(AddressOf AddLogicalChild)
                    ' The needles are gathered only when Scales changes. A needle added to a scale
                    ' after that scale joined the gauge is left out of the text, whereas
                    ' DevExpress draws every needle of every scale.
                    Dim needles = Scales.SelectMany(Function(s) s.Needles).ToList()
                    Dim bind As New MultiBinding With {.Converter = New JoinConverter}
                    For Each needle In needles
                        bind.Bindings.Add(New Binding("Value") With {.Source = needle})
                    Next
                    If needles.Count > 0 Then text.SetBinding(TextBlock.TextProperty, bind)
                End Sub
        End Sub

        Private Class JoinConverter
            Implements IMultiValueConverter

            Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
                Return String.Join(" / ", values.Select(Function(v) If(TypeOf v Is Double, CDbl(v).ToString("0.#", culture), "")))
            End Function

            Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
                Throw New NotSupportedException()
            End Function
        End Class
    End Class

    ''' <summary>A digital display: shows its Text.</summary>
    Public Class DigitalGaugeControl
        Inherits ContentControl

        Public Property Text As String
            Get
                Return CStr(Content)
            End Get
            Set(value As String)
                Content = value
            End Set
        End Property
    End Class

End Namespace
