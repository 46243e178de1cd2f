' Draws one chart of a dive profile's time series onto a Graphics surface and maps mouse
' coordinates back to samples and values. SetupProfile reads the chosen series from a
' ProfileBuilder, or from a DecoPlan for the deco chart types, into m_ValueList. It also sets the
' shared scale state (MaxValue, MinValue, DiffValue, InvertProfile, ProfileCount), and it reruns
' whenever ProfileType, ProfileB, DecoPlan or ShowLine34 is assigned. DrawProfile then derives
' InnerRec from the target rectangle and InnerMargin and calls the draw helpers back to front,
' sending the warning, gas and deco types through DrawStatus instead. The hit-test and conversion
' functions (GetProfileIndex, GetRealValueX/Y, IsCursorOverMarker) read the rectangles and marker
' points left by the most recent draw, so their results match the screen only after a draw with
' the current size.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Alrevo.Logbook
''' <summary>
''' One instance holds one chart type at a time; its appearance properties are read on every draw,
''' while the scale fields are only recomputed by SetupProfile or OverwriteMaxMin.
''' </summary>
Public Class Profile

    ''' <summary>
    ''' Selects both the series SetupProfile loads and the drawing path: Warning, Gas, DecoLinesN2,
    ''' DecoLinesHe and DecoBars are drawn by DrawStatus, all others by the line renderers. The
    ''' values are also passed to ProfileBuilder.ProfilePoints to ask for a sample count.
    ''' </summary>
    Public Enum eProfileType
        Depth
        Temperature
        Pressure1
        Pressure2
        Pressure3
        RBT
        HeartRate
        AscentRate
        ppO2
        DecoTime
        OTU
        CNS
        Warning
        Gas
        DecoLinesN2
        DecoLinesHe
        DecoBars
        PressureComb
        PressureCalc
        SAC
    End Enum

    ''' <summary>
    ''' Only Dot and VertLine produce output at marker samples in the line renderers; None and
    ''' Crosshair draw nothing there, and the mouse crosshair is controlled separately by
    ''' ShowCrosshair.
    ''' </summary>
    Public Enum eMarkerType
        None
        Dot
        VertLine
        Crosshair
    End Enum

    ''' <summary>
    ''' Top of the primary scale. When both MaxValue and MinValue are zero, DrawProfile and
    ''' HasProfile treat the chart as empty.
    ''' </summary>
    Private MaxValue As Single
    ''' <summary>
    ''' Bounds of the secondary scale used for ProfileValue2: the depth stop trace, the deco stop
    ''' time and the ppO2 setpoint are drawn against MaxValue2/DiffValue2 instead of the primary
    ''' bounds.
    ''' </summary>
    Private MaxValue2 As Single
    Private MinValue As Single
    Private MinValue2 As Single
    ''' <summary>
    ''' Primary range, used as the divisor in GetDrawValueY and GetRealValueY; SetupProfile widens
    ''' equal non-zero bounds so it is not zero when a series is flat.
    ''' </summary>
    Private DiffValue As Single
    Private DiffValue2 As Single
    ''' <summary>
    ''' Average line value; -1 means no average, and DrawAverage only draws when it is above -1.
    ''' </summary>
    Private AvgValue As Single

    'Rectangles
    Private InnerRec As System.Drawing.Rectangle
    ''' <summary>
    ''' Both rectangles are recomputed at the start of every draw: OuterRec is the rectangle passed
    ''' in, InnerRec is the plot area inside InnerMargin; every coordinate conversion and hit test
    ''' uses the values of the last draw.
    ''' </summary>
    Private OuterRec As System.Drawing.Rectangle
    ''' <summary>
    ''' Rectangle of the last drawn selection, or an empty rectangle when no valid selection was
    ''' passed.
    ''' </summary>
    Private SelRec As System.Drawing.Rectangle

    ''' <summary>
    ''' When true (depth-based charts) GetDrawValueY measures from the bottom edge, so MaxValue
    ''' lands at the bottom and MinValue at the top, making larger depths lie lower on the chart.
    ''' </summary>
    Private InvertProfile As Boolean
    ''' <summary>
    ''' Pixel position to bookmark map rebuilt on every draw; only the straight-line renderer fills
    ''' it, and a second marker or gas switch falling on the same pixel is dropped.
    ''' </summary>
    Private MarkerDict As New Dictionary(Of Point, Bookmark)  'Profile marker points
    ''' <summary>
    ''' The marker whose label DrawMarkerText shows; a default pair with a Nothing value means no
    ''' label.
    ''' </summary>
    Private CurMarker As KeyValuePair(Of Point, Bookmark)  'Current marker
    ''' <summary>
    ''' Number of traces the line renderers draw: trace 1 (ProfileValue1) is always drawn, traces 2
    ''' to 4 need a count above 1, 2 and 3, so a value of 0 behaves like 1.
    ''' </summary>
    Private ProfileCount As Integer
    ''' <summary>
    ''' When true, DrawYScale prints a second label column right of the plot, converted through
    ''' MaxValue2 and DiffValue2.
    ''' </summary>
    Private SecondaryScale As Boolean

    ''' <summary>
    ''' Pixel X range of the measuring tool, copied from the last valid selection by DrawSelection;
    ''' while both are zero DrawMeasuring uses the middle third of the plot.
    ''' </summary>
    Private MeasStart As Integer
    Private MeasEnd As Integer

    ''' <summary>
    ''' Starts as Depth; the property setter only reruns SetupProfile when the type actually
    ''' changes.
    ''' </summary>
    Private m_ProfileType As eProfileType = eProfileType.Depth
    ''' <summary>
    ''' Source of every sample series and of the sampling interval in seconds, which SetupProfile
    ''' and DrawStatus clamp to 1..180.
    ''' </summary>
    Private m_ProfileB As New ProfileBuilder
    ''' <summary>
    ''' One ProfilePoint per sample, cleared and refilled by SetupProfile; sample i occupies the
    ''' slice ending at InnerRec.X + Width*(i+1)/Count in the line renderers.
    ''' </summary>
    Private m_ValueList As New List(Of ProfilePoint)
    ''' <summary>
    ''' Keyed by the tank IDs returned by GetTankID; the draw code checks ContainsKey before
    ''' reading, while CalcPPO2Rate expects key 0 to exist whenever the dictionary is not empty.
    ''' </summary>
    Private m_TankList As New Dictionary(Of Integer, Tank)
    ''' <summary>
    ''' Source of the DecoLinesN2, DecoLinesHe and DecoBars series; assigning DecoPlan also replaces
    ''' ProfileB with the plan's builder.
    ''' </summary>
    Private m_DecoPlan As New Alrevo.Calculations.Deco.DecoPlan
    Private m_ShowLine34 As Boolean = False
    Private m_ShowAllGasLabels As Boolean = False
    Private m_ShowMeasuring As Boolean = False
    ''' <summary>
    ''' Mean of ProfileValue1 over the measuring range, or -1 when measuring is off or the range is
    ''' a single pixel column.
    ''' </summary>
    Private m_AvgMeasValue As Single = -1
    Private m_UnitLabel As String = ""


    '### Properties ###
#Region "Properties"

    ''' <summary>
    ''' Changing the type clears and reloads m_ValueList and the scale, so MarkerList is re-applied
    ''' and CursorLinePosition is reset to -1.
    ''' </summary>
    Public Property ProfileType As eProfileType
        Get
            Return m_ProfileType
        End Get
        Set(ByVal value As eProfileType)
            If m_ProfileType <> value Then
                m_ProfileType = value
                SetupProfile()
            End If
        End Set
    End Property

    Public Property ProfileB As ProfileBuilder
        Get
            Return m_ProfileB
        End Get
        Set(ByVal value As ProfileBuilder)
            ' Assigning a builder always rebuilds, even when the same instance is assigned again,
            ' so this can be used to refresh the chart after the builder's data changed.
            m_ProfileB = value
            SetupProfile()
        End Set
    End Property


    Public Property ValueList As List(Of ProfilePoint)
        Get
            Return m_ValueList
        End Get
        Set(ByVal value As List(Of ProfilePoint))
            ' Replaces the list without touching MaxValue/MinValue; because the list is shared by
            ' reference, the next SetupProfile clears the caller's list as well.
            m_ValueList = value
        End Set
    End Property


    Public Property TankList As Dictionary(Of Integer, Tank)
        Get
            Return m_TankList
        End Get
        Set(ByVal value As Dictionary(Of Integer, Tank))
            ' Not copied; the chart reads it while drawing gas switches and gas blocks, and
            ' CalcPPO2Rate reads it during setup, so assign it before switching to the ppO2 type.
            m_TankList = value
        End Set
    End Property

    Public Property DecoPlan As Calculations.Deco.DecoPlan
        Get
            Return m_DecoPlan
        End Get
        Set(ByVal value As Calculations.Deco.DecoPlan)
            m_DecoPlan = value
            ' Goes through the ProfileB property so SetupProfile runs once with the plan's builder
            ' and reads the new plan for the deco types.
            ProfileB = m_DecoPlan.ProfileB
        End Set
    End Property

#End Region
    'Property


    'Configuration parameters
    Public Property IsRebreather As Boolean

    '### Appearance ###
#Region "Appearance"
    '### INNER BORDER ###
    Public Property InnerMargin As Padding = New Padding(25, 10, 15, 20)

    '### BORDER ###
    Public Property BorderThickness As Single = 1.5
    Public Property BorderColor As Color = Color.Black

    '### PROFILE ###
    Public Property ProfileThickness As Single = 2
    ''' <summary>
    ''' ProfileColor draws trace 1, ProfileColor2 trace 2 (ProfileValue2), ProfileColor3 trace 3 and
    ''' ProfileColor4 trace 4; ProfileColor also tints the deco lines, deco bars and average line.
    ''' </summary>
    Public Property ProfileColor As Color = Color.RoyalBlue
    Public Property ProfileColor2 As Color = Color.Goldenrod
    Public Property ProfileColor3 As Color = Color.Green
    Public Property ProfileColor4 As Color = Color.MediumTurquoise

    '### WARNING COLOR ###
    Public Property WarningColor As Color = Color.OrangeRed

    '### GRID ###
    Public Property GridThickness As Single = 1
    Public Property GridColor As Color = Color.FromArgb(255, 204, 204, 204)
    Public Property ShowGridX As Boolean = False
    Public Property ShowGridY As Boolean = False

    '### SCALE ###
    Public Property ShowScaleX As Boolean = True
    Public Property ShowScaleY As Boolean = True

    '### BACKGROUND ###
    Public Property BackColor1 As Color = System.Drawing.Color.FromArgb(255, 255, 255, 255)
    Public Property BackColor2 As Color = System.Drawing.Color.FromArgb(255, 237, 237, 237)

    '### FONT ###
    Public Property FontType As Font
    Public Property FontColor As Color = Color.Black

    '### MARKER ###
    Public Property MarkerType As eMarkerType
    ''' <summary>
    ''' Diameter of marker dots and gas switch circles, and the side of the square
    ''' IsCursorOverMarker tests around each marker point.
    ''' </summary>
    Public Property MarkerSize As Integer = 10
    ''' <summary>
    ''' Auto-property initializers run in declaration order, so this takes ProfileColor's initial
    ''' value and does not follow later changes to ProfileColor.
    ''' </summary>
    Public Property MarkerColor As Color = ProfileColor
    ''' <summary>
    ''' Bookmarks that SetupProfile re-applies to each rebuilt value list through
    ''' SetMarker(Bookmark).
    ''' </summary>
    Public Property MarkerList As New List(Of Bookmark)

    '### GAS SWITCH CIRCLE ###
    Public Property GasSwitchColor As Color = Color.FromArgb(160, Color.DarkGray)

    '### TICKS ###
    Public Property TickCount As Integer = 4
    ''' <summary>
    ''' Overwritten by SetupProfile for every chart type, so setting it by hand only lasts until the
    ''' next rebuild.
    ''' </summary>
    Public Property IsFixedTickCount As Boolean = False

    '### VALUES ###
    Public Property TickRound As Integer = 1
    Public Property ValuePrefix As String = ""
    Public Property ValueSuffix As String = ""
    Public Property ShowAverage As Boolean = False
    Public Property ShowDecoCeiling As Boolean = False

    ''' <summary>
    ''' The ppO2 setup draws four traces instead of two when this is set, hence the rebuild.
    ''' </summary>
    Public Property ShowLine34 As Boolean
        Get
            Return m_ShowLine34
        End Get
        Set(ByVal value As Boolean)
            m_ShowLine34 = value
            SetupProfile()
        End Set
    End Property


    '### LABELS ###
    Public Property ShowAllGasLabels As Boolean
        Get
            Return m_ShowAllGasLabels
        End Get
        Set(ByVal value As Boolean)
            m_ShowAllGasLabels = value
            ' DrawAllMarkers leaves CurMarker on the last dictionary entry, so turning the option
            ' off clears it to hide that leftover label.
            If m_ShowAllGasLabels = False Then
                CurMarker = New KeyValuePair(Of Point, Bookmark)
            End If
        End Set
    End Property

    '### MEASUREING ###
    Public Property ShowMeasuring As Boolean
        Get
            Return m_ShowMeasuring
        End Get
        Set(ByVal value As Boolean)
            m_ShowMeasuring = value
            ' Resetting to -1 lets DrawAverage show the series average again once measuring stops.
            If value = False Then
                m_AvgMeasValue = -1
            End If
        End Set
    End Property


    ''' <summary>
    ''' Read after a draw; it is only updated inside DrawMeasuring.
    ''' </summary>
    Public ReadOnly Property AvgMeasValue As Single
        Get
            Return m_AvgMeasValue
        End Get
    End Property


    '### FILL PROFILE ###
    Public Property FillProfile As Boolean = False
    ''' <summary>
    ''' When both fill colors are equal a solid brush is used, otherwise a vertical gradient from
    ''' color 1 at the top of InnerRec to color 2 at the bottom.
    ''' </summary>
    Public Property ProfileFillColor1 As Color = Color.FromArgb(20, 110, 178, 248)
    Public Property ProfileFillColor2 As Color = Color.FromArgb(100, 110, 178, 248)

    '### NO-PROFILE ###
    Public Property NoProfileText As String = "No Profile"
    ''' <summary>
    ''' Shown over a white wash while IsDecoCalcolating is true; an empty string suppresses the
    ''' overlay entirely.
    ''' </summary>
    Public Property BusyText As String = "Calculating"
    Public Property NoProfileFont As Font
    Public Property NoProfileColor As Color = Color.Silver

    '### PROFILE TITLE ###
    Public Property ProfileTitleText As String = ""
    Public Property ProfileTitleFont As Font
    Public Property ProfileTitleColor As Color = Color.Gray

    '### CROSSHAIR ###
    Public Property ShowCrosshair As Boolean = False

    '### BORDER ###
    Public Property ShowBorder As Boolean = True

    '### VERTICAL LINE ###
    Public Property ShowCursorLine As Boolean = False
    Public ReadOnly Property UnitLabel As String
        Get
            Return m_UnitLabel
        End Get
    End Property
    ''' <summary>
    ''' Pixel X of the red cursor line, -1 to hide; DrawCursorLine clamps it into InnerRec and
    ''' writes the clamped value back.
    ''' </summary>
    Public Property CursorLinePosition As Integer
    ''' <summary>
    ''' Sample index whose sixteen values DrawDecoBars shows; clamped into the list range on each
    ''' DecoBars draw.
    ''' </summary>
    Public Property CursorIndex As Integer

    '### OTHER ###
    Public Property ProfileAsCurve As Boolean = False
    Public Property IsDecoCalcolating As Boolean = False

#End Region
    'Appearance

    Public Sub New()
        ' If creating any of the three Arial fonts throws, all three are recreated from the system
        ' message-box font family at the same sizes.
        Try
            FontType = New Font("Arial", 8)
            ProfileTitleFont = New Font("Arial", 8)
            NoProfileFont = New Font("Arial", 18)
        Catch ex As Exception
            FontType = New Font(SystemFonts.MessageBoxFont.FontFamily, 8)
            ProfileTitleFont = New Font(SystemFonts.MessageBoxFont.FontFamily, 8)
            NoProfileFont = New Font(SystemFonts.MessageBoxFont.FontFamily, 18)
        End Try

    End Sub


#Region "Public Methods"

    'Draws the profile optionally with a cursorpoint
    Public Sub DrawProfile(gr As Graphics, grRec As Rectangle)
        ' The overloads pass -1 for both selection edges and (-1,-1) for the cursor, values that
        ' DrawSelection and DrawCrosshair reject.
        DrawProfile(gr, grRec, -1, -1, New Point(-1, -1))
    End Sub


    'Draws the profile with an optional selection
    Public Sub DrawProfile(gr As Graphics, grRec As Rectangle, SelStart As Integer, SelEnd As Integer)
        DrawProfile(gr, grRec, SelStart, SelEnd, New Point(-1, -1))
    End Sub


    Public Sub DrawProfile(gr As Graphics, grRec As Rectangle, CursorP As Point)
        DrawProfile(gr, grRec, -1, -1, CursorP)
    End Sub


    'Draws the profile with an optional selection and cursorpoint
    Public Sub DrawProfile(gr As Graphics, grRec As Rectangle, SelStart As Integer, SelEnd As Integer, CursorP As Point)
        ' These five types draw bands or bars rather than a value trace, so they bypass the scale
        ' and trace pipeline below.
        If m_ProfileType = eProfileType.Warning Or m_ProfileType = eProfileType.Gas Or m_ProfileType = eProfileType.DecoLinesN2 Or m_ProfileType = eProfileType.DecoLinesHe Or m_ProfileType = eProfileType.DecoBars Then
            DrawStatus(gr, grRec)
        Else
            OuterRec = grRec
            ' Example: grRec (0,0,400,200) with the default margins 25,10,15,20 gives InnerRec
            ' (25,10,360,170).
            InnerRec = New Rectangle(grRec.X + InnerMargin.Left, grRec.Y + InnerMargin.Top, grRec.Width - InnerMargin.Left - InnerMargin.Right, grRec.Height - InnerMargin.Top - InnerMargin.Bottom)

            ' A rectangle smaller than the margins draws nothing, but OuterRec and InnerRec still
            ' keep the new values that later hit tests use.
            If OuterRec.Width > 0 AndAlso InnerRec.Width > 0 AndAlso OuterRec.Height > 0 AndAlso InnerRec.Height > 0 Then

                gr.SmoothingMode = SmoothingMode.HighQuality

                ' The renderer refills MarkerDict for this layout, and stale pixel keys from an
                ' older size would otherwise still answer IsCursorOverMarker.
                MarkerDict.Clear()
                ' Clears the label DrawAllMarkers left on the last entry during the previous draw.
                If m_ShowAllGasLabels = True Then CurMarker = New KeyValuePair(Of Point, Bookmark)

                'No profile
                If m_ValueList.Count = 0 OrElse (MaxValue = 0 AndAlso MinValue = 0) Then
                    DrawBackground(gr)
                    DrawBorder(gr)
                    DrawNoProfile(gr)
                    DrawProfileTitle(gr)

                    'There's a profile
                Else
                    ' Later calls paint over earlier ones, so the order matters: the border covers
                    ' the trace ends, DrawAllMarkers needs MarkerDict filled by the renderer just
                    ' before, and DrawSelection must run before DrawMeasuring because it sets
                    ' MeasStart/MeasEnd.
                    DrawBackground(gr)
                    DrawYScale(gr)
                    DrawXScale(gr)
                    If ProfileAsCurve = True Then
                        DrawInnerProfileCurve(gr, ProfileCount)
                    Else
                        DrawInnerProfile(gr, ProfileCount)
                    End If
                    DrawBorder(gr)
                    DrawAverage(gr)
                    DrawProfileTitle(gr)
                    DrawMarkerText(gr)
                    DrawAllMarkers(gr)
                    DrawSelection(gr, SelStart, SelEnd)
                    DrawMeasuring(gr)
                    DrawCursorLine(gr)
                    DrawCrosshair(gr, CursorP)
                    If IsDecoCalcolating = True Then DrawCalcProfile(gr)

                End If
            End If
        End If
    End Sub


    Private Sub DrawStatus(gr As Graphics, grRec As Rectangle)

        OuterRec = grRec
        InnerRec = New Rectangle(grRec.X + InnerMargin.Left, grRec.Y + InnerMargin.Top, grRec.Width - InnerMargin.Left - InnerMargin.Right, grRec.Height - InnerMargin.Top - InnerMargin.Bottom)

        If OuterRec.Width > 0 AndAlso InnerRec.Width > 0 AndAlso OuterRec.Height > 0 AndAlso InnerRec.Height > 0 Then
            gr.SmoothingMode = SmoothingMode.HighQuality

            'Calculate Profile
            If m_ProfileB.ProfilePoints(eProfileType.Depth) > 0 Then

                ' The status charts check the depth sample count rather than m_ValueList, and
                ' clamp the interval again because DrawXScale divides by it.
                If m_ProfileB.Interval <= 0 Then m_ProfileB.Interval = 1
                If m_ProfileB.Interval >= 180 Then m_ProfileB.Interval = 180

                DrawBackground(gr)

                Select Case m_ProfileType
                    Case eProfileType.Warning
                        DrawXScale(gr)
                        DrawWarningLines(gr)
                    Case eProfileType.Gas
                        DrawXScale(gr)
                        DrawGasChanges(gr)
                    Case eProfileType.DecoLinesN2, eProfileType.DecoLinesHe
                        DrawXScale(gr)
                        DrawYScale(gr)
                        DrawDecoLines(gr)
                    Case eProfileType.DecoBars
                        DrawYScale(gr)
                        DrawDecoBars(gr)
                End Select

                DrawBorder(gr)
                DrawProfileTitle(gr)

                ' DecoBars shows a single sample's bars with no time axis, so a time cursor line
                ' would have no meaning there.
                If m_ProfileType <> eProfileType.DecoBars Then DrawCursorLine(gr)
                If IsDecoCalcolating = True Then DrawCalcProfile(gr)

            Else
                DrawBackground(gr)
                DrawBorder(gr)

            End If
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds the series for the current ProfileType: each case sets the scale bounds, the
    ''' average, the inversion, the tick mode, the trace count and the unit label, then loads the
    ''' samples. After the Select, equal bounds are widened, DiffValue and TickRound are derived and
    ''' the markers are restored, because the rebuilt points have lost their marker flags.
    ''' </summary>
    Public Sub SetupProfile()
        m_ValueList.Clear()
        ' Clamped to 1..180 seconds so the divisions by the interval in DrawXScale and the
        ' bookmark lookups in SetMarker get a positive interval.
        If m_ProfileB.Interval <= 0 Then m_ProfileB.Interval = 1
        If m_ProfileB.Interval >= 180 Then m_ProfileB.Interval = 180


        ' Sample indexes may change with the new series, so an old cursor pixel no longer means
        ' the same point.
        CursorLinePosition = -1
        ProfileCount = 1
        Select Case ProfileType

            'Depth
            Case eProfileType.Depth, eProfileType.Warning, eProfileType.Gas
                ' Depth is drawn inverted from zero at the top; the stop depth goes into
                ' ProfileValue2 on an identical secondary scale, so both traces line up, and the
                ' renderers only show it when ShowDecoCeiling is set.
                MaxValue = m_ProfileB.MaxDepth
                MinValue = 0
                MaxValue2 = MaxValue
                MinValue2 = 0
                DiffValue2 = MaxValue2 - MinValue2
                AvgValue = m_ProfileB.AvgDepth
                InvertProfile = True
                IsFixedTickCount = False
                SecondaryScale = False
                ProfileCount = 2
                m_UnitLabel = Calculations.Units.GetDepthString(UnitFeet)

                Dim depth As New ProfilePoint
                Dim i As Integer
                For i = 0 To m_ProfileB.ProfilePoints(eProfileType.Depth) - 1
                    depth = New ProfilePoint(m_ProfileB.GetDepth(i), m_ProfileB.IsWarning(i), m_ProfileB.GetTankID(i))
                    depth.ProfileValue2 = m_ProfileB.GetStopDepth(i)
                    m_ValueList.Add(depth)
                Next

            Case eProfileType.Temperature
                MaxValue = m_ProfileB.MaxTemp
                MinValue = m_ProfileB.MinTemp
                AvgValue = m_ProfileB.AvgTemp
                ' A Fahrenheit series reading exactly 32 at both ends is treated as empty, so
                ' DrawProfile shows the no-profile text instead of a flat line.
                If UnitFahrenh = True AndAlso MaxValue = 32 AndAlso MinValue = 32 Then
                    MaxValue = 0
                    MinValue = 0
                    AvgValue = 0
                End If
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = Calculations.Units.GetTemperatureString(UnitFahrenh)
                For i = 0 To m_ProfileB.ProfilePoints(eProfileType.Temperature) - 1
                    m_ValueList.Add(New ProfilePoint(m_ProfileB.GetTemperature(i)))
                Next

            Case eProfileType.Pressure1
                MaxValue = m_ProfileB.MaxPress1
                MinValue = m_ProfileB.MinPress1
                AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = Calculations.Units.GetPressureString(UnitPsi)
                For i = 0 To m_ProfileB.ProfilePoints(eProfileType.Pressure1) - 1
                    m_ValueList.Add(New ProfilePoint(m_ProfileB.GetPress1(i)))
                Next

            Case eProfileType.Pressure2
                MaxValue = m_ProfileB.MaxPress2
                MinValue = m_ProfileB.MinPress2
                AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = Calculations.Units.GetPressureString(UnitPsi)
                For i = 0 To m_ProfileB.ProfilePoints(eProfileType.Pressure2) - 1
                    m_ValueList.Add(New ProfilePoint(m_ProfileB.GetPress2(i)))
                Next

            Case eProfileType.Pressure3
                MaxValue = m_ProfileB.MaxPress3
                MinValue = m_ProfileB.MinPress3
                AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = Calculations.Units.GetPressureString(UnitPsi)
                For i = 0 To m_ProfileB.ProfilePoints(eProfileType.Pressure3) - 1
                    m_ValueList.Add(New ProfilePoint(m_ProfileB.GetPress3(i)))
                Next

            Case eProfileType.PressureComb
                MaxValue = m_ProfileB.MaxPress1
                MinValue = m_ProfileB.MinPress1
                ' Tanks 2 and 3 only widen the bounds when their values are positive, so an absent
                ' tank does not pull MinValue to zero; e.g. tank 1 200..50, tank 2 all zero, tank
                ' 3 180..80 gives 50..200.
                If m_ProfileB.MaxPress2 > 0 Then MaxValue = Math.Max(MaxValue, m_ProfileB.MaxPress2)
                If m_ProfileB.MinPress2 > 0 Then MinValue = Math.Min(MinValue, m_ProfileB.MinPress2)
                If m_ProfileB.MaxPress3 > 0 Then MaxValue = Math.Max(MaxValue, m_ProfileB.MaxPress3)
                If m_ProfileB.MinPress3 > 0 Then MinValue = Math.Min(MinValue, m_ProfileB.MinPress3)
                AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 4
                m_UnitLabel = Calculations.Units.GetPressureString(UnitPsi)
                ' Tank 1 goes to ProfileValue1, tank 2 to ProfileValue3 and tank 3 to
                ' ProfileValue4, so they are drawn with ProfileColor, ProfileColor3 and
                ' ProfileColor4; the loop length follows the tank 1 sample count.
                For i = 0 To m_ProfileB.ProfilePoints(eProfileType.Pressure1) - 1
                    Dim pPoint As New ProfilePoint
                    pPoint.ProfileValue1 = m_ProfileB.GetPress1(i)
                    pPoint.ProfileValue3 = m_ProfileB.GetPress2(i)
                    pPoint.ProfileValue4 = m_ProfileB.GetPress3(i)
                    m_ValueList.Add(pPoint)
                Next

            Case eProfileType.PressureCalc
                MaxValue = m_ProfileB.MaxPressCalc
                MinValue = m_ProfileB.MinPressCalc
                AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = Calculations.Units.GetPressureString(UnitPsi)
                ' These two series are sized by the builder's own lists rather than by
                ' ProfilePoints.
                For i = 0 To m_ProfileB.PresCalcProfile.Count - 1
                    m_ValueList.Add(New ProfilePoint(CSng(m_ProfileB.GetPressCalc(i))))
                Next

            Case eProfileType.SAC
                MaxValue = m_ProfileB.MaxSAC
                MinValue = m_ProfileB.MinSAC
                AvgValue = m_ProfileB.AvgSAC
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = Calculations.Units.GetSACString(UnitCuft)
                For i = 0 To m_ProfileB.SACProfile.Count - 1
                    m_ValueList.Add(New ProfilePoint(CSng(m_ProfileB.GetSAC(i))))
                Next

            Case eProfileType.RBT
                MaxValue = m_ProfileB.MaxRBT
                MinValue = m_ProfileB.MinRBT
                AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = "min"
                For i = 0 To m_ProfileB.ProfilePoints(eProfileType.RBT) - 1
                    m_ValueList.Add(New ProfilePoint(m_ProfileB.GetRBT(i)))
                Next


            Case eProfileType.HeartRate
                MaxValue = m_ProfileB.MaxHeartRate
                MinValue = m_ProfileB.MinHeartRate
                AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = "bpm"
                For i = 0 To m_ProfileB.ProfilePoints(eProfileType.HeartRate) - 1
                    m_ValueList.Add(New ProfilePoint(m_ProfileB.GetHeartrate(i)))
                Next


            ' CalcAscentRate fills the list and sets symmetric bounds and TickCount itself.
            Case eProfileType.AscentRate
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = Calculations.Units.GetDepthString(UnitFeet) & "/min"
                CalcAscentRate()

            Case eProfileType.ppO2
                InvertProfile = False
                IsFixedTickCount = True
                ' With four traces, ProfileValue3 and ProfileValue4 from CalcPPO2Rate are drawn in
                ' the straight-line renderer; with two, only the ppO2 and setpoint traces are.
                If m_ShowLine34 = True Then
                    ProfileCount = 4
                Else
                    ProfileCount = 2
                End If
                SecondaryScale = False
                m_UnitLabel = IIf(UnitPsi, "atm", "bar")
                CalcPPO2Rate()

            ' Stop time (ProfileValue2) uses the secondary scale; samples with a stop depth put
            ' their deco time in ProfileValue3 and force MinValue to 0, others use ProfileValue1.
            Case eProfileType.DecoTime
                MaxValue = m_ProfileB.MaxDecoTime
                MinValue = m_ProfileB.MinDecoTime

                MaxValue2 = m_ProfileB.MaxStopTime
                MinValue2 = m_ProfileB.MinStopTime
                DiffValue2 = MaxValue2 - MinValue2

                AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                ProfileCount = 2
                m_UnitLabel = "min"

                ' The secondary column appears only when stop times vary; when the deco times are
                ' all zero the primary bounds borrow the stop range so the chart is not reported
                ' empty.
                If MaxValue2 = 0 AndAlso MinValue2 = 0 Then
                    SecondaryScale = False
                Else
                    SecondaryScale = True
                    If MaxValue = 0 AndAlso MinValue = 0 Then
                        MaxValue = MaxValue2
                        MinValue = MinValue2
                    End If
                End If


                For i = 0 To m_ProfileB.ProfilePoints(eProfileType.DecoTime) - 1
                    Dim time As Integer = m_ProfileB.GetDecoTime(i)
                    Dim decoPnt As New ProfilePoint
                    If m_ProfileB.GetStopDepth(i) > 0 Then
                        decoPnt.ProfileValue3 = time
                        MinValue = 0
                    Else
                        decoPnt.ProfileValue1 = time
                    End If
                    decoPnt.ProfileValue2 = m_ProfileB.GetStopTime(i)
                    m_ValueList.Add(decoPnt)
                Next

            Case eProfileType.OTU
                MaxValue = m_ProfileB.MaxOTU
                MinValue = m_ProfileB.MinOTU
                AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = ""
                For i = 0 To m_ProfileB.ProfilePoints(eProfileType.OTU) - 1
                    m_ValueList.Add(New ProfilePoint(m_ProfileB.GetOTU(i)))
                Next


            Case eProfileType.CNS
                MaxValue = m_ProfileB.MaxCNS
                MinValue = m_ProfileB.MinCNS
                AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = "%"
                For i = 0 To m_ProfileB.ProfilePoints(eProfileType.CNS) - 1
                    m_ValueList.Add(New ProfilePoint(m_ProfileB.GetCNS(i)))
                Next

            Case eProfileType.DecoLinesN2
                ' The bounds are divided by 10 because DrawDecoLines divides each plotted value by
                ' 10 as well, so both use the same units.
                MaxValue = m_DecoPlan.pN2Max / 10
                MinValue = m_DecoPlan.pN2Min / 10
                AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                TickCount = 5
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = "bar"
                For i = 0 To m_DecoPlan.DecoSegments.Count - 1
                    m_ValueList.Add(New ProfilePoint(m_DecoPlan.DecoSegments(i).pN2))
                Next

            Case eProfileType.DecoLinesHe
                MaxValue = m_DecoPlan.pHeMax / 10
                MinValue = m_DecoPlan.pHeMin / 10
                AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                TickCount = 5
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = "bar"
                For i = 0 To m_DecoPlan.DecoSegments.Count - 1
                    m_ValueList.Add(New ProfilePoint(m_DecoPlan.DecoSegments(i).pHe))
                Next

            Case eProfileType.DecoBars
                MaxValue = m_DecoPlan.MValueMax
                MinValue = 0
                ' The top is at least 100 so the 100 level always fits, which is where
                ' DrawDecoBars switches bars to red.
                If MaxValue < 100 Then MaxValue = 100
                AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                TickCount = 5
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = "%"
                For i = 0 To m_DecoPlan.DecoSegments.Count - 1
                    m_ValueList.Add(New ProfilePoint(m_DecoPlan.DecoSegments(i).MValue))
                Next

        End Select

        'If max is min, change MaxValue
        If MaxValue <> 0 AndAlso MinValue <> 0 AndAlso MaxValue = MinValue Then
            ' Flat non-zero series get a band of ±1 around the value, e.g. 20..20 becomes 19..21
            ' with DiffValue 2; a flat zero series is left so it counts as empty.
            MaxValue += 1
            MinValue -= 1
        End If

        ' Used as the divisor for every vertical conversion; it is not recomputed anywhere else
        ' except OverwriteMaxMin.
        DiffValue = MaxValue - MinValue

        'Set the tick round factor
        If DiffValue > 5 Then
            ' Ranges above 5 label ticks with format F0 and narrower ranges with F1, e.g. a ppO2
            ' range of 0.21..1.4 (1.19) gets one decimal.
            TickRound = 0
        Else
            TickRound = 1
        End If

        'To recreate the values of markers in the list
        For Each bmark As Bookmark In MarkerList
            ' The rebuilt list starts with no marker flags, so every stored bookmark is placed
            ' again at its index for the current interval.
            SetMarker(bmark)
        Next


    End Sub


    'Set a Marker at given index
    Public Sub SetMarker(PointNumber As Long, Marker As Boolean)

        ' Index 0 and indexes at or beyond the list end are ignored.
        If PointNumber > 0 And PointNumber < m_ValueList.Count Then m_ValueList(PointNumber).ShowMarker = Marker

    End Sub

    ''' <summary>
    ''' Same bounds rule as above, and also stores the bookmark that MarkerDict later maps the pixel
    ''' to.
    ''' </summary>
    Public Sub SetMarker(PointNumber As Integer, ShowMarker As Boolean, Marker As Bookmark)
        If PointNumber > 0 And PointNumber < m_ValueList.Count Then
            m_ValueList(PointNumber).ShowMarker = ShowMarker
            m_ValueList(PointNumber).Marker = Marker
        End If
    End Sub

    Public Sub SetMarker(Marker As Bookmark)
        'Find marker position in profile
        Dim pntNumber As Integer = Marker.GetProfileIndex(ProfileB.Interval)

        ' The bookmark supplies its own sample index for the current interval; an index of 0 or
        ' outside the list leaves the chart unchanged.
        If pntNumber > 0 And pntNumber < m_ValueList.Count Then
            m_ValueList(pntNumber).ShowMarker = True
            m_ValueList(pntNumber).Marker = Marker
        End If
    End Sub

    ''' <summary>
    ''' Only the flags are cleared; MarkerList is untouched, so the next SetupProfile shows the same
    ''' bookmarks again.
    ''' </summary>
    Public Sub ClearMarkers()

        For Each mProfilePoint As ProfilePoint In m_ValueList
            mProfilePoint.ShowMarker = False
        Next

    End Sub

    ''' <summary>
    ''' Call after SetupProfile, which overwrites these bounds again; TickRound and the secondary
    ''' bounds stay as SetupProfile left them.
    ''' </summary>
    Public Sub OverwriteMaxMin(Max As Single, Min As Single)

        MaxValue = Max
        MinValue = Min
        DiffValue = MaxValue - MinValue

    End Sub


    ''' <summary>
    ''' Uses InnerRec from the last draw, including its edges.
    ''' </summary>
    Public Function IsWithinProfile(Pnt As System.Drawing.Point) As Boolean
        Return InnerRec.Contains(Pnt)
    End Function


    ''' <summary>
    ''' Strict comparisons, so the left and right border columns count as outside.
    ''' </summary>
    Public Function IsWithinProfile(CurX As Integer) As Boolean
        Return CurX > InnerRec.X And CurX < InnerRec.X + InnerRec.Width
    End Function


    ''' <summary>
    ''' Tests a MarkerSize square centred on each stored point, e.g. MarkerSize 10 at (100,50)
    ''' covers (95,45)-(105,55); the first hit becomes CurMarker and is labelled on the next draw, a
    ''' miss clears it.
    ''' </summary>
    Public Function IsCursorOverMarker(Pnt As System.Drawing.Point) As Boolean
        Dim PntSize As New System.Drawing.Size(MarkerSize, MarkerSize)
        Dim PntRec As Rectangle


        For Each kvp As KeyValuePair(Of Point, Bookmark) In MarkerDict
            PntRec = New Rectangle(kvp.Key.X - (PntSize.Width / 2), kvp.Key.Y - (PntSize.Height / 2), PntSize.Width, PntSize.Height)
            If PntRec.Contains(Pnt) = True Then
                CurMarker = kvp
                Return True
            End If
        Next

        CurMarker = New KeyValuePair(Of Point, Bookmark)
        Return False
    End Function


    'Returns the real value (Profile Interval * X) of given X-Coordinate
    Public Function GetRealValueX(CurX As Integer) As Single
        ' Returns 0 when the plot has no width, since the function then ends without a Return.
        If InnerRec.Width > 0 Then
            If CurX < InnerRec.X Then : CurX = InnerRec.X
            ElseIf CurX > InnerRec.X + InnerRec.Width Then : CurX = InnerRec.X + InnerRec.Width
            End If

            ' Converts the offset to minutes: offset × total seconds (Count × Interval) / width /
            ' 60, e.g. offset 150 of width 300 with 600 samples at 2 s gives 10 minutes. The
            ' offset is taken from InnerMargin.Left, which equals InnerRec.X when the chart
            ' rectangle starts at x 0.
            Return ((CurX - InnerMargin.Left) * m_ValueList.Count * ProfileB.Interval) / InnerRec.Width / 60
        End If
    End Function


    Public Function GetRealValueY(CurY As Integer) As Single
        If InnerRec.Height > 0 Then
            If CurY < InnerRec.Y Then : CurY = InnerRec.Y
            ElseIf CurY > InnerRec.Y + InnerRec.Height Then : CurY = InnerRec.Y + InnerRec.Height
            End If


            ' Inverse of GetDrawValueY: inverted, a Y at the bottom returns MaxValue, e.g. Max 40,
            ' Diff 40, height 200, top margin 10, Y 110 gives 20; non-inverted, Max 200, Diff 150,
            ' height 150, Y 85 gives 125.
            If InvertProfile Then
                Return MaxValue - ((InnerMargin.Top + InnerRec.Height - CurY) * DiffValue / InnerRec.Height)
            Else
                Return MaxValue - ((CurY - InnerMargin.Top) * DiffValue / InnerRec.Height)
            End If
        End If
    End Function


    'Returns the index number of a ProfileValue
    Public Function GetProfileIndex(CurX As Integer) As Integer
        ' Returns 0 when the plot has no width.
        If InnerRec.Width > 0 Then
            If CurX < InnerRec.X Then : CurX = InnerRec.X
            ElseIf CurX > InnerRec.X + InnerRec.Width Then : CurX = InnerRec.X + InnerRec.Width
            End If

            ' CInt rounds to the nearest index, e.g. offset 150 of width 300 over 600 samples
            ' gives 300.
            Dim PntNumber As Integer = CInt(((CurX - InnerMargin.Left) * m_ValueList.Count) / InnerRec.Width)

            ' Clamping keeps the index inside the list; for an empty list it ends at 0 after
            ' passing through -1.
            If PntNumber >= m_ValueList.Count Then PntNumber = m_ValueList.Count - 1
            If PntNumber < 0 Then PntNumber = 0

            Return PntNumber

        End If
    End Function


    'Returns a ProfilePoint class of given X-Coordinate
    Public Function GetProfilePoint(CurX As Integer) As ProfilePoint
        ' Because GetProfileIndex clamps, this returns Nothing only when the list is empty.
        Dim PntNumber As Integer

        PntNumber = GetProfileIndex(CurX)

        If PntNumber >= 0 And PntNumber < m_ValueList.Count Then
            Return m_ValueList(PntNumber)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Reads only ProfileValue1, and returns 0 for an empty list.
    ''' </summary>
    Public Function GetProfileValue(CurX As Integer) As Single
        Dim PntNumber As Integer
        Dim PntValue As Single

        PntNumber = GetProfileIndex(CurX)

        If PntNumber >= 0 And PntNumber < m_ValueList.Count Then
            PntValue = m_ValueList(PntNumber).ProfileValue1
        Else
            Return 0
        End If
        Return PntValue
    End Function


    'Returns the drawing position of an item of profile
    Public Function GetDrawingPos(ProfileIndex As Integer) As Single

        ' Clamps the index, so out-of-range values return the first or last sample position.
        If ProfileIndex < 0 Then ProfileIndex = 0
        If ProfileIndex >= m_ValueList.Count Then ProfileIndex = m_ValueList.Count - 1

        ' Spreads the samples so index 0 sits on the left edge and the last on the right, e.g. 101
        ' samples over width 400 put index 50 at 200 px from the plot edge; this needs at least
        ' two samples because the divisor is Count - 1.
        Return InnerMargin.Left + OuterRec.X + ((InnerRec.Width * (ProfileIndex)) / (m_ValueList.Count - 1))

    End Function


    Public Function GetMarkerPoint() As Point
        Return CurMarker.Key
    End Function


    ''' <summary>
    ''' Draws the full chart without selection or cursor into a new bitmap; the caller owns the
    ''' returned bitmap and must dispose it.
    ''' </summary>
    Public Function GetBitmap(BitmapSize As Size) As Bitmap
        Dim outerRect As New Rectangle(0, 0, BitmapSize.Width, BitmapSize.Height)
        Dim bmp As New Bitmap(outerRect.Width, outerRect.Height)
        Dim g As Graphics = Graphics.FromImage(bmp)

        ' The background only covers InnerRec, so the margins holding the scale labels are painted
        ' white first instead of staying transparent.
        g.FillRectangle(Brushes.White, outerRect)

        DrawProfile(g, outerRect)
        g.Dispose()

        Return bmp
    End Function


    'Returns the maximum value of a profile
    Public Function GetMax() As Single
        Return MaxValue
    End Function


    'Returns the minimum value of a profile
    Public Function GetMin() As Single
        Return MinValue
    End Function


    ''' <summary>
    ''' Same test DrawProfile uses to choose between the chart and the no-profile text.
    ''' </summary>
    Public Function HasProfile() As Boolean
        If m_ValueList.Count = 0 OrElse (MaxValue = 0 AndAlso MinValue = 0) Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region
    'Public Methods


#Region "Draw Methods"
    'Draws the background of the rectangle
    Private Sub DrawBackground(gr As Graphics)
        ' Only the plot area is filled, top to bottom from BackColor1 to BackColor2.
        Dim BGBrush As New LinearGradientBrush(InnerRec, BackColor1, BackColor2, LinearGradientMode.Vertical)

        gr.FillRectangle(BGBrush, InnerRec)
        BGBrush.Dispose()
    End Sub


    ''' <summary>
    ''' Writes tick labels left of the plot and optional horizontal grid lines, choosing the tick
    ''' step and walking from the value drawn at the top to the value drawn at the bottom.
    ''' </summary>
    Private Sub DrawYScale(gr As Graphics)
        Dim Txt As String, ValueStep As Single
        Dim TicksString As String, ValuePoint, ValuePoint2, ValuePoint3 As Single
        Dim StartValue, EndValue As Single

        Dim pnGrid As New Pen(GridColor, GridThickness)
        Dim FontBrush As New SolidBrush(FontColor)
        Dim FontBrush2 As New SolidBrush(Color.DarkGoldenrod)
        Dim TxtPnt As New System.Drawing.Point

        ' TickRound from SetupProfile becomes the numeric format, F0 or F1.
        TicksString = "F" & TickRound.ToString
        TxtPnt = Nothing

#Region "Fixed Ticks"
        'FIXED TICK COUNT: CALCULATE THE TICKS ACCORDING TO TICKCOUNT
        If IsFixedTickCount Then
            ' Fixed mode splits the range into TickCount-1 steps truncated to four decimals, e.g.
            ' Max 200, Min 50, TickCount 4 gives -50, i.e. ticks at 200, 150, 100, 50.
            ValueStep = ((MinValue - MaxValue) / (TickCount - 1)) * 10000
            ValueStep = Math.Truncate(ValueStep) / 10000
        Else
#End Region
            'CalculateTicks
            Select Case DiffValue
                ' Automatic mode picks a step from the range, e.g. a depth range of 42 gives a
                ' step of 5 and ticks 0, 5, ..., 40.
                Case Is < 10
                    ValueStep = 1
                Case Is < 25
                    ValueStep = 2
                Case Is < 55
                    ValueStep = 5
                Case Is < 100
                    ValueStep = 10
                Case Is < 200
                    ValueStep = 20
                Case Is < 300
                    ValueStep = 30
                Case Is < 400
                    ValueStep = 40
                Case Is >= 400
                    ValueStep = 50
                Case Else
                    ValueStep = 5
            End Select
        End If

        ' Inverted charts have MinValue at the top, so the loop always runs from the top value to
        ' the bottom value.
        If InvertProfile Then
            StartValue = MinValue
            EndValue = MaxValue
        Else
            StartValue = MaxValue
            EndValue = MinValue
        End If
        ' The step sign is forced to match the loop direction so the For loop advances instead of
        ' ending at once.
        If StartValue > EndValue AndAlso ValueStep > 0 Then ValueStep = ValueStep * -1 'Fix for (yet unknown) calculation issue
        If StartValue < EndValue AndAlso ValueStep < 0 Then ValueStep = ValueStep * -1 'Fix for (yet unknown) calculation issue
        ValuePoint3 = InnerMargin.Top
        ' The end is floored; ticks beyond the plot are filtered by the position check below.
        EndValue = Math.Floor(EndValue)
        ' A collapsed range gives no tick labels at all.
        If StartValue <> EndValue Then
            For ValuePoint = StartValue To EndValue Step ValueStep
                ' Ticks are placed through GetDrawValueY, so they share exactly the mapping used
                ' for the trace.
                ValuePoint3 = GetDrawValueY(ValuePoint)
                If ValuePoint3 >= OuterRec.Y + InnerMargin.Top And CInt(ValuePoint3) <= OuterRec.Y + OuterRec.Height - InnerMargin.Bottom Then
                    'Draw Text
                    If ShowScaleY Then
                        Txt = ValuePoint.ToString(TicksString) & ValueSuffix
                        ' Right-aligns the label against the plot's left edge, measured with the
                        ' left margin as the width limit, and centres it vertically on the tick.
                        TxtPnt.X = (OuterRec.X + InnerMargin.Left) - gr.MeasureString(Txt, FontType, InnerMargin.Left).Width
                        TxtPnt.Y = ValuePoint3 - gr.MeasureString(Txt, FontType).Height / 2
                        gr.DrawString(Txt, FontType, FontBrush, TxtPnt)
                        ' The secondary value is derived back from the tick's pixel Y through
                        ' MaxValue2/DiffValue2, so right-hand labels line up with the left ones;
                        ' e.g. a tick halfway down reads MaxValue2 - DiffValue2/2.
                        If SecondaryScale Then
                            'Print Secondary Scale (actually no real concept)
                            ValuePoint2 = MaxValue2 - ((ValuePoint3 - InnerRec.Y) * DiffValue2 / InnerRec.Height)

                            Txt = ValuePoint2.ToString(TicksString) & ValueSuffix
                            TxtPnt.X = InnerRec.X + InnerRec.Width
                            gr.DrawString(Txt, FontType, FontBrush2, TxtPnt)
                        End If
                    End If

                    'Draw Grid Y
                    If ShowGridY Then
                        gr.DrawLine(pnGrid, OuterRec.X + InnerMargin.Left, ValuePoint3, OuterRec.X + OuterRec.Width - InnerMargin.Right, ValuePoint3)
                    End If
                End If
            Next
        End If

        pnGrid.Dispose()
        FontBrush.Dispose()
        FontBrush2.Dispose()

    End Sub


    ''' <summary>
    ''' Writes time labels under the plot and optional vertical grid lines, choosing a step in
    ''' minutes from the dive time and converting it to a step in samples.
    ''' </summary>
    Private Sub DrawXScale(gr As Graphics)
        Dim DiveTime, ValueStep As Single
        Dim Txt As String
        Dim ValuePoint, ValuePoint2, RealPoint, ValueStepDraw As Single

        Dim pnGrid As New Pen(GridColor, GridThickness)
        Dim FontBrush As New SolidBrush(FontColor)
        Dim TxtPnt As New System.Drawing.Point

        TxtPnt = Nothing
        ' DiveTime is compared in minutes: under half a minute ticks every second, from 70 to 120
        ' minutes every 10 minutes.
        DiveTime = m_ProfileB.DiveTime

        'Calculate 
        Select Case DiveTime
            ' Steps below one minute are fractions of a minute so they can be labelled in seconds.
            Case Is < 0.5
                ValueStep = 1 / 60
            Case Is < 0.75
                ValueStep = 2 / 60
            Case Is < 1.5
                ValueStep = 5 / 60
            Case Is < 3
                ValueStep = 10 / 60
            Case Is < 5
                ValueStep = 20 / 60
            Case Is < 15
                ValueStep = 1
            Case Is < 30
                ValueStep = 2
            Case Is < 70
                ValueStep = 5
            Case Is < 120
                ValueStep = 10
            Case Is < 480
                ValueStep = 20
            Case Is >= 480
                ValueStep = 30
            Case Else
                ValueStep = 5
        End Select

        'Calculate Drawstep
        ValuePoint = m_ValueList.Count - 1
        ' Converts the step to samples, e.g. 5 minutes at a 2 s interval gives a tick every 150
        ' samples, labelled 5', 10', ...
        ValueStepDraw = ValueStep * 60 / m_ProfileB.Interval  'Steps in seconds

        'Print a Scale
        For ValuePoint2 = 0 To ValuePoint Step ValueStepDraw
            ' GetDrawValueX divides by the depth sample count, so the ticks line up with the depth
            ' timeline even on charts whose list is shorter.
            RealPoint = GetDrawValueX(ValuePoint2)

            ' Ticks outside the plot are skipped.
            If RealPoint >= OuterRec.X + InnerMargin.Left And RealPoint <= OuterRec.X + OuterRec.Width - InnerMargin.Right Then

                If ShowScaleX Then
                    ' Sub-minute steps print seconds followed by Chr(34); longer steps print whole
                    ' minutes followed by an apostrophe.
                    If ValueStep < 1 Then
                        Txt = Math.Ceiling(ValuePoint2 * ProfileB.Interval).ToString & Chr(34)
                    Else
                        Txt = Math.Ceiling((ValuePoint2 * ProfileB.Interval) / 60).ToString & "'"
                    End If

                    ' The label is shifted left by a third of its width so it sits roughly under
                    ' its tick.
                    TxtPnt.X = RealPoint - (gr.MeasureString(Txt, FontType).Width / 3)
                    TxtPnt.Y = (OuterRec.Y + OuterRec.Height) - InnerMargin.Bottom + 2
                    gr.DrawString(Txt, FontType, FontBrush, TxtPnt)

                End If

                'Draw Grid X
                If ValuePoint2 > 0 And ShowGridX Then
                    ' No grid line at sample 0, where it would coincide with the left border.
                    gr.DrawLine(pnGrid, RealPoint, OuterRec.Y + InnerMargin.Top, RealPoint, (OuterRec.Y + OuterRec.Height) - InnerMargin.Bottom)
                End If

            End If


        Next

        pnGrid.Dispose()
        FontBrush.Dispose()

    End Sub


    'Draws the outer Rectangle
    Private Sub DrawBorder(gr As Graphics)
        ' Frames InnerRec, not OuterRec, and draws nothing when ShowBorder is off.
        Dim BorderPen As Pen

        If ShowBorder Then
            BorderPen = New Pen(BorderColor, BorderThickness)
            gr.DrawRectangle(BorderPen, InnerRec)
            BorderPen.Dispose()
        End If
    End Sub


    Private Sub DrawInnerProfile(gr As Graphics)
        DrawInnerProfile(gr, 1)
    End Sub


    ''' <summary>
    ''' Draws each trace as straight segments from the previous sample's point to the current one,
    ''' placing sample i at the right edge of its slice. It also paints gas switch circles and
    ''' markers at the segment starts, fills MarkerDict for hit testing, and fills the area between
    ''' the depth trace and the top edge when FillProfile is set for depth charts.
    ''' </summary>
    Private Sub DrawInnerProfile(gr As Graphics, ProfileCount As Integer)
        Dim ValuePnt1, ValuePnt2, ValuePnt3, ValuePntRight As Single

        Dim LastOneProfile, LastTwoProfile, LastThreeProfile, LastFourProfile, LastProfileRight As Single
        Dim PntOuterX As Single

        Dim ProfPen1 As New Pen(ProfileColor, ProfileThickness)
        Dim ProfPen2 As New Pen(ProfileColor2, ProfileThickness)
        Dim ProfPen3 As New Pen(ProfileColor3, ProfileThickness)
        Dim ProfPen4 As New Pen(ProfileColor4, ProfileThickness)
        Dim MarkerBrush As New SolidBrush(MarkerColor)
        Dim GasSwitchBrush As New SolidBrush(GasSwitchColor)
        Dim MarkerPoint As System.Drawing.Point
        Dim OldTank As Integer
        Dim ProfPointList As List(Of System.Drawing.PointF) = Nothing
        Dim ProfPointList2 As List(Of System.Drawing.PointF) = Nothing

        '### First Point ###
        OldTank = m_ValueList(0).TankID
        ' The first segment starts at the left edge of the plot.
        LastOneProfile = InnerMargin.Left + OuterRec.X

        ' Depth traces start at the top edge (depth 0) so the dive begins at the surface; other
        ' types start at sample 0's own level, giving a flat first segment.
        If m_ProfileType = eProfileType.Depth Then
            LastTwoProfile = InnerMargin.Top + OuterRec.Y
            LastThreeProfile = InnerMargin.Top + OuterRec.Y
            LastFourProfile = InnerMargin.Top + OuterRec.Y
            LastProfileRight = InnerMargin.Top + OuterRec.Y
            ' The stop depth trace is only drawn when ShowDecoCeiling is set; otherwise only trace
            ' 1 is drawn.
            If Not ShowDecoCeiling Then ProfileCount = 1
            ' The fill polygon starts at the top-left corner; the stop-depth points are collected
            ' separately so they can be drawn again after the fill.
            If FillProfile Then
                ProfPointList = New List(Of PointF)
                ProfPointList2 = New List(Of PointF)
                ProfPointList.Add(New PointF(LastOneProfile, LastTwoProfile))
            End If
        Else
            LastTwoProfile = GetDrawValueY(m_ValueList(0).ProfileValue1)
            LastThreeProfile = GetDrawValueY(m_ValueList(0).ProfileValue2, MaxValue2, DiffValue2)
            LastFourProfile = GetDrawValueY(m_ValueList(0).ProfileValue3)
            LastProfileRight = GetDrawValueY(m_ValueList(0).ProfileValue4)
        End If

        For i As Long = 0 To m_ValueList.Count - 1
            ' Example: width 300 with 600 samples makes each slice 0.5 px, so sample 0 ends half a
            ' pixel right of the plot edge.
            PntOuterX = InnerMargin.Left + OuterRec.X + (((InnerRec.Width * (i + 1)) / m_ValueList.Count))

            '### Recalc Values ###
            ValuePnt1 = GetDrawValueY(m_ValueList(i).ProfileValue1)
            ' Trace 2 uses the secondary scale; traces 1, 3 and 4 share the primary one.
            ValuePnt2 = GetDrawValueY(m_ValueList(i).ProfileValue2, MaxValue2, DiffValue2)
            ValuePnt3 = GetDrawValueY(m_ValueList(i).ProfileValue3)
            ValuePntRight = GetDrawValueY(m_ValueList(i).ProfileValue4)

            '### Set Pen Color ###
            If m_ValueList(i).Warning Then
                ProfPen1.Color = WarningColor
            Else
                ProfPen1.Color = ProfileColor
            End If


            '### Draw Trace 4 ###
            If ProfileCount > 3 AndAlso ValueIsNotZero(ValuePntRight, LastProfileRight) Then
                ' ValueIsNotZero drops segments whose two ends both lie outside the plot, such as
                ' zero depth along the top edge or missing values below the bottom.
                gr.DrawLine(ProfPen4, LastOneProfile, LastProfileRight, PntOuterX, ValuePntRight)
            End If

            '### Draw Trace 3 ###
            If ProfileCount > 2 AndAlso ValueIsNotZero(ValuePnt3, LastFourProfile) Then
                gr.DrawLine(ProfPen3, LastOneProfile, LastFourProfile, PntOuterX, ValuePnt3)
            End If

            '### Draw Trace 2 (RBT) ###
            If ProfileCount > 1 AndAlso ValueIsNotZero(ValuePnt2, LastThreeProfile) Then
                gr.DrawLine(ProfPen2, LastOneProfile, LastThreeProfile, PntOuterX, ValuePnt2)
                If FillProfile AndAlso m_ProfileType = eProfileType.Depth Then
                    ' The first collected stop-depth point repeats the previous position so the
                    ' redrawn line starts where the visible segment did.
                    If ProfPointList2.Count = 0 Then ProfPointList2.Add(New PointF(LastOneProfile, LastThreeProfile))
                    ProfPointList2.Add(New Point(PntOuterX, ValuePnt2))
                End If
            End If

            '### Draw Trace 1 (Depth) ###
            If ValuePnt1 > 0 AndAlso ValueIsNotZero(ValuePnt1, LastTwoProfile) Then
                ' Points at pixel Y 0 or above the surface are not drawn.
                gr.DrawLine(ProfPen1, LastOneProfile, LastTwoProfile, PntOuterX, ValuePnt1)
            End If

            ' FillPolygon closes the shape back to the top-left start, so for a dive ending at the
            ' surface the fill is the area between the top edge and the depth curve.
            If FillProfile AndAlso m_ProfileType = eProfileType.Depth Then ProfPointList.Add(New Point(PntOuterX, ValuePnt1))

            '### Draw Tankchanges ###
            If m_ValueList(i).TankID <> OldTank AndAlso m_TankList.ContainsKey(OldTank) AndAlso m_TankList.ContainsKey(m_ValueList(i).TankID) Then
                ' A switch is drawn only when both the old and new tank IDs are known; a switch to
                ' an unknown tank leaves OldTank unchanged, so the next known tank is compared
                ' against the last known one.
                gr.FillEllipse(GasSwitchBrush, LastOneProfile - CSng(MarkerSize / 2), LastTwoProfile - CSng(MarkerSize / 2), MarkerSize, MarkerSize)
                MarkerPoint = New Point(LastOneProfile, LastTwoProfile)
                If Not MarkerDict.ContainsKey(MarkerPoint) Then _
                    MarkerDict.Add(MarkerPoint, New Bookmark(String.Format("{0} > {1}", m_TankList(OldTank).ToGasString, m_TankList(m_ValueList(i).TankID).ToGasString), Bookmark.eBookmarkType.GasSwitch))
                ' The bookmark text is "old gas > new gas", keyed by the pixel where the circle
                ' sits.
                OldTank = m_ValueList(i).TankID
            End If

            '### Draw Markers ###
            If m_ValueList(i).ShowMarker Then
                ' Markers sit at the start of the sample's segment, the same point the gas switch
                ' uses.
                MarkerPoint = New Point(LastOneProfile, LastTwoProfile)
                If Not MarkerDict.ContainsKey(MarkerPoint) Then _
                    MarkerDict.Add(MarkerPoint, m_ValueList(i).Marker)

                Select Case MarkerType
                    Case eMarkerType.Dot
                        gr.FillEllipse(MarkerBrush, LastOneProfile - CSng(MarkerSize / 2), LastTwoProfile - CSng(MarkerSize / 2), MarkerSize, MarkerSize)

                    Case eMarkerType.VertLine
                        Using VertPen As New Pen(MarkerColor)
                            gr.DrawLine(VertPen, LastOneProfile, InnerMargin.Top, LastOneProfile, InnerMargin.Top + InnerRec.Height)
                        End Using
                End Select
            End If


            ' The current point becomes the start of the next sample's segments.
            LastOneProfile = PntOuterX
            LastTwoProfile = ValuePnt1
            LastThreeProfile = ValuePnt2
            LastFourProfile = ValuePnt3
            LastProfileRight = ValuePntRight
        Next


        '### Draw the filling color ###

        If FillProfile AndAlso m_ProfileType = eProfileType.Depth Then

            'Create the brush depending the settings
            Dim FillBrush As Brush

            ' Equal colors give a solid brush, otherwise a vertical gradient over InnerRec.
            If ProfileFillColor1 = ProfileFillColor2 Then
                FillBrush = New SolidBrush(ProfileFillColor2)
            Else
                FillBrush = New LinearGradientBrush(InnerRec, ProfileFillColor1, ProfileFillColor2, LinearGradientMode.Vertical)
            End If


            ' The fill is painted after the traces, so the stop-depth line is redrawn on top to
            ' stay visible.
            gr.FillPolygon(FillBrush, ProfPointList.ToArray)
            If ProfPointList2 IsNot Nothing AndAlso ProfPointList2.Count > 1 Then
                gr.DrawLines(ProfPen2, ProfPointList2.ToArray)
            End If

            FillBrush.Dispose()
        End If

        'Dispose
        MarkerBrush.Dispose()
        GasSwitchBrush.Dispose()
        ProfPen1.Dispose()
        ProfPen2.Dispose()
        ProfPen3.Dispose()
        ProfPen4.Dispose()

    End Sub


    Private Sub DrawInnerProfileCurve(gr As Graphics)
        DrawInnerProfileCurve(gr, 1)
    End Sub


    ''' <summary>
    ''' Builds the traces into GraphicsPaths and strokes them once at the end instead of segment by
    ''' segment. The depth trace is split into runs: normal runs go to ProfPath and warning runs to
    ''' RBTPath, which is stroked in WarningColor; CeilingPath, RightPath and FillPath carry traces
    ''' 2, 3 and 4. Gas switches are drawn as outlines here, and no entries are added to MarkerDict,
    ''' so marker hover labels only work in the straight-line mode.
    ''' </summary>
    Private Sub DrawInnerProfileCurve(gr As Graphics, ProfileCount As Integer)
        Dim ValuePnt1, ValuePnt2, ValuePnt3, ValuePnt4 As Single

        Dim LastOneProfile, LastTwoProfile, LastThreeProfile, LastFourProfile, LastProfileRight As Single
        Dim PntOuterX As Single

        Dim ProfPen1 As New Pen(ProfileColor, ProfileThickness)
        Dim ProfPen2 As New Pen(ProfileColor2, ProfileThickness)
        Dim ProfPen3 As New Pen(ProfileColor3, ProfileThickness)
        Dim ProfPen4 As New Pen(ProfileColor4, ProfileThickness)
        Dim MarkerPen As New Pen(MarkerColor, ProfileThickness)
        Dim GasSwitchPen As New Pen(GasSwitchColor, ProfileThickness)

        Dim FillBrush As Brush

        Dim ProfPointList As New List(Of System.Drawing.PointF)
        Dim ProfPntRBT As New List(Of System.Drawing.PointF)
        Dim ProfPntCeiling As New List(Of System.Drawing.PointF)
        Dim ProfPntRight As New List(Of System.Drawing.PointF)

        Dim ProfPath As New System.Drawing.Drawing2D.GraphicsPath
        Dim RBTPath As New System.Drawing.Drawing2D.GraphicsPath
        Dim CeilingPath As New System.Drawing.Drawing2D.GraphicsPath
        Dim RightPath As New System.Drawing.Drawing2D.GraphicsPath
        Dim FillPath As New System.Drawing.Drawing2D.GraphicsPath
        Dim LastPntWarning As Boolean
        Dim LastPntPoint As PointF
        Dim OldTank As Integer
        Dim FillPointList As List(Of System.Drawing.PointF) = Nothing

        ' The first sample's tank is the baseline for detecting switches.
        OldTank = m_ValueList(0).TankID

        LastPntWarning = False

        '### First Point ###
        LastOneProfile = InnerMargin.Left + OuterRec.X

        ' Same start rule as the straight-line renderer: depth begins at the top edge, other types
        ' at sample 0's level.
        If m_ProfileType = eProfileType.Depth Then
            LastTwoProfile = InnerMargin.Top + OuterRec.Y
            LastThreeProfile = InnerMargin.Top + OuterRec.Y
            LastFourProfile = InnerMargin.Top + OuterRec.Y
            LastProfileRight = InnerMargin.Top + OuterRec.Y
            If Not ShowDecoCeiling Then ProfileCount = 1
            If FillProfile Then
                FillPointList = New List(Of PointF)
                FillPointList.Add(New PointF(LastOneProfile, LastTwoProfile))
            End If
        Else
            LastTwoProfile = GetDrawValueY(m_ValueList(0).ProfileValue1)
            LastThreeProfile = GetDrawValueY(m_ValueList(0).ProfileValue2, MaxValue2, DiffValue2)
            LastFourProfile = GetDrawValueY(m_ValueList(0).ProfileValue3)
            LastProfileRight = GetDrawValueY(m_ValueList(0).ProfileValue4)
        End If

        ' The start point opens the first run of the depth trace.
        ProfPointList.Add(New PointF(LastOneProfile, LastTwoProfile))

        '### Add all values to the lists ###
        For i As Long = 0 To m_ValueList.Count - 1
            ' Same slice placement as DrawInnerProfile, so both renderers put samples at identical
            ' X positions.
            PntOuterX = InnerMargin.Left + OuterRec.X + (((InnerRec.Width * (i + 1)) / m_ValueList.Count))

            '### Recalc Values ###
            ValuePnt1 = GetDrawValueY(m_ValueList(i).ProfileValue1)
            ValuePnt2 = GetDrawValueY(m_ValueList(i).ProfileValue2, MaxValue2, DiffValue2)
            ValuePnt3 = GetDrawValueY(m_ValueList(i).ProfileValue3)
            ValuePnt4 = GetDrawValueY(m_ValueList(i).ProfileValue4)

            '### Draw the Warning Color ###
            If m_ValueList(i).Warning AndAlso LastPntWarning = False Then
                ' Entering a warning run closes the normal run into ProfPath and starts a new
                ' figure so the two are not joined.
                If ProfPointList.Count > 1 Then ProfPath.AddLines(ProfPointList.ToArray)
                ProfPath.StartFigure()
                ' The last point of the finished run is carried over as the first of the next, so
                ' the runs meet without a gap.
                LastPntPoint = ProfPointList(ProfPointList.Count - 1)
                ProfPointList.Clear()
                ProfPointList.Add(LastPntPoint)
                LastPntWarning = True

            ElseIf m_ValueList(i).Warning = False Then
                If LastPntWarning = True Then
                    ' Leaving a warning run closes it into RBTPath, which is stroked in
                    ' WarningColor.
                    If ProfPointList.Count > 1 Then RBTPath.AddLines(ProfPointList.ToArray)
                    RBTPath.StartFigure()
                    LastPntPoint = ProfPointList(ProfPointList.Count - 1)
                    ProfPointList.Clear()
                    ProfPointList.Add(LastPntPoint)
                    LastPntWarning = False
                End If
            End If

            '### Trace 4 ###
            If ProfileCount > 3 AndAlso m_ProfileType <> eProfileType.ppO2 Then
                ' Traces 2 to 4 are never drawn for ppO2 in this renderer, whatever ProfileCount
                ' says.
                ProfPntRight.Add(New PointF(PntOuterX, ValuePnt4))
            End If

            '### Trace 3 ###
            If ProfileCount > 2 AndAlso m_ProfileType <> eProfileType.ppO2 Then
                ProfPntCeiling.Add(New PointF(PntOuterX, ValuePnt3))
            End If

            '### Trace 2 (RBT) ###
            If ProfileCount > 1 AndAlso m_ProfileType <> eProfileType.ppO2 Then
                ProfPntRBT.Add(New PointF(PntOuterX, ValuePnt2))
            End If

            '### Trace 1 (Depth) ###
            If ValuePnt1 > 0 Then
                ' Points at pixel Y 0 or above are left out of the depth path.
                ProfPointList.Add(New PointF(PntOuterX, ValuePnt1))
            End If

            ' The depth fill closes back to the top-left start point, like the straight-line fill.
            If FillProfile AndAlso m_ProfileType = eProfileType.Depth Then FillPointList.Add(New Point(PntOuterX, ValuePnt1))

            '### Draw Tankchanges ###
            If m_ValueList(i).TankID <> OldTank AndAlso m_TankList.ContainsKey(OldTank) AndAlso m_TankList.ContainsKey(m_ValueList(i).TankID) Then
                ' Only the outline of the circle is drawn here, using GasSwitchColor.
                gr.DrawEllipse(GasSwitchPen, LastOneProfile - CSng(MarkerSize / 2), LastTwoProfile - CSng(MarkerSize / 2), MarkerSize, MarkerSize)
                OldTank = m_ValueList(i).TankID
            End If

            '### Draw Markers ###
            If m_ValueList(i).ShowMarker Then

                Select Case MarkerType
                    Case eMarkerType.Dot
                        gr.DrawEllipse(MarkerPen, LastOneProfile - CSng(MarkerSize / 2), LastTwoProfile - CSng(MarkerSize / 2), MarkerSize, MarkerSize)

                    Case eMarkerType.VertLine
                        Using VertPen As New Pen(MarkerColor)
                            gr.DrawLine(VertPen, LastOneProfile, InnerMargin.Top, LastOneProfile, InnerMargin.Top + InnerRec.Height)
                        End Using
                End Select
            End If


            LastOneProfile = PntOuterX
            LastTwoProfile = ValuePnt1
        Next

        '### Draw Profile and Warning Color ###
        If LastPntWarning Then
            ' The last open run goes to the path matching its warning state.
            If ProfPointList.Count > 0 Then RBTPath.AddLines(ProfPointList.ToArray)
        Else
            If ProfPointList.Count > 0 Then ProfPath.AddLines(ProfPointList.ToArray)
        End If
        ' Each secondary trace is one continuous open figure.
        If ProfPntRBT.Count > 0 Then CeilingPath.AddLines(ProfPntRBT.ToArray)
        If ProfPntCeiling.Count > 0 Then RightPath.AddLines(ProfPntCeiling.ToArray)
        If ProfPntRight.Count > 0 Then FillPath.AddLines(ProfPntRight.ToArray)

        ' The fill is painted before the paths are stroked so the lines stay on top.
        If FillProfile AndAlso m_ProfileType = eProfileType.Depth Then
            If ProfileFillColor1 = ProfileFillColor2 Then
                FillBrush = New SolidBrush(ProfileFillColor2)
            Else
                FillBrush = New LinearGradientBrush(InnerRec, ProfileFillColor1, ProfileFillColor2, LinearGradientMode.Vertical)
            End If
            gr.FillPolygon(FillBrush, FillPointList.ToArray)
            FillBrush.Dispose()
        End If


        ' The same pen strokes both depth paths, switching color between them.
        ProfPen1.Color = ProfileColor
        gr.DrawPath(ProfPen1, ProfPath)
        ProfPen1.Color = WarningColor
        gr.DrawPath(ProfPen1, RBTPath)
        gr.DrawPath(ProfPen2, CeilingPath)
        gr.DrawPath(ProfPen3, RightPath)
        gr.DrawPath(ProfPen4, FillPath)

        'Dipsose
        MarkerPen.Dispose()
        ProfPath.Dispose()
        RBTPath.Dispose()
        CeilingPath.Dispose()
        RightPath.Dispose()
        FillPath.Dispose()
        GasSwitchPen.Dispose()
        ProfPen1.Dispose()
        ProfPen2.Dispose()
        ProfPen3.Dispose()
        ProfPen4.Dispose()
    End Sub


    Private Sub DrawAverage(gr As Graphics)
        ' Only the depth, temperature and SAC setups load an average, all other types set -1; a
        ' running measurement replaces this line with its own average.
        If ShowAverage AndAlso m_ShowMeasuring = False AndAlso m_AvgMeasValue = -1 AndAlso AvgValue > -1 Then
            Dim AvgPen As New Pen(ProfileColor, 1)
            Dim AvgDrawPos As Single

            ' Uses the primary scale, so on depth charts the line is also inverted.
            AvgDrawPos = GetDrawValueY(AvgValue)
            gr.DrawLine(AvgPen, InnerRec.X, CInt(AvgDrawPos), InnerRec.X + InnerRec.Width, CInt(AvgDrawPos))
            AvgPen.Dispose()
        End If

    End Sub


    ''' <summary>
    ''' Draws the title centred over the plot in a light box; an empty title draws nothing.
    ''' </summary>
    Private Sub DrawProfileTitle(gr As Graphics)
        If ProfileTitleText <> "" Then
            Dim FontBrush As New SolidBrush(ProfileTitleColor)
            Dim FillBrush As New SolidBrush(Color.FromArgb(200, 230, 230, 230))
            Dim BorderPen As New Pen(Color.FromArgb(255, 200, 200, 200))
            Dim TxtPnt As New System.Drawing.Point
            Dim TxtRec As Rectangle
            Dim TxtSz As New Size
            TxtPnt = Nothing

            TxtSz.Width = gr.MeasureString(ProfileTitleText, ProfileTitleFont).Width
            TxtSz.Height = gr.MeasureString(ProfileTitleText, ProfileTitleFont).Height

            ' Centred horizontally; the top sits half a text height below the plot top.
            TxtPnt.X = (InnerRec.Width / 2) + InnerRec.X - (TxtSz.Width / 2)
            TxtPnt.Y = InnerRec.Y + (TxtSz.Height / 2)

            TxtRec = New Rectangle(TxtPnt, TxtSz)
            ' The box is grown by 2 px on each side so the text does not touch its border.
            TxtRec.Inflate(2, 2)
            gr.FillRectangle(FillBrush, TxtRec)
            gr.DrawRectangle(BorderPen, TxtRec)

            gr.DrawString(ProfileTitleText, ProfileTitleFont, FontBrush, TxtPnt)

            FontBrush.Dispose()
            FillBrush.Dispose()
            BorderPen.Dispose()
        End If
    End Sub


    ''' <summary>
    ''' Draws the bookmark text of CurMarker centred above its point, in the same box style as the
    ''' title.
    ''' </summary>
    Private Sub DrawMarkerText(gr As Graphics)
        ' Nothing is drawn for the default pair or for a bookmark whose text is empty.
        If CurMarker.Value IsNot Nothing AndAlso CurMarker.Value.ToString <> "" Then
            Dim FontBrush As New SolidBrush(ProfileTitleColor)
            Dim FillBrush As New SolidBrush(Color.FromArgb(200, 230, 230, 230))
            Dim BorderPen As New Pen(Color.FromArgb(255, 200, 200, 200))
            Dim TxtPnt As New System.Drawing.Point
            Dim TxtRec As Rectangle
            Dim TxtSz As New Size
            TxtPnt = Nothing

            TxtSz.Width = gr.MeasureString(CurMarker.Value.ToString, ProfileTitleFont).Width
            TxtSz.Height = gr.MeasureString(CurMarker.Value.ToString, ProfileTitleFont).Height

            ' The label's bottom sits MarkerSize above the point, so it clears the marker dot.
            TxtPnt.X = CurMarker.Key.X - TxtSz.Width / 2
            TxtPnt.Y = CurMarker.Key.Y - MarkerSize - TxtSz.Height

            ' Keeps the box at least 2 px from the left and top edges and 4 px inside the right
            ' edge of the chart.
            If TxtPnt.X < 2 Then TxtPnt.X = 2
            If TxtPnt.X > OuterRec.X + OuterRec.Width - TxtSz.Width - 4 Then TxtPnt.X = OuterRec.X + OuterRec.Width - TxtSz.Width - 4
            If TxtPnt.Y < 2 Then TxtPnt.Y = 2

            TxtRec = New Rectangle(TxtPnt, TxtSz)
            TxtRec.Inflate(2, 2)
            gr.FillRectangle(FillBrush, TxtRec)
            gr.DrawRectangle(BorderPen, TxtRec)
            gr.DrawString(CurMarker.Value.ToString, ProfileTitleFont, FontBrush, TxtPnt)

            FontBrush.Dispose()
            FillBrush.Dispose()
            BorderPen.Dispose()

        End If
    End Sub


    ''' <summary>
    ''' Reuses DrawMarkerText by pointing CurMarker at each entry in turn; CurMarker ends on the
    ''' last entry until the next draw or until the option is switched off.
    ''' </summary>
    Private Sub DrawAllMarkers(gr As Graphics)

        If m_ShowAllGasLabels Then
            For Each kvp As KeyValuePair(Of Point, Bookmark) In MarkerDict
                CurMarker = New KeyValuePair(Of Point, Bookmark)(kvp.Key, kvp.Value)
                DrawMarkerText(gr)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Shades the selected pixel range across the full plot height and stores it as the measuring
    ''' range.
    ''' </summary>
    Private Sub DrawSelection(gr As Graphics, SelStart As Integer, SelEnd As Integer)
        Dim SelBrush As New SolidBrush(Color.FromArgb(80, 51, 153, 255))
        Dim SelIX As Integer

        ' Both edges must be non-negative and below the chart width; anything else, including the
        ' -1 defaults, clears SelRec and keeps the previous measuring range.
        If SelStart > -1 And SelEnd > -1 And SelStart < OuterRec.Width And SelEnd < OuterRec.Width Then
            ' Reversed drags are swapped, e.g. 300..120 becomes 120..300.
            If SelEnd < SelStart Then : SelIX = SelStart : SelStart = SelEnd : SelEnd = SelIX : End If

            'set selection to drawable area
            If SelStart < InnerRec.X Then SelStart = InnerRec.X
            ' Edges are clamped to the plot, e.g. with InnerRec at x 25 a start of 10 becomes 25.
            If SelEnd > InnerRec.X + InnerRec.Width Then SelEnd = InnerRec.X + InnerRec.Width

            SelRec = New Rectangle(SelStart, InnerRec.Y, SelEnd - SelStart, InnerRec.Height)

            ' While measuring, the range is still stored but not shaded, so the measuring lines
            ' stay readable.
            If m_ShowMeasuring = False Then gr.FillRectangle(SelBrush, SelRec)

            MeasStart = SelStart
            MeasEnd = SelEnd
        Else
            SelRec = New Rectangle(0, 0, 0, 0)
        End If

        SelBrush.Dispose()

    End Sub

    Private Sub DrawMeasuring(gr As Graphics)
        ' Shows the values and differences at both measuring edges, with dashed help lines, arrows
        ' and an optional average line for the range.
        If m_ShowMeasuring Then
            'Set Start and End
            If MeasStart = 0 AndAlso MeasEnd = 0 Then
                ' Default range is the middle third, e.g. InnerRec x 25 width 360 gives 145..265.
                MeasStart = CInt((InnerRec.X + InnerRec.Width / 3))
                MeasEnd = CInt((InnerRec.X + InnerRec.Width / 3 * 2))
            End If

            'Set real values
            Dim MeasStartX As Single = GetRealValueX(MeasStart)
            ' Time is converted to minutes and values are read from ProfileValue1 of the samples
            ' under each edge.
            Dim MeasEndX As Single = GetRealValueX(MeasEnd)
            Dim MeasStartY As Single = GetProfileValue(MeasStart)
            Dim MeasEndY As Single = GetProfileValue(MeasEnd)
            Dim MeasStartYDraw As Integer = CInt(GetDrawValueY(MeasStartY))
            Dim MeasEndYDraw As Integer = CInt(GetDrawValueY(MeasEndY))
            ' Bottom edge of the plot, where the vertical help lines end.
            Dim MeasBottom As Integer = (OuterRec.Y + OuterRec.Height) - InnerMargin.Bottom

            'Brushes
            Dim ValueBrush As New SolidBrush(Color.Black)
            Dim RectBrush As New SolidBrush(Color.FromArgb(240, 255, 228, 0))

            'Rectangles
            Dim TxtRec As New RectangleF

            'Pens
            Dim ValuePen As New Pen(Color.Black)
            Dim ArrowCap As New Drawing2D.AdjustableArrowCap(3, 5)

            'Text and String formats
            Dim ValueStr As String
            Dim TxtFormat As New StringFormat

            'Calculation parameters
            Dim CalcValue As Single = 0
            Dim AvgDrawPos As Integer
            Dim CalcPoints As Integer = 0

            '###################################
            '######### Begin Drawing ###########
            '###################################

            ValuePen.DashStyle = Drawing2D.DashStyle.Dash
            ' 4 px dashes with 3 px gaps distinguish the help lines from the trace.
            ValuePen.DashPattern = New Single() {4, 3}

            'Print Start horizontal help line
            gr.DrawLine(ValuePen, InnerMargin.Left, MeasStartYDraw, MeasStart, MeasStartYDraw)

            'Print End horizontal help line
            gr.DrawLine(ValuePen, InnerMargin.Left, MeasEndYDraw, MeasEnd, MeasEndYDraw)

            'Print Start vertical help line
            gr.DrawLine(ValuePen, MeasStart, MeasStartYDraw, MeasStart, MeasBottom)

            'Print End vertical help line
            gr.DrawLine(ValuePen, MeasEnd, MeasEndYDraw, MeasEnd, MeasBottom)

            'Calculate average profile value
            If MeasStart <> MeasEnd Then
                ' Averages ProfileValue1 over the inclusive index range, e.g. indexes 100..104
                ' average five values; this relies on MeasStart not exceeding MeasEnd, which
                ' DrawSelection and the defaults keep.
                For CalcIndex As Integer = GetProfileIndex(MeasStart) To GetProfileIndex(MeasEnd)
                    CalcValue += m_ValueList(CalcIndex).ProfileValue1
                    CalcPoints += 1
                Next

                'Show Average
                m_AvgMeasValue = CalcValue / CalcPoints

                ' This line replaces the series average, which DrawAverage suppresses while
                ' measuring.
                If ShowAverage Then
                    AvgDrawPos = CInt(GetDrawValueY(m_AvgMeasValue))
                    ValuePen.DashPattern = New Single() {10, 5, 3, 5}
                    ValuePen.Color = ProfileColor
                    gr.DrawLine(ValuePen, InnerRec.X, AvgDrawPos, InnerRec.X + InnerRec.Width, AvgDrawPos)
                End If
            Else
                ' A zero-width range has no average.
                m_AvgMeasValue = -1
            End If

            If MeasStart <> MeasEnd Then
                'Draw Delta L
                ValuePen.Color = Color.Black
                ' Switches the pen to solid black arrows for the two difference lines.
                ValuePen.DashStyle = Drawing2D.DashStyle.Solid
                ValuePen.CustomStartCap = ArrowCap
                ValuePen.CustomEndCap = ArrowCap
                ' The value difference label is drawn with vertical text beside the vertical
                ' arrow.
                TxtFormat.FormatFlags = StringFormatFlags.DirectionVertical

                'DEPTH
                If (MeasEndY < MeasStartY AndAlso Not InvertProfile) OrElse (MeasEndY > MeasStartY AndAlso InvertProfile) Then

                    'Depth
                    gr.DrawLine(ValuePen, MeasStart, MeasEndYDraw, MeasEnd, MeasEndYDraw)
                    ' The end point lies lower on screen here, so the arrows form an L with its
                    ' corner under the start point; the else branch mirrors this with the corner
                    ' under the end point, keeping the arrows below the curve.
                    gr.DrawLine(ValuePen, MeasStart, MeasStartYDraw, MeasStart, MeasEndYDraw)
                    ValueStr = Math.Abs(MeasEndY - MeasStartY).ToString("F1")
                    ' The value label is centred vertically on the vertical arrow at the start
                    ' edge.
                    TxtRec.Location = New Point(MeasStart, CInt(((MeasEndYDraw - MeasStartYDraw) / 2) + MeasStartYDraw))
                    TxtRec.Size = gr.MeasureString(ValueStr, ProfileTitleFont, 100, TxtFormat)
                    TxtRec.Y -= TxtRec.Height / 2
                    gr.FillRectangle(RectBrush, TxtRec)
                    gr.DrawString(ValueStr, ProfileTitleFont, ValueBrush, TxtRec, TxtFormat)

                    'Minutes
                    ValueStr = (MeasEndX - MeasStartX).ToString("F1")
                    ' The minutes label is centred on the horizontal arrow and placed just above
                    ' it.
                    TxtRec.Location = New Point(CInt(((MeasEnd - MeasStart) / 2) + MeasStart), MeasEndYDraw)
                    TxtRec.Size = gr.MeasureString(ValueStr, ProfileTitleFont)
                    TxtRec.X -= TxtRec.Width / 2
                    TxtRec.Y -= TxtRec.Height
                    gr.FillRectangle(RectBrush, TxtRec)
                    gr.DrawString(ValueStr, ProfileTitleFont, ValueBrush, TxtRec)

                    'PRESSURE
                Else
                    'Pressure
                    gr.DrawLine(ValuePen, MeasStart, MeasStartYDraw, MeasEnd, MeasStartYDraw)
                    ' The mirrored L: horizontal at the start level, vertical at the end edge.
                    gr.DrawLine(ValuePen, MeasEnd, MeasStartYDraw, MeasEnd, MeasEndYDraw)
                    ValueStr = Math.Abs(MeasEndY - MeasStartY).ToString("F1")
                    TxtRec.Location = New Point(MeasEnd, CInt(((MeasEndYDraw - MeasStartYDraw) / 2) + MeasStartYDraw))
                    TxtRec.Size = gr.MeasureString(ValueStr, ProfileTitleFont, 100, TxtFormat)
                    TxtRec.Y -= TxtRec.Height / 2
                    gr.FillRectangle(RectBrush, TxtRec)
                    gr.DrawString(ValueStr, ProfileTitleFont, ValueBrush, TxtRec, TxtFormat)

                    'Minutes
                    ValueStr = (MeasEndX - MeasStartX).ToString("F1")
                    TxtRec.Location = New Point(CInt(((MeasEnd - MeasStart) / 2) + MeasStart), MeasStartYDraw)
                    TxtRec.Size = gr.MeasureString(ValueStr, ProfileTitleFont)
                    TxtRec.X -= TxtRec.Width / 2
                    TxtRec.Y -= TxtRec.Height
                    gr.FillRectangle(RectBrush, TxtRec)
                    gr.DrawString(ValueStr, ProfileTitleFont, ValueBrush, TxtRec)

                End If

            End If

            'Draw values of x=Mess_Start and x=Mess_End in Axis
            TxtRec.Size = gr.MeasureString(MeasStartY.ToString("F1"), ProfileTitleFont)
            ' The edge values are printed at the left margin on their help lines; the label higher
            ' on screen is moved above its line and the lower one stays below, so the two do not
            ' overlap.
            TxtRec.Location = New Point(InnerMargin.Left, MeasStartYDraw)
            If InvertProfile Then
                TxtRec.Y -= IIf(MeasStartY > MeasEndY, 0, TxtRec.Height)
            Else
                TxtRec.Y -= IIf(MeasStartY < MeasEndY, 0, TxtRec.Height)
            End If
            gr.FillRectangle(RectBrush, TxtRec)
            gr.DrawString(MeasStartY.ToString("F1"), ProfileTitleFont, ValueBrush, TxtRec)

            TxtRec.Size = gr.MeasureString(MeasEndY.ToString("F1"), ProfileTitleFont)
            TxtRec.Location = New Point(InnerMargin.Left, MeasEndYDraw)
            If InvertProfile Then
                TxtRec.Y -= IIf(MeasStartY < MeasEndY, 0, TxtRec.Height)
            Else
                TxtRec.Y -= IIf(MeasStartY > MeasEndY, 0, TxtRec.Height)
            End If
            gr.FillRectangle(RectBrush, TxtRec)
            gr.DrawString(MeasEndY.ToString("F1"), ProfileTitleFont, ValueBrush, TxtRec)

            'Draw valuey of x=Measure_Start and x=Measure_End in X Axis
            TxtRec.Size = gr.MeasureString(MeasStartX.ToString("F1"), ProfileTitleFont)
            TxtRec.Location = New Point(MeasStart, CInt(MeasBottom - TxtRec.Height))
            ' The earlier time label sits left of its vertical line and the later one right, again
            ' to avoid overlap.
            TxtRec.X -= IIf(MeasStartX > MeasEndX, 0, TxtRec.Width)
            gr.FillRectangle(RectBrush, TxtRec)
            gr.DrawString(MeasStartX.ToString("F1"), ProfileTitleFont, ValueBrush, TxtRec)

            TxtRec.Size = gr.MeasureString(MeasEndX.ToString("F1"), ProfileTitleFont)
            TxtRec.Location = New Point(MeasEnd, CInt(MeasBottom - TxtRec.Height))
            TxtRec.X -= IIf(MeasStartX < MeasEndX, 0, TxtRec.Width)
            gr.FillRectangle(RectBrush, TxtRec)
            gr.DrawString(MeasEndX.ToString("F1"), ProfileTitleFont, ValueBrush, TxtRec)


            'Dispose
            ValuePen.Dispose()
            ValueBrush.Dispose()
            RectBrush.Dispose()
            ArrowCap.Dispose()
        Else
            ' Keeps the measured average reset on every draw while measuring is off.
            m_AvgMeasValue = -1
        End If
    End Sub


    Private Sub DrawCursorLine(gr As Graphics)
        ' Drawn only when enabled and the position lies within the chart width; -1 hides it.
        If ShowCursorLine And CursorLinePosition > -1 And CursorLinePosition < OuterRec.Width Then
            ' The clamped value is written back, so the property reports the drawn position
            ' afterwards.
            If CursorLinePosition < InnerRec.X Then CursorLinePosition = InnerRec.X
            If CursorLinePosition > InnerRec.X + InnerRec.Width Then CursorLinePosition = InnerRec.X + InnerRec.Width

            gr.DrawLine(Pens.Red, CursorLinePosition, InnerMargin.Top, CursorLinePosition, InnerMargin.Top + InnerRec.Height)
        End If
    End Sub


    ''' <summary>
    ''' Draws a full-width and full-height line through the cursor only when it lies strictly inside
    ''' the plot; the (-1,-1) default always fails this test.
    ''' </summary>
    Private Sub DrawCrosshair(gr As Graphics, Cur As Point)

        'Draw crosshair
        If ShowCrosshair AndAlso (Cur.X > InnerRec.X And Cur.Y > InnerRec.Y And Cur.X < InnerRec.X + InnerRec.Width And Cur.Y < InnerRec.Y + InnerRec.Height) Then

            Dim CrossPen As New Pen(Color.Black, 1)

            gr.DrawLine(CrossPen, InnerRec.X, Cur.Y, InnerRec.X + InnerRec.Width, Cur.Y)
            gr.DrawLine(CrossPen, Cur.X, InnerRec.Y, Cur.X, InnerRec.Height + InnerRec.Y)

            CrossPen.Dispose()
        End If

    End Sub


    Private Sub DrawNoProfile(gr As Graphics)
        If NoProfileText <> "" Then
            Dim FontBrush As New SolidBrush(NoProfileColor)
            Dim TxtPnt As New System.Drawing.Point
            TxtPnt = Nothing

            ' The text is centred in the plot area using its measured size.
            TxtPnt.X = (InnerRec.Width / 2) + InnerRec.X - (gr.MeasureString(NoProfileText, NoProfileFont).Width / 2)
            TxtPnt.Y = (InnerRec.Height / 2) + InnerRec.Y - (gr.MeasureString(NoProfileText, NoProfileFont).Height / 2)
            gr.DrawString(NoProfileText, NoProfileFont, FontBrush, TxtPnt)
            FontBrush.Dispose()
        End If
    End Sub


    Private Sub DrawCalcProfile(gr As Graphics)
        If BusyText <> "" Then
            'Draw Shadow
            Dim FontBrush As New SolidBrush(NoProfileColor)
            Dim FillBrush As New SolidBrush(Color.FromArgb(150, Color.White))
            Dim CalcPnt As New System.Drawing.Point
            CalcPnt = Nothing

            CalcPnt.X = (InnerRec.Width / 2) + InnerRec.X - (gr.MeasureString(BusyText, NoProfileFont).Width / 2)
            CalcPnt.Y = (InnerRec.Height / 2) + InnerRec.Y - (gr.MeasureString(BusyText, NoProfileFont).Height / 2)


            ' The translucent white wash dims the chart underneath before the busy text is drawn
            ' over it.
            gr.FillRectangle(FillBrush, InnerRec)
            gr.DrawString(BusyText, NoProfileFont, FontBrush, CalcPnt)

            FontBrush.Dispose()
            FillBrush.Dispose()
        End If
    End Sub


    ''' <summary>
    ''' Splits the plot height into six bands and uses the five inner band lines as timelines for
    ''' five warning kinds; each depth sample flagged with a kind gets a thick segment on that
    ''' kind's line across its slice.
    ''' </summary>
    Private Sub DrawWarningLines(gr As Graphics)
        Dim WarningProfPen As New Pen(ProfileColor, 1)
        Dim WarningPen As New Pen(WarningColor, 2)
        Dim DecoPen As New Pen(Color.Goldenrod, 2)
        Dim PntFont As New Font(SystemFonts.MessageBoxFont.FontFamily, (FontType.Size - 1))
        Dim FontBrush As New SolidBrush(FontColor)
        Dim PntStep As Integer = CInt(Math.Floor(InnerRec.Height / 6))
        Dim PntWork As Integer = PntStep + InnerMargin.Top + OuterRec.Y
        Dim PntRBT As Integer = (PntStep * 2) + InnerMargin.Top + OuterRec.Y
        Dim PntAsc As Integer = (PntStep * 3) + InnerMargin.Top + OuterRec.Y
        Dim PntDeco As Integer = (PntStep * 4) + InnerMargin.Top + OuterRec.Y
        Dim PntOld As Integer = (PntStep * 5) + InnerMargin.Top + OuterRec.Y
        Dim OldPnt As Single
        Dim NewPnt As Single
        Dim TxtHeight As Single
        ' Dotted 2-on 3-off help lines mark the tracks even where no warning is present.
        WarningProfPen.DashStyle = Drawing2D.DashStyle.Dot
        WarningProfPen.DashPattern = New Single() {2, 3}

        OldPnt = InnerMargin.Left + OuterRec.X
        TxtHeight = gr.MeasureString("Bla", PntFont).Height

        'Draw Helplines
        gr.DrawLine(WarningProfPen, InnerRec.X, PntWork, InnerRec.X + InnerRec.Width, PntWork)
        gr.DrawLine(WarningProfPen, InnerRec.X, PntRBT, InnerRec.X + InnerRec.Width, PntRBT)
        gr.DrawLine(WarningProfPen, InnerRec.X, PntAsc, InnerRec.X + InnerRec.Width, PntAsc)
        gr.DrawLine(WarningProfPen, InnerRec.X, PntDeco, InnerRec.X + InnerRec.Width, PntDeco)
        gr.DrawLine(WarningProfPen, InnerRec.X, PntOld, InnerRec.X + InnerRec.Width, PntOld)

        'Draw Texts
        gr.DrawString("Deco", PntFont, FontBrush, OuterRec.X, PntWork - (TxtHeight / 2))
        gr.DrawString("RBT", PntFont, FontBrush, OuterRec.X, PntDeco - (TxtHeight / 2))
        gr.DrawString("Work", PntFont, FontBrush, OuterRec.X, PntOld - (TxtHeight / 2))

        PntFont.Dispose()
        ' The first font is released before being replaced, and the final Dispose releases the
        ' symbol font.
        PntFont = New Font("Wingdings", FontType.Size)
        gr.DrawString(Chr(226), PntFont, FontBrush, OuterRec.X + 4, PntRBT - (TxtHeight / 2))
        gr.DrawString(Chr(225), PntFont, FontBrush, OuterRec.X + 5, PntAsc - (TxtHeight / 2))

        ' In the Warning setup the list holds one point per depth sample, so the loop count and
        ' the slice divisor below agree.
        For i As Integer = 0 To m_ProfileB.ProfilePoints(eProfileType.Depth) - 1
            NewPnt = InnerMargin.Left + OuterRec.X + (((InnerRec.Width * (i + 1)) / m_ValueList.Count))
            If m_ProfileB.IsWarning(i, ProfileBuilder.eWarningType.Deco) Then gr.DrawLine(DecoPen, OldPnt, PntWork, NewPnt, PntWork)
            If m_ProfileB.IsWarning(i, ProfileBuilder.eWarningType.DecoIgnored) Then gr.DrawLine(WarningPen, OldPnt, PntRBT, NewPnt, PntRBT)
            If m_ProfileB.IsWarning(i, ProfileBuilder.eWarningType.Ascent) Then gr.DrawLine(WarningPen, OldPnt, PntAsc, NewPnt, PntAsc)
            If m_ProfileB.IsWarning(i, ProfileBuilder.eWarningType.RBT) Then gr.DrawLine(WarningPen, OldPnt, PntDeco, NewPnt, PntDeco)
            If m_ProfileB.IsWarning(i, ProfileBuilder.eWarningType.Work) Then gr.DrawLine(WarningPen, OldPnt, PntOld, NewPnt, PntOld)
            OldPnt = NewPnt
        Next

        'Dispose
        WarningProfPen.Dispose()
        WarningPen.Dispose()
        DecoPen.Dispose()
        FontBrush.Dispose()
        PntFont.Dispose()

    End Sub


    ''' <summary>
    ''' Draws one block per run of samples using the same tank: a centred stack of three strips
    ''' labelled with the tank's short gas text, and for rebreather charts a header box above it. A
    ''' block is flushed when the tank ID changes or at the last sample.
    ''' </summary>
    Private Sub DrawGasChanges(gr As Graphics)
        Dim ValuePnt As Single, GasPnt As Single, GasPntXLast As Single  'Tank Max X Coord Pointer
        Dim TankCount As Integer, TankBefore As Integer
        Dim StepVal, StepO2, StepN2, StepHe As Single
        Dim FontBrush As New SolidBrush(FontColor)
        Dim FontBrushO2 As New SolidBrush(Color.White)
        Dim FontBrushN2 As New SolidBrush(Color.Black)
        Dim GasFont As New Font(SystemFonts.MessageBoxFont.FontFamily, (FontType.Size - 1))
        Dim TxtFormat As New StringFormat
        Dim ValuePntO2 As Single, ValuePntN2 As Single, ValuePntHe As Single
        Dim TRect As Rectangle
        Dim TStepAll As Single

        'Calculate Steps
        If InnerRec.Height = 79 Then
            ' A plot exactly 79 px high uses fixed strip heights; other heights scale from the
            ' plot height.
            StepO2 = 8
            StepN2 = 30
            StepHe = 9
        Else
            ' Example: height 100 gives strips of 10, 33.3 and 10 px, stacked from 23.3 to 76.7 px
            ' below the top, centred on the plot.
            StepO2 = InnerRec.Height / 10
            StepN2 = InnerRec.Height / 3
            StepHe = InnerRec.Height / 10
        End If

        ValuePnt = InnerRec.Top + InnerRec.Height / 2 - StepN2 / 2
        ValuePntO2 = ValuePnt - StepO2
        ValuePntN2 = ValuePnt
        ValuePntHe = ValuePnt + StepN2

        ' Total stack height, used for the outlined text box around all three strips.
        TStepAll = StepO2 + StepN2 + StepHe

        ' The run starts at the left edge with the first sample's tank.
        TankBefore = m_ProfileB.GetTankID(0)
        GasPntXLast = InnerMargin.Left + OuterRec.X
        GasPnt = InnerMargin.Left + OuterRec.X
        TxtFormat.Alignment = StringAlignment.Center
        TxtFormat.LineAlignment = StringAlignment.Center

        For i As Integer = 0 To m_ProfileB.ProfilePoints(eProfileType.Gas) - 1
            ' Right edge of sample i's slice; GasPnt trails it by one sample, so a run ends at the
            ' slice before the switch.
            Dim NewPnt As Single = InnerMargin.Left + OuterRec.X + (((InnerRec.Width * (i + 1)) / m_ValueList.Count))
            TankCount = m_ProfileB.GetTankID(i)

            ' A block is flushed at each tank change and once more at the last sample for the
            ' final run.
            If TankBefore <> TankCount OrElse i = m_ProfileB.ProfilePoints(eProfileType.Gas) - 1 Then
                ' When the previous tank is unknown nothing is drawn and neither TankBefore nor
                ' the run start moves.
                If m_TankList.ContainsKey(TankBefore) Then
                    ' The final block is stretched to the plot's right edge.
                    If i = m_ProfileB.ProfilePoints(eProfileType.Gas) - 1 Then GasPnt = InnerMargin.Left + OuterRec.X + InnerRec.Width

                    'Set color of text depending on OZO2
                    If m_TankList.Item(TankBefore).IsOxygen Then
                        ' The gas kind tests run in order and the last true one sets the brushes;
                        ' if none is true the previous run's brushes are reused.
                        FontBrush.Dispose() : FontBrushO2.Dispose() : FontBrushN2.Dispose()
                        FontBrush = New SolidBrush(Color.FromArgb(61, 155, 225))
                        FontBrushO2 = New SolidBrush(Color.White)
                        FontBrushN2 = New SolidBrush(Color.FromArgb(61, 155, 225))
                    End If

                    If m_TankList.Item(TankBefore).IsAir Then
                        FontBrush.Dispose() : FontBrushO2.Dispose() : FontBrushN2.Dispose()
                        FontBrush = New SolidBrush(Color.Black)
                        FontBrushO2 = New SolidBrush(Color.White)
                        FontBrushN2 = New SolidBrush(Color.Black)
                    End If

                    If m_TankList.Item(TankBefore).IsNitrox Then
                        FontBrush.Dispose() : FontBrushO2.Dispose() : FontBrushN2.Dispose()
                        FontBrush = New SolidBrush(Color.FromArgb(0, 153, 0))
                        FontBrushO2 = New SolidBrush(Color.Yellow)
                        FontBrushN2 = New SolidBrush(Color.FromArgb(0, 153, 0))
                    End If

                    If m_TankList.Item(TankBefore).IsTrimix Then
                        FontBrush.Dispose() : FontBrushO2.Dispose() : FontBrushN2.Dispose()
                        FontBrush = New SolidBrush(Color.DarkGray)
                        FontBrushO2 = New SolidBrush(Color.White)
                        FontBrushN2 = New SolidBrush(Color.DarkGray)
                    End If

                    'TANK
                    If m_TankList.Item(TankBefore).IsInvalid = False Then
                        ' The outline box spans all three strips for the run and also serves as
                        ' the layout rectangle for the centred text.
                        TRect = New Rectangle(GasPntXLast, CInt((InnerRec.Top + InnerRec.Height / 2) - (TStepAll / 2)), CInt(GasPnt - GasPntXLast), CInt(TStepAll))
                        ' Top strip uses FontBrushO2, middle FontBrush, bottom FontBrushN2.
                        gr.FillRectangle(FontBrushO2, GasPntXLast, ValuePntO2, GasPnt - GasPntXLast, StepO2)
                        gr.FillRectangle(FontBrush, GasPntXLast, ValuePntN2, GasPnt - GasPntXLast, StepN2)
                        gr.FillRectangle(FontBrushN2, GasPntXLast, ValuePntHe, GasPnt - GasPntXLast, StepHe)

                        gr.DrawRectangle(Pens.Black, TRect)

                        gr.DrawString(m_TankList.Item(TankBefore).ToShortGasString, GasFont, FontBrushO2, TRect, TxtFormat)
                    End If

                    'Rebreather
                    If IsRebreather AndAlso m_TankList.ContainsKey(TankCount) Then
                        ' A header box is drawn when the rebreather flag differs between the two
                        ' tanks, or at the last sample, labelled from the finishing tank's flag.
                        If (m_TankList.Item(TankBefore).Rebreather <> m_TankList.Item(TankCount).Rebreather) OrElse (i = m_ProfileB.ProfilePoints(eProfileType.Gas) - 1) Then
                            ' The header fills the space between the plot top and the strip stack
                            ' over the same x range as the block just drawn.
                            TRect = New Rectangle(GasPntXLast, InnerRec.Top, CInt(GasPnt - GasPntXLast), CInt(((InnerRec.Height - TStepAll) / 2)))
                            gr.DrawRectangle(Pens.Black, TRect)
                            If m_TankList(TankBefore).Rebreather Then
                                gr.DrawString("Diluent", GasFont, FontBrushO2, TRect, TxtFormat)
                            Else
                                gr.DrawString("Bailout", GasFont, FontBrushO2, TRect, TxtFormat)
                            End If
                            GasPntXLast = CInt(GasPnt)
                        End If
                    End If

                    ' The next run starts where this block ended.
                    TankBefore = TankCount
                    GasPntXLast = CInt(GasPnt)
                End If
            End If
            ' GasPnt trails NewPnt by one sample, giving the right edge of the run when the next
            ' switch is detected.
            GasPnt = NewPnt
        Next


        'Dispose
        FontBrush.Dispose()
        FontBrushO2.Dispose()
        FontBrushN2.Dispose()
        GasFont.Dispose()

    End Sub


    ''' <summary>
    ''' Draws sixteen lines, one per entry 1..16 of each point's ProfileValueArr, across all deco
    ''' segments.
    ''' </summary>
    Private Sub DrawDecoLines(gr As Graphics)
        Dim NewPnt As Single, NewPntY As Single
        Dim OldPnt As Single, OldPntY As Single

        Dim ProfPen As New Pen(ProfileColor)

        ' Needs a non-empty list and a positive range, since the range is a divisor.
        If m_ValueList.Count > 0 AndAlso MaxValue - MinValue > 0 Then
            For i As Integer = 1 To 16
                ' Each line shifts the base color: red +3 per index, green and blue +30 −7 per
                ' index; RoyalBlue gives (68,128,248) for index 1 and (113,23,143) for index 16.
                ' Channels outside 0..255 make FromArgb throw, e.g. a base blue above 232.
                ProfPen.Color = Color.FromArgb((ProfileColor.R) + (i * 3), (ProfileColor.G + 30) - i * 7, (ProfileColor.B) + 30 - i * 7)
                OldPnt = InnerMargin.Left + OuterRec.X
                ' Values are divided by 10 to match the bounds set in SetupProfile.
                OldPntY = GetDrawValueY(m_ValueList(0).ProfileValueArr(i) / 10)

                For j As Integer = 1 To m_ValueList.Count - 1
                    ' Segments span the full width with the first at the left edge and the last at
                    ' the right.
                    NewPnt = InnerMargin.Left + OuterRec.X + (((InnerRec.Width * (j)) / (m_ValueList.Count - 1)))
                    NewPntY = GetDrawValueY((m_ValueList(j).ProfileValueArr(i)) / 10)
                    gr.DrawLine(ProfPen, OldPnt, OldPntY, NewPnt, NewPntY)
                    OldPnt = NewPnt
                    OldPntY = NewPntY
                Next
            Next
        End If

        'Dispose
        ProfPen.Dispose()

    End Sub


    ''' <summary>
    ''' Draws sixteen vertical bars for the segment at CursorIndex, boxes them in four groups of
    ''' four under the plot and labels each group.
    ''' </summary>
    Private Sub DrawDecoBars(gr As Graphics)
        Dim BarBrush As New SolidBrush(ProfileColor)
        Dim FontBrush As New SolidBrush(FontColor)
        Dim GridPen As New Pen(Brushes.Black)
        Dim BarDrawPos As Point
        Dim BarValue As Double
        Dim BarWidth As Integer
        Dim Distance As Single
        Dim GroupRect As Rectangle
        Dim SFormat As New StringFormat

        ' Bars are a thirtieth of the width with 17 equal gaps around 16 bars, e.g. width 360
        ' gives 12 px bars and gaps of about 9.9 px.
        BarWidth = CInt(InnerRec.Width / 30)
        Distance = CSng((InnerRec.Width - (16 * BarWidth)) / 17)

        SFormat.Alignment = StringAlignment.Center
        SFormat.LineAlignment = StringAlignment.Center
        SFormat.FormatFlags = StringFormatFlags.NoWrap
        SFormat.Trimming = StringTrimming.EllipsisCharacter

        ' Smoothing is turned off so bar edges stay crisp, and turned back on after drawing.
        gr.SmoothingMode = SmoothingMode.None

        ' An empty list clamps the index to -1, and the bar drawing below is skipped.
        If CursorIndex < 0 Then CursorIndex = 0
        If CursorIndex >= m_ValueList.Count Then CursorIndex = m_ValueList.Count - 1

        ' The group boxes sit in the bottom margin, starting after the first gap.
        GroupRect = New Rectangle(CInt(OuterRec.X + InnerMargin.Left + Distance), OuterRec.Y + OuterRec.Height - InnerMargin.Bottom, 0, InnerMargin.Bottom - 3)

        ' Bars are drawn only when the list has at least one segment.
        If m_ValueList.Count > 0 Then
            'Draw Bars 
            For i As Integer = 1 To 16
                BarValue = m_ValueList(CursorIndex).ProfileValueArr(i)

                'Recalculated Value is higher than previous one
                If CursorIndex > 0 AndAlso m_DecoPlan.DecoSegments(CursorIndex - 1).pN2(i) > m_DecoPlan.DecoSegments(CursorIndex).pN2(i) AndAlso BarValue <= 100 Then
                    ' Green when that entry's pN2 dropped from the previous segment while staying
                    ' at or below 100, red above 100, else ProfileColor.
                    BarBrush.Color = Color.DarkGreen
                ElseIf BarValue > 100 Then
                    BarBrush.Color = Color.Red
                Else : BarBrush.Color = ProfileColor
                End If

                ' Bars are drawn from the value's Y down to the plot bottom.
                BarDrawPos = New Point(InnerRec.X + Distance + ((i - 1) * (BarWidth + Distance)), GetDrawValueY(CSng(BarValue)))
                gr.FillRectangle(BarBrush, BarDrawPos.X, BarDrawPos.Y, BarWidth, InnerRec.Height + InnerRec.Y - BarDrawPos.Y)

                ' After every fourth bar the group box is closed at that bar's right edge and the
                ' next box starts one gap further right.
                If i = 4 Then
                    GroupRect.Width = BarDrawPos.X + BarWidth - GroupRect.X - 1
                    gr.DrawRectangle(GridPen, GroupRect)
                    GroupRect.X += GroupRect.Width + Distance + 1
                End If

                If i = 8 Then
                    GroupRect.Width = BarDrawPos.X + BarWidth - GroupRect.X - 1
                    gr.DrawRectangle(GridPen, GroupRect)
                    GroupRect.X += GroupRect.Width + Distance + 1
                End If

                If i = 12 Then
                    GroupRect.Width = BarDrawPos.X + BarWidth - GroupRect.X - 1
                    gr.DrawRectangle(GridPen, GroupRect)
                    GroupRect.X += GroupRect.Width + Distance + 1
                End If

                If i = 16 Then
                    GroupRect.Width = BarDrawPos.X + BarWidth - GroupRect.X - 1
                    gr.DrawRectangle(GridPen, GroupRect)
                    GroupRect.X += GroupRect.Width + Distance + 1
                End If
            Next

            gr.SmoothingMode = SmoothingMode.HighQuality

            ' Each group label spans four bars and three gaps, matching the boxes above.
            Dim Textwidth As Double = (4 * BarWidth) + (3 * Distance)
            GroupRect = New Rectangle(CInt(OuterRec.X + InnerMargin.Left + Distance), OuterRec.Y + OuterRec.Height - InnerMargin.Bottom, CInt(Textwidth), InnerMargin.Bottom - 3)

            gr.DrawString("CNS", FontType, FontBrush, GroupRect, SFormat)
            GroupRect.X = CInt(GroupRect.X + Textwidth + Distance)
            gr.DrawString("Skin", FontType, FontBrush, GroupRect, SFormat)
            GroupRect.X = CInt(GroupRect.X + Textwidth + Distance)
            gr.DrawString("Muscle", FontType, FontBrush, GroupRect, SFormat)
            GroupRect.X = CInt(GroupRect.X + Textwidth + Distance)
            gr.DrawString("Bones", FontType, FontBrush, GroupRect, SFormat)

        End If

        gr.SmoothingMode = SmoothingMode.HighQuality

        'Dispose
        BarBrush.Dispose()
        FontBrush.Dispose()
        GridPen.Dispose()
    End Sub

#End Region
    'Draw Methods


#Region "Private Functions"

    'Returns the drawing point of given X value
    Private Function GetDrawValueX(ProfileValue As Single) As Single
        ' Maps a sample index to pixel X against the depth sample count, e.g. width 300 with 600
        ' depth samples puts index 150 at 75 px right of the plot edge.
        Return (OuterRec.X + InnerMargin.Left) + (InnerRec.Width * ProfileValue) / m_ProfileB.ProfilePoints(eProfileType.Depth)
    End Function


    'Returns the drawing point of given Y value
    Private Function GetDrawValueY(ProfileValue As Single) As Single
        ' Uses the primary scale; trace 2 calls the three-argument form with the secondary bounds.
        Return GetDrawValueY(ProfileValue, MaxValue, DiffValue)
    End Function


    'Returns the drawing point of given Y value
    Private Function GetDrawValueY(ProfileValue As Single, Max As Single, Diff As Single) As Single
        ' Inverted: Max 40, Diff 40, height 200, top margin 10, value 20 gives 110; non-inverted:
        ' Max 200, Diff 150, height 150, value 125 gives 85; GetRealValueY reverses both.
        If InvertProfile Then
            Return (OuterRec.Y + InnerMargin.Top + InnerRec.Height) - ((InnerRec.Height * (Max - ProfileValue)) / Diff)
        Else
            Return (OuterRec.Y + InnerMargin.Top) + ((InnerRec.Height * (Max - ProfileValue)) / Diff)
        End If

    End Function

    'Returns true if value is > 0
    Private Function ValueIsNotZero(Value1 As Single, Value2 As Single) As Boolean
        ' Tests pixel positions, not values: on inverted charts a segment is kept when either end
        ' lies below the top edge, so zero-depth stretches along the top are skipped.
        If InvertProfile Then
            Return (Math.Round(Value1, 2) > InnerRec.Y Or Math.Round(Value2, 2) > InnerRec.Y)
        Else
            ' On normal charts a segment is kept when either end is at or above the bottom edge;
            ' for ppO2 both ends must be, so a line never drops to a value below the scale.
            If m_ProfileType = eProfileType.ppO2 Then
                Return (Math.Round(Value1, 2) <= InnerRec.Y + InnerRec.Height And Math.Round(Value2, 2) <= InnerRec.Y + InnerRec.Height)
            Else
                Return (Math.Round(Value1, 2) <= InnerRec.Y + InnerRec.Height Or Math.Round(Value2, 2) <= InnerRec.Y + InnerRec.Height)
            End If
        End If
    End Function

#End Region
    'Private Functions


#Region "Calc Methods"

    ''' <summary>
    ''' Builds the ascent rate as the depth difference over each full 60 seconds of samples,
    ''' positive while ascending, and repeats that rate once for every sample in the minute. Samples
    ''' after the last full minute are not added, so the list can be shorter than the depth series.
    ''' </summary>
    Private Sub CalcAscentRate()
        Dim DepthOld, DepthNew As Single, AscHelp1 As Integer = 0, AscRate As Single
        Dim ProfPntCount As Integer = 0

        MaxValue = 0
        MinValue = 0
        AvgValue = -1
        ' The reference depth starts at the first sample and moves to the sample where each minute
        ' closes.
        DepthOld = m_ProfileB.GetDepth(0)  'First Depth of Profile
        For j1 = 0 To m_ProfileB.ProfilePoints(eProfileType.Depth) - 1
            DepthNew = m_ProfileB.GetDepth(j1)
            ProfPntCount += 1

            'calculate a point every 60 seconds
            If AscHelp1 >= 60 Then
                ' Example at 10 s: the first minute closes at sample 6 and covers 7 samples, later
                ' minutes cover 6; a change from 30 to 21 gives a rate of 9.
                AscRate = DepthOld - DepthNew
                AscHelp1 = 0
                DepthOld = DepthNew

                ' Each covered sample gets the same rate, so the trace steps once per minute.
                For i = 1 To ProfPntCount
                    m_ValueList.Add(New ProfilePoint(AscRate))
                Next

                ProfPntCount = 0

                If AscRate > MaxValue Then MaxValue = AscRate
                If AscRate < MinValue Then MinValue = AscRate

            End If
            ' Time is accumulated after the check, so the first sample counts as time zero.
            AscHelp1 += m_ProfileB.Interval

        Next

        'Get highest value
        If MaxValue < -MinValue Then MaxValue = -MinValue

        ' The scale is symmetric and rounded up to a multiple of 10, e.g. max 7 and min -14 give
        ' ±20 with ticks every 10; magnitudes above 100 keep their exact value.
        Select Case MaxValue
            Case Is <= 10
                MaxValue = 10
            Case Is <= 20
                MaxValue = 20
            Case Is <= 30
                MaxValue = 30
            Case Is <= 40
                MaxValue = 40
            Case Is <= 50
                MaxValue = 50
            Case Is <= 60
                MaxValue = 60
            Case Is <= 70
                MaxValue = 70
            Case Is <= 80
                MaxValue = 80
            Case Is <= 90
                MaxValue = 90
            Case Is <= 100
                MaxValue = 100
        End Select

        ' TickCount 5 puts a tick at zero between two above and two below.
        MinValue = -MaxValue
        TickCount = 5
    End Sub


    ''' <summary>
    ''' Computes a rate per sample from the depths one sample before and after, scaled to a minute,
    ''' e.g. 20.0 to 19.6 at a 2 s interval gives 0.4 × 60 / 4 = 6. The loop runs from 3 to the
    ''' count minus 2, so the list holds four points fewer than the depth series. Bounds are rounded
    ''' exactly as in CalcAscentRate.
    ''' </summary>
    <Obsolete("Old method from version 4.0")>
    Private Sub CalcAscentRateOld()
        Dim AscRate As Single, ProfPntCount As Integer

        MaxValue = 0
        MinValue = 0
        AvgValue = -1
        For i = 3 To m_ProfileB.ProfilePoints(eProfileType.Depth) - 2
            Dim DepthOld As Single = m_ProfileB.GetDepth(i - 1)
            Dim DepthNew As Single = m_ProfileB.GetDepth(i + 1)
            Dim CalcPoints As Single = DepthOld - DepthNew
            ' The span is two intervals; a zero interval is treated as 1 to avoid dividing by
            ' zero.
            ProfPntCount = m_ProfileB.Interval * 2
            If ProfPntCount = 0 Then ProfPntCount = 1
            AscRate = CalcPoints * 60 / ProfPntCount
            m_ValueList.Add(New ProfilePoint(AscRate))
            If AscRate > MaxValue Then MaxValue = AscRate
            If AscRate < MinValue Then MinValue = AscRate
        Next

        'Get highest value
        If MaxValue < -MinValue Then MaxValue = -MinValue

        Select Case MaxValue
            Case Is <= 10
                MaxValue = 10
            Case Is <= 20
                MaxValue = 20
            Case Is <= 30
                MaxValue = 30
            Case Is <= 40
                MaxValue = 40
            Case Is <= 50
                MaxValue = 50
            Case Is <= 60
                MaxValue = 60
            Case Is <= 70
                MaxValue = 70
            Case Is <= 80
                MaxValue = 80
            Case Is <= 90
                MaxValue = 90
            Case Is <= 100
                MaxValue = 100
        End Select

        MinValue = -MaxValue
        TickCount = 5

    End Sub


    ''' <summary>
    ''' Builds one ppO2 point per depth sample, taking the gas from the sample's tank and tracking
    ''' the bounds over all positive values. Open-circuit samples are computed from depth and oxygen
    ''' fraction, while rebreather samples take three readings and a setpoint from the builder.
    ''' </summary>
    Private Sub CalcPPO2Rate()
        Dim DepthByTime As Single
        Dim PPO2Calc As Single
        Dim O2 As Single
        Dim IsCCR As Boolean
        Dim ppO2Val As ProfilePoint
        Dim tankID As Integer

        MaxValue = 0
        ' 999 marks "no positive value yet" and is replaced by 0 at the end if nothing positive
        ' was found.
        MinValue = 999
        AvgValue = -1

        ' Without tanks the gas defaults to 21 % oxygen open circuit; otherwise tank key 0
        ' supplies the starting gas.
        If m_TankList.Count = 0 Then
            O2 = 21
            IsCCR = False
        Else
            O2 = m_TankList(0).O2
            IsCCR = m_TankList(0).Rebreather
        End If

        ' Samples are read 1-based up to the depth sample count.
        For i = 1 To m_ProfileB.ProfilePoints(eProfileType.Depth)
            DepthByTime = m_ProfileB.GetDepth(i, True)

            ' Gas samples only exist up to their own count; past it, and for unknown tank IDs, the
            ' previous tank's gas stays in effect.
            If i <= m_ProfileB.ProfilePoints(eProfileType.Gas) Then
                tankID = m_ProfileB.GetTankID(i)
                If m_TankList.ContainsKey(tankID) Then
                    O2 = m_TankList(tankID).O2
                    IsCCR = m_TankList(tankID).Rebreather
                End If
            End If

            'calculate PPO2
            ppO2Val = New ProfilePoint
            ' Rebreather points carry the three readings in ProfileValue1, 3 and 4 and the
            ' setpoint in ProfileValue2, which ShowLine34 makes visible.
            If IsCCR Then
                PPO2Calc = m_ProfileB.GetPPO2(i, 1)
                ppO2Val.ProfileValue2 = m_ProfileB.GetSetpoint(i)
                ppO2Val.ProfileValue3 = m_ProfileB.GetPPO2(i, 2)
                ppO2Val.ProfileValue4 = m_ProfileB.GetPPO2(i, 3)
            Else
                ' Example: depth 30 with 32 % oxygen gives (40/10) × 0.32 = 1.28.
                PPO2Calc = ((DepthByTime + 10) / 10) * (O2 / 100)
                ppO2Val.ProfileValue2 = m_ProfileB.GetSetpoint(i)
            End If

            'Add values to ProfilePoint
            ppO2Val.ProfileValue1 = PPO2Calc
            ppO2Val.O2 = O2

            m_ValueList.Add(ppO2Val)

            ' Zero readings are ignored so missing data does not pull the bounds to zero.
            If PPO2Calc > 0 AndAlso PPO2Calc > MaxValue Then MaxValue = PPO2Calc
            If PPO2Calc > 0 AndAlso PPO2Calc < MinValue Then MinValue = PPO2Calc
            ' The setpoint is padded by 0.1 on each side so its line does not sit on the plot
            ' edge.
            If ppO2Val.ProfileValue2 > 0 AndAlso ppO2Val.ProfileValue2 + 0.1 > MaxValue Then MaxValue = ppO2Val.ProfileValue2 + 0.1
            If ppO2Val.ProfileValue2 > 0 AndAlso ppO2Val.ProfileValue2 - 0.1 < MinValue Then MinValue = ppO2Val.ProfileValue2 - 0.1
            If ppO2Val.ProfileValue3 > 0 AndAlso ppO2Val.ProfileValue3 > MaxValue Then MaxValue = ppO2Val.ProfileValue3
            If ppO2Val.ProfileValue3 > 0 AndAlso ppO2Val.ProfileValue3 < MinValue Then MinValue = ppO2Val.ProfileValue3
            If ppO2Val.ProfileValue4 > 0 AndAlso ppO2Val.ProfileValue4 > MaxValue Then MaxValue = ppO2Val.ProfileValue4
            If ppO2Val.ProfileValue4 > 0 AndAlso ppO2Val.ProfileValue4 < MinValue Then MinValue = ppO2Val.ProfileValue4

        Next

        If MinValue = 999 Then MinValue = 0
        ' The secondary bounds copy the primary ones, so the setpoint trace drawn on the secondary
        ' scale lines up with the ppO2 trace.
        MaxValue2 = MaxValue
        MinValue2 = MinValue
        DiffValue2 = MaxValue2 - MinValue2
    End Sub

#End Region
    'Calc Methods


End Class
End Namespace
