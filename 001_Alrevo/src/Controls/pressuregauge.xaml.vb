' Sets up a pressure dial in bar or PSI. Pressure is a dependency property defaulting to 0 so it
' can be bound, while assigning Metric or MaxPresScale reruns SetupGauge to rewrite the label,
' scale end, angle, interval count and first range.
Imports DevExpress.Xpf.Gauges

Namespace Alrevo.Controls
    Public Class PressureGauge

        ''' <summary>
        ''' The scale is rebuilt only when a property is assigned, so these defaults alone leave the
        ''' XAML layout in place.
        ''' </summary>
        Private m_Metric As Boolean = True
        Private m_MaxPresScale As Double = 400

        Public Shared ReadOnly PressureProperty As System.Windows.DependencyProperty =
                System.Windows.DependencyProperty.Register("Pressure", GetType(Double), GetType(PressureGauge), New System.Windows.PropertyMetadata(0.0R))

        Public Property Pressure As Double
            Get
                Return CType(GetValue(PressureProperty), Double)
            End Get
            Set(value As Double)
                SetValue(PressureProperty, value)
            End Set
        End Property

        Public Property Metric As Boolean
            Get
                Return m_Metric
            End Get
            Set(value As Boolean)
                m_Metric = value
                SetupGauge()
            End Set
        End Property

        Public Property MaxPresScale As Double
            Get
                Return m_MaxPresScale
            End Get
            Set(value As Double)
                m_MaxPresScale = value
                SetupGauge()
            End Set
        End Property

        Private Sub SetupGauge()
            ' In PSI mode the scale end is fixed at 5000, so MaxPresScale has no effect until
            ' Metric is true again.
            If m_Metric = False Then
                PressureLabel.Content = "PSI"
                PressureLabel.Value = 1500
                PressureScale.EndValue = 5000
                PressureScale.EndAngle = 120
                PressureScale.MajorIntervalCount = 10
                PressureScale.Ranges(0).EndValue = New DevExpress.Xpf.Gauges.RangeValue(500)
            Else
                PressureLabel.Content = "BAR"
                PressureLabel.Value = 150
                ' As on the depth gauge, the stored maximum widens the dial and never shrinks it.
                PressureScale.EndValue = Math.Max(400, m_MaxPresScale)
                ' With MaxPresScale 300 the dial ends at 400 bar, and with 600 at 600; the eight
                ' intervals then widen from 50 to 75 bar.
                PressureScale.EndAngle = 60
                PressureScale.MajorIntervalCount = 8
                PressureScale.Ranges(0).EndValue = New DevExpress.Xpf.Gauges.RangeValue(50)
            End If

        End Sub

    End Class
End Namespace
