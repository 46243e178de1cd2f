' Shows a disclaimer read from an embedded RTF resource and ties the OK button to an agreement
' checkbox. If the DecoCalc/Disclaimer setting already reads true, the box is pre-checked and
' locked and Cancel is hidden, so the user can only acknowledge it. OK and Cancel report True or
' False through DialogResult while the thread is modal, and otherwise just close.
Imports System.IO
Imports System.Windows.Interop

Namespace Alrevo
Public Class frmDisclaimer

    Private Sub frmDisclaimer_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Tools.WindowCustomizer.SetCanMaximize(Me, False)
        Tools.WindowCustomizer.SetCanMinimize(Me, False)

        btnOK.Content = Common.lngDLL.LoadText(4559)
        btnCancel.Content = Common.lngDLL.LoadText(20047)

        ' hide Cancel button if disclaimer has already been shown...
        If Converter.Format.ToBoolean(Settings.GetString("DecoCalc", "Disclaimer", "0")) = True Then
            chkAgree.IsChecked = True
            chkAgree.IsEnabled = False
            btnCancel.Visibility = Visibility.Collapsed
        End If
        ' Display disclaimer
        Dim strRTF As Stream = Tools.SystemTools.GetResourceStream("Disclaimer.rtf")
        ' The resource is only loaded when the stream exists and holds data; otherwise the text
        ' box stays empty.
        If strRTF IsNot Nothing AndAlso strRTF.Length > 0 Then
            ' Loading into the selection inserts the RTF at the caret of the empty box.
            RichTextBox1.Selection.Load(strRTF, DataFormats.Rtf)
            strRTF.Close()
            strRTF.Dispose()
        End If

    End Sub


    ''' <summary>
    ''' Wired to both Checked and Unchecked so OK is enabled only while the box is ticked.
    ''' </summary>
    Private Sub chkAgree_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkAgree.Checked, chkAgree.Unchecked
        btnOK.IsEnabled = chkAgree.IsChecked.Value
    End Sub


    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        If ComponentDispatcher.IsThreadModal = True Then

            Me.DialogResult = True

        Else

            Me.Close()

        End If

    End Sub


    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        If ComponentDispatcher.IsThreadModal = True Then

            Me.DialogResult = False

        Else

            Me.Close()

        End If

    End Sub

End Class
End Namespace
