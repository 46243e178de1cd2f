' Extends the WPF TextBox so that, while it is empty and unfocused, it shows a hint string in gray
' italics by putting the hint into Text itself. The focus handlers swap the hint in and out. Each
' swap first detaches the TextChanged handler, so SearchTextChanged is raised for other text
' changes but not for these swaps.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media

Namespace Alrevo.Controls
    Public Class SearchTextBox
        Inherits TextBox

        Public Property TextHint As String
            Get
                Return GetValue(TextHintProperty)
            End Get
            Set(value As String)
                ' The old hint is read before SetValue so the current text can be compared with
                ' what was being displayed.
                Dim oldHint As String = Me.TextHint
                SetValue(TextHintProperty, value)
                ' If the box is empty or shows the old hint, the new hint is shown right away.
                If Me.Text = oldHint Then
                    RemoveHandler Me.TextChanged, AddressOf SearchTextBox_TextChanged
                    Me.Text = ""
                    AddHandler Me.TextChanged, AddressOf SearchTextBox_TextChanged
                End If
                ' Reuses the empty-text check to display the new hint; that handler ignores its
                ' arguments, so Nothing is passed.
                SearchTextBox_LostFocus(Nothing, Nothing)
            End Set
        End Property
        Public Shared ReadOnly TextHintProperty As DependencyProperty =
            DependencyProperty.Register("TextHint",
                GetType(String), GetType(SearchTextBox),
                New PropertyMetadata(""))

        ''' <summary>
        ''' Passes on the original TextChanged arguments with this box as sender.
        ''' </summary>
        Public Event SearchTextChanged(sender As Object, e As TextChangedEventArgs)
        Private TextHintBrush As New SolidColorBrush(Colors.Gray)
        Private NormalBrush As New SolidColorBrush(Colors.Black)

        ''' <summary>
        ''' Shows the hint when the control starts out with no text.
        ''' </summary>
        Private Sub SearchTextBox_Initialized(sender As Object, e As System.EventArgs) Handles Me.Initialized
            SearchTextBox_LostFocus(Nothing, Nothing)
        End Sub

        Private Sub SearchTextBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles Me.TextChanged
            RaiseEvent SearchTextChanged(Me, e)
        End Sub


        Private Sub SearchTextBox_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.GotFocus
            ' Any text equal to the hint, even if the user typed it, is treated as the hint and
            ' cleared when focus arrives.
            If Me.Text = Me.TextHint Then
                RemoveHandler Me.TextChanged, AddressOf SearchTextBox_TextChanged
                Me.Text = ""
                AddHandler Me.TextChanged, AddressOf SearchTextBox_TextChanged
            End If

            Me.FontStyle = FontStyles.Normal
            Me.Foreground = NormalBrush
        End Sub

        Private Sub SearchTextBox_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.LostFocus
            ' Only an empty box gets the hint; typed text keeps the normal style it got on focus.
            If Me.Text = "" Then
                RemoveHandler Me.TextChanged, AddressOf SearchTextBox_TextChanged
                Me.Text = Me.TextHint
                AddHandler Me.TextChanged, AddressOf SearchTextBox_TextChanged

                Me.FontStyle = FontStyles.Italic
                Me.Foreground = TextHintBrush
            End If
        End Sub
    End Class
End Namespace
