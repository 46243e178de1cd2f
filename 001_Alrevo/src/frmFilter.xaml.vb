Imports Alrevo.Logbook
Imports Alrevo.Tools
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32

Namespace Alrevo
''' <summary>
'''  A window that allows the user to manage filters 
''' </summary>
Partial Public Class frmFilter
    ''' <summary>
    ''' FilterList and lstFilter.Items must stay index-aligned: edit and delete use a row index
    ''' directly into FilterList, so every add, remove or clear has to touch both in the same order.
    ''' </summary>
    Private clsFilter As Filter
    ''' <summary>
    ''' WhereSQL is the condition built by clsFilter.GetSQL. An empty string is sent when the list
    ''' is reset or the window closes with conditions.
    ''' </summary>
    Public Event FilterChanged(ByVal WhereSQL As String)
    ''' <summary>
    '''  Should we show result information in the Title bar?
    ''' </summary>
    Public Property ShowResults As Boolean
        Set(value As Boolean)
            m_ShowResults = value
            SetTitle()
        End Set
        Get
            Return m_ShowResults
        End Get
    End Property
    Dim m_ShowResults As Boolean
    ''' <summary>
    '''  Result information to be displayed in the Title bar
    ''' </summary>
    Public Property Results As Integer
        Set(value As Integer)
            m_Results = value
            SetTitle()
        End Set
        Get
            Return m_Results
        End Get
    End Property
    Dim m_Results As Integer
    ''' <summary>
    '''  Result label to be displayed in the Title bar
    ''' </summary>
    Public Property ResultLabel As String
        Set(value As String)
            ' Unlike the other properties this does not refresh the title. It appears at the next
            ' SetTitle call, so set it before Results or ShowResults.
            m_ResultLabel = value
        End Set
        Get
            Return m_ResultLabel
        End Get
    End Property
    Dim m_ResultLabel As String
    Public Sub New()
        MyBase.New

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        clsFilter = New Filter("Logbook")
        m_ShowResults = False
        m_Results = 0
        m_ResultLabel = ""
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub
    ''' <summary>
    '''  Constructor (use for specific filterable table)
    ''' </summary>
    ''' <param name="TableName">Name of table which the filter window is concerned with</param>
    Public Sub New(ByVal TableName As String)
        MyBase.New

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        clsFilter = New Filter(TableName)
        m_ShowResults = False
        m_Results = 0
        m_ResultLabel = ""
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub
    ''' <summary>
    '''  Changes filtered table
    ''' </summary>
    ''' <param name="TableName">Name of table which the filter window is concerned with</param>
    ''' <param name="RaiseChangeEvent">Should a change event be raised?</param>
    Public Sub SetTable(ByVal TableName As String, ByVal RaiseChangeEvent As Boolean)
        ' Rows are cleared and the empty condition is reported before clsFilter is replaced, so
        ' the caller drops the old table's filter first.
        lstFilter.Items.Clear()
        If RaiseChangeEvent Then RaiseEvent FilterChanged("")
        clsFilter = New Filter(TableName)
        SetTitle()
        SetQuickFilter()
    End Sub
    ''' <summary>
    '''  Performed on form loading
    ''' </summary>
    Private Sub frmFilter_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'translate
        Translate()
        SetTitle()
        SetQuickFilter()
        ' Sets the initial Edit/Delete state, and the handler never reads sender or e.
        lstFilter_SelectionChanged(Nothing, Nothing)
    End Sub
    ''' <summary>
    '''  OnKeyDown
    ''' </summary>
    Private Sub frmFilter_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = System.Windows.Input.Key.Escape Then Close()
    End Sub
    ''' <summary>
    '''  OnKeyUp
    ''' </summary>
    Private Sub frmFilter_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp
        ' Modifiers must equal Control exactly, so Ctrl+Shift+S does not save.
        If Windows.Input.Keyboard.Modifiers = Windows.Input.ModifierKeys.Control AndAlso e.Key = System.Windows.Input.Key.S Then tbbSave.PerformClick()
        If Windows.Input.Keyboard.Modifiers = Windows.Input.ModifierKeys.Control AndAlso e.Key = System.Windows.Input.Key.N Then tbbAdd.PerformClick()
        ' Delete only acts while the list has keyboard focus, so Delete typed elsewhere in the
        ' window is not taken as a removal.
        If lstFilter.IsKeyboardFocusWithin AndAlso e.Key = System.Windows.Input.Key.Delete Then tbbDelete.PerformClick()
    End Sub
    ''' <summary>
    '''  Performed on form closing
    ''' </summary>
    Private Sub frmFilter_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Only reports a reset if there were conditions, so closing an empty window raises
        ' nothing. Owner must be set before the window closes.
        If lstFilter.Items.Count > 0 Then RaiseEvent FilterChanged("")
        Owner.Focus()
    End Sub
    ''' <summary>
    '''  Translates contained objects
    ''' </summary>
    Private Sub Translate()
        With lngDLL
            'toolbar
            tbbOpen.ToolTip = .LoadText(4557)
            tbbSave.ToolTip = GetShortcutString(.LoadText(4555), System.Windows.Forms.Shortcut.CtrlS)
            tbbAdd.Text = .LoadText(2130)
            tbbAdd.ToolTip = GetShortcutString(.LoadText(2130), System.Windows.Forms.Shortcut.CtrlN)
            tbbDelete.Text = .LoadText(4556)
            tbbDelete.ToolTip = GetShortcutString(.LoadText(4556), System.Windows.Forms.Shortcut.Del)
            tbbEdit.Text = .LoadText(2058)
            tbbQuick.ToolTip = .LoadText(4033)
        End With
    End Sub
    Private Sub SetTitle()
        Title = lngDLL.LoadText(21121, True)
        ' Owner is usually not yet set in the constructor, which is why Loaded calls SetTitle
        ' again.
        If Not Owner Is Nothing Then Title &= " - " & Owner.Title
        If m_ShowResults Then
            ' With Results 12 and ResultLabel "dives", this appends " (12 dives)" to the title.
            Title &= " (" & m_Results
            If m_ResultLabel <> "" Then Title &= " " & m_ResultLabel
            Title &= ")"
        End If
    End Sub
    ''' <summary>
    '''  Adds a filter to the filter list
    ''' </summary>
    ''' <param name="Value">FilterValue which should be added</param>
    ''' <param name="FromFile">Should the filter be added if it comes from and open/save file operation?</param>
    ''' <remarks>The FromFile argument has two main uses...
    ''' <list><item>internal calls are only performed if the filter comes from internally, so it does not have to be added to the filter list again.</item><item>internal calls can suppress the FilterChanged event (which leads to a new search having to be performed), as not all changes should result in a new search.</item></list></remarks>
    Private Sub AddFilter(ByVal Value As Logbook.Filter.FilterValue, ByVal FromFile As Boolean)
        ' FromFile True means LoadFromFile already put the value in FilterList, so only the row is
        ' added and no event is raised. The caller raises a single FilterChanged after loading.
        If Not FromFile Then clsFilter.FilterList.Add(Value)
        Dim newItem As New Controls.CheckedListViewItem()
        newItem.SubItems.Add(Value.Field.ToString())
        newItem.SubItems.Add(Value.Parameter.ToString())
        newItem.SubItems.Add(Value.ToValueString())
        newItem.SubItems.Add("")
        ' A condition's AND/OR is shown in the fourth column of the row before it. Adding B with
        ' IsOR after A writes "OR" on A's row, and the last row always shows nothing.
        If lstFilter.Items.Count > 0 Then
            Dim lbItem As Controls.CheckedListViewItem
            lbItem = lstFilter.Items(lstFilter.Items.Count - 1)
            If Value.IsOR Then
                lbItem.SubItems(3) = "OR"
            Else
                lbItem.SubItems(3) = "AND"
            End If
        End If
        ' Double-clicking a row behaves like the Edit button.
        AddHandler newItem.MouseDoubleClick, AddressOf lstFilter_MouseDoubleClick
        lstFilter.Items.Add(newItem)
        If Not FromFile Then RaiseEvent FilterChanged(clsFilter.GetSQL)
    End Sub
    ''' <summary>
    '''  Set up the Quick-Filter based on the current filterable table
    ''' </summary>
    Private Sub SetQuickFilter()
        ' AddMonths(-1) from January gives December of the previous year. DaysInMonth supplies the
        ' last day, so a 30-day month ends on day 30 at 23:59:59.
        Dim PrevMonth As Date = Date.Now.AddMonths(-1)                  'previous month
        Dim DaysCurrMonth As Integer = Date.DaysInMonth(Date.Now.Year, Date.Now.Month)  'days current month
        Dim DaysPrevMonth As Integer = Date.DaysInMonth(PrevMonth.Year, PrevMonth.Month)    'days previous month
        tbbQuick.Items.Clear()
        tbbQuick.Visibility = Windows.Visibility.Visible
        Sep2.Visibility = Windows.Visibility.Visible
        Select Case clsFilter.DBTable
            Case "Logbook"
                ' The menu is cleared before the Select for every table, so no case keeps the
                ' items already there.
                tbbQuick.Items.Clear()
                'this year
                tbbQuick.Items.Add(GetQuickFilter(lngDLL.LoadText(4034), "Divedate", Search.SearchField.FieldType.ftDate, 6, New DateTime(Date.Now.Year, 1, 1), New DateTime(Date.Now.Year, 12, 31, 23, 59, 59)))
                'last year
                tbbQuick.Items.Add(GetQuickFilter(lngDLL.LoadText(4035), "Divedate", Search.SearchField.FieldType.ftDate, 6, New DateTime(Date.Now.Year - 1, 1, 1), New DateTime(Date.Now.Year - 1, 12, 31, 23, 59, 59)))
                'current month
                tbbQuick.Items.Add(GetQuickFilter(lngDLL.LoadText(4037), "Divedate", Search.SearchField.FieldType.ftDate, 6, New DateTime(Date.Now.Year, Date.Now.Month, 1), New DateTime(Date.Now.Year, Date.Now.Month, DaysCurrMonth, 23, 59, 59)))
                'previous month
                tbbQuick.Items.Add(GetQuickFilter(lngDLL.LoadText(4038), "Divedate", Search.SearchField.FieldType.ftDate, 6, New DateTime(PrevMonth.Year, PrevMonth.Month, 1), New DateTime(PrevMonth.Year, PrevMonth.Month, DaysPrevMonth, 23, 59, 59)))
                'nitrox
                tbbQuick.Items.Add(GetQuickFilter("Nitrox", "O2", Search.SearchField.FieldType.ftNumber, 2, 21, ""))
                'trimix
                tbbQuick.Items.Add(GetQuickFilter("Trimix", "He", Search.SearchField.FieldType.ftNumber, 2, 0, ""))
                'open circuit
                tbbQuick.Items.Add(GetQuickFilter("Open Circuit", "SupplyType", Search.SearchField.FieldType.ftList, 0, {0, 4, 5}, {}, True))
                'rebreathers
                tbbQuick.Items.Add(GetQuickFilter("Rebreather", "SupplyType", Search.SearchField.FieldType.ftList, 0, {1, 2, 3}, {}, True))
            Case "Place"
                tbbQuick.Items.Clear()
                'rating 5
                tbbQuick.Items.Add(GetQuickFilter(lngDLL.LoadText(4039), "Rating", Search.SearchField.FieldType.ftNumber, 0, 5, ""))
                'deletioncandidates
                tbbQuick.Items.Add(GetQuickFilter(lngDLL.LoadText(4040), "Lat", Search.SearchField.FieldType.ftString, 1, "", ""))
            Case "Shop"
                'rating 5
                tbbQuick.Items.Add(GetQuickFilter(lngDLL.LoadText(4039), "Rating", Search.SearchField.FieldType.ftNumber, 0, 5, ""))
            Case "Trip"
                'last year
                tbbQuick.Items.Add(GetQuickFilter(lngDLL.LoadText(4035), "StartDate", Search.SearchField.FieldType.ftDate, 6, New DateTime(Date.Now.Year - 1, 1, 1), New DateTime(Date.Now.Year - 1, 12, 31, 23, 59, 59)))
                'this year
                tbbQuick.Items.Add(GetQuickFilter(lngDLL.LoadText(4034), "StartDate", Search.SearchField.FieldType.ftDate, 6, New DateTime(Date.Now.Year, 1, 1), New DateTime(Date.Now.Year, 12, 31, 23, 59, 59)))
                'next year
                tbbQuick.Items.Add(GetQuickFilter(lngDLL.LoadText(4036), "StartDate", Search.SearchField.FieldType.ftDate, 6, New DateTime(Date.Now.Year + 1, 1, 1), New DateTime(Date.Now.Year + 1, 12, 31, 23, 59, 59)))
                'rating 5
                tbbQuick.Items.Add(GetQuickFilter(lngDLL.LoadText(4039), "Rating", Search.SearchField.FieldType.ftNumber, 0, 5, ""))
            Case "Equipment"
                tbbQuick.Items.Add(GetQuickFilter(lngDLL.LoadText(18261), "Inactive", Search.SearchField.FieldType.ftBoolean, 0, False, ""))
                tbbQuick.Items.Add(GetQuickFilter(lngDLL.LoadText(18262), "Inactive", Search.SearchField.FieldType.ftBoolean, 0, True, ""))
                ' These ranges are computed from Date.Now when SetQuickFilter runs, not when the
                ' item is clicked.
                tbbQuick.Items.Add(GetQuickFilter(lngDLL.LoadText(4041), "DateR", Search.SearchField.FieldType.ftDate, 6, Date.Now.AddYears(-1), Date.Now))
                tbbQuick.Items.Add(GetQuickFilter(lngDLL.LoadText(4042), "DateRN", Search.SearchField.FieldType.ftDate, 6, Date.Now, Date.Now.AddYears(1)))
                tbbQuick.Items.Add(GetQuickFilter(lngDLL.LoadText(4043), "DateP", Search.SearchField.FieldType.ftDate, 4, Date.Now.AddYears(-10), ""))
            Case Else
                ' Tables without quick filters hide the button together with its separator.
                tbbQuick.Visibility = Windows.Visibility.Collapsed
                Sep2.Visibility = Windows.Visibility.Collapsed
        End Select
    End Sub
    ''' <summary>
    '''  Generates a new QuickFilter Item using the given parameters
    ''' </summary>
    ''' <param name="strTitle">Displayed Title of the filter</param>
    ''' <param name="strField">Filtered field (DB name)</param>
    ''' <param name="FType">Field Type</param>
    ''' <param name="ParameterIndex">Index of Parameter</param>
    ''' <param name="Value1">Value one </param>
    ''' <param name="Value2">Value 2 (optional)</param>
    ''' <returns>A MenuItem object</returns>
    Private Function GetQuickFilter(ByVal strTitle As String, ByVal strField As String, ByVal FType As Search.SearchField.FieldType, ByVal ParameterIndex As Integer, ByVal Value1 As Object, ByVal Value2 As Object) As MenuItem
        Dim newFilter As New MenuItem
        Dim newSField As New Search.SearchField(strField, strField, FType)
        ' ParameterIndex is a position in the list Filter.GetParameterList returns for this field
        ' type. An index outside that list throws here, and reordering that list changes what
        ' every quick filter compares with.
        Dim newSParam As Search.SearchParameter = Filter.GetParameterList(newSField)(ParameterIndex)
        Dim newFValue As New Filter.FilterValue(newSField, newSParam, Value1, Value2)
        newFilter.Header = strTitle
        newFilter.Tag = newFValue
        AddHandler newFilter.Click, AddressOf QuickFilter_Click
        Return newFilter
    End Function
    ''' <summary>
    '''  Creates a new QuickFilter Item using the given parameters - multiple values are possible
    ''' </summary>
    ''' <param name="strTitle">The title of the Filter....</param>
    ''' <param name="strField">The DB item name of the filtered field</param>
    ''' <param name="FType">Type of the filtered field</param>
    ''' <param name="ParameterIndex">Usage to compare items (use Filter.GetParameterList to get order of parameters)</param>
    ''' <param name="Values1">An Array of first values of the filter (lower value)</param>
    ''' <param name="Values2">An Array of second values of the filter (upper value)</param>
    ''' <param name="IsOR">Denotes wheter the Filters shall be used with an OR instead of an AND (for ranges)</param>
    ''' <returns>A MenuItem with the given properties</returns>
    ''' <remarks>Be careful with this Sub - UBOUND(Values1) and UBOUND(Values2) must be the same (Value1 and Value2 are handled like pairs)</remarks>
    Private Function GetQuickFilter(ByVal strTitle As String, ByVal strField As String, ByVal FType As Search.SearchField.FieldType, ByVal ParameterIndex As Integer, ByVal Values1() As Object, ByVal Values2() As Object, ByVal IsOR As Boolean) As MenuItem
        Dim newFilter As New MenuItem
        Dim newSField As New Search.SearchField(strField, strField, FType)
        Dim newSParam As Search.SearchParameter = Filter.GetParameterList(newSField)(ParameterIndex)
        Dim newFValue As Filter.FilterValue
        Dim newFList As New List(Of Filter.FilterValue)
        ' Values are paired by index. If Values2 is shorter, the remaining Values1 use the
        ' single-value constructor, and any extra Values2 entries are ignored. An empty Values2,
        ' as used for SupplyType, gives one single-value condition per Values1 entry.
        For i As Integer = 0 To Values1.Length - 1
            If i < Values2.Length Then
                newFValue = New Filter.FilterValue(newSField, newSParam, Values1(i), Values2(i))
            Else
                newFValue = New Filter.FilterValue(newSField, newSParam, Values1(i))
            End If
            newFValue.IsOR = IsOR
            newFList.Add(newFValue)
        Next
        newFilter.Header = strTitle
        ' Stored as an array so QuickFilter_Click can tell it apart from a single FilterValue.
        newFilter.Tag = newFList.ToArray
        AddHandler newFilter.Click, AddressOf QuickFilter_Click
        Return newFilter
    End Function
    ''' <summary>
    '''  Double-click a filter - should do same as Edit
    ''' </summary>
    Private Sub lstFilter_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        tbbEdit.PerformClick()
    End Sub
    ''' <summary>
    '''  Adjust List columns on size change
    ''' </summary>
    Private Sub lstFilter_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles lstFilter.SizeChanged
        ' 65 px are kept for the fixed 50-px connector column and the rest is split 2:2:3. With
        ' 765 px the part is 100, giving widths of 200, 200 and 300.
        Dim ColumnWidthPart As Double = (lstFilter.ActualWidth - 65) / 7
        colFilter1.Width = ColumnWidthPart * 2
        colFilter2.Width = ColumnWidthPart * 2
        colFilter3.Width = ColumnWidthPart * 3
    End Sub
    ''' <summary>
    '''  Enable / Disable some buttons on selection change
    ''' </summary>
    Private Sub lstFilter_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstFilter.SelectionChanged
        If lstFilter.SelectedItems.Count = 1 Then
            tbbEdit.IsEnabled = True
        Else
            tbbEdit.IsEnabled = False
        End If
        If lstFilter.SelectedItems.Count >= 1 Then        ' At least 1 is selected
            tbbDelete.IsEnabled = True
            Exit Sub
        End If
        tbbDelete.IsEnabled = False
    End Sub
    ''' <summary>
    '''  Open a saved filter from file
    ''' </summary>
    Private Sub tbbOpen_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles tbbOpen.Click
        Dim dlgOpenFile As New OpenFileDialog
        ' Reuses the folder remembered from the last open or save.
        dlgOpenFile.InitialDirectory = GetString("Filter", "Path", AppFilterPath)
        dlgOpenFile.Filter = lngDLL.LoadText(21121, True) & " (*.xml)|*.xml"
        If dlgOpenFile.ShowDialog Then
            SaveString("Filter", "Path", File.PathOnly(dlgOpenFile.FileName) & "\")
            ' Clear both lists before loading so the loaded conditions start at index 0 in each.
            clsFilter.FilterList.Clear()
            lstFilter.Items.Clear()
            clsFilter.LoadFromFile(dlgOpenFile.FileName)
            For Each loadedFilter As Filter.FilterValue In clsFilter.FilterList
                AddFilter(loadedFilter, True)
            Next
            ' Raised once for the whole file, including when it holds no conditions.
            RaiseEvent FilterChanged(clsFilter.GetSQL)
        End If
    End Sub
    ''' <summary>
    '''  Save the current filter to file
    ''' </summary>
    Private Sub tbbSave_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles tbbSave.Click
        Dim dlgSaveFile As New SaveFileDialog
        dlgSaveFile.InitialDirectory = GetString("Filter", "Path", AppFilterPath)
        dlgSaveFile.Filter = lngDLL.LoadText(21121, True) & " (*.xml)|*.xml"
        If dlgSaveFile.ShowDialog Then
            SaveString("Filter", "Path", File.PathOnly(dlgSaveFile.FileName) & "\")
            ' Saves the conditions in clsFilter, not the text shown in the rows.
            clsFilter.SaveToFile(dlgSaveFile.FileName)
        End If
    End Sub
    ''' <summary>
    '''  Add a new condition using the filter dialog
    ''' </summary>
    Private Sub tbbAdd_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles tbbAdd.Click
        Dim dlgAdd As New frmFilterEdit
        dlgAdd.Owner = Me
        dlgAdd.cmbField.ItemsSource = clsFilter.GetFieldList
        ' FirstField tells the dialog that this condition has no preceding AND/OR.
        If lstFilter.Items.Count = 0 Then dlgAdd.FirstField = True
        If dlgAdd.ShowDialog() Then
            AddFilter(dlgAdd.SelectedFilter, False)
        End If
    End Sub
    ''' <summary>
    '''  Edit a condition using the filter dialog
    ''' </summary>
    Private Sub tbbEdit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles tbbEdit.Click
        If lstFilter.SelectedItems.Count = 1 Then          ' Exactly one is selected
            Dim idx As Integer = lstFilter.SelectedIndex
            Dim dlgEdit As New frmFilterEdit
            dlgEdit.Owner = Me
            dlgEdit.cmbField.ItemsSource = clsFilter.GetFieldList
            dlgEdit.SelectedFilter = clsFilter.FilterList(idx)
            If idx = 0 Then dlgEdit.FirstField = True
            Dim itmFilter As Controls.CheckedListViewItem
            If dlgEdit.ShowDialog() Then
                itmFilter = lstFilter.Items(idx)
                itmFilter.SubItems(0) = dlgEdit.SelectedFilter.Field.ToString
                itmFilter.SubItems(1) = dlgEdit.SelectedFilter.Parameter.ToString
                itmFilter.SubItems(2) = dlgEdit.SelectedFilter.ToValueString
                'the "or / and" only have to be considered if this isn't the first
                If Not dlgEdit.FirstField Then
                    itmFilter = lstFilter.Items(idx - 1)
                    If dlgEdit.SelectedFilter.IsOR Then
                        itmFilter.SubItems(3) = "OR"
                    Else
                        itmFilter.SubItems(3) = "AND"
                    End If
                End If
                RaiseEvent FilterChanged(clsFilter.GetSQL)
            End If
        End If
    End Sub
    ''' <summary>
    '''  Remove the currently selected condition
    ''' </summary>
    Private Sub tbbDelete_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles tbbDelete.Click
        If lstFilter.SelectedItems.Count() >= 1 Then         ' At least 1 is selected
            Dim i As Integer
            Dim lvItem As Controls.CheckedListViewItem
            Dim j As Integer
            ' Loop backwards because removing rows changes SelectedItems.
            For i = lstFilter.SelectedItems.Count() - 1 To 0 Step -1        ' Loop backwards because the collection updates:
                lvItem = lstFilter.SelectedItems(i)
                j = lstFilter.Items.IndexOf(lvItem)
                'delete "or / and"
                If j > 0 AndAlso j < lstFilter.Items.Count Then
                    DirectCast(lstFilter.Items(j - 1), Controls.CheckedListViewItem).SubItems(3) = lvItem.SubItems(3)
                ElseIf j > 0 AndAlso j = lstFilter.Items.Count - 1 Then 'last item needs to be deleted
                    DirectCast(lstFilter.Items(j - 1), Controls.CheckedListViewItem).SubItems(3) = ""
                End If
                ' Remove from FilterList by the row's index before the row itself goes, while j
                ' still matches both lists.
                clsFilter.FilterList.RemoveAt(j)
                lstFilter.Items.Remove(lvItem)
            Next i
            ' Raised once after all selected rows are removed.
            RaiseEvent FilterChanged(clsFilter.GetSQL)
        End If
    End Sub
    ''' <summary>
    '''  Perform a Quickfilter Click
    ''' </summary>
    Private Sub QuickFilter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mnuItem As MenuItem = sender
        ' A multi-value quick filter stores an array and adds each value through AddFilter, so
        ' FilterChanged fires once per value. With IsOR set, the first value is also joined to any
        ' existing last condition by OR.
        If TypeOf (mnuItem.Tag) Is Array Then
            Dim valueList As New List(Of Filter.FilterValue)(DirectCast(mnuItem.Tag, Filter.FilterValue()))
            For Each newFilter As Filter.FilterValue In valueList
                AddFilter(newFilter, False)
            Next
        Else
            Dim newFilter As Filter.FilterValue = mnuItem.Tag
            AddFilter(newFilter, False)
        End If
    End Sub
End Class
End Namespace
