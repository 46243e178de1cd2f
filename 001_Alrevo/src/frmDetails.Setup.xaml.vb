' Provides the list side of a WPF details window that edits one kind of record at a time (country,
' city, place, buddy, equipment, shop, trip or fish), as selected by m_DataType. Translate fills
' every caption from lngDLL text IDs, and AddHandlers sends every editing control's change event
' to SetDataChanged. LoadData builds a SELECT from the data type, the search text, the sort menu
' and WhereString, then fills lstData with checkable items tagged with their row ID. It re-checks
' items whose IDs are in m_StartupIDsList and selects the first row. The item handlers keep
' m_CheckedItems in step with the check boxes and close the window on a double-click.
Imports System.Drawing.Printing
Imports System.Printing
Imports System.Windows
Imports System.Windows.Xps
Imports System.Windows.Markup
Imports System.Windows.Xps.Packaging
Imports System.Windows.Controls
Imports Alrevo.Converter
Imports Alrevo.Converter.UnitConverter
Imports Alrevo.Application

Namespace Alrevo
    Partial Public Class frmDetails
        Inherits System.Windows.Window

        ''' <summary>
        ''' LoadData attaches this handler to each item rather than to the list, so it fires for a
        ''' double-click on any row. It does nothing while m_CloseOnly is set or when nothing is
        ''' selected.
        ''' </summary>
        Private Sub lstData_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
            If m_CloseOnly = False Then
                If lstData.SelectedItem IsNot Nothing Then
                    ' IsThreadModal is true when any modal loop is running on the UI thread, not
                    ' necessarily this window's own. Setting DialogResult on a window that was not
                    ' opened with ShowDialog throws InvalidOperationException, so the catch falls
                    ' back to a plain Close.
                    If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
                        Try
                            ' For a window shown with ShowDialog, setting DialogResult to True
                            ' also closes it and reports True to the caller.
                            Me.DialogResult = True
                        Catch ex As InvalidOperationException
                            Me.Close()
                        End Try
                    Else
                        Me.Close()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Keeps m_CheckedItems matching the check boxes. Entries are compared by reference (Is),
        ''' so an item from an earlier load with the same ID counts as a different entry. LoadData
        ''' removes such entries by ID before it re-checks anything.
        ''' </summary>
        Private Sub lstData_CheckedChanged(sender As Object)
            Dim itm As Controls.CheckedListViewItem = CType(sender, Controls.CheckedListViewItem)
            ' An unchecked item is removed only if it is present, and a checked one is added only
            ' if it is absent, so repeated events never create duplicates.
            If itm.IsChecked = False AndAlso m_CheckedItems.Any(Function(e) e Is itm) Then
                m_CheckedItems.Remove(itm)
                Exit Sub
            End If
            If itm.IsChecked AndAlso Not m_CheckedItems.Any(Function(e) e Is itm) Then
                m_CheckedItems.Add(itm)
                Exit Sub
            End If
        End Sub

        ''' <summary>
        ''' Only country and place records use the link. Its Tag holds the address to open, and an
        ''' empty Tag opens nothing; every other data type ignores the click.
        ''' </summary>
        Private Sub lnkInfo_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles lnkInfo.Click
            Select Case m_DataType
                Case eDataType.Country, eDataType.Place
                    If lnkInfo.Tag.ToString <> "" Then
                        Tools.Web.OpenWebsite(lnkInfo.Tag.ToString)
                    End If
            End Select
        End Sub

        Private Sub ModifyForXP()
            ' ClearValue removes the local BorderThickness so the value comes from the style or
            ' default again, rather than being set to a new local value.
            lstData.ClearValue(System.Windows.Controls.Control.BorderThicknessProperty)
            lstData.Margin = New Thickness(6)
            lstTripBuddies.ClearValue(System.Windows.Controls.Control.BorderThicknessProperty)
            lstTripBuddies.Margin = New Thickness(5)
        End Sub

        ''' <summary>
        ''' Sets the captions of every data-type panel, not only the active one. Only the cancel
        ''' button, the three buddy labels and the depth unit change with the current state.
        ''' </summary>
        Private Sub Translate()
            Dim lng As Language = lngDLL
            txtSearch.TextHint = lng.LoadText(2072)
            ' GetShortcutString combines a caption with its keyboard shortcut for the tooltip. The
            ' same caption text is also used as the search box hint.
            txtSearch.ToolTip = Tools.SystemTools.GetShortcutString(lng.LoadText(2072), Forms.Shortcut.CtrlF)
            tbbPrint.ToolTip = lng.LoadText(2061)
            tbbRefresh.ToolTip = Tools.SystemTools.GetShortcutString(lng.LoadText(5203), Forms.Shortcut.F5)
            tbbFilter.ToolTip = lng.LoadText(21121, True)
            tbbSort.ToolTip = lng.LoadText(4592)
            tbbSave.Text = lng.LoadText(4555)
            tbbSave.ToolTip = Tools.SystemTools.GetShortcutString(lng.LoadText(4555), Forms.Shortcut.CtrlS)
            tbbAdd.Text = lng.LoadText(4554)
            tbbAdd.ToolTip = Tools.SystemTools.GetShortcutString(lng.LoadText(4554), Forms.Shortcut.CtrlN)
            tbbDelete.ToolTip = Tools.SystemTools.GetShortcutString(lng.LoadText(4556), Forms.Shortcut.Del)
            tbbTripAddDives.ToolTip = lng.LoadText(4611)
            tbbImport.Text = lng.LoadText(2012)
            tbbExport.ToolTip = lng.LoadText(2018)
            tbbExport.GetMenuItem("mnuExpShare").Header = lng.LoadText(18312)
            btnOK.Content = lng.LoadText(4559)
            ' The same m_CloseOnly flag that makes double-click do nothing also selects the cancel
            ' button's caption.
            If m_CloseOnly Then
                btnCancel.Content = lng.LoadText(4560)
            Else
                btnCancel.Content = lng.LoadText(20047)
            End If
            '--- Country
            tpCountry1.Header = lng.LoadText(4517)
            tpCountry2.Header = lng.LoadText(4505, True)
            lblCtryName.Text = lng.LoadText(4501)
            lblCtryCurrency.Text = lng.LoadText(4502)
            lblCtryCurFactor.Text = lng.LoadText(4503)
            lblCtryGmt.Text = lng.LoadText(4504)
            lblCtryFlag.Text = lng.LoadText(4506) & vbNewLine & "(" & lng.LoadText(2142) & ")"
            btnCtryURL.ToolTip = lng.LoadText(21021)
            '--- City
            tpCity1.Header = lng.LoadText(4517)
            tpCity2.Header = lng.LoadText(4518)
            lblCityName.Text = lng.LoadText(4508)
            lblCityType.Text = lng.LoadText(4509)
            lblCityComments.Text = lng.LoadText(4510)
            lblCityMap.Text = lng.LoadText(7096)
            btnCityURL.ToolTip = lng.LoadText(21021)
            ' WPF throws when ItemsSource is set while the Items collection still holds items, so
            ' the list is emptied first.
            cmbCityType.Items.Clear()
            cmbCityType.ItemsSource = Logbook.Collections.GetCityTypeList
            '--- Place
            tpPlace1.Header = lng.LoadText(4526)
            tpPlace2.Header = lng.LoadText(4527)
            tpPlace3.Header = lng.LoadText(4544)
            tpPlace4.Header = lng.LoadText(18002)
            tpPlace5.Header = lng.LoadText(21112)
            lblPlaceName.Text = lng.LoadText(4519)
            lblPlaceLat.Text = lng.LoadText(4521)
            lblPlaceLon.Text = lng.LoadText(4520)
            LocPanel.mnuClear.Content = lng.LoadText(4556)
            LocPanel.mnuSplit.Content = lng.LoadText(4593)
            LocPanel.btnStop.ToolTip = lng.LoadText(20055)
            LocPanel.mnuMap.ToolTip = lng.LoadText(4518)
            ' These map and service names are fixed strings and are not translated.
            LocPanel.mnuGoogle.ToolTip = "Google Maps"
            LocPanel.mnuGoogleEarth.ToolTip = "Google Earth"
            LocPanel.mnuBing.ToolTip = "Bing Maps"
            LocPanel.mnuQRCode.ToolTip = "QR-Code"
            lblPlaceDepth.Text = lng.LoadText(4522)
            lblPlaceRating.Text = lng.LoadText(4579)
            ' The depth unit label follows the global UnitFeet setting, so it must match the unit
            ' used when depths are shown or entered.
            If UnitFeet Then
                lblPlaceDepthUnit.Text = "ft"
            Else
                lblPlaceDepthUnit.Text = "m"
            End If
            lblPlaceWaterType.Text = lng.LoadText(18029)
            lblPlaceWaterName.Text = lng.LoadText(4577)
            lblPlaceAltitude.Text = lng.LoadText(18026)
            lblPlaceDifficulty.Text = lng.LoadText(4578)
            lblPlaceMap.Text = lng.LoadText(7096)
            btnPlaceURL.ToolTip = lng.LoadText(21021)
            cmnuMapSet.Header = lng.LoadText(5302)
            '--- Buddy
            tpBuddy1.Header = lng.LoadText(4526)
            tpBuddy2.Header = lng.LoadText(4527)
            tpBuddy3.Header = lng.LoadText(4541, True)
            ' The first-name, last-name and birth-date labels are captioned as buddy fields only
            ' for Buddy. For every other data type the same three labels get different text IDs.
            If m_DataType = eDataType.Buddy Then
                lblBuddyFirstname.Text = lng.LoadText(4529)
                lblBuddyLastname.Text = lng.LoadText(4530)
                lblBuddyBirthdate.Text = lng.LoadText(4540)
            Else
                lblBuddyFirstname.Text = lng.LoadText(4508)
                lblBuddyLastname.Text = lng.LoadText(4509)
                lblBuddyBirthdate.Text = lng.LoadText(4579)
            End If
            lblBuddyStreet.Text = lng.LoadText(4531)
            lblBuddyZip.Text = lng.LoadText(4532)
            lblBuddyCity.Text = lng.LoadText(4533)
            lblBuddyState.Text = lng.LoadText(4534)
            lblBuddyCountry.Text = lng.LoadText(4535)
            lblBuddyPhone.Text = lng.LoadText(4536)
            lblBuddyMobile.Text = lng.LoadText(4537)
            lblBuddyFax.Text = lng.LoadText(4538)
            lblBuddyEmail.Text = lng.LoadText(4539)
            lblBuddyPhoto.Text = lng.LoadText(4528) & vbNewLine & "(" & lng.LoadText(2142) & ")"
            btnBuddyURL.ToolTip = lng.LoadText(21021)
            '--- Equipment
            tpEquipment1.Header = lng.LoadText(4526)
            tpEquipment2.Header = lng.LoadText(4527)
            tpEquipment3.Header = lng.LoadText(4544)
            tpEquipment4.Header = lng.LoadText(4545)
            lblEquipObject.Text = lng.LoadText(4546)
            lblEquipManufacturer.Text = lng.LoadText(4547)
            lblEquipDateP.Text = lng.LoadText(4548)
            lblEquipDateR.Text = lng.LoadText(4549)
            lblEquipDateRN.Text = lng.LoadText(4571)
            lblEquipDateRNO.Text = lng.LoadText(4580)
            chkEquipRevision.Content = lng.LoadText(4572)
            chkEquipInactive.Content = lng.LoadText(4581)
            lbEquiplSerial.Text = lng.LoadText(4550)
            lblEquipWarranty.Text = lng.LoadText(4551)
            lblEquipShop.Text = lng.LoadText(4552)
            lblEquipPrice.Text = lng.LoadText(4553)
            lblEquipWeight.Text = lng.LoadText(1408)
            lblEquipPhoto.Text = lng.LoadText(7096)
            btnEquipURL.ToolTip = lng.LoadText(21021)
            '---Trip
            tpTrip1.Header = lng.LoadText(4517)
            tpTrip2.Header = lng.LoadText(2038)
            tpTrip3.Header = lng.LoadText(4544)
            tpTrip4.Header = lng.LoadText(4545)
            lblTripName.Text = lng.LoadText(4519)
            lblTripCountry.Text = lng.LoadText(18012)
            lblTripShop.Text = lng.LoadText(4582)
            lblTripDate.Text = lng.LoadText(4583)
            lblTripRating.Text = lng.LoadText(4579)
            lblTripPhoto.Text = lng.LoadText(7096)
            btnTripURL.ToolTip = lng.LoadText(21021)
            lblTripBuddies.Text = lng.LoadText(2142)
            cmnuOpen.Header = lng.LoadText(18212)
            cmnuAdd.Header = lng.LoadText(2142)
            cmnuDelete.Header = lng.LoadText(4556)
            btnAddBuddy.ToolTip = lng.LoadText(2142)
            btnRemoveBuddy.ToolTip = lng.LoadText(4556)
            '--- Fish
            tpFish1.Header = lng.LoadText(4517)
            tpFish2.Header = lng.LoadText(4597)
            tpFish3.Header = lng.LoadText(4544)
            lblFishCommonName.Text = lng.LoadText(4595) & ":"
            lblFishCommonCat.Text = lng.LoadText(4596) & ":"
            lblFishPhoto.Text = lng.LoadText(4545) & ":"
            lblFishPhoto2.Text = lng.LoadText(7096)
            btnFishURL.ToolTip = lng.LoadText(21021)
            lblFishScientificName.Text = lng.LoadText(4598) & ":"
            lblFishKingdom.Text = lng.LoadText(4601) & ":"
            lblFishPhylum.Text = lng.LoadText(4602) & ":"
            lblFishClass.Text = lng.LoadText(4603) & ":"
            lblFishOrder.Text = lng.LoadText(4604) & ":"
            lblFishFamily.Text = lng.LoadText(4605) & ":"
            lblFishGenus.Text = lng.LoadText(4606) & ":"
            btnQRSkype.ToolTip = "Skype"
            btnQRWebsite.ToolTip = "Website"
            btnQREmail.ToolTip = lng.LoadText(13011, True)
            btnQRMap.ToolTip = "Google Maps"
            btnQRCopy.ToolTip = lng.LoadText(18096)
            btnQRSave.ToolTip = lng.LoadText(4555)
            btnQRPrint.ToolTip = lng.LoadText(2061)
            '--- Images
            btnImageAdd.ToolTip = lng.LoadText(7096)
            btnImageAddURL.ToolTip = lng.LoadText(21021)
            btnImageRemove.ToolTip = lng.LoadText(18033)
            btnImageView.ToolTip = lng.LoadText(21014)
            '--- Dives
            tpDives.Header = lng.LoadText(2114)
            ' The dives list's View is cast to GridView, and columns 0 to 3 are captioned by
            ' index. The grid therefore needs at least four columns, and the headers follow the
            ' column order.
            CType(lstDives.View, System.Windows.Controls.GridView).Columns(0).Header = lng.LoadText(18503)
            CType(lstDives.View, System.Windows.Controls.GridView).Columns(1).Header = lng.LoadText(18008, True)
            CType(lstDives.View, System.Windows.Controls.GridView).Columns(2).Header = lng.LoadText(18010, True)
            CType(lstDives.View, System.Windows.Controls.GridView).Columns(3).Header = lng.LoadText(18011, True)
            ' Releases only the local reference; lngDLL itself is unaffected.
            lng = Nothing
        End Sub

        ''' <summary>
        ''' Routes the change event of every editing control, for all data types, to the single
        ''' SetDataChanged handler. A new input field gets no change tracking until it is added
        ''' here. AddHandler does not skip duplicates, so calling this twice would run
        ''' SetDataChanged twice for each edit.
        ''' </summary>
        Private Sub AddHandlers()
            '--- Country
            AddHandler txtCtryName.TextChanged, AddressOf SetDataChanged
            AddHandler txtCtryCurrency.TextChanged, AddressOf SetDataChanged
            AddHandler txtCtryCurFactor.TextChanged, AddressOf SetDataChanged
            AddHandler cmbCtryGmt.TextChanged, AddressOf SetDataChanged
            AddHandler txtCtryComments.TextChanged, AddressOf SetDataChanged
            '--- City
            AddHandler txtCityName.TextChanged, AddressOf SetDataChanged
            AddHandler cmbCityType.SelectionChanged, AddressOf SetDataChanged
            AddHandler txtCityComments.TextChanged, AddressOf SetDataChanged
            '--- Place
            AddHandler txtPlaceName.TextChanged, AddressOf SetDataChanged
            ' LocPanel reports changes to the coordinates through its own TextHasChanged event
            ' instead of a TextChanged on a text box.
            AddHandler LocPanel.TextHasChanged, AddressOf SetDataChanged
            AddHandler txtPlaceDepth.TextChanged, AddressOf SetDataChanged
            AddHandler ratPlace.RatingChanged, AddressOf SetDataChanged
            AddHandler txtPlaceComments.TextChanged, AddressOf SetDataChanged
            AddHandler cmbPlaceWaterName.TextChanged, AddressOf SetDataChanged
            AddHandler cmbPlaceWaterType.SelectionChanged, AddressOf SetDataChanged
            AddHandler cmbPlaceAltitude.TextChanged, AddressOf SetDataChanged
            AddHandler cmbPlaceDifficulty.TextChanged, AddressOf SetDataChanged
            '--- Buddy
            AddHandler txtBuddyFirstname.TextChanged, AddressOf SetDataChanged
            AddHandler txtBuddyLastname.TextChanged, AddressOf SetDataChanged
            AddHandler txtBuddyStreet.TextChanged, AddressOf SetDataChanged
            AddHandler txtBuddyZip.TextChanged, AddressOf SetDataChanged
            AddHandler txtBuddyCity.TextChanged, AddressOf SetDataChanged
            AddHandler cmbBuddyState.TextChanged, AddressOf SetDataChanged
            AddHandler cmbBuddyCountry.TextChanged, AddressOf SetDataChanged
            AddHandler txtBuddyPhone.TextChanged, AddressOf SetDataChanged
            AddHandler txtBuddyMobile.TextChanged, AddressOf SetDataChanged
            AddHandler txtBuddyFax.TextChanged, AddressOf SetDataChanged
            AddHandler txtBuddyEmail.TextChanged, AddressOf SetDataChanged
            AddHandler cmbBuddyBirthdate.SelectedDateChanged, AddressOf SetDataChanged
            AddHandler txtBuddyComments.TextChanged, AddressOf SetDataChanged
            '--- Shop
            AddHandler cmbShopType.TextChanged, AddressOf SetDataChanged
            AddHandler ratShop.RatingChanged, AddressOf SetDataChanged
            '-- Equipment
            AddHandler txtEquipObject.TextChanged, AddressOf SetDataChanged
            AddHandler cmbEquipManufacturer.TextChanged, AddressOf SetDataChanged
            AddHandler cmbEquipDateP.SelectedDateChanged, AddressOf SetDataChanged
            AddHandler cmbEquipDateR.SelectedDateChanged, AddressOf SetDataChanged
            AddHandler cmbEquipDateRN.SelectedDateChanged, AddressOf SetDataChanged
            AddHandler cmbEquipDateRNO.SelectedDateChanged, AddressOf SetDataChanged
            ' A CheckBox raises separate Checked and Unchecked events, so both are wired to catch
            ' a change in either direction.
            AddHandler chkEquipInactive.Checked, AddressOf SetDataChanged
            AddHandler chkEquipInactive.Unchecked, AddressOf SetDataChanged
            AddHandler txtEquipSerial.TextChanged, AddressOf SetDataChanged
            AddHandler txtEquipWarranty.TextChanged, AddressOf SetDataChanged
            AddHandler cmbEquipShop.TextChanged, AddressOf SetDataChanged
            AddHandler txtEquipPrice.TextChanged, AddressOf SetDataChanged
            AddHandler txtEquipWeight.TextChanged, AddressOf SetDataChanged
            AddHandler txtEquipComments.TextChanged, AddressOf SetDataChanged
            '--- Trip
            AddHandler txtTripName.TextChanged, AddressOf SetDataChanged
            AddHandler cmbTripCountry.SelectionChanged, AddressOf SetDataChanged
            AddHandler cmbTripShop.SelectionChanged, AddressOf SetDataChanged
            AddHandler cmbTripDateS.SelectedDateChanged, AddressOf SetDataChanged
            AddHandler cmbTripDateE.SelectedDateChanged, AddressOf SetDataChanged
            AddHandler ratTrip.RatingChanged, AddressOf SetDataChanged
            AddHandler txtTripComments.TextChanged, AddressOf SetDataChanged
            '--- Fish
            AddHandler txtFishCommonName.TextChanged, AddressOf SetDataChanged
            AddHandler cmbFishCommonCat.TextChanged, AddressOf SetDataChanged
            AddHandler txtFishComments.TextChanged, AddressOf SetDataChanged
            AddHandler txtFishScientificName.TextChanged, AddressOf SetDataChanged
            AddHandler cmbFishKingdom.TextChanged, AddressOf SetDataChanged
            AddHandler cmbFishPhylum.TextChanged, AddressOf SetDataChanged
            AddHandler cmbFishClass.TextChanged, AddressOf SetDataChanged
            AddHandler cmbFishOrder.TextChanged, AddressOf SetDataChanged
            AddHandler cmbFishFamily.TextChanged, AddressOf SetDataChanged
            AddHandler cmbFishGenus.TextChanged, AddressOf SetDataChanged
        End Sub

        ''' <summary>
        ''' Reloads the list without a search filter; the empty string takes the non-search branch
        ''' for each data type.
        ''' </summary>
        Private Sub LoadData()
            LoadData("")
        End Sub


        ''' <summary>
        ''' SearchString must not be Nothing, because each branch reads its Length. The query is
        ''' chosen per data type; with search text each branch adds a LIKE '%text%' test on its
        ''' search columns. CombineWhere joins that test with WhereString, and the second item of
        ''' the sort menu picks an alternative ORDER BY.
        ''' </summary>
        Private Sub LoadData(SearchString As String)
            Dim strSQL As String = ""
            ' PromptToSave runs before the list and the startup dictionary are cleared, while the
            ' current record's item is still in lstData.
            PromptToSave()
            lstData.Items.Clear()
            ' The dictionary is rebuilt on every load, so it only ever holds items from the
            ' current result.
            m_StartupIDsDict.Clear()
            Select Case m_DataType
                Case eDataType.Country
                    If SearchString.Length > 0 Then
                        ' The search text goes through SQL.ToSQLString before String.Format puts
                        ' it in place of {0}. For example, searching "ma" gives Country LIKE
                        ' '%ma%', combined with WhereString and ordered by Country.
                        strSQL = String.Format("SELECT ID, Country FROM Country WHERE " & SQL.CombineWhere("Country LIKE '%{0}%'", WhereString) & " ORDER BY Country", SQL.ToSQLString(SearchString))
                    Else
                        ' The one-argument CombineWhere result is placed straight after the table
                        ' name with no WHERE added here, so that result has to supply its own
                        ' WHERE clause.
                        strSQL = "SELECT ID, Country FROM Country" & SQL.CombineWhere(WhereString) & " ORDER BY Country"
                    End If
                Case eDataType.City
                    Dim strSortBy As String
                    ' Item 1 of the sort dropdown is the alternative ordering. When checked,
                    ' cities are grouped by Type and then sorted by name; otherwise they are
                    ' sorted by name only.
                    If CType(tbbSort.Items(1), MenuItem).IsChecked Then
                        strSortBy = " ORDER BY Type, City"
                    Else
                        strSortBy = " ORDER BY City"
                    End If
                    If SearchString.Length > 0 Then
                        strSQL = String.Format("SELECT ID, City FROM City WHERE " & SQL.CombineWhere("City LIKE '%{0}%'", WhereString) & strSortBy, SQL.ToSQLString(SearchString))
                    Else
                        strSQL = "SELECT ID, City FROM City" & SQL.CombineWhere(WhereString) & strSortBy
                    End If
                Case eDataType.Place
                    If SearchString.Length > 0 Then
                        strSQL = String.Format("SELECT ID, Place FROM Place WHERE " & SQL.CombineWhere("Place LIKE '%{0}%'", WhereString) & " ORDER BY Place", SQL.ToSQLString(SearchString))
                    Else
                        strSQL = "SELECT ID, Place FROM Place" & SQL.CombineWhere(WhereString) & " ORDER BY Place"
                    End If
                Case eDataType.Buddy
                    Dim strSortBy As String
                    ' When checked, buddies are sorted by last name; otherwise by first name.
                    If CType(tbbSort.Items(1), MenuItem).IsChecked Then
                        strSortBy = " ORDER BY Lastname"
                    Else
                        strSortBy = " ORDER BY Firstname"
                    End If
                    If SearchString.Length > 0 Then
                        ' String.Format replaces every {0}, so one search text is matched against
                        ' all five columns, and a row matches if any one of them contains it.
                        strSQL = String.Format("SELECT ID, Firstname, Lastname FROM Buddy WHERE " & SQL.CombineWhere("Firstname LIKE '%{0}%' OR Lastname LIKE '%{0}%' OR Street LIKE '%{0}%' OR City LIKE '%{0}%' OR Country LIKE '%{0}%'", WhereString) & strSortBy, SQL.ToSQLString(SearchString))
                    Else
                        strSQL = "SELECT ID, Firstname, Lastname FROM Buddy" & SQL.CombineWhere(WhereString) & strSortBy
                    End If
                Case eDataType.Equipment
                    Dim strSortBy As String
                    If CType(tbbSort.Items(1), MenuItem).IsChecked Then
                        ' When checked, equipment is sorted on the Inactive column descending,
                        ' then by Object, so the Inactive value groups the list.
                        strSortBy = " ORDER BY Inactive DESC, Object"
                    Else
                        strSortBy = " ORDER BY Object"
                    End If
                    If SearchString.Length > 0 Then
                        strSQL = String.Format("SELECT ID, Object, Manufacturer FROM Equipment WHERE " & SQL.CombineWhere("Object LIKE '%{0}%' OR Manufacturer LIKE '%{0}%'", WhereString) & strSortBy, SQL.ToSQLString(SearchString))
                    Else
                        strSQL = "SELECT ID, Object, Manufacturer FROM Equipment" & SQL.CombineWhere(WhereString) & strSortBy
                    End If
                Case eDataType.Shop
                    Dim strSortBy As String
                    If CType(tbbSort.Items(1), MenuItem).IsChecked Then
                        strSortBy = " ORDER BY ShopType, ShopName"
                    Else
                        strSortBy = " ORDER BY ShopName"
                    End If
                    If SearchString.Length > 0 Then
                        strSQL = String.Format("SELECT ID, ShopName, ShopType FROM Shop WHERE " & SQL.CombineWhere("ShopName LIKE '%{0}%' OR ShopType LIKE '%{0}%' OR Street LIKE '%{0}%' OR City LIKE '%{0}%' OR Country LIKE '%{0}%'", WhereString) & strSortBy, SQL.ToSQLString(SearchString))
                    Else
                        strSQL = "SELECT ID, ShopName, ShopType FROM Shop" & SQL.CombineWhere(WhereString) & strSortBy
                    End If
                Case eDataType.Trip
                    Dim strSortBy As String
                    If CType(tbbSort.Items(1), MenuItem).IsChecked Then
                        ' When checked, trips are listed with the latest StartDate first;
                        ' otherwise alphabetically by name.
                        strSortBy = " ORDER BY StartDate DESC"
                    Else
                        strSortBy = " ORDER BY TripName"
                    End If
                    If SearchString.Length > 0 Then
                        strSQL = String.Format("SELECT ID, TripName FROM Trip WHERE " & SQL.CombineWhere("TripName LIKE '%{0}%'", WhereString) & strSortBy, SQL.ToSQLString(SearchString))
                    Else
                        strSQL = "SELECT ID, TripName FROM Trip" & SQL.CombineWhere(WhereString) & strSortBy
                    End If
                Case eDataType.Fish
                    Dim strSortBy As String
                    If CType(tbbSort.Items(1), MenuItem).IsChecked Then
                        strSortBy = " ORDER BY CommonCat, CommonName"
                    Else
                        strSortBy = " ORDER BY CommonName"
                    End If
                    If SearchString.Length > 0 Then
                        ' The search covers the common name and category, the scientific name and
                        ' every taxonomy column, including the one named Ord.
                        strSQL = String.Format("SELECT ID, CommonName FROM Fish WHERE " & SQL.CombineWhere("CommonName LIKE '%{0}%' OR CommonCat LIKE '%{0}%' OR ScientificName LIKE '%{0}%' OR Kingdom LIKE '%{0}%' OR Phylum LIKE '%{0}%' OR Class LIKE '%{0}%' OR Ord LIKE '%{0}%' OR Family LIKE '%{0}%' OR Genus LIKE '%{0}%'", WhereString) & strSortBy, SQL.ToSQLString(SearchString))
                    Else
                        strSQL = "SELECT ID, CommonName FROM Fish" & SQL.CombineWhere(WhereString) & strSortBy
                    End If
                Case Else
                    ' Any other data type leaves the list empty and runs no query. PromptToSave
                    ' has already run and both collections are already cleared.
                    Exit Sub
            End Select
            ' The query loads into the shared LogDB.DBTable under the name Details. The loop below
            ' reads that table, so nothing may load another query in between.
            LogDB.LoadData(strSQL, "Details")
            For Each row As DataRow In LogDB.DBTable.Rows
                ' GetListViewText decides what each row shows, while Tag keeps the raw ID. Later
                ' comparisons convert that ID with CStr.
                Dim itm As New Controls.CheckedListViewItem(GetListViewText(row))
                itm.Tag = row("ID")
                ' These handlers are attached to each new item, which is why both receive the item
                ' itself as sender.
                AddHandler itm.MouseDoubleClick, AddressOf lstData_MouseDoubleClick
                AddHandler itm.CheckedChanged, AddressOf lstData_CheckedChanged
                ' A row whose ID string appears in m_StartupIDsList is stored under its position
                ' in that list. For example, with startup IDs {"12","5"}, the item with ID 5 is
                ' stored under key 1.
                If m_StartupIDsList IsNot Nothing Then
                    If m_StartupIDsList.Contains(CStr(itm.Tag)) Then
                        m_StartupIDsDict.Add(m_StartupIDsList.IndexOf(CStr(itm.Tag)), itm)
                    End If
                End If
                lstData.Items.Add(itm)
            Next
            ' Re-checking waits until every item has been added. Entries in m_CheckedItems with
            ' the same ID are removed first, because they are item objects from an earlier load.
            ' If setting IsChecked raises CheckedChanged, lstData_CheckedChanged then adds the new
            ' object without a stale twin.
            If m_StartupIDsDict.Count > 0 Then
                For Each itm As Controls.CheckedListViewItem In m_StartupIDsDict.Values
                    ' ToList takes a snapshot of the matches, so Remove does not change
                    ' m_CheckedItems while the filtered query over it is still being enumerated.
                    For Each old As Controls.CheckedListViewItem In m_CheckedItems.Where(Function(e) CStr(e.Tag) = CStr(itm.Tag)).ToList()
                        m_CheckedItems.Remove(old)
                    Next
                    itm.IsChecked = True
                Next
            End If
            Select Case m_DataType
                Case eDataType.Place
                    ' Only places have a map; it is loaded after the list so that it reflects the
                    ' new result.
                    LoadMap()
            End Select
            Dim gv As GridView = CType(lstData.View, GridView)
            ' The last grid column is stretched to the list's ActualWidth. That value is 0 if the
            ' list has not been laid out yet. The cast requires the view to be a GridView with at
            ' least one column.
            gv.Columns(gv.Columns.Count - 1).Width = lstData.ActualWidth
            If lstData.Items.Count > 0 Then
                ' A non-empty result only selects the first row here. An empty result calls
                ' ShowData(-1) and resets the panel header to the window Title, since there is no
                ' item to show.
                lstData.SelectedIndex = 0
            Else
                ShowData(-1)
                panContent.Header = Title
            End If
        End Sub

    End Class
End Namespace
