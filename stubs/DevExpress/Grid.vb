' Stand-in for DevExpress WPF, namespace DevExpress.Xpf.Grid: the grid control is a WPF DataGrid whose
' columns are made from the fields of its ItemsSource. Row handles are the rows' visible indexes. It
' raises the display-text, unbound-data, summary, selection and cell-value events the program handles,
' and keeps a search box, a total-summary line and its column layout as XML.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports System.Xml
Imports DevExpress.Data
Imports DevExpress.Utils
Imports DevExpress.Xpf.Editors.Settings

Namespace DevExpress.Xpf.Grid

    Public Enum AutoGenerateColumnsMode
        None
        AddNew
        RemoveOld
        KeepOld
    End Enum

    Public Enum MultiSelectMode
        None
        Row
        Cell
    End Enum

    Public Enum GridViewNavigationStyle
        Row
        Cell
        None
    End Enum

    Public Enum NewItemRowPosition
        None
        Top
        Bottom
    End Enum

    Public Enum EditorButtonShowMode
        ShowAlways
        ShowForFocusedCell
        ShowForFocusedRow
        ShowOnlyInEditor
    End Enum

    Public Enum ScrollAnimationMode
        EaseOut
        Linear
        EaseInOut
        Custom
    End Enum

    ''' <summary>The grid's indicator header; the DataGrid's own select-all button stands in its place.</summary>
    Public Class IndicatorColumnHeader
        Inherits Control
    End Class

#Region "Event arguments"

    Public Class CustomColumnDisplayTextEventArgs
        Inherits EventArgs

        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Value As Object
        Public Property DisplayText As String

        Public Sub New(column As GridColumn, rowHandle As Integer, value As Object, displayText As String)
            Me.Column = column
            Me.RowHandle = rowHandle
            Me.Value = value
            Me.DisplayText = displayText
        End Sub
    End Class

    Public Class GridColumnDataEventArgs
        Inherits EventArgs

        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property ListSourceRowIndex As Integer
        Public ReadOnly Property IsGetData As Boolean
        Public Property Value As Object

        Public Sub New(column As GridColumn, listSourceRowIndex As Integer, isGetData As Boolean, value As Object)
            Me.Column = column
            Me.ListSourceRowIndex = listSourceRowIndex
            Me.IsGetData = isGetData
            Me.Value = value
        End Sub
    End Class

    Public Class CustomSummaryEventArgs
        Inherits EventArgs

        Public ReadOnly Property Item As GridSummaryItem
        Public ReadOnly Property SummaryProcess As CustomSummaryProcess
        Public ReadOnly Property FieldValue As Object
        Public ReadOnly Property RowHandle As Integer
        Public Property TotalValue As Object

        Public Sub New(item As GridSummaryItem, process As CustomSummaryProcess, fieldValue As Object, rowHandle As Integer, totalValue As Object)
            Me.Item = item
            SummaryProcess = process
            Me.FieldValue = fieldValue
            Me.RowHandle = rowHandle
            Me.TotalValue = totalValue
        End Sub
    End Class

    Public Class SelectedItemChangedEventArgs
        Inherits RoutedEventArgs
    End Class

    Public Class GridSelectionChangedEventArgs
        Inherits RoutedEventArgs
    End Class

    Public Class CellValueChangedEventArgs
        Inherits RoutedEventArgs

        Public ReadOnly Property Row As Object
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Value As Object
        Public ReadOnly Property OldValue As Object

        Public Sub New(row As Object, rowHandle As Integer, column As GridColumn, value As Object, oldValue As Object)
            Me.Row = row
            Me.RowHandle = rowHandle
            Me.Column = column
            Me.Value = value
            Me.OldValue = oldValue
        End Sub
    End Class

    Public Class InitNewRowEventArgs
        Inherits RoutedEventArgs

        Public ReadOnly Property RowHandle As Integer

        Public Sub New(rowHandle As Integer)
            Me.RowHandle = rowHandle
        End Sub
    End Class

    Public Class ColumnHeaderClickEventArgs
        Inherits RoutedEventArgs

        Public ReadOnly Property Column As GridColumn

        Public Sub New(column As GridColumn)
            Me.Column = column
        End Sub
    End Class

#End Region

#Region "Columns, cells, summaries"

    Public Class BaseColumn
        Inherits DependencyObject

        Public Property FieldName As String

        Friend Owner As GridControl
        Friend ReadOnly Inner As New GridDataColumn(Me)
        Private PendingVisibleIndex As Integer = -1
        Private HeaderValue As Object

        Public Property Header As Object
            Get
                Return HeaderValue
            End Get
            Set(value As Object)
                HeaderValue = value
                Inner.Header = HeaderCaption
            End Set
        End Property

        ''' <summary>The header text: the header, or the field name when there is none.</summary>
        Public ReadOnly Property HeaderCaption As Object
            Get
                Return If(Header, FieldName)
            End Get
        End Property

        ''' <summary>The position among the visible columns, or -1 when hidden.</summary>
        Public Property VisibleIndex As Integer
            Get
                If Owner Is Nothing Then Return PendingVisibleIndex
                Return Owner.View.VisibleColumns.IndexOf(CType(Me, GridColumn))
            End Get
            Set(value As Integer)
                PendingVisibleIndex = value
                If Owner IsNot Nothing AndAlso value >= 0 Then Inner.DisplayIndex = Math.Min(value, Owner.Inner.Columns.Count - 1)
            End Set
        End Property

        Friend Sub Attach(grid As GridControl)
            Owner = grid
            Inner.Header = HeaderCaption
            If PendingVisibleIndex >= 0 Then VisibleIndex = PendingVisibleIndex
        End Sub
    End Class

    Public Class ColumnBase
        Inherits BaseColumn
    End Class

    Public Class GridColumn
        Inherits ColumnBase

        Private EditSettingsValue As BaseEditSettings
        Private AllowEditingValue As DefaultBoolean = DefaultBoolean.Default

        Public Property UnboundType As UnboundColumnType = UnboundColumnType.Bound
        Public Property CellTemplate As DataTemplate

        ''' <summary>The type of the column's values.</summary>
        Public Property FieldType As Type = GetType(Object)

        Public Property EditSettings As BaseEditSettings
            Get
                Return EditSettingsValue
            End Get
            Set(value As BaseEditSettings)
                EditSettingsValue = value
                Owner?.Inner.Items.Refresh()
            End Set
        End Property

        Public Property AllowEditing As DefaultBoolean
            Get
                Return AllowEditingValue
            End Get
            Set(value As DefaultBoolean)
                AllowEditingValue = value
                Inner.IsReadOnly = (value = DefaultBoolean.False)
            End Set
        End Property

        Public Property Width As Double
            Get
                Return Inner.ActualWidth
            End Get
            Set(value As Double)
                Inner.Width = New DataGridLength(value)
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return Inner.Visibility = Visibility.Visible
            End Get
            Set(value As Boolean)
                Inner.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
            End Set
        End Property

        ''' <summary>Makes this the current column of the focused row.</summary>
        Public Sub Focus()
            If Owner IsNot Nothing Then Owner.CurrentColumn = Me
        End Sub
    End Class

    ''' <summary>The columns of a grid; a field name finds its column, or Nothing.</summary>
    Public Class GridColumnCollection
        Inherits ObjectModel.ObservableCollection(Of GridColumn)

        Default Public Overloads ReadOnly Property Item(fieldName As String) As GridColumn
            Get
                Return Me.FirstOrDefault(Function(c) String.Equals(c.FieldName, fieldName, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Class GridCell
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn

        Public Sub New(rowHandle As Integer, column As GridColumn)
            Me.RowHandle = rowHandle
            Me.Column = column
        End Sub
    End Class

    Public Class GridSummaryItem
        Public Property FieldName As String
        Public Property SummaryType As SummaryItemType
        Public Property Value As Object
    End Class

    Public Class GridSummaryItemCollection
        Inherits ObjectModel.Collection(Of GridSummaryItem)

        Public Overloads Function Add(summaryType As SummaryItemType, fieldName As String) As GridSummaryItem
            Dim item As New GridSummaryItem With {.SummaryType = summaryType, .FieldName = fieldName}
            Add(item)
            Return item
        End Function
    End Class

    ''' <summary>What lies under a point of the grid.</summary>
    Public Class TableViewHitInfo
        Public ReadOnly Property InRowCell As Boolean
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property RowHandle As Integer

        Public Sub New(inRowCell As Boolean, column As GridColumn, rowHandle As Integer)
            Me.InRowCell = inRowCell
            Me.Column = column
            Me.RowHandle = rowHandle
        End Sub
    End Class

    ''' <summary>The editor of the cell being edited: its value.</summary>
    Public Class GridCellEditor
        Friend ReadOnly Element As FrameworkElement
        Friend ReadOnly ValueProperty As DependencyProperty

        Friend Sub New(element As FrameworkElement, valueProperty As DependencyProperty)
            Me.Element = element
            Me.ValueProperty = valueProperty
        End Sub

        Public ReadOnly Property IsEditorActive As Boolean = True

        Public Property EditValue As Object
            Get
                Return Element.GetValue(ValueProperty)
            End Get
            Set(value As Object)
                Element.SetValue(ValueProperty, value)
            End Set
        End Property
    End Class

    ''' <summary>What a cell template shows: the cell's value and display text.</summary>
    Public Class GridCellData
        Public Property Value As Object
        Public Property DisplayText As String
    End Class

    ''' <summary>The DataGrid column of a grid column: shows the display text or the column's cell template, edits through the editor of the EditSettings.</summary>
    Friend Class GridDataColumn
        Inherits DataGridColumn

        Private Shared ReadOnly DefaultTemplate As DataTemplate = MakeDefaultTemplate()
        Friend ReadOnly Column As GridColumn

        Friend Sub New(column As GridColumn)
            Me.Column = column
        End Sub

        Private Shared Function MakeDefaultTemplate() As DataTemplate
            Dim text As New FrameworkElementFactory(GetType(TextBlock))
            text.SetBinding(TextBlock.TextProperty, New Binding("DisplayText"))
            text.SetValue(FrameworkElement.MarginProperty, New Thickness(2, 0, 2, 0))
            Return New DataTemplate With {.VisualTree = text}
        End Function

        Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Dim presenter As New ContentPresenter With {.ContentTemplate = If(Column.CellTemplate, DefaultTemplate)}
            Dim grid = Column.Owner
            If grid Is Nothing OrElse dataItem Is Nothing OrElse dataItem Is CollectionView.NewItemPlaceholder Then Return presenter
            If Column.UnboundType <> UnboundColumnType.Bound OrElse String.IsNullOrEmpty(Column.FieldName) Then
                presenter.Content = grid.MakeCellData(Column, dataItem, grid.GetValue(Column, dataItem))
            Else
                Dim bind As New MultiBinding With {.Converter = New CellDataConverter(grid, Column), .Mode = BindingMode.OneWay}
                bind.Bindings.Add(New Binding(Column.FieldName) With {.Mode = BindingMode.OneWay})
                bind.Bindings.Add(New Binding())
                presenter.SetBinding(ContentPresenter.ContentProperty, bind)
            End If
            Return presenter
        End Function

        Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Dim editor As FrameworkElement
            Dim valueProperty As DependencyProperty
            If Column.EditSettings IsNot Nothing Then
                editor = Column.EditSettings.CreateEditor()
                valueProperty = Column.EditSettings.ValueProperty
            ElseIf Column.FieldType Is GetType(Boolean) Then
                editor = New CheckBox With {.HorizontalAlignment = HorizontalAlignment.Center}
                valueProperty = CheckBox.IsCheckedProperty
            Else
                editor = New TextBox With {.BorderThickness = New Thickness(0)}
                valueProperty = TextBox.TextProperty
            End If
            If Not String.IsNullOrEmpty(Column.FieldName) AndAlso Column.UnboundType = UnboundColumnType.Bound Then
                editor.SetBinding(valueProperty, New Binding(Column.FieldName) With {.Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.Explicit, .ValidatesOnExceptions = True})
            End If
            If Column.Owner IsNot Nothing Then Column.Owner.View.ActiveEditor = New GridCellEditor(editor, valueProperty)
            Return editor
        End Function

        Protected Overrides Function PrepareCellForEdit(editingElement As FrameworkElement, editingEventArgs As RoutedEventArgs) As Object
            editingElement.Focus()
            Return Nothing
        End Function

        Protected Overrides Function CommitCellEdit(editingElement As FrameworkElement) As Boolean
            Dim grid = Column.Owner
            Dim editor = If(grid Is Nothing, Nothing, grid.View.ActiveEditor)
            If editor IsNot Nothing AndAlso editor.Element Is editingElement Then
                Dim expression = editingElement.GetBindingExpression(editor.ValueProperty)
                Dim row = editingElement.DataContext
                If expression IsNot Nothing Then
                    Dim oldValue = grid.GetValue(Column, row)
                    expression.UpdateSource()
                    If expression.HasError Then Return False
                    Dim newValue = grid.GetValue(Column, row)
                    grid.View.ActiveEditor = Nothing
                    If Not Equals(oldValue, newValue) Then grid.View.RaiseCellValueChanged(New CellValueChangedEventArgs(row, grid.GetRowHandle(row), Column, newValue, oldValue))
                End If
                grid.View.ActiveEditor = Nothing
            End If
            Return True
        End Function

        Protected Overrides Sub CancelCellEdit(editingElement As FrameworkElement, uneditedValue As Object)
            If Column.Owner IsNot Nothing Then Column.Owner.View.ActiveEditor = Nothing
        End Sub

        Private Class CellDataConverter
            Implements IMultiValueConverter

            Private ReadOnly GridValue As GridControl
            Private ReadOnly Column As GridColumn

            Public Sub New(grid As GridControl, column As GridColumn)
                Me.GridValue = grid
                Me.Column = column
            End Sub

            Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
                Dim value = If(values(0) Is DependencyProperty.UnsetValue, Nothing, values(0))
                Return GridValue.MakeCellData(Column, values(1), value)
            End Function

            Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
                Throw New NotSupportedException()
            End Function
        End Class
    End Class

#End Region

    ''' <summary>The settings and the cell-level work of a grid's table.</summary>
    Public Class TableView
        Inherits FrameworkContentElement

        Friend GridValue As GridControl
        Friend ActiveEditorValue As GridCellEditor

        Public Event CellValueChanged As EventHandler(Of CellValueChangedEventArgs)
        Public Event InitNewRow As EventHandler(Of InitNewRowEventArgs)
        Public Event ColumnHeaderClick As EventHandler(Of ColumnHeaderClickEventArgs)
        Public Shadows Event PreviewKeyDown As KeyEventHandler
        Public Shadows Event PreviewMouseLeftButtonDown As MouseButtonEventHandler
        Public Shadows Event PreviewMouseLeftButtonUp As MouseButtonEventHandler

        ''' <summary>
        ''' From here to IsColumnMenuEnabled, every setting except ShowIndicator is only stored,
        ''' because nothing in this stub reads it. So no group panel, auto-width, row-only
        ''' navigation, auto-filter row, fixed summary, column filtering, grouping or column menu
        ''' appears, all of which DevExpress's TableView provides when they are switched on.
        ''' </summary>
        Public Property ShowGroupPanel As Boolean = True
        Public Property AutoWidth As Boolean
        Public Property NavigationStyle As GridViewNavigationStyle = GridViewNavigationStyle.Cell
        Public Property ShowIndicator As Boolean = True
        Public Property EditorShowMode As Core.EditorShowMode
        Public Property BestFitMode As Core.BestFitMode
        Public Property EditorButtonShowMode As EditorButtonShowMode
        Public Property ScrollAnimationMode As ScrollAnimationMode
        Public Property AllowScrollAnimation As Boolean
        Public Property AllowPerPixelScrolling As Boolean
        Public Property AllowCascadeUpdate As Boolean
        Public Property AllowHorizontalScrollingVirtualization As Boolean
        Public Property ShowAutoFilterRow As Boolean
        Public Property ShowFixedTotalSummary As Boolean
        Public Property AllowBandMoving As Boolean
        Public Property AllowColumnFiltering As Boolean
        Public Property AllowFilterEditor As Boolean
        Public Property AllowFixedColumnMenu As Boolean
        Public Property AllowGrouping As Boolean
        Public Property IsColumnMenuEnabled As Boolean

        Private AllowEditingValue As Boolean = True
        Private NewItemRowPositionValue As NewItemRowPosition
        Private AlternateRowBackgroundValue As Brush
        Private ShowTotalSummaryValue As Boolean
        Private AllowColumnMovingValue As Boolean = True

        ''' <summary>The grid that shows this view.</summary>
        Public ReadOnly Property Grid As GridControl
            Get
                Return GridValue
            End Get
        End Property

        Public Property AllowEditing As Boolean
            Get
                Return AllowEditingValue
            End Get
            Set(value As Boolean)
                AllowEditingValue = value
                Apply()
            End Set
        End Property

        Public Property NewItemRowPosition As NewItemRowPosition
            Get
                Return NewItemRowPositionValue
            End Get
            Set(value As NewItemRowPosition)
                NewItemRowPositionValue = value
                Apply()
            End Set
        End Property

        Public Property AlternateRowBackground As Brush
            Get
                Return AlternateRowBackgroundValue
            End Get
            Set(value As Brush)
                AlternateRowBackgroundValue = value
                Apply()
            End Set
        End Property

        Public Property ShowTotalSummary As Boolean
            Get
                Return ShowTotalSummaryValue
            End Get
            Set(value As Boolean)
                ShowTotalSummaryValue = value
                GridValue?.UpdateTotalSummary()
            End Set
        End Property

        Public Property AllowColumnMoving As Boolean
            Get
                Return AllowColumnMovingValue
            End Get
            Set(value As Boolean)
                AllowColumnMovingValue = value
                Apply()
            End Set
        End Property

        Friend Sub Apply()
            If GridValue Is Nothing Then Return
            GridValue.Inner.IsReadOnly = Not AllowEditingValue
            GridValue.Inner.CanUserAddRows = AllowEditingValue AndAlso NewItemRowPositionValue <> NewItemRowPosition.None
            GridValue.Inner.AlternatingRowBackground = AlternateRowBackgroundValue
            GridValue.Inner.CanUserReorderColumns = AllowColumnMovingValue
            ' ShowIndicator is read only here, and Apply runs only when the grid is initialized or
            ' the view is attached, or when AllowEditing, NewItemRowPosition,
            ' AlternateRowBackground or AllowColumnMoving is set. Changing ShowIndicator at run
            ' time therefore has no effect until one of those happens, unlike DevExpress, where
            ' the indicator follows the property at once.
            GridValue.Inner.HeadersVisibility = If(ShowIndicator, DataGridHeadersVisibility.All, DataGridHeadersVisibility.Column)
            If ContextMenu IsNot Nothing Then GridValue.Inner.ContextMenu = ContextMenu
        End Sub

        ''' <summary>The editor of the cell being edited, or Nothing.</summary>
        Public Property ActiveEditor As GridCellEditor
            Get
                Return ActiveEditorValue
            End Get
            Friend Set(value As GridCellEditor)
                ActiveEditorValue = value
            End Set
        End Property

        Public ReadOnly Property VisibleColumns As IList(Of GridColumn)
            Get
                If GridValue Is Nothing Then Return New List(Of GridColumn)
                Return GridValue.Columns.Where(Function(c) c.Visible).OrderBy(Function(c) c.Inner.DisplayIndex).ToList()
            End Get
        End Property

        ''' <summary>The visible index of the focused row; GridControl.NewItemRowHandle for the new-item row.</summary>
        Public Property FocusedRowHandle As Integer
            Get
                Return If(GridValue Is Nothing, GridControl.InvalidRowHandle, GridValue.GetRowHandle(GridValue.Inner.CurrentItem))
            End Get
            Set(value As Integer)
                If GridValue Is Nothing Then Return
                Dim row = GridValue.GetRow(value)
                If row Is Nothing Then Return
                Dim column = If(GridValue.Inner.CurrentColumn, GridValue.Inner.Columns.FirstOrDefault())
                If column IsNot Nothing Then GridValue.Inner.CurrentCell = New DataGridCellInfo(row, column)
                GridValue.Inner.ScrollIntoView(row)
            End Set
        End Property

        Public Sub MoveFirstRow()
            FocusedRowHandle = 0
        End Sub

        Public Sub MoveLastRow()
            FocusedRowHandle = GridValue.VisibleRowCount - 1
        End Sub

        Public Sub MovePrevRow()
            If FocusedRowHandle > 0 Then FocusedRowHandle -= 1
        End Sub

        Public Sub MoveNextRow()
            If FocusedRowHandle >= 0 AndAlso FocusedRowHandle < GridValue.VisibleRowCount - 1 Then FocusedRowHandle += 1
        End Sub

        Public Sub MoveFocusedRow(visibleIndex As Integer)
            FocusedRowHandle = visibleIndex
        End Sub

        Public Function GetSelectedCells() As IList(Of GridCell)
            If GridValue Is Nothing Then Return New List(Of GridCell)
            Return GridValue.Inner.SelectedCells.Where(Function(c) c.IsValid AndAlso TypeOf c.Column Is GridDataColumn AndAlso c.Item IsNot CollectionView.NewItemPlaceholder).
                Select(Function(c) New GridCell(GridValue.GetRowHandle(c.Item), CType(c.Column, GridDataColumn).Column)).ToList()
        End Function

        Public Sub SelectCell(rowHandle As Integer, column As GridColumn)
            SelectCells(rowHandle, column, rowHandle, column)
        End Sub

        ''' <summary>Selects the cells from one corner to the other.</summary>
        Public Sub SelectCells(startRowHandle As Integer, startColumn As GridColumn, endRowHandle As Integer, endColumn As GridColumn)
            If GridValue Is Nothing OrElse startColumn Is Nothing OrElse endColumn Is Nothing Then Return
            Dim columns = VisibleColumns
            Dim first = Math.Min(columns.IndexOf(startColumn), columns.IndexOf(endColumn))
            Dim last = Math.Max(columns.IndexOf(startColumn), columns.IndexOf(endColumn))
            For handle = Math.Min(startRowHandle, endRowHandle) To Math.Max(startRowHandle, endRowHandle)
                Dim row = GridValue.GetRow(handle)
                If row Is Nothing Then Continue For
                For index = Math.Max(first, 0) To last
                    Dim cell As New DataGridCellInfo(row, columns(index).Inner)
                    If GridValue.Inner.SelectionUnit = DataGridSelectionUnit.FullRow Then
                        If Not GridValue.Inner.SelectedItems.Contains(row) Then GridValue.Inner.SelectedItems.Add(row)
                    ElseIf Not GridValue.Inner.SelectedCells.Contains(cell) Then
                        GridValue.Inner.SelectedCells.Add(cell)
                    End If
                Next
            Next
        End Sub

        Public Function CalcHitInfo(element As DependencyObject) As TableViewHitInfo
            Dim cell = Core.Native.LayoutHelper.FindParentObject(Of DataGridCell)(element)
            Dim column = If(cell Is Nothing, Nothing, TryCast(cell.Column, GridDataColumn))
            If column Is Nothing Then Return New TableViewHitInfo(False, Nothing, GridControl.InvalidRowHandle)
            Return New TableViewHitInfo(True, column.Column, GridValue.GetRowHandle(cell.DataContext))
        End Function

        Public Sub ShowEditor()
            GridValue?.Inner.BeginEdit()
        End Sub

        Public Sub CloseEditor()
            GridValue?.Inner.CommitEdit(DataGridEditingUnit.Cell, True)
        End Sub

        Public Sub CommitEditing()
            GridValue?.Inner.CommitEdit(DataGridEditingUnit.Row, True)
        End Sub

        Public Sub DeleteRow(rowHandle As Integer)
            Dim row = GridValue?.GetRow(rowHandle)
            If TypeOf row Is System.Data.DataRowView Then
                CType(row, System.Data.DataRowView).Delete()
            ElseIf row IsNot Nothing AndAlso TypeOf GridValue.ItemsSource Is IList Then
                CType(GridValue.ItemsSource, IList).Remove(row)
                GridValue.RefreshData()
            End If
        End Sub

        ''' <summary>Sizes each column to its cells.</summary>
        Public Sub BestFitColumns()
            If GridValue Is Nothing Then Return
            For Each column In GridValue.Inner.Columns
                column.Width = DataGridLength.Auto
            Next
        End Sub

        Public ReadOnly Property ActualShowSearchPanel As Boolean
            Get
                Return GridValue IsNot Nothing AndAlso GridValue.SearchBox.Visibility = Visibility.Visible
            End Get
        End Property

        ''' <summary>Shows the search box, which keeps the rows whose cells contain its text.</summary>
        Public Sub ShowSearchPanel(moveFocus As Boolean)
            If GridValue Is Nothing Then Return
            GridValue.SearchBox.Visibility = Visibility.Visible
            If moveFocus Then GridValue.SearchBox.Focus()
        End Sub

        Public Sub HideSearchPanel()
            If GridValue Is Nothing Then Return
            GridValue.SearchBox.Text = ""
            GridValue.SearchBox.Visibility = Visibility.Collapsed
        End Sub

        Friend Sub RaiseCellValueChanged(e As CellValueChangedEventArgs)
            RaiseEvent CellValueChanged(Me, e)
            GridValue.UpdateTotalSummary()
        End Sub

        Friend Sub RaiseInitNewRow(e As InitNewRowEventArgs)
            RaiseEvent InitNewRow(Me, e)
        End Sub

        Friend Sub RaiseColumnHeaderClick(e As ColumnHeaderClickEventArgs)
            RaiseEvent ColumnHeaderClick(Me, e)
        End Sub

        Friend Sub RaisePreviewKeyDown(e As KeyEventArgs)
            RaiseEvent PreviewKeyDown(Me, e)
        End Sub

        Friend Sub RaisePreviewMouseLeftButtonDown(e As MouseButtonEventArgs)
            RaiseEvent PreviewMouseLeftButtonDown(Me, e)
        End Sub

        Friend Sub RaisePreviewMouseLeftButtonUp(e As MouseButtonEventArgs)
            RaiseEvent PreviewMouseLeftButtonUp(Me, e)
        End Sub
    End Class

    ''' <summary>A table of the rows of its ItemsSource.</summary>
    Public Class GridControl
        Inherits ContentControl

        Public Const InvalidRowHandle As Integer = Integer.MinValue
        Public Const NewItemRowHandle As Integer = Integer.MinValue + 1

        Friend ReadOnly Inner As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Extended, .ClipboardCopyMode = DataGridClipboardCopyMode.ExcludeHeader}
        Friend ReadOnly SearchBox As New TextBox With {.Visibility = Visibility.Collapsed, .Margin = New Thickness(0, 0, 0, 2)}
        Private ReadOnly SummaryText As New TextBlock With {.Visibility = Visibility.Collapsed, .Margin = New Thickness(2), .TextWrapping = TextWrapping.Wrap}
        Private ViewValue As TableView
        Private SelectionModeValue As MultiSelectMode = MultiSelectMode.Row
        Private LastSelectedItem As Object
        Private ItemsSourceValue As Object

        Public Event CustomColumnDisplayText As EventHandler(Of CustomColumnDisplayTextEventArgs)
        Public Event CustomUnboundColumnData As EventHandler(Of GridColumnDataEventArgs)
        Public Event CustomSummary As EventHandler(Of CustomSummaryEventArgs)
        Public Event SelectedItemChanged As EventHandler(Of SelectedItemChangedEventArgs)
        Public Event SelectionChanged As EventHandler(Of GridSelectionChangedEventArgs)

        Public ReadOnly Property Columns As New GridColumnCollection
        Public ReadOnly Property TotalSummary As New GridSummaryItemCollection
        Public Property AutoGenerateColumns As AutoGenerateColumnsMode = AutoGenerateColumnsMode.AddNew

        Public Sub New()
            Dim panel As New DockPanel
            DockPanel.SetDock(SearchBox, Dock.Top)
            DockPanel.SetDock(SummaryText, Dock.Bottom)
            panel.Children.Add(SearchBox)
            panel.Children.Add(SummaryText)
            panel.Children.Add(Inner)
            Content = panel
            View = New TableView
            SelectionMode = MultiSelectMode.Row
            AddHandler Columns.CollectionChanged, AddressOf Columns_CollectionChanged
            AddHandler SearchBox.TextChanged, Sub() ApplySearch()
            AddHandler Inner.SelectedCellsChanged, Sub() OnSelectionChanged()
            AddHandler Inner.SelectionChanged, Sub(sender, e) If e.OriginalSource Is Inner Then OnSelectionChanged()
            AddHandler Inner.CurrentCellChanged, Sub() OnSelectionChanged()
            AddHandler Inner.InitializingNewItem, Sub(sender, e) View.RaiseInitNewRow(New InitNewRowEventArgs(GetRowHandle(e.NewItem)))
            ' ColumnHeaderClick is raised only through the DataGrid's Sorting event. That event
            ' needs a SortMemberPath, so a column with no field or an unbound column never raises
            ' it here, while DevExpress raises it for a click on any header. Setting Handled in
            ' the handler cancels the sort.
            AddHandler Inner.Sorting,
                Sub(sender, e)
                    Dim column = TryCast(e.Column, GridDataColumn)
                    If column Is Nothing Then Return
                    Dim args As New ColumnHeaderClickEventArgs(column.Column)
                    View.RaiseColumnHeaderClick(args)
                    e.Handled = args.Handled
                End Sub
            AddHandler Inner.PreviewKeyDown, Sub(sender, e) View.RaisePreviewKeyDown(e)
            AddHandler Inner.PreviewMouseLeftButtonDown, Sub(sender, e) View.RaisePreviewMouseLeftButtonDown(e)
            AddHandler Inner.PreviewMouseLeftButtonUp, Sub(sender, e) View.RaisePreviewMouseLeftButtonUp(e)
        End Sub

        Public Property View As TableView
            Get
                Return ViewValue
            End Get
            Set(value As TableView)
                ViewValue = value
                If value IsNot Nothing Then
                    value.GridValue = Me
                    value.Apply()
                End If
            End Set
        End Property

        Protected Overrides Sub OnInitialized(e As EventArgs)
            MyBase.OnInitialized(e)
            View?.Apply()
        End Sub

        Public Property SelectionMode As MultiSelectMode
            Get
                Return SelectionModeValue
            End Get
            Set(value As MultiSelectMode)
                Unselect()
                SelectionModeValue = value
                Inner.SelectionUnit = If(value = MultiSelectMode.Cell, DataGridSelectionUnit.CellOrRowHeader, DataGridSelectionUnit.FullRow)
                Inner.SelectionMode = If(value = MultiSelectMode.None, DataGridSelectionMode.Single, DataGridSelectionMode.Extended)
            End Set
        End Property

        ''' <summary>The rows: a list, or a list source such as a DataTable.</summary>
        Public Property ItemsSource As Object
            Get
                Return ItemsSourceValue
            End Get
            Set(value As Object)
                ItemsSourceValue = value
                Inner.ItemsSource = If(TypeOf value Is IListSource, CType(value, IListSource).GetList(), TryCast(value, IEnumerable))
                GenerateColumns()
                ApplySearch()
                UpdateTotalSummary()
            End Set
        End Property

        ''' <summary>The rows that are selected, or that hold selected cells.</summary>
        Public ReadOnly Property SelectedItems As IList
            Get
                ' Each read builds a new snapshot of the selected rows, so a list fetched earlier
                ' does not follow later selection changes. DevExpress's SelectedItems, by
                ' contrast, stays in step with the selection.
                Return New SelectedRowList(Me)
            End Get
        End Property

        Public Property SelectedItem As Object
            Get
                If SelectionModeValue = MultiSelectMode.Cell Then Return If(Inner.CurrentItem Is CollectionView.NewItemPlaceholder, Nothing, Inner.CurrentItem)
                Return Inner.SelectedItem
            End Get
            Set(value As Object)
                If SelectionModeValue = MultiSelectMode.Cell Then
                    CurrentItem = value
                Else
                    Inner.SelectedItem = value
                    CurrentItem = value
                End If
            End Set
        End Property

        Public Property CurrentItem As Object
            Get
                Return Inner.CurrentItem
            End Get
            Set(value As Object)
                Dim column = If(Inner.CurrentColumn, Inner.Columns.FirstOrDefault())
                If value IsNot Nothing AndAlso column IsNot Nothing Then Inner.CurrentCell = New DataGridCellInfo(value, column)
            End Set
        End Property

        Public Property CurrentColumn As GridColumn
            Get
                Dim column = TryCast(Inner.CurrentColumn, GridDataColumn)
                Return If(column Is Nothing, VisibleColumnOrNothing(0), column.Column)
            End Get
            Set(value As GridColumn)
                If value Is Nothing Then Return
                Dim row = If(Inner.CurrentItem, GetRow(0))
                If row IsNot Nothing Then Inner.CurrentCell = New DataGridCellInfo(row, value.Inner) Else Inner.CurrentColumn = value.Inner
            End Set
        End Property

        Friend Sub Unselect()
            If Inner.SelectionUnit = DataGridSelectionUnit.FullRow Then Inner.UnselectAll() Else Inner.UnselectAllCells()
        End Sub

        Private Function VisibleColumnOrNothing(index As Integer) As GridColumn
            Dim columns = View.VisibleColumns
            Return If(index < columns.Count, columns(index), Nothing)
        End Function

        Public ReadOnly Property VisibleRowCount As Integer
            Get
                Return Inner.Items.Cast(Of Object).Count(Function(i) i IsNot CollectionView.NewItemPlaceholder)
            End Get
        End Property

#Region "Rows and cells"

        ''' <summary>The row shown at that handle (its visible index), or Nothing.</summary>
        Public Function GetRow(rowHandle As Integer) As Object
            If rowHandle < 0 OrElse rowHandle >= Inner.Items.Count Then Return Nothing
            Dim row = Inner.Items(rowHandle)
            Return If(row Is CollectionView.NewItemPlaceholder, Nothing, row)
        End Function

        Friend Function GetRowHandle(row As Object) As Integer
            If row Is Nothing Then Return InvalidRowHandle
            If row Is CollectionView.NewItemPlaceholder Then Return NewItemRowHandle
            Dim index = Inner.Items.IndexOf(row)
            Return If(index < 0, InvalidRowHandle, index)
        End Function

        ''' <summary>
        ''' DevExpress maps between handles and visible indexes, which differ once rows are grouped.
        ''' Both of these functions give back their argument unchanged.
        ''' </summary>
        Public Function GetRowHandleByVisibleIndex(visibleIndex As Integer) As Integer
            Return visibleIndex
        End Function

        Public Function GetRowVisibleIndexByHandle(rowHandle As Integer) As Integer
            Return rowHandle
        End Function

        ''' <summary>The handle of the row at that index of the ItemsSource.</summary>
        Public Function GetRowHandleByListIndex(listIndex As Integer) As Integer
            Dim row = SourceRow(listIndex)
            Return If(row Is Nothing, InvalidRowHandle, GetRowHandle(row))
        End Function

        Private Function SourceRow(listIndex As Integer) As Object
            Dim list = TryCast(Inner.ItemsSource, IList)
            If list IsNot Nothing Then Return If(listIndex >= 0 AndAlso listIndex < list.Count, list(listIndex), Nothing)
            Return If(Inner.ItemsSource Is Nothing, Nothing, Inner.ItemsSource.Cast(Of Object).ElementAtOrDefault(listIndex))
        End Function

        Private Function ListIndex(row As Object) As Integer
            Dim list = TryCast(Inner.ItemsSource, IList)
            If list IsNot Nothing Then Return list.IndexOf(row)
            Return -1
        End Function

        Public Function GetSelectedRowHandles() As Integer()
            Return SelectedRows().Select(Function(r) GetRowHandle(r)).Where(Function(h) h >= 0).OrderBy(Function(h) h).ToArray()
        End Function

        Friend Function SelectedRows() As List(Of Object)
            Dim rows As IEnumerable(Of Object) = If(Inner.SelectionUnit = DataGridSelectionUnit.FullRow, Inner.SelectedItems.Cast(Of Object), Inner.SelectedCells.Select(Function(c) c.Item))
            Return rows.Where(Function(r) r IsNot Nothing AndAlso r IsNot CollectionView.NewItemPlaceholder).Distinct().ToList()
        End Function

        Public Function GetCellValue(rowHandle As Integer, fieldName As String) As Object
            Dim row = GetRow(rowHandle)
            Dim column = Columns(fieldName)
            If column IsNot Nothing Then Return GetValue(column, row)
            Return GetFieldValue(row, fieldName)
        End Function

        Public Function GetFocusedRowCellValue(fieldName As String) As Object
            Return GetCellValue(View.FocusedRowHandle, fieldName)
        End Function

        Public Sub SetCellValue(rowHandle As Integer, column As GridColumn, value As Object)
            SetCellValue(rowHandle, column.FieldName, value)
        End Sub

        Public Sub SetCellValue(rowHandle As Integer, fieldName As String, value As Object)
            SetFieldValue(GetRow(rowHandle), fieldName, value)
        End Sub

        Public Sub SetFocusedRowCellValue(fieldName As String, value As Object)
            SetCellValue(View.FocusedRowHandle, fieldName, value)
        End Sub

        Public Function GetFocusedRowCellValue(column As GridColumn) As Object
            Return GetFocusedRowCellValue(column.FieldName)
        End Function

        Public Sub SetFocusedRowCellValue(column As GridColumn, value As Object)
            SetFocusedRowCellValue(column.FieldName, value)
        End Sub

        ''' <summary>The value of a column in a row: the field's value, or for an unbound column what CustomUnboundColumnData gives.</summary>
        Friend Overloads Function GetValue(column As GridColumn, row As Object) As Object
            If row Is Nothing Then Return Nothing
            If column.UnboundType <> UnboundColumnType.Bound Then
                ' Only reads are raised, with IsGetData set to True. An edit of an unbound cell is
                ' bound to nothing and never comes back through CustomUnboundColumnData, which
                ' DevExpress raises with IsSetData so the handler can store the value. For an
                ' ItemsSource that is not an IList, ListSourceRowIndex is -1 here.
                Dim args As New GridColumnDataEventArgs(column, ListIndex(row), True, Nothing)
                RaiseEvent CustomUnboundColumnData(Me, args)
                Return args.Value
            End If
            Return GetFieldValue(row, column.FieldName)
        End Function

        Private Shared Function GetFieldValue(row As Object, fieldName As String) As Object
            If row Is Nothing OrElse String.IsNullOrEmpty(fieldName) Then Return Nothing
            Dim prop = TypeDescriptor.GetProperties(row).Find(fieldName, True)
            If prop Is Nothing Then Return Nothing
            Return prop.GetValue(row)
        End Function

        Private Sub SetFieldValue(row As Object, fieldName As String, value As Object)
            If row Is Nothing Then Return
            Dim prop = TypeDescriptor.GetProperties(row).Find(fieldName, True)
            If prop Is Nothing Then Return
            Dim target = If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            If value IsNot Nothing AndAlso Not target.IsInstanceOfType(value) AndAlso target IsNot GetType(Object) Then
                value = If(TypeOf value Is String AndAlso CStr(value) = "", CObj(Nothing), TypeDescriptor.GetConverter(target).ConvertFrom(Nothing, CultureInfo.CurrentCulture, value))
            End If
            If value Is Nothing AndAlso TypeOf row Is System.Data.DataRowView Then value = DBNull.Value
            prop.SetValue(row, value)
        End Sub

        ''' <summary>What a cell shows: its value and its display text, after CustomColumnDisplayText.</summary>
        Friend Function MakeCellData(column As GridColumn, row As Object, value As Object) As GridCellData
            If TypeOf value Is DBNull Then value = Nothing
            Dim format = If(column.EditSettings Is Nothing, Nothing, column.EditSettings.DisplayFormat)
            Dim text As String
            If value Is Nothing Then
                text = ""
            ElseIf format IsNot Nothing AndAlso TypeOf value Is IFormattable Then
                text = CType(value, IFormattable).ToString(format, CultureInfo.CurrentCulture)
            Else
                text = Convert.ToString(value, CultureInfo.CurrentCulture)
            End If
            Dim args As New CustomColumnDisplayTextEventArgs(column, GetRowHandle(row), value, text)
            RaiseEvent CustomColumnDisplayText(Me, args)
            Return New GridCellData With {.Value = value, .DisplayText = args.DisplayText}
        End Function

        Public Sub RefreshData()
            Inner.Items.Refresh()
            UpdateTotalSummary()
        End Sub

        ''' <summary>
        ''' The rowHandle argument is ignored: every row is refreshed and the total summary is
        ''' recomputed, whereas DevExpress refreshes only the given row.
        ''' </summary>
        Public Sub RefreshRow(rowHandle As Integer)
            RefreshData()
        End Sub

        ''' <summary>Changes of the data are shown at EndDataUpdate.</summary>
        Public Sub BeginDataUpdate()
        End Sub

        Public Sub EndDataUpdate()
            RefreshData()
        End Sub

        Public Sub SelectAll()
            Inner.SelectAll()
        End Sub

        Public Sub CopyToClipboard()
            ApplicationCommands.Copy.Execute(Nothing, Inner)
        End Sub

#End Region

#Region "Columns"

        ''' <summary>Makes the columns of the ItemsSource's fields, as AutoGenerateColumns says.</summary>
        Private Sub GenerateColumns()
            Dim fields = SourceFields()
            If AutoGenerateColumns = AutoGenerateColumnsMode.None Then Return
            If AutoGenerateColumns = AutoGenerateColumnsMode.RemoveOld Then
                For Each old In Columns.ToList()
                    Columns.Remove(old)
                Next
            End If
            For Each field In fields
                Dim column = Columns(field.Key)
                If column Is Nothing Then
                    column = New GridColumn With {.FieldName = field.Key}
                    Columns.Add(column)
                End If
                column.FieldType = field.Value
            Next
        End Sub

        Private Function SourceFields() As List(Of KeyValuePair(Of String, Type))
            Dim result As New List(Of KeyValuePair(Of String, Type))
            Dim source = Inner.ItemsSource
            If source Is Nothing Then Return result
            Dim props As PropertyDescriptorCollection
            If TypeOf source Is ITypedList Then
                props = CType(source, ITypedList).GetItemProperties(Nothing)
            Else
                Dim first = source.Cast(Of Object).FirstOrDefault()
                If first Is Nothing Then Return result
                props = TypeDescriptor.GetProperties(first)
            End If
            For Each prop As PropertyDescriptor In props
                result.Add(New KeyValuePair(Of String, Type)(prop.Name, If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)))
            Next
            Return result
        End Function

        Private Sub Columns_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            If e.OldItems IsNot Nothing Then
                For Each column As GridColumn In e.OldItems
                    Inner.Columns.Remove(column.Inner)
                    column.Owner = Nothing
                Next
            End If
            If e.NewItems IsNot Nothing Then
                For Each column As GridColumn In e.NewItems
                    Dim bound = Not String.IsNullOrEmpty(column.FieldName) AndAlso column.UnboundType = UnboundColumnType.Bound
                    column.Inner.ClipboardContentBinding = If(bound, New Binding(column.FieldName), Nothing)
                    ' A header click sorts by the field and raises ColumnHeaderClick.
                    column.Inner.SortMemberPath = If(bound, column.FieldName, Nothing)
                    Inner.Columns.Add(column.Inner)
                    column.Attach(Me)
                Next
            End If
        End Sub

        ''' <summary>Writes each column's field name, width, visibility and position.</summary>
        Public Sub SaveLayoutToXml(path As String)
            Using writer = XmlWriter.Create(path, New XmlWriterSettings With {.Indent = True})
                writer.WriteStartElement("GridLayout")
                For Each column In Columns
                    writer.WriteStartElement("Column")
                    writer.WriteAttributeString("FieldName", column.FieldName)
                    writer.WriteAttributeString("Width", column.Inner.ActualWidth.ToString(CultureInfo.InvariantCulture))
                    writer.WriteAttributeString("Visible", column.Visible.ToString())
                    writer.WriteAttributeString("Index", column.Inner.DisplayIndex.ToString(CultureInfo.InvariantCulture))
                    writer.WriteEndElement()
                Next
                writer.WriteEndElement()
            End Using
        End Sub

        ''' <summary>Gives the columns the widths, visibility and positions that SaveLayoutToXml wrote.</summary>
        Public Sub RestoreLayoutFromXml(path As String)
            Dim doc = XDocument.Load(path)
            For Each element In doc.Root.Elements("Column").OrderBy(Function(x) CInt(x.Attribute("Index")))
                Dim column = Columns(CStr(element.Attribute("FieldName")))
                If column Is Nothing Then Continue For
                column.Width = Double.Parse(CStr(element.Attribute("Width")), CultureInfo.InvariantCulture)
                column.Visible = Boolean.Parse(CStr(element.Attribute("Visible")))
                column.Inner.DisplayIndex = Math.Min(CInt(element.Attribute("Index")), Inner.Columns.Count - 1)
            Next
        End Sub

#End Region

#Region "Search, summary, selection"

        ''' <summary>Keeps the rows of which a visible cell's text contains the search text.</summary>
        Private Sub ApplySearch()
            Dim view = CollectionViewSource.GetDefaultView(Inner.ItemsSource)
            If view Is Nothing Then Return
            Dim text = SearchBox.Text.Trim()
            ' Only visible, bound columns with a field name are searched, and they are matched by
            ' their raw field values. The display text that a DisplayFormat or
            ' CustomColumnDisplayText produces is not searched, so text that appears only on
            ' screen is not found, unlike DevExpress's search panel.
            Dim fields = Columns.Where(Function(c) c.Visible AndAlso c.UnboundType = UnboundColumnType.Bound AndAlso Not String.IsNullOrEmpty(c.FieldName) AndAlso c.FieldType IsNot GetType(Byte())).ToList()
            Dim bindingView = TryCast(view, BindingListCollectionView)
            If bindingView IsNot Nothing Then
                If Not bindingView.CanCustomFilter Then Return
                Dim pattern = "'%" & text.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]") & "%'"
                bindingView.CustomFilter = If(text = "", Nothing, String.Join(" OR ", fields.Select(Function(c) "Convert([" & c.FieldName.Replace("]", "\]") & "], 'System.String') LIKE " & pattern)))
            ElseIf view.CanFilter Then
                view.Filter = If(text = "", Nothing, New Predicate(Of Object)(Function(row) fields.Any(Function(c) Convert.ToString(GetFieldValue(row, c.FieldName), CultureInfo.CurrentCulture).IndexOf(text, StringComparison.CurrentCultureIgnoreCase) >= 0)))
            End If
            UpdateTotalSummary()
        End Sub

        ''' <summary>Shows, while the view's ShowTotalSummary is on, the summaries of the shown rows.</summary>
        Friend Sub UpdateTotalSummary()
            SummaryText.Visibility = If(View IsNot Nothing AndAlso View.ShowTotalSummary, Visibility.Visible, Visibility.Collapsed)
            If SummaryText.Visibility <> Visibility.Visible Then Return
            Dim rows = Inner.Items.Cast(Of Object).Where(Function(r) r IsNot CollectionView.NewItemPlaceholder).ToList()
            Dim parts As New List(Of String)
            For Each item In TotalSummary
                item.Value = Summarize(item, rows)
                parts.Add(String.Format(CultureInfo.CurrentCulture, "{0} {1}: {2}", If(Columns(item.FieldName)?.HeaderCaption, item.FieldName), item.SummaryType, item.Value))
            Next
            SummaryText.Text = String.Join("   ", parts)
        End Sub

        Private Function Summarize(item As GridSummaryItem, rows As List(Of Object)) As Object
            If item.SummaryType = SummaryItemType.Count Then Return rows.Count
            Dim values = rows.Select(Function(r) GetFieldValue(r, item.FieldName)).Select(Function(v) If(TypeOf v Is DBNull, Nothing, v)).ToList()
            If item.SummaryType = SummaryItemType.Custom Then
                Dim args As New CustomSummaryEventArgs(item, CustomSummaryProcess.Start, Nothing, InvalidRowHandle, Nothing)
                RaiseEvent CustomSummary(Me, args)
                Dim total = args.TotalValue
                For index = 0 To rows.Count - 1
                    args = New CustomSummaryEventArgs(item, CustomSummaryProcess.Calculate, values(index), GetRowHandle(rows(index)), total)
                    RaiseEvent CustomSummary(Me, args)
                    total = args.TotalValue
                Next
                args = New CustomSummaryEventArgs(item, CustomSummaryProcess.Finalize, Nothing, InvalidRowHandle, total)
                RaiseEvent CustomSummary(Me, args)
                Return args.TotalValue
            End If
            Dim numbers = values.Where(Function(v) v IsNot Nothing AndAlso IsNumeric(v)).Select(Function(v) Convert.ToDouble(v, CultureInfo.CurrentCulture)).ToList()
            If numbers.Count = 0 Then Return Nothing
            Select Case item.SummaryType
                Case SummaryItemType.Sum : Return numbers.Sum()
                Case SummaryItemType.Min : Return numbers.Min()
                Case SummaryItemType.Max : Return numbers.Max()
                ' The average is rounded to two decimals, so rows with 1, 2 and 2 give 1.67 rather
                ' than 1.666…. DevExpress keeps the unrounded average and leaves rounding to the
                ' display format.
                Case SummaryItemType.Average : Return Math.Round(numbers.Average(), 2)
            End Select
            Return Nothing
        End Function

        Private Sub OnSelectionChanged()
            RaiseEvent SelectionChanged(Me, New GridSelectionChangedEventArgs)
            Dim selected = SelectedItem
            If Not Equals(selected, LastSelectedItem) Then
                LastSelectedItem = selected
                RaiseEvent SelectedItemChanged(Me, New SelectedItemChangedEventArgs)
            End If
        End Sub

        ''' <summary>The selected rows as a list: adding or removing a row selects or unselects it, or all its cells.</summary>
        Private Class SelectedRowList
            Inherits ObjectModel.Collection(Of Object)

            Private ReadOnly Grid As GridControl

            Public Sub New(grid As GridControl)
                MyBase.New(grid.SelectedRows())
                Me.Grid = grid
            End Sub

            Protected Overrides Sub ClearItems()
                MyBase.ClearItems()
                Grid.Unselect()
            End Sub

            Protected Overrides Sub InsertItem(index As Integer, item As Object)
                MyBase.InsertItem(index, item)
                If Grid.Inner.SelectionUnit = DataGridSelectionUnit.FullRow Then
                    Grid.Inner.SelectedItems.Add(item)
                Else
                    For Each column In Grid.Inner.Columns
                        Grid.Inner.SelectedCells.Add(New DataGridCellInfo(item, column))
                    Next
                End If
            End Sub

            Protected Overrides Sub RemoveItem(index As Integer)
                Dim item = Me(index)
                MyBase.RemoveItem(index)
                If Grid.Inner.SelectionUnit = DataGridSelectionUnit.FullRow Then
                    Grid.Inner.SelectedItems.Remove(item)
                Else
                    For Each cell In Grid.Inner.SelectedCells.Where(Function(c) Equals(c.Item, item)).ToList()
                        Grid.Inner.SelectedCells.Remove(cell)
                    Next
                End If
            End Sub
        End Class

#End Region

    End Class

End Namespace
