' Code-behind for a panel holding the text box txtSurfInt and the button tbbCalc. It republishes
' the box's text and both controls' events as the panel's own members, and Shadows hides the
' inherited members of those names.
Imports System.Windows
Imports System.Windows.Controls

Namespace Alrevo.Controls
    Partial Public Class SurfIntPanel
        Public Shadows Property Text
            Get
                Return txtSurfInt.Text
            End Get
            Set(value)
                txtSurfInt.Text = value
            End Set
        End Property

        Public Shadows Event TextChanged(sender As Object, e As TextChangedEventArgs)
        Public Shadows Event Click(sender As Object, e As RoutedEventArgs)

        Private Sub txtSurfInt_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSurfInt.TextChanged
            ' Forwards the inner text box as sender, whereas Click sends the panel.
            RaiseEvent TextChanged(sender, e)
        End Sub

        Private Sub tbbCalc_Click(sender As Object, e As RoutedEventArgs) Handles tbbCalc.Click
            RaiseEvent Click(Me, e)
        End Sub
    End Class
End Namespace
