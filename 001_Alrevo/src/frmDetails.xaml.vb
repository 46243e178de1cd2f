' Keeps the details window for a logbook's lookup tables (countries, cities, places, buddies,
' equipment, shops, trips and fish) in step with the database, and drives it from the toolbar. Add
' and delete run SQL through the shared LogDB object, then call LoadData and restore the checked
' items from the SelectedIDs captured beforehand. The SelectItem overloads do both steps of that
' restore: one sets the highlighted row and the other sets the checkboxes. Deleting a record also
' logs its UUID in DeletedRecords and, for most types, clears the Logbook columns that pointed at
' it. The image popup's Tag carries the Image control that the add, URL and remove buttons act on.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Alrevo.Calculations
Imports Alrevo.Converter
Imports Alrevo.Controls
Imports Alrevo.Logbook
Imports Alrevo.Printing
Imports Alrevo.Tools

Namespace Alrevo
Partial Public Class frmDetails
    Inherits System.Windows.Window

    ''' <summary>
    ''' WithEvents lets the form handle this dialog's events with Handles clauses; the field also
    ''' tells tbbFilter_Click whether a filter window is already open.
    ''' </summary>
    Private WithEvents FilterDlg As frmFilter


    ''' <summary>
    ''' Inserts a placeholder row into the current type's table, reloads the list, selects the new
    ''' row and puts the cursor in its name field.
    ''' </summary>
    Private Sub AddItem()
        Dim SQLString As String
        Dim ControlToFocus As TextBox = Nothing

        Dim NewText As String = "<Unnamed>"
        ' Holds the values for {0} to {3} of every INSERT below: the ID (set per case), the
        ' placeholder name, a fresh UUID and the current UTC time.
        Dim SQLVars As Object() = {"", NewText, Guid.NewGuid, DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")}
        ' The checked IDs are read before LoadData so the checks can be put back once the list is
        ' rebuilt.
        Dim SelectedIDs As String = Me.SelectedIDs

        Select Case m_DataType
            Case eDataType.Country
                SQLVars(0) = LogDB.GetNextID("Country")
                SQLString = String.Format("INSERT INTO Country (ID, Country, UUID, Updated) VALUES ({0}, '{1}', '{2}', '{3}')", SQLVars)
                LogDB.SQLQuery(SQLString)
                ControlToFocus = txtCtryName
            Case eDataType.City
                SQLVars(0) = LogDB.GetNextID("City")
                SQLString = String.Format("INSERT INTO City (ID, City, UUID, Updated) VALUES ({0}, '{1}', '{2}', '{3}')", SQLVars)
                LogDB.SQLQuery(SQLString)
                ControlToFocus = txtCityName
            Case eDataType.Place
                SQLVars(0) = LogDB.GetNextID("Place")
                SQLString = String.Format("INSERT INTO Place (ID, Place, UUID, Updated) VALUES ({0}, '{1}', '{2}', '{3}')", SQLVars)
                LogDB.SQLQuery(SQLString)
                ControlToFocus = txtPlaceName
            Case eDataType.Buddy
                SQLVars(0) = LogDB.GetNextID("Buddy")
                SQLString = String.Format("INSERT INTO Buddy (ID, Firstname, UUID, Updated) VALUES ({0}, '{1}', '{2}', '{3}')", SQLVars)
                LogDB.SQLQuery(SQLString)
                ControlToFocus = txtBuddyFirstname
            Case eDataType.Equipment
                SQLVars(0) = LogDB.GetNextID("Equipment")
                SQLString = String.Format("INSERT INTO Equipment (ID, [Object], UUID, Updated) VALUES ({0}, '{1}', '{2}', '{3}')", SQLVars)
                LogDB.SQLQuery(SQLString)
                ControlToFocus = txtEquipObject
            Case eDataType.Shop
                SQLVars(0) = LogDB.GetNextID("Shop")
                SQLString = String.Format("INSERT INTO Shop (ID, ShopName, UUID, Updated) VALUES ({0}, '{1}', '{2}', '{3}')", SQLVars)
                LogDB.SQLQuery(SQLString)
                ' Shop also sets txtBuddyFirstname as the field to focus.
                ControlToFocus = txtBuddyFirstname
            Case eDataType.Trip
                SQLVars(0) = LogDB.GetNextID("Trip")
                SQLString = String.Format("INSERT INTO Trip (ID, TripName, UUID, Updated) VALUES ({0}, '{1}', '{2}', '{3}')", SQLVars)
                LogDB.SQLQuery(SQLString)
                ControlToFocus = txtTripName
            Case eDataType.Fish
                SQLVars(0) = LogDB.GetNextID("Fish")
                SQLString = String.Format("INSERT INTO Fish (ID, CommonName, UUID, Updated) VALUES ({0}, '{1}', '{2}', '{3}')", SQLVars)
                LogDB.SQLQuery(SQLString)
                ControlToFocus = txtFishCommonName
        End Select

        ' The list is rebuilt from the database after the insert, so it now contains the new row.
        LoadData()
        ' Splitting a comma list such as "3,7" gives {"3","7"}, and SelectItem(String()) checks
        ' those rows again.
        If ShowCheckboxes AndAlso SelectedIDs <> "" Then
            SelectItem(SelectedIDs.Split(","))
        End If
        ' This selects the newly inserted row. The new row is found by its ID, not by its
        ' placeholder name.
        If SQLVars(0).ToString <> "" AndAlso SelectItem(CInt(SQLVars(0))) Then
            ' With checkboxes shown, the new row is checked as well as highlighted.
            If ShowCheckboxes Then CType(lstData.SelectedItem, CheckedListViewItem).IsChecked = True
            If Not IsNothing(ControlToFocus) Then
                ' Each tab control is reset to its first page before the focus moves.
                tabCity.SelectedIndex = 0
                tabPlace.SelectedIndex = 0
                tabBuddy.SelectedIndex = 0
                tabEquipment.SelectedIndex = 0
                tabTrip.SelectedIndex = 0
                tabFish.SelectedIndex = 0

                ControlToFocus.Focus()
                ' Selecting all of the placeholder text means the first keystroke replaces it.
                ControlToFocus.SelectAll()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes every highlighted row after confirmation. A quick backup is taken first, each
    ''' removal is logged, and Logbook references are cleared for every type except Equipment.
    ''' </summary>
    Private Sub DeleteItem()
        Dim DelCmd As String = "DELETE FROM {0} WHERE ID={1}"
        Dim dlg As New frmDetailsDelete
        Dim DelFrom As Boolean
        Dim DelDive As Boolean
        Dim SelectedIDs As String = Me.SelectedIDs

        ' Nothing happens without a highlighted row; the checkboxes play no part in choosing what
        ' to delete.
        If lstData.SelectedItems.Count = 0 Then
            MessageBox.Show(lngDLL.LoadText(4561), Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        Else
            Select Case m_DataType
                Case eDataType.Country, eDataType.City, eDataType.Place, eDataType.Buddy
                    ' Country, City, Place and Buddy always clear their Logbook references once
                    ' the user confirms.
                    If MessageBox.Show(lngDLL.LoadText(4562), Title, MessageBoxButton.YesNo, MessageBoxImage.Stop) = MessageBoxResult.Yes Then
                        DelFrom = True
                        DelDive = False
                    Else
                        Exit Sub
                    End If
                Case Else
                    If MessageBox.Show(lngDLL.LoadText(4562), Title, MessageBoxButton.YesNo, MessageBoxImage.Stop) = MessageBoxResult.Yes Then
                        Select Case m_DataType
                            ' Of the remaining types, Shop, Trip and Fish clear their references.
                            ' Equipment only loses its own row.
                            Case eDataType.Shop, eDataType.Trip, eDataType.Fish
                                DelFrom = True
                            Case Else
                                DelFrom = False
                        End Select
                        ' DelDive is False on every confirmed path, so DeleteFromLogbookTable
                        ' always runs with RemoveText False from here.
                        DelDive = False
                    Else
                        Exit Sub
                    End If
            End Select
        End If

        ' The backup is taken before the first statement that changes anything.
        Backup.QuickBackup()

        For Each Item As CheckedListViewItem In lstData.SelectedItems
            If Item.IsChecked Then Item.IsChecked = False
            ' The UUID has to be read before the DELETE on the next lines. Once the row is gone
            ' there is nothing left to record.
            LogDB.LoadData(String.Format("SELECT UUID FROM {0} WHERE ID={1}", TableName, Item.Tag), TableName)
            ' The UUID is recorded only when the ID matches exactly one row. If no row is found,
            ' no log entry is made.
            If LogDB.DBTable.Rows.Count = 1 Then
                LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')", LogDB.GetNextID("DeletedRecords"), LogDB.DBTable.Rows(0)("UUID"), DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
            End If
            LogDB.SQLQuery(String.Format(DelCmd, TableName, Item.Tag))

            If DelFrom Then
                ' Item.Tag holds the row ID and is passed to the Integer parameter.
                DeleteFromLogbookTable(Item.Tag, DelDive)
            End If
        Next

        LoadData()
        If ShowCheckboxes AndAlso SelectedIDs <> "" Then
            SelectItem(SelectedIDs.Split(","))
        End If
    End Sub

    ''' <summary>
    ''' Removes Logbook references to the given ID for the current data type. RemoveText also blanks
    ''' the stored text where a text column exists; Shop and Trip clear only the ID column.
    ''' </summary>
    Private Sub DeleteFromLogbookTable(ID As Integer, RemoveText As Boolean)
        Dim SQLString As String

        SQLString = ""
        Select Case m_DataType
            Case eDataType.Country
                If RemoveText Then
                    SQLString = String.Format("UPDATE Logbook SET Country='', CountryID=Null, Updated='{0}' WHERE CountryID={1}", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"), ID)
                Else
                    SQLString = String.Format("UPDATE Logbook SET CountryID=Null, Updated='{0}' WHERE CountryID={1}", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"), ID)
                End If
                LogDB.SQLQuery(SQLString)

            Case eDataType.City
                If RemoveText Then
                    SQLString = String.Format("UPDATE Logbook SET City='', CityID=Null, Updated='{0}' WHERE CityID={1}", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"), ID)
                Else
                    SQLString = String.Format("UPDATE Logbook SET CityID=Null, Updated='{0}' WHERE CityID={1}", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"), ID)
                End If
                LogDB.SQLQuery(SQLString)

            Case eDataType.Place
                If RemoveText Then
                    SQLString = String.Format("UPDATE Logbook SET Place='', PlaceID=Null, Updated='{0}' WHERE PlaceID={1}", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"), ID)
                Else
                    SQLString = String.Format("UPDATE Logbook SET PlaceID=Null, Updated='{0}' WHERE PlaceID={1}", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"), ID)
                End If
                LogDB.SQLQuery(SQLString)

            Case eDataType.Buddy
                Dim BuddyIDs As String()
                Dim Group As BuddyGroup

                ' LIKE '%3%' also matches lists such as "13,23". The exact check in the loop below
                ' skips those rows.
                SQLString = String.Format("SELECT ID, Buddy, BuddyIDs, Updated FROM Logbook WHERE BuddyIDs LIKE '%{0}%'", ID)
                LogDB.LoadData(SQLString, "Logbook")
                If LogDB.DBTable.Rows.Count > 0 Then
                    For Each DBRow As DataRow In LogDB.DBTable.Rows
                        BuddyIDs = Format.ToNormalString(DBRow("BuddyIDs")).Split(",")
                        ' DelIndex is the position of the ID in the comma list, and the same
                        ' position is removed from the BuddyGroup built from the row.
                        For DelIndex As Integer = 0 To BuddyIDs.Length - 1
                            If CInt(BuddyIDs(DelIndex)) = ID Then
                                Group = New Logbook.BuddyGroup(Format.ToNormalString(DBRow("Buddy")), Format.ToNormalString(DBRow("BuddyIDs")))
                                Group.Buddies.RemoveAt(DelIndex)
                                ' When the deleted buddy was the only one and the text is kept,
                                ' only BuddyIDs is emptied and the Buddy name stays as written. In
                                ' every other case both columns are rewritten from the reduced
                                ' group.
                                If (Not RemoveText AndAlso BuddyIDs.Length = 1) Then
                                    SQLString = String.Format("UPDATE Logbook SET BuddyIDs='', Updated='{0}' WHERE ID=", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")) & DBRow("ID").ToString
                                Else
                                    SQLString = String.Format("UPDATE Logbook SET Buddy='{0}', BuddyIDs='{1}', Updated='{2}' WHERE ID=", SQL.ToSQLString(Group.ToString), Group.ToIDString, DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")) & DBRow("ID").ToString
                                End If
                                LogDB.SQLQuery(SQLString)
                                ' Only the first matching position in each row is handled.
                                Exit For
                            End If
                        Next
                    Next
                End If

            Case eDataType.Shop
                SQLString = String.Format("UPDATE Logbook SET ShopID=Null, Updated='{0}' WHERE ShopID={1}", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"), ID)
                LogDB.SQLQuery(SQLString)

            Case eDataType.Trip
                SQLString = String.Format("UPDATE Logbook SET TripID=Null, Updated='{0}' WHERE TripID={1}", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"), ID)
                LogDB.SQLQuery(SQLString)

            Case eDataType.Fish
                ' Fish are linked to dives through FishRel rows, so those rows are removed rather
                ' than a Logbook column cleared.
                SQLString = "SELECT * FROM FishRel WHERE FishID=" & ID
                LogDB.LoadData(SQLString, "FishRel")
                If LogDB.DBTable.Rows.Count > 0 Then
                    For Each DBRow As DataRow In LogDB.DBTable.Rows
                        ' Each FishRel UUID is logged in DeletedRecords before its row is marked
                        ' deleted.
                        LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')", LogDB.GetNextID("DeletedRecords"), DBRow("UUID"), DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
                        DBRow.Delete()
                    Next
                    ' The row deletions marked above are written back to the database in one
                    ' UpdateData call.
                    LogDB.UpdateData(LogDB.DBTable)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Shares the list width evenly among the columns. With checkboxes shown, column 0 keeps its
    ''' width and the rest share what remains: a width of 400 with a 40-wide checkbox column and 4
    ''' columns gives (400-40)/3 = 120 each.
    ''' </summary>
    Private Sub UpdateColumnWidth()
        Dim gvw As GridView = lstData.View
        Dim i As Integer

        ' Before layout, ActualWidth is 0, and the widths are left alone.
        If lstData.ActualWidth > 0 Then
            If m_ShowCheckboxes Then
                For i = 1 To gvw.Columns.Count - 1
                    gvw.Columns(i).Width = (lstData.ActualWidth - gvw.Columns(0).ActualWidth) / (gvw.Columns.Count - 1)
                Next
            Else
                For i = 0 To gvw.Columns.Count - 1
                    gvw.Columns(i).Width = lstData.ActualWidth / (gvw.Columns.Count)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the display text of a row for the current type. Equipment and Shop append their
    ''' second field in brackets only when it is non-empty, so "Mask" with manufacturer "Acme" gives
    ''' "Mask (Acme)" and with none gives "Mask".
    ''' </summary>
    Private Function GetListViewText(DBRow As DataRow) As String
        Select Case m_DataType
            Case eDataType.Country
                Return Format.ToNormalString(DBRow("Country"))
            Case eDataType.City
                Return Format.ToNormalString(DBRow("City"))
            Case eDataType.Place
                Return Format.ToNormalString(DBRow("Place"))
            Case eDataType.Buddy
                Return Buddy.BuddyToString(Format.ToNormalString(DBRow("Firstname")), Format.ToNormalString(DBRow("Lastname")))
            Case eDataType.Equipment
                Dim Manufacturer As String = Format.ToNormalString(DBRow("Manufacturer"))
                If Manufacturer <> "" Then
                    Manufacturer = " (" & Manufacturer & ")"
                End If
                Return Format.ToNormalString(DBRow("Object")) & Manufacturer
            Case eDataType.Shop
                Dim ShopType As String = Format.ToNormalString(DBRow("ShopType"))
                If ShopType <> "" Then
                    ShopType = " (" & ShopType & ")"
                End If
                Return Format.ToNormalString(DBRow("ShopName")) & ShopType
            Case eDataType.Trip
                Return Format.ToNormalString(DBRow("TripName"))
            Case eDataType.Fish
                Return Format.ToNormalString(DBRow("CommonName"))
        End Select
        ' Reached only when the data type matches none of the cases.
        Return ""
    End Function

    ''' <summary>
    ''' Highlights the first item whose text matches exactly and scrolls it into view. Returns
    ''' False, with nothing highlighted, when no item matches.
    ''' </summary>
    Public Overloads Function SelectItem(ItemText As String) As Boolean
        Dim ItemSelected As Boolean = False

        lstData.SelectedItems.Clear()
        For Each Item As CheckedListViewItem In lstData.Items
            If Item.Text = ItemText Then
                Item.IsSelected = True
                lstData.ScrollIntoView(Item)
                ItemSelected = True
                Exit For
            End If
        Next

        Return ItemSelected
    End Function

    ''' <summary>
    ''' Same as the text overload but matches on the row ID held in Tag. An ID of -1 leaves the
    ''' current selection untouched and returns the default False.
    ''' </summary>
    Public Overloads Function SelectItem(ItemID As Integer) As Boolean
        Dim ItemSelected As Boolean = False

        If ItemID <> -1 Then
            lstData.SelectedItems.Clear()
            For Each Item As CheckedListViewItem In lstData.Items
                If Item.Tag = ItemID Then
                    Item.IsSelected = True
                    lstData.ScrollIntoView(Item)
                    ItemSelected = True
                    Exit For
                End If
            Next

            Return ItemSelected
        End If

    End Function

    ''' <summary>
    ''' Sets checkboxes rather than the selection. Every item is unchecked first, then checked if
    ''' its Tag equals any numeric entry. Empty or non-numeric entries, such as the one produced by
    ''' splitting an empty string, never match.
    ''' </summary>
    Public Overloads Function SelectItem(ItemIDs As String()) As Boolean
        Dim ItemSelected As Boolean = False

        For Each Item As CheckedListViewItem In lstData.Items
            Item.IsChecked = False
            For index As Integer = 0 To ItemIDs.Length - 1
                If IsNumeric(ItemIDs(index)) AndAlso Item.Tag = ItemIDs(index) Then
                    Item.IsChecked = True
                    ItemSelected = True
                End If
            Next
        Next
        Return ItemSelected
    End Function

    Private Sub tbbPrint_Click(sender As Object, e As RoutedEventArgs) Handles tbbPrint.Click
        Dim prtDlg As New frmPrint

        ' Opens the print dialog preset to the table of the current data type.
        Select Case m_DataType
            Case eDataType.Country
                prtDlg.SelectedIndex = eTable.tbCountry
            Case eDataType.City
                prtDlg.SelectedIndex = eTable.tbCity
            Case eDataType.Place
                prtDlg.SelectedIndex = eTable.tbPlace
            Case eDataType.Buddy
                prtDlg.SelectedIndex = eTable.tbBuddy
            Case eDataType.Equipment
                prtDlg.SelectedIndex = eTable.tbEquipment
            Case eDataType.Shop
                prtDlg.SelectedIndex = eTable.tbShop
            Case eDataType.Trip
                prtDlg.SelectedIndex = eTable.tbTrip
            Case eDataType.Fish
                prtDlg.SelectedIndex = eTable.tbFish
        End Select

        prtDlg.ShowDialog()
    End Sub

    Private Sub tbbRefresh_Click(sender As Object, e As RoutedEventArgs) Handles tbbRefresh.Click
        RefreshData()
    End Sub

    Private Sub tbbFilter_Click(sender As Object, e As RoutedEventArgs) Handles tbbFilter.Click
        ' Only one filter window is opened at a time. It starts with the current item count as its
        ' result count and is placed relative to this window.
        If SystemTools.FormIsOpen(FilterDlg) = False Then
            FilterDlg = New frmFilter(TableName)
            FilterDlg.ShowResults = True
            FilterDlg.Results = lstData.Items.Count
            FilterDlg.Owner = Me

            Filter.SetWindowPosition(Me, FilterDlg)
            FilterDlg.Show()
        End If
    End Sub

    Private Sub tbbSort_MenuItemClick(sender As Object, e As RoutedEventArgs) Handles tbbSort.MenuItemClick
        ' The two sort entries act as a pair of radio items. The choice is saved as "0" or "1"
        ' under Sort plus the table name, then the list is reloaded.
        Select Case CType(sender, MenuItem).Tag.ToString
            Case "mnuSort1"
                CType(tbbSort.Items(0), MenuItem).IsChecked = True
                CType(tbbSort.Items(1), MenuItem).IsChecked = False
                Settings.SaveString("Details", "Sort" & TableName, "0")
            Case "mnuSort2"
                CType(tbbSort.Items(0), MenuItem).IsChecked = False
                CType(tbbSort.Items(1), MenuItem).IsChecked = True
                Settings.SaveString("Details", "Sort" & TableName, "1")
        End Select
        LoadData()
    End Sub

    Private Sub tbbSave_Click(sender As Object, e As RoutedEventArgs) Handles tbbSave.Click
        SaveData()
    End Sub

    Private Sub tbbAdd_Click(sender As Object, e As RoutedEventArgs) Handles tbbAdd.Click
        AddItem()
    End Sub

    Private Sub tbbDelete_Click(sender As Object, e As RoutedEventArgs) Handles tbbDelete.Click
        DeleteItem()
    End Sub

    Private Sub tbbTripAddDives_Click(sender As Object, e As RoutedEventArgs) Handles tbbTripAddDives.Click
        Dim TripStart As Date
        Dim TripEnd As Date

        ' Dives are assigned only when both the start and end dates parse. Otherwise the click
        ' does nothing.
        If Date.TryParse(cmbTripDateS.Text, TripStart) AndAlso Date.TryParse(cmbTripDateE.Text, TripEnd) Then
            TripAssignDives(CurrentID, TripStart, TripEnd)
        End If
    End Sub

    Private Sub tbbImport_MenuItemClick(sender As Object, e As RoutedEventArgs) Handles tbbImport.MenuItemClick
        Select Case CType(sender, MenuItem).Tag.ToString
            Case "mnuImpExchange"
                mnuImpExchange_Click(sender, e)
            Case "mnuImpGPS"
                mnuImpGPS_Click(sender, e)
            ' GPX and FlySight imports share one handler.
            Case "mnuImpGPX", "mnuImpFlySight"
                mnuImpGPX_Click(sender, e)
            Case "mnuImpGoogleEarth"
                mnuImpGoogleEarth_Click(sender, e)
            Case "mnuImpvCard"
                mnuImpvCard_Click(sender, e)
            Case "mnuImpEOL"
                mnuImpEOL_Click(sender, e)
        End Select
    End Sub

    Private Sub tbbExport_MenuItemClick(sender As Object, e As RoutedEventArgs) Handles tbbExport.MenuItemClick
        Select Case CType(sender, MenuItem).Tag.ToString
            Case "mnuExpExchange"
                mnuExpExchange_Click(sender, e)
            Case "mnuExpShare"
                mnuExpShare_Click(sender, e)
        End Select
    End Sub

    Private Sub txtSearch_SearchTextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.SearchTextChanged
        ' We need to ignore the Changed event if it has been fired by placing the 
        ' text hint. For this, we compare the textbox text with the hint text.
        If (txtSearch.Text <> txtSearch.TextHint) Then
            ' Both the checked IDs and the highlighted ID are saved before the filtered reload and
            ' restored afterwards.
            Dim SelectedIDs = Me.SelectedIDs
            Dim SelectedID = Me.SelectedID

            LoadData(txtSearch.Text)
            If ShowCheckboxes AndAlso SelectedIDs <> "" Then
                SelectItem(SelectedIDs.Split(","))
            End If
            SelectItem(SelectedID)
        End If
    End Sub

#Region "Image Control"

    Private Sub btnImageAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnImageAdd.Click
        popImage.IsOpen = False

        Dim dlg As New Microsoft.Win32.OpenFileDialog
        ' popImage.Tag supplies the Image control the popup was opened for. The chosen file path
        ' is stored in that control's Tag.
        Dim image As Image = popImage.Tag

        dlg.Filter = Graphic.GetMediaExtensions(True)
        dlg.FileName = ""

        If dlg.ShowDialog = True Then
            Try
                Dim photo As New Logbook.Photo With {.Path = dlg.FileName}
                image.Source = photo.GetImageSource(1000)
                image.Tag = dlg.FileName
                DataChanged = True
                ' Whether the path is stored relative follows the current UseRelativePath setting.
                IsRelativePath = UseRelativePath

                If m_DataType = eDataType.Place Then
                    ' EXIF data is read only for places that have no coordinates yet, so existing
                    ' coordinates are never overwritten.
                    If LocPanel.Lat = "" AndAlso LocPanel.Lon = "" Then
                        Using exif As New Exif(dlg.FileName)
                            Dim latitude As Double = exif.GpsLatitude
                            Dim longitude As Double = exif.GpsLongitude
                            Dim altitude As Double = exif.GpsAltitude
                            ' A latitude or longitude of 0 counts as missing, and then the map is
                            ' not moved.
                            If latitude <> 0 AndAlso longitude <> 0 Then
                                SetCoordinates(latitude, longitude)
                                GMap1.Position = New GMap.NET.PointLatLng(latitude, longitude)
                                GMap1.Zoom = 12
                            End If
                            ' Altitude is filled only into an empty field, rounded and shown in
                            ' the user's unit. For example, 10 m appears as "10 m", or as "33 ft"
                            ' if ToFeet returns about 32.8.
                            If cmbPlaceAltitude.Text = "" AndAlso altitude <> 0 Then
                                If UnitFeet Then
                                    cmbPlaceAltitude.Text = Math.Round(Units.ToFeet(altitude)).ToString & " ft"
                                Else
                                    cmbPlaceAltitude.Text = Math.Round(altitude).ToString & " m"
                                End If
                            End If
                        End Using
                    End If
                End If

            Catch ex As Exception

            End Try


        End If

    End Sub

    Private Sub btnImageAddURL_Click(sender As Object, e As RoutedEventArgs) Handles btnImageAddURL.Click
        popImage.IsOpen = False

        Dim dlg As New frmTaskDialog
        Dim image As Image = popImage.Tag

        dlg.Title = lngDLL.LoadText(18032)
        dlg.picIcon.Source = SystemTools.GetImageFromResource("Logbook/Images/Ribbon/OpenURL32x32.png")

        dlg.Owner = Me
        dlg.lblHeader.Text = lngDLL.LoadText(21021)
        dlg.lblMessage.Text = lngDLL.LoadText(21022)

        ' The URL is accepted only when the dialog is confirmed and Photo.IsOnlinePhoto accepts
        ' the text.
        If dlg.ShowDialog AndAlso Logbook.Photo.IsOnlinePhoto(dlg.txtInput.Text) Then
            Dim photo As New Logbook.Photo With {.Path = dlg.txtInput.Text}
            image.Source = photo.GetImageSource(1000)
            image.Tag = dlg.txtInput.Text
            DataChanged = True
        End If

    End Sub

    Private Sub btnImageRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnImageRemove.Click
        popImage.IsOpen = False

        ' The image's source is cleared and its stored path is emptied, which marks the form as
        ' changed.
        Dim image As Image = popImage.Tag

        image.Source = Nothing
        image.Tag = ""
        DataChanged = True

        ' The flag and buddy photo images also refresh their display through their toggle
        ' routines.
        Select Case image.Name
            Case "picCtryFlag"
                ToggleCountryFlag()
            Case "picBuddyPhoto"
                ToggleBuddyPhoto()
        End Select
    End Sub

#End Region

End Class
End Namespace
