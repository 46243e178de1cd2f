' Handles combo-list loading, data refresh and save prompting for a details window that edits one
' kind of record, chosen by m_DataType. LoadComboItems clears and then refills the combo boxes for
' that kind from Alrevo.Logbook.Collections. RefreshData reloads the list with LoadData, then
' restores the checked items and the current selection around the rebuilt combos. PromptToSave
' asks before unsaved edits are dropped. SetDataChanged is the event handler that raises the
' DataChanged flag these methods test and reset.
Imports System.Windows
Imports System.Windows.Controls

Namespace Alrevo
Partial Public Class frmDetails
    Inherits Window

#Region "Fields"

#End Region

#Region "Methods"
    ''' <summary>
    ''' Detaches each combo's ItemsSource for the current record kind, so LoadComboItems always
    ''' binds fresh lists.
    ''' </summary>
    Private Sub ClearComboItems()
        Select Case m_DataType
            Case eDataType.Place
                cmbPlaceWaterType.ItemsSource = Nothing
                cmbPlaceWaterName.ItemsSource = Nothing
                cmbPlaceAltitude.ItemsSource = Nothing
                cmbPlaceDifficulty.ItemsSource = Nothing
            Case eDataType.Buddy
                cmbBuddyState.ItemsSource = Nothing
                cmbBuddyCountry.ItemsSource = Nothing
            Case eDataType.Equipment
                cmbEquipShop.ItemsSource = Nothing
                cmbEquipManufacturer.ItemsSource = Nothing
            Case eDataType.Fish
                cmbFishCommonCat.ItemsSource = Nothing
                cmbFishKingdom.ItemsSource = Nothing
                cmbFishPhylum.ItemsSource = Nothing
                cmbFishClass.ItemsSource = Nothing
                cmbFishOrder.ItemsSource = Nothing
                cmbFishFamily.ItemsSource = Nothing
                cmbFishGenus.ItemsSource = Nothing
            ' Shop records reuse the buddy state and country combos, the same controls
            ' LoadComboItems fills with shop lists.
            Case eDataType.Shop
                cmbShopType.ItemsSource = Nothing
                cmbBuddyState.ItemsSource = Nothing
                cmbBuddyCountry.ItemsSource = Nothing
            ' No combos are cleared for trips; their lists are filled by TripLoadItems.
            Case eDataType.Trip
        End Select
    End Sub
    ''' <summary>
    ''' Captures DataChanged before any combo is touched, so rebinding the lists cannot change the
    ''' record's edit state.
    ''' </summary>
    Private Sub LoadComboItems()
        'Get Data
        Dim OldValue As Boolean = DataChanged
        ClearComboItems()
        Select Case m_DataType
            Case eDataType.Place
                cmbPlaceWaterType.ItemsSource = Alrevo.Logbook.Collections.GetWaterTypeList
                cmbPlaceWaterName.ItemsSource = Alrevo.Logbook.Collections.GetPlaceWaterNameList
                cmbPlaceAltitude.ItemsSource = Alrevo.Logbook.Collections.GetAltitudeList(True)
                cmbPlaceDifficulty.ItemsSource = Alrevo.Logbook.Collections.GetPlaceDifficultyList
            Case eDataType.Buddy
                cmbBuddyState.ItemsSource = Alrevo.Logbook.Collections.GetBuddyStateList
                cmbBuddyCountry.ItemsSource = Alrevo.Logbook.Collections.GetBuddyCountryList
            Case eDataType.Equipment
                cmbEquipShop.ItemsSource = Alrevo.Logbook.Collections.GetEquipmentShopList
                cmbEquipManufacturer.ItemsSource = Alrevo.Logbook.Collections.GetEquipmentManfList
            Case eDataType.Shop
                cmbShopType.ItemsSource = Alrevo.Logbook.Collections.GetShopTypeList(True)
                cmbBuddyState.ItemsSource = Alrevo.Logbook.Collections.GetShopStateList
                cmbBuddyCountry.ItemsSource = Alrevo.Logbook.Collections.GetShopCountryList
            Case eDataType.Trip
                TripLoadItems()
            Case eDataType.Fish
                cmbFishCommonCat.ItemsSource = Alrevo.Logbook.Collections.GetFishCategoryList
                cmbFishKingdom.ItemsSource = Alrevo.Logbook.Collections.GetFishKingdomList
                cmbFishPhylum.ItemsSource = Alrevo.Logbook.Collections.GetFishPhylumList
                cmbFishClass.ItemsSource = Alrevo.Logbook.Collections.GetFishClassList
                cmbFishOrder.ItemsSource = Alrevo.Logbook.Collections.GetFishOrdList
                cmbFishFamily.ItemsSource = Alrevo.Logbook.Collections.GetFishFamilyList
                cmbFishGenus.ItemsSource = Alrevo.Logbook.Collections.GetFishGenusList
        End Select
        ' Puts back the flag captured at the start, whatever reassigning ItemsSource did to it.
        DataChanged = OldValue
    End Sub
    ''' <summary>
    ''' Selection is read before LoadData because reloading replaces the list contents. SelectedIDs
    ''' is comma-separated, so "3,7" becomes {"3","7"} when the checked items are restored. The
    ''' single current item is reselected last, after the combos are rebuilt.
    ''' </summary>
    Private Sub RefreshData()
        'Save Selected Items and reload data.
        Dim CheckedIDs As String = SelectedIDs
        Dim CurrID As Integer = SelectedID
        LoadData()
        'Restore Checked items
        If ShowCheckboxes AndAlso CheckedIDs <> "" Then
            SelectItem(CheckedIDs.Split(","c))
        End If
        LoadComboItems()
        SelectItem(CurrID)
    End Sub
    ''' <summary>
    ''' Any control event with an (Object, EventArgs) signature can be wired here to mark the record
    ''' as edited.
    ''' </summary>
    Private Sub SetDataChanged(sender As Object, e As EventArgs)
        DataChanged = True
    End Sub
    ''' <summary>
    ''' Prompts only when edits are flagged and the list has items. Declining, or having nothing to
    ''' prompt for, clears the flag.
    ''' </summary>
    Private Sub PromptToSave()
        If DataChanged AndAlso lstData.Items.Count > 0 Then
            If MessageBox.Show(lngDLL.LoadText(18109), Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                ' Stays -1 when nothing is selected or the selected item's Tag is not numeric.
                Dim ObjID As Integer = -1
                If lstData.SelectedItem IsNot Nothing Then
                    Dim clv As Controls.CheckedListViewItem = CType(lstData.SelectedItem, Controls.CheckedListViewItem)
                    If IsNumeric(clv.Tag) Then
                        ObjID = CInt(clv.Tag)
                    End If
                End If
                ' After the record is saved, the item that was selected before the save is
                ' selected again.
                SaveData(CurrentID)
                SelectItem(ObjID)
            Else
                DataChanged = False
            End If
        Else
            DataChanged = False
        End If
    End Sub
    ''' <summary>
    ''' Saves the first selected item, and only if its Tag is numeric. With no selection, nothing is
    ''' saved.
    ''' </summary>
    Private Sub SaveData()
        If lstData.SelectedItems.Count > 0 Then
            If IsNumeric(lstData.SelectedItems(0).Tag) Then
                SaveData(CInt(lstData.SelectedItems(0).Tag))
            End If
        End If
    End Sub
#End Region

End Class
End Namespace
