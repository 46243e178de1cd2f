' Code-behind for a bookmark dialog. On load it sets localized button texts, clears the delete
' flag, fills the combo box from the logbook's bookmark list and focuses it. Delete raises
' DeleteClicked and then closes exactly as OK does, so the caller must read DeleteClicked
' afterwards to tell the two apart. OK and Cancel set DialogResult while the thread is modal, and
' otherwise just close.
Imports System.Windows.Interop
Namespace Alrevo
Public Class frmBookmark

    Private m_DeleteClicked As Boolean


    Public ReadOnly Property DeleteClicked As Boolean
        Get
            Return m_DeleteClicked
        End Get
    End Property


    Private Sub frmBookmark_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        With Common.lngDLL

            btnDelete.ToolTip = .LoadText(18335)
            btnOK.Content = .LoadText(4559)
            btnCancel.Content = .LoadText(20047)

        End With

        ' Reset on every load so a reused window does not report an earlier delete.
        m_DeleteClicked = False

        cmbBookmark.ItemsSource = Logbook.Collections.GetBookmarkList

        cmbBookmark.Focus()

    End Sub


    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnDelete.Click

        ' set delete flag...
        m_DeleteClicked = True

        ' ...and proceed as if we just saved the bookmark
        btnOK_Click(Nothing, Nothing)

    End Sub


    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        ' DialogResult can only be set on a window shown with ShowDialog, so the non-modal case
        ' falls back to Close.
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
