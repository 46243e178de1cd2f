Namespace Alrevo
''' <summary>
''' Numbers all dives of the logbook again from a start number, in the order of their date and time
''' or of their present numbers (Logbook.Data.SortDives).
''' </summary>
Public Class frmRenumber

    Public Event DataHasChanged(SourceForm As Window)

    Private Sub frmRenumber_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        With Common.lngDLL
            Title = .LoadText(3021)
            lblStart.Text = .LoadText(3023)
            optDate.Content = .LoadText(18008, True)
            optNumber.Content = .LoadText(18503)
            btnOK.Content = .LoadText(4559)
            btnCancel.Content = .LoadText(20047)
        End With
        txtStart.SelectAll()
        txtStart.Focus()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If Not IsNumeric(txtStart.Text) Then
            txtStart.Focus()
            Exit Sub
        End If
        Tools.Backup.QuickBackup()
        Logbook.Data.SortDives(If(optDate.IsChecked = True, Logbook.Data.eSortMode.DateTime, Logbook.Data.eSortMode.Number), CInt(txtStart.Text))
        RaiseEvent DataHasChanged(Me)
        DialogResult = True
    End Sub
End Class
End Namespace
