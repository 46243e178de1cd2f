' Error window that shows the given message in a text box and lets the user copy it to the
' clipboard. Continue yields DialogResult False and Close yields True while the thread is modal,
' so the caller can tell the two choices apart.
Imports System.Windows
Imports System.Windows.Interop

Namespace Alrevo
Public Class frmError

    Public Sub New(ErrorMessage As String)

        InitializeComponent()

        Try

            ' A Nothing message leaves the text box with its markup default.
            If ErrorMessage IsNot Nothing Then

                txtStackTrace.Text = ErrorMessage

            End If

        Catch ex As Exception
        End Try

    End Sub


    Private Sub btnCopy_Click(sender As Object, e As RoutedEventArgs) Handles btnCopy.Click

        ' Copies whatever the box holds, including any edits the user made.
        My.Computer.Clipboard.SetText(txtStackTrace.Text)

    End Sub

    Private Sub btnContinue_Click(sender As Object, e As RoutedEventArgs) Handles btnContinue.Click

        If ComponentDispatcher.IsThreadModal = True Then

            Me.DialogResult = False

        Else

            Me.Close()

        End If

    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click

        If ComponentDispatcher.IsThreadModal = True Then

            Me.DialogResult = True

        Else

            Me.Close()

        End If

    End Sub

End Class
End Namespace
