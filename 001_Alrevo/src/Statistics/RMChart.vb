' Wraps a native chart library, reached through the RMC_ routines of RMChartModule, behind IChart
' to draw bar, line, area, pie and donut charts into a window handle. InitializeChart creates the
' native chart once, CreateChart resets it and rebuilds region, caption, grid, axes and legend,
' and SetData turns the ChartValues list into series, scales the data axis and sets legend and
' axis labels. Setters that change appearance push the change to the native chart and redraw
' unless BeginUpdate has suspended drawing; EndUpdate clears that flag and draws once. SeriesCount
' mirrors how many series the native chart holds, and zeroing it makes the next SetData rebuild
' the chart and re-add every series. Every native call uses the chart ID ID_RMC1, and nearly all
' pass region index 1.
Option Strict Off
Option Explicit On
Imports Alrevo.Statistics.RMChartModule

Namespace Alrevo.Statistics
Public Class RMChart
    Implements IChart
    ''' <summary>
    ''' Chart identifier passed to every native call in this class.
    ''' </summary>
    Const ID_RMC1 As Integer = 2000
    ''' <summary>
    ''' Remembers whether the previous SetData saw more than 50 values in the first series, so the
    ''' reset of series, value labels and X grid happens only when that mode flips.
    ''' </summary>
    Private StaticManyValues As Boolean
    ''' <summary>
    ''' Count of series added since the last RMC_Reset; SetData rebuilds when it differs from the
    ''' list count, and the per-series loops in the setters use it as their upper bound.
    ''' </summary>
    Private SeriesCount As Integer
    ''' <summary>
    ''' True for line, area and bar, false for pie and donut; decides whether CreateChart adds grid
    ''' and axes and whether the legend shows series titles or the first series' category labels.
    ''' </summary>
    Private ChartIsGridBased As Boolean = True
    ''' <summary>
    ''' True between BeginUpdate and EndUpdate; every place that would call RMC_Draw skips it while
    ''' this is set.
    ''' </summary>
    Private IsUpdated As Boolean = False

    ''' <summary>
    ''' Coarse family of the current chart type, used by the ChartType setter to choose between a
    ''' cheap restyle and a full rebuild.
    ''' </summary>
    Private SeriesType As eSeriesType = eSeriesType.Bar

    Private m_ControlHandle As IntPtr
    Public Property ControlHandle() As IntPtr Implements IChart.ControlHandle
        Get
            Return m_ControlHandle
        End Get
        Set(ByVal value As IntPtr)
            m_ControlHandle = value
        End Set
    End Property

    Private m_ControlSize As Size
    Public Property ControlSize() As Size Implements IChart.ControlSize
        Get
            Return m_ControlSize
        End Get
        Set(ByVal value As Size)
            m_ControlSize = value
        End Set
    End Property

    Private m_ChartType As eChartType = eChartType.Bar3D
    Public Property ChartType() As eChartType Implements IChart.ChartType
        Get
            Return m_ChartType
        End Get
        Set(ByVal value As eChartType)
            ' Example: Bar to Bar3D keeps the Bar family, so only SetSeriesStyle runs; Bar to Pie
            ' changes Bar to Gridless, so CreateChart resets the chart (zeroing SeriesCount) and
            ' SetData re-adds pie series.
            If m_ChartType <> value Then
                m_ChartType = value

                Dim temp As eSeriesType = SeriesType
                Select Case value
                    Case eChartType.Line, eChartType.Line3D, eChartType.Area, eChartType.Area3D
                        ChartIsGridBased = True
                        SeriesType = eSeriesType.Line
                    Case eChartType.Bar, eChartType.Bar3D
                        ChartIsGridBased = True
                        SeriesType = eSeriesType.Bar
                    Case eChartType.Pie, eChartType.Pie3D, eChartType.Donut, eChartType.Donut3D
                        ChartIsGridBased = False
                        SeriesType = eSeriesType.Gridless
                End Select

                ' Same family means the existing series can keep their data and just take the new
                ' style; a different family needs new series of another kind.
                If temp = SeriesType Then
                    SetSeriesStyle()
                Else
                    CreateChart()
                    SetData()
                End If
            End If
        End Set
    End Property

    Private m_Title As String = ""
    Public Property Title() As String Implements IChart.Title
        Get
            Return m_Title
        End Get
        Set(ByVal value As String)
            ' Stored only; it appears at the next CreateChart and is pushed again by SetData when
            ' non-empty.
            m_Title = value
        End Set
    End Property

    Private m_Footer As String = ""
    Public Property Footer() As String Implements IChart.Footer
        Get
            Return m_Footer
        End Get
        Set(ByVal value As String)
            ' Stored only; used as the region footer at the next CreateChart.
            m_Footer = value
        End Set
    End Property

    Private m_LabelX As String = ""
    Public Property LabelX() As String Implements IChart.LabelX
        Get
            Return m_LabelX
        End Get
        Set(ByVal value As String)
            ' Stored only; applied at the next CreateChart or SetData.
            m_LabelX = value
        End Set
    End Property

    Private m_LabelY As String = ""
    Public Property LabelY() As String Implements IChart.LabelY
        Get
            Return m_LabelY
        End Get
        Set(ByVal value As String)
            m_LabelY = value
        End Set
    End Property

    Private m_Units As String = ""
    Public Property Units() As String Implements IChart.Units
        Get
            Return m_Units
        End Get
        Set(ByVal value As String)
            ' Stored only; passed to the data axis when CreateChart next runs.
            m_Units = value
        End Set
    End Property

    Private m_RoundDigits As Integer = 0
    Public Property RoundDigits() As Integer Implements IChart.RoundDigits
        Get
            Return m_RoundDigits
        End Get
        Set(ByVal value As Integer)
            ' Stored only; SetData passes it as the data axis decimal digits.
            m_RoundDigits = value
        End Set
    End Property

    Private m_ValueLabel As Boolean = True
    Public Property ValueLabel() As Boolean Implements IChart.ValueLabel
        Get
            Return m_ValueLabel
        End Get
        Set(ByVal value As Boolean)
            If m_ValueLabel <> value Then
                m_ValueLabel = value
                Dim lResult As Long
                ' Only existing series 1..SeriesCount are updated; the label mode depends on the
                ' chart type through GetValueLabels.
                For i As Integer = 1 To SeriesCount
                    lResult = RMC_SetSeriesValuelabel(ID_RMC1, 1, i, GetValueLabels())
                Next
                If IsUpdated = False Then
                    lResult = RMC_Draw(ID_RMC1)
                End If
            End If
        End Set
    End Property

    Private m_GridX As Boolean = True
    Public Property GridX() As Boolean Implements IChart.GridX
        Get
            Return m_GridX
        End Get
        Set(ByVal value As Boolean)
            If m_GridX <> value Then
                m_GridX = value
                ' GridX drives the label axis line style, and GridY below drives the data axis
                ' line style.
                Dim lResult As Long = RMC_SetLAXLineStyle(ID_RMC1, 1, GetAxisLineStyleX())
                If IsUpdated = False Then
                    lResult = RMC_Draw(ID_RMC1)
                End If
            End If
        End Set
    End Property

    Private m_GridY As Boolean = True
    Public Property GridY() As Boolean Implements IChart.GridY
        Get
            Return m_GridY
        End Get
        Set(ByVal value As Boolean)
            If m_GridY <> value Then
                m_GridY = value
                Dim lResult As Long = RMC_SetDAXLineStyle(ID_RMC1, 1, GetAxisLineStyleY())
                If IsUpdated = False Then
                    lResult = RMC_Draw(ID_RMC1)
                End If
            End If
        End Set
    End Property

    Private m_Legend As Boolean = True
    Public Property Legend() As Boolean Implements IChart.Legend
        Get
            Return m_Legend
        End Get
        Set(ByVal value As Boolean)
            ' Stored only; a legend is added by the next CreateChart and its text is filled by
            ' SetData, so turning it off leaves an existing legend in place until CreateChart
            ' runs.
            m_Legend = value
        End Set
    End Property

    Private m_Transparent As Boolean = True
    Public Property Transparent() As Boolean Implements IChart.Transparent
        Get
            Return m_Transparent
        End Get
        Set(ByVal value As Boolean)
            If m_Transparent <> value Then
                m_Transparent = value
                Dim lResult As Long
                ' The native lucent flag takes 1 for transparent and 0 for opaque.
                Dim LucentValue As Integer = 0
                If m_Transparent Then
                    LucentValue = 1
                End If
                For i As Integer = 1 To SeriesCount
                    lResult = RMC_SetSeriesLucent(ID_RMC1, 1, i, LucentValue)
                Next
                If IsUpdated = False Then
                    lResult = RMC_Draw(ID_RMC1)
                End If
            End If
        End Set
    End Property

    Private m_Gradient As Boolean = True
    Public Property Gradient() As Boolean Implements IChart.Gradient
        Get
            Return m_Gradient
        End Get
        Set(ByVal value As Boolean)
            If m_Gradient <> value Then
                m_Gradient = value
                ' SetSeriesStyle reapplies the type's gradient or flat style to each existing
                ' series and redraws.
                SetSeriesStyle()
            End If
        End Set
    End Property

    Private m_Rotate As Boolean = False
    Public Property Rotate() As Boolean Implements IChart.Rotate
        Get
            Return m_Rotate
        End Get
        Set(ByVal value As Boolean)
            If m_Rotate <> value Then
                m_Rotate = value
                Dim lResult As Long
                lResult = RMC_SetDAXAlignment(ID_RMC1, 1, GetDaxAlignment())
                lResult = RMC_SetLAXAlignment(ID_RMC1, 1, GetLaxAlignment())
                ' Bar series take m_Rotate when they are created, so zeroing SeriesCount makes the
                ' next SetData rebuild them; during an update this rebuild waits for an explicit
                ' SetData call.
                SeriesCount = 0
                If IsUpdated = False Then
                    SetData()
                End If
            End If
        End Set
    End Property

    Private m_ConstMaxY As Boolean = True
    Public Property ConstMaxY() As Boolean Implements IChart.ConstMaxY
        Get
            Return m_ConstMaxY
        End Get
        Set(ByVal value As Boolean)
            ' When true, a positive MaxY or negative MinY stored on a ChartValues replaces that
            ' series' own data extremes in the axis scaling.
            m_ConstMaxY = value
        End Set
    End Property

    ''' <summary>
    ''' One entry per series; the first entry's value count and LabelList also supply the label axis
    ''' ticks and labels.
    ''' </summary>
    Private m_ChartValueList As New List(Of ChartValues)
    Public Property ChartValueList() As System.Collections.Generic.List(Of ChartValues) Implements IChart.ChartValueList
        Get
            Return m_ChartValueList
        End Get
        Set(ByVal value As System.Collections.Generic.List(Of ChartValues))
            ' The caller's list becomes the internal list itself, and nothing is redrawn until
            ' SetData.
            m_ChartValueList = value
        End Set
    End Property

    ''' <summary>
    ''' Set by InitializeChart; CreateChart and SetData return at once while it is false.
    ''' </summary>
    Private m_ChartInitilized As Boolean = False
    Public ReadOnly Property ChartInitilized() As Boolean Implements IChart.ChartInitilized
        Get
            Return m_ChartInitilized
        End Get
    End Property

    ''' <summary>
    ''' Creates no native chart; the caller must set ControlHandle and ControlSize and call
    ''' InitializeChart before charting does anything.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal pControlHandle As IntPtr, ByVal pControlSize As Size)
        ' Stores the window handle and size before InitializeChart, which reads both.
        MyClass.New()
        m_ControlHandle = pControlHandle
        m_ControlSize = pControlSize
        InitializeChart()
    End Sub

    Public Sub BeginUpdate() Implements IChart.BeginUpdate
        ' A plain flag with no nesting count, so a single EndUpdate resumes drawing however many
        ' BeginUpdate calls preceded it.
        IsUpdated = True
    End Sub

    Public Sub EndUpdate() Implements IChart.EndUpdate
        ' Draws once unconditionally, catching up on every change made while drawing was
        ' suspended.
        IsUpdated = False
        Dim lResult As Long = RMC_Draw(ID_RMC1)
    End Sub

    Public Sub RedrawChart() Implements IChart.RedrawChart
        ' Resizes the native control to the stored size; the other RedrawChart overload stores a
        ' new size first.
        Dim lResult As Long = RMC_SetCtrlSize(ID_RMC1, m_ControlSize.Width, m_ControlSize.Height, 0)
    End Sub
    Public Sub RedrawChart(ByVal NewSize As Size) Implements IChart.RedrawChart
        m_ControlSize = NewSize
        RedrawChart()
    End Sub

    Public Sub InitializeChart()
        ' Creates the native chart inside the window handle, narrowed to 32 bits by ToInt32, with
        ' a white background, default colors and the system message box font name.
        Dim lResult As Long = RMC_CreateChart(m_ControlHandle.ToInt32, ID_RMC1, 0, 0, _
                            m_ControlSize.Width, m_ControlSize.Height, _
                            System.Drawing.Color.White.ToArgb, _
                            0, _
                            False, _
                            "", _
                            System.Drawing.SystemFonts.MessageBoxFont.Name, 0, _
                                RMC_Colors.ColorDefault)
        m_ChartInitilized = True
    End Sub

    Public Sub CreateChart() Implements IChart.CreateChart
        If Not m_ChartInitilized Then Exit Sub
        ' The reset removes all regions and series, so SeriesCount is zeroed to stay in step with
        ' the native chart.
        Dim lResult As Long = RMC_Reset(ID_RMC1)
        SeriesCount = 0
        lResult = RMC_AddRegion(ID_RMC1, 5, 5, -5, -5, m_Footer, False)
        ' Caption in region 1 with the current title at font size 14.
        lResult = RMC_AddCaption(ID_RMC1, 1, m_Title, _
                                     RMC_Colors.ColorDefault, _
                                     RMC_Colors.ColorDefault, 14, False)

        ' Pie and donut charts have no grid or axes, so only grid-based types add them; the axis
        ' side follows m_Rotate and the axis lines follow the grid flags.
        If ChartIsGridBased Then
            lResult = RMC_AddGrid(ID_RMC1, 1, _
                                  RMC_Colors.ColorDefault, _
                                  True, 0, 0, 0, 0, _
                                  GridBicolorMode.RMC_BICOLOR_NONE)
            'Default data axis
            lResult = RMC_AddDataAxis(ID_RMC1, 1, _
                                      GetDaxAlignment(), 0, 0, 0, 8, _
                                      0, 0, _
                                      GetAxisLineStyleY(), 0, _
                                      m_Units, m_LabelY, _
                                      "", _
                                      TextAlignment.RMC_TEXTCENTER)
            'Default label axis
            lResult = RMC_AddLabelAxis(ID_RMC1, 1, "", 1, 5, _
                                          GetLaxAlignment(), 8, _
                                          RMC_Colors.ColorDefault, TextAlignment.RMC_TEXTCENTER, _
                                          RMC_Colors.ColorDefault, _
                                          GetAxisLineStyleX(), m_LabelX)
        End If
        'Legend
        If m_Legend Then
            ' CreateChart adds no series; SetData adds them afterwards and also fills in the
            ' legend text.
            lResult = RMC_AddLegend(ID_RMC1, 1, "", _
                                      LegendAlignment.RMC_LEGEND_TOP, _
                                      RMC_Colors.ColorDefault, _
                                      LegendStyle.RMC_LEGENDNORECT, _
                                      RMC_Colors.ColorDefault, _
                                      8, False)
        End If

        If IsUpdated = False Then
            lResult = RMC_Draw(ID_RMC1)
        End If
    End Sub

    ''' <summary>
    ''' Adds a grouped bar series whose style depends on Bar or Bar3D and the gradient flag,
    ''' horizontal when m_Rotate is set; incrementing SeriesCount keeps it equal to the native
    ''' series index just created.
    ''' </summary>
    Private Sub AddBarSeries()
        'Barchart
        Dim lResult As Long
        lResult = RMC_AddBarSeries(ID_RMC1, 1, 0, 0, BarSeriesType.RMC_BARGROUP, _
                                   GetBarSeriesStyle(), m_Transparent, _
                                   RMC_Colors.ColorDefault, m_Rotate, 1, _
                                   GetValueLabels(), _
                                   1, Hatchmodes.RMC_HATCHBRUSH_OFF)
        SeriesCount += 1
    End Sub

    Private Sub AddLineSeries()
        'Linechart
        Dim lResult As Long
        ' This local shadows the SeriesType field. For bar or pie types, reached when SetData
        ' forces lines for more than 50 values, neither case matches and the enum's default value
        ' is passed.
        Dim SeriesType As LineSeriesType
        Select Case m_ChartType
            Case eChartType.Area, eChartType.Area3D
                SeriesType = LineSeriesType.RMC_AREA
            Case eChartType.Line, eChartType.Line3D
                SeriesType = LineSeriesType.RMC_LINE
        End Select
        lResult = RMC_AddLineSeries(ID_RMC1, 1, 0, 0, 0, 0, _
                                SeriesType, _
                                GetLineSeriesStyle(), SeriesLineStyles.RMC_LSTYLE_LINE, _
                                m_Transparent, _
                                RMC_Colors.ColorDefault, SeriesSymbolStyles.RMC_SYMBOL_NONE, 1, _
                                GetValueLabels(), Hatchmodes.RMC_HATCHBRUSH_OFF)
        SeriesCount += 1
    End Sub

    ''' <summary>
    ''' Adds a full pie or donut series whose style comes from the chart type and gradient flag.
    ''' </summary>
    Private Sub AddGridlessSeries()
        'Special charts
        Dim lResult As Long = RMC_AddGridlessSeries(ID_RMC1, 1, 0, 0, 0, 0, _
                                 GetGridlessSeriesStyle(), _
                                 PieDonutAlignment.RMC_FULL, 0, _
                                 m_Transparent, _
                                 GetValueLabels(), Hatchmodes.RMC_HATCHBRUSH_OFF, 0)
        SeriesCount += 1
    End Sub

    Private Sub SetSeriesStyle()
        Dim lResult As Long
        ' Restyles only series that already exist; with SeriesCount at zero it just redraws.
        For i As Integer = 1 To SeriesCount
            Select Case m_ChartType
                Case eChartType.Bar, eChartType.Bar3D
                    lResult = RMC_SetSeriesStyle(ID_RMC1, 1, i, GetBarSeriesStyle())
                Case eChartType.Line, eChartType.Line3D, eChartType.Area, eChartType.Area3D
                    lResult = RMC_SetSeriesStyle(ID_RMC1, 1, i, GetLineSeriesStyle())
                Case eChartType.Pie, eChartType.Pie3D, eChartType.Donut, eChartType.Donut3D
                    lResult = RMC_SetSeriesStyle(ID_RMC1, 1, i, GetGridlessSeriesStyle())
            End Select
        Next
        If IsUpdated = False Then
            lResult = RMC_Draw(ID_RMC1)
        End If
    End Sub

    ''' <summary>
    ''' Pie and donut use the twin label mode that skips zero values, other types the default mode,
    ''' and none at all when ValueLabel is off.
    ''' </summary>
    Private Function GetValueLabels() As ValueLabels
        If m_ValueLabel Then
            Select Case m_ChartType
                Case eChartType.Pie, eChartType.Pie3D, eChartType.Donut, eChartType.Donut3D
                    Return ValueLabels.RMC_VLABEL_TWIN_NOZERO
                Case Else
                    Return ValueLabels.RMC_VLABEL_DEFAULT
            End Select
        End If
        Return ValueLabels.RMC_VLABEL_NONE
    End Function

    Private Function GetAxisLineStyleX() As AxisLineStyle
        If m_GridX Then
            Return AxisLineStyle.RMC_LINESTYLESOLID
        End If
        Return AxisLineStyle.RMC_LINESTYLENONE
    End Function

    Private Function GetAxisLineStyleY() As AxisLineStyle
        If m_GridY Then
            Return AxisLineStyle.RMC_LINESTYLESOLID
        End If
        Return AxisLineStyle.RMC_LINESTYLENONE
    End Function

    ''' <summary>
    ''' For non-bar types no case matches and the function returns the enum's default value; the two
    ''' style functions below behave the same way.
    ''' </summary>
    Private Function GetBarSeriesStyle() As BarSeriesStyle
        Select Case m_ChartType
            Case eChartType.Bar
                If m_Gradient Then Return BarSeriesStyle.RMC_BAR_FLAT_GRADIENT1
                Return BarSeriesStyle.RMC_BAR_FLAT
            Case eChartType.Bar3D
                If m_Gradient Then Return BarSeriesStyle.RMC_BAR_3D_GRADIENT
                Return BarSeriesStyle.RMC_BAR_3D
        End Select
    End Function
    Private Function GetLineSeriesStyle() As LineSeriesStyle
        Select Case m_ChartType
            Case eChartType.Area
                If m_Gradient Then Return LineSeriesStyle.RMC_AREA_FLAT_GRADIENT_C
                Return LineSeriesStyle.RMC_AREA_FLAT
            Case eChartType.Area3D
                If m_Gradient Then Return LineSeriesStyle.RMC_AREA_3D_GRADIENT_C
                Return LineSeriesStyle.RMC_AREA_3D
            Case eChartType.Line
                Return LineSeriesStyle.RMC_LINE_FLAT
            Case eChartType.Line3D
                Return LineSeriesStyle.RMC_LINE_CABLE
        End Select
    End Function

    Private Function GetGridlessSeriesStyle() As GridlessSeriesStyle
        Select Case m_ChartType
            Case eChartType.Donut
                If m_Gradient Then Return GridlessSeriesStyle.RMC_DONUT_GRADIENT
                Return GridlessSeriesStyle.RMC_DONUT_FLAT
            Case eChartType.Donut3D
                If m_Gradient Then Return GridlessSeriesStyle.RMC_DONUT_3D_GRADIENT
                Return GridlessSeriesStyle.RMC_DONUT_3D
            Case eChartType.Pie
                If m_Gradient Then Return GridlessSeriesStyle.RMC_PIE_GRADIENT
                Return GridlessSeriesStyle.RMC_PIE_FLAT
            Case eChartType.Pie3D
                If m_Gradient Then Return GridlessSeriesStyle.RMC_PIE_3D_GRADIENT
                Return GridlessSeriesStyle.RMC_PIE_3D
        End Select
    End Function

    ''' <summary>
    ''' Rotation swaps the axes: the data axis moves to the bottom and the label axis to the left,
    ''' giving horizontal bars.
    ''' </summary>
    Private Function GetDaxAlignment() As DAxisAlignment
        If m_Rotate Then Return DAxisAlignment.RMC_DATAAXISBOTTOM
        Return DAxisAlignment.RMC_DATAAXISLEFT
    End Function

    Private Function GetLaxAlignment() As LAxisAlignment
        If m_Rotate Then Return LAxisAlignment.RMC_LABELAXISLEFT
        Return LAxisAlignment.RMC_LABELAXISBOTTOM
    End Function

    ''' <summary>
    ''' Updates the native chart from m_ChartValueList: picks the value-count mode, rebuilds when
    ''' the series count differs, scales the data axis over all series, sets legend and axis labels,
    ''' then writes each series' values.
    ''' </summary>
    Public Sub SetData() Implements IChart.SetData
        If Not m_ChartInitilized Then Exit Sub
        Dim lResult As Long
        ' With no series nothing is changed, so the previous chart stays on screen.
        If m_ChartValueList.Count = 0 Then
            Exit Sub
        End If

        Dim ManyValues As Boolean

        ' Only the first series' length is tested. Crossing the 50-value threshold zeroes
        ' SeriesCount to force a rebuild and writes the value-label and X-grid fields directly, so
        ' a rebuilt chart starts without them above 50 values and with them at 50 or fewer.
        If m_ChartValueList(0).ValueList.Count > 50 Then
            ManyValues = True
            If StaticManyValues <> ManyValues Then
                StaticManyValues = ManyValues
                SeriesCount = 0
                m_ValueLabel = False
                m_GridX = False
            End If
        Else
            ManyValues = False
            If StaticManyValues <> ManyValues Then
                StaticManyValues = ManyValues
                SeriesCount = 0
                m_ValueLabel = True
                m_GridX = True
            End If
        End If

        Dim i As Integer = 1
        Dim MaxY As Single = 0
        Dim MinY As Single = 0
        Dim TempMaxY, TempMinY As Single
        Dim CreateSeries As Boolean

        ' A rebuild is needed whenever the native series count no longer matches the list,
        ' including after any code path has zeroed SeriesCount.
        If SeriesCount <> m_ChartValueList.Count Then
            CreateChart()
            CreateSeries = True
        Else
            CreateSeries = False
        End If
        Dim Value As Single
        Dim Label As String
        Dim LabelString As String
        Dim CurrentClass As ChartValues

        ' MaxY and MinY start at 0, so the axis range always includes zero even when every value
        ' is positive or every value is negative.
        For Each CurrentClass In m_ChartValueList
            If m_ConstMaxY And CurrentClass.MaxY > 0 Then
                TempMaxY = CurrentClass.MaxY
            Else
                TempMaxY = CurrentClass.GetMaxValue()
            End If
            If TempMaxY > MaxY Then MaxY = TempMaxY
            If m_ConstMaxY And CurrentClass.MinY < 0 Then
                TempMinY = CurrentClass.MinY
            Else
                TempMinY = CurrentClass.GetMinValue()
            End If
            If TempMinY < MinY Then MinY = TempMinY
        Next
        ' The checks run in order and each sees the previous result. Examples: 0.4 gives 1, 7
        ' gives 10, 47 gives 50, 95 gives 100, 340 gives 360, 2500 gives 3000; 100 becomes 110 and
        ' then 130, 1000 becomes 1020 and then 2000; above 10000 nothing changes.
        If MaxY <= 1 Then MaxY = 1
        If MaxY > 1 And MaxY <= 10 Then MaxY = 10
        If MaxY > 10 And MaxY <= 100 Then MaxY = (Int(MaxY / 10) + 1) * 10
        If MaxY > 100 And MaxY <= 1000 Then MaxY = (Int(MaxY / 10) + 2) * 10
        If MaxY > 1000 And MaxY <= 10000 Then MaxY = (Int(MaxY / 1000) + 1) * 1000
        If MinY > 0 Then MinY = 0
        ' Int rounds toward negative infinity, so -47 gives (-5 - 1) * 10 = -60, -340 gives -360
        ' and -2500 gives (-3 - 1) * 1000 = -4000; -0.5 gives -1 and -5 gives -10.
        If MinY < 0 And MinY >= -1 Then MinY = -1
        If MinY < -1 And MinY >= -10 Then MinY = -10
        If MinY < -10 And MinY >= -100 Then MinY = (Int(MinY / 10) - 1) * 10
        If MinY < -100 And MinY >= -1000 Then MinY = (Int(MinY / 10) - 2) * 10
        If MinY < -1000 And MinY >= -10000 Then MinY = (Int(MinY / 1000) - 1) * 1000
        lResult = RMC_SetDAXMaxValue(ID_RMC1, 1, MaxY, 0)
        lResult = RMC_SetDAXMinValue(ID_RMC1, 1, MinY, 0)
        ' 11 ticks make ten equal intervals, so a 0 to 50 axis is marked every 5.
        lResult = RMC_SetDAXTickcount(ID_RMC1, 1, 11) 'TickCount = Intervals +1
        lResult = RMC_SetDAXDecimalDigits(ID_RMC1, 1, m_RoundDigits, 0)
        lResult = RMC_SetLAXText(ID_RMC1, 1, m_LabelX)
        lResult = RMC_SetDAXText(ID_RMC1, 1, m_LabelY, 0)
        'Legend
        If m_Legend Then
            ' Legend entries are joined with "*" and the trailing separator is trimmed; pie charts
            ' list the first series' categories because each slice is one category, and grid
            ' charts list the series titles.
            LabelString = ""
            If Not ChartIsGridBased Then
                For Each Label In m_ChartValueList(0).LabelList
                    LabelString = LabelString & Label & "*"
                Next
            Else
                For Each CurrentClass In m_ChartValueList
                    LabelString = LabelString & CurrentClass.Title & "*"
                Next
            End If
            LabelString = LabelString.TrimEnd("*"c)
            lResult = RMC_SetLegendText(ID_RMC1, 1, LabelString)
        End If
        If m_Title.Length > 0 Then lResult = RMC_SetCaptionText(ID_RMC1, 1, m_Title)
        ' The label axis gets one tick per value of the first series.
        lResult = RMC_SetLAXTickCount(ID_RMC1, 1, m_ChartValueList(0).ValueList.Count)
        ' Above 50 values the category labels are left out.
        If Not ManyValues Then
            LabelString = ""
            For Each Label In m_ChartValueList(0).LabelList
                LabelString = LabelString & Label & "*"
            Next
            LabelString = LabelString.TrimEnd("*"c)
            lResult = RMC_SetLAXLabels(ID_RMC1, 1, LabelString)
        End If
        For Each CurrentClass In m_ChartValueList
            ' New series are added only during a rebuild; above 50 values every type becomes a
            ' line series so the points stay readable.
            If CreateSeries Then
                If ManyValues Then
                    AddLineSeries()
                Else
                    Select Case m_ChartType
                        Case eChartType.Area, eChartType.Area3D, eChartType.Line, eChartType.Line3D
                            AddLineSeries()
                        Case eChartType.Bar, eChartType.Bar3D
                            AddBarSeries()
                        Case eChartType.Pie, eChartType.Pie3D, eChartType.Donut, eChartType.Donut3D
                            AddGridlessSeries()
                    End Select
                End If
            End If
            ' Declares the series' value count before its values are written one by one at
            ' positions 1..n; series index i matches creation order because both loops walk the
            ' same list.
            lResult = RMC_SetSeriesData(ID_RMC1, 1, i, 0, CurrentClass.ValueList.Count, 0)
            Dim x As Integer = 1
            For Each Value In CurrentClass.ValueList
                lResult = RMC_SetSeriesSingleData(ID_RMC1, 1, i, Value, x, 0)
                x += 1
            Next
            i += 1
        Next
        If IsUpdated = False Then
            lResult = RMC_Draw(ID_RMC1)
        End If
    End Sub
    Public Sub SetData(ByVal Values As ChartValues) Implements IChart.SetData
        ' Replaces all series with this single one.
        m_ChartValueList.Clear()
        m_ChartValueList.Add(Values)
        SetData()
    End Sub
    Public Sub SetData(ByVal ValueList As List(Of ChartValues)) Implements IChart.SetData
        ' Copying first means passing the internal list itself still works; without the copy,
        ' Clear would empty the source before AddRange read it.
        Dim copy As New List(Of ChartValues)(ValueList)
        m_ChartValueList.Clear()
        m_ChartValueList.AddRange(copy)
        SetData()
    End Sub
    Public Sub SetData(ByVal RedrawSeries As Boolean) Implements IChart.SetData
        If RedrawSeries Then
            ' Zeroing SeriesCount makes SetData reset the chart and re-add every series instead of
            ' only rewriting values.
            SeriesCount = 0
        End If
        SetData()
    End Sub

    ''' <summary>
    ''' Families of chart types that share one native series kind.
    ''' </summary>
    Private Enum eSeriesType
        Line = 0
        Bar = 1
        Gridless = 2
    End Enum
    Public Sub SaveToFile(ByVal FileName As String) Implements IChart.SaveToFile
        ' Renders the current chart straight to the named file.
        Dim lResult As Long = RMC_Draw2File(ID_RMC1, FileName, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' CreateDC with the WINSPOOL driver opens a device context for a printer by name; DeleteDC
    ''' releases it.
    ''' </summary>
    Private Declare Function CreateDC Lib "gdi32.dll" Alias "CreateDC" (ByVal lpszDriver As String, ByVal lpszDevice As String, ByVal lpszOutput As String, ByVal lpInitData As IntPtr) As IntPtr
    Private Declare Function DeleteDC Lib "gdi32.dll" (ByVal hdc As IntPtr) As Boolean

    ''' <summary>
    ''' Draw to printer
    ''' </summary>
    Public Sub DrawToPrinter() Implements IChart.DrawToPrinter
        Dim lResult As Long = RMC_Draw2Printer(ID_RMC1, 0, 0, 0, 0, 0, 0)
    End Sub
    Public Sub DrawToPrinter(ByVal PrinterName As String) Implements IChart.DrawToPrinter
        ' The device context lives only for this call and is deleted after drawing; if CreateDC
        ' fails it returns zero and that zero is passed through.
        Dim handle As IntPtr = CreateDC("WINSPOOL", PrinterName, Nothing, IntPtr.Zero)
        Dim lResult As Long = RMC_Draw2Printer(ID_RMC1, handle.ToInt32, 0, 0, 0, 0, 0)
        DeleteDC(handle)
    End Sub
    Public Sub DrawToPrinter(ByVal PrinterName As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer) Implements IChart.DrawToPrinter
        ' Both positional overloads build a Rectangle and hand it to the rectangle overload.
        DrawToPrinter(PrinterName, New Rectangle(x, y, width, height))
    End Sub
    Public Sub DrawToPrinter(ByVal PrinterName As String, ByVal location As System.Drawing.Point, ByVal size As System.Drawing.Size) Implements IChart.DrawToPrinter
        DrawToPrinter(PrinterName, New Rectangle(location, size))
    End Sub
    Public Sub DrawToPrinter(ByVal PrinterName As String, ByVal rect As Rectangle) Implements IChart.DrawToPrinter
        Dim handle As IntPtr = CreateDC("WINSPOOL", PrinterName, Nothing, IntPtr.Zero)
        ' The rectangle gives the position and size of the chart on the printer's device context.
        Dim lResult As Long = RMC_Draw2Printer(ID_RMC1, handle.ToInt32, rect.X, rect.Y, rect.Width, rect.Height, 0)
        DeleteDC(handle)
    End Sub

    Public Sub CopyAsBMP() Implements IChart.CopyAsBMP
        ' The background is set to white only for the copy, then restored to the system control
        ' color rather than the white used at creation; the same pattern serves the two EMF copies
        ' below.
        Dim lresult As Long = RMC_SetCtrlBGColor(ID_RMC1, RMC_Colors.White)
        lresult = RMC_Draw2Clipboard(ID_RMC1, RMCFileType.RMC_BMP)
        lresult = RMC_SetCtrlBGColor(ID_RMC1, SystemColors.Control.ToArgb)
    End Sub

    Public Sub CopyAsEMF() Implements IChart.CopyAsEMF
        Dim lresult As Long = RMC_SetCtrlBGColor(ID_RMC1, RMC_Colors.White)
        lresult = RMC_Draw2Clipboard(ID_RMC1, RMCFileType.RMC_EMF)
        lresult = RMC_SetCtrlBGColor(ID_RMC1, SystemColors.Control.ToArgb)
    End Sub

    Public Sub CopyAsEMFPlus() Implements IChart.CopyAsEMFPlus
        Dim lresult As Long = RMC_SetCtrlBGColor(ID_RMC1, RMC_Colors.White)
        lresult = RMC_Draw2Clipboard(ID_RMC1, RMCFileType.RMC_EMFPLUS)
        lresult = RMC_SetCtrlBGColor(ID_RMC1, SystemColors.Control.ToArgb)
    End Sub
End Class
End Namespace
