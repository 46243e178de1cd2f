' A WPF toolbar button control that shows its pressed, hovered, checked and idle states by
' swapping a background and border brush pair on two borders: the main button area and a separate
' arrow area used by split buttons. SetColors loads the brushes from application resources, and
' SetBackground applies one pair to both borders; the mouse, touch, check-state and menu handlers
' each pick a pair. Click is raised on mouse-up only if the same control captured the mouse on
' mouse-down and the pointer is still over it. A non-split button with menu items opens its
' dropdown on that same mouse-up, while a split button opens it from the arrow area. UpdateArrow
' and the menu Opened/Closed handlers together set the arrow's visibility and whether the main
' border spans one grid column or both.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

Namespace Alrevo.Controls
''' <summary>
''' Interaction logic for ToolbarButton.xaml
''' </summary>
<DefaultEvent("Click")> _
Public Class ToolbarButton

    ''' <summary>
    ''' Shadows any inherited Click, so handlers of the base event are not raised. It is raised by a
    ''' captured mouse-up and by PerformClick.
    ''' </summary>
    Public Shadows Event Click(sender As Object, e As RoutedEventArgs)
    ''' <summary>
    ''' The sender is the MenuItem the pointer was released on, not this button.
    ''' </summary>
    Public Event MenuItemClick(sender As Object, e As RoutedEventArgs)

    ''' <summary>
    ''' br1 to br4 come from application resources in SetColors. br1/br3 give the hover look,
    ''' br2/br4 the pressed look, br2/br3 the checked look, and br5 (transparent) is used for both
    ''' background and border when idle.
    ''' </summary>
    Private br1 As Brush
    Private br2 As Brush
    Private br3 As Brush
    Private br4 As Brush
    Private br5 As Brush
    ''' <summary>
    ''' Set when mouse-up opens the dropdown and cleared only in mnuDropdown_Closed, so mouse-up
    ''' cannot open the menu again until it has closed.
    ''' </summary>
    Private MenuWasOpen As Boolean

    ''' <summary>
    ''' Setting Text to "" or Nothing collapses the label, since VB string comparison treats Nothing
    ''' as empty. Any other value makes the label visible whatever ShowLabel holds.
    ''' </summary>
    Public Property Text As String
        Get
            Return lblText.Text
        End Get
        Set(ByVal value As String)
            lblText.Text = value
            If value = "" Then
                lblText.Visibility = Visibility.Collapsed
            Else
                lblText.Visibility = Visibility.Visible
            End If
        End Set
    End Property
    Public Property Icon As ImageSource
        Get
            Return imgIcon.Source
        End Get
        Set(ByVal value As ImageSource)
            imgIcon.Source = value
        End Set
    End Property
    ''' <summary>
    ''' Horizontal puts the icon at the left with the text centred beside it. Vertical puts the icon
    ''' at the top and the text centred along the bottom, with wider side padding of 5.
    ''' </summary>
    Public Property Orientation As Orientation
        Get
            Return stkPanel.Orientation
        End Get
        Set(ByVal value As Orientation)
            stkPanel.Orientation = value

            If value = Global.System.Windows.Controls.Orientation.Horizontal Then

                imgIcon.HorizontalAlignment = Global.System.Windows.HorizontalAlignment.Left
                imgIcon.VerticalAlignment = Global.System.Windows.VerticalAlignment.Stretch
                imgIcon.Margin = New Global.System.Windows.Thickness(3)

                lblText.HorizontalAlignment = Global.System.Windows.HorizontalAlignment.Left
                lblText.VerticalAlignment = Global.System.Windows.VerticalAlignment.Center
                lblText.Margin = New Global.System.Windows.Thickness(0, 0, 3, 0)
                lblText.TextAlignment = Global.System.Windows.TextAlignment.Left

                brdBackground.Padding = New Global.System.Windows.Thickness(2)

            Else

                imgIcon.HorizontalAlignment = Global.System.Windows.HorizontalAlignment.Center
                imgIcon.VerticalAlignment = Global.System.Windows.VerticalAlignment.Top
                imgIcon.Margin = New Global.System.Windows.Thickness(2, 1, 2, 1)

                lblText.HorizontalAlignment = Global.System.Windows.HorizontalAlignment.Stretch
                lblText.VerticalAlignment = Global.System.Windows.VerticalAlignment.Bottom
                lblText.Margin = New Global.System.Windows.Thickness(2, 0, 2, 1)
                lblText.TextAlignment = Global.System.Windows.TextAlignment.Center

                brdBackground.Padding = New Global.System.Windows.Thickness(5, 2, 5, 2)

            End If

        End Set
    End Property
    Private m_IsSplitButton As Boolean
    ''' <summary>
    ''' The setter calls UpdateArrow at once, so the column span and arrow area change immediately.
    ''' </summary>
    Public Property IsSplitButton As Boolean
        Get
            Return m_IsSplitButton
        End Get
        Set(ByVal value As Boolean)
            m_IsSplitButton = value
            UpdateArrow()
        End Set
    End Property
    ''' <summary>
    ''' Defaults to False. The change callback repaints the button when the value is set by binding
    ''' or style, which skip the CLR wrapper.
    ''' </summary>
    Public Shared ReadOnly IsCheckedProperty As DependencyProperty = _
       DependencyProperty.Register("IsChecked", _
       GetType(Boolean), _
       GetType(ToolbarButton), _
       New PropertyMetadata(False, AddressOf OnIsCheckedPropertyChanged))
    ''' <summary>
    ''' The setter repeats the callback's repaint. It leaves the hover look alone while the pointer
    ''' is over the button; MouseLeave applies the checked look later.
    ''' </summary>
    Public Property IsChecked As Boolean
        Get
            Return GetValue(IsCheckedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsCheckedProperty, value)
            If IsMouseOver = False Then
                If value = True Then
                    SetBackground(br2, br3)
                Else
                    SetBackground(br5, br5)
                End If
            End If
        End Set
    End Property
    Private m_CheckOnClick As Boolean
    ''' <summary>
    ''' When True, each captured mouse-up click flips IsChecked before Click is raised. PerformClick
    ''' does not flip it.
    ''' </summary>
    Public Property CheckOnClick As Boolean
        Get
            Return m_CheckOnClick
        End Get
        Set(ByVal value As Boolean)
            m_CheckOnClick = value
        End Set
    End Property
    Private m_ShowLabel As Boolean
    ''' <summary>
    ''' The label is shown only when both ShowLabel is True and Text is non-empty.
    ''' </summary>
    Public Property ShowLabel As Boolean
        Get
            Return m_ShowLabel
        End Get
        Set(ByVal value As Boolean)
            m_ShowLabel = value
            If m_ShowLabel = True AndAlso lblText.Text <> "" Then
                lblText.Visibility = Visibility.Visible
            Else
                lblText.Visibility = Visibility.Collapsed
            End If
        End Set
    End Property
    ''' <summary>
    ''' Items are the live dropdown collection. Adding items does not show the arrow until
    ''' UpdateArrow runs again (on Loaded, on an IsSplitButton set, or on menu close).
    ''' </summary>
    Public ReadOnly Property Items As ItemCollection
        Get
            Return mnuDropdown.Items
        End Get
    End Property
    ''' <summary>
    ''' InitializeComponent must run first so the named elements exist. Setting IsSplitButton runs
    ''' UpdateArrow, which sets the initial column span.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        SetColors()
        IsSplitButton = False
        ShowLabel = True
    End Sub
    ''' <summary>
    ''' Raises only Click: no check toggle, no dropdown, no visual change.
    ''' </summary>
    Public Sub PerformClick()
        RaiseEvent Click(Me, New RoutedEventArgs())
    End Sub
    ''' <summary>
    ''' Does nothing when the menu has no items, so an empty popup never opens.
    ''' </summary>
    Public Sub ShowDropDown()
        If Items.Count > 0 Then
            mnuDropdown.PlacementTarget = Me
            mnuDropdown.Placement = PlacementMode.Bottom
            mnuDropdown.IsOpen = True
        End If
    End Sub
    ''' <summary>
    ''' Matches on each MenuItem's Tag, not its Name, and returns the first match. Entries that are
    ''' not MenuItems are skipped.
    ''' </summary>
    Public Function GetMenuItem(ByVal name As String) As MenuItem
        For Each item In mnuDropdown.Items
            If TypeOf item Is MenuItem AndAlso CType(item, MenuItem).Tag = name Then
                Return CType(item, MenuItem)
            End If
        Next

        Return Nothing
    End Function
    ''' <summary>
    ''' Returns Nothing when index is at or past the count. Otherwise the entry is cast directly to
    ''' MenuItem.
    ''' </summary>
    Public Function GetMenuItem(ByVal index As Integer) As MenuItem
        If index < mnuDropdown.Items.Count Then
            Return CType(mnuDropdown.Items(index), MenuItem)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Re-checks the arrow once items declared in markup have been added.
    ''' </summary>
    Private Sub ToolbarButton_Loaded(ByVal sender As Object, ByVal e As Global.System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdateArrow()
    End Sub
    ''' <summary>
    ''' When the button is disabled, its content is dimmed to 35% opacity.
    ''' </summary>
    Private Sub ToolbarButton_IsEnabledChanged(ByVal sender As Object, ByVal e As Global.System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsEnabledChanged

        If Me.IsEnabled = False Then
            stkPanel.Opacity = 0.35
        Else
            stkPanel.Opacity = 1
        End If

    End Sub
    ''' <summary>
    ''' Applies only with an explicit Width in horizontal layout: the label wraps into the width
    ''' left after the icon and 12 units of margin. For example, Width 100 with a 16-wide icon gives
    ''' the label 72; the result is never below 0.
    ''' </summary>
    Private Sub ToolbarButton_SizeChanged(ByVal sender As Object, ByVal e As Global.System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        If Not Double.IsNaN(Me.Width) AndAlso Orientation = Global.System.Windows.Controls.Orientation.Horizontal Then
            lblText.TextWrapping = TextWrapping.Wrap
            lblText.Width = Global.System.Math.Max(0, Me.Width - imgIcon.ActualWidth - 12)
        End If
    End Sub

    ''' <summary>
    ''' Reloads the brushes on each hover, so changed resource brushes take effect.
    ''' </summary>
    Private Sub ToolbarButton_MouseEnter(ByVal sender As Object, ByVal e As Global.System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        SetColors()
        SetBackground(br1, br3)
    End Sub
    Private Sub ToolbarButton_MouseDown(ByVal sender As Object, ByVal e As Global.System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        ' After Opened, the arrow area of a split button is collapsed, so pressing the main area
        ' while the menu is open neither captures the mouse nor leads to Click.
        If m_IsSplitButton = False OrElse brdBackground2.Visibility <> Global.System.Windows.Visibility.Collapsed Then
            If e.ChangedButton <> Global.SYstem.Windows.Input.MouseButton.Right Then
                Me.CaptureMouse()
                SetBackground(br2, br4)
            End If
        End If
    End Sub
    ''' <summary>
    ''' A right-button release is marked handled and ignored. Any other release counts as a click
    ''' only if MouseDown captured the mouse.
    ''' </summary>
    Private Sub ToolbarButton_MouseUp(ByVal sender As Object, ByVal e As Global.System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp

        If e.ChangedButton = Global.System.Windows.Input.MouseButton.Right Then
            e.Handled = True
            Return
        End If


        If Me.IsMouseCaptured Then
            Me.ReleaseMouseCapture()

            If Me.IsMouseOver Then
                If m_CheckOnClick Then IsChecked = Not IsChecked
                RaiseEvent Click(Me, New RoutedEventArgs(e.RoutedEvent))
                ' A non-split button with items opens its menu after raising Click, placed under
                ' the button.
                If Items.Count > 0 AndAlso m_IsSplitButton = False AndAlso MenuWasOpen = False Then
                    mnuDropdown.PlacementTarget = Me
                    mnuDropdown.Placement = PlacementMode.Bottom
                    mnuDropdown.IsOpen = True
                    MenuWasOpen = True
                End If

            End If

        End If

    End Sub
    ''' <summary>
    ''' Runs before MouseUp and restores the hover look after a press.
    ''' </summary>
    Private Sub ToolbarButton_PreviewMouseUp(ByVal sender As Object, ByVal e As Global.System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseUp
        SetBackground(br1, br3)
    End Sub
    ''' <summary>
    ''' Leaving restores the checked look or the transparent idle look.
    ''' </summary>
    Private Sub ToolbarButton_MouseLeave(ByVal sender As Object, ByVal e As Global.System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        If IsChecked = True Then
            SetBackground(br2, br3)
        Else
            SetBackground(br5, br5)
        End If
    End Sub

    ''' <summary>
    ''' Touch only changes the look; Click comes solely from the mouse path or PerformClick.
    ''' </summary>
    Private Sub ToolbarButton_TouchDown(ByVal sender As Object, ByVal e As Global.System.Windows.Input.TouchEventArgs) Handles Me.TouchDown
        SetBackground(br2, br4)
    End Sub
    Private Sub ToolbarButton_TouchUp(ByVal sender As Object, ByVal e As Global.System.Windows.Input.TouchEventArgs) Handles Me.TouchUp
        SetBackground(br5, br5)
    End Sub

    ''' <summary>
    ''' Marking the left press handled stops it reaching the button's own MouseDown, so pressing the
    ''' arrow opens the menu without capture or Click.
    ''' </summary>
    Private Sub brdBackground2_MouseDown(ByVal sender As Object, ByVal e As Global.System.Windows.Input.MouseButtonEventArgs) Handles brdBackground2.MouseDown, Arrow.MouseDown
        If e.ChangedButton = Global.System.Windows.Input.MouseButton.Left Then
            e.Handled = True
            ShowDropDown()
        End If
    End Sub
    ''' <summary>
    ''' Drops the bottom border so the button joins the menu below it. A split button is merged into
    ''' one full-width area while the menu is open.
    ''' </summary>
    Private Sub mnuDropdown_Opened(ByVal sender As Object, ByVal e As Global.System.Windows.RoutedEventArgs) Handles mnuDropdown.Opened
        SetBackground(br1, br3)
        brdBackground.BorderThickness = New Thickness(1, 1, 1, 0)
        If IsSplitButton = True Then
            brdBackground2.Visibility = Global.System.Windows.Visibility.Collapsed
            Global.System.Windows.Controls.Grid.SetColumnSpan(brdBackground, 2)
        End If
    End Sub
    ''' <summary>
    ''' Restores the look and the full border. UpdateArrow restores the split layout, and
    ''' MenuWasOpen is cleared so mouse-up can open the menu again.
    ''' </summary>
    Private Sub mnuDropdown_Closed(ByVal sender As Object, ByVal e As Global.System.Windows.RoutedEventArgs) Handles mnuDropdown.Closed
        If IsChecked = True Then
            SetBackground(br2, br3)
        Else
            SetBackground(br5, br5)
        End If
        brdBackground.BorderThickness = New Thickness(1)
        UpdateArrow()
        MenuWasOpen = False
    End Sub
    ''' <summary>
    ''' Fires for any mouse button whose release has a MenuItem as its source, including items in
    ''' submenus.
    ''' </summary>
    Private Sub mnuDropdown_PreviewMouseUp(ByVal sender As Object, ByVal e As Global.System.Windows.Input.MouseButtonEventArgs) Handles mnuDropdown.PreviewMouseUp
        If TypeOf e.Source Is MenuItem Then
            RaiseEvent MenuItemClick(e.Source, New RoutedEventArgs(e.RoutedEvent))
        End If
    End Sub

    ''' <summary>
    ''' br5 is a new transparent brush rather than a resource.
    ''' </summary>
    Private Sub SetColors()

        br1 = Application.Current.Resources("ToolbarButtonOverBrush")
        br2 = Application.Current.Resources("ToolbarButtonDownBrush")
        br3 = Application.Current.Resources("ToolbarButtonBorderOverBrush")
        br4 = Application.Current.Resources("ToolbarButtonBorderDownBrush")

        br5 = New SolidColorBrush(Colors.Transparent)

    End Sub
    ''' <summary>
    ''' Both borders always receive the same pair, so the main and arrow areas look like one button.
    ''' </summary>
    Private Sub SetBackground(ByVal ButtonBackground As Brush, ByVal ButtonBorder As Brush)
        brdBackground.Background = ButtonBackground
        brdBackground.BorderBrush = ButtonBorder
        brdBackground2.Background = ButtonBackground
        brdBackground2.BorderBrush = ButtonBorder
    End Sub
    ''' <summary>
    ''' The arrow shows whenever the menu has items. A split button keeps the arrow area in the
    ''' second column; otherwise the main border spans both columns.
    ''' </summary>
    Private Sub UpdateArrow()

        If mnuDropdown.Items.Count > 0 Then
            Arrow.Visibility = Global.System.Windows.Visibility.Visible
        Else
            Arrow.Visibility = Global.System.Windows.Visibility.Collapsed
        End If

        If m_IsSplitButton = True Then
            brdBackground2.Visibility = Global.System.Windows.Visibility.Visible
            Global.System.Windows.Controls.Grid.SetColumnSpan(brdBackground, 1)
        Else
            brdBackground2.Visibility = Global.System.Windows.Visibility.Collapsed
            Global.System.Windows.Controls.Grid.SetColumnSpan(brdBackground, 2)
        End If

    End Sub
    ''' <summary>
    ''' Skips repainting while the pointer is over the button so the hover look stays; MouseLeave
    ''' later applies the checked or idle look.
    ''' </summary>
    Private Shared Sub OnIsCheckedPropertyChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim tb As ToolbarButton = Nothing
        tb = TryCast(source, ToolbarButton)
        If tb.IsMouseOver = False Then
            If e.NewValue = True Then
                tb.SetBackground(tb.br2, tb.br3)
            Else
                tb.SetBackground(tb.br5, tb.br5)
            End If
        End If
    End Sub

End Class
End Namespace
