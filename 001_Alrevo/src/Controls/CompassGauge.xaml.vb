' Holds the compass bearing as a dependency property and copies each value set through the wrapper
' onto the needle element.
Namespace Alrevo.Controls
Partial Public Class CompassGaugeControl

  Public Shared ReadOnly BearingProperty As DependencyProperty = DependencyProperty.Register("Bearing", GetType(Double), GetType(CompassGaugeControl), New PropertyMetadata(0.0))
  ' Bearing shown by the compass needle
  Public Property Bearing As Double
    Get
      Return GetValue(BearingProperty)
    End Get
    Set(value As Double)
      SetValue(BearingProperty, value)
      ' Only this setter moves the needle, so a value written straight through SetValue leaves it
      ' unchanged.
      Me.CompassNeedle.Value = value
    End Set
  End Property
End Class
End Namespace
