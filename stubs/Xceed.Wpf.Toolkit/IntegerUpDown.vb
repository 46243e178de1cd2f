' Stand-in for Xceed's Extended WPF Toolkit (not served by any registry here): a small working
' up-down box for whole numbers, mapped to the toolkit's XAML namespace.
Imports System.Globalization
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>

Namespace Xceed.Wpf.Toolkit

    ''' <summary>A number box with up and down buttons; Value stays between Minimum and Maximum, and is Nothing when empty.</summary>
    Public Class IntegerUpDown
        Inherits ContentControl

        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Integer?), GetType(IntegerUpDown), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnValueChanged, AddressOf CoerceValue))

        Private ReadOnly Box As New TextBox With {.VerticalContentAlignment = VerticalAlignment.Center}

        Public Sub New()
            Dim up As New RepeatButton With {.Content = "▲", .FontSize = 7}
            Dim down As New RepeatButton With {.Content = "▼", .FontSize = 7}
            ' The buttons and arrow keys always step by 1, and an empty box counts as 0. The
            ' toolkit instead steps by its Increment property.
            AddHandler up.Click, Sub() Value = If(Value, 0) + 1
            AddHandler down.Click, Sub() Value = If(Value, 0) - 1
            AddHandler Box.LostFocus, Sub() ReadText()
            AddHandler Box.PreviewKeyDown,
                Sub(sender As Object, e As KeyEventArgs)
                    If e.Key = Key.Up Then Value = If(Value, 0) + 1 : e.Handled = True
                    If e.Key = Key.Down Then Value = If(Value, 0) - 1 : e.Handled = True
                    If e.Key = Key.Enter Then ReadText()
                End Sub
            Dim buttons As New UniformGrid With {.Rows = 2, .Width = 16}
            buttons.Children.Add(up)
            buttons.Children.Add(down)
            DockPanel.SetDock(buttons, Dock.Right)
            Dim panel As New DockPanel
            panel.Children.Add(buttons)
            panel.Children.Add(Box)
            Content = panel
        End Sub

        Public Property Value As Integer?
            Get
                Return CType(GetValue(ValueProperty), Integer?)
            End Get
            Set(v As Integer?)
                SetValue(ValueProperty, v)
            End Set
        End Property

        ''' <summary>
        ''' These are plain properties here, whereas the toolkit makes them dependency properties.
        ''' So they cannot be bound in XAML, and changing them does not re-coerce the current Value.
        ''' </summary>
        Public Property Minimum As Integer = Integer.MinValue
        Public Property Maximum As Integer = Integer.MaxValue

        Private Sub ReadText()
            Dim number As Integer
            If Box.Text.Trim() = "" Then
                Value = Nothing
            ElseIf Integer.TryParse(Box.Text, NumberStyles.Integer, CultureInfo.CurrentCulture, number) Then
                Value = number
            End If
            Box.Text = If(Value.HasValue, Value.Value.ToString(CultureInfo.CurrentCulture), "")
        End Sub

        Private Shared Function CoerceValue(d As DependencyObject, value As Object) As Object
            Dim box = CType(d, IntegerUpDown)
            Dim v = CType(value, Integer?)
            If Not v.HasValue Then Return value
            Return Math.Max(box.Minimum, Math.Min(box.Maximum, v.Value))
        End Function

        Private Shared Sub OnValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim v = CType(e.NewValue, Integer?)
            CType(d, IntegerUpDown).Box.Text = If(v.HasValue, v.Value.ToString(CultureInfo.CurrentCulture), "")
        End Sub
    End Class

End Namespace
