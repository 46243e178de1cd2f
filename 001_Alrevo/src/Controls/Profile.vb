' Renders a time-based chart of one data series (depth, temperature, tank pressure, ppO2,
' decompression values and others) as a custom-drawn WPF element. SetupProfile copies the samples
' for the chosen ProfileType into m_ValueList and sets the shared scale state: MaxValue, MinValue,
' DiffValue, the secondary range, InvertProfile and ProfileCount. Every drawing and hit-testing
' method maps through GetDrawValueX/Y against InnerRec, which DrawProfile recomputes from OuterRec
' and InnerMargin on each render. Mouse and keyboard handlers change selection, cursor, crosshair
' and stroke state and call Refresh, so what appears on screen comes from the next OnRender.
' Freeze must run before any data is drawn, because until m_IsFrozen is set DrawProfile paints
' only background, border, title and the no-profile text. DrawProfile clears and refills
' MarkerDict, which IsCursorOverMarker then searches, so hover and bookmark clicks use marker
' positions from the last frame.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Alrevo.Calculations
Imports Alrevo.Logbook
Imports Alrevo.Tools

Namespace Alrevo.Controls
''' <summary>
''' The drawing helpers read the fields below rather than parameters, so SetupProfile, DrawProfile
''' and the mouse handlers pass data to each other only through this shared state. A helper called
''' outside OnRender sees whatever InnerRec and scale the last render or setup left behind.
''' </summary>
Public Class Profile
    Inherits FrameworkElement

    ''' <summary>
    ''' Raised from MouseUp after capture is released, and only while the pointer is still over the
    ''' control; it fires for any mouse button.
    ''' </summary>
    Public Event Click(ByVal sender As Object, e As RoutedEventArgs)
    ''' <summary>
    ''' Carries the result of ApplyDrawMode. Keys are sample indexes into ValueList and values are
    ''' the drawn values in chart units, rounded to two decimals. The control itself does not write
    ''' these values back into the list.
    ''' </summary>
    Public Event DrawCompleted(ByVal PointList As Dictionary(Of Integer, Double))
    ''' <summary>
    ''' Raised only by keyboard navigation. CursorPos is the new line position in pixels and
    ''' CursorIdx is the sample index it was computed from.
    ''' </summary>
    Public Event CursorMove(ByVal sender As Object, CursorPos As Double, CursorIdx As Integer)
    ''' <summary>
    ''' Raised after Click on a left-button release when the last pointer position lies inside a
    ''' marker's hit square. A handler can read the marker through GetCurrentMarker.
    ''' </summary>
    Public Event BookmarkClick(ByVal sender As Object, e As RoutedEventArgs)

    ''' <summary>
    ''' Each value selects a branch in SetupProfile that fills ValueList and sets the scale.
    ''' Warning, Gas, DecoLinesN2, DecoLinesHe and DecoBars are also routed to a separate drawing
    ''' path in DrawProfile.
    ''' </summary>
    Public Enum eProfileType
        'Simple User Profiles
        Depth = 0
        Temperature = 1
        Pressure1 = 2
        Pressure2 = 3
        Pressure3 = 4
        RBT = 5
        HeartRate = 6

        'Single User and All Deco Profiles
        AscentRate = 7
        ppO2 = 8
        DecoTime = 9
        OTU = 10
        CNS = 11

        'Single User Profiles
        Warning = 12
        Gas = 13
        DecoLinesN2 = 14
        DecoLinesHe = 15
        DecoBars = 16

        'User Profiles
        PressureComb = 17
        PressureCalc = 18
        SAC = 19
    End Enum

    ''' <summary>
    ''' For ordinary bookmarks, only Dot and VertLine change what DrawMarkers paints; None and
    ''' Crosshair fall through its Select Case and paint nothing. Photo and gas-switch markers
    ''' ignore this setting.
    ''' </summary>
    Public Enum eMarkerType
        None = 0
        Dot = 1
        VertLine = 2
        Crosshair = 3
    End Enum

    ''' <summary>
    ''' Primary vertical range. GetDrawValueY maps MaxValue and MaxValue-DiffValue to the two plot
    ''' edges, so DiffValue must equal MaxValue-MinValue and be nonzero. SetupProfile and
    ''' OverwriteMaxMin keep it in step.
    ''' </summary>
    Private MaxValue As Double
    ''' <summary>
    ''' Secondary range used for ProfileValue2 lines and the right-hand labels. Only the
    ''' depth-style, DecoTime and ppO2 setups assign it, so every other type keeps the values left
    ''' by an earlier setup.
    ''' </summary>
    Private MaxValue2 As Double
    Private MinValue As Double
    Private MinValue2 As Double
    Private DiffValue As Double
    Private DiffValue2 As Double
    ''' <summary>
    ''' Set only by the three-argument OverwriteMaxMin. When it is nonzero, DrawInnerProfile derives
    ''' the horizontal span of the samples from it instead of using the full plot width.
    ''' </summary>
    Private MaxTimeX As Double
    ''' <summary>
    ''' InnerRec is the plot area inside InnerMargin and is rebuilt at the start of every
    ''' DrawProfile. OuterRec is the whole control as reported by SizeChanged, and GetBitmap swaps
    ''' it briefly. SelRec holds the last drawn selection rectangle.
    ''' </summary>
    Private InnerRec As Rect
    Private OuterRec As Rect
    Private SelRec As Rect
    ''' <summary>
    ''' When True, larger values are drawn lower: MaxValue sits on the bottom edge and MinValue on
    ''' the top. The depth-style setups use this so that zero depth is the top line.
    ''' </summary>
    Private InvertProfile As Boolean
    ''' <summary>
    ''' Maps the pixel point of each visible marker to its bookmark, and DrawInnerProfile refills it
    ''' on each render. IsCursorOverMarker searches it and stores the hit in CurMarker, which
    ''' DrawAllMarkers also borrows while it paints labels.
    ''' </summary>
    Private MarkerDict As New Dictionary(Of Point, Bookmark)
    Private CurMarker As KeyValuePair(Of Point, Bookmark)
    ''' <summary>
    ''' Number of series DrawInnerProfile draws: above 1 adds ProfileValue2, above 2 adds
    ''' ProfileValue3 and above 3 adds ProfileValue4. ProfileValue1 is drawn whatever the count.
    ''' </summary>
    Private ProfileCount As Integer
    ''' <summary>
    ''' Makes DrawYScale write a second column of labels on the right, computed from MaxValue2 and
    ''' DiffValue2. Only the DecoTime setup turns it on.
    ''' </summary>
    Private SecondaryScale As Boolean
    ''' <summary>
    ''' Measuring endpoints in pixels. DrawSelection copies the clamped selection into them.
    ''' DrawMeasuring moves them to the first and second thirds of the plot when both are still
    ''' zero.
    ''' </summary>
    Private MeasStart As Double 'Start point for measuring
    Private MeasEnd As Double 'End point for measuring
    ''' <summary>
    ''' Last pointer position relative to the control. MouseLeave sets it to (-1,-1), which lies
    ''' outside InnerRec and so hides the crosshair.
    ''' </summary>
    Private Cur As Point 'Current mouse position
    Private DefaultFont As Typeface
    ''' <summary>
    ''' Result of the previous hit test. The mouse handlers repaint only when a new test disagrees
    ''' with it, so moving over empty areas does not trigger a render.
    ''' </summary>
    Private CursorOverMarker As Boolean
    ''' <summary>
    ''' Window whose PreviewKeyDown is subscribed. Storing it lets Loaded drop an earlier
    ''' subscription before adding a new one and lets Unloaded detach, so each key press reaches the
    ''' handler once.
    ''' </summary>
    Private KeyWindow As Window

    'Pens
    Private BorderPen As Pen
    Private GridPen As Pen
    Private ProfilePen As Pen
    Private ProfilePenO2 As Pen
    Private ProfilePenAir As Pen
    Private ProfilePenNitrox As Pen
    Private ProfilePenTrimix As Pen
    Private ProfileWarnPen As Pen
    Private ProfileWarn2Pen As Pen
    Private Profile2Pen As Pen
    Private Profile3Pen As Pen
    Private Profile4Pen As Pen
    Private Black1pxPen As Pen
    Private AveragePen As Pen
    Private ProfileTitlePen As Pen
    Private CursorPen As Pen
    Private MeasureHelpPen As Pen
    Private MeasureAvgPen As Pen
    Private WarningDotPen As Pen
    Private DrawPen As Pen
    ''' <summary>
    ''' One pen per compartment line. DrawDecoLines picks the pen at Idx-1 for compartment Idx.
    ''' </summary>
    Private DecoPens As New List(Of Pen)

    'Brushes
    Private MarkerBrush As SolidColorBrush
    Private GasSwitchBrush As SolidColorBrush
    Private ProfileTitleBrush As SolidColorBrush
    Private SelectionBrush As SolidColorBrush
    Private MeasureBrush As SolidColorBrush
    Private BlackBrush As SolidColorBrush
    Private ProfileBrush As SolidColorBrush
    Private ProfileFillBrush As LinearGradientBrush
    Private GreenBrush As SolidColorBrush
    Private RedBrush As SolidColorBrush
    Private FontBrush As SolidColorBrush
    Private NoProfileTextBrush As SolidColorBrush
    Private ProfileTitleTextBrush As SolidColorBrush
    Private SecondaryTextBrush As SolidColorBrush

    'Other variables
    Private DrawPointList As New List(Of Point)
    Private PhotoIcon As ImageSource

#Region "Properties"
    'Profile Settings
    Private m_ProfileType As eProfileType = eProfileType.Depth
    ''' <summary>
    ''' Backing fields for the properties below. m_SelectionStart and m_SelectionEnd use -1 for no
    ''' selection, and m_AvgMeasValue uses -1 for no measured average; the drawing code compares
    ''' against -1.
    ''' </summary>
    Private m_ProfileB As New ProfileBuilder
    Private m_ValueList As New List(Of ProfilePoint)
    Private m_TankList As New Dictionary(Of Integer, Tank)
    Private m_DecoPlan As New Calculations.Deco.DecoPlan
    Private m_ShowLine34 As Boolean
    Private m_ShowAllGasLabels As Boolean
    Private m_ShowMeasuring As Boolean
    Private m_AvgValue As Double
    Private m_AvgMeasValue As Double
    Private m_UnitLabel As String
    Private m_DefaultCursor As Cursor
    Private m_IsFrozen As Boolean
    Private m_SelectionStart As Double
    Private m_SelectionEnd As Double

    ''' <summary>
    ''' Assigning the current type does nothing. Any other value rebuilds ValueList and the scale
    ''' through SetupProfile, which also hides the cursor line.
    ''' </summary>
    Property ProfileType As eProfileType
        Get
            Return m_ProfileType
        End Get
        Set(value As eProfileType)
            If m_ProfileType = value Then Exit Property
            m_ProfileType = value
            SetupProfile()
        End Set
    End Property

    ''' <summary>
    ''' Unlike ProfileType, this setter rebuilds on every assignment, even with the same builder, so
    ''' it reloads the chart after the builder's data has changed.
    ''' </summary>
    Property ProfileB As ProfileBuilder
        Get
            Return m_ProfileB
        End Get
        Set(value As ProfileBuilder)
            m_ProfileB = value
            SetupProfile()
        End Set
    End Property

    ''' <summary>
    ''' Setting the list does not call SetupProfile, so MaxValue, MinValue and the tick settings
    ''' stay as the previous setup left them. Call OverwriteMaxMin as well when the new values need
    ''' a different range.
    ''' </summary>
    Property ValueList As List(Of ProfilePoint)
        Get
            Return m_ValueList
        End Get
        Set(value As List(Of ProfilePoint))
            m_ValueList = value
        End Set
    End Property

    Property TankList As Dictionary(Of Integer, Tank)
        Get
            Return m_TankList
        End Get
        Set(value As Dictionary(Of Integer, Tank))
            m_TankList = value
        End Set
    End Property

    ''' <summary>
    ''' m_DecoPlan is stored before ProfileB is assigned because that assignment runs SetupProfile,
    ''' and its compartment branches read m_DecoPlan. Swapping the two lines would scale the chart
    ''' against the old plan.
    ''' </summary>
    Public Property DecoPlan As Calculations.Deco.DecoPlan
        Get
            Return m_DecoPlan
        End Get
        Set(value As Calculations.Deco.DecoPlan)
            m_DecoPlan = value
            Me.ProfileB = m_DecoPlan.ProfileB
        End Set
    End Property

    Public Property IsRebreather As Boolean

    Public Property InnerMargin As Thickness

    Public Property BorderThickness As Double
    Public Property BorderColor As Color

    Public Property ProfileThickness As Double
    Public Property ProfileColor As Color
    Public Property ProfileColor2 As Color
    Public Property ProfileColor3 As Color
    Public Property ProfileColor4 As Color
    Public Property WarningColor As Color

    Public Property GridThickness As Double
    Public Property GridColor As Color
    Public Property ShowGridX As Boolean
    Public Property ShowGridY As Boolean
    Public Property ShowScaleX As Boolean
    Public Property ShowScaleY As Boolean
    Public Property Background As Brush
    Public Property InnerBackground As Brush
    Public Property FontSize As Double
    Public Property FontColor As Color

    Public Property MarkerType As eMarkerType
    Public Property MarkerSize As Integer
    Public Property MarkerColor As Color
    Public Property GasSwitchColor As Color

    Public Property TickCount As Integer
    Public Property IsFixedTickCount As Boolean
    Public Property TickRound As Integer
    Public Property ValuePrefix As String
    Public Property ValueSuffix As String
    Public Property ShowAverage As Boolean
    Public Property ShowDecoCeiling As Boolean

    Public Property NoProfileText As String
    Public Property BusyText As String
    Public Property NoProfileFontSize As Double
    Public Property NoProfileColor As Color

    Public Property ProfileTitleText As String
    Public Property ProfileTitleFont As Double
    Public Property ProfileTitleColor As Color
    Public Property ShowCrosshair As Boolean
    Public Property ShowBorder As Boolean
    Public Property ShowCursorLine As Boolean
    Public Property AutoMoveCursorLine As Boolean
    Public Property CursorLinePosition As Double
    Public Property CursorIndex As Integer

    Public Property ShowSelection As Boolean
    Public Property AutoClearSelection As Boolean
    Public Property ProfileAsCurve As Boolean
    Public Property IsDecoCalcolating As Boolean
    Public Property IsKeyboardEnabled As Boolean
    Public Property DrawMode As Boolean
    Public Property ShowGasColors As Boolean
    Public Property ShowPhotos As Boolean
    Public Property FillProfile As Boolean

    ''' <summary>
    ''' Only the ppO2 setup reads this flag, where it chooses four series instead of two. The setter
    ''' rebuilds so the change shows at once.
    ''' </summary>
    Public Property ShowLine34 As Boolean
        Get
            Return m_ShowLine34
        End Get
        Set(value As Boolean)
            m_ShowLine34 = value
            SetupProfile()
        End Set
    End Property

    ''' <summary>
    ''' Turning labels off drops the hovered marker, so no marker chosen during an all-labels render
    ''' stays selected.
    ''' </summary>
    Public Property ShowAllGasLabels As Boolean
        Get
            Return m_ShowAllGasLabels
        End Get
        Set(value As Boolean)
            m_ShowAllGasLabels = value
            If Not m_ShowAllGasLabels Then CurMarker = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Switching measuring off resets the measured average to -1, which lets DrawAverage show the
    ''' overall average line again.
    ''' </summary>
    Public Property ShowMeasuring As Boolean
        Get
            Return m_ShowMeasuring
        End Get
        Set(value As Boolean)
            m_ShowMeasuring = value
            If Not value Then m_AvgMeasValue = -1
        End Set
    End Property

    ''' <summary>
    ''' The cursor is applied immediately. DrawCrosshair restores it whenever the pointer leaves the
    ''' hand or hidden state.
    ''' </summary>
    Public Property DefaultCursor As Cursor
        Get
            Return m_DefaultCursor
        End Get
        Set(value As Cursor)
            m_DefaultCursor = value
            Me.Cursor = value
        End Set
    End Property

    Public Property SelectionStart As Double
        Get
            Return m_SelectionStart
        End Get
        Set(value As Double)
            m_SelectionStart = value
        End Set
    End Property

    Public Property SelectionEnd As Double
        Get
            Return m_SelectionEnd
        End Get
        Set(value As Double)
            m_SelectionEnd = value
        End Set
    End Property

    ''' <summary>
    ''' Average of the current series as supplied by the builder, or -1 for types without one.
    ''' DrawAverage skips the line at -1.
    ''' </summary>
    Public ReadOnly Property AvgValue As Double
        Get
            Return m_AvgValue
        End Get
    End Property

    Public ReadOnly Property AvgMeasValue As Double
        Get
            Return m_AvgMeasValue
        End Get
    End Property

    Public ReadOnly Property UnitLabel As String
        Get
            Return m_UnitLabel
        End Get
    End Property

    ''' <summary>
    ''' Set by Freeze. DrawProfile draws data only while this is True.
    ''' </summary>
    Public ReadOnly Property IsFrozen As Boolean
        Get
            Return m_IsFrozen
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Sets the visual defaults and then builds pens and brushes from them. A color or thickness
    ''' changed later has no effect until InitBrushes runs again through Freeze, which is also the
    ''' call that lets data be drawn.
    ''' </summary>
    Public Sub New()
        InnerMargin = New Thickness(25, 10, 15, 20)
        Background = New SolidColorBrush(Colors.Transparent)
        InnerBackground = New LinearGradientBrush(Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 237, 237, 237), 90)
        BorderThickness = 1
        BorderColor = Colors.Black
        ProfileThickness = 2
        ProfileColor = Colors.RoyalBlue
        ProfileColor2 = Colors.Goldenrod
        ProfileColor3 = Colors.Green
        ProfileColor4 = Colors.MediumTurquoise
        WarningColor = Colors.OrangeRed
        MarkerColor = ProfileColor
        GasSwitchColor = Color.FromArgb(160, 169, 169, 169)
        GridThickness = 1
        GridColor = Color.FromArgb(255, 204, 204, 204)
        ShowGridY = False
        ShowGridX = False
        ShowScaleX = True
        ShowScaleY = True
        FontColor = Colors.Black
        MarkerSize = 10
        TickCount = 4
        IsFixedTickCount = False
        TickRound = 1
        ValuePrefix = ""
        ValueSuffix = ""
        ShowAverage = False
        ShowDecoCeiling = False
        m_ShowLine34 = False
        NoProfileText = "No Profile"
        BusyText = "Calculating"
        NoProfileColor = Colors.Silver
        ProfileTitleText = ""
        FontSize = 11
        ProfileTitleFont = 11
        NoProfileFontSize = 25
        ' Falls back to the system message font if the named typeface cannot be constructed.
        Try
            DefaultFont = New Typeface("Segoe UI")
        Catch ex As Exception
            DefaultFont = New Typeface(SystemFonts.MessageFontFamily, FontStyles.Normal, FontWeights.Normal, FontStretches.Normal)
        End Try
        ProfileTitleColor = Colors.Gray
        ShowCrosshair = False
        ShowBorder = True
        ShowCursorLine = False
        AutoMoveCursorLine = False
        ProfileAsCurve = False
        m_ShowAllGasLabels = False
        m_ShowMeasuring = False
        m_AvgMeasValue = -1
        m_UnitLabel = ""
        IsDecoCalcolating = False
        DrawMode = False
        ShowGasColors = False
        ShowPhotos = True
        FillProfile = False
        m_IsFrozen = False
        m_SelectionStart = -1
        m_SelectionEnd = -1
        CursorOverMarker = False
        ShowSelection = False
        AutoClearSelection = True
        IsKeyboardEnabled = False
        PhotoIcon = SystemTools.GetImageFromResource("Controls/Images/Camera16x16.png")
        InitBrushes()
        ' Focusable is needed for the Focus call in MouseDown and for the IsFocused checks that
        ' gate arrow-key navigation.
        Me.Focusable = True
    End Sub

#Region "Brushes"
    ''' <summary>
    ''' Creates new pen and brush objects from the current property values, replacing the previous
    ''' ones. Freeze calls this first so the frozen objects reflect the latest settings.
    ''' </summary>
    Private Sub InitBrushes()
        BorderPen = New Pen(New SolidColorBrush(BorderColor), BorderThickness)
        GridPen = New Pen(New SolidColorBrush(GridColor), GridThickness)
        ProfilePen = New Pen(New SolidColorBrush(ProfileColor), ProfileThickness)
        ProfilePenO2 = New Pen(New SolidColorBrush(Color.FromArgb(255, 61, 155, 225)), ProfileThickness)
        ProfilePenAir = New Pen(New SolidColorBrush(Colors.Black), ProfileThickness)
        ProfilePenNitrox = New Pen(New SolidColorBrush(Color.FromArgb(255, 0, 153, 0)), ProfileThickness)
        ProfilePenTrimix = New Pen(New SolidColorBrush(Colors.DarkGray), ProfileThickness)
        ProfileWarnPen = New Pen(New SolidColorBrush(WarningColor), ProfileThickness)
        ProfileWarn2Pen = New Pen(New SolidColorBrush(ProfileColor2), ProfileThickness)
        Profile2Pen = New Pen(New SolidColorBrush(ProfileColor2), 1)
        Profile3Pen = New Pen(New SolidColorBrush(ProfileColor3), ProfileThickness)
        Profile4Pen = New Pen(New SolidColorBrush(ProfileColor4), ProfileThickness)
        Black1pxPen = New Pen(Brushes.Black, 1)
        AveragePen = New Pen(New SolidColorBrush(ProfileColor), 1)
        ProfileTitlePen = New Pen(New SolidColorBrush(Color.FromArgb(255, 200, 200, 200)), 1)
        CursorPen = New Pen(New SolidColorBrush(Colors.Red), 1)
        MeasureHelpPen = New Pen(New SolidColorBrush(Colors.Black), 1)
        MeasureHelpPen.DashStyle = New DashStyle(New Double() {4, 4}, 0)
        MeasureAvgPen = New Pen(New SolidColorBrush(ProfileColor), 1)
        MeasureAvgPen.DashStyle = New DashStyle(New Double() {10, 5, 3, 5}, 0)
        WarningDotPen = New Pen(New SolidColorBrush(ProfileColor), 1)
        WarningDotPen.DashStyle = New DashStyle(New Double() {2, 3}, 0)

        Dim DecoPen As Pen
        For i = 1 To 16
            ' Each shade starts from RoyalBlue (65,105,225). Red rises by 3 per line, while green
            ' and blue start 30 higher and fall by 7 per line. For i = 1 that gives (68,128,248)
            ' and for i = 16 it gives (113,23,143), so every component stays within a byte and
            ' CByte does not overflow over this range.
            DecoPen = New Pen(New SolidColorBrush(Color.FromArgb(255, CByte(Colors.RoyalBlue.R + (i * 3)), CByte(Colors.RoyalBlue.G + 30 - (i * 7)), CByte(Colors.RoyalBlue.B + 30 - (i * 7)))), 1)
            DecoPen.Freeze()
            DecoPens.Add(DecoPen)
        Next
        DrawPen = New Pen(Brushes.LightSteelBlue, 2)

        MarkerBrush = New SolidColorBrush(MarkerColor)
        GasSwitchBrush = New SolidColorBrush(GasSwitchColor)
        ProfileTitleBrush = New SolidColorBrush(Color.FromArgb(200, 230, 230, 230))
        SelectionBrush = New SolidColorBrush(Color.FromArgb(80, 51, 153, 255))
        MeasureBrush = New SolidColorBrush(Color.FromArgb(240, 255, 228, 0))
        BlackBrush = New SolidColorBrush(Colors.Black)
        ProfileBrush = New SolidColorBrush(ProfileColor)
        GreenBrush = New SolidColorBrush(Colors.DarkGreen)
        RedBrush = New SolidColorBrush(Colors.Red)
        FontBrush = New SolidColorBrush(FontColor)
        NoProfileTextBrush = New SolidColorBrush(NoProfileColor)
        ProfileTitleTextBrush = New SolidColorBrush(ProfileTitleColor)
        SecondaryTextBrush = New SolidColorBrush(Colors.DarkGoldenrod)

        ' Two stops of the same blue, with alpha rising from 20 to 100. At angle 90 the gradient
        ' runs from top to bottom, so the depth fill is faintest near the top edge.
        Dim LinearGradientBrushStops = New GradientStopCollection()
        LinearGradientBrushStops.Add(New GradientStop(Color.FromArgb(20, 110, 178, 248), 0.0))
        LinearGradientBrushStops.Add(New GradientStop(Color.FromArgb(100, 110, 178, 248), 1))
        ProfileFillBrush = New LinearGradientBrush(LinearGradientBrushStops, 90)

    End Sub
#End Region

#Region "Mouse Events"

    ''' <summary>
    ''' Keyboard input is taken from the host window's PreviewKeyDown rather than from the element
    ''' itself. Nothing is hooked in design mode or when the element has no window.
    ''' </summary>
    Private Sub Profile_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        If DesignerProperties.GetIsInDesignMode(Me) Then Return
        Dim _Window As Window = Window.GetWindow(Me)
        If _Window Is Nothing Then Exit Sub
        If KeyWindow IsNot Nothing Then RemoveHandler KeyWindow.PreviewKeyDown, AddressOf Profile_PreviewKeyDown
        KeyWindow = _Window
        AddHandler _Window.PreviewKeyDown, AddressOf Profile_PreviewKeyDown

    End Sub

    Private Sub Profile_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
        If KeyWindow IsNot Nothing Then RemoveHandler KeyWindow.PreviewKeyDown, AddressOf Profile_PreviewKeyDown
        KeyWindow = Nothing
    End Sub

    ''' <summary>
    ''' Left and Right move the cursor by one sample, and Home and End jump to the ends; a key is
    ''' marked handled only while this element has focus. The index comes from GetProfileIndex,
    ''' which divides by ValueList.Count, and is turned back into pixels by GetDrawValueX, which
    ''' divides by ProfilePoints(1), so one step equals one sample when those counts match. Example:
    ''' with 600 samples over a width of 300 starting at 25.5, a cursor at 125.5 is index 200. Right
    ''' gives 201, which maps to 25.5 + 300*201/600 = 126.0.
    ''' </summary>
    Private Sub Profile_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim Move = False
        Dim MoveIndex As Integer

        If IsKeyboardEnabled Then
            If Me.IsFocused AndAlso e.Key = Key.Left Then
                MoveIndex = GetProfileIndex(CursorLinePosition) - 1
                If MoveIndex >= 0 Then Move = True
                e.Handled = True
            End If

            If Me.IsFocused AndAlso e.Key = Key.Right Then
                MoveIndex = GetProfileIndex(CursorLinePosition) + 1
                If MoveIndex <= m_ValueList.Count Then Move = True
                e.Handled = True
            End If

            If Me.IsFocused AndAlso e.Key = Key.Home Then
                MoveIndex = 0
                Move = True
                e.Handled = True
            End If

            If Me.IsFocused AndAlso e.Key = Key.End Then
                MoveIndex = m_ValueList.Count
                Move = True
                e.Handled = True
            End If

            ' Only a key that produced a target repaints and notifies. Left at index 0 sets
            ' nothing and leaves the cursor where it is.
            If Move Then
                CursorLinePosition = GetDrawValueX(MoveIndex)
                Refresh()
                RaiseEvent CursorMove(Me, CursorLinePosition, MoveIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Capturing the mouse keeps MouseMove and MouseUp arriving while the user drags outside the
    ''' control. With Shift held the existing selection start is kept and only the end moves;
    ''' otherwise a new zero-width selection starts at the click.
    ''' </summary>
    Private Sub Profile_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles MyBase.MouseDown
        CaptureMouse()
        Me.Focus()

        If HasProfile() Then
            Cur = e.GetPosition(CType(sender, UIElement))

            If Keyboard.Modifiers = ModifierKeys.Shift Then
                SelectionEnd = Cur.X
            Else
                SelectionStart = Cur.X
                SelectionEnd = Cur.X
            End If

            CursorLinePosition = Cur.X

            'Draw mode
            If DrawMode Then
                DrawPointList.Clear()
                DrawPointList.Add(New Point(Cur.X, Cur.Y))
            End If

            Refresh()
        End If
    End Sub

    ''' <summary>
    ''' While the mouse is captured (dragging), the cursor line, draw stroke and selection follow
    ''' the pointer; otherwise only hover effects apply. Each branch collects its reasons to repaint
    ''' and then calls Refresh once.
    ''' </summary>
    Private Sub Profile_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove
        Dim ReRender As Boolean = False

        Cur = e.GetPosition(CType(sender, UIElement))

        If IsMouseCaptured Then
            If ShowCursorLine Then
                ' During a drag the cursor line follows the pointer only while a selection is
                ' active or automatic movement is on, and only with the left button down.
                If SelectionStart > -1 OrElse AutoMoveCursorLine Then
                    If e.LeftButton = MouseButtonState.Pressed Then
                        CursorLinePosition = Cur.X
                        ReRender = True
                    End If
                End If
            End If

            'Draw mode
            If DrawMode Then
                DrawPointList.Add(New Point(Cur.X, Cur.Y))
                ReRender = True
            End If

            ' The selection end tracks the pointer while dragging, and SelectionStart stays where
            ' MouseDown put it.
            If SelectionStart > -1 AndAlso e.LeftButton = MouseButtonState.Pressed Then
                SelectionEnd = Cur.X
                ReRender = True
            End If

            If ShowCrosshair Then
                ReRender = True
            End If

            ' IsCursorOverMarker also stores the hit in CurMarker and may switch to the hand
            ' cursor. The flag flips only when the hit state changes, so a repaint happens on
            ' entering or leaving a marker.
            If IsCursorOverMarker(Cur) <> CursorOverMarker Then
                CursorOverMarker = Not CursorOverMarker
                ReRender = True
            End If

            If ReRender Then
                Refresh()
            End If
        Else
            ' With no button held, the cursor line follows the pointer only when both
            ' ShowCursorLine and AutoMoveCursorLine are set.
            If ShowCursorLine AndAlso AutoMoveCursorLine Then
                CursorLinePosition = Cur.X
                ReRender = True
            End If

            If IsCursorOverMarker(Cur) <> CursorOverMarker Then
                CursorOverMarker = Not CursorOverMarker
                ReRender = True
            End If

            If ShowCrosshair Then
                ReRender = True
            End If

            If ReRender Then
                Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Steps run in this order: capture is released, the selection is cleared if configured, the
    ''' stroke is applied (raising DrawCompleted), then Click is raised and finally BookmarkClick.
    ''' Refresh only schedules a render, so BookmarkClick handlers see the marker found by the hit
    ''' test made just before it is raised.
    ''' </summary>
    Private Sub Profile_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles MyBase.MouseUp
        If IsMouseCaptured Then
            ReleaseMouseCapture()

            If AutoClearSelection Then
                SelectionStart = -1
                SelectionEnd = -1
            End If

            If DrawMode Then
                ApplyDrawMode()
            End If

            Refresh()

            If IsMouseOver Then
                RaiseEvent Click(Me, New RoutedEventArgs(e.RoutedEvent))
            End If

            If IsMouseOver AndAlso IsCursorOverMarker() AndAlso e.ChangedButton = MouseButton.Left Then
                RaiseEvent BookmarkClick(Me, New RoutedEventArgs(e.RoutedEvent))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moving Cur to (-1,-1) puts it outside InnerRec, so the next render drops the crosshair lines
    ''' and restores the default cursor.
    ''' </summary>
    Private Sub Profile_MouseLeave(sender As Object, e As MouseEventArgs) Handles MyBase.MouseLeave
        If ShowCrosshair Then
            Cur = New Point(-1, -1)
            Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Only the outer rectangle is stored here. InnerRec is recomputed on the render that this
    ''' invalidation triggers.
    ''' </summary>
    Private Sub Profile_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MyBase.SizeChanged
        OuterRec = New Rect(e.NewSize)
        Me.InvalidateVisual()
    End Sub

#End Region

#Region "Draw"

    Protected Overrides Sub OnRender(ByVal gr As DrawingContext)
        MyBase.OnRender(gr)
        DrawProfile(gr)
    End Sub

    ''' <summary>
    ''' The only place m_IsFrozen becomes True. Pens and brushes are rebuilt and frozen so rendering
    ''' can reuse them. Background and InnerBackground are supplied by the caller, and
    ''' Freezable.Freeze throws on a brush that cannot be frozen. DecoPens are already frozen when
    ''' they are created.
    ''' </summary>
    Public Sub Freeze()
        'Recreate and freeze pens and brushes
        InitBrushes()
        BorderPen.Freeze()
        GridPen.Freeze()
        ProfilePen.Freeze()
        ProfilePenO2.Freeze()
        ProfilePenAir.Freeze()
        ProfilePenNitrox.Freeze()
        ProfilePenTrimix.Freeze()
        ProfileWarnPen.Freeze()
        ProfileWarn2Pen.Freeze()
        Profile2Pen.Freeze()
        Profile3Pen.Freeze()
        Profile4Pen.Freeze()
        Black1pxPen.Freeze()
        AveragePen.Freeze()
        ProfileTitlePen.Freeze()
        CursorPen.Freeze()
        MeasureHelpPen.Freeze()
        MeasureAvgPen.Freeze()
        WarningDotPen.Freeze()
        DrawPen.Freeze()

        Background.Freeze()
        InnerBackground.Freeze()

        MarkerBrush.Freeze()
        GasSwitchBrush.Freeze()
        ProfileTitleBrush.Freeze()
        SelectionBrush.Freeze()
        MeasureBrush.Freeze()
        BlackBrush.Freeze()
        ProfileBrush.Freeze()
        ProfileFillBrush.Freeze()
        GreenBrush.Freeze()
        RedBrush.Freeze()
        FontBrush.Freeze()
        NoProfileTextBrush.Freeze()
        ProfileTitleTextBrush.Freeze()
        SecondaryTextBrush.Freeze()
        m_IsFrozen = True
    End Sub

    ''' <summary>
    ''' Clears ValueList and refills it for the current ProfileType from ProfileB or DecoPlan. It
    ''' then sets the range, tick mode, unit label and series count that drawing relies on. The
    ''' interval is first clamped to 1..180, so 0 becomes 1 and 200 becomes 180, and the cursor line
    ''' is hidden by setting it to -1.
    ''' </summary>
    Public Sub SetupProfile()
        'Set intervals
        m_ValueList.Clear()
        If m_ProfileB.Interval <= 0 Then m_ProfileB.Interval = 1
        If m_ProfileB.Interval >= 180 Then m_ProfileB.Interval = 180
        CursorLinePosition = -1

        Dim i As Integer
        Dim NewPoint As ProfilePoint
        Dim DecoTime As Integer
        ProfileCount = 1

        ' Most branches follow one pattern: the range comes from the builder's extrema, there is
        ' no inversion except for depth, the tick count is fixed except for depth, and one
        ' ProfilePoint is added per sample. The sample count is read from a different
        ' ProfilePoints entry per type, so list lengths can differ between types.
        Select Case ProfileType
            ' Warning and Gas reuse the depth list, so the list length matches ProfilePoints(1),
            ' which their special drawing also loops over. Stop depth goes into ProfileValue2 on
            ' the same 0..MaxDepth scale, so the ceiling line can be compared directly with depth.
            ' DrawInnerProfile drops that line unless ShowDecoCeiling is set.
            Case eProfileType.Depth, eProfileType.Warning, eProfileType.Gas
                MaxValue = m_ProfileB.MaxDepth
                MinValue = 0
                MaxValue2 = MaxValue
                MinValue2 = 0
                DiffValue2 = MaxValue2 - MinValue2
                m_AvgValue = m_ProfileB.AvgDepth
                InvertProfile = True
                IsFixedTickCount = False
                SecondaryScale = False

                ProfileCount = 2
                m_UnitLabel = Units.GetDepthString(UnitFeet)
                For i = 0 To m_ProfileB.ProfilePoints(1) - 1
                    NewPoint = New ProfilePoint(m_ProfileB.GetDepth(i), m_ProfileB.IsWarning(i), m_ProfileB.GetTankID(i))
                    NewPoint.ProfileValue2 = m_ProfileB.GetStopDepth(i)
                    m_ValueList.Add(NewPoint)
                Next

            Case eProfileType.Temperature
                MaxValue = m_ProfileB.MaxTemp
                MinValue = m_ProfileB.MinTemp
                m_AvgValue = m_ProfileB.AvgTemp
                ' With Fahrenheit units and both extremes at exactly 32, the range and average are
                ' zeroed. HasProfile then reports no profile for this series.
                If UnitFahrenh AndAlso MaxValue = 32 AndAlso MinValue = 32 Then
                    MaxValue = 0
                    MinValue = 0
                    m_AvgValue = 0
                End If
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = Units.GetTemperatureString(UnitFahrenh)
                For i = 0 To m_ProfileB.ProfilePoints(2) - 1
                    NewPoint = New ProfilePoint(m_ProfileB.GetTemperature(i))
                    m_ValueList.Add(NewPoint)
                Next

            Case eProfileType.Pressure1
                MaxValue = m_ProfileB.MaxPress1
                MinValue = m_ProfileB.MinPress1
                m_AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = Units.GetPressureString(UnitPsi)
                For i = 0 To m_ProfileB.ProfilePoints(2) - 1
                    NewPoint = New ProfilePoint(m_ProfileB.GetPress1(i))
                    m_ValueList.Add(NewPoint)
                Next

            Case eProfileType.Pressure2
                MaxValue = m_ProfileB.MaxPress2
                MinValue = m_ProfileB.MinPress2
                m_AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = Units.GetPressureString(UnitPsi)
                For i = 0 To m_ProfileB.ProfilePoints(3) - 1
                    NewPoint = New ProfilePoint(m_ProfileB.GetPress2(i))
                    m_ValueList.Add(NewPoint)
                Next

            Case eProfileType.Pressure3
                MaxValue = m_ProfileB.MaxPress3
                MinValue = m_ProfileB.MinPress3
                m_AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = Units.GetPressureString(UnitPsi)
                For i = 0 To m_ProfileB.ProfilePoints(3) - 1
                    NewPoint = New ProfilePoint(m_ProfileB.GetPress3(i))
                    m_ValueList.Add(NewPoint)
                Next

            ' The range spans all three pressures, but a zero maximum or minimum from the second
            ' or third source is ignored. Example: MaxPress1 200, MinPress1 50, MaxPress2 230 and
            ' MinPress2 0 give a range of 50 to 230. The values go to slots 1, 3 and 4, so
            ' ProfileCount 4 draws them with ProfilePen, Profile3Pen and Profile4Pen.
            Case eProfileType.PressureComb
                MaxValue = m_ProfileB.MaxPress1
                MinValue = m_ProfileB.MinPress1
                If m_ProfileB.MaxPress2 > 0 Then MaxValue = Math.Max(MaxValue, m_ProfileB.MaxPress2)
                If m_ProfileB.MinPress2 > 0 Then MinValue = Math.Min(MinValue, m_ProfileB.MinPress2)
                If m_ProfileB.MaxPress3 > 0 Then MaxValue = Math.Max(MaxValue, m_ProfileB.MaxPress3)
                If m_ProfileB.MinPress3 > 0 Then MinValue = Math.Min(MinValue, m_ProfileB.MinPress3)
                m_AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 4
                m_UnitLabel = Units.GetPressureString(UnitPsi)
                For i = 0 To m_ProfileB.ProfilePoints(2) - 1
                    NewPoint = New ProfilePoint
                    NewPoint.ProfileValue1 = m_ProfileB.GetPress1(i)
                    NewPoint.ProfileValue3 = m_ProfileB.GetPress2(i)
                    NewPoint.ProfileValue4 = m_ProfileB.GetPress3(i)
                    m_ValueList.Add(NewPoint)
                Next

            Case eProfileType.PressureCalc
                MaxValue = m_ProfileB.MaxPressCalc
                MinValue = m_ProfileB.MinPressCalc
                m_AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = Units.GetPressureString(UnitPsi)
                ' Here the count comes from the builder's own list rather than from ProfilePoints.
                For i = 0 To m_ProfileB.PresCalcProfile.Count - 1
                    NewPoint = New ProfilePoint(CSng(m_ProfileB.GetPressCalc(i)))
                    m_ValueList.Add(NewPoint)
                Next

            Case eProfileType.SAC
                MaxValue = m_ProfileB.MaxSAC
                MinValue = m_ProfileB.MinSAC
                m_AvgValue = m_ProfileB.AvgSAC
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = Units.GetSACString(UnitCuft)
                For i = 0 To m_ProfileB.SACProfile.Count - 1
                    NewPoint = New ProfilePoint(CSng(m_ProfileB.GetSAC(i)))
                    m_ValueList.Add(NewPoint)
                Next

            Case eProfileType.RBT
                MaxValue = m_ProfileB.MaxRBT
                MinValue = m_ProfileB.MinRBT
                m_AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = "min"
                For i = 0 To m_ProfileB.ProfilePoints(2) - 1
                    NewPoint = New ProfilePoint(m_ProfileB.GetRBT(i))
                    m_ValueList.Add(NewPoint)
                Next

            Case eProfileType.HeartRate
                MaxValue = m_ProfileB.MaxHeartRate
                MinValue = m_ProfileB.MinHeartRate
                m_AvgValue = m_ProfileB.AvgHeartRate
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = "bpm"
                For i = 0 To m_ProfileB.ProfilePoints(3) - 1
                    NewPoint = New ProfilePoint(m_ProfileB.GetHeartrate(i))
                    m_ValueList.Add(NewPoint)
                Next

            ' CalcAscentRate produces both the range and the values. It also forces five ticks and
            ' a range symmetric around zero.
            Case eProfileType.AscentRate
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = Units.GetDepthString(UnitFeet) & "/min"
                CalcAscentRate()

            Case eProfileType.ppO2
                InvertProfile = False
                IsFixedTickCount = True
                ' Two series cover ppO2 and the setpoint. ShowLine34 adds the third and fourth
                ' slots, which CalcPPO2Rate fills for rebreather samples.
                If m_ShowLine34 Then ProfileCount = 4 Else ProfileCount = 2
                SecondaryScale = False
                ' IIf returns Object; the chosen string is converted when it is assigned.
                m_UnitLabel = IIf(UnitPsi, "atm", "bar")
                CalcPPO2Rate()

            ' This type uses two scales: deco time on the left and stop time (ProfileValue2) on
            ' the right. Samples at a stop depth above zero go to ProfileValue3 and all others to
            ' ProfileValue1, so the two phases are drawn with different pens. If only stop times
            ' exist, the primary range borrows the secondary one so HasProfile still sees data.
            Case eProfileType.DecoTime
                MaxValue = m_ProfileB.MaxDecoTime
                MinValue = m_ProfileB.MinDecoTime
                MaxValue2 = m_ProfileB.MaxStopTime
                MinValue2 = m_ProfileB.MinStopTime
                DiffValue2 = MaxValue2 - MinValue2
                m_AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                ProfileCount = 2
                m_UnitLabel = "min"
                If MaxValue2 = 0 AndAlso MinValue2 = 0 Then
                    SecondaryScale = False
                Else
                    SecondaryScale = True
                    If MaxValue = 0 AndAlso MinValue = 0 Then
                        MaxValue = MaxValue2
                        MinValue = MinValue2
                    End If
                End If
                For i = 0 To m_ProfileB.ProfilePoints(4) - 1
                    DecoTime = m_ProfileB.GetDecoTime(i)
                    NewPoint = New ProfilePoint
                    If m_ProfileB.GetStopDepth(i) > 0 Then
                        NewPoint.ProfileValue3 = DecoTime
                        ' Any sample at a stop pins the lower bound of the primary range to zero.
                        MinValue = 0
                    Else
                        NewPoint.ProfileValue1 = DecoTime
                    End If
                    NewPoint.ProfileValue2 = m_ProfileB.GetStopTime(i)
                    m_ValueList.Add(NewPoint)
                Next

            Case eProfileType.OTU
                MaxValue = m_ProfileB.MaxOTU
                MinValue = m_ProfileB.MinOTU
                m_AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = ""
                For i = 0 To m_ProfileB.ProfilePoints(5) - 1
                    NewPoint = New ProfilePoint(m_ProfileB.GetOTU(i))
                    m_ValueList.Add(NewPoint)
                Next

            Case eProfileType.CNS
                MaxValue = m_ProfileB.MaxCNS
                MinValue = m_ProfileB.MinCNS
                m_AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = "%"
                For i = 0 To m_ProfileB.ProfilePoints(5) - 1
                    NewPoint = New ProfilePoint(m_ProfileB.GetCNS(i))
                    m_ValueList.Add(NewPoint)
                Next

            Case eProfileType.DecoLinesN2
                ' The list keeps the unscaled values while the range is divided by 10.
                ' DrawDecoLines divides each plotted value by 10 as well, so the two agree. Five
                ' fixed ticks are forced for these compartment views.
                MaxValue = m_DecoPlan.pN2Max / 10
                MinValue = m_DecoPlan.pN2Min / 10
                m_AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                TickCount = 5
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = "bar"
                For i = 0 To m_DecoPlan.DecoSegments.Count - 1
                    NewPoint = New ProfilePoint(m_DecoPlan.DecoSegments(i).pN2)
                    m_ValueList.Add(NewPoint)
                Next

            Case eProfileType.DecoLinesHe
                MaxValue = m_DecoPlan.pHeMax / 10
                MinValue = m_DecoPlan.pHeMin / 10
                m_AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                TickCount = 5
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = "bar"
                For i = 0 To m_DecoPlan.DecoSegments.Count - 1
                    NewPoint = New ProfilePoint(m_DecoPlan.DecoSegments(i).pHe)
                    m_ValueList.Add(NewPoint)
                Next

            Case eProfileType.DecoBars
                ' The range is at least 0..100, so the 100 level, above which DrawDecoBars paints
                ' red, is always inside the plot.
                MaxValue = m_DecoPlan.MValueMax
                MinValue = 0
                If MaxValue < 100 Then MaxValue = 100
                m_AvgValue = -1
                InvertProfile = False
                IsFixedTickCount = True
                TickCount = 5
                SecondaryScale = False
                ProfileCount = 0
                m_UnitLabel = "%"
                For i = 0 To m_DecoPlan.DecoSegments.Count - 1
                    NewPoint = New ProfilePoint(m_DecoPlan.DecoSegments(i).MValue)
                    m_ValueList.Add(NewPoint)
                Next

        End Select

        ' A flat non-zero series would make DiffValue zero and divide by zero in GetDrawValueY, so
        ' the range is widened by one unit each way. Example: Max = Min = 12 becomes 13 and 11,
        ' giving DiffValue 2. A flat series at zero is left alone, and HasProfile then treats it
        ' as no profile.
        If MaxValue <> 0 AndAlso MinValue <> 0 AndAlso MaxValue = MinValue Then
            MaxValue += 1
            MinValue -= 1
        End If

        DiffValue = MaxValue - MinValue

        ' TickRound becomes the number of decimals in the Y labels. A range of 40 uses F0 labels
        ' such as 30, and a range of 2.4 uses F1 labels such as 1.2.
        If DiffValue > 5 Then
            TickRound = 0
        Else
            TickRound = 1
        End If

    End Sub

    ''' <summary>
    ''' Index 0 and indexes past the end of the list are ignored without error. Because the test is
    ''' strictly greater than zero, these overloads cannot put a marker on the first sample.
    ''' </summary>
    Public Sub SetMarker(ByVal PointNumber As Integer, ByVal ShowMarker As Boolean)
        If PointNumber > 0 And PointNumber < m_ValueList.Count Then
            m_ValueList(PointNumber).ShowMarker = ShowMarker
        End If
    End Sub

    Public Sub SetMarker(ByVal PointNumber As Integer, ByVal ShowMarker As Boolean, ByVal Marker As Bookmark)
        If PointNumber > 0 And PointNumber < m_ValueList.Count Then
            m_ValueList(PointNumber).ShowMarker = ShowMarker
            m_ValueList(PointNumber).Marker = Marker
        End If
    End Sub

    ''' <summary>
    ''' The sample index is computed by the bookmark itself for the current interval, and the same
    ''' range check applies.
    ''' </summary>
    Public Sub SetMarker(ByVal Marker As Bookmark)
        Dim PointNumber = Marker.GetProfileIndex(ProfileB.Interval)
        If PointNumber > 0 And PointNumber < m_ValueList.Count Then
            m_ValueList(PointNumber).ShowMarker = True
            m_ValueList(PointNumber).Marker = Marker
        End If
    End Sub

    ''' <summary>
    ''' Only the flags are reset. Marker references stay on the points, but DrawInnerProfile adds a
    ''' point to MarkerDict only when its ShowMarker is set.
    ''' </summary>
    Public Sub ClearMarkers()
        For Each Item In m_ValueList
            Item.ShowMarker = False
        Next
    End Sub

    ''' <summary>
    ''' Replaces the primary range without touching ValueList, TickRound or the secondary range.
    ''' ApplyDrawMode calls it with the current values just to recompute DiffValue.
    ''' </summary>
    Public Sub OverwriteMaxMin(ByVal Max As Double, ByVal Min As Double)
        MaxValue = Max
        MinValue = Min
        DiffValue = MaxValue - MinValue
    End Sub

    Public Sub OverwriteMaxMin(ByVal Max As Double, ByVal Min As Double, ByVal MaxTime As Double)
        MaxValue = Max
        MinValue = Min
        DiffValue = MaxValue - MinValue
        MaxTimeX = MaxTime
    End Sub

    ''' <summary>
    ''' InvalidateVisual only schedules OnRender, so state changed after this call but before the
    ''' render is still picked up.
    ''' </summary>
    Public Sub Refresh()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Passing True rebuilds and freezes the drawing resources first. This is how changed colors
    ''' are applied and how data drawing is enabled.
    ''' </summary>
    Public Sub Refresh(ByVal FreezeProperties As Boolean)
        If FreezeProperties Then Freeze()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' A start of 0 lies left of the plot, and DrawSelection clamps it to InnerRec.X. The end is
    ''' the plot's right edge, which stays below OuterRec.Width, so the selection passes
    ''' DrawSelection's width check.
    ''' </summary>
    Public Sub SelectAll()
        m_SelectionStart = 0
        m_SelectionEnd = InnerRec.X + InnerRec.Width
        Refresh()
    End Sub

    ''' <summary>
    ''' Writes the fields directly rather than going through the property setters, then repaints.
    ''' </summary>
    Public Sub ClearSelection()
        m_SelectionStart = -1
        m_SelectionEnd = -1
        Refresh()
    End Sub

    Public Function IsWithinProfile(ByVal Pnt As Point) As Boolean
        Return InnerRec.Contains(Pnt)
    End Function

    ''' <summary>
    ''' The comparisons are strict, so a point exactly on the left or right edge counts as outside.
    ''' </summary>
    Public Function IsWithinProfile(ByVal CurX As Double) As Boolean
        Return CurX > InnerRec.X And CurX < InnerRec.X + InnerRec.Width
    End Function

    Public Function IsCursorOverMarker() As Boolean
        Return IsCursorOverMarker(Cur)
    End Function

    ''' <summary>
    ''' Tests the point against a MarkerSize square centred on each marker, with the corner
    ''' truncated to whole pixels, and returns on the first hit in dictionary order. Example:
    ''' MarkerSize 10 and a marker at (100.3, 50.7) give a square from (95, 46) to (105, 56). A hit
    ''' stores the entry in CurMarker and, when the crosshair is off, shows the hand cursor for
    ''' bookmark and photo types. A miss clears CurMarker but leaves the cursor shape to
    ''' DrawCrosshair.
    ''' </summary>
    Public Function IsCursorOverMarker(ByVal Pnt As Point) As Boolean
        Dim InnerRecPoint As Point
        Dim SizeInfo As Size
        SizeInfo = New Size(MarkerSize, MarkerSize)
        For Each entry As KeyValuePair(Of Point, Bookmark) In MarkerDict
            InnerRecPoint = entry.Key
            Dim MarkerRec As Rect = New Rect(CInt(InnerRecPoint.X - SizeInfo.Width / 2), CInt(InnerRecPoint.Y - SizeInfo.Height / 2), SizeInfo.Width, SizeInfo.Height)
            If MarkerRec.Contains(Pnt) Then
                CurMarker = entry
                If CurMarker.Value IsNot Nothing AndAlso Not ShowCrosshair Then
                    If CurMarker.Value.BookmarkType = Bookmark.eBookmarkType.Bookmark OrElse CurMarker.Value.BookmarkType = Bookmark.eBookmarkType.Photo Then
                        Me.Cursor = Cursors.Hand
                    End If
                End If
                Return True
            End If
        Next
        CurMarker = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Converts a pixel X to elapsed minutes. The position is clamped to the plot, turned into a
    ''' fraction of its width, multiplied by the sample count and the interval in seconds, and
    ''' divided by 60. Example: width 300, 600 samples, interval 2 and an offset of 150 px give
    ''' 150*600*2/300/60 = 10 minutes. With no plot width it returns Nothing, which for a Double is
    ''' 0.
    ''' </summary>
    Public Function GetRealValueX(ByVal CurX As Double) As Double

        'Get Real X Value
        If InnerRec.Width <= 0 Then Return Nothing
        If CurX < InnerRec.X Then
            CurX = InnerRec.X
        ElseIf CurX > InnerRec.X + InnerRec.Width Then
            CurX = InnerRec.X + InnerRec.Width
        End If
        Return (CurX - InnerRec.X) * m_ValueList.Count * ProfileB.Interval / InnerRec.Width / 60

    End Function

    ''' <summary>
    ''' Inverse of GetDrawValueY for both orientations; the pixel is clamped to the plot first.
    ''' Example for inverted depth with MaxValue 30, DiffValue 30, Y 10.4 and height 200: a pixel Y
    ''' of 110.4 gives 30 - (210.4 - 110.4)*30/200 = 15.
    ''' </summary>
    Public Function GetRealValueY(ByVal CurY As Double) As Double
        If InnerRec.Height <= 0 Then Return Nothing
        If CurY < InnerRec.Y Then
            CurY = InnerRec.Y
        ElseIf CurY > InnerRec.Y + InnerRec.Height Then
            CurY = InnerRec.Y + InnerRec.Height
        End If
        If InvertProfile Then
            Return MaxValue - (InnerRec.Y + InnerRec.Height - CurY) * DiffValue / InnerRec.Height
        Else
            Return MaxValue - (CurY - InnerRec.Y) * DiffValue / InnerRec.Height
        End If
    End Function

    ''' <summary>
    ''' Maps pixel X to the nearest sample index, with the full width standing for ValueList.Count
    ''' samples. CInt rounds halves to even, and the result is clamped to 0..Count-1. Example: width
    ''' 300 and 600 samples turn an offset of 150.25 into 300.5, which rounds to 300; the right edge
    ''' gives 600, which is clamped to 599. An empty list yields 0.
    ''' </summary>
    Public Function GetProfileIndex(ByVal CurX As Double) As Integer
        'Get Index for 1m Data
        If InnerRec.Width <= 0 Then Return Nothing
        If CurX < InnerRec.X Then
            CurX = InnerRec.X
        ElseIf CurX > InnerRec.X + InnerRec.Width Then
            CurX = InnerRec.X + InnerRec.Width
        End If
        Dim Index As Integer = CInt((CurX - InnerRec.X) * m_ValueList.Count / InnerRec.Width)
        If Index >= m_ValueList.Count Then Index = m_ValueList.Count - 1
        If Index < 0 Then Index = 0
        Return Index
    End Function

    ''' <summary>
    ''' Returns Nothing only for an empty list, because GetProfileIndex already clamps the index
    ''' into range otherwise.
    ''' </summary>
    Public Function GetProfilePoint(ByVal CurX As Double) As ProfilePoint
        Dim Index As Integer
        Index = GetProfileIndex(CurX)
        If Index >= 0 And Index < m_ValueList.Count Then
            Return m_ValueList(Index)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads only the first series. When the list is empty no Return statement runs, and the VB
    ''' function then returns its default of 0.
    ''' </summary>
    Public Function GetProfileValue(ByVal CurX As Double) As Double
        Dim Index As Integer
        Index = GetProfileIndex(CurX)
        If Index >= 0 And Index < m_ValueList.Count Then
            Return m_ValueList(Index).ProfileValue1
        End If
    End Function

    ''' <summary>
    ''' Maps an index to pixels using Count-1 as the divisor, so index 0 sits on the left edge and
    ''' the last index on the right. This spacing matches DrawDecoLines; DrawInnerProfile instead
    ''' ends sample i at (i+1)/Count of the width.
    ''' </summary>
    Public Function GetDrawingPos(ByVal ProfileIndex As Integer) As Double
        If ProfileIndex < 0 Then ProfileIndex = 0
        If ProfileIndex >= m_ValueList.Count Then ProfileIndex = m_ValueList.Count - 1
        Return InnerRec.X + InnerRec.Width * ProfileIndex / (m_ValueList.Count - 1)
    End Function

    ''' <summary>
    ''' When no marker is current, CurMarker is a default KeyValuePair, so this returns (0,0) and
    ''' GetCurrentMarker returns Nothing.
    ''' </summary>
    Public Function GetMarkerPoint() As Point
        Return CurMarker.Key
    End Function

    Public Function GetCurrentMarker() As Bookmark
        Return CurMarker.Value
    End Function

    ''' <summary>
    ''' Uses the element's current size and its screen DPI.
    ''' </summary>
    Public Function GetBitmap() As BitmapSource
        Return GetBitmap(New Size(Me.ActualWidth, Me.ActualHeight), True)
    End Function

    ''' <summary>
    ''' Renders a fresh copy of the chart off-screen. OuterRec is swapped to the requested size so
    ''' DrawProfile lays out for it, a white fill is painted under the chart, and OuterRec is
    ''' restored before the bitmap is rendered. ScreenDPI chooses the element's own DPI instead of
    ''' 96 for the bitmap.
    ''' </summary>
    Public Function GetBitmap(ByVal BitmapSize As Size, ByVal ScreenDPI As Boolean) As BitmapSource
        Dim BitmapVisual As New DrawingVisual()
        Dim BitmapContext As DrawingContext = BitmapVisual.RenderOpen()
        Dim imageDPI As Size = Graphic.GetDPI(Me)

        Dim bmp As RenderTargetBitmap
        Dim SaveRect = OuterRec

        If ScreenDPI Then
            bmp = New RenderTargetBitmap(CInt(BitmapSize.Width), CInt(BitmapSize.Height), imageDPI.Width, imageDPI.Height, PixelFormats.[Default])
        Else
            bmp = New RenderTargetBitmap(CInt(BitmapSize.Width), CInt(BitmapSize.Height), 96.0, 96.0, PixelFormats.[Default])
        End If

        OuterRec = New Rect(BitmapSize)
        BitmapContext.DrawRectangle(Brushes.White, Nothing, OuterRec)
        DrawProfile(BitmapContext)
        OuterRec = SaveRect
        BitmapContext.Close()
        bmp.Render(BitmapVisual)

        Return bmp
    End Function

    Public Function GetMax() As Double
        Return MaxValue
    End Function

    Public Function GetMin() As Double
        Return MinValue
    End Function

    ''' <summary>
    ''' A series counts as present only if it has at least one sample and a range other than 0..0;
    ''' the flat-zero cases left by SetupProfile end up here.
    ''' </summary>
    Public Function HasProfile() As Boolean
        If m_ValueList.Count = 0 OrElse (MaxValue = 0 AndAlso MinValue = 0) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Lays out InnerRec and calls the drawing helpers, where later calls paint over earlier ones.
    ''' The inner rectangle uses whole-pixel offsets plus 0.5 and 0.4 so that one-pixel lines land
    ''' on pixel centres. Example: a 400 by 200 control with margins 25, 10, 15 and 20 gives X 25.5,
    ''' Y 10.4, width 360 and height 170.
    ''' </summary>
    Private Sub DrawProfile(ByVal gr As DrawingContext)
        ' Nothing is drawn, not even the background, when the margins leave no room for a plot.
        If OuterRec.Width <= InnerMargin.Left + InnerMargin.Right Then Return
        If OuterRec.Height <= InnerMargin.Top + InnerMargin.Bottom Then Return
        InnerRec = New Rect(CInt(OuterRec.X + InnerMargin.Left) + 0.5, CInt(OuterRec.Y + InnerMargin.Top) + 0.4, CInt(OuterRec.Width - InnerMargin.Left - InnerMargin.Right), CInt(OuterRec.Height - InnerMargin.Top - InnerMargin.Bottom))
        ' Markers are collected again only by DrawInnerProfile. The special types below do not
        ' call it, so hit testing finds no markers for them.
        MarkerDict.Clear()

        'Recalculate marker dictionary for Gas Labels
        If m_ShowAllGasLabels Then
            ' With all labels shown, a hovered non-photo marker is dropped because DrawAllMarkers
            ' labels it anyway. A hovered photo is kept so its thumbnail still appears.
            If CurMarker.Value IsNot Nothing AndAlso CurMarker.Value.BookmarkType <> Bookmark.eBookmarkType.Photo Then CurMarker = Nothing
        End If

        'Special draw for warning profile, gas colors, deco and RBT
        If m_ProfileType = eProfileType.Warning OrElse m_ProfileType = eProfileType.Gas OrElse m_ProfileType = eProfileType.DecoLinesN2 OrElse m_ProfileType = eProfileType.DecoLinesHe OrElse m_ProfileType = eProfileType.DecoBars Then
            ' The special views need depth samples and frozen resources. Without them they show
            ' only the background and border, and no no-profile text.
            If m_ProfileB.ProfilePoints(1) > 0 AndAlso IsFrozen Then
                'Set intervals
                If m_ProfileB.Interval <= 0 Then m_ProfileB.Interval = 1
                ' Interval is clamped again because it can be changed on the builder after
                ' SetupProfile has run, and DrawXScale divides by it.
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

                ' The bar view shows a single instant, so it gets no time cursor. The other
                ' special views draw the cursor line without value labels.
                If m_ProfileType <> eProfileType.DecoBars Then DrawCursorLine(gr, False, False)

                If IsDecoCalcolating Then DrawCalcProfile(gr)
                Exit Sub
            Else
                DrawBackground(gr)
                DrawBorder(gr)
                Exit Sub
            End If
        End If

        ' Paint order: frame and scales, series, average, title, markers and their labels,
        ' selection, measuring, cursor line, crosshair, freehand stroke, and finally the busy
        ' overlay, which covers everything beneath it.
        If HasProfile() AndAlso IsFrozen Then
            'Draw normal profile
            DrawBackground(gr)
            DrawYScale(gr)
            DrawXScale(gr)
            DrawBorder(gr)

            If ProfileAsCurve Then
                DrawInnerProfile(gr, ProfileCount)
            Else
                DrawInnerProfile(gr, ProfileCount)
            End If

            DrawAverage(gr)
            DrawProfileTitle(gr)
            DrawMarkers(gr)
            DrawMarkerText(gr)
            DrawAllMarkers(gr)
            DrawSelection(gr)
            DrawMeasuring(gr)
            ' Only the depth view adds the time label under the cursor; every type gets the value
            ' label.
            DrawCursorLine(gr, IIf(m_ProfileType = eProfileType.Depth, True, False), True)
            DrawCrosshair(gr)
            DrawDrawModeLine(gr)
            If IsDecoCalcolating Then DrawCalcProfile(gr)
        Else
            DrawBackground(gr)
            DrawBorder(gr)
            DrawNoProfile(gr)
            DrawProfileTitle(gr)
        End If
    End Sub

    ''' <summary>
    ''' The guideline set snaps the plot edges to device pixels. It is pushed without a matching
    ''' Pop, so it stays in effect for all later drawing into this context.
    ''' </summary>
    Private Sub DrawBackground(ByVal gr As DrawingContext)
        If BorderPen IsNot Nothing Then
            Dim guidelineX As Double = BorderPen.Thickness / 2
            Dim gl As GuidelineSet = New GuidelineSet()
            gl.GuidelinesX.Add(InnerRec.Left + guidelineX)
            gl.GuidelinesX.Add(InnerRec.Right + guidelineX)
            gl.GuidelinesY.Add(InnerRec.Top + guidelineX)
            gl.GuidelinesY.Add(InnerRec.Bottom + guidelineX)
            gr.PushGuidelineSet(gl)
        End If

        gr.DrawRectangle(Background, Nothing, OuterRec)
        gr.DrawRectangle(InnerBackground, Nothing, InnerRec)
    End Sub

    ''' <summary>
    ''' Chooses a step, orients it, then walks from lo to hi, placing a label and an optional grid
    ''' line at each value's pixel. In fixed tick mode the range is split into TickCount-1 parts,
    ''' truncated to four decimals: MaxValue 220, MinValue 40 and TickCount 4 give a step of -60 and
    ''' labels 220, 160, 100 and 40. Otherwise the step grows with the range; a depth range of 32
    ''' uses a step of 5, giving 0, 5 up to 30.
    ''' </summary>
    Private Sub DrawYScale(ByVal gr As DrawingContext)
        Dim i As Double
        Dim LabelText As String
        Dim StepValue As Double
        Dim ScaleValue2 As Double
        Dim ScalePoint As Double
        Dim TextPoint As New Point
        Dim TextRecB As FormattedText
        Dim FormatString As String = "F" & TickRound.ToString

        If IsFixedTickCount Then
            StepValue = (MinValue - MaxValue) / (TickCount - 1) * 10000
            StepValue = Math.Truncate(StepValue) / 10000
        Else
            Select Case True
                Case DiffValue < 10 : StepValue = 1
                Case DiffValue >= 10 And DiffValue < 25 : StepValue = 2
                Case DiffValue >= 25 And DiffValue < 55 : StepValue = 5
                Case DiffValue >= 55 And DiffValue < 100 : StepValue = 10
                Case DiffValue >= 100 And DiffValue < 200 : StepValue = 20
                Case DiffValue >= 200 And DiffValue < 300 : StepValue = 30
                Case DiffValue >= 300 And DiffValue < 400 : StepValue = 40
                Case DiffValue >= 400 : StepValue = 50
                Case Else : StepValue = 5
            End Select
        End If

        ' lo is the value at the top edge and hi the value at the bottom. The step's sign is then
        ' forced to run from lo toward hi, because the fixed-tick step is computed as negative and
        ' the automatic one as positive.
        Dim lo, hi As Double
        If InvertProfile Then
            lo = MinValue
            hi = MaxValue
        Else
            lo = MaxValue
            hi = MinValue
        End If

        If lo > hi Then
            If StepValue > 0 Then
                StepValue = -StepValue
            End If
        ElseIf lo < hi Then
            If StepValue < 0 Then
                StepValue = -StepValue
            End If
        End If

        ScalePoint = InnerRec.Y
        ' hi is floored, so a bottom value such as 32.7 ends the loop at 32 or earlier. When lo
        ' equals hi the range is a single value and no labels are drawn.
        hi = Math.Floor(hi)
        If lo <> hi Then
            For i = lo To hi Step StepValue
                ScalePoint = Math.Round(GetDrawValueY(i), 2)
                ' Values whose pixel falls outside the plot are skipped. Because of CInt, a label
                ' may sit up to half a pixel below the bottom edge.
                If ScalePoint >= InnerRec.Y And CInt(ScalePoint) <= InnerRec.Y + InnerRec.Height Then
                    If ShowScaleY Then
                        LabelText = i.ToString(FormatString) & ValueSuffix
                        TextRecB = GetText(LabelText, FontSize, FontBrush)
                        TextPoint.X = InnerRec.X - TextRecB.Width - 2
                        TextPoint.Y = ScalePoint - TextRecB.Height / 2
                        gr.DrawText(TextRecB, TextPoint)
                        If SecondaryScale Then
                            ' The right-hand label shows the secondary-scale value at the same
                            ' pixel, using the non-inverted mapping. Example: MaxValue2 20,
                            ' DiffValue2 20, height 170 and a tick 85 px below the top give 10.
                            ScaleValue2 = MaxValue2 - (ScalePoint - InnerRec.Y) * DiffValue2 / InnerRec.Height
                            LabelText = ScaleValue2.ToString(FormatString) & ValueSuffix
                            TextRecB = GetText(LabelText, FontSize, SecondaryTextBrush)
                            TextPoint.X = InnerRec.X + InnerRec.Width + 2
                            gr.DrawText(TextRecB, TextPoint)
                        End If
                    End If
                    If ShowGridY Then gr.DrawLine(GridPen, New Point(InnerRec.X, CInt(ScalePoint) + 0.4), New Point(InnerRec.X + InnerRec.Width, CInt(ScalePoint) + 0.4))
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Picks a tick spacing in minutes from ProfileB.DiveTime and converts it to samples using the
    ''' interval in seconds. Ticks are labelled in seconds when the spacing is below one minute and
    ''' in whole minutes otherwise. Example: a time of 45 gives 5 minutes, which at interval 2 is
    ''' 150 samples, labelled 5', 10' and so on. A time of 2 gives 1/6 minute, which is five samples
    ''' at interval 2, labelled 10", 20" and so on.
    ''' </summary>
    Private Sub DrawXScale(ByVal gr As DrawingContext)
        Dim ProfileTime As Double
        Dim StepValue As Double
        Dim LabelText As String
        Dim TextRecB As FormattedText
        Dim DrawTime As Double
        Dim DrawPos As Double
        Dim StepCount As Double
        Dim TextPoint As New Point

        ProfileTime = m_ProfileB.DiveTime
        Select Case True
            Case ProfileTime < 0.5 : StepValue = 1.0 / 60
            Case ProfileTime >= 0.5 And ProfileTime < 0.75 : StepValue = 1.0 / 30
            Case ProfileTime >= 0.75 And ProfileTime < 1.5 : StepValue = 1.0 / 12
            Case ProfileTime >= 1.5 And ProfileTime < 3 : StepValue = 1.0 / 6
            Case ProfileTime >= 3 And ProfileTime < 5 : StepValue = 1.0 / 3
            Case ProfileTime >= 5 And ProfileTime < 15 : StepValue = 1
            Case ProfileTime >= 15 And ProfileTime < 30 : StepValue = 2
            Case ProfileTime >= 30 And ProfileTime < 70 : StepValue = 5
            Case ProfileTime >= 70 And ProfileTime < 120 : StepValue = 10
            Case ProfileTime >= 120 And ProfileTime < 480 : StepValue = 20
            Case ProfileTime >= 480 : StepValue = 30
            Case Else : StepValue = 5
        End Select

        ' StepCount can be fractional: interval 3 with a one-second step gives 1/3, and the loop
        ' then visits fractional sample positions.
        StepCount = StepValue * 60 / m_ProfileB.Interval

        For DrawTime = 0 To m_ValueList.Count - 1 Step StepCount
            DrawPos = Math.Round(GetDrawValueX(DrawTime), 2)
            If DrawPos >= InnerRec.X And DrawPos <= InnerRec.X + InnerRec.Width Then
                If ShowScaleX Then
                    If StepValue < 1 Then
                        ' Ceiling absorbs floating-point error at fractional positions, so 1/3
                        ' times 3 seconds still reads as 1.
                        LabelText = Math.Ceiling(DrawTime * ProfileB.Interval).ToString & """"
                    Else
                        LabelText = Math.Ceiling(DrawTime * ProfileB.Interval / 60).ToString & "'"
                    End If
                    TextRecB = GetText(LabelText, FontSize, FontBrush)
                    TextPoint.X = DrawPos - TextRecB.Width / 3
                    TextPoint.Y = InnerRec.Y + InnerRec.Height + 2
                    gr.DrawText(TextRecB, TextPoint)
                End If

                ' No grid line is drawn at time zero, where the plot border already runs.
                If DrawTime > 0 And ShowGridX Then gr.DrawLine(GridPen, New Point(CInt(DrawPos) + 0.5, InnerRec.Y), New Point(CInt(DrawPos) + 0.5, InnerRec.Y + InnerRec.Height))
            End If
        Next

    End Sub

    Private Sub DrawBorder(ByVal gr As DrawingContext)
        If ShowBorder Then
            gr.DrawRectangle(Nothing, BorderPen, InnerRec)
        End If
    End Sub

    Private Sub DrawInnerProfile(ByVal gr As DrawingContext)
        DrawInnerProfile(gr, 1)
    End Sub

    ''' <summary>
    ''' Draws each sample as a segment from the previous point, with sample idx ending at
    ''' (idx+1)/Count of the width, so the first segment starts on the left edge. Example: four
    ''' samples over width 360 starting at 25.5 end at 115.5, 205.5, 295.5 and 385.5. The same pass
    ''' records gas-switch and bookmark markers into MarkerDict and, for a filled depth view,
    ''' collects the outline of the shaded area.
    ''' </summary>
    Private Sub DrawInnerProfile(ByVal gr As DrawingContext, ByVal ProfileCount As Integer)
        Dim idx As Long
        Dim X1 As Double
        Dim X As Double
        Dim Y1 As Double
        Dim Y2 As Double
        Dim Y3 As Double
        Dim Y4 As Double
        Dim PV1 As Double
        Dim PV2 As Double
        Dim PV3 As Double
        Dim PV4 As Double
        Dim LastTankID As Integer
        Dim ProfilePoint As Point
        Dim ProfileWidth As Double
        Dim ProfilePointCol As PointCollection = Nothing
        Dim ProfileGeometry As StreamGeometry = Nothing
        Dim ProfilePointGeo As StreamGeometryContext = Nothing

        LastTankID = m_ValueList.Item(0).TankID
        X1 = InnerRec.X
        ' In the depth view every line starts at the top edge, which is zero depth, so the profile
        ' descends from there. Other views start at the first sample's own value, which makes
        ' their first segment flat.
        If m_ProfileType = eProfileType.Depth Then
            Y1 = InnerRec.Y
            Y2 = InnerRec.Y
            Y3 = InnerRec.Y
            Y4 = InnerRec.Y
            ' The stop-depth line is suppressed unless the ceiling is requested.
            If Not ShowDecoCeiling Then ProfileCount = 1
            If FillProfile Then
                ProfilePointCol = New PointCollection
                ProfileGeometry = New StreamGeometry
                ProfilePointGeo = ProfileGeometry.Open()
                ProfilePointGeo.BeginFigure(New Point(X1, Y1), True, False)
            End If
        Else
            Y1 = GetDrawValueY(m_ValueList.Item(0).ProfileValue1)
            Y2 = GetDrawValueY(m_ValueList.Item(0).ProfileValue2, MaxValue2, DiffValue2)
            Y3 = GetDrawValueY(m_ValueList.Item(0).ProfileValue3)
            Y4 = GetDrawValueY(m_ValueList.Item(0).ProfileValue4)
        End If
        ' When MaxTimeX is zero the samples span the full plot. Otherwise the span is derived from
        ' MaxTimeX converted to samples through the interval.
        If MaxTimeX = 0 Then
            ProfileWidth = InnerRec.Width
        Else
            ProfileWidth = InnerRec.Width - (GetDrawValueX(MaxTimeX * 60 / m_ProfileB.Interval) - InnerRec.X - InnerRec.Width)
        End If

        For idx = 0 To m_ValueList.Count - 1
            X = InnerRec.X + ProfileWidth * (idx + 1) / m_ValueList.Count
            PV1 = GetDrawValueY(m_ValueList.Item(CInt(idx)).ProfileValue1)
            PV2 = GetDrawValueY(m_ValueList.Item(CInt(idx)).ProfileValue2, MaxValue2, DiffValue2)
            PV3 = GetDrawValueY(m_ValueList.Item(CInt(idx)).ProfileValue3)
            PV4 = GetDrawValueY(m_ValueList.Item(CInt(idx)).ProfileValue4)

            ' Each extra series is drawn only when enough series are configured and ValueIsNotZero
            ' accepts its endpoints.
            If ProfileCount > 3 AndAlso ValueIsNotZero(PV4, Y4) Then
                gr.DrawLine(Profile4Pen, New Point(X1, Y4), New Point(X, PV4))
            End If
            If ProfileCount > 2 AndAlso ValueIsNotZero(PV3, Y3) Then
                gr.DrawLine(Profile3Pen, New Point(X1, Y3), New Point(X, PV3))
            End If
            If ProfileCount > 1 AndAlso ValueIsNotZero(PV2, Y2) Then
                gr.DrawLine(Profile2Pen, New Point(X1, Y2), New Point(X, PV2))
            End If
            ' PV1 is a pixel coordinate, so this test rejects only points at or above the
            ' control's top. A warning sample's pen takes precedence over gas coloring.
            If PV1 > 0 AndAlso ValueIsNotZero(PV1, Y1) Then
                If m_ValueList.Item(CInt(idx)).Warning Then
                    gr.DrawLine(ProfileWarnPen, New Point(X1, Y1), New Point(X, PV1))
                Else
                    ' The gas color uses the tank active before this sample, so the segment
                    ' leading into a switch keeps the old gas's color.
                    If Me.ShowGasColors AndAlso m_ProfileType = eProfileType.Depth Then
                        gr.DrawLine(GetProfilePen(LastTankID), New Point(X1, Y1), New Point(X, PV1))
                    Else
                        gr.DrawLine(ProfilePen, New Point(X1, Y1), New Point(X, PV1))
                    End If
                End If
            End If
            If FillProfile AndAlso m_ProfileType = eProfileType.Depth Then
                ProfilePointCol.Add(New Point(X, PV1))
            End If

            ' A change between two known tanks adds a gas-switch marker at the start of this
            ' segment, labelled with both gas strings joined by >. The ContainsKey check guards
            ' the Add, because Dictionary.Add throws on a duplicate key when two markers share a
            ' pixel.
            If m_ValueList.Item(CInt(idx)).TankID <> LastTankID AndAlso m_TankList.ContainsKey(LastTankID) AndAlso m_TankList.ContainsKey(m_ValueList.Item(CInt(idx)).TankID) Then
                ProfilePoint = New Point(X1, Y1)
                If Not MarkerDict.ContainsKey(ProfilePoint) Then
                    MarkerDict.Add(ProfilePoint, New Bookmark(String.Format("{0} > {1}", m_TankList(LastTankID).ToGasString, m_TankList(m_ValueList.Item(CInt(idx)).TankID).ToGasString), Bookmark.eBookmarkType.GasSwitch))
                End If
                LastTankID = m_ValueList.Item(CInt(idx)).TankID
            End If

            ' User bookmarks are also placed at the segment start, which is the pixel where the
            ' previous sample ended.
            If m_ValueList.Item(CInt(idx)).ShowMarker Then
                ProfilePoint = New Point(X1, Y1)
                If Not MarkerDict.ContainsKey(ProfilePoint) Then
                    MarkerDict.Add(ProfilePoint, m_ValueList.Item(CInt(idx)).Marker)
                End If
            End If

            X1 = X
            Y1 = PV1
            Y2 = PV2
            Y3 = PV3
            Y4 = PV4
        Next

        ' The figure starts at the top-left corner and runs through every depth point. Because it
        ' is filled, it closes back to the start, so the shaded area lies between the top edge and
        ' the depth line.
        If FillProfile AndAlso m_ProfileType = eProfileType.Depth Then
            ProfilePointGeo.PolyLineTo(ProfilePointCol, False, False)
            ProfilePointGeo.Close()
            gr.DrawGeometry(ProfileFillBrush, Nothing, ProfileGeometry)
        End If
    End Sub

    ''' <summary>
    ''' The overall average is hidden while measuring or while a measured average exists, so only
    ''' one average line appears at a time.
    ''' </summary>
    Private Sub DrawAverage(ByVal gr As DrawingContext)
        If ShowAverage AndAlso Not ShowMeasuring AndAlso m_AvgMeasValue = -1 AndAlso m_AvgValue > -1 Then
            Dim AvgPoint As Double = GetDrawValueY(m_AvgValue)
            gr.DrawLine(AveragePen, New Point(InnerRec.X, CInt(AvgPoint) + 0.4), New Point(InnerRec.X + InnerRec.Width, CInt(AvgPoint) + 0.4))
        End If
    End Sub

    ''' <summary>
    ''' The title is centred horizontally and placed half a line below the plot top, on a framed
    ''' label inflated by 2 by 1 pixels.
    ''' </summary>
    Private Sub DrawProfileTitle(ByVal gr As DrawingContext)
        If ProfileTitleText = "" Then Exit Sub
        Dim ProfileTitleLabel As Rect
        Dim TitlePoint As New Point
        Dim TitleRecB As FormattedText

        TitleRecB = GetText(ProfileTitleText, ProfileTitleFont, ProfileTitleTextBrush)
        TitlePoint.X = InnerRec.Width / 2 + InnerRec.X - TitleRecB.Width / 2
        TitlePoint.Y = InnerRec.Y + TitleRecB.Height / 2
        ProfileTitleLabel = New Rect(CInt(TitlePoint.X) + 0.5, CInt(TitlePoint.Y) + 0.4, CInt(TitleRecB.Width), CInt(TitleRecB.Height))
        ProfileTitleLabel.Inflate(2, 1)
        gr.DrawRectangle(ProfileTitleBrush, ProfileTitlePen, ProfileTitleLabel)
        gr.DrawText(TitleRecB, TitlePoint)
    End Sub

    ''' <summary>
    ''' Photo markers get a 16 px icon centred on the point, hidden when ShowPhotos is off. Gas
    ''' switches get a translucent circle of MarkerSize, and all other markers follow MarkerType.
    ''' </summary>
    Private Sub DrawMarkers(ByVal gr As DrawingContext)
        For Each entry As KeyValuePair(Of Point, Bookmark) In MarkerDict
            If entry.Value IsNot Nothing AndAlso entry.Value.BookmarkType = Bookmark.eBookmarkType.Photo Then
                If ShowPhotos Then gr.DrawImage(PhotoIcon, New Rect(Math.Round(entry.Key.X) - 8, Math.Round(entry.Key.Y) - 8, 16, 16))
            ElseIf entry.Value IsNot Nothing AndAlso entry.Value.BookmarkType = Bookmark.eBookmarkType.GasSwitch Then
                gr.DrawEllipse(GasSwitchBrush, Nothing, New Point(entry.Key.X, entry.Key.Y), MarkerSize / 2, MarkerSize / 2)
            Else
                Select Case MarkerType
                    Case eMarkerType.Dot
                        gr.DrawEllipse(MarkerBrush, Nothing, New Point(entry.Key.X, entry.Key.Y), MarkerSize / 2, MarkerSize / 2)
                    Case eMarkerType.VertLine
                        Dim CursorMarkerPen = New Pen(MarkerBrush, 1)
                        gr.DrawLine(CursorMarkerPen, New Point(entry.Key.X, InnerRec.Y), New Point(entry.Key.X, InnerRec.Y + InnerRec.Height))
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws the popup for CurMarker only, either a photo thumbnail or the marker's text. The popup
    ''' sits above the marker by MarkerSize and is clamped to stay 2 px from the left and top and 4
    ''' px from the right of the control.
    ''' </summary>
    Private Sub DrawMarkerText(ByVal gr As DrawingContext)
        Dim TextPoint As Point
        Dim TextRecB As FormattedText
        Dim BorderRecB As Rect
        Dim Ratio As Double

        If CurMarker.Value IsNot Nothing Then
            If ShowPhotos AndAlso CurMarker.Value.BookmarkType = Bookmark.eBookmarkType.Photo Then
                'Draw Photo
                TextPoint = New Point
                ' The thumbnail's longer side becomes 100 px. Example: 400 by 300 gives a ratio of
                ' 1.333 and a 100 by 75 box, while 300 by 400 gives 0.75 and a 75 by 100 box.
                Ratio = CurMarker.Value.Thumbnail.PhotoImage.Width / CurMarker.Value.Thumbnail.PhotoImage.Height
                If CurMarker.Value.Thumbnail.PhotoImage.Height > CurMarker.Value.Thumbnail.PhotoImage.Width Then
                    BorderRecB = New Rect(New Size(100 * Ratio, 100))
                Else
                    BorderRecB = New Rect(New Size(100, 100 / Ratio))
                End If

                TextPoint.X = CurMarker.Key.X - BorderRecB.Width / 2
                TextPoint.Y = CurMarker.Key.Y - MarkerSize - BorderRecB.Height
                If TextPoint.X < 2 Then TextPoint.X = 2
                If TextPoint.X > OuterRec.X + OuterRec.Width - BorderRecB.Width - 4 Then TextPoint.X = OuterRec.X + OuterRec.Width - BorderRecB.Width - 4
                If TextPoint.Y < 2 Then TextPoint.Y = 2
                TextPoint.X = Math.Round(TextPoint.X)
                TextPoint.Y = Math.Round(TextPoint.Y)
                BorderRecB.Location = TextPoint
                ' Inflating draws a white frame 2.5 px wider on every side, and shrinking back
                ' puts the image exactly in the original box.
                BorderRecB.Inflate(2.5, 2.5)
                gr.DrawRoundedRectangle(Brushes.White, ProfileTitlePen, BorderRecB, 2, 2)
                BorderRecB.Inflate(-2.5, -2.5)
                gr.DrawImage(CurMarker.Value.Thumbnail.PhotoImage, BorderRecB)
            Else
                'Draw Text
                If CurMarker.Value.ToString() <> "" Then
                    TextPoint = New Point
                    Dim MarkerLabel As Rect
                    TextRecB = GetText(CurMarker.Value.ToString, ProfileTitleFont, ProfileTitleTextBrush)
                    TextPoint.X = CurMarker.Key.X - TextRecB.Width / 2
                    TextPoint.Y = CurMarker.Key.Y - MarkerSize - TextRecB.Height
                    If TextPoint.X < 2 Then TextPoint.X = 2
                    If TextPoint.X > OuterRec.X + OuterRec.Width - TextRecB.Width - 4 Then TextPoint.X = OuterRec.X + OuterRec.Width - TextRecB.Width - 4
                    If TextPoint.Y < 2 Then TextPoint.Y = 2
                    MarkerLabel = New Rect(CInt(TextPoint.X) + 0.5, CInt(TextPoint.Y) + 0.4, CInt(TextRecB.Width), CInt(TextRecB.Height))
                    MarkerLabel.Inflate(2, 1)
                    gr.DrawRectangle(ProfileTitleBrush, ProfileTitlePen, MarkerLabel)
                    gr.DrawText(TextRecB, TextPoint)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reuses DrawMarkerText by pointing CurMarker at each non-photo marker in turn. CurMarker is
    ''' cleared at the end whether or not labels were drawn, so after every normal render it stays
    ''' empty until the next hit test fills it.
    ''' </summary>
    Private Sub DrawAllMarkers(ByVal gr As DrawingContext)
        If m_ShowAllGasLabels Then
            For Each MyMarker As KeyValuePair(Of Point, Bookmark) In MarkerDict
                If MyMarker.Value IsNot Nothing AndAlso MyMarker.Value.BookmarkType <> Bookmark.eBookmarkType.Photo Then
                    CurMarker = MyMarker
                    DrawMarkerText(gr)
                End If
            Next
        End If
        CurMarker = Nothing
    End Sub

    ''' <summary>
    ''' Runs only when both ends are set and lie left of OuterRec.Width. The ends are put in order
    ''' and clamped to the plot, and the rectangle is painted only when ShowSelection is on and
    ''' measuring is off. Either way the clamped ends are copied to MeasStart and MeasEnd, which is
    ''' how a drag defines the measured span.
    ''' </summary>
    Private Sub DrawSelection(ByVal gr As DrawingContext)
        Dim SelX1 As Double = m_SelectionStart
        Dim SelX2 As Double = m_SelectionEnd

        If SelX1 > -1 And SelX2 > -1 And SelX1 < OuterRec.Width And SelX2 < OuterRec.Width Then
            If SelX2 < SelX1 Then
                Dim Swap As Integer = CInt(SelX1)
                SelX1 = SelX2
                SelX2 = Swap
            End If

            If SelX1 < InnerRec.X Then SelX1 = InnerRec.X
            If SelX2 < InnerRec.X Then SelX2 = InnerRec.X
            If SelX1 > InnerRec.X + InnerRec.Width Then SelX1 = InnerRec.X + InnerRec.Width
            If SelX2 > InnerRec.X + InnerRec.Width Then SelX2 = InnerRec.X + InnerRec.Width
            If Not ShowMeasuring AndAlso ShowSelection Then
                SelRec = New Rect(SelX1, InnerRec.Y, SelX2 - SelX1, InnerRec.Height)
                gr.DrawRectangle(SelectionBrush, Nothing, SelRec)
            Else
                SelRec = New Rect(0, 0, 0, 0)
            End If

            MeasStart = SelX1
            MeasEnd = SelX2
        End If
    End Sub

    ''' <summary>
    ''' Marks two points on the series with dashed guides and draws an L-shaped dimension between
    ''' them, labelled with the value difference and the elapsed time. It also labels each endpoint
    ''' and computes the average of the samples between them.
    ''' </summary>
    Private Sub DrawMeasuring(ByVal gr As DrawingContext)
        If ShowMeasuring Then
            ' With no span yet, the measurement defaults to the first and second thirds of the
            ' plot.
            If MeasStart = 0 AndAlso MeasEnd = 0 Then
                MeasStart = InnerRec.X + InnerRec.Width / 3
                MeasEnd = InnerRec.X + InnerRec.Width / 3 * 2
            End If

            Dim TimeStart As Double = GetRealValueX(MeasStart)
            Dim TimeEnd As Double = GetRealValueX(MeasEnd)
            Dim DepthStart As Double
            Dim DepthEnd As Double
            Dim MeasStartIndex As Integer
            Dim MeasEndIndex As Integer
            Dim DrawY1 As Double
            Dim DrawY2 As Double
            Dim BaseY = InnerRec.Y + InnerRec.Height
            Dim TextRec As New Rect
            Dim MeasText As String
            Dim TextRecB As FormattedText
            Dim ProfileAvg As Double = 0
            Dim MeasAvg As Integer
            Dim NumValues As Integer = 0

            MeasStartIndex = GetProfileIndex(MeasStart)
            MeasEndIndex = GetProfileIndex(MeasEnd)

            ' For depth, the value at a pixel is taken from the previous sample, because
            ' DrawInnerProfile ends sample i at position i+1; index 0 is the starting value 0.
            ' Other types read the sample at the index directly.
            If Me.ProfileType = eProfileType.Depth Then
                If MeasStartIndex = 0 Then
                    DepthStart = 0
                Else
                    DepthStart = m_ValueList.Item(MeasStartIndex - 1).ProfileValue1
                End If
                If MeasEndIndex = 0 Then
                    DepthEnd = 0
                Else
                    DepthEnd = m_ValueList.Item(MeasEndIndex - 1).ProfileValue1
                End If
            Else
                DepthStart = m_ValueList.Item(MeasStartIndex).ProfileValue1
                DepthEnd = m_ValueList.Item(MeasEndIndex).ProfileValue1
            End If

            DrawY1 = GetDrawValueY(DepthStart)
            DrawY2 = GetDrawValueY(DepthEnd)

            gr.DrawLine(MeasureHelpPen, New Point(InnerRec.X, RoundTo04(DrawY1)), New Point(MeasStart, RoundTo04(DrawY1)))
            gr.DrawLine(MeasureHelpPen, New Point(InnerRec.X, RoundTo04(DrawY2)), New Point(MeasEnd, RoundTo04(DrawY2)))
            gr.DrawLine(MeasureHelpPen, New Point(RoundToHalf(MeasStart), DrawY1), New Point(RoundToHalf(MeasStart), BaseY))
            gr.DrawLine(MeasureHelpPen, New Point(RoundToHalf(MeasEnd), DrawY2), New Point(RoundToHalf(MeasEnd), BaseY))

            ' The average includes both end samples, so indexes 10 to 12 holding 10, 12 and 14
            ' give 12. A measured average other than -1 suppresses DrawAverage's line, so the
            ' dashed line drawn here takes its place.
            If MeasStart <> MeasEnd Then
                For i = GetProfileIndex(MeasStart) To GetProfileIndex(MeasEnd)
                    ProfileAvg = ProfileAvg + m_ValueList.Item(i).ProfileValue1
                    NumValues = NumValues + 1
                Next
                m_AvgMeasValue = ProfileAvg / NumValues
                If ShowAverage Then
                    MeasAvg = CInt(GetDrawValueY(m_AvgMeasValue))
                    gr.DrawLine(MeasureAvgPen, New Point(InnerRec.X, MeasAvg + 0.4), New Point(InnerRec.X + InnerRec.Width, MeasAvg + 0.4))
                End If
            Else
                m_AvgMeasValue = -1
            End If

            If MeasStart <> MeasEnd Then
                ' True when the end point is drawn lower on screen than the start, in either
                ' orientation. The horizontal leg then runs at the end's height and the vertical
                ' leg at MeasStart. Otherwise the horizontal leg uses the start's height and the
                ' vertical leg MeasEnd, so the corner of the L is always at the lower point.
                If (DepthEnd < DepthStart AndAlso Not InvertProfile) OrElse (DepthEnd > DepthStart AndAlso InvertProfile) Then
                    gr.DrawLine(Black1pxPen, New Point(MeasStart, RoundTo04(DrawY2)), New Point(MeasEnd, RoundTo04(DrawY2)))
                    gr.DrawLine(Black1pxPen, New Point(RoundToHalf(MeasStart), DrawY1), New Point(RoundToHalf(MeasStart), DrawY2))
                    gr.DrawGeometry(BlackBrush, Nothing, GetArrow(MeasStart, DrawY2, eArrowType.West))
                    gr.DrawGeometry(BlackBrush, Nothing, GetArrow(MeasEnd, DrawY2, eArrowType.East))
                    gr.DrawGeometry(BlackBrush, Nothing, GetArrow(MeasStart, DrawY1, eArrowType.South))
                    gr.DrawGeometry(BlackBrush, Nothing, GetArrow(MeasStart, DrawY2, eArrowType.North))

                    MeasText = Math.Abs(DepthEnd - DepthStart).ToString("F1") & " " & m_UnitLabel
                    TextRecB = GetText(MeasText, ProfileTitleFont, FontBrush)
                    TextRec.Location = New Point(MeasStart + TextRecB.Height, (DrawY2 - DrawY1) / 2 + DrawY1)
                    TextRec.Size = New Size(TextRecB.Width, TextRecB.Height)
                    TextRec.Y = TextRec.Y - TextRec.Height / 2
                    ' Rotating 90 degrees about the label's corner lays the value text along the
                    ' vertical leg. Pop removes the rotation before the time label is drawn.
                    gr.PushTransform(New RotateTransform(90, TextRec.X, TextRec.Y))
                    gr.DrawRectangle(MeasureBrush, Nothing, TextRec)
                    gr.DrawText(TextRecB, TextRec.Location)
                    gr.Pop()

                    ' The time difference uses the mm:ss custom format, so 12.5 minutes shows as
                    ' 12:30.
                    MeasText = TimeSpan.FromMinutes(TimeEnd - TimeStart).ToString("mm\:ss")
                    TextRecB = GetText(MeasText, ProfileTitleFont, FontBrush)
                    TextRec.Location = New Point((MeasEnd - MeasStart) / 2 + MeasStart, DrawY2)
                    TextRec.Size = New Size(TextRecB.Width, TextRecB.Height)
                    TextRec.X = TextRec.X - TextRec.Width / 2
                    TextRec.Y = TextRec.Y - TextRec.Height
                    gr.DrawRectangle(MeasureBrush, Nothing, TextRec)
                    gr.DrawText(TextRecB, TextRec.Location)
                Else
                    gr.DrawLine(Black1pxPen, New Point(MeasStart, RoundTo04(DrawY1)), New Point(MeasEnd, RoundTo04(DrawY1)))
                    gr.DrawLine(Black1pxPen, New Point(RoundToHalf(MeasEnd), DrawY1), New Point(RoundToHalf(MeasEnd), DrawY2))
                    gr.DrawGeometry(BlackBrush, Nothing, GetArrow(MeasStart, DrawY1, eArrowType.West))
                    gr.DrawGeometry(BlackBrush, Nothing, GetArrow(MeasEnd, DrawY1, eArrowType.East))
                    gr.DrawGeometry(BlackBrush, Nothing, GetArrow(MeasEnd, DrawY1, eArrowType.North))
                    gr.DrawGeometry(BlackBrush, Nothing, GetArrow(MeasEnd, DrawY2, eArrowType.South))

                    MeasText = Math.Abs(DepthEnd - DepthStart).ToString("F1") & " " & m_UnitLabel
                    TextRecB = GetText(MeasText, ProfileTitleFont, FontBrush)
                    TextRec.Location = New Point(MeasEnd + TextRecB.Height, (DrawY2 - DrawY1) / 2 + DrawY1)
                    TextRec.Size = New Size(TextRecB.Width, TextRecB.Height)
                    TextRec.Y = TextRec.Y - TextRec.Height / 2
                    gr.PushTransform(New RotateTransform(90, TextRec.X, TextRec.Y))
                    gr.DrawRectangle(MeasureBrush, Nothing, TextRec)
                    gr.DrawText(TextRecB, TextRec.Location)
                    gr.Pop()

                    MeasText = TimeSpan.FromMinutes(TimeEnd - TimeStart).ToString("mm\:ss")
                    TextRecB = GetText(MeasText, ProfileTitleFont, FontBrush)
                    TextRec.Location = New Point((MeasEnd - MeasStart) / 2 + MeasStart, DrawY1)
                    TextRec.Size = New Size(TextRecB.Width, TextRecB.Height)
                    TextRec.X = TextRec.X - TextRec.Width / 2
                    TextRec.Y = TextRec.Y - TextRec.Height
                    gr.DrawRectangle(MeasureBrush, Nothing, TextRec)
                    gr.DrawText(TextRecB, TextRec.Location)
                End If
            End If

            'Draw start and end marker
            MeasText = DepthStart.ToString("F1") & " " & m_UnitLabel
            ' Each endpoint label sits below its guide line when that end is the lower one on
            ' screen and above the line otherwise.
            TextRecB = GetText(MeasText, ProfileTitleFont, FontBrush)
            TextRec.Size = New Size(TextRecB.Width, TextRecB.Height)
            TextRec.Location = New Point(InnerRec.X, DrawY1)
            If InvertProfile Then
                TextRec.Y = TextRec.Y - IIf(DepthStart > DepthEnd, 0, TextRec.Height)
            Else
                TextRec.Y = TextRec.Y - IIf(DepthStart < DepthEnd, 0, TextRec.Height)
            End If
            gr.DrawRectangle(MeasureBrush, Nothing, TextRec)
            gr.DrawText(TextRecB, TextRec.Location)

            MeasText = DepthEnd.ToString("F1") & " " & m_UnitLabel
            TextRecB = GetText(MeasText, ProfileTitleFont, FontBrush)
            TextRec.Size = New Size(TextRecB.Width, TextRecB.Height)
            TextRec.Location = New Point(InnerRec.X, DrawY2)
            If InvertProfile Then
                TextRec.Y = TextRec.Y - IIf(DepthStart < DepthEnd, 0, TextRec.Height)
            Else
                TextRec.Y = TextRec.Y - IIf(DepthStart > DepthEnd, 0, TextRec.Height)
            End If
            gr.DrawRectangle(MeasureBrush, Nothing, TextRec)
            gr.DrawText(TextRecB, TextRec.Location)

            MeasText = TimeSpan.FromMinutes(TimeStart).ToString("mm\:ss")
            TextRecB = GetText(MeasText, ProfileTitleFont, FontBrush)
            TextRec.Size = New Size(TextRecB.Width, TextRecB.Height)
            TextRec.Location = New Point(MeasStart, BaseY - TextRec.Height)
            ' The time labels sit outside the span: the earlier time extends left of its line and
            ' the later one extends right.
            TextRec.X = TextRec.X - IIf(TimeStart > TimeEnd, 0, TextRec.Width)
            gr.DrawRectangle(MeasureBrush, Nothing, TextRec)
            gr.DrawText(TextRecB, TextRec.Location)

            MeasText = TimeSpan.FromMinutes(TimeEnd).ToString("mm\:ss")
            TextRecB = GetText(MeasText, ProfileTitleFont, FontBrush)
            TextRec.Size = New Size(TextRecB.Width, TextRecB.Height)
            TextRec.Location = New Point(MeasEnd, BaseY - TextRec.Height)
            TextRec.X = TextRec.X - IIf(TimeStart < TimeEnd, 0, TextRec.Width)
            gr.DrawRectangle(MeasureBrush, Nothing, TextRec)
            gr.DrawText(TextRecB, TextRec.Location)
        Else
            m_AvgMeasValue = -1
        End If
    End Sub

    ''' <summary>
    ''' Draws the red cursor line and, depending on the flags, a value label at the left edge and a
    ''' time label at the bottom. As a side effect the stored CursorLinePosition is clamped into the
    ''' plot, so the property can read differently after a render.
    ''' </summary>
    Private Sub DrawCursorLine(ByVal gr As DrawingContext, ByVal DrawXValue As Boolean, ByVal DrawYValue As Boolean)
        If ShowCursorLine AndAlso Not ShowMeasuring AndAlso CursorLinePosition > -1 AndAlso CursorLinePosition < OuterRec.Width Then
            If CursorLinePosition < InnerRec.X Then CursorLinePosition = InnerRec.X
            If CursorLinePosition > InnerRec.X + InnerRec.Width Then CursorLinePosition = InnerRec.X + InnerRec.Width

            gr.DrawLine(CursorPen, New Point(RoundToHalf(CursorLinePosition), InnerRec.Y), New Point(RoundToHalf(CursorLinePosition), InnerRec.Y + InnerRec.Height))

            If DrawYValue Then
                Dim MiddleIndex = GetProfileIndex(CursorLinePosition)
                Dim Depth As Double

                ' Depth uses the same previous-sample rule as DrawMeasuring, so the label agrees
                ' with the line drawn at that pixel.
                If Me.ProfileType = eProfileType.Depth Then
                    If MiddleIndex = 0 Then
                        Depth = 0
                    Else
                        Depth = m_ValueList.Item(MiddleIndex - 1).ProfileValue1
                    End If
                Else
                    Depth = m_ValueList.Item(MiddleIndex).ProfileValue1
                End If

                Dim DrawY1 As Integer = CInt(GetDrawValueY(Depth))

                Dim MeasText = Depth.ToString("F1") & " " & m_UnitLabel
                Dim TextRecB = GetText(MeasText, ProfileTitleFont, FontBrush)
                Dim TextRec As Rect

                TextRec = New Rect(New Point(InnerRec.X, DrawY1 - TextRecB.Height / 2), New Size(TextRecB.Width, TextRecB.Height))

                gr.DrawRectangle(MeasureBrush, Nothing, TextRec)
                gr.DrawText(TextRecB, TextRec.Location)
            End If

            If DrawXValue Then
                ' The time at the cursor comes from GetRealValueX and is formatted as mm:ss.
                Dim Time As TimeSpan = TimeSpan.FromMinutes(GetRealValueX(CursorLinePosition))
                Dim MeasText = Time.ToString("mm\:ss")
                Dim TextRecB = GetText(MeasText, ProfileTitleFont, FontBrush)
                Dim TextRec = New Rect(New Point(CursorLinePosition - (TextRecB.Width / 2), InnerRec.Bottom - TextRecB.Height), New Size(TextRecB.Width, TextRecB.Height))

                gr.DrawRectangle(MeasureBrush, Nothing, TextRec)
                gr.DrawText(TextRecB, TextRec.Location)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Joins the recorded stroke points with straight segments; a single point draws nothing.
    ''' </summary>
    Private Sub DrawDrawModeLine(ByVal gr As DrawingContext)
        If DrawMode AndAlso DrawPointList.Count > 1 Then
            Dim PointOld As Point = DrawPointList(0)
            Dim PointNew As Point

            For i = 1 To DrawPointList.Count - 1
                PointNew = DrawPointList(i)
                gr.DrawLine(DrawPen, PointOld, PointNew)
                PointOld = PointNew
            Next
        End If
    End Sub

    ''' <summary>
    ''' Besides drawing the crosshair, this sets the pointer shape on every render. The pointer is
    ''' hidden inside the plot while the crosshair is on, shown as a hand over bookmark and photo
    ''' markers, and set to DefaultCursor otherwise.
    ''' </summary>
    Private Sub DrawCrosshair(ByVal gr As DrawingContext)
        If ShowCrosshair Then
            If Cur.X > InnerRec.X And Cur.Y > InnerRec.Y And Cur.X < InnerRec.X + InnerRec.Width And Cur.Y < InnerRec.Y + InnerRec.Height Then
                gr.DrawLine(Black1pxPen, New Point(InnerRec.X, Cur.Y + 0.4), New Point(InnerRec.X + InnerRec.Width, Cur.Y + 0.4))
                gr.DrawLine(Black1pxPen, New Point(Cur.X + 0.5, InnerRec.Y), New Point(Cur.X + 0.5, InnerRec.Height + InnerRec.Y))
                Me.Cursor = Cursors.None
            Else
                Me.Cursor = m_DefaultCursor
            End If
        Else
            If CurMarker.Value IsNot Nothing Then
                If CurMarker.Value.BookmarkType = Bookmark.eBookmarkType.Bookmark OrElse CurMarker.Value.BookmarkType = Bookmark.eBookmarkType.Photo Then
                    Me.Cursor = Cursors.Hand
                Else
                    Me.Cursor = m_DefaultCursor
                End If
            Else
                Me.Cursor = m_DefaultCursor
            End If
        End If
    End Sub

    ''' <summary>
    ''' MaxTextWidth together with centred alignment centres the text across the plot, and the
    ''' vertical offset centres its measured height.
    ''' </summary>
    Private Sub DrawNoProfile(ByVal gr As DrawingContext)
        If NoProfileText = "" Then Exit Sub
        Dim TextPoint As New Point
        Dim TextRecB As FormattedText

        TextRecB = GetText(NoProfileText, NoProfileFontSize, NoProfileTextBrush)
        TextRecB.MaxTextWidth = InnerRec.Width
        TextRecB.MaxTextHeight = InnerRec.Height
        TextRecB.TextAlignment = TextAlignment.Center
        TextPoint.X = InnerRec.X
        TextPoint.Y = InnerRec.Height / 2 + InnerRec.Y - TextRecB.Height / 2
        gr.DrawText(TextRecB, TextPoint)
    End Sub

    ''' <summary>
    ''' Covers the plot with a translucent white layer and centres the busy text on it. An empty
    ''' BusyText skips the whole overlay.
    ''' </summary>
    Private Sub DrawCalcProfile(ByVal gr As DrawingContext)
        If BusyText = "" Then Exit Sub

        Dim BusyColor As New SolidColorBrush(Color.FromArgb(150, 255, 255, 255))
        Dim TextPoint As New Point
        Dim TextRecB As FormattedText

        TextRecB = GetText(BusyText, NoProfileFontSize, NoProfileTextBrush)
        TextRecB.MaxTextWidth = InnerRec.Width
        TextRecB.MaxTextHeight = InnerRec.Height
        TextRecB.TextAlignment = TextAlignment.Center
        TextPoint.X = InnerRec.X
        TextPoint.Y = InnerRec.Height / 2 + InnerRec.Y - TextRecB.Height / 2
        gr.DrawRectangle(BusyColor, Nothing, InnerRec)
        gr.DrawText(TextRecB, TextPoint)
    End Sub

    ''' <summary>
    ''' Splits the plot height into six whole-pixel bands and draws five dotted rows, one per
    ''' warning type, then paints a segment on a row for each sample flagged with that type.
    ''' Example: height 170 gives 28 px bands and rows at 28, 56, 84, 112 and 140 px below the top.
    ''' Row captions and symbols go in the left margin at OuterRec.X.
    ''' </summary>
    Private Sub DrawWarningLines(ByVal gr As DrawingContext)
        Dim TextRecB As FormattedText
        Dim LineCnt As Integer
        Dim PosX As Double
        Dim PosX1 As Double = InnerRec.X
        Dim PosY As Double = Math.Floor(InnerRec.Height / 6)
        Dim PosY1 As Double = PosY + InnerRec.Y
        Dim PosY2 As Double = PosY * 2 + InnerRec.Y
        Dim PosY3 As Double = PosY * 3 + InnerRec.Y
        Dim PosY4 As Double = PosY * 4 + InnerRec.Y
        Dim PosY5 As Double = PosY * 5 + InnerRec.Y

        gr.DrawLine(WarningDotPen, New Point(InnerRec.X, PosY1), New Point(InnerRec.X + InnerRec.Width, PosY1))
        gr.DrawLine(WarningDotPen, New Point(InnerRec.X, PosY2), New Point(InnerRec.X + InnerRec.Width, PosY2))
        gr.DrawLine(WarningDotPen, New Point(InnerRec.X, PosY3), New Point(InnerRec.X + InnerRec.Width, PosY3))
        gr.DrawLine(WarningDotPen, New Point(InnerRec.X, PosY4), New Point(InnerRec.X + InnerRec.Width, PosY4))
        gr.DrawLine(WarningDotPen, New Point(InnerRec.X, PosY5), New Point(InnerRec.X + InnerRec.Width, PosY5))

        TextRecB = GetText("Deco", FontSize - 1, FontBrush)
        gr.DrawText(TextRecB, New Point(OuterRec.X, PosY1 - TextRecB.Height / 2))
        TextRecB = GetText("RBT", FontSize - 1, FontBrush)
        gr.DrawText(TextRecB, New Point(OuterRec.X, PosY4 - TextRecB.Height / 2))
        TextRecB = GetText("Work", FontSize - 1, FontBrush)
        gr.DrawText(TextRecB, New Point(OuterRec.X, PosY5 - TextRecB.Height / 2))

        TextRecB = New FormattedText(Chr(226), System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Wingdings"), FontSize, New SolidColorBrush(FontColor), VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        gr.DrawText(TextRecB, New Point(OuterRec.X + 5, PosY2 - TextRecB.Height / 2))

        TextRecB = New FormattedText(Chr(225), System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Wingdings"), FontSize, New SolidColorBrush(FontColor), VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        gr.DrawText(TextRecB, New Point(OuterRec.X + 5, PosY3 - TextRecB.Height / 2))

        'Draw Lines
        For LineCnt = 0 To m_ProfileB.ProfilePoints(1) - 1
            ' Segment ends use ValueList.Count, which equals ProfilePoints(1) here because the
            ' Warning setup filled the list from that count.
            PosX = InnerRec.X + InnerRec.Width * (LineCnt + 1) / (m_ValueList.Count)
            If m_ProfileB.IsWarning(LineCnt, ProfileBuilder.eWarningType.Deco) Then gr.DrawLine(ProfileWarn2Pen, New Point(PosX1, PosY1), New Point(PosX, PosY1))
            If m_ProfileB.IsWarning(LineCnt, ProfileBuilder.eWarningType.DecoIgnored) Then gr.DrawLine(ProfileWarnPen, New Point(PosX1, PosY2), New Point(PosX, PosY2))
            If m_ProfileB.IsWarning(LineCnt, ProfileBuilder.eWarningType.Ascent) Then gr.DrawLine(ProfileWarnPen, New Point(PosX1, PosY3), New Point(PosX, PosY3))
            If m_ProfileB.IsWarning(LineCnt, ProfileBuilder.eWarningType.RBT) Then gr.DrawLine(ProfileWarnPen, New Point(PosX1, PosY4), New Point(PosX, PosY4))
            If m_ProfileB.IsWarning(LineCnt, ProfileBuilder.eWarningType.Work) Then gr.DrawLine(ProfileWarnPen, New Point(PosX1, PosY5), New Point(PosX, PosY5))
            PosX1 = PosX
        Next

    End Sub

    ''' <summary>
    ''' Draws one labelled color block for each run of samples on the same tank and, for
    ''' rebreathers, a row above it marking diluent and bailout runs. A block is closed when the
    ''' tank changes or the last sample is reached. Its colors come from the gas checks, where a
    ''' later true check overrides an earlier one. Example for height 170: strips of 17, 57 and 17
    ''' px make a block 91 px tall that starts 40 px below the top.
    ''' </summary>
    Private Sub DrawGasChanges(ByVal gr As DrawingContext)
        Dim ListIdx As Integer
        Dim GasColSquare = Math.Round(InnerRec.Height / 10)
        Dim GasLabelSquare = Math.Round(InnerRec.Height / 3)
        Dim GasRebreatherSquare = Math.Round(InnerRec.Height / 10)
        Dim TextRecB As FormattedText
        Dim NewBrush As SolidColorBrush = New SolidColorBrush(Colors.Black)
        Dim NewBorder As SolidColorBrush = New SolidColorBrush(Colors.White)
        Dim O2Brush As SolidColorBrush = New SolidColorBrush(Colors.Black)
        Dim PartialPressureO2 As Double = InnerRec.Top + Math.Round(InnerRec.Height / 2 - GasLabelSquare / 2 - GasColSquare)
        Dim PartialPressureHe = InnerRec.Top + Math.Round(InnerRec.Height / 2 + GasLabelSquare / 2)
        Dim FullHight = GasColSquare + GasLabelSquare + GasRebreatherSquare
        Dim LastTankID As Integer
        Dim NewTankID As Integer
        Dim LastPos As Double
        Dim NewPos As Double
        Dim LastLabelPos As Double
        Dim LastRebreatherPos As Double
        Dim LoopEnd As Long
        Dim LabelRec As Rect

        LastTankID = m_ProfileB.GetTankID(0)
        LastPos = InnerRec.X
        LastLabelPos = Math.Floor(InnerRec.X)
        LastRebreatherPos = Math.Floor(InnerRec.X)

        LoopEnd = m_ProfileB.ProfilePoints(2)
        ' LoopEnd is at least 1, so the loop runs at least once and reaches its last-sample branch
        ' even without counted samples.
        If LoopEnd = 0 Then LoopEnd = 1

        For ListIdx = 0 To LoopEnd - 1
            NewPos = InnerRec.X + InnerRec.Width * (ListIdx + 1) / (m_ValueList.Count)
            NewTankID = m_ProfileB.GetTankID(ListIdx)
            If LastTankID <> NewTankID OrElse ListIdx = LoopEnd - 1 Then
                If m_TankList.ContainsKey(LastTankID) Then
                    ' The final block is stretched to the right edge of the plot.
                    If ListIdx = LoopEnd - 1 Then LastPos = InnerRec.X + InnerRec.Width

                    If m_TankList(LastTankID).IsOxygen() Then
                        NewBrush = New SolidColorBrush(Color.FromArgb(255, 61, 155, 225))
                        NewBorder = New SolidColorBrush(Colors.White)
                        O2Brush = New SolidColorBrush(Color.FromArgb(255, 61, 155, 225))
                    End If
                    If m_TankList(LastTankID).IsAir() Then
                        NewBrush = New SolidColorBrush(Colors.Black)
                        NewBorder = New SolidColorBrush(Colors.White)
                        O2Brush = New SolidColorBrush(Colors.Black)
                    End If
                    If m_TankList(LastTankID).IsNitrox() Then
                        NewBrush = New SolidColorBrush(Color.FromArgb(255, 0, 153, 0))
                        NewBorder = New SolidColorBrush(Colors.Yellow)
                        O2Brush = New SolidColorBrush(Color.FromArgb(255, 0, 153, 0))
                    End If
                    If m_TankList(LastTankID).IsTrimix() Then
                        NewBrush = New SolidColorBrush(Colors.DarkGray)
                        NewBorder = New SolidColorBrush(Colors.White)
                        O2Brush = New SolidColorBrush(Colors.DarkGray)
                    End If

                    ' Invalid tanks leave a gap: their block is not drawn, but LastLabelPos still
                    ' advances below.
                    If Not m_TankList(LastTankID).IsInvalid Then
                        LabelRec = New Rect(RoundToHalf(LastLabelPos), PartialPressureO2, Math.Floor(LastPos - LastLabelPos), FullHight)
                        gr.DrawRectangle(NewBorder, Nothing, LabelRec)
                        gr.DrawRectangle(NewBrush, Nothing, New Rect(LabelRec.X, Math.Ceiling(PartialPressureO2), LabelRec.Width, GasColSquare))
                        gr.DrawRectangle(O2Brush, Nothing, New Rect(LabelRec.X, Math.Ceiling(PartialPressureHe), LabelRec.Width, GasRebreatherSquare))
                        gr.DrawRectangle(Nothing, Black1pxPen, LabelRec)
                        TextRecB = GetText(m_TankList(LastTankID).ToShortGasString, FontSize - 1, FontBrush)
                        TextRecB.MaxTextWidth = LabelRec.Width
                        TextRecB.MaxTextHeight = LabelRec.Height
                        TextRecB.TextAlignment = TextAlignment.Center
                        gr.DrawText(TextRecB, New Point(LabelRec.X, LabelRec.Y + LabelRec.Height / 2 - TextRecB.Height / 2))
                    End If

                    ' The rebreather row fills the space above the gas block, rounded: (170 - 91)
                    ' / 2 = 39.5, which rounds to 40 px. A row segment is closed only when the
                    ' rebreather flag changes or at the end.
                    If IsRebreather AndAlso m_TankList.ContainsKey(NewTankID) Then
                        If m_TankList(LastTankID).Rebreather <> m_TankList(NewTankID).Rebreather OrElse ListIdx = LoopEnd - 1 Then
                            LabelRec = New Rect(RoundToHalf(LastRebreatherPos), InnerRec.Top, Math.Floor(LastPos - LastRebreatherPos), Math.Round((InnerRec.Height - FullHight) / 2))
                            gr.DrawRectangle(Nothing, Black1pxPen, LabelRec)
                            If m_TankList(LastTankID).Rebreather Then
                                TextRecB = GetText("Diluent", FontSize - 1, FontBrush)
                            Else
                                TextRecB = GetText("Bailout", FontSize - 1, FontBrush)
                            End If
                            TextRecB.MaxTextWidth = LabelRec.Width
                            TextRecB.TextAlignment = TextAlignment.Center
                            gr.DrawText(TextRecB, New Point(LabelRec.X, LabelRec.Y + LabelRec.Height / 2 - TextRecB.Height / 2))
                            LastRebreatherPos = Math.Floor(LastPos)
                        End If
                    End If

                    LastTankID = NewTankID
                    LastLabelPos = Math.Floor(LastPos)
                End If
            End If
            LastPos = NewPos
        Next
    End Sub

    ''' <summary>
    ''' Draws one polyline per compartment, 1 to 16, across the whole plot, spacing points by
    ''' Count-1 so the last sample lands on the right edge. Each value is divided by 10 to match the
    ''' range set in SetupProfile. Empty lists and empty ranges draw nothing.
    ''' </summary>
    Private Sub DrawDecoLines(ByVal gr As DrawingContext)
        If m_ValueList.Count <= 0 Then Exit Sub
        If MaxValue - MinValue <= 0 Then Exit Sub

        Dim i As Integer
        Dim X1 As Double
        Dim X As Double
        Dim Y As Double
        Dim PV As Double
        Dim ProfileGeometry As StreamGeometry
        Dim ProfilePointGeo As StreamGeometryContext

        For Idx = 1 To 16
            'Deco Lines in blue
            X1 = InnerRec.X
            Y = GetDrawValueY(m_ValueList.Item(0).ProfileValueArr(Idx) / 10)
            ProfileGeometry = New StreamGeometry
            ProfilePointGeo = ProfileGeometry.Open()
            ProfilePointGeo.BeginFigure(New Point(X1, Y), False, False)
            For i = 1 To m_ValueList.Count - 1
                X = InnerRec.X + InnerRec.Width * i / (m_ValueList.Count - 1)
                PV = GetDrawValueY(m_ValueList.Item(i).ProfileValueArr(Idx) / 10)
                ProfilePointGeo.LineTo(New Point(X, PV), True, False)
                X1 = X
                Y = PV
            Next

            ProfilePointGeo.Close()
            gr.DrawGeometry(Nothing, DecoPens.Item(Idx - 1), ProfileGeometry)
        Next
    End Sub

    ''' <summary>
    ''' Draws sixteen bars for the single sample at CursorIndex. Each bar is a thirtieth of the plot
    ''' width, and the remaining width is split into 17 equal gaps: width 360 gives 12 px bars and
    ''' gaps of 168/17 = 9.88 px. Bars above 100 are red, bars whose compartment pN2 fell since the
    ''' previous segment are green, and the rest use the profile color.
    ''' </summary>
    Private Sub DrawDecoBars(ByVal gr As DrawingContext)
        Dim ListIdx As Integer
        Dim BarWidth As Double
        Dim BarSpace As Double

        Dim DecoValue As Double
        Dim DrawPoint As Point
        Dim DecoRect As Rect
        Dim SpaceLineHight As Double = 0
        Dim PartialWidth As Double

        BarWidth = Math.Floor(InnerRec.Width / 30)
        BarSpace = (InnerRec.Width - 16 * BarWidth) / 17

        ' CursorIndex is clamped and written back. With an empty list it ends at -1 and the
        ' drawing below is skipped.
        If CursorIndex < 0 Then CursorIndex = 0
        If CursorIndex >= m_ValueList.Count Then CursorIndex = m_ValueList.Count - 1

        If InnerMargin.Bottom > 3 Then SpaceLineHight = InnerMargin.Bottom - 3

        DecoRect = New Rect(0, InnerRec.Y + InnerRec.Height, 0, SpaceLineHight)

        ' Each entry holds all 16 compartment values, so one entry is enough to draw.
        If m_ValueList.Count > 0 Then
            For ListIdx = 1 To 16
                DecoValue = m_ValueList.Item(CursorIndex).ProfileValueArr(ListIdx)
                DrawPoint = New Point(Math.Round(InnerRec.X + BarSpace + (ListIdx - 1) * (BarWidth + BarSpace)), Math.Round(GetDrawValueY(DecoValue)))
                ' A bar is drawn only when its top lies above the bottom edge, so a value of zero
                ' draws nothing.
                If InnerRec.Height + InnerRec.Y > DrawPoint.Y Then
                    If CursorIndex > 0 AndAlso m_DecoPlan.DecoSegments.Item(CursorIndex - 1).pN2(ListIdx) > m_DecoPlan.DecoSegments.Item(CursorIndex).pN2(ListIdx) AndAlso DecoValue <= 100 Then
                        gr.DrawRectangle(GreenBrush, Nothing, New Rect(DrawPoint.X, DrawPoint.Y, BarWidth, InnerRec.Height + InnerRec.Y - DrawPoint.Y))
                    ElseIf DecoValue > 100 Then
                        gr.DrawRectangle(RedBrush, Nothing, New Rect(DrawPoint.X, DrawPoint.Y, BarWidth, InnerRec.Height + InnerRec.Y - DrawPoint.Y))
                    Else
                        gr.DrawRectangle(ProfileBrush, Nothing, New Rect(DrawPoint.X, DrawPoint.Y, BarWidth, InnerRec.Height + InnerRec.Y - DrawPoint.Y))
                    End If
                End If
                ' Bars are grouped in fours. The first bar of each group fixes the left edge of a
                ' frame, and the fourth closes it by drawing a box under the plot in the bottom
                ' margin.
                Select Case ListIdx
                    Case 1, 5, 9, 13
                        DecoRect.X = DrawPoint.X + 0.5

                    Case 4, 8, 12, 16
                        DecoRect.Width = Math.Ceiling(DrawPoint.X + BarWidth - DecoRect.X - 1)
                        gr.DrawRectangle(Nothing, Black1pxPen, DecoRect)
                End Select
            Next
            ' Group captions need more than 3 px of bottom margin. Each caption is centred under
            ' its four bars, and each one is shifted right of the previous by one group width plus
            ' a gap.
            If SpaceLineHight > 0 Then
                PartialWidth = 4 * BarWidth + 3 * BarSpace
                DecoRect = New Rect(InnerRec.X + BarSpace, InnerRec.Y + InnerRec.Height, PartialWidth, SpaceLineHight)
                Dim TextRecC = GetText("CNS", FontSize, FontBrush)
                TextRecC.MaxTextWidth = DecoRect.Width
                TextRecC.MaxTextHeight = DecoRect.Height
                TextRecC.TextAlignment = TextAlignment.Center
                gr.DrawText(TextRecC, New Point(DecoRect.X, DecoRect.Y + DecoRect.Height / 2 - TextRecC.Height / 2))

                DecoRect.X = DecoRect.X + PartialWidth + BarSpace
                TextRecC = GetText("Skin", FontSize, FontBrush)
                TextRecC.MaxTextWidth = DecoRect.Width
                TextRecC.MaxTextHeight = DecoRect.Height
                TextRecC.TextAlignment = TextAlignment.Center
                gr.DrawText(TextRecC, New Point(DecoRect.X, DecoRect.Y + DecoRect.Height / 2 - TextRecC.Height / 2))

                DecoRect.X = DecoRect.X + PartialWidth + BarSpace
                TextRecC = GetText("Muscle", FontSize, FontBrush)
                TextRecC.MaxTextWidth = DecoRect.Width
                TextRecC.MaxTextHeight = DecoRect.Height
                TextRecC.TextAlignment = TextAlignment.Center
                gr.DrawText(TextRecC, New Point(DecoRect.X, DecoRect.Y + DecoRect.Height / 2 - TextRecC.Height / 2))

                DecoRect.X = DecoRect.X + PartialWidth + BarSpace
                TextRecC = GetText("Bones", FontSize, FontBrush)
                TextRecC.MaxTextWidth = DecoRect.Width
                TextRecC.MaxTextHeight = DecoRect.Height
                TextRecC.TextAlignment = TextAlignment.Center
                gr.DrawText(TextRecC, New Point(DecoRect.X, DecoRect.Y + DecoRect.Height / 2 - TextRecC.Height / 2))
            End If
        End If
    End Sub

#End Region

#Region "Calculations"

    ''' <summary>
    ''' Converts a sample position, including fractional ones, to pixels, with ProfilePoints(1)
    ''' spanning the full width. Example: width 360 starting at 25.5 with 600 points puts position
    ''' 150 at 115.5.
    ''' </summary>
    Private Function GetDrawValueX(ByVal ProfileValue As Double) As Double
        Return InnerRec.X + InnerRec.Width * ProfileValue / m_ProfileB.ProfilePoints(1)
    End Function

    Private Function GetDrawValueY(ByVal ProfileValue As Double) As Double
        Return GetDrawValueY(ProfileValue, MaxValue, DiffValue)
    End Function

    ''' <summary>
    ''' Linear mapping with Max at the top edge, or at the bottom when inverted. Example (not
    ''' inverted): Max 220, Diff 180, Y 10.4 and height 170 put 130 at 10.4 + 170*90/180 = 95.4.
    ''' Diff must be nonzero; SetupProfile widens flat non-zero ranges and DrawDecoLines returns
    ''' early on an empty range.
    ''' </summary>
    Private Function GetDrawValueY(ByVal ProfileValue As Double, ByVal Max As Double, ByVal Diff As Double) As Double
        If InvertProfile Then
            Return InnerRec.Y + InnerRec.Height - InnerRec.Height * (Max - ProfileValue) / Diff
        Else
            Return InnerRec.Y + InnerRec.Height * (Max - ProfileValue) / Diff
        End If
    End Function

    ''' <summary>
    ''' Decides in pixels whether a segment is drawn. Inverted views accept it when either end lies
    ''' below the top edge, so a segment lying on the zero line at the top is skipped. ppO2 needs
    ''' both ends within the bottom edge, and other views need either end within it.
    ''' </summary>
    Private Function ValueIsNotZero(ByVal Value1 As Double, ByVal Value2 As Double) As Boolean
        If InvertProfile Then
            Return Math.Round(Value1, 2) > InnerRec.Y OrElse Math.Round(Value2, 2) > InnerRec.Y
        ElseIf m_ProfileType = eProfileType.ppO2 Then
            Return Math.Round(Value1, 2) <= InnerRec.Y + InnerRec.Height AndAlso Math.Round(Value2, 2) <= InnerRec.Y + InnerRec.Height
        Else
            Return Math.Round(Value1, 2) <= InnerRec.Y + InnerRec.Height OrElse Math.Round(Value2, 2) <= InnerRec.Y + InnerRec.Height
        End If
    End Function

    ''' <summary>
    ''' All text uses DefaultFont, the current culture and this element's DPI scale.
    ''' </summary>
    Private Function GetText(ByVal Text As String, ByVal TextSize As Double, ByVal br As Brush) As FormattedText
        Return New FormattedText(Text, System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, DefaultFont, TextSize, br, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
    End Function

    Private Enum eArrowType
        North
        South
        East
        West
    End Enum

    ''' <summary>
    ''' Builds a filled triangle 6 px wide and 10 px long with its tip at (x, y). North places the
    ''' base above the tip, South below it, East to its left and West to its right.
    ''' </summary>
    Private Function GetArrow(ByVal x As Double, ByVal y As Double, ByVal Arrow As eArrowType) As PathGeometry

        Dim myPathSegmentCollection As New PathSegmentCollection()

        Dim myPathFigure As PathFigure
        Dim myPathGeometry As New PathGeometry()
        Dim aWidth As Double = 6
        Dim aLength As Double = 10

        Select Case Arrow
            Case eArrowType.North
                myPathSegmentCollection.Add(New LineSegment(New Point(x + aWidth / 2, y - aLength), True))
                myPathSegmentCollection.Add(New LineSegment(New Point(x - aWidth / 2, y - aLength), True))
                myPathFigure = New PathFigure(New Point(x, y), myPathSegmentCollection, True)
            Case eArrowType.South
                myPathSegmentCollection.Add(New LineSegment(New Point(x + aWidth / 2, y + aLength), True))
                myPathSegmentCollection.Add(New LineSegment(New Point(x - aWidth / 2, y + aLength), True))
                myPathFigure = New PathFigure(New Point(x, y), myPathSegmentCollection, True)
            Case eArrowType.East
                myPathSegmentCollection.Add(New LineSegment(New Point(x - aLength, y + aWidth / 2), True))
                myPathSegmentCollection.Add(New LineSegment(New Point(x - aLength, y - aWidth / 2), True))
                myPathFigure = New PathFigure(New Point(x, y), myPathSegmentCollection, True)
            Case eArrowType.West
                myPathSegmentCollection.Add(New LineSegment(New Point(x + aLength, y + aWidth / 2), True))
                myPathSegmentCollection.Add(New LineSegment(New Point(x + aLength, y - aWidth / 2), True))
                myPathFigure = New PathFigure(New Point(x, y), myPathSegmentCollection, True)
            Case Else
                myPathFigure = New PathFigure()
        End Select
        myPathGeometry.Figures.Add(myPathFigure)

        Return myPathGeometry
    End Function

    ''' <summary>
    ''' Floor plus 0.5 centres a vertical one-pixel line on a pixel, so 37.8 becomes 37.5.
    ''' </summary>
    Private Function RoundToHalf(ByVal Value As Double) As Double
        Return Math.Floor(Value) + 0.5
    End Function

    ''' <summary>
    ''' Floor plus 0.4 does the same for horizontal lines, matching InnerRec's 0.4 offset, so 37.8
    ''' becomes 37.4.
    ''' </summary>
    Private Function RoundTo04(ByVal Value As Double) As Double
        Return Math.Floor(Value) + 0.4
    End Function

    ''' <summary>
    ''' Averages the ascent rate over blocks of BlockSize seconds and writes that rate once for
    ''' every sample in the block. A block closes when the accumulated time reaches BlockSize, and
    ''' its rate is the depth lost times 60 divided by the elapsed seconds, positive when rising.
    ''' Example at interval 2: the first block closes at sample 30 and covers 31 samples, later
    ''' blocks cover 30, and going from 20 to 17 in 60 s gives 3 per minute. Samples after the last
    ''' full block add no entries.
    ''' </summary>
    Private Sub CalcAscentRate(Optional BlockSize As Integer = 60)
        Dim NextDepth As Double
        Dim CurrentDepth As Double
        Dim timeCnt As Integer = 0
        Dim aRate As Double
        Dim i As Integer
        Dim j As Integer
        Dim AscentRateIdx As Integer = 0

        MaxValue = 0
        MinValue = 0
        m_AvgValue = -1

        'Calculates ascent rate in ft/min

        CurrentDepth = m_ProfileB.GetDepth(0)
        For i = 0 To m_ProfileB.ProfilePoints(1) - 1
            NextDepth = m_ProfileB.GetDepth(i)
            AscentRateIdx = AscentRateIdx + 1
            If timeCnt >= BlockSize Then
                aRate = (CurrentDepth - NextDepth) * 60 / timeCnt
                timeCnt = 0
                CurrentDepth = NextDepth
                For j = 1 To AscentRateIdx
                    m_ValueList.Add(New ProfilePoint(CSng(aRate)))
                Next
                AscentRateIdx = 0
                If aRate > MaxValue Then MaxValue = aRate
                If aRate < MinValue Then MinValue = aRate
            End If
            timeCnt = timeCnt + m_ProfileB.Interval
        Next
        ' The scale is made symmetric around zero using the larger magnitude, then the first
        ' matching Case rounds it up to the next ten within 0..100. Example: 14 and -23 give 23,
        ' which becomes 30, so the range is -30..30. A boundary value such as 10 matches the lower
        ' Case and stays 10; magnitudes above 100 are kept as they are.
        If MinValue * -1 > MaxValue Then MaxValue = MinValue * -1
        Select Case MaxValue
            Case 0 To 10
                MaxValue = 10
            Case 10 To 20
                MaxValue = 20
            Case 20 To 30
                MaxValue = 30
            Case 30 To 40
                MaxValue = 40
            Case 40 To 50
                MaxValue = 50
            Case 50 To 60
                MaxValue = 60
            Case 60 To 70
                MaxValue = 70
            Case 70 To 80
                MaxValue = 80
            Case 80 To 90
                MaxValue = 90
            Case 90 To 100
                MaxValue = 100
        End Select
        MinValue = MaxValue * -1
        TickCount = 5
    End Sub

    ''' <summary>
    ''' Computes a rate per sample from the depths one sample before and one sample after, over
    ''' twice the interval, using 1 when that time is zero. The range is made symmetric and rounded
    ''' in the same way as in CalcAscentRate.
    ''' </summary>
    <Obsolete("Old method from version 4.0")>
    Private Sub CalcAscentRateOld()
        Dim NextDepth As Double
        Dim CurrentDepth As Double
        Dim aRate As Double
        Dim TimeCnt As Integer
        Dim DepthDiff As Double
        Dim i As Integer


        MaxValue = 0
        MinValue = 0
        m_AvgValue = -1

        'Calculates ascent rate in ft/min
        For i = 3 To m_ProfileB.ProfilePoints(1) - 2
            CurrentDepth = m_ProfileB.GetDepth(i - 1)
            NextDepth = m_ProfileB.GetDepth(i + 1)
            DepthDiff = CurrentDepth - NextDepth
            TimeCnt = m_ProfileB.Interval * 2
            If TimeCnt = 0 Then TimeCnt = 1
            aRate = DepthDiff * 60 / TimeCnt
            m_ValueList.Add(New ProfilePoint(CSng(aRate)))
            If aRate > MaxValue Then MaxValue = aRate
            If aRate < MinValue Then MinValue = aRate
        Next
        If MinValue * -1 > MaxValue Then MaxValue = MinValue * -1
        'Justify Values
        Select Case MaxValue
            Case 0 To 10
                MaxValue = 10
            Case 10 To 20
                MaxValue = 20
            Case 20 To 30
                MaxValue = 30
            Case 30 To 40
                MaxValue = 40
            Case 40 To 50
                MaxValue = 50
            Case 50 To 60
                MaxValue = 60
            Case 60 To 70
                MaxValue = 70
            Case 70 To 80
                MaxValue = 80
            Case 80 To 90
                MaxValue = 90
            Case 90 To 100
                MaxValue = 100
        End Select
        MinValue = MaxValue * -1
        TickCount = 5
    End Sub

    ''' <summary>
    ''' Builds the ppO2 series and its range from depth and the active tank. Open-circuit samples
    ''' use (depth + 10) / 10 times the O2 percentage over 100, so depth 30 with 32 gives 4 * 0.32 =
    ''' 1.28. Rebreather samples take three readings from the builder, and both kinds store the
    ''' setpoint in ProfileValue2. Samples are read from index 1 to ProfilePoints(1) inclusive.
    ''' </summary>
    Private Sub CalcPPO2Rate()
        Dim CurrentDepth As Double
        Dim PartialPressure As Double
        Dim O2 As Double
        Dim Rebreather As Boolean
        Dim NewProfilePoint As ProfilePoint
        Dim TankID As Integer
        Dim i As Integer

        MaxValue = 0
        MinValue = 999
        m_AvgValue = -1

        ' Without tanks the gas defaults to 21 percent open circuit; otherwise the tank keyed 0
        ' supplies the starting gas.
        If m_TankList.Count = 0 Then
            O2 = 21
            Rebreather = False
        Else
            O2 = m_TankList(0).O2
            Rebreather = m_TankList(0).Rebreather
        End If

        'Calculates ppO2 from average depth
        For i = 1 To m_ProfileB.ProfilePoints(1)
            CurrentDepth = m_ProfileB.GetDepth(i, True)
            ' Tank changes are applied only while i is within ProfilePoints(2); later samples keep
            ' the last tank seen. An unknown tank ID also keeps the previous gas.
            If i <= m_ProfileB.ProfilePoints(2) Then
                TankID = m_ProfileB.GetTankID(i)
                If m_TankList.ContainsKey(TankID) Then
                    O2 = m_TankList(TankID).O2
                    Rebreather = m_TankList(TankID).Rebreather
                End If
            End If
            NewProfilePoint = New ProfilePoint

            If Rebreather Then
                PartialPressure = m_ProfileB.GetPPO2(i, 1)
                NewProfilePoint.ProfileValue2 = m_ProfileB.GetSetpoint(i)
                NewProfilePoint.ProfileValue3 = m_ProfileB.GetPPO2(i, 2)
                NewProfilePoint.ProfileValue4 = m_ProfileB.GetPPO2(i, 3)
            Else
                PartialPressure = ((CurrentDepth + 10) / 10) * (O2 / 100)
                NewProfilePoint.ProfileValue2 = m_ProfileB.GetSetpoint(i)
            End If
            NewProfilePoint.ProfileValue1 = CSng(PartialPressure)
            NewProfilePoint.O2 = CSng(O2)
            m_ValueList.Add(NewProfilePoint)

            ' Only positive values widen the range, so missing readings do not pull it down to
            ' zero. The setpoint widens the range by an extra 0.1 each way, keeping its line off
            ' the edges. MinValue starts at 999 and is reset to 0 if no positive value appeared.
            If PartialPressure > 0 AndAlso PartialPressure > MaxValue Then MaxValue = PartialPressure
            If PartialPressure > 0 AndAlso PartialPressure < MinValue Then MinValue = PartialPressure
            If NewProfilePoint.ProfileValue2 > 0 AndAlso NewProfilePoint.ProfileValue2 + 0.1 > MaxValue Then MaxValue = NewProfilePoint.ProfileValue2 + 0.1
            If NewProfilePoint.ProfileValue2 > 0 AndAlso NewProfilePoint.ProfileValue2 - 0.1 < MinValue Then MinValue = NewProfilePoint.ProfileValue2 - 0.1
            If NewProfilePoint.ProfileValue3 > 0 AndAlso NewProfilePoint.ProfileValue3 > MaxValue Then MaxValue = NewProfilePoint.ProfileValue3
            If NewProfilePoint.ProfileValue3 > 0 AndAlso NewProfilePoint.ProfileValue3 < MinValue Then MinValue = NewProfilePoint.ProfileValue3
            If NewProfilePoint.ProfileValue4 > 0 AndAlso NewProfilePoint.ProfileValue4 > MaxValue Then MaxValue = NewProfilePoint.ProfileValue4
            If NewProfilePoint.ProfileValue4 > 0 AndAlso NewProfilePoint.ProfileValue4 < MinValue Then MinValue = NewProfilePoint.ProfileValue4
        Next
        If MinValue = 999 Then MinValue = 0
        ' The secondary range copies the primary one, so the setpoint line drawn through MaxValue2
        ' and DiffValue2 lines up with the ppO2 line.
        MaxValue2 = MaxValue
        MinValue2 = MinValue
        DiffValue2 = MaxValue2 - MinValue2
    End Sub

    ''' <summary>
    ''' Turns the freehand stroke into one value per sample index between its first and last point
    ''' and raises DrawCompleted with them; ValueList is not changed here. A stroke drawn right to
    ''' left is reversed first so the indexes ascend. A single click yields one entry at its index.
    ''' </summary>
    Private Sub ApplyDrawMode()

        Dim DrawMax As Integer
        Dim CurrentValue As Double
        Dim CurrentIndex As Integer
        Dim ReplaceValue As Double
        Dim NextIndex As Integer
        Dim NextValue As Double
        Dim HashList As New Dictionary(Of Integer, Double)
        Dim DrawPoint As Point

        If DrawPointList.Count >= 2 Then
            'Get direction
            DrawPoint = DrawPointList(0)

            ' Comparing the first and last points decides whether the stroke runs leftward; only
            ' then is it reversed.
            If DrawPoint.X > DrawPointList(DrawPointList.Count - 1).X Then
                DrawPointList.Reverse()
            End If

            DrawPoint = DrawPointList(0)
            CurrentIndex = GetProfileIndex(DrawPoint.X)

            DrawPoint = DrawPointList(DrawPointList.Count - 1)
            DrawMax = GetProfileIndex(DrawPoint.X)

            ' For each index, the first two remaining stroke points form the current segment. If
            ' their indexes are less than two apart, the first point's value is used; otherwise
            ' Interpolate.SixValues receives both segment ends, the current index and both values.
            ' When the index reaches the segment end, points are removed from the front while the
            ' segment lies behind the current index, never leaving fewer than two.
            For ListLoop = CurrentIndex To DrawMax
                DrawPoint = DrawPointList(0)
                CurrentIndex = GetProfileIndex(DrawPoint.X)
                DrawPoint = DrawPointList(0)
                CurrentValue = GetRealValueY(DrawPoint.Y)

                DrawPoint = DrawPointList(1)
                NextIndex = GetProfileIndex(DrawPoint.X)
                DrawPoint = DrawPointList(1)
                NextValue = GetRealValueY(DrawPoint.Y)

                If NextIndex - CurrentIndex < 2 Then
                    ReplaceValue = CurrentValue
                Else
                    ReplaceValue = Interpolate.SixValues(CurrentIndex, ListLoop, NextIndex, CurrentValue, NextValue)
                End If

                ' Values are rounded to two decimals. Each index is added only once because
                ' ListLoop only increases.
                HashList.Add(ListLoop, Math.Round(ReplaceValue, 2))

                If ListLoop >= NextIndex Then
                    Do While NextIndex < ListLoop AndAlso DrawPointList.Count <> 2
                        DrawPointList.RemoveAt(0)
                        DrawPoint = DrawPointList(0)
                        NextIndex = GetProfileIndex(DrawPoint.X)
                    Loop
                End If
            Next
        ElseIf DrawPointList.Count = 1 Then
            DrawPoint = DrawPointList(0)
            CurrentIndex = GetProfileIndex(DrawPoint.X)
            DrawPoint = DrawPointList(0)
            ReplaceValue = GetRealValueY(DrawPoint.Y)
            HashList.Add(CurrentIndex, Math.Round(ReplaceValue, 2))
        End If

        DrawPointList.Clear()

        Dim Min, Max As Double

        ' Writes the current range back unchanged, which recomputes DiffValue from MaxValue and
        ' MinValue before listeners receive the values.
        Min = GetMin()
        Max = GetMax()
        OverwriteMaxMin(Max, Min)

        RaiseEvent DrawCompleted(HashList)

    End Sub

    ''' <summary>
    ''' Returns the pen for the first matching gas category in the order oxygen, air, nitrox,
    ''' trimix, and the normal profile pen otherwise. TankID must be a key of TankList, because
    ''' Dictionary.Item throws KeyNotFoundException for a missing key.
    ''' </summary>
    Private Function GetProfilePen(ByVal TankID As Integer) As Pen
        If m_TankList.Item(TankID).IsOxygen() Then
            Return ProfilePenO2
        ElseIf m_TankList.Item(TankID).IsAir() Then
            Return ProfilePenAir
        ElseIf m_TankList.Item(TankID).IsNitrox() Then
            Return ProfilePenNitrox
        ElseIf m_TankList.Item(TankID).IsTrimix() Then
            Return ProfilePenTrimix
        Else
            Return ProfilePen
        End If
    End Function

#End Region

End Class
End Namespace
