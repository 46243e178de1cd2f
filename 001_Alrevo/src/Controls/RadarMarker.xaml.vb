' Runs the RadarAnimation storyboard from resources through StartRadar and StopRadar, keeping
' IsRunning in step, and reports the main grid's declared size.
Imports System.Windows.Media.Animation
Imports System.Windows

Namespace Alrevo.Controls
Public Class RadarMarker

  Private m_IsRunning As Boolean = False
  Public ReadOnly Property IsRunning As Boolean
    Get
      Return m_IsRunning
    End Get
  End Property

  Public ReadOnly Property DefaultSize As Size
    Get
      ' Declared Width and Height are used, so an unset one gives NaN.
      Return New Size(Me.grdMain.Width, Me.grdMain.Height)
    End Get
  End Property

  Public Sub StartRadar()
    DirectCast(Me.Resources("RadarAnimation"), Storyboard).Begin()
    m_IsRunning = True

  End Sub

  Public Sub StopRadar()
    DirectCast(Me.Resources("RadarAnimation"), Storyboard).Stop()
    m_IsRunning = False
  End Sub

End Class
End Namespace
