Namespace Alrevo.Controls
''' <summary>
''' A text box with a toolbar button beside it; the button's Click is raised again with the panel
''' as the sender.
''' </summary>
Partial Public Class TextBoxPanel

    Public Event Click(sender As Object, e As RoutedEventArgs)

    Public Property Text As String
        Get
            Return txtTextBox.Text
        End Get
        Set(value As String)
            txtTextBox.Text = value
        End Set
    End Property

    Private Sub tbbButton_Click(sender As Object, e As RoutedEventArgs) Handles tbbButton.Click
        RaiseEvent Click(Me, e)
    End Sub
End Class
End Namespace
