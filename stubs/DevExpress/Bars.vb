' Stand-in for DevExpress WPF, namespace DevExpress.Xpf.Bars: bar items are WPF buttons that keep their
' values and raise ItemClick, CheckedChanged, EditValueChanged and Opening as the program's code expects.
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings

Namespace DevExpress.Xpf.Bars

    Public Delegate Sub ItemClickEventHandler(sender As Object, e As ItemClickEventArgs)

    Public Class ItemClickEventArgs
        Inherits RoutedEventArgs

        Public ReadOnly Property Item As BarItem

        Public Sub New(item As BarItem)
            Me.Item = item
        End Sub
    End Class

    ''' <summary>A command button of a bar, ribbon group or popup menu.</summary>
    Public Class BarItem
        Inherits Button

        Public Shared ReadOnly GlyphProperty As DependencyProperty = DependencyProperty.Register("Glyph", GetType(ImageSource), GetType(BarItem))

        Public Event ItemClick As ItemClickEventHandler

        Public Property Glyph As ImageSource
            Get
                Return CType(GetValue(GlyphProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(GlyphProperty, value)
            End Set
        End Property

        Public Sub PerformClick()
            OnClick()
        End Sub

        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            RaiseItemClick()
        End Sub

        Protected Function HasItemClickHandlers() As Boolean
            Return ItemClickEvent IsNot Nothing
        End Function

        Protected Sub RaiseItemClick()
            RaiseEvent ItemClick(Me, New ItemClickEventArgs(Me))
        End Sub
    End Class

    Public Class BarButtonItem
        Inherits BarItem
    End Class

    ''' <summary>A bar item that keeps a checked state, toggled by each click.</summary>
    Public Class BarCheckItem
        Inherits BarItem

        Public Shared ReadOnly IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean?), GetType(BarCheckItem), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnIsCheckedChanged))

        Public Event CheckedChanged As ItemClickEventHandler

        Private Sub RaiseCheckedChanged(sender As Object, e As ItemClickEventArgs)
            RaiseEvent CheckedChanged(sender, e)
        End Sub

        Public Property IsChecked As Boolean?
            Get
                Return CType(GetValue(IsCheckedProperty), Boolean?)
            End Get
            Set(value As Boolean?)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property

        Protected Overrides Sub OnClick()
            IsChecked = Not (IsChecked = True)
            MyBase.OnClick()
        End Sub

        Private Shared Sub OnIsCheckedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim item = CType(d, BarCheckItem)
            item.FontWeight = If(CType(e.NewValue, Boolean?) = True, FontWeights.Bold, FontWeights.Normal)
            item.RaiseCheckedChanged(item, New ItemClickEventArgs(item))
        End Sub
    End Class

    Public Interface IPopupControl
        Sub ShowPopup(placementTarget As UIElement)
        Sub ClosePopup()
    End Interface

    ''' <summary>
    ''' A split button runs its own click action and opens its PopupControl: a click opens it when no
    ''' ItemClick handler is attached, a right click always does.
    ''' </summary>
    Public Class BarSplitButtonItem
        Inherits BarItem

        Private Shared ReadOnly ArrowTemplate As DataTemplate = MakeArrowTemplate()

        Public Property PopupControl As IPopupControl

        Public Sub New()
            ContentTemplate = ArrowTemplate
        End Sub

        ''' <summary>The content, then an arrow that opens the popup.</summary>
        Private Shared Function MakeArrowTemplate() As DataTemplate
            Dim root As New FrameworkElementFactory(GetType(StackPanel))
            root.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)
            Dim content As New FrameworkElementFactory(GetType(ContentPresenter))
            content.SetBinding(ContentPresenter.ContentProperty, New Binding())
            root.AppendChild(content)
            Dim arrow As New FrameworkElementFactory(GetType(TextBlock))
            arrow.SetValue(TextBlock.TextProperty, " ▾")
            arrow.AddHandler(UIElement.PreviewMouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf Arrow_MouseDown))
            root.AppendChild(arrow)
            Return New DataTemplate With {.VisualTree = root}
        End Function

        Private Shared Sub Arrow_MouseDown(sender As Object, e As MouseButtonEventArgs)
            Dim parent = TryCast(sender, DependencyObject)
            While parent IsNot Nothing AndAlso Not TypeOf parent Is BarSplitButtonItem
                parent = VisualTreeHelper.GetParent(parent)
            End While
            Dim item = TryCast(parent, BarSplitButtonItem)
            If item IsNot Nothing AndAlso item.PopupControl IsNot Nothing Then
                item.PopupControl.ShowPopup(item)
                e.Handled = True
            End If
        End Sub

        ''' <summary>
        ''' The handler check is taken before the base click raises ItemClick. In this stub, a click
        ''' with no ItemClick handler also opens the popup. In DevExpress, the main part of a split
        ''' button only raises ItemClick, and the popup opens from the arrow unless ActAsDropDown is
        ''' set.
        ''' </summary>
        Protected Overrides Sub OnClick()
            Dim own As Boolean = HasItemClickHandlers()
            MyBase.OnClick()
            If Not own AndAlso PopupControl IsNot Nothing Then PopupControl.ShowPopup(Me)
        End Sub

        Protected Overrides Sub OnMouseRightButtonUp(e As MouseButtonEventArgs)
            MyBase.OnMouseRightButtonUp(e)
            If PopupControl IsNot Nothing Then
                PopupControl.ShowPopup(Me)
                e.Handled = True
            End If
        End Sub
    End Class

    ''' <summary>A menu of bar items; Opening is raised before it opens and may cancel it.</summary>
    Public Class PopupMenu
        Inherits ContextMenu
        Implements IPopupControl

        Public Event Opening As CancelEventHandler

        Public Sub ShowPopup(placementTarget As UIElement) Implements IPopupControl.ShowPopup
            Me.PlacementTarget = placementTarget
            Placement = PlacementMode.Bottom
            IsOpen = True
        End Sub

        Public Sub ClosePopup() Implements IPopupControl.ClosePopup
            IsOpen = False
        End Sub

        ''' <summary>
        ''' In this stub, Opening is raised from OnOpened, so it fires after the menu is already
        ''' open, and a cancel closes it again. DevExpress raises Opening before the menu is shown,
        ''' so a cancelled menu never appears there.
        ''' </summary>
        Protected Overrides Sub OnOpened(e As RoutedEventArgs)
            Dim args As New CancelEventArgs
            RaiseEvent Opening(Me, args)
            If args.Cancel Then
                IsOpen = False
            Else
                MyBase.OnOpened(e)
            End If
        End Sub

        Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
            Return TypeOf item Is UIElement
        End Function

        Protected Overrides Sub OnPreviewMouseLeftButtonUp(e As MouseButtonEventArgs)
            MyBase.OnPreviewMouseLeftButtonUp(e)
            ' A clicked item closes the menu, as a menu item does.
            If TypeOf e.OriginalSource Is DependencyObject AndAlso Not TypeOf e.OriginalSource Is ContextMenu Then Dispatcher.BeginInvoke(Sub() ClosePopup())
        End Sub
    End Class

    ''' <summary>Any content shown as a drop-down.</summary>
    Public Class PopupControlContainer
        Inherits ContentControl
        Implements IPopupControl

        Private ReadOnly Popup As New Popup With {.StaysOpen = False, .Placement = PlacementMode.Bottom}

        Public Sub ShowPopup(placementTarget As UIElement) Implements IPopupControl.ShowPopup
            If Popup.Child Is Nothing Then Popup.Child = New Border With {.Child = Me, .Background = SystemColors.ControlBrush, .BorderBrush = SystemColors.ActiveBorderBrush, .BorderThickness = New Thickness(1)}
            Popup.PlacementTarget = placementTarget
            Popup.IsOpen = True
        End Sub

        Public Sub ClosePopup() Implements IPopupControl.ClosePopup
            Popup.IsOpen = False
        End Sub
    End Class

    ''' <summary>A bar item that hosts the editor its EditSettings describe, bound to EditValue.</summary>
    Public Class BarEditItem
        Inherits BarItem

        Public Shared ReadOnly EditValueProperty As DependencyProperty = DependencyProperty.Register("EditValue", GetType(Object), GetType(BarEditItem), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnEditValueChanged))
        Public Shared ReadOnly EditSettingsProperty As DependencyProperty = DependencyProperty.Register("EditSettings", GetType(BaseEditSettings), GetType(BarEditItem), New PropertyMetadata(Nothing, AddressOf OnEditSettingsChanged))

        Public Event EditValueChanged As EditValueChangedEventHandler

        Private Sub RaiseEditValueChanged(sender As Object, e As EditValueChangedEventArgs)
            RaiseEvent EditValueChanged(sender, e)
        End Sub

        Public Sub New()
            Focusable = False
            IsTabStop = False
        End Sub

        Public Property EditValue As Object
            Get
                Return GetValue(EditValueProperty)
            End Get
            Set(value As Object)
                SetValue(EditValueProperty, value)
            End Set
        End Property

        Public Property EditSettings As BaseEditSettings
            Get
                Return CType(GetValue(EditSettingsProperty), BaseEditSettings)
            End Get
            Set(value As BaseEditSettings)
                SetValue(EditSettingsProperty, value)
            End Set
        End Property

        Private Shared Sub OnEditValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim item = CType(d, BarEditItem)
            item.RaiseEditValueChanged(item, New EditValueChangedEventArgs(e.OldValue, e.NewValue))
        End Sub

        Private Shared Sub OnEditSettingsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim item = CType(d, BarEditItem)
            Dim settings = CType(e.NewValue, BaseEditSettings)
            Dim editor As FrameworkElement = If(settings Is Nothing, Nothing, settings.CreateEditor())
            If editor IsNot Nothing Then editor.SetBinding(settings.ValueProperty, New Binding("EditValue") With {.Source = item, .Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
            item.Content = editor
        End Sub
    End Class

    ''' <summary>A picture item of a gallery; Hint is its tool tip.</summary>
    Public Class GalleryItem
        Inherits Button

        Public Property Glyph As ImageSource
            Get
                Return CType(Content, Image)?.Source
            End Get
            Set(value As ImageSource)
                Content = New Image With {.Source = value, .Width = 32, .Height = 32}
            End Set
        End Property

        Public Property Hint As Object
            Get
                Return ToolTip
            End Get
            Set(value As Object)
                ToolTip = value
            End Set
        End Property
    End Class

    Public Class GalleryItemGroup
        Inherits ItemsControl

        Public Sub New()
            ItemsPanel = New ItemsPanelTemplate(New FrameworkElementFactory(GetType(WrapPanel)))
        End Sub
    End Class

End Namespace
