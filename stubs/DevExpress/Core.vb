' Stand-in for DevExpress WPF, namespace DevExpress.Xpf.Core: themes are a renderer's work, so a theme
' is only a name that is kept per element; the tool-tip template is set as a plain WPF tool tip.
Namespace DevExpress.Xpf.Core

    Public Class Theme
        Public Shared ReadOnly Office2010Silver As New Theme("Office2010Silver")
        Public Shared ReadOnly Office2010Blue As New Theme("Office2010Blue")
        Public Shared ReadOnly Office2010Black As New Theme("Office2010Black")
        Public Shared ReadOnly Seven As New Theme("Seven")
        Public Shared ReadOnly Office2013 As New Theme("Office2013")
        Public Shared ReadOnly Office2013LightGray As New Theme("Office2013LightGray")
        Public Shared ReadOnly Office2013DarkGray As New Theme("Office2013DarkGray")
        Public Shared ReadOnly Office2016Colorful As New Theme("Office2016Colorful")
        Public Shared ReadOnly Office2016White As New Theme("Office2016White")
        Public Shared ReadOnly Office2016Black As New Theme("Office2016Black")
        Private Shared ReadOnly All As Theme() = {Office2010Silver, Office2010Blue, Office2010Black, Seven, Office2013, Office2013LightGray, Office2013DarkGray, Office2016Colorful, Office2016White, Office2016Black}

        Public ReadOnly Property Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        ''' <summary>The theme of that name, or Nothing.</summary>
        Public Shared Function FindTheme(name As String) As Theme
            ' Only the ten themes above can be found; DevExpress looks the name up among all its
            ' registered themes.
            Return All.FirstOrDefault(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public NotInheritable Class ThemeManager
        ''' <summary>
        ''' The name is only stored and inherited by child elements, so no element changes its look;
        ''' DevExpress applies the named theme's styles.
        ''' </summary>
        Public Shared ReadOnly ThemeNameProperty As DependencyProperty = DependencyProperty.RegisterAttached("ThemeName", GetType(String), GetType(ThemeManager), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.Inherits))

        Public Shared Sub SetTheme(element As DependencyObject, theme As Theme)
            SetThemeName(element, If(theme Is Nothing, Nothing, theme.Name))
        End Sub

        Public Shared Sub SetThemeName(element As DependencyObject, name As String)
            element.SetValue(ThemeNameProperty, name)
        End Sub

        Public Shared Function GetThemeName(element As DependencyObject) As String
            Return CStr(element.GetValue(ThemeNameProperty))
        End Function
    End Class

    Public NotInheritable Class ApplicationThemeHelper
        Public Shared Property UseLegacyDefaultTheme As Boolean
    End Class

    Public Enum BorderEffect
        [Default]
        None
    End Enum

    Public Enum EditorShowMode
        [Default]
        MouseDown
        MouseUp
        MouseUpFocused
    End Enum

    Public Enum BestFitMode
        [Default]
        AllRows
        VisibleRows
    End Enum

    ''' <summary>Shows the template as the element's tool tip.</summary>
    Public NotInheritable Class DXToolTipService
        Public Shared ReadOnly ToolTipTemplateProperty As DependencyProperty = DependencyProperty.RegisterAttached("ToolTipTemplate", GetType(DataTemplate), GetType(DXToolTipService), New PropertyMetadata(Nothing, AddressOf OnToolTipTemplateChanged))

        Public Shared Sub SetToolTipTemplate(element As DependencyObject, value As DataTemplate)
            element.SetValue(ToolTipTemplateProperty, value)
        End Sub

        Public Shared Function GetToolTipTemplate(element As DependencyObject) As DataTemplate
            Return CType(element.GetValue(ToolTipTemplateProperty), DataTemplate)
        End Function

        Private Shared Sub OnToolTipTemplateChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim el = TryCast(d, FrameworkElement)
            If el IsNot Nothing Then el.ToolTip = New ToolTip With {.ContentTemplate = CType(e.NewValue, DataTemplate)}
        End Sub
    End Class

End Namespace
