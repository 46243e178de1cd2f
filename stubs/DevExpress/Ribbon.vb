' Stand-in for DevExpress WPF, namespace DevExpress.Xpf.Ribbon: the ribbon is a WPF TabControl whose
' pages hold their groups side by side; a group's caption button raises CaptionButtonClick.
Imports System.Windows.Markup
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core

Namespace DevExpress.Xpf.Ribbon

    Public Class DXRibbonWindow
        Inherits Window

        ''' <summary>
        ''' IsAeroMode and BorderEffect are plain stored values in this stub and leave the window's
        ''' look unchanged; in DevExpress they change how the window's frame is drawn.
        ''' </summary>
        Public Property IsAeroMode As Boolean
        Public Property BorderEffect As BorderEffect
    End Class

    Public Delegate Sub RibbonPropertyChangedEventHandler(sender As Object, e As RibbonPropertyChangedEventArgs)

    Public Class RibbonPropertyChangedEventArgs
        Inherits RoutedEventArgs

        Public ReadOnly Property OldValue As Object
        Public ReadOnly Property NewValue As Object

        Public Sub New(oldValue As Object, newValue As Object)
            Me.OldValue = oldValue
            Me.NewValue = newValue
        End Sub
    End Class

    Public Delegate Sub RibbonCaptionButtonClickEventHandler(sender As Object, e As RibbonCaptionButtonClickEventArgs)

    Public Class RibbonCaptionButtonClickEventArgs
        Inherits RoutedEventArgs
    End Class

    ''' <summary>The ribbon: one tab per RibbonPage; a minimized ribbon shows its tabs only.</summary>
    Public Class RibbonControl
        Inherits TabControl

        Public Shared ReadOnly IsMinimizedProperty As DependencyProperty = DependencyProperty.Register("IsMinimized", GetType(Boolean), GetType(RibbonControl), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnIsMinimizedChanged))

        Public Event SelectedPageChanged As RibbonPropertyChangedEventHandler

        Public Property IsMinimized As Boolean
            Get
                Return CBool(GetValue(IsMinimizedProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsMinimizedProperty, value)
            End Set
        End Property

        ''' <summary>No application menu is set on the ribbon here, so none is open.</summary>
        Public Sub CloseApplicationMenu()
        End Sub

        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            If e.OriginalSource IsNot Me Then Return
            RaiseEvent SelectedPageChanged(Me, New RibbonPropertyChangedEventArgs(e.RemovedItems.OfType(Of RibbonPage).FirstOrDefault(), e.AddedItems.OfType(Of RibbonPage).FirstOrDefault()))
        End Sub

        Protected Overrides Sub OnMouseDoubleClick(e As MouseButtonEventArgs)
            MyBase.OnMouseDoubleClick(e)
            If TypeOf e.OriginalSource Is DependencyObject AndAlso ItemsControl.ContainerFromElement(Me, CType(e.OriginalSource, DependencyObject)) IsNot Nothing Then IsMinimized = Not IsMinimized
        End Sub

        Private Shared Sub OnIsMinimizedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim ribbon = CType(d, RibbonControl)
            For Each page In ribbon.Items.OfType(Of RibbonPage)()
                page.GroupPanel.Visibility = If(CBool(e.NewValue), Visibility.Collapsed, Visibility.Visible)
            Next
        End Sub
    End Class

    ''' <summary>A ribbon tab: Caption is its header, its groups stand side by side.</summary>
    <ContentProperty("Groups")>
    Public Class RibbonPage
        Inherits TabItem

        Friend ReadOnly GroupPanel As New StackPanel With {.Orientation = Orientation.Horizontal}

        Public Sub New()
            Content = GroupPanel
        End Sub

        Public Property Caption As Object
            Get
                Return Header
            End Get
            Set(value As Object)
                Header = value
            End Set
        End Property

        Public ReadOnly Property Groups As UIElementCollection
            Get
                Return GroupPanel.Children
            End Get
        End Property
    End Class

    ''' <summary>A captioned group of bar items; its caption button shows once CaptionButtonClick is handled.</summary>
    <ContentProperty("Items")>
    Public Class RibbonPageGroup
        Inherits GroupBox

        Private ReadOnly ItemPanel As New ItemsControl
        Private ReadOnly CaptionText As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center}
        Private ReadOnly CaptionButton As New Button With {.Content = "↘", .Padding = New Thickness(2, 0, 2, 0), .Margin = New Thickness(4, 0, 0, 0), .Visibility = Visibility.Collapsed}
        Private CaptionButtonClickHandlers As RibbonCaptionButtonClickEventHandler

        Public Sub New()
            ItemPanel.ItemsPanel = New ItemsPanelTemplate(New FrameworkElementFactory(GetType(WrapPanel)))
            Content = ItemPanel
            Dim head As New StackPanel With {.Orientation = Orientation.Horizontal}
            head.Children.Add(CaptionText)
            head.Children.Add(CaptionButton)
            Header = head
            AddHandler CaptionButton.Click, Sub() RaiseEvent CaptionButtonClick(Me, New RibbonCaptionButtonClickEventArgs)
        End Sub

        Public Property Caption As String
            Get
                Return CaptionText.Text
            End Get
            Set(value As String)
                CaptionText.Text = value
            End Set
        End Property

        Public ReadOnly Property Items As ItemCollection
            Get
                Return ItemPanel.Items
            End Get
        End Property

        Public Custom Event CaptionButtonClick As RibbonCaptionButtonClickEventHandler
            AddHandler(value As RibbonCaptionButtonClickEventHandler)
                CaptionButtonClickHandlers = CType([Delegate].Combine(CaptionButtonClickHandlers, value), RibbonCaptionButtonClickEventHandler)
                CaptionButton.Visibility = Visibility.Visible
            End AddHandler
            RemoveHandler(value As RibbonCaptionButtonClickEventHandler)
                CaptionButtonClickHandlers = CType([Delegate].Remove(CaptionButtonClickHandlers, value), RibbonCaptionButtonClickEventHandler)
                If CaptionButtonClickHandlers Is Nothing Then CaptionButton.Visibility = Visibility.Collapsed
            End RemoveHandler
            RaiseEvent(sender As Object, e As RibbonCaptionButtonClickEventArgs)
                If CaptionButtonClickHandlers IsNot Nothing Then CaptionButtonClickHandlers(sender, e)
            End RaiseEvent
        End Event
    End Class

    ''' <summary>The ribbon's item that picks the spacing of its items.</summary>
    Public Class RibbonSpacingSelectorItem
        Inherits BarItem
    End Class

End Namespace
