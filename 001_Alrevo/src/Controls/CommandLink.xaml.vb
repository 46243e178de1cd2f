Namespace Alrevo.Controls

<System.ComponentModel.DefaultEvent("Click")> Partial Public Class CommandLink
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' Re-raised from the inner button with this control as the sender, so handlers never see the
    ''' inner button.
    ''' </summary>
    Public Event Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)


    ' Using a DependencyProperty as the backing store for Text.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly TextProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("Text", GetType(System.String), GetType(CommandLink), New System.Windows.PropertyMetadata(""))


    ' Using a DependencyProperty as the backing store for Description.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly DescriptionProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("Description", GetType(System.String), GetType(CommandLink), New System.Windows.PropertyMetadata(""))

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' The inner TextBlocks bind to these dependency properties by ElementName. Setting them in
    ''' XAML, in code or through a binding updates the button. Both default to an empty string.
    ''' </summary>
    Public Property Text() As String
        Get
            Return GetValue(TextProperty)
        End Get
        Set(ByVal Value As String)
            SetValue(TextProperty, Value)
        End Set
    End Property

    Public Property Description() As String
        Get
            Return GetValue(DescriptionProperty)
        End Get
        Set(ByVal Value As String)
            SetValue(DescriptionProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Passes on the button's original event arguments unchanged.
    ''' </summary>
    Private Sub CommandLinkButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CommandLinkButton.Click
        RaiseEvent Click(Me, e)
    End Sub
End Class
End Namespace
