' A user control that wraps a combo box (cmbComboBox) and a button (tbbButton) from its markup,
' and exposes their state and events as its own. Text, selection, items and editability pass
' straight through to the inner combo box. ItemTemplate is stored in a dependency property and
' bound onto the combo box in the constructor. Inner events are raised again with this control as
' sender. WasEdited records a text change made while keyboard focus is inside the combo box. On
' render, when the box is editable and ShowIconInTextBox is true, its editable text box gets a
' replacement template once.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Alrevo.Controls
Public Class ComboBoxPanel
    Inherits UserControl

    ''' <summary>
    ''' Registered without metadata, so the default is Nothing. The value reaches the combo box only
    ''' through the binding set up in the constructor.
    ''' </summary>
    Public Shared ReadOnly ItemTemplateProperty As DependencyProperty =
        DependencyProperty.Register("ItemTemplate", GetType(DataTemplate), GetType(ComboBoxPanel))

    Public Shared ReadOnly ShowIconInTextBoxProperty As DependencyProperty =
        DependencyProperty.Register("ShowIconInTextBox", GetType(Boolean), GetType(ComboBoxPanel), New PropertyMetadata(False))

    Public Event TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
    Public Event SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
    Public Event Click(sender As Object, e As RoutedEventArgs)
    Public Event ComboGotFocus(sender As Object, e As RoutedEventArgs)
    Public Event ComboLostFocus(sender As Object, e As RoutedEventArgs)

    ''' <summary>
    ''' Set to True by the TextChanged handler. Nothing in this class resets it, so callers must
    ''' clear it themselves.
    ''' </summary>
    Public Property WasEdited As Boolean

    Private EditableTextBox As TextBox
    ''' <summary>
    ''' Keeps OnRender from replacing the template more than once. It stays False until
    ''' PART_EditableTextBox is found, so the lookup is retried on later renders.
    ''' </summary>
    Private TextBoxTemplateSet As Boolean = False

    Public Property Text As String
        Get
            Return cmbComboBox.Text
        End Get
        Set(ByVal Value As String)
            cmbComboBox.Text = Value
        End Set
    End Property

    Public Property IsEditable As Boolean
        Get
            Return cmbComboBox.IsEditable
        End Get
        Set(value As Boolean)
            cmbComboBox.IsEditable = value
        End Set
    End Property

    Public Property SelectedItem() As Object
        Get
            Return cmbComboBox.SelectedItem
        End Get
        Set(value As Object)
            cmbComboBox.SelectedItem = value
        End Set
    End Property

    Public Property SelectedIndex() As Integer
        Get
            Return cmbComboBox.SelectedIndex
        End Get

        Set(ByVal value As Integer)
            cmbComboBox.SelectedIndex = value
        End Set
    End Property

    Public Property ItemsSource() As IEnumerable
        Get
            Return cmbComboBox.ItemsSource
        End Get
        Set(value As IEnumerable)
            cmbComboBox.ItemsSource = value
        End Set
    End Property

    Public Property ItemTemplate() As DataTemplate
        Get
            Return Me.GetValue(ItemTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            Me.SetValue(ItemTemplateProperty, value)
        End Set
    End Property

    Public Property ShowIconInTextBox() As Boolean
        Get
            Return Me.GetValue(ShowIconInTextBoxProperty)
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(ShowIconInTextBoxProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This is the combo box's own collection. As with any WPF ItemsControl, it cannot be modified
    ''' while ItemsSource is set.
    ''' </summary>
    Public ReadOnly Property Items As ItemCollection
        Get
            Return cmbComboBox.Items
        End Get
    End Property

    Private Sub cmbComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbComboBox.SelectionChanged
        RaiseEvent SelectionChanged(Me, e)
    End Sub

    Private Sub cmbComboBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles cmbComboBox.TextChanged
        ' Changes made in code while focus is elsewhere, such as setting Text or SelectedIndex,
        ' still raise TextChanged but leave WasEdited unchanged.
        If cmbComboBox.IsKeyboardFocusWithin Then
            'dieser Code wird nur ausgeführt, wenn der Cursor in das Combobox geklickt wurde (oder es ogar schon Focus hat)
            'im Fall  von Texeingabe kann also eine Änderung festgestellt werden
            WasEdited = True
        End If
        RaiseEvent TextChanged(Me, e)
    End Sub

    Private Sub cmbComboBox_GotFocus(sender As Object, e As RoutedEventArgs) Handles cmbComboBox.GotFocus
        RaiseEvent ComboGotFocus(Me, e)
    End Sub

    Private Sub cmbComboBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles cmbComboBox.LostFocus
        RaiseEvent ComboLostFocus(Me, e)
    End Sub
    Private Sub tbbButton_Click(sender As Object, e As RoutedEventArgs) Handles tbbButton.Click
        RaiseEvent Click(Me, e)
    End Sub

    ''' <summary>
    ''' Runs on every render. All three conditions are checked each time, so turning on IsEditable
    ''' or ShowIconInTextBox later still triggers the swap on the next render.
    ''' </summary>
    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)
        If cmbComboBox.IsEditable AndAlso Not TextBoxTemplateSet AndAlso ShowIconInTextBox Then
            ' PART_EditableTextBox is the named part inside the combo box's control template. It
            ' can only be found after that template has been applied, and the lookup yields
            ' Nothing before then.
            EditableTextBox = CType(cmbComboBox.Template.FindName("PART_EditableTextBox", CType(cmbComboBox, FrameworkElement)), TextBox)
            If EditableTextBox IsNot Nothing Then
                ' The replacement template comes from this control's own resource dictionary under
                ' the key "ComboBoxTextBox".
                EditableTextBox.Template = CType(Resources("ComboBoxTextBox"), ControlTemplate)
                TextBoxTemplateSet = True
            End If
        End If
    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        Dim b As Binding = New Binding()
        ' The binding source is this control, so the combo box's ItemTemplate follows later
        ' changes to the ItemTemplate property.
        b.Source = Me
        b.Path = New PropertyPath("ItemTemplate")
        cmbComboBox.SetBinding(ItemsControl.ItemTemplateProperty, b)
    End Sub

End Class
End Namespace
