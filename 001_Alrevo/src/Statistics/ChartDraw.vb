' Wraps a DevExpress WPF chart control given to the constructor, keeps two diagrams (a simple one
' for pies and an XY one for line, area and bar charts), and points the control at one of them
' according to the chart type. The required order is the constructor, then CreateChart to build
' the legend, title and both diagrams, then a SetData overload, which rebuilds every series from
' ChartValueList. Most property setters store a field and push it onto the series that already
' exist. SetData reads the same fields when it creates new series, so settings carry over to the
' next rebuild. SetZoom sets the X-axis zoom from the point count, and the print, copy and save
' methods hide the X scrollbar during output and then show it again.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports DevExpress.Xpf.Charts

Namespace Alrevo.Statistics
Public Class ChartDraw
    Implements IChart

    ''' <summary>
    ''' Pairs a bar model with a name for a style picker; ToString returns the name, so a list
    ''' control bound to BarStyles shows it as the item text.
    ''' </summary>
    Public Class Bar2DStyle
        Public Property DisplayName As String
        Public Property BarModel As Bar2DModel
        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class


    ''' <summary>
    ''' The control passed to the constructor; every legend, title, diagram and export call goes
    ''' through it.
    ''' </summary>
    Private Chart1 As ChartControl

    ''' <summary>
    ''' Both diagrams are Nothing until CreateChart runs, which is why most setters test them before
    ''' touching series.
    ''' </summary>
    Private DiagramSimple As SimpleDiagram2D
    Private DiagramXY As XYDiagram2D

    ''' <summary>
    ''' Chooses the series class and the diagram in SetData; changing it does nothing until SetData
    ''' runs again.
    ''' </summary>
    Private m_ChartType As eChartType

    'chart properties
    Private m_ValueLabel As Boolean
    Private m_GridX As Boolean
    Private m_GridY As Boolean
    Private m_Legend As Boolean
    Private m_Animation As Boolean
    Private m_Mirror As Boolean
    Private m_LineMarkers As Boolean
    Private m_PieHoleRadius As Double
    Private m_AreaTransparency As Double

    ''' <summary>
    ''' The model of the selected style is shared by every bar series that SetData creates.
    ''' </summary>
    Private m_BarStyle As Bar2DStyle
    Private m_BarStyles As List(Of Bar2DStyle) = New List(Of Bar2DStyle)

    Property ChartValueList As List(Of ChartValues) Implements IChart.ChartValueList
    Property Footer As String Implements IChart.Footer
    Property LabelX As String Implements IChart.LabelX
    Property LabelY As String Implements IChart.LabelY
    Property RoundDigits As Integer Implements IChart.RoundDigits
    Property Title As String Implements IChart.Title
    Property Units As String Implements IChart.Units

    Property ChartType As eChartType Implements IChart.ChartType
        Get
            Return m_ChartType
        End Get
        Set(value As eChartType)

            If m_ChartType <> value Then
                m_ChartType = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' Chart1.Diagram stays Nothing until SetData assigns one, so before that only the field is
    ''' stored and SetData applies it later.
    ''' </summary>
    Property ValueLabel As Boolean
        Get
            Return m_ValueLabel
        End Get
        Set(value As Boolean)
            If m_ValueLabel <> value Then
                m_ValueLabel = value
                If Not (Chart1.Diagram Is Nothing) Then
                    For i = 0 To Chart1.Diagram.Series.Count - 1
                        Chart1.Diagram.Series(i).LabelsVisibility = m_ValueLabel
                    Next

                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' The value reaches the axis only here, and only if CreateChart has already built the XY
    ''' diagram.
    ''' </summary>
    Property GridX As Boolean
        Get
            Return m_GridX
        End Get
        Set(value As Boolean)

            m_GridX = value

            If Not (DiagramXY Is Nothing) Then
                DiagramXY.AxisX.GridLinesVisible = m_GridX
            End If

        End Set
    End Property

    Property GridY As Boolean
        Get
            Return m_GridY
        End Get
        Set(value As Boolean)
            m_GridY = value

            If Not (DiagramXY Is Nothing) Then
                DiagramXY.AxisY.GridLinesVisible = m_GridY
            End If

        End Set
    End Property

    Property Legend As Boolean
        Get
            Return m_Legend
        End Get
        Set(value As Boolean)
            m_Legend = value
            Chart1.Legend.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' True sets the animation mode enum to value 1 and false sets it to 0.
    ''' </summary>
    Property Animation As Boolean
        Get
            Return m_Animation
        End Get
        Set(value As Boolean)
            m_Animation = value
            If m_Animation Then
                Chart1.AnimationMode = CType(1, ChartAnimationMode)
            Else
                Chart1.AnimationMode = CType(0, ChartAnimationMode)
            End If

        End Set
    End Property

    ''' <summary>
    ''' A mirror height of 50 is set when this is on, and 0 when it is off.
    ''' </summary>
    Property Mirror As Boolean
        Get
            Return m_Mirror
        End Get
        Set(value As Boolean)
            m_Mirror = value

            If Not (DiagramXY Is Nothing) Then
                If value Then
                    DiagramXY.ActualDefaultPane.MirrorHeight = 50
                Else
                    DiagramXY.ActualDefaultPane.MirrorHeight = 0
                End If
            End If
        End Set
    End Property

    Property LineMarkers As Boolean
        Get
            Return m_LineMarkers
        End Get
        Set(value As Boolean)

            ' SetData also reads this field when it builds new line or area series.
            m_LineMarkers = value

            If Not (DiagramXY Is Nothing) Then
                ' Series not yet rebuilt for the current chart type are skipped.
                For i = 0 To DiagramXY.Series.Count - 1
                    Select Case m_ChartType
                        Case eChartType.Line
                            If TypeOf DiagramXY.Series(i) Is LineSeries2D Then CType(DiagramXY.Series(i), LineSeries2D).MarkerVisible = m_LineMarkers

                        Case eChartType.Area
                            If TypeOf DiagramXY.Series(i) Is AreaSeries2D Then CType(DiagramXY.Series(i), AreaSeries2D).MarkerVisible = m_LineMarkers

                    End Select
                Next
            End If

        End Set
    End Property

    ''' <summary>
    ''' Every series on the simple diagram is cast to PieSeries2D; SetData adds only pie series
    ''' there. The default is 50.
    ''' </summary>
    Property PieHoleRadius As Double
        Get
            Return m_PieHoleRadius
        End Get
        Set(value As Double)
            m_PieHoleRadius = value

            If Not (DiagramSimple Is Nothing) Then
                For i = 0 To DiagramSimple.Series.Count - 1
                    CType(DiagramSimple.Series(i), PieSeries2D).HoleRadiusPercent = m_PieHoleRadius
                Next

            End If

        End Set
    End Property

    ''' <summary>
    ''' Existing series are updated only while the chart type is Area, when SetData has filled the
    ''' XY diagram with AreaSeries2D; new area series read the field in SetData.
    ''' </summary>
    Property AreaTransparency As Double
        Get
            Return m_AreaTransparency
        End Get
        Set(value As Double)
            m_AreaTransparency = value
            If Not (DiagramXY Is Nothing) Then
                If m_ChartType = eChartType.Area Then
                    For i = 0 To DiagramXY.Series.Count - 1
                        CType(DiagramXY.Series(i), AreaSeries2D).Transparency = m_AreaTransparency
                    Next

                End If

            End If

        End Set
    End Property

    ''' <summary>
    ''' The constructor calls this before any diagram exists, so at that point only the field is
    ''' set.
    ''' </summary>
    Property BarStyle As Bar2DStyle
        Get
            Return m_BarStyle
        End Get
        Set(value As Bar2DStyle)
            m_BarStyle = value

            If Not (DiagramXY Is Nothing) Then
                If m_ChartType = eChartType.Bar Then
                    For i = 0 To DiagramXY.Series.Count - 1
                        CType(DiagramXY.Series(i), BarSideBySideSeries2D).Model = m_BarStyle.BarModel
                    Next

                End If

            End If

        End Set
    End Property

    ''' <summary>
    ''' The same list instance is returned every time, so RefreshBarStyles changes what a holder of
    ''' this reference sees, and the previous Bar2DStyle objects are replaced by new ones.
    ''' </summary>
    Public ReadOnly Property BarStyles As List(Of Bar2DStyle)
        Get
            Return m_BarStyles
        End Get
    End Property

    ''' <summary>
    ''' Neither diagram exists yet, so RefreshBarStyles builds only the nine basic styles and the
    ''' first one becomes the default. m_Mirror is left at False.
    ''' </summary>
    Sub New(ChartCtrl As ChartControl)
        ChartValueList = New List(Of ChartValues)
        Chart1 = ChartCtrl

        m_ChartType = eChartType.Bar

        Title = ""
        Footer = ""
        LabelX = ""
        LabelY = ""
        Units = ""
        RoundDigits = 0

        m_ValueLabel = False
        m_GridX = False
        m_GridY = True
        m_Legend = True
        m_Animation = True

        m_LineMarkers = False
        m_PieHoleRadius = 50
        m_AreaTransparency = 0.5

        RefreshBarStyles()
        BarStyle = m_BarStyles(0)

    End Sub

    ''' <summary>
    ''' The list is cleared and refilled with new model instances. The last two styles are added
    ''' only when the XY diagram exists with X navigation off, which is SetZoom's outcome for 20
    ''' points or fewer. For example, after SetData with 15 points the list has 11 entries, and
    ''' after SetData with 30 points it has 9.
    ''' </summary>
    Public Sub RefreshBarStyles()
        m_BarStyles.Clear()
        m_BarStyles.Add(New Bar2DStyle With {.DisplayName = "Borderless Simple Bar", .BarModel = New BorderlessSimpleBar2DModel})
        m_BarStyles.Add(New Bar2DStyle With {.DisplayName = "Simple Bar", .BarModel = New SimpleBar2DModel})
        m_BarStyles.Add(New Bar2DStyle With {.DisplayName = "Gradient Borderless Bar", .BarModel = New BorderlessGradientBar2DModel})
        m_BarStyles.Add(New Bar2DStyle With {.DisplayName = "Gradient Bar", .BarModel = New GradientBar2DModel})
        m_BarStyles.Add(New Bar2DStyle With {.DisplayName = "Transparent Bar", .BarModel = New TransparentBar2DModel})
        m_BarStyles.Add(New Bar2DStyle With {.DisplayName = "Flat Bar", .BarModel = New FlatBar2DModel})
        m_BarStyles.Add(New Bar2DStyle With {.DisplayName = "Flat Glass Bar", .BarModel = New FlatGlassBar2DModel})
        m_BarStyles.Add(New Bar2DStyle With {.DisplayName = "Outset Bar", .BarModel = New OutsetBar2DModel})
        m_BarStyles.Add(New Bar2DStyle With {.DisplayName = "Steel Column", .BarModel = New SteelColumnBar2DModel})

        If Not (DiagramXY Is Nothing) AndAlso DiagramXY.EnableAxisXNavigation = False Then
            m_BarStyles.Add(New Bar2DStyle With {.DisplayName = "Glass Cylinder", .BarModel = New GlassCylinderBar2DModel})
            m_BarStyles.Add(New Bar2DStyle With {.DisplayName = "3D Bar", .BarModel = New Quasi3DBar2DModel})
        End If
    End Sub

    ''' <summary>
    ''' Each call makes a new legend, title and pair of diagrams, which drops any earlier series.
    ''' SetData must come after this, because it dereferences both diagrams and Titles(0).
    ''' </summary>
    Public Sub CreateChart() Implements IChart.CreateChart

        Chart1.Legend = New DevExpress.Xpf.Charts.Legend

        'clear title
        Chart1.Titles.Clear()

        'create new title
        Dim t As New DevExpress.Xpf.Charts.Title With {.Dock = System.Windows.Controls.Dock.Top}
        t.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        Chart1.Titles.Add(t)

        DiagramSimple = New SimpleDiagram2D
        DiagramXY = New XYDiagram2D
        DiagramXY.AxisX = New AxisX2D With {.TickmarksMinorVisible = False}
        DiagramXY.AxisY = New AxisY2D With {.TickmarksMinorVisible = False}

        DiagramXY.AxisX.Title = New AxisTitle
        DiagramXY.AxisY.Title = New AxisTitle

        DiagramXY.NavigationOptions = New NavigationOptions With {.UseKeyboard = True, .UseMouse = True, .UseScrollBars = True, .UseTouchDevice = True}

    End Sub

    Public Sub RedrawChart() Implements IChart.RedrawChart
    End Sub

    ''' <summary>
    ''' An empty list returns at once and leaves the old series on screen. Otherwise both diagrams
    ''' are cleared and each ChartValues entry becomes one series of the current chart type.
    ''' </summary>
    Public Sub SetData() Implements IChart.SetData

        Dim cvs As ChartValues
        Dim series1 As Series = Nothing
        If ChartValueList.Count = 0 Then Exit Sub

        DiagramXY.AxisX.Title.Content = LabelX
        DiagramXY.AxisY.Title.Content = LabelY

        ' An empty Title leaves whatever text the title already shows.
        If Title.Length > 0 Then CType(Chart1.Titles(0), DevExpress.Xpf.Charts.Title).Content = Title

        DiagramXY.Series.Clear()
        DiagramSimple.Series.Clear()

        'add new series
        For a = 0 To ChartValueList.Count - 1
            cvs = ChartValueList(a)

            Select Case m_ChartType

                Case eChartType.Area
                    series1 = New AreaSeries2D
                    series1.Label = New SeriesLabel
                    CType(series1, AreaSeries2D).Transparency = m_AreaTransparency
                    CType(series1, AreaSeries2D).MarkerVisible = m_LineMarkers

                    DiagramXY.Series.Add(series1)
                    Chart1.Diagram = DiagramXY
                    Chart1.Legend.HorizontalPosition = HorizontalPosition.RightOutside

                Case eChartType.Line
                    series1 = New LineSeries2D
                    series1.Label = New SeriesLabel
                    CType(series1, LineSeries2D).MarkerVisible = m_LineMarkers

                    DiagramXY.Series.Add(series1)
                    Chart1.Diagram = DiagramXY
                    Chart1.Legend.HorizontalPosition = HorizontalPosition.RightOutside

                Case eChartType.Bar
                    series1 = New BarSideBySideSeries2D
                    series1.Label = New SeriesLabel
                    BarSideBySideSeries2D.SetLabelPosition(series1.Label, Bar2DLabelPosition.Outside)
                    CType(series1, BarSideBySideSeries2D).Model = m_BarStyle.BarModel

                    DiagramXY.Series.Add(series1)
                    Chart1.Diagram = DiagramXY
                    Chart1.Legend.HorizontalPosition = HorizontalPosition.RightOutside

                Case eChartType.Pie
                    series1 = New PieSeries2D
                    ' The label shows the argument, the value and the share of the total as a
                    ' percentage with one decimal place.
                    series1.Label = New SeriesLabel With {.TextPattern = "{A}: {V} ({VP:P1})"}
                    series1.LegendTextPattern = "{A}"
                    CType(series1, PieSeries2D).HoleRadiusPercent = m_PieHoleRadius
                    DiagramSimple.Series.Add(series1)
                    Chart1.Diagram = DiagramSimple
                    ' Pies keep the legend inside on the right; XY charts place it outside.
                    Chart1.Legend.HorizontalPosition = HorizontalPosition.Right

            End Select

            ' Qualitative is the default; it is switched to Numerical below only for long numeric
            ' series.
            series1.ArgumentScaleType = ScaleType.Qualitative
            series1.AnimationAutoStartMode = AnimationAutoStartMode.PlayOnce
            series1.DisplayName = cvs.Title
            series1.LabelsVisibility = m_ValueLabel
            series1.Label.Foreground = Brushes.White

            ' Points are paired by index, with the label from LabelList(i) and the value from
            ' ValueList(i) rounded to RoundDigits. The loop is bounded by LabelList, so ValueList
            ' needs at least as many entries.
            Chart1.BeginInit()
            For i = 0 To cvs.LabelList.Count - 1
                series1.Points.Add(New SeriesPoint(cvs.LabelList(i), Math.Round(cvs.ValueList(i), RoundDigits)))

            Next
            Chart1.EndInit()

            ' Runs after each series, but SetZoom always counts the points of the first XY series.
            SetZoom()

            ' Long series whose first label parses as a number use a numeric axis. For example,
            ' 120 points labelled "1" to "120" become Numerical with continuous scale options and
            ' a side margin of 1.
            If series1.Points.Count > 50 Then
                If IsNumeric(cvs.LabelList(0)) Then
                    series1.ArgumentScaleType = ScaleType.Numerical
                    DiagramXY.AxisX.NumericScaleOptions = New ContinuousNumericScaleOptions
                Else
                    series1.ArgumentScaleType = ScaleType.Qualitative
                End If

                DiagramXY.AxisX.WholeRange = New Range With {.SideMarginsValue = 1}

            Else

                DiagramXY.AxisX.WholeRange = New Range
            End If
        Next

    End Sub

    ''' <summary>
    ''' Replaces the whole list with this single series and redraws.
    ''' </summary>
    Public Sub SetData(Values As ChartValues) Implements IChart.SetData
        ChartValueList.Clear()
        ChartValueList.Add(Values)
        SetData()

    End Sub

    Public Sub SetData(ValueList As List(Of ChartValues)) Implements IChart.SetData
        ' The input is copied first, because if the caller passes ChartValueList itself, Clear
        ' would empty it before AddRange could read it.
        Dim copy As New List(Of ChartValues)(ValueList)
        ChartValueList.Clear()
        ChartValueList.AddRange(copy)
        SetData()

    End Sub

    ''' <summary>
    ''' Only the series are removed; ChartValueList and the diagram assigned to the control stay, so
    ''' SetData() can redraw the same data.
    ''' </summary>
    Public Sub ClearChart()

        DiagramXY.Series.Clear()
        DiagramSimple.Series.Clear()

    End Sub

    ''' <summary>
    ''' Pies are skipped. For XY charts the zoom ratio grows in steps with the point count, and the
    ''' first matching case wins. For example, 30 points give 0.1, 150 give 0.7, and 1000 give 1 -
    ''' 50/1000 = 0.95.
    ''' </summary>
    Private Sub SetZoom()

        If m_ChartType <> eChartType.Pie Then
            Dim m As Integer = DiagramXY.Series(0).Points.Count
            Dim d As Double

            Select Case True
                Case m <= 20
                    d = 0.0
                Case m > 20 And m <= 50
                    d = 0.1
                Case m > 50 And m <= 100
                    d = 0.5
                Case m > 100 And m <= 200
                    d = 0.7
                Case m > 200 And m <= 300
                    d = 0.8
                Case m > 300 And m <= 400
                    d = 0.9
                Case Else
                    d = 1 - (50 / m)
            End Select


            ' With zoom, the maximum zoom percent is ten times the point count (1000 points give
            ' 10000), and the view scrolls to position 100.
            If d > 0 Then
                DiagramXY.EnableAxisXNavigation = True
                DiagramXY.NavigationOptions.AxisXMaxZoomPercent = (m * 10)
                DiagramXY.SetAxisXZoomRatio(d)
                DiagramXY.ScrollAxisXTo(100)

            Else
                ' Navigation is switched on only long enough to reset the zoom and scroll to 0 and
                ' is then turned off. RefreshBarStyles checks this off state.
                DiagramXY.EnableAxisXNavigation = True
                DiagramXY.SetAxisXZoomRatio(0)
                DiagramXY.ScrollAxisXTo(0)
                DiagramXY.EnableAxisXNavigation = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' The preview window takes the chart's theme name. The X scrollbar is hidden while the
    ''' document is built, so it stays out of the printout, and is shown again after the preview
    ''' opens.
    ''' </summary>
    Public Sub PrintChart(OwnerWindow As Window)

        Dim printableLink As New DevExpress.Xpf.Printing.PrintableControlLink(CType(Chart1, DevExpress.Xpf.Printing.IPrintableControl), Title)
        Dim previewWindow As New DevExpress.Xpf.Printing.DocumentPreviewWindow()
        previewWindow.PreviewControl.DocumentSource = printableLink
        DevExpress.Xpf.Core.ThemeManager.SetThemeName(previewWindow, DevExpress.Xpf.Core.ThemeManager.GetThemeName(Chart1))

        DiagramXY.ActualDefaultPane.AxisXScrollBarOptions = New ScrollBarOptions With {.Visible = False}

        Chart1.PrintOptions = New ChartPrintOptions With {.SizeMode = PrintSizeMode.ProportionalZoom}
        printableLink.CreateDocument(True)
        previewWindow.Show()

        DiagramXY.ActualDefaultPane.AxisXScrollBarOptions.Visible = True

    End Sub

    ''' <summary>
    ''' The chart is rendered to an in-memory image, rewound to position 0 so the Bitmap reads from
    ''' the start, and placed on the clipboard. The bitmap and stream are then released, and the
    ''' scrollbar hidden for the capture is restored.
    ''' </summary>
    Public Sub CopyChart()

        DiagramXY.ActualDefaultPane.AxisXScrollBarOptions = New ScrollBarOptions With {.Visible = False}

        Dim memStream As New System.IO.MemoryStream()

        Chart1.ExportToImage(memStream)
        memStream.Position = 0
        Dim bm As New System.Drawing.Bitmap(memStream)

        My.Computer.Clipboard.SetImage(bm)
        bm.Dispose()

        memStream.Close()
        memStream.Dispose()

        DiagramXY.ActualDefaultPane.AxisXScrollBarOptions.Visible = True

    End Sub

    ''' <summary>
    ''' The X scrollbar is hidden only while the image is written to FileName, so it is left out of
    ''' the saved picture.
    ''' </summary>
    Public Sub SaveChart(FileName As String)

        DiagramXY.ActualDefaultPane.AxisXScrollBarOptions = New ScrollBarOptions With {.Visible = False}

        Chart1.ExportToImage(FileName)
        DiagramXY.ActualDefaultPane.AxisXScrollBarOptions.Visible = True

    End Sub

End Class
End Namespace
