' Stand-in for DevExpress WPF, namespace DevExpress.Xpf.Charts: drawing charts is a renderer's work.
' The chart control holds the diagram, series, titles and legend it is given and lists the points of
' its series as text; a point of that list is what CalcHitInfo finds, and ExportToImage saves what it shows.
Imports System.IO
Imports System.Windows.Media.Imaging

Namespace DevExpress.Xpf.Charts

    Public Enum ChartAnimationMode
        Disabled
        OnLoad
    End Enum

    Public Enum AnimationAutoStartMode
        PlayOnce
        SetStartState
    End Enum

    Public Enum ScaleType
        Qualitative
        Numerical
        DateTime
        Auto
    End Enum

    Public Enum HorizontalPosition
        LeftOutside
        Left
        Center
        Right
        RightOutside
    End Enum

    Public Enum Bar2DLabelPosition
        Outside
        Center
    End Enum

    Public Enum PrintSizeMode
        None
        Zoom
        ProportionalZoom
    End Enum

    ''' <summary>Holds a diagram and shows its title and the points of its series as a list.</summary>
    Public Class ChartControl
        Inherits ContentControl
        Implements DevExpress.Xpf.Printing.IPrintableControl

        Private ReadOnly TitleText As New TextBlock With {.FontWeight = FontWeights.Bold, .Margin = New Thickness(4)}
        Private ReadOnly PointList As New ItemsControl
        Private DiagramValue As Diagram

        Public Property Legend As Legend
        Public ReadOnly Property Titles As New List(Of Title)
        ''' <summary>
        ''' Kept but never read, so no animation runs; DevExpress plays the series animations when
        ''' the chart loads if this is OnLoad.
        ''' </summary>
        Public Property AnimationMode As ChartAnimationMode
        Public Property PrintOptions As ChartPrintOptions

        Public Sub New()
            Dim panel As New DockPanel
            DockPanel.SetDock(TitleText, Dock.Top)
            panel.Children.Add(TitleText)
            panel.Children.Add(New ScrollViewer With {.Content = PointList})
            Content = panel
        End Sub

        Public Property Diagram As Diagram
            Get
                Return DiagramValue
            End Get
            Set(value As Diagram)
                DiagramValue = value
                ShowPoints()
            End Set
        End Property

        Public Overrides Sub EndInit()
            MyBase.EndInit()
            ShowPoints()
        End Sub

        ''' <summary>
        ''' The title and the point list are rebuilt only here, when Diagram is set or on EndInit.
        ''' Points, series or titles added after that don't show until one of those happens again.
        ''' DevExpress redraws the chart on such changes.
        ''' </summary>
        Private Sub ShowPoints()
            TitleText.Text = String.Join(" ", Titles.Select(Function(t) Convert.ToString(t.Content)))
            PointList.ItemsSource = If(DiagramValue Is Nothing, Nothing, DiagramValue.Series.SelectMany(Function(s) s.Points).ToList())
        End Sub

        ''' <summary>The series point shown at that place in the list, if any.</summary>
        Public Function CalcHitInfo(p As Point) As ChartHitInfo
            ' This only finds the list item under the point and takes the SeriesPoint from its
            ' DataContext; every other part of the hit info is left empty. DevExpress instead
            ' hit-tests the drawn chart and reports the element there, such as a series, axis or
            ' legend.
            Dim element = TryCast(InputHitTest(p), FrameworkElement)
            Return New ChartHitInfo With {.SeriesPoint = If(element Is Nothing, Nothing, TryCast(element.DataContext, SeriesPoint))}
        End Function

        Public Sub ExportToImage(stream As Stream)
            Dim encoder As New PngBitmapEncoder
            Dim bmp As New RenderTargetBitmap(Math.Max(1, CInt(ActualWidth)), Math.Max(1, CInt(ActualHeight)), 96, 96, PixelFormats.Pbgra32)
            bmp.Render(Me)
            encoder.Frames.Add(BitmapFrame.Create(bmp))
            encoder.Save(stream)
            stream.Position = 0
        End Sub

        Public Sub ExportToImage(fileName As String)
            Using fs As New FileStream(fileName, FileMode.Create)
                ExportToImage(fs)
            End Using
        End Sub
    End Class

    Public Class ChartHitInfo
        Public Property SeriesPoint As SeriesPoint
    End Class

    Public Class ChartPrintOptions
        Public Property SizeMode As PrintSizeMode
    End Class

    Public Class Legend
        Public Property Visible As Boolean = True
        Public Property HorizontalPosition As HorizontalPosition = HorizontalPosition.RightOutside
    End Class

    Public Class Title
        Inherits ContentControl
        Public Property Dock As Dock
    End Class

    Public MustInherit Class Diagram
        Public ReadOnly Property Series As New List(Of Series)
    End Class

    Public Class SimpleDiagram2D
        Inherits Diagram
    End Class

    Public Class Pane
        Public Property MirrorHeight As Double
        Public Property AxisXScrollBarOptions As New ScrollBarOptions
    End Class

    Public Class ScrollBarOptions
        Public Property Visible As Boolean = True
    End Class

    Public Class NavigationOptions
        Public Property UseKeyboard As Boolean
        Public Property UseMouse As Boolean
        Public Property UseScrollBars As Boolean
        Public Property UseTouchDevice As Boolean
        Public Property AxisXMaxZoomPercent As Double = 100
    End Class

    Public Class XYDiagram2D
        Inherits Diagram
        Public Property AxisX As AxisX2D
        Public Property AxisY As AxisY2D
        Public Property NavigationOptions As NavigationOptions
        Public Property EnableAxisXNavigation As Boolean
        Public ReadOnly Property ActualDefaultPane As New Pane
        ' Zooming and scrolling the axis are a renderer's work.
        Public Sub SetAxisXZoomRatio(ratio As Double)
        End Sub

        Public Sub ScrollAxisXTo(percent As Double)
        End Sub
    End Class

    Public Class AxisTitle
        Inherits ContentControl
    End Class

    Public Class Range
        Public Property SideMarginsValue As Double
    End Class

    Public Class NumericScaleOptionsBase
    End Class

    Public Class ContinuousNumericScaleOptions
        Inherits NumericScaleOptionsBase
    End Class

    Public MustInherit Class Axis2D
        Public Property GridLinesVisible As Boolean
        Public Property TickmarksMinorVisible As Boolean = True
        Public Property Title As AxisTitle
        Public Property NumericScaleOptions As NumericScaleOptionsBase
        Public Property WholeRange As Range
    End Class

    Public Class AxisX2D
        Inherits Axis2D
    End Class

    Public Class AxisY2D
        Inherits Axis2D
    End Class

    Public Class SeriesLabel
        Public Property TextPattern As String = "{V}"
        Public Property Foreground As Brush
        Friend Property Position As Bar2DLabelPosition
    End Class

    Public Class SeriesPoint
        Public Property Argument As String
        Public Property Value As Double
        Public Property Series As Series

        Public Sub New(argument As String, value As Double)
            Me.Argument = argument
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0}: {1}: {2}", Series?.DisplayName, Argument, Value)
        End Function
    End Class

    ''' <summary>The points of a series; each point added knows its series.</summary>
    Public Class SeriesPointCollection
        Inherits Collections.ObjectModel.Collection(Of SeriesPoint)
        Private ReadOnly Owner As Series

        Friend Sub New(owner As Series)
            Me.Owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As SeriesPoint)
            item.Series = Owner
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    Public MustInherit Class Series
        Public Property Label As SeriesLabel
        Public Property LegendTextPattern As String
        Public Property ArgumentScaleType As ScaleType = ScaleType.Auto
        Public Property AnimationAutoStartMode As AnimationAutoStartMode
        Public Property DisplayName As String = ""
        Public Property LabelsVisibility As Boolean
        Public ReadOnly Property Points As SeriesPointCollection

        Protected Sub New()
            Points = New SeriesPointCollection(Me)
        End Sub
    End Class

    Public Class LineSeries2D
        Inherits Series
        Public Property MarkerVisible As Boolean
    End Class

    Public Class AreaSeries2D
        Inherits Series
        Public Property MarkerVisible As Boolean
        Public Property Transparency As Double
    End Class

    Public Class PieSeries2D
        Inherits Series
        Public Property HoleRadiusPercent As Double
    End Class

    Public Class BarSideBySideSeries2D
        Inherits Series
        Public Property Model As Bar2DModel

        Public Shared Sub SetLabelPosition(label As SeriesLabel, position As Bar2DLabelPosition)
            label.Position = position
        End Sub
    End Class

    Public MustInherit Class Bar2DModel
    End Class
    Public Class BorderlessSimpleBar2DModel : Inherits Bar2DModel : End Class
    Public Class SimpleBar2DModel : Inherits Bar2DModel : End Class
    Public Class BorderlessGradientBar2DModel : Inherits Bar2DModel : End Class
    Public Class GradientBar2DModel : Inherits Bar2DModel : End Class
    Public Class TransparentBar2DModel : Inherits Bar2DModel : End Class
    Public Class FlatBar2DModel : Inherits Bar2DModel : End Class
    Public Class FlatGlassBar2DModel : Inherits Bar2DModel : End Class
    Public Class OutsetBar2DModel : Inherits Bar2DModel : End Class
    Public Class SteelColumnBar2DModel : Inherits Bar2DModel : End Class
    Public Class GlassCylinderBar2DModel : Inherits Bar2DModel : End Class
    Public Class Quasi3DBar2DModel : Inherits Bar2DModel : End Class

End Namespace
