' Stand-in for Xceed's Extended WPF Toolkit (not served by any registry here): a colour picker, a
' drop-down of the named colours whose SelectedColor raises SelectedColorChanged.
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Xceed.Wpf.Toolkit

    Public Class ColorPicker
        Inherits ComboBox

        Public Shared ReadOnly SelectedColorProperty As DependencyProperty = DependencyProperty.Register("SelectedColor", GetType(Color), GetType(ColorPicker), New FrameworkPropertyMetadata(Colors.Black, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedColorChanged))

        Public Event SelectedColorChanged As RoutedPropertyChangedEventHandler(Of Color)

        Public Sub New()
            Dim swatch As New FrameworkElementFactory(GetType(Border))
            swatch.SetValue(Border.WidthProperty, 40.0)
            swatch.SetValue(Border.HeightProperty, 14.0)
            swatch.SetValue(Border.BorderBrushProperty, Brushes.Gray)
            swatch.SetValue(Border.BorderThicknessProperty, New Thickness(1))
            swatch.SetBinding(Border.BackgroundProperty, New Binding())
            ItemTemplate = New DataTemplate With {.VisualTree = swatch}
            ' Only the named colours of the Colors class are offered here. A SelectedColor outside
            ' them is stored but selects no item. The toolkit's picker also has an advanced mode
            ' that picks any colour.
            ItemsSource = GetType(Colors).GetProperties().Select(Function(p) New SolidColorBrush(CType(p.GetValue(Nothing), Color))).ToList()
        End Sub

        Public Property SelectedColor As Color
            Get
                Return CType(GetValue(SelectedColorProperty), Color)
            End Get
            Set(value As Color)
                SetValue(SelectedColorProperty, value)
            End Set
        End Property

        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            Dim brush = TryCast(SelectedItem, SolidColorBrush)
            If brush IsNot Nothing Then SelectedColor = brush.Color
        End Sub

        Private Shared Sub OnSelectedColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim picker = CType(d, ColorPicker)
            Dim color = CType(e.NewValue, Color)
            Dim brush = CType(picker.ItemsSource, IEnumerable(Of SolidColorBrush)).FirstOrDefault(Function(b) b.Color = color)
            If brush IsNot Nothing Then picker.SelectedItem = brush
            picker.RaiseSelectedColorChanged(CType(e.OldValue, Color), color)
        End Sub

        Private Sub RaiseSelectedColorChanged(oldColor As Color, newColor As Color)
            RaiseEvent SelectedColorChanged(Me, New RoutedPropertyChangedEventArgs(Of Color)(oldColor, newColor))
        End Sub
    End Class

End Namespace
