' Event handlers for the logbook window's linked fields (buddy, shop, trip, country, city, place),
' plus the wiring that marks a dive as changed. Clicking a link button shows a details popup for
' the linked entry, or opens a selection window when nothing is linked yet. When a field holds
' typed text that is not yet linked, a shared options popup lets the user pick an existing entry,
' turn this text into a database record, or convert all such texts at once. The popup's Tag
' records which field opened it, and every menu handler branches on that Tag. Database lookups go
' through Common.LogDB, whose DBTable holds the result of the last LoadData call.
Imports System.Windows

Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

#Region " Select Buddy/Shop/Trip Buttons "

    ''' <summary>
    ''' Has three outcomes: a popup listing the selected group's buddies, the link options popup for
    ''' unlinked text, or the buddy selection window. The sender matters: mnuLinkedSelect calls this
    ''' method with itself as sender, so the options branch is skipped and the selection window
    ''' opens instead.
    ''' </summary>
    Private Sub cmbBuddy_Click(sender As Object, e As RoutedEventArgs) Handles cmbBuddy.Click
        ' A selected group with an empty ID string does not count as linked, so it falls through
        ' to the later branches.
        If cmbBuddy.SelectedItem IsNot Nothing AndAlso CType(cmbBuddy.SelectedItem, Logbook.BuddyGroup).ToIDString <> "" Then
            'Show details for selected buddy
            With CType(cmbBuddy.SelectedItem, Logbook.BuddyGroup)
                ' The stack is rebuilt on each click, so details from an earlier selection never
                ' remain.
                stkBuddyDetails.Children.Clear()
                For Each buddy In .Buddies
                    ' One details control per buddy in the group; each one's Click opens that
                    ' buddy's editor through popBuddy_Click.
                    Dim popBuddyTemp As New Controls.DetailsBuddyPopup
                    'Special case: do not show buddy if his Details have been deleted (=LoadData returns false)
                    If popBuddyTemp.LoadData(buddy.ID) Then
                        AddHandler popBuddyTemp.Click, AddressOf popBuddy_Click
                        stkBuddyDetails.Children.Add(popBuddyTemp)
                    End If
                Next
                ' The popup opens only if at least one buddy's details loaded; if all failed,
                ' nothing is shown.
                If stkBuddyDetails.Children.Count > 0 Then
                    ' The last entry in the stack gets no border.
                    CType(stkBuddyDetails.Children(stkBuddyDetails.Children.Count - 1), Controls.DetailsBuddyPopup).BorderThickness = New Thickness(0)
                    popBuddy.PlacementTarget = cmbBuddy.tbbButton
                    popBuddy.IsOpen = True
                End If
            End With
            ' Stops here so the selection window below does not also open.
            Exit Sub
        ElseIf cmbBuddy.Text <> "" AndAlso sender Is cmbBuddy Then
            'Show linking Options if text is entered but not linked yet
            brdSignature3.Visibility = Visibility.Visible
            ' These settings are applied here for the buddy case before the shared options popup
            ' is opened.
            mnuLinkedConvertAll.CornerRadius = New CornerRadius(0)
            ' The Tag tells the mnuLinked handlers which field the popup belongs to.
            popLinked.Tag = "Buddy"
            popLinked.PlacementTarget = cmbBuddy.tbbButton
            popLinked.IsOpen = True
            Exit Sub
        End If

        'Open Select Buddy window
        Dim OldBuddies() As String = Nothing
        ' Gives the selection window the IDs already in the group as a comma-separated list. If
        ' the selected group's ID string is empty, Split returns a single empty string.
        If cmbBuddy.SelectedItem IsNot Nothing Then OldBuddies = CType(cmbBuddy.SelectedItem, Logbook.BuddyGroup).ToIDString.Split(",")
        ' Passing -1 as the buddy ID opens the window without a specific buddy.
        Dim ReturnValue As Logbook.BuddyGroup = Controls.DetailsBuddyPopup.OpenDetailsWindow(Me, OldBuddies, -1)
        ' The combo is only reloaded and reselected when the window returns a group with at least
        ' one buddy.
        If ReturnValue.Buddies.Count > 0 Then
            cmbBuddy.ItemsSource = Logbook.Collections.GetBuddyGroupList 'Create valid list (e.g. if new items have been added)
            ' If the returned group is not in the reloaded list, it is appended to the list behind
            ' ItemsSource. This cast requires GetBuddyGroupList to return a List(Of BuddyGroup).
            If Not cmbBuddy.Items.Contains(ReturnValue) Then CType(cmbBuddy.ItemsSource, List(Of Logbook.BuddyGroup)).Add(ReturnValue)
            cmbBuddy.SelectedIndex = cmbBuddy.Items.IndexOf(ReturnValue)
        End If
    End Sub

    ''' <summary>
    ''' Called from a buddy entry in the details popup. It works like the final part of
    ''' cmbBuddy_Click, except the window opens on the clicked buddy's ID instead of -1.
    ''' </summary>
    Private Sub popBuddy_Click(sender As Object, e As RoutedEventArgs)
        Dim OldBuddies() As String = Nothing
        If cmbBuddy.SelectedItem IsNot Nothing Then OldBuddies = CType(cmbBuddy.SelectedItem, Logbook.BuddyGroup).ToIDString.Split(",")
        Dim ReturnValue As Logbook.BuddyGroup = Controls.DetailsBuddyPopup.OpenDetailsWindow(Me, OldBuddies, CType(sender, Controls.DetailsBuddyPopup).BuddyID)
        If ReturnValue.Buddies.Count > 0 Then
            cmbBuddy.ItemsSource = Logbook.Collections.GetBuddyGroupList 'Create valid list (e.g. if new items have been added)
            If Not cmbBuddy.Items.Contains(ReturnValue) Then CType(cmbBuddy.ItemsSource, List(Of Logbook.BuddyGroup)).Add(ReturnValue)
            cmbBuddy.SelectedIndex = cmbBuddy.Items.IndexOf(ReturnValue)
        End If
    End Sub

    ''' <summary>
    ''' Also handles clicks on the shop details popup. That sender forces the edit window to open
    ''' for the current shop, while a plain button click with a shop selected only shows the details
    ''' popup.
    ''' </summary>
    Private Sub cmbShop_Click(sender As Object, e As RoutedEventArgs) Handles cmbShop.Click, popShopDetails.Click
        ' -1 means no shop is selected; it is also passed to the window in that case.
        Dim SelectionID As Integer = -1
        If cmbShop.SelectedItem IsNot Nothing Then SelectionID = CType(cmbShop.SelectedItem, Logbook.Shop).ID
        If SelectionID = -1 OrElse sender Is popShopDetails Then 'Open Select window
            Dim ReturnValue As Integer = Controls.DetailsShopPopup.OpenDetailsWindow(Me, SelectionID)
            ' A return value of -1 or below leaves the combo unchanged.
            If ReturnValue > -1 Then
                ' The list is reloaded before selecting, so a shop created in the window is
                ' included.
                cmbShop.ItemsSource = Logbook.Collections.GetShopList(True) 'Create valid list (e.g. if new items have been added)
                ' Selects by equality with a Shop built from the returned ID and empty texts. If
                ' no item matches, IndexOf gives -1 and the combo ends up with no selection.
                cmbShop.SelectedIndex = cmbShop.Items.IndexOf(New Logbook.Shop(ReturnValue, "", ""))
            End If
        Else
            'Show details for selected shop
            If popShopDetails.LoadData(CType(cmbShop.SelectedItem, Logbook.Shop).ID) Then
                popShop.PlacementTarget = cmbShop.tbbButton
                popShop.IsOpen = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as cmbShop_Click, applied to trips: the trip details popup's Click forces the edit
    ''' window to open, and a -1 selection always opens it.
    ''' </summary>
    Private Sub cmbTrip_Click(sender As Object, e As RoutedEventArgs) Handles cmbTrip.Click, popTripDetails.Click
        Dim SelectionID As Integer = -1
        If cmbTrip.SelectedItem IsNot Nothing Then SelectionID = CType(cmbTrip.SelectedItem, Logbook.Trip).ID
        If SelectionID = -1 OrElse sender Is popTripDetails Then 'Open Select window
            Dim ReturnValue As Integer = Controls.DetailsTripPopup.OpenDetailsWindow(Me, SelectionID)
            If ReturnValue > -1 Then
                cmbTrip.ItemsSource = Logbook.Collections.GetTripList(True) 'Create valid list (e.g. if new items have been added)
                ' Selects the trip whose item equals a Trip built from the returned ID and empty
                ' text; no match clears the selection.
                cmbTrip.SelectedIndex = cmbTrip.Items.IndexOf(New Logbook.Trip(ReturnValue, ""))
            End If
        Else
            'Show details for selected trip
            If popTripDetails.LoadData(CType(cmbTrip.SelectedItem, Logbook.Trip).ID) Then
                popTrip.PlacementTarget = cmbTrip.tbbButton
                popTrip.IsOpen = True
            End If
        End If
    End Sub

#End Region

#Region " Popup Options Commands "

    ' Select from existing list
    Private Sub mnuLinkedSelect_Click(sender As Object, e As RoutedEventArgs) Handles mnuLinkedSelect.Click
        ' Closes the options popup first, then hands over to the Click handler of the field named
        ' in the Tag. Passing mnuLinkedSelect as sender makes cmbBuddy_Click open its selection
        ' window. A Tag other than these four names does nothing.
        popLinked.IsOpen = False
        Select Case popLinked.Tag
            Case "Country" : cmbCountry_Click(mnuLinkedSelect, e)
            Case "City" : cmbCity_Click(mnuLinkedSelect, e)
            Case "Place" : cmbPlace_Click(mnuLinkedSelect, e)
            Case "Buddy" : cmbBuddy_Click(mnuLinkedSelect, e)
        End Select
    End Sub

    ' Convert text to link in DB
    Private Sub mnuLinkedConvert_Click(sender As Object, e As RoutedEventArgs) Handles mnuLinkedConvert.Click
        ' Finds the typed text in the table for the field named in the Tag, inserts it if missing,
        ' then reloads that field's combo and selects the entry by its ID.
        popLinked.IsOpen = False
        ' The Tag doubles as the table name, and for non-buddy tables also as the column name.
        Dim TableName As String = popLinked.Tag
        Dim RowText As String = ""
        Dim Query As String
        Dim DR As DataRow
        Dim AddID As Integer = -1
        Dim NewBuddy As Logbook.BuddyGroup = Nothing

        'Get Text to search/create link for and check if already existing
        Select Case TableName
            Case "Country" : RowText = cmbCountry.Text
            Case "City" : RowText = cmbCity.Text
            Case "Place" : RowText = cmbPlace.Text
            Case "Buddy" : RowText = cmbBuddy.Text
            ' Only the four listed names continue, so those are the only table names that reach
            ' the queries below.
            Case Else : Exit Sub
        End Select
        ' For buddies, the first word is stored as the first name and the remaining words, joined
        ' by single spaces, as the last name. For example, "A B C" gives FirstName "A" and
        ' Lastname "B C"; a single word gives an empty last name.
        If TableName = "Buddy" Then 'Buddy: Look for firstname/lastname - order is unknown
            Dim Names() As String = RowText.Split(" ")
            Dim FirstName As String = Names(0)
            Dim Lastname As String = ""
            If Names.Length > 1 Then
                For i As Integer = 1 To Names.Length - 1
                    Lastname &= Names(i) & " "
                Next
            End If
            'Delete trailing space
            Lastname = New String(Lastname.TrimEnd(" ").ToCharArray)
            ' The query loads the matching rows into Common.LogDB.DBTable. The new row below is
            ' then created from that same table, so it has the table's columns.
            Query = $"SELECT * FROM Buddy WHERE FirstName='{Converter.SQL.ToSQLString(FirstName)}' AND LastName='{Converter.SQL.ToSQLString(Lastname)}'"
            Common.LogDB.LoadData(Query, TableName)
            ' Only the first match is used if several rows match, and no row is added in that
            ' case.
            If Common.LogDB.DBTable.Rows.Count = 0 Then 'Doesn't exist: Add
                ' The new row gets the next ID, a fresh UUID and the UTC time as its Updated
                ' stamp, and is written back to the database with UpdateData.
                DR = Common.LogDB.DBTable.NewRow
                DR("ID") = Common.LogDB.GetNextID(TableName)
                DR("Firstname") = FirstName
                DR("Lastname") = Lastname
                DR("UUID") = Guid.NewGuid
                DR("Updated") = DateTime.UtcNow
                Common.LogDB.DBTable.Rows.Add(DR)
                Common.LogDB.UpdateData(Common.LogDB.DBTable)
            Else 'Already existing: Get DataRow
                DR = Common.LogDB.DBTable.Rows(0)
            End If
            AddID = DR.Item("ID")
            ' A one-buddy group is built from the found or created ID. It is used when the buddy
            ' combo is reselected below.
            NewBuddy = New Logbook.BuddyGroup(New Logbook.Buddy(AddID, FirstName, Lastname, True))
        Else 'Other table: Look for name
            ' Looks for a row whose column named like the table holds exactly the typed text.
            Query = $"SELECT * FROM {TableName} WHERE {TableName} = '{Converter.SQL.ToSQLString(RowText)}'"
            Common.LogDB.LoadData(Query, TableName)
            If Common.LogDB.DBTable.Rows.Count = 0 Then 'Doesn't exist: Add
                DR = Common.LogDB.DBTable.NewRow
                DR("ID") = Common.LogDB.GetNextID(TableName)
                DR(TableName) = RowText
                DR("UUID") = Guid.NewGuid
                DR("Updated") = DateTime.UtcNow
                Common.LogDB.DBTable.Rows.Add(DR)
                Common.LogDB.UpdateData(Common.LogDB.DBTable)
            Else 'Already existing: Get DataRow
                DR = Common.LogDB.DBTable.Rows(0)
            End If
            ' AddID holds the ID of the new or existing row and is used to select it in the
            ' reloaded list.
            AddID = DR.Item("ID")
        End If

        'Update UI
        Select Case TableName
            Case "Country"
                cmbCountry.ItemsSource = Logbook.Collections.GetCountryList
                ' Selection relies on equality between list items and a Country built from the ID
                ' and text; if nothing matches, the combo ends up with no selection. City and
                ' Place below work the same way.
                cmbCountry.SelectedIndex = cmbCountry.Items.IndexOf(New Logbook.Country(AddID, RowText, True))
            Case "City"
                cmbCity.ItemsSource = Logbook.Collections.GetCityList
                cmbCity.SelectedIndex = cmbCity.Items.IndexOf(New Logbook.City(AddID, RowText, True))
            Case "Place"
                cmbPlace.ItemsSource = Logbook.Collections.GetPlaceList
                cmbPlace.SelectedIndex = cmbPlace.Items.IndexOf(New Logbook.Place(AddID, RowText, True))
            Case "Buddy"
                cmbBuddy.ItemsSource = Logbook.Collections.GetBuddyGroupList
                If NewBuddy IsNot Nothing Then
                    ' The group is appended if the reloaded list lacks it, as in cmbBuddy_Click.
                    If Not cmbBuddy.Items.Contains(NewBuddy) Then CType(cmbBuddy.ItemsSource, List(Of Logbook.BuddyGroup)).Add(NewBuddy)
                    cmbBuddy.SelectedIndex = cmbBuddy.Items.IndexOf(NewBuddy)
                End If
        End Select
    End Sub

    ' Automatically convert all text to links
    Private Sub mnuLinkedConvertAll_Click(sender As Object, e As RoutedEventArgs) Handles mnuLinkedConvertAll.Click
        ' Converts every unlinked text for the field named in the Tag, but only after the user
        ' confirms; the default answer is No.
        popLinked.IsOpen = False
        If MessageBox.Show(lngDLL.LoadText(18311), lngDLL.LoadText(18304), MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) = MessageBoxResult.Yes Then
            ' Pending edits are dealt with first, because the current dive is reloaded from the
            ' database at the end.
            PromptToSave()
            ' The current dive ID is kept before the bulk conversion so the same dive can be
            ' reloaded afterwards.
            Dim LastID As Integer = LogID

            'make backup before changing database
            Tools.Backup.QuickBackup()

            ' An unknown Tag changes no data, but a backup is still made and the combos and dive
            ' are still reloaded.
            Select Case popLinked.Tag
                Case "Country" : Tools.Database.AutoCreateCountryLinks()
                Case "City" : Tools.Database.AutoCreateCityLinks()
                Case "Place" : Tools.Database.AutoCreatePlaceLinks()
                Case "Buddy" : Tools.Database.AutoCreateBuddyLinks()
            End Select
            ' The combo lists are refreshed before the dive is reloaded, so the newly created
            ' links are in the lists when the dive's values are shown.
            LoadComboItems()
            LoadDive(LastID)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' A change to the first tank reloads the whole dive so the gas fields follow it; other tanks
    ''' only refresh the tank list.
    ''' </summary>
    Private Sub lstTank_DataChanged(FirstTank As Boolean) Handles lstTank.DataChanged
        'If first tank -> also update gases.
        If FirstTank Then LoadDive(LogID) Else RefreshTankList()
    End Sub

#Region " Data Changed Handlers "

    ''' <summary>
    ''' Connects change events from every editable field to SetDataChanged, then connects the
    ''' profile toolbar buttons to their three click handlers. Each call to AddHandler adds another
    ''' subscription, so calling this method twice makes each event fire its handler twice. A new
    ''' data field needs its own line here for its edits to be marked as changes.
    ''' </summary>
    Private Sub AddHandlers()
        'Data changed data
        AddHandler LayoutCtrl.Controller.IsCustomizationChanged, AddressOf LayoutCtrl_IsCustomizationChanged
        AddHandler txtNumber.TextChanged, AddressOf SetDataChanged
        AddHandler cmbDivedate.EditValueChanged, AddressOf SetDataChanged
        AddHandler txtEntrytime.TextChanged, AddressOf SetDataChanged
        AddHandler txtDivetime.TextChanged, AddressOf SetDataChanged
        AddHandler txtDepth.TextChanged, AddressOf SetDataChanged
        AddHandler cmbCountry.TextChanged, AddressOf SetDataChanged
        AddHandler cmbCity.TextChanged, AddressOf SetDataChanged
        AddHandler cmbPlace.TextChanged, AddressOf SetDataChanged
        AddHandler cmbBuddy.TextChanged, AddressOf SetDataChanged
        AddHandler cmbCountry.SelectionChanged, AddressOf SetDataChanged
        AddHandler cmbCity.SelectionChanged, AddressOf SetDataChanged
        AddHandler cmbPlace.SelectionChanged, AddressOf SetDataChanged
        AddHandler cmbBuddy.SelectionChanged, AddressOf SetDataChanged
        AddHandler cmbSupplyType.SelectionChanged, AddressOf SetDataChanged
        AddHandler cmbTanktype.SelectionChanged, AddressOf SetDataChanged
        AddHandler cmbTanksize.ValueChanged, AddressOf SetDataChanged
        AddHandler cmbPresS.TextChanged, AddressOf SetDataChanged
        AddHandler cmbPresE.TextChanged, AddressOf SetDataChanged
        AddHandler cmbPresW.TextChanged, AddressOf SetDataChanged
        AddHandler cmbDeco.SelectionChanged, AddressOf SetDataChanged
        AddHandler cmbVisibility.SelectionChanged, AddressOf SetDataChanged
        AddHandler cmbRep.SelectionChanged, AddressOf SetDataChanged
        AddHandler cmbWater.SelectionChanged, AddressOf SetDataChanged
        AddHandler cmbWeather.TextChanged, AddressOf SetDataChanged
        AddHandler cmbDivesuit.TextChanged, AddressOf SetDataChanged
        AddHandler cmbAltitude.TextChanged, AddressOf SetDataChanged
        AddHandler cmbComputer.TextChanged, AddressOf SetDataChanged
        AddHandler cmbWeight.TextChanged, AddressOf SetDataChanged
        AddHandler txtAirtemp.TextChanged, AddressOf SetDataChanged
        AddHandler txtWatertemp.TextChanged, AddressOf SetDataChanged
        AddHandler cmbEntry.SelectionChanged, AddressOf SetDataChanged
        AddHandler cmbO2.TextChanged, AddressOf SetDataChanged
        AddHandler cmbHe.TextChanged, AddressOf SetDataChanged
        AddHandler cmbMinPPO2.TextChanged, AddressOf SetDataChanged
        AddHandler cmbMaxPPO2.TextChanged, AddressOf SetDataChanged
        AddHandler cmbVisVer.TextChanged, AddressOf SetDataChanged
        AddHandler cmbVisHor.TextChanged, AddressOf SetDataChanged
        AddHandler cmbBoat.TextChanged, AddressOf SetDataChanged
        AddHandler cmbDivemaster.TextChanged, AddressOf SetDataChanged
        AddHandler txtCommentsRTF.TextChanged, AddressOf SetDataChanged
        AddHandler txtCommentsText.TextChanged, AddressOf SetDataChanged
        AddHandler txtSurfint.TextChanged, AddressOf SetDataChanged
        AddHandler txtDepthAvg.TextChanged, AddressOf SetDataChanged
        AddHandler cmbSurface.TextChanged, AddressOf SetDataChanged
        AddHandler cmbUWCurrent.TextChanged, AddressOf SetDataChanged
        AddHandler cmbShop.SelectionChanged, AddressOf SetDataChanged
        AddHandler cmbTrip.SelectionChanged, AddressOf SetDataChanged
        AddHandler txtDecoDetails.TextChanged, AddressOf SetDataChanged
        AddHandler txtGasDetails.TextChanged, AddressOf SetDataChanged
        AddHandler ratRating.RatingChanged, AddressOf SetDataChanged
        AddHandler lstDivetype.SelectionChanged, AddressOf SetDataChanged
        AddHandler lstEquipment.SelectionChanged, AddressOf SetDataChanged
        AddHandler lstUserdefined.DataChanged, AddressOf SetDataChanged
        AddHandler txtDesaturationTime.TextChanged, AddressOf SetDataChanged
        AddHandler txtNoFlyTime.TextChanged, AddressOf SetDataChanged
        AddHandler txtScrubberTime.TextChanged, AddressOf SetDataChanged
        AddHandler imgStamp.ImageChanged, AddressOf SetDataChanged
        AddHandler txtRepNumber.TextChanged, AddressOf SetDataChanged
        AddHandler txtCNS.TextChanged, AddressOf SetDataChanged
        AddHandler cmbPGStart.SelectionChanged, AddressOf SetDataChanged
        AddHandler cmbPGEnd.SelectionChanged, AddressOf SetDataChanged

        'Profile options
        AddHandler tbbProfileCrosshair.ItemClick, AddressOf tbbProfileOptions_ItemClick
        AddHandler tbbProfileAverage.ItemClick, AddressOf tbbProfileOptions_ItemClick
        AddHandler tbbProfileGrid.ItemClick, AddressOf tbbProfileOptions_ItemClick
        AddHandler tbbProfileCursor.ItemClick, AddressOf tbbProfileOptions_ItemClick
        AddHandler tbbProfileCursorAuto.ItemClick, AddressOf tbbProfileOptions_ItemClick
        AddHandler tbbProfileDeco.ItemClick, AddressOf tbbProfileOptions_ItemClick
        AddHandler tbbProfileLabels.ItemClick, AddressOf tbbProfileOptions_ItemClick
        AddHandler tbbProfileMeasure.ItemClick, AddressOf tbbProfileOptions_ItemClick
        AddHandler tbbProfileGasColors.ItemClick, AddressOf tbbProfileOptions_ItemClick
        AddHandler tbbProfileFill.ItemClick, AddressOf tbbProfileOptions_ItemClick
        AddHandler tbbProfileDepth.ItemClick, AddressOf tbbProfile2_ItemClick
        AddHandler tbbProfileAscentRate.ItemClick, AddressOf tbbProfile2_ItemClick
        AddHandler tbbProfileTemperature.ItemClick, AddressOf tbbProfile2_ItemClick
        AddHandler tbbProfileTank1.ItemClick, AddressOf tbbProfile2_ItemClick
        AddHandler tbbProfileTank2.ItemClick, AddressOf tbbProfile2_ItemClick
        AddHandler tbbProfileTank3.ItemClick, AddressOf tbbProfile2_ItemClick
        AddHandler tbbProfileTankComb.ItemClick, AddressOf tbbProfile2_ItemClick
        AddHandler tbbProfileTankCalc.ItemClick, AddressOf tbbProfile2_ItemClick
        AddHandler tbbProfileSAC.ItemClick, AddressOf tbbProfile2_ItemClick
        AddHandler tbbProfileRBT.ItemClick, AddressOf tbbProfile2_ItemClick
        AddHandler tbbProfileHeartRate.ItemClick, AddressOf tbbProfile2_ItemClick
        AddHandler tbbProfileppO2.ItemClick, AddressOf tbbProfile2_ItemClick
        AddHandler tbbProfileDecoTime.ItemClick, AddressOf tbbProfile2_ItemClick
        AddHandler tbbProfileOTU.ItemClick, AddressOf tbbProfile2_ItemClick
        AddHandler tbbProfileCNS.ItemClick, AddressOf tbbProfile2_ItemClick
        AddHandler tbbProfileWarning.ItemClick, AddressOf tbbProfile3_ItemClick
        AddHandler tbbProfileGas.ItemClick, AddressOf tbbProfile3_ItemClick
    End Sub

#End Region

End Class
End Namespace
