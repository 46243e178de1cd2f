' Lets the user pick the source and destination tanks of a gas switch for one dive. On load it
' fetches the dive's tanks by DiveID and fills both combo boxes from the same list. It then
' preselects the entries whose IDs match FromTankID and ToTankID, so these three properties must
' be set before the window is shown. Each selection change writes the chosen tank's ID back to its
' property, which the caller reads after OK.
Imports System.Windows
Imports System.Windows.Controls

Namespace Alrevo
Partial Public Class frmGasSwitch
    Property DiveID As Integer
    Property FromTankID As Integer
    Property ToTankID As Integer

    Private Sub frmGasSwitch_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim lstTanks As List(Of Logbook.Tank) = Logbook.Collections.GetTankList(DiveID)
        For Each oTank As Logbook.Tank In lstTanks
            ' The Name of each tank object in the list is overwritten with its long tank string
            ' before the list is bound.
            oTank.Name = oTank.ToLongTankString()
        Next
        cmbFromTank.ItemsSource = lstTanks
        cmbToTank.ItemsSource = lstTanks
        ' If no tank has the stored ID, SelectedIndex stays at -1 and FromTankID keeps the value
        ' it was given.
        For i = 0 To cmbFromTank.Items.Count - 1
            If CType(cmbFromTank.Items(i), Logbook.Tank).ID = FromTankID Then
                cmbFromTank.SelectedIndex = i
                Exit For
            End If
        Next
        For i = 0 To cmbToTank.Items.Count - 1
            If CType(cmbToTank.Items(i), Logbook.Tank).ID = ToTankID Then
                cmbToTank.SelectedIndex = i
                Exit For
            End If
        Next

        With Common.lngDLL
            btnOK.Content = .LoadText(4559)
            btnCancel.Content = .LoadText(20047)
            lblFromTank.Text = .LoadText(18271)
            lblToTank.Text = .LoadText(18272)
        End With
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
            DialogResult = True
        Else
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
            DialogResult = False
        Else
            Me.Close()
        End If
    End Sub

    Private Sub cmbFromTank_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbFromTank.SelectionChanged
        ' Setting SelectedIndex during load also raises this event, which writes back the same ID,
        ' so the property changes only when the user picks a different tank.
        Me.FromTankID = CType(cmbFromTank.SelectedItem, Logbook.Tank).ID
    End Sub

    Private Sub cmbToTank_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbToTank.SelectionChanged
        Me.ToTankID = CType(cmbToTank.SelectedItem, Logbook.Tank).ID
    End Sub
End Class
End Namespace
