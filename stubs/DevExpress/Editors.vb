' Stand-in for DevExpress WPF, namespace DevExpress.Xpf.Editors: editors built on WPF's TextBox,
' DatePicker and ComboBox that keep EditValue and raise EditValueChanged when it changes.
Imports System.Globalization

Namespace DevExpress.Xpf.Editors

    Public Delegate Sub EditValueChangedEventHandler(sender As Object, e As EditValueChangedEventArgs)

    Public Class EditValueChangedEventArgs
        Inherits RoutedEventArgs

        Public ReadOnly Property OldValue As Object
        Public ReadOnly Property NewValue As Object

        Public Sub New(oldValue As Object, newValue As Object)
            Me.OldValue = oldValue
            Me.NewValue = newValue
        End Sub
    End Class

    Public Enum MaskType
        None
        DateTime
        Numeric
        RegEx
        Simple
    End Enum

    ''' <summary>
    ''' A text box whose EditValue is its text, or with MaskType DateTime a date shown in the Mask
    ''' format, or with MaskType Numeric a number.
    ''' </summary>
    Public Class TextEdit
        Inherits TextBox

        Public Shared ReadOnly EditValueProperty As DependencyProperty = DependencyProperty.Register("EditValue", GetType(Object), GetType(TextEdit), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnEditValueChanged))

        Public Event EditValueChanged As EditValueChangedEventHandler

        Private Syncing As Boolean

        Public Property EditValue As Object
            Get
                Return GetValue(EditValueProperty)
            End Get
            Set(value As Object)
                SetValue(EditValueProperty, value)
            End Set
        End Property

        Public Property MaskType As MaskType
        Public Property Mask As String
        Public Property MaskUseAsDisplayFormat As Boolean
        ''' <summary>
        ''' NullText, ShowClearButton and AllowNullInput are kept but not read: an empty box shows
        ''' no null text and no clear button. DevExpress shows both.
        ''' </summary>
        Public Property NullText As String
        Public Property ShowClearButton As Boolean = True
        Public Property AllowNullInput As Boolean = True

        ''' <summary>The text that shows a value.</summary>
        Protected Overridable Function FormatValue(value As Object) As String
            If value Is Nothing Then Return ""
            If Not String.IsNullOrEmpty(Mask) AndAlso TypeOf value Is IFormattable Then Return CType(value, IFormattable).ToString(Mask, CultureInfo.CurrentCulture)
            Return value.ToString()
        End Function

        ''' <summary>The value a text stands for: Nothing when it does not parse.</summary>
        Protected Overridable Function ParseText(text As String) As Object
            ' The mask never limits typing, and the RegEx and Simple types keep the text as it is.
            ' For DateTime or Numeric, text that does not parse sets EditValue to Nothing.
            ' DevExpress masks block input that does not fit.
            If text = "" Then Return Nothing
            Select Case MaskType
                Case MaskType.DateTime
                    Dim d As Date
                    If Date.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then Return d
                    Return Nothing
                Case MaskType.Numeric
                    Dim n As Decimal
                    If Decimal.TryParse(text, NumberStyles.Number, CultureInfo.CurrentCulture, n) Then Return n
                    Return Nothing
            End Select
            Return text
        End Function

        Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            If Syncing Then Return
            Syncing = True
            EditValue = ParseText(Text)
            Syncing = False
        End Sub

        Protected Overridable Sub OnEditValueChanged(oldValue As Object, newValue As Object)
            If Not Syncing Then
                Syncing = True
                Text = FormatValue(newValue)
                Syncing = False
            End If
            RaiseEvent EditValueChanged(Me, New EditValueChangedEventArgs(oldValue, newValue))
        End Sub

        Private Shared Sub OnEditValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, TextEdit).OnEditValueChanged(e.OldValue, e.NewValue)
        End Sub
    End Class

    ''' <summary>A number box: the up and down keys and the mouse wheel step Value between MinValue and MaxValue.</summary>
    Public Class SpinEdit
        Inherits TextEdit

        Public Property IsFloatValue As Boolean = True
        Public Property MinValue As Decimal? 
        Public Property MaxValue As Decimal?
        Public Property Increment As Decimal = 1

        Public Sub New()
            MaskType = MaskType.Numeric
            EditValue = 0D
        End Sub

        Public Property Value As Decimal
            Get
                Return If(EditValue Is Nothing, 0D, Convert.ToDecimal(EditValue, CultureInfo.CurrentCulture))
            End Get
            Set(v As Decimal)
                EditValue = v
            End Set
        End Property

        Protected Overrides Function ParseText(text As String) As Object
            Dim v = MyBase.ParseText(text)
            If v Is Nothing Then Return Nothing
            Return Limit(CDec(v))
        End Function

        Private Function Limit(v As Decimal) As Decimal
            If Not IsFloatValue Then v = Decimal.Truncate(v)
            If MinValue.HasValue AndAlso v < MinValue.Value Then v = MinValue.Value
            If MaxValue.HasValue AndAlso v > MaxValue.Value Then v = MaxValue.Value
            Return v
        End Function

        Private Sub Spin(steps As Integer)
            Value = Limit(Value + steps * Increment)
        End Sub

        ''' <summary>
        ''' No spin buttons are drawn, so only the Up and Down keys and the wheel (while focused)
        ''' step the value; DevExpress SpinEdit also shows up and down buttons.
        ''' </summary>
        Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
            MyBase.OnPreviewKeyDown(e)
            If e.Key = Key.Up Then Spin(1) : e.Handled = True
            If e.Key = Key.Down Then Spin(-1) : e.Handled = True
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseWheelEventArgs)
            MyBase.OnMouseWheel(e)
            If IsKeyboardFocusWithin Then Spin(Math.Sign(e.Delta)) : e.Handled = True
        End Sub
    End Class

    ''' <summary>An editor whose value is EditValue.</summary>
    Public Interface IBaseEdit
        Property EditValue As Object
    End Interface

    ''' <summary>A date picker whose EditValue is the picked date, or Nothing.</summary>
    Public Class DateEdit
        Inherits DatePicker
        Implements IBaseEdit

        Public Shared ReadOnly EditValueProperty As DependencyProperty = DependencyProperty.Register("EditValue", GetType(Object), GetType(DateEdit), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnEditValueChanged))

        Public Event EditValueChanged As EditValueChangedEventHandler

        Private Sub RaiseEditValueChanged(sender As Object, e As EditValueChangedEventArgs)
            RaiseEvent EditValueChanged(sender, e)
        End Sub

        Public Property EditValue As Object Implements IBaseEdit.EditValue
            Get
                Return GetValue(EditValueProperty)
            End Get
            Set(value As Object)
                SetValue(EditValueProperty, value)
            End Set
        End Property

        Public Property DateTime As Date
            Get
                Return If(TypeOf EditValue Is Date, CDate(EditValue), Date.MinValue)
            End Get
            Set(value As Date)
                EditValue = value
            End Set
        End Property

        ''' <summary>
        ''' Mask and MaskUseAsDisplayFormat are kept but not applied, so the picker shows dates in
        ''' its own format; DevExpress DateEdit displays and edits the date by this mask.
        ''' </summary>
        Public Property Mask As String
        Public Property MaskUseAsDisplayFormat As Boolean
        Public Property ShowClearButton As Boolean = True
        Public Property AllowNullInput As Boolean = True

        Protected Overrides Sub OnSelectedDateChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectedDateChanged(e)
            ' The picker holds the day only: the time of the edit value is kept.
            Dim old As Date? = If(TypeOf EditValue Is Date, CDate(EditValue), CType(Nothing, Date?))
            Dim picked = SelectedDate
            If picked.HasValue AndAlso old.HasValue Then picked = picked.Value.Date + old.Value.TimeOfDay
            If Not Nullable.Equals(picked, old) Then EditValue = If(picked.HasValue, CObj(picked.Value), Nothing)
        End Sub

        Private Shared Sub OnEditValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim edit = CType(d, DateEdit)
            Dim value As Date? = If(TypeOf e.NewValue Is Date, CDate(e.NewValue), CType(Nothing, Date?))
            If Not Nullable.Equals(edit.SelectedDate, If(value.HasValue, value.Value.Date, CType(Nothing, Date?))) Then edit.SelectedDate = If(value.HasValue, value.Value.Date, CType(Nothing, Date?))
            edit.RaiseEditValueChanged(edit, New EditValueChangedEventArgs(e.OldValue, e.NewValue))
        End Sub
    End Class

    ''' <summary>A named list of colours.</summary>
    Public Class CustomPalette
        Public ReadOnly Property Name As String
        Public ReadOnly Property Colors As IList(Of Color)

        Public Sub New(name As String, colors As IList(Of Color))
            Me.Name = name
            Me.Colors = colors
        End Sub
    End Class

    Public Class PaletteCollection
        Inherits List(Of CustomPalette)

        Public ReadOnly Property Name As String

        Public Sub New(name As String, ParamArray palettes As CustomPalette())
            MyBase.New(palettes)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>A colour picker: a drop-down of the palettes' colours whose EditValue is the picked Color.</summary>
    Public Class ColorEdit
        Inherits ComboBox
        Implements IBaseEdit

        Public Shared ReadOnly EditValueProperty As DependencyProperty = DependencyProperty.Register("EditValue", GetType(Object), GetType(ColorEdit), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnEditValueChanged))

        Public Event EditValueChanged As EditValueChangedEventHandler

        Private Sub RaiseEditValueChanged(sender As Object, e As EditValueChangedEventArgs)
            RaiseEvent EditValueChanged(sender, e)
        End Sub

        Private PaletteList As PaletteCollection

        Public Sub New()
            Dim swatch As New FrameworkElementFactory(GetType(Border))
            swatch.SetValue(Border.WidthProperty, 16.0)
            swatch.SetValue(Border.HeightProperty, 16.0)
            swatch.SetValue(Border.BorderBrushProperty, Brushes.Gray)
            swatch.SetValue(Border.BorderThicknessProperty, New Thickness(1))
            swatch.SetBinding(Border.BackgroundProperty, New Binding With {.Converter = New ColorToBrush})
            ItemTemplate = New DataTemplate With {.VisualTree = swatch}
            ItemsSource = GetType(Colors).GetProperties().Select(Function(p) CType(p.GetValue(Nothing), Color)).ToList()
        End Sub

        Public Property EditValue As Object Implements IBaseEdit.EditValue
            Get
                Return GetValue(EditValueProperty)
            End Get
            Set(value As Object)
                SetValue(EditValueProperty, value)
            End Set
        End Property

        Public Property Color As Color
            Get
                Return If(TypeOf EditValue Is Color, CType(EditValue, Color), Colors.Transparent)
            End Get
            Set(value As Color)
                EditValue = value
            End Set
        End Property

        Public Property Palettes As PaletteCollection
            Get
                Return PaletteList
            End Get
            Set(value As PaletteCollection)
                PaletteList = value
                If value IsNot Nothing Then ItemsSource = value.SelectMany(Function(p) p.Colors).ToList()
            End Set
        End Property

        ''' <summary>
        ''' These three are not read: the drop-down is a single list of swatches with no
        ''' default-colour button, no more-colours button and no columns. In DevExpress, these set
        ''' up the colour palette.
        ''' </summary>
        Public Property ShowDefaultColorButton As Boolean = True
        Public Property ShowMoreColorsButton As Boolean = True
        Public Property ColumnCount As Integer = 10

        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            If SelectedItem IsNot Nothing AndAlso Not Equals(SelectedItem, EditValue) Then EditValue = SelectedItem
        End Sub

        Private Shared Sub OnEditValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim edit = CType(d, ColorEdit)
            If Not Equals(edit.SelectedItem, e.NewValue) Then edit.SelectedItem = e.NewValue
            edit.RaiseEditValueChanged(edit, New EditValueChangedEventArgs(e.OldValue, e.NewValue))
        End Sub

        Private Class ColorToBrush
            Implements IValueConverter

            Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
                Return If(TypeOf value Is Color, New SolidColorBrush(CType(value, Color)), Nothing)
            End Function

            Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
                Throw New NotSupportedException()
            End Function
        End Class
    End Class

    Public Class PopupColorEdit
        Inherits ColorEdit
    End Class

End Namespace
