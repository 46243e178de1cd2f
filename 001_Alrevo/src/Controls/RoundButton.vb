Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media

Namespace Alrevo.Controls
' This class defines a custom RoundButton control.
' It is a Button with an additional CornerRadius 
' property that allows the RoundButton to have rounded corners.

Public Class RoundButton
  Inherits Button

  ''' <summary>
  ''' Registered as a dependency property so styles, templates and bindings can set it.
  ''' </summary>
  Public Shared ReadOnly CornerRadiusProperty As DependencyProperty = _
      DependencyProperty.Register("CornerRadius", _
      GetType(CornerRadius), GetType(RoundButton), _
      New PropertyMetadata(Nothing))

  ' This property uses a CornerRadius type, which defines one radius 
  ' for each corner of the button. You can use these to define a button
  ' with square corners and rounded edges, or vice-versa.
  Public Property CornerRadius() As CornerRadius
    Get
      Dim value = GetValue(CornerRadiusProperty)
      ' An unset value reads as a zero radius, which gives square corners.
      If value Is Nothing Then
        Return New CornerRadius()
      End If
      Return CType(value, CornerRadius)
    End Get
    Set(ByVal value As CornerRadius)
      SetValue(CornerRadiusProperty, value)
    End Set
  End Property

  ' CornerRadius isn't used in this custom control's default ControlTemplate 
  ' and therefore must be defined in a Style to have a visual effect.

  Public Shared ReadOnly IsCheckedProperty As DependencyProperty = _
      DependencyProperty.Register("IsChecked", _
      GetType(Boolean), GetType(RoundButton), _
      New PropertyMetadata(Nothing))

  ''' <summary>
  ''' Clicking never toggles this. It changes only through its setter, a style or a binding.
  ''' </summary>
  Public Property IsChecked() As Boolean
    Get
      ' An unset value converts to False.
      Return CBool(GetValue(IsCheckedProperty))
    End Get
    Set(ByVal value As Boolean)
      SetValue(IsCheckedProperty, value)
    End Set
  End Property

  Shared Sub New()
    ' This OverrideMetadata call tells the system that this element wants to provide a style that is different than its base class.
    DefaultStyleKeyProperty.OverrideMetadata(GetType(RoundButton), New FrameworkPropertyMetadata(GetType(RoundButton)))
  End Sub
End Class
End Namespace
