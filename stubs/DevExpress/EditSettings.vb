' Stand-in for DevExpress WPF, namespace DevExpress.Xpf.Editors.Settings: each settings object says
' which WPF editor a bar item or grid column shows, and which of its properties holds the value.
Namespace DevExpress.Xpf.Editors.Settings

    Public Enum EditSettingsHorizontalAlignment
        [Default]
        Left
        Right
        Center
        Stretch
    End Enum

    Public MustInherit Class BaseEditSettings
        Inherits DependencyObject

        ''' <summary>
        ''' Kept but not passed to the editors that CreateEditor makes, so content alignment is not
        ''' changed; DevExpress aligns the editor's content by it.
        ''' </summary>
        Public Property HorizontalContentAlignment As EditSettingsHorizontalAlignment

        ''' <summary>The property of the editor that holds the value.</summary>
        Public MustOverride ReadOnly Property ValueProperty As DependencyProperty

        Public MustOverride Function CreateEditor() As FrameworkElement

        ''' <summary>The display format of a value, or Nothing for its plain text.</summary>
        Public Overridable ReadOnly Property DisplayFormat As String
            Get
                ' DevExpress lets the display format be set on any settings object. Here it is
                ' read-only, and only TextEditSettings gives one: its Mask, when
                ' MaskUseAsDisplayFormat is set.
                Return Nothing
            End Get
        End Property
    End Class

    Public Class TextEditSettings
        Inherits BaseEditSettings

        Public Property Mask As String
        Public Property MaskUseAsDisplayFormat As Boolean

        Public Overrides ReadOnly Property ValueProperty As DependencyProperty
            Get
                Return TextEdit.EditValueProperty
            End Get
        End Property

        Public Overrides Function CreateEditor() As FrameworkElement
            Return New TextEdit With {.Mask = Mask, .MaskUseAsDisplayFormat = MaskUseAsDisplayFormat, .MinWidth = 80}
        End Function

        Public Overrides ReadOnly Property DisplayFormat As String
            Get
                Return If(MaskUseAsDisplayFormat, Mask, Nothing)
            End Get
        End Property
    End Class

    Public Class MemoEditSettings
        Inherits TextEditSettings

        Public Property MemoTextWrapping As TextWrapping = TextWrapping.NoWrap
        Public Property MemoAcceptsReturn As Boolean = True
        Public Property MemoAcceptsTab As Boolean
        Public Property MemoHorizontalScrollBarVisibility As ScrollBarVisibility = ScrollBarVisibility.Auto
        Public Property MemoVerticalScrollBarVisibility As ScrollBarVisibility = ScrollBarVisibility.Auto
        Public Property ShowIcon As Boolean = True
        Public Property PopupWidth As Double = 250
        Public Property PopupHeight As Double = 150

        ''' <summary>A text box of several lines, up to PopupHeight high.</summary>
        Public Overrides Function CreateEditor() As FrameworkElement
            ' This is a plain text box of several lines shown inline, at most PopupHeight high.
            ' ShowIcon, PopupWidth and Mask are not used. DevExpress edits memo text in a popup
            ' that opens from an icon.
            Return New TextEdit With {.AcceptsReturn = MemoAcceptsReturn, .AcceptsTab = MemoAcceptsTab, .TextWrapping = MemoTextWrapping, .MinWidth = 80, .MaxHeight = PopupHeight,
                .HorizontalScrollBarVisibility = MemoHorizontalScrollBarVisibility, .VerticalScrollBarVisibility = MemoVerticalScrollBarVisibility}
        End Function
    End Class

    Public Class DateEditSettings
        Inherits TextEditSettings

        ''' <summary>A time mask ("t", "T") edits the time as text, any other the date in a date picker.</summary>
        Private ReadOnly Property IsTime As Boolean
            Get
                Return Mask = "t" OrElse Mask = "T"
            End Get
        End Property

        Public Overrides ReadOnly Property ValueProperty As DependencyProperty
            Get
                Return If(IsTime, TextEdit.EditValueProperty, DateEdit.EditValueProperty)
            End Get
        End Property

        Public Overrides Function CreateEditor() As FrameworkElement
            If IsTime Then Return New TextEdit With {.MaskType = MaskType.DateTime, .Mask = Mask, .MaskUseAsDisplayFormat = MaskUseAsDisplayFormat, .MinWidth = 60}
            Return New DateEdit With {.Mask = Mask, .MaskUseAsDisplayFormat = MaskUseAsDisplayFormat}
        End Function
    End Class

    Public Class CheckEditSettings
        Inherits BaseEditSettings

        Public Shared ReadOnly ContentProperty As DependencyProperty = DependencyProperty.Register("Content", GetType(Object), GetType(CheckEditSettings))

        ''' <summary>The caption of the check box; a later change shows in the editors made before it.</summary>
        Public Property Content As Object
            Get
                Return GetValue(ContentProperty)
            End Get
            Set(value As Object)
                SetValue(ContentProperty, value)
            End Set
        End Property

        Public Overrides ReadOnly Property ValueProperty As DependencyProperty
            Get
                Return CheckBox.IsCheckedProperty
            End Get
        End Property

        Public Overrides Function CreateEditor() As FrameworkElement
            Dim box As New CheckBox
            box.SetBinding(ContentControl.ContentProperty, New Binding("Content") With {.Source = Me})
            Return box
        End Function
    End Class

    Public Class ComboBoxEditSettings
        Inherits BaseEditSettings

        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(ComboBoxEditSettings))

        ''' <summary>The items of the combo box; a later change shows in the editors made before it.</summary>
        Public Property ItemsSource As IEnumerable
            Get
                Return CType(GetValue(ItemsSourceProperty), IEnumerable)
            End Get
            Set(value As IEnumerable)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property

        Public Overrides ReadOnly Property ValueProperty As DependencyProperty
            Get
                Return ComboBox.SelectedItemProperty
            End Get
        End Property

        Public Overrides Function CreateEditor() As FrameworkElement
            Dim box As New ComboBox With {.MinWidth = 80}
            box.SetBinding(ItemsControl.ItemsSourceProperty, New Binding("ItemsSource") With {.Source = Me})
            Return box
        End Function
    End Class

End Namespace
