Option Strict Off

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data

Namespace Alrevo.Controls
    '-------------------------------------------------------------------------------
    ' Control Form
    '-------------------------------------------------------------------------------
    Public Class EditableComboBox
        Inherits ComboBox

        ' Custom properties

        ''' <summary>
        ''' Specifies the maximum number of characters that can be input.
        ''' </summary>
        Public Shared ReadOnly MaxLengthProperty As DependencyProperty = DependencyProperty.Register("MaxLength", GetType(Integer), GetType(EditableComboBox), New PropertyMetadata(0))


        ''' <summary>
        ''' Occurs when the text in the edit box changes.
        ''' </summary>
        Public Shadows Event TextChanged(sender As Object, e As TextChangedEventArgs)
        Public Shadows Event TemplateApplied As TemplateAppliedEventHandler
        Public Delegate Sub TemplateAppliedEventHandler(sender As Object)

        ''' <summary>
        ''' Gets or sets the maximum number of characters that can be input.
        ''' </summary>
        Public Shadows Property MaxLength As Integer
            Get
                ' GetValue returns Object, and Option Strict Off lets it convert to Integer
                ' implicitly.
                Return Me.GetValue(MaxLengthProperty)
            End Get

            Set(value As Integer)
                Me.SetValue(MaxLengthProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets the edit box of this combobox.
        ''' </summary>
        Public ReadOnly Property EditBox As TextBox

            Get
                ' This returns Nothing before the template is applied, or when the template has no
                ' such part.
                Return TryCast(Me.GetTemplateChild("PART_EditableTextBox"), TextBox)
            End Get
        End Property

        Public Sub New()
            ' Editable mode makes the template supply PART_EditableTextBox, which EditBox and
            ' OnRender look up.
            Me.IsEditable = True
        End Sub

        ''' <summary>
        ''' Draws the layout of this editable combobox.
        ''' </summary>
        ''' <param name="drawingContext">The drawing context used for rendering.</param>
        Protected Overrides Sub OnRender(ByVal drawingContext As System.Windows.Media.DrawingContext)
            MyBase.OnRender(drawingContext)

            ' Get editable textbox of combobox
            Dim editableTextBox As TextBox = TryCast(Me.GetTemplateChild("PART_EditableTextBox"), TextBox)

            If editableTextBox IsNot Nothing Then
                ' Remove event handler before adding it
                RemoveHandler editableTextBox.TextChanged, New System.Windows.Controls.TextChangedEventHandler(AddressOf TextBox_TextChanged)
                AddHandler editableTextBox.TextChanged, New System.Windows.Controls.TextChangedEventHandler(AddressOf TextBox_TextChanged)

                ' Set MaxLength
                Dim binding As New Binding
                ' This binds the inner TextBox's MaxLength to this control's MaxLength. The
                ' default of 0 means no limit.
                binding.Source = Me
                binding.Path = New PropertyPath("MaxLength")
                editableTextBox.SetBinding(TextBox.MaxLengthProperty, binding)
            End If
        End Sub

        ''' <summary>
        ''' Occurs when the IsKeyboardFocusWithin property turned in to True or False
        ''' The reason that i added this code is because the DropDownButton of the ComboBox seems to trigger an 
        ''' event that makes the EditableComboBox's IsSelected property turn into True. This causes the textbox of the EditableComboBox to 
        ''' be selected and the selection tends to lose it's focus after the checking of validation. To avoid this, 
        ''' suppression of the event that is caused by the DropDownButton is made in the override method of 
        ''' the OnIsKeyboardFocusWithinChanged. This will prevent the textbox from never getting focused after validating.
        ''' </summary>
        ''' <param name="e">Event handling information.</param>
        Protected Overrides Sub OnIsKeyboardFocusWithinChanged(ByVal e As DependencyPropertyChangedEventArgs)
        End Sub

        Public Overrides Sub OnApplyTemplate()
            ' The background is set only when the template wraps the edit box in a Border.
            If Me.EditBox IsNot Nothing AndAlso TypeOf Me.EditBox.Parent Is Border Then
                DirectCast(Me.EditBox.Parent, Border).Background = Application.Current.Resources(SystemColors.WindowBrushKey)
            End If
            MyBase.OnApplyTemplate()
            ' This is raised after the base call, so handlers can already reach EditBox.
            RaiseEvent TemplateApplied(Me)

        End Sub


        ''' <summary>
        ''' Handles the text change of the TextBox control inside the ComboBox.
        ''' </summary>
        ''' <param name="sender">The source of the event.</param>
        ''' <param name="e">The EventArgs that contains the event data.</param>
        Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
            ' The event is raised again with Me as sender, so listeners see the combobox rather
            ' than the inner TextBox.
            RaiseEvent TextChanged(Me, e)

        End Sub
    End Class

End Namespace
