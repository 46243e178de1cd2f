' A WPF list dialog that shows rows either with checkboxes or as plain selectable rows, and keeps
' the window title suffixed with "(chosen/total)". On load it localizes the buttons and menu,
' records the base title, then sizes the columns. Every check, selection or bulk select action
' ends in UpdateTitle, which caches the count in CheckCount. A Shift-click on a checkbox copies
' that state across the range from the last single click, with BulkCheck muting the per-row
' handler during the sweep. OK and Cancel set DialogResult only when a modal loop is running, and
' otherwise just close.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Alrevo
Public Class frmListDialog

  ''' <summary>
  ''' Base title without the count suffix, set by SetTitle or taken from Title on load when still
  ''' empty.
  ''' </summary>
  Dim strTitle As String
  ''' <summary>
  ''' Count shown in the title; single toggles adjust it by one instead of recounting, so it must
  ''' stay in step with the rows.
  ''' </summary>
  Dim CheckCount As Integer
  ''' <summary>
  ''' Anchor row for Shift range checks; -1 means there is no anchor yet.
  ''' </summary>
  Dim LastIndexChecked As Integer = -1
  ''' <summary>
  ''' True while a range sweep sets IsChecked, so the nested change notifications return at once.
  ''' </summary>
  Dim BulkCheck As Boolean = False
  Dim m_CheckBoxes As Boolean = True
  Public Property CheckBoxes() As Boolean
    Get
      Return m_CheckBoxes
    End Get
    Set(ByVal Value As Boolean)
      m_CheckBoxes = Value
      ' The context menu and select toolbar only make sense in checkbox mode.
      If Value Then
        ListView1.ContextMenu = CMenu1
        stkSelect.Visibility = Windows.Visibility.Visible
      Else
        ListView1.ContextMenu = Nothing
        stkSelect.Visibility = Windows.Visibility.Collapsed
      End If
    End Set
  End Property


  ''' <summary>
  ''' Default property, so dlg(0) = "Name" sets the header of column 0; ListView1.View must be a
  ''' GridView.
  ''' </summary>
  Default Property ColumnHeader(ByVal index As Integer) As String
    Get
      Dim View As GridView = ListView1.View
      Return View.Columns(index).Header.ToString
    End Get
    Set(ByVal Value As String)
      Dim View As GridView = ListView1.View
      View.Columns(index).Header = Value
    End Set
  End Property
  Property AutosizeColumns As Boolean = True
  ''' <summary>
  ''' In checkbox mode every row must be a CheckedListViewItem, or the loop cast fails.
  ''' </summary>
  ReadOnly Property SelectedIndices As List(Of Integer)
    Get
      Dim Selected As New List(Of Integer)
      If CheckBoxes Then
        For Each item As Controls.CheckedListViewItem In ListView1.Items
          If item.IsChecked Then Selected.Add(ListView1.Items.IndexOf(item))
        Next
      Else
        For Each item As Object In ListView1.SelectedItems
          Selected.Add(ListView1.Items.IndexOf(item))
        Next
      End If
      Return Selected
    End Get
  End Property
  Private Sub frmListDialog_Loaded(ByVal sender As Object,
      ByVal e As System.Windows.RoutedEventArgs) _
      Handles MyBase.Loaded
    Tools.WindowCustomizer.SetCanMaximize(Me, False)
    Tools.WindowCustomizer.SetCanMinimize(Me, False)
    ' The designer title becomes the base only if SetTitle was not called before loading.
    If strTitle = "" Then strTitle = Title

    With Common.lngDLL
      btnOK.Content = .LoadText(4559)
      btnCancel.Content = .LoadText(20047)
      mnuSelectAll.Header = .LoadText(20026)
      mnuSelectNone.Header = .LoadText(20027)
      mnuSelectInv.Header = .LoadText(20028)
      tbbSelectAll.ToolTip = .LoadText(20026)
      tbbSelectNone.ToolTip = .LoadText(20027)
      tbbSelectInv.ToolTip = .LoadText(20028)
    End With
    UpdateTitle()
    UpdateColumnWidth()
    ListView1.Focus()
  End Sub

  Private Sub frmListDialog_SizeChanged(sender As Object,
                                        e As SizeChangedEventArgs) _
      Handles Me.SizeChanged
    UpdateColumnWidth()
  End Sub

  Private Sub frmListDialog_PreviewKeyDown(sender As Object,
                                           e As KeyEventArgs) _
      Handles Me.PreviewKeyDown
    ' Space toggles every selected row, not only the focused one.
    If ListView1.IsKeyboardFocusWithin AndAlso e.Key = Key.Space AndAlso CheckBoxes AndAlso ListView1.SelectedItem IsNot Nothing Then
      For Each item As Controls.CheckedListViewItem In ListView1.SelectedItems
        item.IsChecked = Not item.IsChecked
      Next
    End If
  End Sub

  Public Sub CheckedListViewItem_CheckedChanged(sender As Object)
    If BulkCheck Then Exit Sub
    Dim itmSender As Controls.CheckedListViewItem = sender
    Dim index As Integer = ListView1.Items.IndexOf(itmSender)
    Dim bCheck As Boolean = itmSender.IsChecked
    ' The range applies only if the anchor still lies inside the list.
    If My.Computer.Keyboard.ShiftKeyDown AndAlso LastIndexChecked > -1 AndAlso LastIndexChecked < ListView1.Items.Count Then
      BulkCheck = True
      ' With anchor 5 and a click on row 2, rows 2 to 5 all take row 2's new state; the order of
      ' the bounds is swapped as needed.
      If LastIndexChecked > index Then
        For i = index To LastIndexChecked
          DirectCast(ListView1.Items(i), Controls.CheckedListViewItem).IsChecked = bCheck
        Next
      Else
        For i = LastIndexChecked To index
          DirectCast(ListView1.Items(i), Controls.CheckedListViewItem).IsChecked = bCheck
        Next
      End If
      BulkCheck = False
      ' The sweep changed many rows, so the count is rebuilt in full; the anchor stays, so a later
      ' Shift-click extends from it.
      UpdateTitle()
      Exit Sub
    Else
      LastIndexChecked = index
    End If
    ' A single toggle moves the cached count by one; UpdateTitle clamps any drift.
    If Not DirectCast(sender, Controls.CheckedListViewItem).IsChecked Then
      UpdateTitle(CheckCount - 1)
    Else
      UpdateTitle(CheckCount + 1)
    End If
  End Sub

  Private Sub ListView1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListView1.SelectionChanged
    ' Selection only counts in plain mode, and is ignored before loading.
    If CheckBoxes OrElse Not IsLoaded Then Exit Sub
    UpdateTitle(ListView1.SelectedItems.Count)
  End Sub

  Public Sub ScrollToLast()
    If ListView1.Items.Count > 0 Then ListView1.ScrollIntoView(ListView1.Items(ListView1.Items.Count - 1))
  End Sub

  Public Sub UpdateColumnWidth()
    ' ActualWidth is 0 before layout, so sizing waits for the first size change.
    If ListView1.ActualWidth <= 0 OrElse Not AutosizeColumns Then Exit Sub
    Dim colW As Double
    If CheckBoxes Then
      ' Column 0 keeps its width; with width 430, column 0 at 30 and 3 columns, colW is 15 and the
      ' others get (430-30)/2-15 = 185 each, leaving 30 spare.
      colW = 30.0 / (grdColumns.Columns.Count - 1)
      For c As Integer = 1 To grdColumns.Columns.Count - 1
        grdColumns.Columns(c).Width = (ListView1.ActualWidth - grdColumns.Columns(0).ActualWidth) / (grdColumns.Columns.Count - 1) - colW
      Next
    Else
      ' Equal shares whose total is 30 less than the list width.
      colW = 30.0 / grdColumns.Columns.Count
      For c As Integer = 0 To grdColumns.Columns.Count - 1
        grdColumns.Columns(c).Width = ListView1.ActualWidth / grdColumns.Columns.Count - colW
      Next
    End If
  End Sub

  Public Sub SetTitle(Title As String)
    Me.Title = Title
    strTitle = Title
  End Sub
  Public Sub UpdateTitle()
    Dim CheckCount As Integer = 0
    If CheckBoxes Then
      For Each item As Controls.CheckedListViewItem In ListView1.Items
        If item.IsChecked Then CheckCount += 1
      Next
    Else
      CheckCount = ListView1.SelectedItems.Count
    End If
    UpdateTitle(CheckCount)
  End Sub

  ''' <summary>
  ''' Clamps the count into 0 to Items.Count, so a stale -1 shows as 0.
  ''' </summary>
  Public Sub UpdateTitle(CheckedItemsCount As Integer)
    CheckCount = CheckedItemsCount
    If CheckCount < 0 Then CheckCount = 0
    If CheckCount > ListView1.Items.Count Then CheckCount = ListView1.Items.Count
    Title = String.Format(strTitle & " ({0}/{1})",
                              CheckCount, ListView1.Items.Count)
  End Sub

  Private Sub mnuSelectAll_Click(sender As Object, e As Windows.RoutedEventArgs) Handles mnuSelectAll.Click
    ' Menu entries reuse the toolbar buttons' handlers.
    tbbSelectAll.PerformClick()
  End Sub
  Private Sub mnuSelectNone_Click(sender As Object, e As Windows.RoutedEventArgs) Handles mnuSelectNone.Click
    tbbSelectNone.PerformClick()
  End Sub
  Private Sub mnuSelectInv_Click(sender As Object, e As Windows.RoutedEventArgs) Handles mnuSelectInv.Click
    tbbSelectInv.PerformClick()
  End Sub

  Private Sub tbbSelectAll_Click(sender As Object, e As Windows.RoutedEventArgs) Handles tbbSelectAll.Click
    For Each item As Controls.CheckedListViewItem In ListView1.Items
      item.IsChecked = True
    Next
    UpdateTitle(ListView1.Items.Count)
  End Sub

  Private Sub tbbSelectNone_Click(sender As Object, e As Windows.RoutedEventArgs) Handles tbbSelectNone.Click
    For Each item As Controls.CheckedListViewItem In ListView1.Items
      item.IsChecked = False
    Next
    UpdateTitle(0)
  End Sub

  Private Sub tbbSelectInv_Click(sender As Object, e As Windows.RoutedEventArgs) Handles tbbSelectInv.Click
    ' The count is gathered while toggling, avoiding a second pass.
    Dim CheckCount As Integer = 0
    For Each item As Controls.CheckedListViewItem In ListView1.Items
      item.IsChecked = Not item.IsChecked
      If item.IsChecked Then CheckCount += 1
    Next
    UpdateTitle(CheckCount)
  End Sub

  Private Sub btnOK_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnOK.Click
    ' DialogResult may only be set on a window shown modally, so a modeless dialog simply closes.
    If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then Me.DialogResult = True Else Me.Close()
  End Sub

  Private Sub btnCancel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnCancel.Click
    If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then Me.DialogResult = False Else Me.Close()
  End Sub
End Class
End Namespace
