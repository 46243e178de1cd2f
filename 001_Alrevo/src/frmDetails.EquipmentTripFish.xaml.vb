' Handles the equipment, trip and fish parts of the details window: picking, dropping, viewing and
' removing a picture for each section, keeping the trip's buddy list, choosing a country or shop
' with detail popups, stamping dives with a trip ID, and building a fish record from an import
' dialog with a downloaded picture. Each picture control keeps the image in Source and its path in
' Tag, and the matching Toggle routine must run after every change to Source. popImage.Tag is set
' to the target picture before the shared image handlers are called. Edits set DataChanged. Every
' query loads into the one LogDB.DBTable, so each load replaces what the previous one left there.
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports Alrevo.Converter
Imports Alrevo.Logbook
Imports System.Data.SQLite
Namespace Alrevo
Partial Public Class frmDetails
    Inherits System.Windows.Window

#Region "Equipment Events"

    ''' <summary>
    ''' Takes a dropped picture for the equipment section, either from dragged HTML (through
    ''' Tools.Web.GetImageSource) or from a dragged file.
    ''' </summary>
    Private Sub grdEquipPhoto_Drop(sender As Object, e As DragEventArgs) Handles grdEquipPhoto.Drop

        Dim strPath As String = ""

        ' HTML is checked first, so a drag that carries both HTML and a file list uses the HTML
        ' picture.
        If e.Data.GetDataPresent("text/html") Then
            strPath = Tools.Web.GetImageSource(e.Data.GetData("text/html"))
        ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' Only the first file of a multi-file drop is used; the rest are ignored.
            strPath = CType(e.Data.GetData(DataFormats.FileDrop), String()).FirstOrDefault
        End If

        ' If no path was found, the current picture, DataChanged and the controls are all left
        ' unchanged.
        If strPath <> "" Then
            Dim objPhoto As New Logbook.Photo With {.Path = strPath}
            picEquipPhoto.Source = objPhoto.GetImageSource(1000)
            ' Tag keeps the path next to the rendered image, so the path is still available after
            ' Source has been replaced by a scaled copy.
            picEquipPhoto.Tag = strPath
            DataChanged = True
            IsRelativePath = UseRelativePath
            ToggleEquipPhoto()
        End If

    End Sub

    ''' <summary>
    ''' Removes the equipment picture; clearing both Source and Tag keeps the image and its path
    ''' from disagreeing.
    ''' </summary>
    Private Sub btnEquipPhoto_Click(sender As Object, e As RoutedEventArgs) Handles btnEquipPhoto.Click

        'Delete photo
        picEquipPhoto.Source = Nothing
        picEquipPhoto.Tag = ""
        ToggleEquipPhoto()
        DataChanged = True

    End Sub

    ''' <summary>
    ''' Adds the equipment picture from a web address through the shared URL handler, which gets its
    ''' target picture from popImage.Tag.
    ''' </summary>
    Private Sub btnEquipURL_Click(sender As Object, e As RoutedEventArgs) Handles btnEquipURL.Click

        popImage.Tag = picEquipPhoto
        btnImageAddURL_Click(Nothing, Nothing)
        ' Runs after the handler returns, so the controls match whatever picture, if any, it left
        ' in Source.
        ToggleEquipPhoto()

    End Sub

    ''' <summary>
    ''' Decides from Source alone, not Tag, so a control whose Tag still holds a path but has no
    ''' image counts as empty.
    ''' </summary>
    Private Sub ToggleEquipPhoto()

        'Toggle Controls
        If picEquipPhoto.Source Is Nothing Then
            'No photo selected
            lblEquipPhoto.Visibility = Visibility.Visible
            btnEquipURL.Visibility = Visibility.Visible
            btnEquipPhoto.Visibility = Visibility.Collapsed
            ' With no picture, the hand cursor marks the area as clickable to add one; the remove
            ' button is hidden because there is nothing to remove.
            grdEquipPhoto.Cursor = Input.Cursors.Hand
        Else
            'A photo is selected
            lblEquipPhoto.Visibility = Visibility.Collapsed
            btnEquipURL.Visibility = Visibility.Collapsed
            btnEquipPhoto.Visibility = Visibility.Visible
            ' With a picture, the URL button is hidden and the magnifier cursor marks that a click
            ' views the picture.
            grdEquipPhoto.Cursor = Tools.SystemTools.GetCursor("Tools/Resources/Magnifier.ico")
        End If

    End Sub


#End Region
#Region "Trip Events"

    ''' <summary>
    ''' The buddies panel belongs only to the tpTrip2 tab, so it is hidden while any other tab is
    ''' selected.
    ''' </summary>
    Private Sub tabTrip_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tabTrip.SelectionChanged

        If tabTrip.SelectedItem Is tpTrip2 Then
            stkTripBuddies.Visibility = Visibility.Visible
        Else
            stkTripBuddies.Visibility = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Capturing on press lets the release handler know the click started on this grid.
    ''' </summary>
    Private Sub grdTripPhoto_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles grdTripPhoto.MouseLeftButtonDown

        'Capture mouse
        grdTripPhoto.CaptureMouse()

    End Sub

    Private Sub grdTripPhoto_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles grdTripPhoto.MouseLeftButtonUp

        ' Acts only when the press began here and still holds capture, so a drag that starts
        ' elsewhere and ends on the grid does nothing.
        If grdTripPhoto.IsMouseCaptured Then

            'Release mouse
            grdTripPhoto.ReleaseMouseCapture()

            'Set popImage tag
            popImage.Tag = picTripPhoto

            'Change photo
            If picTripPhoto.Source Is Nothing Then
                ' An empty picture opens the add dialog, and the toggle follows so the controls
                ' reflect the result; a filled picture opens the viewer instead.
                btnImageAdd_Click(Nothing, Nothing)
                ToggleTripPhoto()
            Else
                'View Photo
                btnImageView_Click(Nothing, Nothing)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Accepts file and HTML drags as copies, matching the two sources the drop handler reads.
    ''' </summary>
    Private Sub grdTripPhoto_PreviewDragOver(sender As Object, e As DragEventArgs) Handles grdTripPhoto.PreviewDragOver

        If e.Data.GetDataPresent(DataFormats.FileDrop) OrElse e.Data.GetDataPresent("text/html") Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
            ' Marking the event handled with no effect stops other data types from being dropped
            ' on the grid.
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Same steps as the equipment drop, aimed at the trip picture; HTML wins over files and only
    ''' the first file is taken.
    ''' </summary>
    Private Sub grdTripPhoto_Drop(sender As Object, e As DragEventArgs) Handles grdTripPhoto.Drop

        Dim strPath As String = ""

        If e.Data.GetDataPresent("text/html") Then
            strPath = Tools.Web.GetImageSource(e.Data.GetData("text/html"))
        ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
            strPath = CType(e.Data.GetData(DataFormats.FileDrop), String()).FirstOrDefault
        End If

        If strPath <> "" Then
            Dim objPhoto As New Logbook.Photo With {.Path = strPath}
            picTripPhoto.Source = objPhoto.GetImageSource(1000)
            picTripPhoto.Tag = strPath
            DataChanged = True
            IsRelativePath = UseRelativePath
            ToggleTripPhoto()
        End If

    End Sub

    ''' <summary>
    ''' Removes the trip picture and marks the record changed.
    ''' </summary>
    Private Sub btnTripPhoto_Click(sender As Object, e As RoutedEventArgs) Handles btnTripPhoto.Click

        'Delete photo
        picTripPhoto.Source = Nothing
        picTripPhoto.Tag = ""
        ToggleTripPhoto()
        DataChanged = True

    End Sub

    ''' <summary>
    ''' The target is set through popImage.Tag before the shared URL handler runs, and the toggle
    ''' runs after it.
    ''' </summary>
    Private Sub btntripURL_Click(sender As Object, e As RoutedEventArgs) Handles btnTripURL.Click

        popImage.Tag = picTripPhoto
        btnImageAddURL_Click(Nothing, Nothing)
        ToggleTripPhoto()

    End Sub

    ''' <summary>
    ''' Shows the add controls when picTripPhoto has no image and the remove button with the
    ''' magnifier cursor when it has one.
    ''' </summary>
    Private Sub ToggleTripPhoto()

        'Toggle Controls
        If picTripPhoto.Source Is Nothing Then
            'No photo selected
            lblTripPhoto.Visibility = Visibility.Visible
            btnTripURL.Visibility = Visibility.Visible
            btnTripPhoto.Visibility = Visibility.Collapsed
            grdTripPhoto.Cursor = Input.Cursors.Hand
        Else
            'A photo is selected
            lblTripPhoto.Visibility = Visibility.Collapsed
            btnTripURL.Visibility = Visibility.Collapsed
            btnTripPhoto.Visibility = Visibility.Visible
            grdTripPhoto.Cursor = Tools.SystemTools.GetCursor("Tools/Resources/Magnifier.ico")
        End If

    End Sub


#Region "Buddy"

    ''' <summary>
    ''' A click on the buddy area opens the picker only while the list is empty; once buddies are
    ''' listed, the add button is the way in.
    ''' </summary>
    Private Sub grdTripBuddies_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles grdTripBuddies.MouseLeftButtonUp
        If lstTripBuddies.Items.Count = 0 Then TripAddBuddy()
    End Sub

    ''' <summary>
    ''' Opens a nested details window for the buddy only when exactly one is selected, so a
    ''' multi-selection does nothing.
    ''' </summary>
    Private Sub lstTripBuddies_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lstTripBuddies.MouseDoubleClick

        If lstTripBuddies.SelectedItems.Count = 1 Then
            Dim newDlg As New frmDetails
            newDlg.Owner = Me
            newDlg.DataType = eDataType.Buddy
            ' The window is modal and owned by this one; the buddy's ID is passed to the
            ' ShowDialog overload that loads that record.
            newDlg.ShowDialog(CType(lstTripBuddies.SelectedItems(0), Logbook.Buddy).ID)
        End If

    End Sub

    ''' <summary>
    ''' The arguments are never read, which lets TripUpdateBuddyView call this with Nothing to
    ''' refresh the menu and button state.
    ''' </summary>
    Private Sub lstTripBuddies_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstTripBuddies.SelectionChanged

        If lstTripBuddies.SelectedItems.Count > 0 Then
            cmnuDelete.IsEnabled = True
            cmnuOpen.IsEnabled = True
            btnRemoveBuddy.Visibility = Visibility.Visible
        Else
            cmnuDelete.IsEnabled = False
            cmnuOpen.IsEnabled = False
            btnRemoveBuddy.Visibility = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Clears the selection on any left press the list receives, which also hides the remove button
    ''' through SelectionChanged.
    ''' </summary>
    Private Sub lstTripBuddies_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles lstTripBuddies.MouseLeftButtonDown

        'Deselect all
        lstTripBuddies.SelectedItems.Clear()

    End Sub
#End Region
    ''' <summary>
    ''' Builds the label beside the shop combo from the selected shop's ShopType, falling back to
    ''' text 4582 when there is none.
    ''' </summary>
    Private Sub cmbTripShop_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbTripShop.SelectionChanged

        lblTripShop.Text = ""
        ' Index 0 is treated as no shop, so nothing is cast for it.
        If cmbTripShop.SelectedIndex > 0 Then
            lblTripShop.Text = CType(cmbTripShop.SelectedItem, Shop).ShopType
        End If
        If lblTripShop.Text = "" Then lblTripShop.Text = lngDLL.LoadText(4582)
        ' The label always ends with one colon: a ShopType of "Dive Center" becomes "Dive
        ' Center:", while a text already ending in ":" is left as it is.
        If Not lblTripShop.Text.EndsWith(":") Then lblTripShop.Text &= ":"

    End Sub

    ''' <summary>
    ''' Fills the country and shop combos; the selection is cleared before each ItemsSource is
    ''' replaced.
    ''' </summary>
    Private Sub TripLoadItems()
        'Load Combos 

        'Load Country
        Dim aryItems As New List(Of Country)
        aryItems = Logbook.Collections.GetCountryList(True)
        ' A blank Country at index 0 gives the combo an empty choice above the real countries.
        aryItems.Insert(0, New Country)
        cmbTripCountry.SelectedItem = Nothing
        cmbTripCountry.ItemsSource = aryItems

        'Load Shop
        cmbTripShop.SelectedItem = Nothing
        cmbTripShop.ItemsSource = Logbook.Collections.GetShopList(True)

    End Sub

    ''' <summary>
    ''' Shows every buddy in a checkable list with the trip's current buddies pre-checked, and on OK
    ''' rebuilds the trip list from the checked rows.
    ''' </summary>
    Private Sub TripAddBuddy()

        Dim aryIDs As New List(Of Integer)
        Dim itmItem As Controls.CheckedListViewItem
        Dim objDlg As New frmListDialog

        objDlg.Owner = Me
        objDlg.Title = lngDLL.LoadText(2038) 'Buddies
        objDlg.lblInfo.Text = lngDLL.LoadText(4591)
        objDlg.ListView1.Items.Clear()
        ' The indexer sets the dialog's column headers; column 1 holds first names and column 2
        ' last names, matching the sub-items added below.
        objDlg(1) = lngDLL.LoadText(4529, True) 'Firstname
        objDlg(2) = lngDLL.LoadText(4530, True) 'Lastname
        objDlg.CheckBoxes = True
        objDlg.AutosizeColumns = True

        'Create list of existing buddies
        Dim bdyBuddy As Buddy
        ' Collects the IDs already on the trip so the matching rows can be pre-checked.
        For Each bdyBuddy In lstTripBuddies.Items
            aryIDs.Add(bdyBuddy.ID)
        Next

        'Load buddies
        For Each bdyBuddy In Logbook.Collections.GetBuddyList()
            itmItem = New Controls.CheckedListViewItem
            itmItem.SubItems.Add(bdyBuddy.FirstName)
            itmItem.SubItems.Add(bdyBuddy.LastName)
            itmItem.Tag = bdyBuddy.ID
            ' Tag carries the buddy ID that is read back after the dialog closes.
            If aryIDs.Contains(bdyBuddy.ID) Then itmItem.IsChecked = True
            AddHandler itmItem.CheckedChanged, AddressOf objDlg.CheckedListViewItem_CheckedChanged
            objDlg.ListView1.Items.Add(itmItem)
        Next

        ' Cancel leaves the trip list and DataChanged untouched.
        If objDlg.ShowDialog = True Then

            'Update list of buddies
            lstTripBuddies.Items.Clear()
            ' The new list follows the dialog's row order, not the order the buddies had before.
            For Each itmItem In objDlg.ListView1.Items
                If itmItem.IsChecked Then
                    ' Each checked buddy is looked up again by ID; one that is no longer found is
                    ' left out.
                    bdyBuddy = TripGetBuddy(itmItem.Tag)
                    If bdyBuddy IsNot Nothing Then lstTripBuddies.Items.Add(bdyBuddy)
                End If
            Next

            DataChanged = True
            'Update Buddy View
            TripUpdateBuddyView()

        End If

    End Sub

    ''' <summary>
    ''' Removes the selected buddies from the trip list.
    ''' </summary>
    Private Sub TripRemoveBuddy()

        'Delete selected items
        For intCount As Integer = lstTripBuddies.SelectedItems.Count - 1 To 0 Step -1
            ' Walks backward because each removal shrinks SelectedItems; a forward walk would skip
            ' items or run past the end.
            lstTripBuddies.Items.Remove(lstTripBuddies.SelectedItems(intCount))
        Next
        ' DataChanged is set even when nothing was selected.
        DataChanged = True
        TripUpdateBuddyView()

    End Sub

    ''' <summary>
    ''' Fills the trip list from a comma-separated ID string; an empty string gives an empty list,
    ''' and the view is refreshed either way.
    ''' </summary>
    Private Sub TripLoadBuddies(BuddyIDs As String)

        Dim strList() As String
        Dim bdyBuddy As Buddy

        lstTripBuddies.Items.Clear()

        If BuddyIDs.Length > 0 Then

            ' For example, "3,7" gives two pieces, each looked up separately.
            strList = BuddyIDs.Split(","c)

            For intCount As Integer = 0 To strList.Length - 1
                ' Each piece is converted to Integer on the call, so every piece must be numeric;
                ' IDs that match no buddy are skipped.
                bdyBuddy = TripGetBuddy(strList(intCount))
                If bdyBuddy IsNot Nothing Then lstTripBuddies.Items.Add(bdyBuddy)
            Next

        End If

        'Update Buddy View
        TripUpdateBuddyView()

    End Sub

    ''' <summary>
    ''' The hand cursor and the hint label appear only while the list is empty, matching the
    ''' click-to-add rule of the grid.
    ''' </summary>
    Private Sub TripUpdateBuddyView()

        'Toggle labels
        If lstTripBuddies.Items.Count = 0 Then
            grdTripBuddies.Cursor = Input.Cursors.Hand
            lblTripBuddies.Visibility = Visibility.Visible
        Else
            ' Nothing restores the cursor the grid would otherwise show.
            grdTripBuddies.Cursor = Nothing
            lblTripBuddies.Visibility = Visibility.Collapsed
        End If

        'Update toolbar and context menu
        lstTripBuddies_SelectionChanged(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Sets TripID on every dive whose Divedate lies in the range, both ends included, saves the
    ''' rows, and reports how many were changed.
    ''' </summary>
    Private Sub TripAssignDives(TripID As Integer, StartDate As Date, EndDate As Date)

        'Load logbook data
        Dim strSQL As String = String.Format("SELECT ID, TripID FROM Logbook WHERE Divedate BETWEEN #{0:M\/d\/yyyy}# AND #{1:M\/d\/yyyy}# ORDER BY Number", StartDate, EndDate)
        ' The escaped "\/" writes a literal slash whatever the culture's date separator, so the
        ' literal always reads as month/day/year with no leading zeros.
        LogDB.LoadData(strSQL, "Logbook")

        If LogDB.DBTable.Rows.Count > 0 Then

            'Assign TripID
            For Each dtrDive As DataRow In LogDB.DBTable.Rows
                ' Every loaded row is overwritten, so a dive already on another trip is moved to
                ' this one.
                dtrDive("TripID") = TripID
            Next
            LogDB.UpdateData(LogDB.DBTable)

        End If

        ' The count message is shown even when no dive matched, reporting zero.
        MessageBox.Show(lngDLL.LoadText(4612, LogDB.DBTable.Rows.Count.ToString), txtTripName.Text, MessageBoxButton.OK, MessageBoxImage.Information)

    End Sub

    ''' <summary>
    ''' Returns the buddy with this ID, with first name, last name and photo, or Nothing when no row
    ''' matches.
    ''' </summary>
    Private Function TripGetBuddy(ID As Integer) As Buddy

        Dim bdyBuddy As Buddy

        'Load data row
        LogDB.LoadData("SELECT ID, Firstname, Lastname, Photo FROM Buddy WHERE ID=" & ID, "Buddy")

        If LogDB.DBTable.Rows.Count > 0 Then
            Dim intID As Integer
            Dim strFirstname, strLastname As String
            ' The load replaces LogDB.DBTable, so this must not be called while code still needs
            ' the table's earlier contents.
            Dim dtrRow As DataRow = LogDB.DBTable.Rows(0)

            'Read data
            intID = CType(dtrRow("ID"), Integer)
            strFirstname = Format.ToNormalString(dtrRow("Firstname"))
            strLastname = Format.ToNormalString(dtrRow("Lastname"))
            ' A null Photo column gets the bundled default user picture; any other value is
            ' converted from the stored blob.
            bdyBuddy = New Logbook.Buddy(intID, strFirstname, strLastname, False)

            'Read photo
            If Format.IsNull(dtrRow("Photo")) Then bdyBuddy.Photo = Tools.SystemTools.GetImageFromResource("Controls/Images/UserPic32x32.png") Else bdyBuddy.Photo = Tools.Database.ImageFromBlob(dtrRow("Photo"))

        Else
            bdyBuddy = Nothing
        End If

        Return bdyBuddy

    End Function

    ''' <summary>
    ''' Handles both the country combo's button and the Click of the country details popup; sender
    ''' tells them apart.
    ''' </summary>
    Private Sub cmbTripCountry_Click(sender As Object, e As RoutedEventArgs) Handles cmbTripCountry.Click, popCountryDetails.Click

        Dim intID As Integer = -1

        ' -1 marks no selection and is passed to the details window as the ID when nothing is
        ' chosen.
        If cmbTripCountry.SelectedItem IsNot Nothing Then intID = CType(cmbTripCountry.SelectedItem, Country).ID

        ' With no selection, or when the popup asked for it, the full details window opens;
        ' otherwise the read-only popup is shown for the selected country.
        If intID = -1 OrElse sender Is popCountryDetails Then

            'New country, open details window
            Dim newID As Integer = Controls.DetailsCountryPopup.OpenDetailsWindow(Me, intID)

            If newID > -1 Then
                'Load countries
                Dim aryItems As New List(Of Country)
                aryItems = Logbook.Collections.GetCountryList(True)
                aryItems.Insert(0, New Country)
                cmbTripCountry.ItemsSource = aryItems
                ' Finding the new entry with a Country built only from newID relies on Country
                ' equality matching on the ID; if it does not match, IndexOf gives -1 and nothing
                ' is selected.
                cmbTripCountry.SelectedIndex = cmbTripCountry.Items.IndexOf(New Country(newID, "", True)) 'Fire event
            End If

        Else

            'Existing country, open details popup
            If popCountryDetails.LoadData(CType(cmbTripCountry.SelectedItem, Country).ID) Then
                ' The popup is anchored to the combo's button and opens only when LoadData reports
                ' success.
                popCountry.PlacementTarget = cmbTripCountry.tbbButton
                popCountry.IsOpen = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Same flow as the country combo, for shops; the reloaded list gets no blank entry inserted
    ''' here.
    ''' </summary>
    Private Sub cmbTripShop_Click(sender As Object, e As RoutedEventArgs) Handles cmbTripShop.Click, popShopDetails.Click

        Dim intID As Integer = -1

        If cmbTripShop.SelectedItem IsNot Nothing Then intID = CType(cmbTripShop.SelectedItem, Shop).ID

        If intID = -1 OrElse sender Is popShopDetails Then

            'New shop, open details window
            Dim newID As Integer = Controls.DetailsShopPopup.OpenDetailsWindow(Me, intID)

            If newID > -1 Then
                'Load shops
                cmbTripShop.ItemsSource = Logbook.Collections.GetShopList(True)
                ' As with countries, selecting by a Shop built from newID depends on Shop equality
                ' matching on the ID.
                cmbTripShop.SelectedIndex = cmbTripShop.Items.IndexOf(New Shop(newID, "", "")) 'Fire event
            End If

        Else

            'Existing shop, open details popup
            If popShopDetails.LoadData(CType(cmbTripShop.SelectedItem, Shop).ID) Then
                popShop.PlacementTarget = cmbTripShop.tbbButton
                popShop.IsOpen = True
            End If

        End If

    End Sub

    Private Sub btnAddBuddy_Click(sender As Object, e As RoutedEventArgs) Handles btnAddBuddy.Click
        TripAddBuddy()
    End Sub

    Private Sub btnRemoveBuddy_Click(sender As Object, e As RoutedEventArgs) Handles btnRemoveBuddy.Click
        TripRemoveBuddy()
    End Sub


#End Region
#Region "Fish Events"

    ''' <summary>
    ''' Capture on press pairs with the release handler, as for the trip picture.
    ''' </summary>
    Private Sub grdFishPhoto_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles grdFishPhoto.MouseLeftButtonDown

        'Capture mouse
        grdFishPhoto.CaptureMouse()

    End Sub

    ''' <summary>
    ''' Adds a fish picture when none is set and opens the viewer when one is, but only for a click
    ''' that started on this grid.
    ''' </summary>
    Private Sub grdFishPhoto_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles grdFishPhoto.MouseLeftButtonUp

        If grdFishPhoto.IsMouseCaptured Then

            'Release mouse
            grdFishPhoto.ReleaseMouseCapture()

            'Set popImage tag
            popImage.Tag = picFishPhoto

            'Change photo
            If picFishPhoto.Source Is Nothing Then
                btnImageAdd_Click(Nothing, Nothing)
                ' The tooltip is cleared along with the add step so a tooltip left from an earlier
                ' picture is not shown.
                picFishPhoto.ToolTip = Nothing
                ToggleFishPhoto()
            Else
                'View Photo
                btnImageView_Click(Nothing, Nothing)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Same drag filter as the trip picture: file lists and HTML are copied, anything else is
    ''' refused and handled here.
    ''' </summary>
    Private Sub grdFishPhoto_PreviewDragOver(sender As Object, e As DragEventArgs) Handles grdFishPhoto.PreviewDragOver

        If e.Data.GetDataPresent(DataFormats.FileDrop) OrElse e.Data.GetDataPresent("text/html") Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Same drop steps as the other sections, aimed at the fish picture.
    ''' </summary>
    Private Sub grdFishPhoto_Drop(sender As Object, e As DragEventArgs) Handles grdFishPhoto.Drop

        Dim strPath As String = ""

        If e.Data.GetDataPresent("text/html") Then
            strPath = Tools.Web.GetImageSource(e.Data.GetData("text/html"))
        ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
            strPath = CType(e.Data.GetData(DataFormats.FileDrop), String()).FirstOrDefault
        End If

        If strPath <> "" Then
            Dim objPhoto As New Logbook.Photo With {.Path = strPath}
            picFishPhoto.Source = objPhoto.GetImageSource(1000)
            picFishPhoto.Tag = strPath
            DataChanged = True
            IsRelativePath = UseRelativePath
            ToggleFishPhoto()
        End If

    End Sub

    ''' <summary>
    ''' Deleting also clears the tooltip, since it describes the picture being removed.
    ''' </summary>
    Private Sub btnFishPhoto_Click(sender As Object, e As RoutedEventArgs) Handles btnFishPhoto.Click

        'Delete photo
        picFishPhoto.Source = Nothing
        picFishPhoto.Tag = ""
        picFishPhoto.ToolTip = Nothing
        ToggleFishPhoto()
        DataChanged = True

    End Sub

    ''' <summary>
    ''' Sets the target to the fish picture through popImage.Tag, calls the shared URL handler, then
    ''' updates the controls.
    ''' </summary>
    Private Sub btnfishURL_Click(sender As Object, e As RoutedEventArgs) Handles btnFishURL.Click

        popImage.Tag = picFishPhoto
        btnImageAddURL_Click(Nothing, Nothing)
        ToggleFishPhoto()

    End Sub

    ''' <summary>
    ''' The fish section's empty-state hint is lblFishPhoto2.
    ''' </summary>
    Private Sub ToggleFishPhoto()

        'Toggle Controls
        If picFishPhoto.Source Is Nothing Then
            'No photo selected
            lblFishPhoto2.Visibility = Visibility.Visible
            btnFishURL.Visibility = Visibility.Visible
            btnFishPhoto.Visibility = Visibility.Collapsed
            grdFishPhoto.Cursor = Input.Cursors.Hand
        Else
            'A photo is selected
            lblFishPhoto2.Visibility = Visibility.Collapsed
            btnFishURL.Visibility = Visibility.Collapsed
            btnFishPhoto.Visibility = Visibility.Visible
            grdFishPhoto.Cursor = Tools.SystemTools.GetCursor("Tools/Resources/Magnifier.ico")
        End If

    End Sub

    ''' <summary>
    ''' The folder of downloaded pictures of one kind, for example ...\Pictures\Fish\ in the
    ''' documents folder; Create makes it when it is missing.
    ''' </summary>
    Private Function GetPictureFolder(Kind As String, Create As Boolean) As String
        ' The trailing separator lets callers append a file name directly, as the import step
        ' does.
        Dim Folder As String = IO.Path.Combine(Common.AppDocumentsPath, "Pictures", Kind) & IO.Path.DirectorySeparatorChar
        ' CreateDirectory does nothing when the folder already exists, so calling with Create set
        ' is harmless on later runs.
        If Create Then IO.Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>
    ''' Runs the import dialog, then either fills the empty fields of the current fish row or builds
    ''' a new one, downloads the chosen picture, saves, and selects the saved record.
    ''' </summary>
    Private Sub mnuImpEOL_Click(sender As Object, e As RoutedEventArgs)

        'Open import dialog
        Dim dlgImpEOL As New frmImportEOL
        Dim lngID As Integer
        dlgImpEOL.Owner = Me
        If lstData.SelectedItem IsNot Nothing Then
            ' The update choice is offered only when a record is selected; its caption gets the
            ' common name in parentheses when that name is not empty.
            dlgImpEOL.chkUpdate.Content = lngDLL.LoadText(4609) & IIf(txtFishCommonName.Text <> "", " (" & txtFishCommonName.Text & ")", "")
        Else
            dlgImpEOL.chkUpdate.Visibility = Visibility.Collapsed
        End If

        ' The dialog's result is checked against True, so a False or unset result means nothing is
        ' written.
        If dlgImpEOL.ShowDialog = True Then

            Dim dtrRow As DataRow
            Dim strPath As String
            Dim imgFish As System.Drawing.Image
            Dim blnEdit As Boolean

            'Load current record from details table
            LogDB.LoadData("SELECT * FROM Fish WHERE ID=" & CurrentID, "Details")

            ' Edit mode needs the update box checked and exactly one row loaded for CurrentID.
            ' Otherwise a new row with the next free ID is built. lngID holds the ID of the row saved.
            blnEdit = dlgImpEOL.chkUpdate.IsChecked And LogDB.DBTable.Rows.Count = 1
            If blnEdit Then
                dtrRow = LogDB.DBTable.Rows(0)
                lngID = CType(dtrRow("ID"), Integer)
            Else
                ' NewRow only creates a detached row; it is added to the table just before saving.
                lngID = LogDB.GetNextID("Fish")
                dtrRow = LogDB.DBTable.NewRow
                dtrRow("ID") = lngID
            End If

            'Copy identifier into details table
            If Not blnEdit OrElse IsNull(dtrRow("Identifier")) Then dtrRow("Identifier") = dlgImpEOL.txtIdentifier.Text

            'Copy common name into details table
            If Not blnEdit OrElse IsNull(dtrRow("CommonName")) Then dtrRow("CommonName") = dlgImpEOL.txtCommonName.Text

            'Copy common name category
            If Not blnEdit OrElse IsNull(dtrRow("CommonCat")) Then dtrRow("CommonCat") = dlgImpEOL.cmbCommonCat.Text

            'Copy Scientific name into details table
            If Not blnEdit OrElse IsNull(dtrRow("ScientificName")) Then dtrRow("ScientificName") = dlgImpEOL.txtScientificName.Text

            'Copy kingdom
            If Not blnEdit OrElse IsNull(dtrRow("Kingdom")) Then dtrRow("Kingdom") = dlgImpEOL.txtKingdom.Text

            'Copy phylum
            If Not blnEdit OrElse IsNull(dtrRow("Phylum")) Then dtrRow("Phylum") = dlgImpEOL.txtPhylum.Text

            'Copy class
            If Not blnEdit OrElse IsNull(dtrRow("Class")) Then dtrRow("Class") = dlgImpEOL.txtClass.Text

            'Copy order
            If Not blnEdit OrElse IsNull(dtrRow("Ord")) Then dtrRow("Ord") = dlgImpEOL.txtOrder.Text

            'Copy family
            If Not blnEdit OrElse IsNull(dtrRow("Family")) Then dtrRow("Family") = dlgImpEOL.txtFamily.Text

            'Copy genus
            If Not blnEdit OrElse IsNull(dtrRow("Genus")) Then dtrRow("Genus") = dlgImpEOL.txtGenus.Text

            'Copy link
            If Not blnEdit OrElse IsNull(dtrRow("URL")) Then dtrRow("URL") = Strings.Left(dlgImpEOL.lnkSource.Text, 255)

            ' Trace: checked True and enabled writes the comment; an indeterminate box passes this
            ' test but fails the HasValue test below; unchecked or disabled writes nothing.
            If dlgImpEOL.chkComments.IsChecked = True OrElse Not dlgImpEOL.chkComments.IsChecked.HasValue Then
                If dlgImpEOL.chkComments.IsEnabled AndAlso dlgImpEOL.chkComments.IsChecked.HasValue Then
                    ' The comment text is taken from the checkbox's ToolTip, and in edit mode it
                    ' is only written into a null Comments field.
                    If Not blnEdit OrElse IsNull(dtrRow("Comments")) Then dtrRow("Comments") = ToNormalString(dlgImpEOL.chkComments.ToolTip)
                End If
            End If

            'Save photo
            If dlgImpEOL.lstPhotos.SelectedItem IsNot Nothing Then

                Dim item As frmImportEOL.PhotoItem = dlgImpEOL.lstPhotos.SelectedItem

                Try
                    ' The file name comes from the common name with illegal characters removed,
                    ' saved in the Fish picture folder.
                    strPath = GetPictureFolder("Fish", True) & Tools.File.RemoveIllegalChars(dlgImpEOL.txtCommonName.Text & ".jpg")
                    ' GetUniqueFilename keeps an existing file of the same name from being
                    ' overwritten.
                    strPath = Tools.File.GetUniqueFilename(strPath)

                    'Download image
                    Dim webDownload As New WebClient()
                    webDownload.DownloadFile(item.ImageURL, strPath)
                Catch ex As Exception
                    ' Any failure in naming or downloading clears strPath before the existence
                    ' check below.
                    strPath = ""
                End Try

                If Logbook.Photo.Exists(strPath) Then

                    ' The blob stored in the row is a thumbnail limited to 430 by 320, while
                    ' PhotoPath keeps the full downloaded file.
                    imgFish = Tools.Graphic.GenerateThumbnail(strPath, 430, 320)
                    If Not blnEdit OrElse IsNull(dtrRow("Photo")) Then dtrRow("Photo") = Tools.Database.ImageToBlob(imgFish, Nothing)
                    If Not blnEdit OrElse IsNull(dtrRow("PhotoPath")) Then dtrRow("PhotoPath") = strPath
                    If Not blnEdit OrElse IsNull(dtrRow("Legal")) Then dtrRow("Legal") = CombineStrings(item.Copyright, " ", "[" & item.License & "]")

                End If

            End If

            'Update sys table
            dtrRow("Updated") = Date.UtcNow

            If Not blnEdit Then
                'Write new UUID
                dtrRow("UUID") = Guid.NewGuid
                ' Only new rows are added; an edited row is already in the table, and adding it
                ' again would fail.
                LogDB.DBTable.Rows.Add(dtrRow)
            End If

            'Save dataset into db
            LogDB.UpdateData(LogDB.DBTable)

            'Update view
            RefreshData()
            ' After the refresh, the saved ID is selected, whether it came from the edited row or
            ' the new one.
            SelectItem(lngID)

        End If

    End Sub

    ''' <summary>
    ''' The link is opened only when its text is not empty.
    ''' </summary>
    Private Sub lnkFishUrl_Click(sender As Object, e As RoutedEventArgs) Handles lnkFishUrl.Click

        If lnkFishUrl.Text <> "" Then
            Tools.Web.OpenWebsite(lnkFishUrl.Text)
        End If

    End Sub

#End Region

End Class
End Namespace
