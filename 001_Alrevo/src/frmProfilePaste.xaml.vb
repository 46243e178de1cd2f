' Lets the user choose where pasted profile data goes and which groups of values to paste. The
' PastePosition property translates between the three radio buttons and ePastePosition, so a
' position can be preset before the dialog is shown and read back afterwards. The five check boxes
' and the buttons are captioned on load. OK and Cancel end the dialog, with a result when it is
' modal.
Imports System.Windows
Imports Alrevo.Logbook.ProfileBuilder

Namespace Alrevo
Public Class frmProfilePaste
    Public Property PastePosition As Alrevo.Logbook.ProfileBuilder.ePastePosition
        Get
            Dim intPos As Alrevo.Logbook.ProfileBuilder.ePastePosition

            ' IsChecked is a nullable Boolean, so comparing with True treats Nothing as unchecked;
            ' when neither Insert nor Overwrite is checked, the result falls back to Append.
            If optInsert.IsChecked = True Then
                intPos = Alrevo.Logbook.ProfileBuilder.ePastePosition.InsertBefore
            ElseIf optOverwrite.IsChecked = True Then
                intPos = Alrevo.Logbook.ProfileBuilder.ePastePosition.Overwrite
            Else
                intPos = Alrevo.Logbook.ProfileBuilder.ePastePosition.Append
            End If

            Return intPos
        End Get

        Set(value As Alrevo.Logbook.ProfileBuilder.ePastePosition)
            ' Any value other than InsertBefore or Overwrite selects Append, matching the getter's
            ' fallback.
            Select Case value
                Case Alrevo.Logbook.ProfileBuilder.ePastePosition.InsertBefore
                    optInsert.IsChecked = True
                Case Alrevo.Logbook.ProfileBuilder.ePastePosition.Overwrite
                    optOverwrite.IsChecked = True
                Case Else
                    optAppend.IsChecked = True
            End Select
        End Set
    End Property

    Private Sub frmProfilePaste_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim lngDLL As Language = Common.lngDLL

        Me.Title = lngDLL.LoadText(17600)    ' Paste
        GroupBox1.Header = lngDLL.LoadText(17601)    ' Position
        optAppend.Content = lngDLL.LoadText(17602)
        optInsert.Content = lngDLL.LoadText(17603)
        optOverwrite.Content = lngDLL.LoadText(17604)

        GroupBox2.Header = lngDLL.LoadText(17605)    ' Select values to paste
        chkProfile1.Content = lngDLL.LoadText(17606)
        chkProfile2.Content = lngDLL.LoadText(17607)
        chkProfile3.Content = lngDLL.LoadText(17608)
        ' These two captions are fixed English text, not looked up through lngDLL.
        chkProfile4.Content = "NDL, deco time and stop depth"
        chkProfile5.Content = "ppO2, OTU, CNS, Setpoint"

        btnOK.Content = lngDLL.LoadText(7065)         ' OK
        btnCancel.Content = lngDLL.LoadText(7066)     ' Cancel

        lngDLL = Nothing
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' Setting DialogResult works only inside a ShowDialog loop and closes the window there; a
        ' modeless window is closed directly.
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
            Me.DialogResult = True
        Else
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
            Me.DialogResult = False
        Else
            Me.Close()
        End If
    End Sub
End Class
End Namespace
