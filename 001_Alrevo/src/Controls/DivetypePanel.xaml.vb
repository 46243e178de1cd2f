Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports Alrevo.Tools

Namespace Alrevo.Controls
    Public Class DivetypePanel
        '-------------------------------------------------------------------------------
        ' Custom events for the Divetype Panel
        '-------------------------------------------------------------------------------
        Public Event SelectionChanged(sender As Object, e As RoutedEventArgs)          ' Divetype selection changed


        '-------------------------------------------------------------------------------
        ' Properties for the panel
        '-------------------------------------------------------------------------------
        ' The item that is selected
        Public Property SelectedItem
            Get
                ' Get the selected item
                Return (lstDivetype.SelectedItem)

            End Get
            Set(ByVal Value)
                ' Select the item
                lstDivetype.SelectedItem = Value

            End Set
        End Property

        ' The index of the selected item
        Public Property SelectedIndex As Integer
            Get
                ' Get the index of the selected item
                Return (lstDivetype.SelectedIndex)

            End Get
            Set(ByVal Value As Integer)
                ' Set the index
                lstDivetype.SelectedIndex = Value

            End Set
        End Property

        ' The items in the listview
        Public Property ItemsSource As IEnumerable
            Get
                ' Return the items source
                Return lstDivetype.ItemsSource

            End Get
            Set(value As IEnumerable)
                ' Set the items source
                lstDivetype.ItemsSource = value

            End Set
        End Property

        ' The items in the listview
        Public ReadOnly Property Items As ItemCollection
            Get
                ' Get the items
                Return lstDivetype.Items

            End Get
        End Property

        '-------------------------------------------------------------------------------
        ' Translate the panel
        '-------------------------------------------------------------------------------
        Public Sub Translate()
            ' Localize controls
            With lngDLL
                ' Toolbar
                tbbAdd.ToolTip = .LoadText(2130)         ' General  |  Add
                tbbDelete.ToolTip = .LoadText(18097)     ' Contact  |  Delete
                tbbEdit.ToolTip = .LoadText(2058)        ' General  |  Options
                tbbUp.ToolTip = .LoadText(18300)         ' Divetype  |  Up Divetype
                tbbDown.ToolTip = .LoadText(18301)       ' Divetype  |  Down Divetype

            End With

        End Sub


        '-------------------------------------------------------------------------------
        ' Load Data for the panel
        '-------------------------------------------------------------------------------
        Public Sub LoadData()
            ' DiveTypes
            Dim lstDivetypes As New List(Of CheckedListItem(Of Logbook.DiveType))
            ' LoadData builds new CheckedListItem wrappers every time, so all ticks are lost.
            ' Callers that reload keep the ticked IDs first and reapply them with CheckDiveTypes.
            Dim lstItem As CheckedListItem(Of Logbook.DiveType)

            ' Each item gets a CheckedChanged handler, so every tick raises SelectionChanged
            ' unless SuppressEvent is set.
            For Each divetype In Logbook.Collections.GetDiveTypeList
                ' Create checked list item
                lstItem = New CheckedListItem(Of Logbook.DiveType)(divetype)

                ' Add HAndler
                AddHandler lstItem.CheckedChanged, AddressOf lstDivetype_ItemChecked

                ' Add to list
                lstDivetypes.Add(lstItem)
            Next

            ' Add data
            lstDivetype.ItemsSource = lstDivetypes

        End Sub

        ' Check list items
        Private DivetypeArr As String()
        ''' <summary>
        ''' IDs is a comma-separated list such as "3,7,12" and must not be Nothing. An empty string
        ''' yields one empty entry, which matches no type, so every box ends up unticked.
        ''' </summary>
        Public Sub CheckItems(IDs As String)
            ' Store array
            DivetypeArr = IDs.Split(",")

            ' Check boxes
            CheckDiveTypes()

        End Sub

        ' Get the IDs of checked dive types
        Public Function GetDivetypeIDs() As String
            ' Build List
            Dim tmp As String = ""

            ' Loop through DiveTypes
            For Each divetype As CheckedListItem(Of Logbook.DiveType) In lstDivetype.Items
                ' Add tages
                If divetype.IsChecked Then tmp &= divetype.Item.ID.ToString & ","
            Next

            ' Return result
            Return tmp.TrimEnd(",")

        End Function


        ' Suppress event pulling
        Private SuppressEvent As Boolean = False

        '-------------------------------------------------------------------------------
        ' Checked changed on the divetypes
        '-------------------------------------------------------------------------------
        Public Sub lstDivetype_ItemChecked(sender As Object)
            ' Notify listeners
            If SuppressEvent = False Then RaiseEvent SelectionChanged(Me, New RoutedEventArgs)

        End Sub

        '-------------------------------------------------------------------------------
        ' Double clicked an item
        '-------------------------------------------------------------------------------
        Private Sub lstDivetype_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
            ' Simulate the edit clicked
            tbbEdit.PerformClick()

        End Sub

        '-------------------------------------------------------------------------------
        ' Check divetypes
        '-------------------------------------------------------------------------------
        Private Sub CheckDiveTypes()
            ' DivetypeArr must be set before this runs, since UBound fails on Nothing.
            ' SuppressEvent keeps the resets and ticks below from raising SelectionChanged once
            ' per item, and no single SelectionChanged is raised afterwards either.
            Dim i As Integer

            ' Suppress event firing
            SuppressEvent = True

            ' Loop through treeview
            For Each divetype As CheckedListItem(Of Logbook.DiveType) In lstDivetype.Items

                ' Reset
                divetype.IsChecked = False

                ' Loop through custom items
                For i = 0 To UBound(DivetypeArr)

                    ' Set divetype
                    If IsNumeric(DivetypeArr(i)) = True Then
                        ' The text entry is compared with the ID as a number. The IsNumeric test
                        ' keeps empty or non-numeric entries out of that conversion.
                        If DivetypeArr(i) = divetype.Item.ID Then
                            ' Set combi
                            divetype.IsChecked = True

                        End If
                    End If
                Next
            Next

            ' Reenable event firing
            SuppressEvent = False

        End Sub

        '-------------------------------------------------------------------------------
        ' Add a DiveType
        '-------------------------------------------------------------------------------
        Private Sub tbbAdd_Click(sender As Object, e As RoutedEventArgs) Handles tbbAdd.Click
            Dim frmInput As New frmTaskDialog
            Dim strDivetype As String
            Dim strSQL As String
            Dim lngID As Long
            Dim row As DataRow

            ' Show input form
            frmInput.Title = Replace(lngDLL.LoadText(18175), ":", "")
            frmInput.lblHeader.Text = frmInput.Title
            frmInput.lblMessage.Text = lngDLL.LoadText(18220)
            frmInput.Owner = SystemTools.FormIsOpen(GetType(frmLogbook))
            ' Only a confirmed dialog with non-empty text adds a type, so blank names are never
            ' saved.
            frmInput.ShowDialog()

            ' When valid input
            If frmInput.DialogResult = True And frmInput.txtInput.Text <> "" Then

                ' Get name of divetype
                strDivetype = frmInput.txtInput.Text

                ' Get the highest ID
                strSQL = "SELECT * FROM Divetype ORDER BY SortOrd"
                ' The table is loaded in SortOrd order, so its last row holds the highest SortOrd.
                ' This load also sets up LogDB.DBTable for the new row below.
                LogDB.LoadData(strSQL, "Divetype")

                ' Get highest ord order
                If LogDB.DBTable.Rows.Count > 0 Then
                    ' Get last item
                    row = LogDB.DBTable.Rows(LogDB.DBTable.Rows.Count - 1)
                    ' Example: SortOrd values 1, 2 and 5 give the new type 6, and an empty table
                    ' gives 1.
                    lngID = row.Item("SortOrd")
                Else
                    ' Start ord at 0
                    lngID = 0
                End If

                ' ID is current one +1
                row = LogDB.DBTable.NewRow
                ' ID comes from GetNextID and is independent of SortOrd.
                row.Item("ID") = LogDB.GetNextID("Divetype")
                row.Item("Typename") = strDivetype
                row.Item("SortOrd") = lngID + 1

                ' Every new row gets a UUID and a UTC Updated stamp. The UUID is what
                ' DeletedRecords stores when the type is removed.
                row.Item("UUID") = Guid.NewGuid
                row.Item("Updated") = DateTime.UtcNow


                LogDB.DBTable.Rows.Add(row)
                LogDB.UpdateData(LogDB.DBDataSet, "Divetype", LogDB.DBDataAdapterOle)

                ' Reload Data
                DivetypeArr = GetDivetypeIDs.Split(",")
                ' The ticked IDs were captured on the line above, before LoadData replaced the
                ' items. CheckDiveTypes reapplies them, so the new type starts unticked.
                LoadData()
                CheckDiveTypes()

            End If
        End Sub

        '-------------------------------------------------------------------------------
        ' Delete a Divetype from the list
        '-------------------------------------------------------------------------------
        Private Sub tbbDelete_Click(sender As Object, e As RoutedEventArgs) Handles tbbDelete.Click
            Dim strSQL As String
            Dim divetype As Logbook.DiveType

            ' Check if there is a selection
            If lstDivetype.SelectedIndex < 0 Then Exit Sub
            divetype = CType(lstDivetype.SelectedItem, CheckedListItem(Of Logbook.DiveType)).Item

            ' Give warning to delete
            If MessageBox.Show(Replace(lngDLL.LoadText(18221), "%1", divetype.ToString), Replace(lngDLL.LoadText(18175), ":", ""), MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.Yes Then
                ' The UUID is read first so the deletion can be recorded in DeletedRecords. If the
                ' ID does not match exactly one row, no record is written, but the DELETE still
                ' runs.
                LogDB.LoadData("SELECT UUID FROM Divetype WHERE ID=" & divetype.ID.ToString, "Divetype")

                ' Record the deleted ID
                If LogDB.DBTable.Rows.Count = 1 Then
                    ' Record the deleted divetype
                    LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')", LogDB.GetNextID("DeletedRecords"), LogDB.DBTable.Rows(0).Item("UUID"), DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
                End If

                ' Now delete it from data
                strSQL = "DELETE FROM Divetype WHERE ID=" & divetype.ID.ToString
                LogDB.SQLQuery(strSQL)

                ' Reload Data
                DivetypeArr = GetDivetypeIDs.Split(",")
                ' If the deleted type was ticked, its ID stays in the captured list but matches no
                ' item after the reload, so it drops out.
                LoadData()
                CheckDiveTypes()

            End If
        End Sub

        '-------------------------------------------------------------------------------
        ' Edit the name
        '-------------------------------------------------------------------------------
        Private Sub tbbEdit_Click(sender As Object, e As RoutedEventArgs) Handles tbbEdit.Click
            Dim strDivetype As String
            Dim strSQL As String
            Dim frmInput As New frmTaskDialog
            Dim lngIndex As Integer
            Dim divetype As Logbook.DiveType

            ' Check if there is a selection
            If lstDivetype.SelectedIndex < 0 Then Exit Sub
            ' The index is kept because LoadData replaces the items and the selection is lost. It
            ' is restored by position after the reload.
            lngIndex = lstDivetype.SelectedIndex
            divetype = CType(lstDivetype.SelectedItem, CheckedListItem(Of Logbook.DiveType)).Item

            ' Show input form
            frmInput.Title = Replace(lngDLL.LoadText(18175), ":", "")
            frmInput.lblHeader.Text = lngDLL.LoadText(18222)
            frmInput.lblMessage.Text = ""
            frmInput.txtInput.Text = divetype.ToString
            frmInput.Owner = SystemTools.FormIsOpen(GetType(frmLogbook))
            frmInput.ShowDialog()

            ' When valid input
            If frmInput.DialogResult = True And frmInput.txtInput.Text <> "" Then

                ' Get name of divetype
                strDivetype = frmInput.txtInput.Text

                ' Get the divetype
                strSQL = "SELECT * FROM Divetype WHERE ID=" & divetype.ID.ToString
                LogDB.LoadData(strSQL, "Divetype")
                ' The name is saved only when the ID matches exactly one row. Otherwise the input
                ' from the dialog is dropped without notice.
                If LogDB.DBTable.Rows.Count = 1 Then
                    With LogDB.DBTable.Rows(0)
                        ' Updated is stamped in UTC on every rename and move, as on insert.
                        .Item("Updated") = DateTime.UtcNow
                        .Item("Typename") = strDivetype
                    End With
                    LogDB.UpdateData(LogDB.DBDataSet, "Divetype", LogDB.DBDataAdapterOle)
                End If

                ' Reload Data
                DivetypeArr = GetDivetypeIDs.Split(",")
                LoadData()
                CheckDiveTypes()

                ' Select last index
                lstDivetype.SelectedIndex = lngIndex
            End If

        End Sub


        '-----------------------------------------------------------------------------------------------------------------------------
        '   TOOLBAR CLICKED EVENTS
        '-----------------------------------------------------------------------------------------------------------------------------

        '-------------------------------------------------------------------------------
        ' Click Up Tag
        '-------------------------------------------------------------------------------
        Private Sub tbbUp_Click(sender As Object, e As RoutedEventArgs) Handles tbbUp.Click
            Dim i As Integer
            Dim lngIndex As Integer
            Dim strSQL As String
            Dim divetype As Logbook.DiveType

            ' Check if there is a selection
            If lstDivetype.SelectedItem Is Nothing Then Exit Sub

            ' Check if it is not first item
            If lstDivetype.SelectedIndex <= 0 Then Exit Sub
            ' The index is kept to reselect the moved type at lngIndex - 1 after the reload.
            lngIndex = lstDivetype.SelectedIndex
            divetype = CType(lstDivetype.SelectedItem, CheckedListItem(Of Logbook.DiveType)).Item

            ' Get list with categories
            strSQL = "SELECT * FROM Divetype ORDER BY SortOrd"
            LogDB.LoadData(strSQL, "Divetype")

            ' Check data
            If LogDB.DBTable.Rows.Count > 0 Then

                ' Loop through divetypes
                For i = 1 To LogDB.DBTable.Rows.Count
                    ' Every row is renumbered to its 1-based position in SortOrd order, so gaps or
                    ' duplicate SortOrd values become 1..n after any move. Example: A, B and C at
                    ' 10, 20 and 30 with C selected give A=1 and B=2, then C=2 and B=3. The
                    ' selected type needs a row before it in SortOrd order, but the guard above
                    ' checks only its list position.
                    With LogDB.DBTable.Rows(i - 1)

                        ' Check for selected item
                        If .Item("ID") = divetype.ID Then
                            ' Move up
                            .Item("Updated") = DateTime.UtcNow
                            .Item("SortOrd") = i - 1
                            ' i is stepped back to reach the previous row and stepped forward
                            ' again below, so the loop carries on after the selected row. The
                            ' previous row already got its position on the last pass and is
                            ' overwritten here.
                            i = i - 1
                            With LogDB.DBTable.Rows(i - 1)
                                ' Move down one level
                                .Item("Updated") = DateTime.UtcNow
                                .Item("SortOrd") = i + 1
                                i = i + 1
                            End With
                        Else
                            ' Update Rownumber
                            .Item("Updated") = DateTime.UtcNow
                            .Item("SortOrd") = i

                        End If

                    End With

                Next

                ' Update DB
                LogDB.UpdateData(LogDB.DBDataSet, "Divetype", LogDB.DBDataAdapterOle)

            End If

            ' Reload Data
            DivetypeArr = GetDivetypeIDs.Split(",")
            LoadData()
            CheckDiveTypes()

            ' Reselect row
            lstDivetype.SelectedIndex = lngIndex - 1

        End Sub

        '-------------------------------------------------------------------------------
        ' Click Down Tag
        '-------------------------------------------------------------------------------
        Private Sub tbbDown_Click(sender As Object, e As RoutedEventArgs) Handles tbbDown.Click
            Dim i As Integer
            Dim lngIndex As Integer
            Dim strSQL As String
            Dim divetype As Logbook.DiveType

            ' Check if there is a selection
            If lstDivetype.SelectedItem Is Nothing Then Exit Sub

            ' Check if it is not latest item
            If lstDivetype.SelectedIndex >= lstDivetype.Items.Count - 1 Then Exit Sub
            ' The index is kept to reselect the moved type at lngIndex + 1 after the reload.
            lngIndex = lstDivetype.SelectedIndex
            divetype = CType(lstDivetype.SelectedItem, CheckedListItem(Of Logbook.DiveType)).Item

            ' Get list with categories
            strSQL = "SELECT * FROM Divetype ORDER BY SortOrd"
            LogDB.LoadData(strSQL, "Divetype")

            ' Check data
            If LogDB.DBTable.Rows.Count > 0 Then

                ' Loop through divetypes
                For i = 1 To LogDB.DBTable.Rows.Count
                    ' This is the same renumbering as moving up. Example: A, B and C with A
                    ' selected give A=2, B=1 and C=3. The selected type needs a row after it in
                    ' SortOrd order, but the guard above checks only its list position.
                    With LogDB.DBTable.Rows(i - 1)

                        ' Check for selected item
                        If .Item("ID") = divetype.ID Then
                            ' Move down a level
                            .Item("Updated") = DateTime.UtcNow
                            .Item("SortOrd") = i + 1
                            ' i is left pointing at the next row, so the For loop skips it and
                            ' does not overwrite its new SortOrd with its position.
                            i = i + 1
                            With LogDB.DBTable.Rows(i - 1)
                                ' Move up a level
                                .Item("Updated") = DateTime.UtcNow
                                .Item("SortOrd") = i - 1
                            End With
                        Else
                            ' Update Rownumber
                            .Item("Updated") = DateTime.UtcNow
                            .Item("SortOrd") = i

                        End If

                    End With

                Next

                ' Update DB
                LogDB.UpdateData(LogDB.DBDataSet, "Divetype", LogDB.DBDataAdapterOle)

            End If

            ' Reload Data
            DivetypeArr = GetDivetypeIDs.Split(",")
            LoadData()
            CheckDiveTypes()

            ' Reselect row
            lstDivetype.SelectedIndex = lngIndex + 1

        End Sub

    End Class
End Namespace
