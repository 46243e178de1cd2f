' Configures a depth gauge whose dial units, end value, label position, sweep angle and tick count
' follow two settings: metric versus feet and the largest depth to show. Depth and MaxDepth are
' plain dependency properties with no side effects. Changing Metric or MaxDepthScale rebuilds the
' dial at once through SetupGauge, which reads both fields.
Namespace Alrevo.Controls
Public Class DepthGaugeControl

  ''' <summary>
  ''' Starts in metres; with the 80 default scale, metric setup picks the base 80 m dial.
  ''' </summary>
  Private m_Metric As Boolean = True
  Private m_MaxDepthScale As Double = 80

  Public Shared ReadOnly DepthProperty As DependencyProperty = DependencyProperty.Register(
    "Depth",
    GetType(Double),
    GetType(DepthGaugeControl),
    New PropertyMetadata(0.0))

  Public Shared ReadOnly MaxDepthProperty As DependencyProperty = DependencyProperty.Register(
    "MaxDepth",
    GetType(Double),
    GetType(DepthGaugeControl),
    New PropertyMetadata(0.0))

  Public Property Depth As Double
    Get
      Return GetValue(DepthProperty)
    End Get
    Set(value As Double)
      SetValue(DepthProperty, value)
    End Set
  End Property

  Public Property MaxDepth As Double
    Get
      Return GetValue(MaxDepthProperty)
    End Get
    Set(value As Double)
      SetValue(MaxDepthProperty, value)
    End Set
  End Property

  Public Property Metric As Boolean
    Get
      Return m_Metric
    End Get
    Set(value As Boolean)
      m_Metric = value
      ' The dial is rebuilt on each change, reading whatever MaxDepthScale holds at that moment.
      SetupGauge()
    End Set
  End Property

  Public Property MaxDepthScale As Double
    Get
      Return m_MaxDepthScale
    End Get
    Set(value As Double)
      m_MaxDepthScale = value
      SetupGauge()
    End Set
  End Property

  ''' <summary>
  ''' Picks a dial range from m_MaxDepthScale and the unit flag. Scales up to the base limit (240 ft
  ''' or 80 m) get a short 60° sweep with 8 major intervals. Larger scales get a 120° sweep with 10
  ''' intervals and the next round end value, with the label at 30% of it.
  ''' </summary>
  Private Sub SetupGauge()

    If Not m_Metric Then
      DepthLabel.Content = "ft"
      If m_MaxDepthScale > 240 Then
        ' Cases run in order, so the lower bound in each test only repeats the previous upper
        ' bound; a scale above 1000 ft matches none and keeps the prior end value and label value.
        Select Case True
          Case m_MaxDepthScale > 240 And m_MaxDepthScale <= 300
            DepthLabel.Value = 90
            DepthScale.EndValue = 300
          Case m_MaxDepthScale > 300 And m_MaxDepthScale <= 500
            DepthLabel.Value = 150
            DepthScale.EndValue = 500
          Case m_MaxDepthScale > 500 And m_MaxDepthScale <= 600
            DepthLabel.Value = 180
            DepthScale.EndValue = 600
          Case m_MaxDepthScale > 600 And m_MaxDepthScale <= 1000
            DepthLabel.Value = 300
            DepthScale.EndValue = 1000
        End Select
        DepthScale.EndAngle = 120
        DepthScale.MajorIntervalCount = 10
      Else
        DepthLabel.Value = 90
        DepthScale.EndValue = 240
        DepthScale.EndAngle = 60
        DepthScale.MajorIntervalCount = 8
      End If
    Else
      DepthLabel.Content = "m"
      ' Example: scale 120 falls in the 100–150 band, giving end value 150 and the label at 45; a
      ' scale above 300 m matches no case.
      If m_MaxDepthScale > 80 Then
        Select Case True
          Case m_MaxDepthScale > 80 And m_MaxDepthScale <= 100
            DepthLabel.Value = 30
            DepthScale.EndValue = 100
          Case m_MaxDepthScale > 100 And m_MaxDepthScale <= 150
            DepthLabel.Value = 45
            DepthScale.EndValue = 150
          Case m_MaxDepthScale > 150 And m_MaxDepthScale <= 200
            DepthLabel.Value = 60
            DepthScale.EndValue = 200
          Case m_MaxDepthScale > 200 And m_MaxDepthScale <= 300
            DepthLabel.Value = 90
            DepthScale.EndValue = 300
        End Select
        DepthScale.EndAngle = 120
        DepthScale.MajorIntervalCount = 10

      Else
        DepthLabel.Value = 30
        DepthScale.EndValue = 80
        DepthScale.EndAngle = 60
        DepthScale.MajorIntervalCount = 8
      End If
    End If

  End Sub


End Class
End Namespace
