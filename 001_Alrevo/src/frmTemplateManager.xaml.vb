' A WPF window for managing templates, in one of two modes chosen by SaveDialog. In browse mode it
' lists the template files and shows the selected template's description, info and fields, and the
' user can delete templates. In save mode it builds a checkable field list from one Logbook row
' picked by DiveID and ticks the fields of the chosen template. On OK it writes the checked fields
' and the description to the file named in the filename box. Loaded calls Translate, then SetupUI,
' then LoadTemplates, so the mode layout and field list exist before the first selection fires.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Namespace Alrevo
Public Class frmTemplateManager
    ''' <summary>
    ''' Holds whichever template was last loaded; selection reloads it and OK rebuilds its fields
    ''' before saving, so both paths share this one instance.
    ''' </summary>
    Private clsTemplates As New Logbook.Templates
    Private CheckBoxes As Boolean
    ''' <summary>
    ''' Must be set before the window loads, because SetupUI reads it there to build the layout
    ''' once.
    ''' </summary>
    Private m_SaveDialog As Boolean = False
    ''' <summary>
    ''' With the default of -1, SetupUI fills the field list only if a Logbook row has ID -1.
    ''' </summary>
    Private m_DiveID As Integer = -1
    ''' <summary>
    ''' In save mode this seeds the filename box and picks the template to preselect; after OK it
    ''' holds the name actually saved, for the caller to read back.
    ''' </summary>
    Private m_Filename As String
    Private m_Description As String

    Public Property SaveDialog As Boolean
        Get
            Return m_SaveDialog
        End Get
        Set(value As Boolean)
            m_SaveDialog = value
        End Set
    End Property
    Public Property DiveID As Integer
        Get
            Return m_DiveID
        End Get
        Set(value As Integer)
            m_DiveID = value
        End Set
    End Property
    Public Property Filename As String
        Get
            Return m_Filename
        End Get
        Set(value As String)
            m_Filename = value
        End Set
    End Property
    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            m_Description = value
        End Set
    End Property

#Region "Initialization"
    Private Sub frmTemplateManager_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Older or unthemed systems get the plainer list styling from ModifyForXP.
        If Not Tools.SystemTools.RunsOnVista() OrElse Not Tools.SystemTools.AppIsThemed() Then ModifyForXP()
        Translate()
        SetupUI()
        LoadTemplates()
    End Sub

    Private Sub frmTemplateManager_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' If a template view window is open, its list is reloaded so saves and deletions made here
        ' appear there.
        Dim frmTV As frmTemplateView = CType(Tools.SystemTools.FormIsOpen(GetType(frmTemplateView)), frmTemplateView)
        If Not frmTV Is Nothing Then frmTV.LoadTemplates()
    End Sub
#End Region
#Region "Methods"
    Private Sub lstTemplates_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstTemplates.SelectionChanged
        ' Browse mode rebuilds the field list entirely from the template's own key/value pairs.
        If m_SaveDialog = False AndAlso lstTemplates.SelectedItems.Count = 1 Then
            ' The first entry in the list cannot be deleted from here.
            If lstTemplates.SelectedIndex = 0 Then
                tbbDelete.IsEnabled = False
            Else
                tbbDelete.IsEnabled = True
            End If
            clsTemplates.LoadTemplate(lstTemplates.SelectedItems(0).Tag.ToString)
            panContent.Header = CType(lstTemplates.SelectedItem, ListViewItem).Content.ToString
            txtDescription.Text = clsTemplates.Description
            txtInfo.Text = clsTemplates.TemplateInfo
            lstFields.Items.Clear()
            For Each itm As KeyValuePair(Of String, String) In clsTemplates.Fields
                Dim item As New Controls.CheckedListViewItem(itm.Key)
                item.SubItems.Add(itm.Value)
                lstFields.Items.Add(item)
            Next
        End If

        ' Save mode keeps the Logbook-based field list and only changes its ticks. For example, a
        ' template with fields Depth and Entrytime leaves just those two rows checked and clears
        ' the rest. The filename box takes the template name, so OK overwrites that template
        ' unless the name is edited.
        If m_SaveDialog = True AndAlso lstTemplates.SelectedItems.Count = 1 Then
            clsTemplates.LoadTemplate(lstTemplates.SelectedItems(0).Tag.ToString)
            txtFilename.Text = CType(lstTemplates.SelectedItem, ListViewItem).Content.ToString
            panContent.Header = CType(lstTemplates.SelectedItem, ListViewItem).Content.ToString
            txtDescription.Text = clsTemplates.Description
            For Each itm As Controls.CheckedListViewItem In lstFields.Items
                itm.IsChecked = False
                For Each item As KeyValuePair(Of String, String) In clsTemplates.Fields
                    ' Matching is by item text, which SetupUI sets to the column name.
                    If itm.Text = item.Key Then
                        itm.IsChecked = True
                        Exit For
                    End If
                Next
            Next
        End If
    End Sub
#End Region

#Region "GUI"
    ''' <summary>
    ''' Drops the themed border thickness and adds a margin around the template list.
    ''' </summary>
    Private Sub ModifyForXP()
        lstTemplates.ClearValue(Control.BorderThicknessProperty)
        lstTemplates.Margin = New Thickness(6)
    End Sub

    ''' <summary>
    ''' Each caption is looked up by numeric text ID in the language library.
    ''' </summary>
    Private Sub Translate()
        With Common.lngDLL
            Me.Title = .LoadText(13250)
            panContent.Header = .LoadText(13251)
            tabGeneral.Header = .LoadText(13252)
            tabFields.Header = .LoadText(13253)
            lblDescription.Text = .LoadText(13254)
            lblInfo.Text = .LoadText(13255)
            lblFilename.Text = .LoadText(13256)
            lblSaveDescription.Text = .LoadText(13257)
            tbbSelectAll.ToolTip = .LoadText(13258)
            tbbSelectNone.ToolTip = .LoadText(13259)
            tbbSelectInv.ToolTip = .LoadText(13260)
            tbbDelete.Text = .LoadText(4556)
            btnOK.Content = .LoadText(4555)
            btnCancel.Content = .LoadText(4560)
            col2.Header = .LoadText(18168)
            col3.Header = .LoadText(18169)
        End With
    End Sub

    Private Sub SetupUI()
        If m_SaveDialog Then
            lstTemplates.IsEnabled = True
            btnCancel.Content = Common.lngDLL.LoadText(7066)
            btnOK.Visibility = Windows.Visibility.Visible
            tbbDelete.IsEnabled = False
            tbbSelectAll.IsEnabled = True
            tbbSelectNone.IsEnabled = True
            tbbSelectInv.IsEnabled = True
            lblInfo.Visibility = Windows.Visibility.Collapsed
            txtInfo.Visibility = Windows.Visibility.Collapsed
            lblSaveDescription.Visibility = Windows.Visibility.Visible
            lblFilename.Visibility = Windows.Visibility.Visible
            txtFilename.Visibility = Windows.Visibility.Visible
            txtFilename.Text = m_Filename
            txtDescription.Text = m_Description
            txtDescription.IsReadOnly = False
            txtInfo.IsReadOnly = True
            CheckBoxes = True

            Dim item As Controls.CheckedListViewItem
            lstFields.Items.Clear()
            ' Loads the row for DiveID into the shared LogDB table; unless exactly one row comes
            ' back, the field list stays empty.
            Common.LogDB.LoadData("SELECT * FROM Logbook WHERE ID=" & m_DiveID.ToString, "Logbook")
            If Common.LogDB.DBTable.Rows.Count = 1 Then
                With Common.LogDB.DBTable
                    Dim row As DataRow = Common.LogDB.DBTable.Rows(0)
                    ' Starts at 1, so column 0 is never offered, and UUID and Updated are also
                    ' left out.
                    For i As Integer = 1 To Common.LogDB.DBTable.Columns.Count - 1
                        If Common.LogDB.DBTable.Columns(i).ColumnName <> "UUID" AndAlso Common.LogDB.DBTable.Columns(i).ColumnName <> "Updated" Then
                            ' Each item gets two sub-items in this order, the display value and
                            ' then the column name; btnOK_Click reads them back by index.
                            item = New Controls.CheckedListViewItem(Common.LogDB.DBTable.Columns(i).ColumnName)
                            item.IsChecked = False
                            If Not Converter.Format.IsNull(row.Item(i)) Then
                                If Common.LogDB.DBTable.Columns.Item(i).DataType Is GetType(Boolean) Then
                                    item.SubItems.Add(Converter.Format.ToBooleanString(row.Item(i), "True", "False"))
                                ElseIf Common.LogDB.DBTable.Columns.Item(i).DataType Is GetType(Date) AndAlso Common.LogDB.DBTable.Columns(i).ColumnName = "Entrytime" Then
                                    item.SubItems.Add(Converter.Format.ToTimeString(row.Item(i)))
                                ElseIf Common.LogDB.DBTable.Columns.Item(i).DataType Is GetType(Date) Then
                                    item.SubItems.Add(Converter.Format.ToDateString(row.Item(i)))
                                Else
                                    item.SubItems.Add(Converter.Format.ToNormalString(row.Item(i)))
                                End If
                            Else
                                ' Null values get a visible placeholder, so the row still lines up
                                ' with its column name.
                                item.SubItems.Add("%NULL%")
                            End If
                            item.SubItems.Add(Common.LogDB.DBTable.Columns(i).ColumnName)
                            lstFields.Items.Add(item)
                        End If
                    Next
                End With
            End If
        Else
            btnCancel.Content = Common.lngDLL.LoadText(4560)
            btnOK.Visibility = Windows.Visibility.Collapsed
            tbbDelete.IsEnabled = True
            tbbSelectAll.IsEnabled = False
            tbbSelectNone.IsEnabled = False
            tbbSelectInv.IsEnabled = False
            txtDescription.IsReadOnly = True
            txtInfo.IsReadOnly = True
            lblInfo.Visibility = Windows.Visibility.Visible
            txtInfo.Visibility = Windows.Visibility.Visible
            lblSaveDescription.Visibility = Windows.Visibility.Collapsed
            lblFilename.Visibility = Windows.Visibility.Collapsed
            txtFilename.Visibility = Windows.Visibility.Collapsed
            ' Browse mode removes the first column of the field grid. SetupUI runs once per load,
            ' so it is removed only once.
            grdColumns2.Columns.RemoveAt(0)
            CheckBoxes = False
        End If
    End Sub

    ''' <summary>
    ''' Each entry shows the file name through FileOnly and keeps the full path in Tag, which
    ''' selection and delete use. intRestore records the index whose name equals Filename, in save
    ''' mode only.
    ''' </summary>
    Private Sub LoadTemplates()
        Dim item As ListViewItem
        Dim intRestore As Integer = 0
        lstTemplates.Items.Clear()
        For Each Template As String In clsTemplates.GetTemplates()
            item = New ListViewItem()
            item.Content = Tools.File.FileOnly(Template, True)
            item.Tag = Template
            lstTemplates.Items.Add(item)
            If m_SaveDialog = True AndAlso item.Content.ToString = m_Filename Then intRestore = lstTemplates.Items.Count - 1
        Next
        If lstTemplates.Items.Count > 0 Then
            ' Browse mode always selects index 0. Save mode selects only a match past index 0, so
            ' with no match the caller's filename and description are not overwritten by a
            ' template. For example, a match at index 3 selects 3, while a match at index 0
            ' selects nothing.
            If intRestore > 0 OrElse m_SaveDialog = False Then lstTemplates.SelectedIndex = intRestore
        End If
    End Sub
#End Region

#Region "Events"
    ''' <summary>
    ''' Asks for confirmation, then deletes the file from the path in Tag. If the file no longer
    ''' exists, the list is left as it is.
    ''' </summary>
    Private Sub tbbDelete_Click(sender As Object, e As RoutedEventArgs) Handles tbbDelete.Click
        Dim str As String

        If lstTemplates.SelectedItems.Count = 1 Then
            If MessageBox.Show(Common.lngDLL.LoadText(13261, CType(lstTemplates.SelectedItem, ListViewItem).Content.ToString), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Hand, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                str = lstTemplates.SelectedItems(0).Tag.ToString
                If System.IO.File.Exists(str) Then
                    System.IO.File.Delete(str)
                    lstTemplates.Items.Remove(lstTemplates.SelectedItem)
                    ' Selecting the first entry again fires SelectionChanged, which reloads the
                    ' panel for that template.
                    If lstTemplates.Items.Count > 0 Then lstTemplates.SelectedIndex = 0
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The three selection buttons only change ticks, so they matter only in save mode, where OK
    ''' reads them.
    ''' </summary>
    Private Sub tbbSelectAll_Click(sender As Object, e As RoutedEventArgs) Handles tbbSelectAll.Click
        For Each item As Controls.CheckedListViewItem In lstFields.Items
            item.IsChecked = True
        Next
    End Sub

    Private Sub tbbSelectNone_Click(sender As Object, e As RoutedEventArgs) Handles tbbSelectNone.Click
        For Each item As Controls.CheckedListViewItem In lstFields.Items
            item.IsChecked = False
        Next
    End Sub

    Private Sub tbbSelectInv_Click(sender As Object, e As RoutedEventArgs) Handles tbbSelectInv.Click
        For Each item As Controls.CheckedListViewItem In lstFields.Items
            item.IsChecked = Not item.IsChecked
        Next
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        ' Fields are cleared first, so the saved template holds exactly the checked rows, keyed
        ' and valued by the first two sub-items.
        clsTemplates.ClearFields()
        For Each item As Controls.CheckedListViewItem In lstFields.Items
            If item.IsChecked Then clsTemplates.Fields.Add(item.SubItems.Item(0), item.SubItems.Item(1))
        Next item
        clsTemplates.Description = txtDescription.Text
        clsTemplates.SaveTemplate(txtFilename.Text)
        m_Filename = txtFilename.Text
        ' When shown with ShowDialog, setting DialogResult closes the window and returns the
        ' result; a window that is not modal is closed directly, because WPF rejects DialogResult
        ' there.
        If Windows.Interop.ComponentDispatcher.IsThreadModal = True Then
            Me.DialogResult = True
        Else : Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        ' Same modal check as OK, returning False to a ShowDialog caller.
        If Windows.Interop.ComponentDispatcher.IsThreadModal = True Then
            Me.DialogResult = False
        Else : Me.Close()
        End If
    End Sub
#End Region
End Class
End Namespace
