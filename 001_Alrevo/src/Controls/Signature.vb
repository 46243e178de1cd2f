Imports System.Globalization
Imports System.Windows
Imports System.Windows.Media

Namespace Alrevo.Controls
''' <summary>
''' Class for input of a customized signature.
''' </summary>
Public Class Signature
    Inherits FrameworkElement

#Region "Fields"
    'Following fields are used to compact the signature string
    '255 Y 6 Y 222 X 200 Y 210 X 255 Y
    'This translates as follows:
    '255 -> stroke end. Next point starts a new stroke
    '6 Y 222 X -> next point (6,222)
    '200 Y 210 X -> next point (200,210)
    '255 Y -> stroke end
    'Stroke end points (Marking the end of one stroke and the beginning of a new one) are always put as 255 Y.
    'If the 255 is in the X position the point is a regular point.

    'Example:
    '55 Y 28 X 60 Y 45 X 255 Y 55 Y 28 X 255 Y
    'In this case there are two strokes.
    'The first stroke starts in the point (55,28) and ends in (60,45)
    'The secon stroke only has one point: (55,28)

    Public Event Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
    ''' <summary>
    ''' InnerRec is the largest rectangle with the DefaultSize aspect ratio of 2.1:1 centred in
    ''' OuterRec. All stored coordinates are relative to it, so hit testing and drawing depend on it
    ''' being recomputed on every render.
    ''' </summary>
    Private InnerRec As Rect
    Private OuterRec As Rect
    Private ScaleFacX As Double
    Private ScaleFacY As Double

    Private BorderPen As Pen
    Private SignaturePen As Pen
    Private SignatureBrush As Brush
    Private DefaultFont As New Typeface("Segoe UI")
    Private SignHereBrush As SolidColorBrush
    Private StrokeCounter As Integer
    Private StartPoint As Point
    Private UndoStack As New List(Of String)
    Private UndoStackHighRes As New List(Of String)
    ''' <summary>
    ''' Every high-res string starts with this prefix, and SetFromByteArray relies on it: an array
    ''' whose first two bytes are 255 is taken as high-res.
    ''' </summary>
    Private Const HighResIndicator As String = "FFFF"
#End Region

#Region "Private Vars"
    Private m_IsDrawing As Boolean = False
    Private m_IsFrozen As Boolean
#End Region

#Region "Properties"
    Public Property SignatureString As String = ""
    Public Property SignatureStringHighRes As String = ""
    Public Property SignatureThickness As Double = 2.5
    Public Property Background As Brush = New SolidColorBrush(Colors.Transparent)
    Public Property InnerBackground As Brush = New SolidColorBrush(Colors.White)
    Public Property BackgroundImage As ImageSource
    Public Property ShowBorder As Boolean = True
    Public Property BorderThickness As Double = 1
    Public Property BorderColor As Color = Color.FromArgb(255, 155, 185, 201)
    Public Property ShowSignHere As Boolean = True
    Public Property SignHereText As String = "Please sign here"
    Public Property SignHereColor As Color = Color.FromArgb(200, 155, 185, 201)
    Public Property SignHereFontSize As Double = 16
    Public Property SignatureColor As Color
    Public Property IsDrawingEnabled As Boolean = True
    Public Property DrawHighRes As Boolean = True

    ''' <summary>
    ''' True, if the signature is currently drawn by the user.
    ''' </summary>
    Public ReadOnly Property IsDrawing As Boolean
        Get
            Return m_IsDrawing
        End Get
    End Property

    ''' <summary>
    ''' Returns true, if the signature box is frozen.
    ''' </summary>
    Public ReadOnly Property IsFrozen As Boolean
        Get
            Return m_IsFrozen
        End Get
    End Property

    ''' <summary>
    ''' Returns true, if the signature is stored high resolution
    ''' </summary>
    Public ReadOnly Property IsHighRes As Boolean
        Get
            ' AndAlso binds tighter than OrElse, so this means: a high-res string exists, or no
            ' normal signature exists yet and DrawHighRes is set. A loaded normal-only signature
            ' therefore keeps being extended in normal resolution.
            Return SignatureStringHighRes <> "" OrElse SignatureString = "" AndAlso DrawHighRes
        End Get
    End Property

    Public ReadOnly Property UndoAvailable As Boolean
        Get
            ' A high-res string of length 4 holds only the prefix and no point, which is what Undo
            ' leaves behind after removing the last stroke.
            Return SignatureString.Length > 0 Or SignatureStringHighRes.Length > 4
        End Get
    End Property

    Public ReadOnly Property RedoAvailable As Boolean
        Get
            Return UndoStack.Count > 0 Or UndoStackHighRes.Count > 0
        End Get
    End Property

    Public Shared ReadOnly Property DefaultSize As Size
        Get
            Return New Size(210, 100)
        End Get
    End Property

    Public Shared ReadOnly Property DefaultSizeHighRes As Size
        Get
            Return New Size(2100, 1000)
        End Get
    End Property
#End Region

    Public Sub New()
        InitBrushes()
    End Sub

    Private Sub InitBrushes()
        BorderPen = New Pen(New SolidColorBrush(BorderColor), BorderThickness)
        BorderPen.DashStyle = DashStyles.Dot
        SignaturePen = New Pen(New SolidColorBrush(SignatureColor), SignatureThickness)
        SignatureBrush = New SolidColorBrush(SignatureColor)
        SignHereBrush = New SolidColorBrush(SignHereColor)
    End Sub

    Private Sub Signature_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        OuterRec = New Rect(e.NewSize)
        InvalidateVisual()
    End Sub

    'The following subs are for the mouse and pen input, which sets the signature

    Private Sub Signature_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseDown
        ' Capture is taken even when drawing is disabled so that MouseUp still arrives here to
        ' release it and raise Click.
        CaptureMouse()
        If IsDrawingEnabled Then
            ' In high-res mode both strings are recorded in parallel, so the normal string stays
            ' available for GetByteArray(False). The high-res begin runs first so the prefix
            ' exists before its first point is appended.
            If DrawHighRes AndAlso IsHighRes Then
                BeginSignatureHighRes(e.GetPosition(CType(sender, UIElement)))
                BeginSignature(e.GetPosition(CType(sender, UIElement)))
            Else
                BeginSignature(e.GetPosition(CType(sender, UIElement)))
            End If
        End If
    End Sub

    Private Sub Signature_MouseMove(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseMove
        If IsDrawing Then
            If DrawHighRes AndAlso IsHighRes Then
                AppendSignatureHighRes(e.GetPosition(CType(sender, UIElement)))
                AppendSignature(e.GetPosition(CType(sender, UIElement)))
            Else
                AppendSignature(e.GetPosition(CType(sender, UIElement)))
            End If
            Me.Refresh()
        End If
    End Sub

    Private Sub Signature_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseUp
        If IsDrawing Then
            If DrawHighRes AndAlso IsHighRes Then
                AppendSignatureHighRes(e.GetPosition(CType(sender, UIElement)))
                AppendSignature(e.GetPosition(CType(sender, UIElement)))
                EndSignatureHighRes()
                EndSignature()
            Else
                AppendSignature(e.GetPosition(CType(sender, UIElement)))
                EndSignature()
            End If
            Me.Refresh()
        End If
        If IsMouseCaptured Then
            ReleaseMouseCapture()
            'Only raise click event when signature is active and mouse is released. This is not raised if SetCursor re-enables the signature input. 
            'Otherwise, this would create a click event when the mouse button used for re-enabling the signature input is released.            
            If IsMouseOver AndAlso e.ChangedButton = Input.MouseButton.Left Then RaiseEvent Click(Me, New RoutedEventArgs(e.RoutedEvent))
        End If
    End Sub

    ''' <summary>
    ''' Main drawing routine. This method is responsible for drawing the signature and all its properties.
    ''' </summary>
    Protected Overrides Sub OnRender(gr As DrawingContext)
        MyBase.OnRender(gr)
        DrawSignature(gr)
    End Sub

    ''' <summary>
    ''' Freezes all properties for considerable improvements in performance. After calling this function, further changing of properties is possible but does not effect the drawing until Refresh is called.
    ''' </summary>
    Public Sub Freeze()
        ' Brushes and pens are rebuilt first so that colour and thickness changes made since
        ' construction take effect before they are frozen.
        InitBrushes()
        BorderPen.Freeze()
        Background.Freeze()
        InnerBackground.Freeze()
        SignaturePen.Freeze()
        SignatureBrush.Freeze()
        SignHereBrush.Freeze()
        m_IsFrozen = True
    End Sub

    ''' <summary>
    ''' Refreshes the Signature by calling InvalidateVisual.
    ''' </summary>
    Public Sub Refresh()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Refreshes the Signature by calling InvalidateVisual.
    ''' </summary>
    ''' <param name="FreezeProperties">If True, all properties are frozen by calling Freeze().</param>
    Public Sub Refresh(ByVal FreezeProperties As Boolean)
        If FreezeProperties Then Freeze()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Clears the signature
    ''' </summary>
    Public Sub ClearSignature()
        SignatureString = ""
        SignatureStringHighRes = ""
        UndoStack.Clear()
        UndoStackHighRes.Clear()
    End Sub

    ''' <summary>
    ''' Undoes one signature stroke. If no signature is set, nothing happens.
    ''' </summary>
    Public Sub Undo()
        Dim i As Integer

        If IsHighRes Then
            ' Steps back one 8-character point at a time and stops at index 4 so the prefix is
            ' never removed. i + 4 addresses the Y half of the point at i.
            i = SignatureStringHighRes.Length - 8
            Do While i >= 4
                If IsNewStroke(i + 4, True) Then
                    UndoStackHighRes.Add(SignatureStringHighRes.Substring(i))
                    SignatureStringHighRes = SignatureStringHighRes.Substring(0, i)
                    Exit Do
                End If
                i -= 8
            Loop
        End If

        ' Steps back one 4-character point at a time. i + 2 is the Y byte of the point at i.
        ' Everything from the last stroke start to the end moves onto UndoStack.
        i = SignatureString.Length - 4
        Do While i >= 0
            If IsNewStroke(i + 2, False) Then
                UndoStack.Add(SignatureString.Substring(i))
                SignatureString = SignatureString.Substring(0, i)
                Exit Sub
            End If
            i -= 4
        Loop
    End Sub

    ''' <summary>
    ''' Redoes one signature stroke. If nothing to redo, nothing happens.
    ''' </summary>
    Public Sub Redo()
        ' After ClearSignature the high-res string is empty, so high-res strokes are only restored
        ' while the prefix is still present.
        If UndoStackHighRes.Count > 0 AndAlso IsHighRes AndAlso SignatureStringHighRes.StartsWith(HighResIndicator) Then
            SignatureStringHighRes &= UndoStackHighRes(UndoStackHighRes.Count - 1)
            UndoStackHighRes.RemoveAt(UndoStackHighRes.Count - 1)
        End If
        If UndoStack.Count > 0 Then
            SignatureString &= UndoStack(UndoStack.Count - 1)
            UndoStack.RemoveAt(UndoStack.Count - 1)
        End If
    End Sub

    ''' <summary>
    ''' Renders the signature including background, border etc. to a bitmap. The size of bitmap corresponds to the current size of the signature.
    ''' </summary>
    ''' <remarks>Same as calling GetBitmap(New Size(ActualWidth, ActualHeight)).</remarks>
    Public Function GetBitmap() As Media.Imaging.BitmapSource
        Return GetBitmap(New Size(ActualWidth, ActualHeight))
    End Function

    ''' <summary>
    ''' Renders the signature including background, border etc. to a bitmap of dimensions BitmapSize. The Signature is scaled accordingly.
    ''' </summary>
    Public Function GetBitmap(ByVal BitmapSize As Size) As Media.Imaging.BitmapSource
        Dim dvis As New DrawingVisual
        Dim dcon As DrawingContext = dvis.RenderOpen

        Dim dpi As Size =
            Alrevo.Tools.Graphic.GetDPI(Me)

        Dim BitM As New Media.Imaging.RenderTargetBitmap(CInt(BitmapSize.Width), CInt(BitmapSize.Height), dpi.Width, dpi.Height, Media.PixelFormats.Default)

        'renders the signature into dvis 
        Dim tmpR As Rect = OuterRec
        Dim tmpInner As Rect = InnerRec
        ' OuterRec is swapped temporarily because DrawSignature derives InnerRec and the scale
        ' factors from it. The control's own OuterRec and InnerRec are put back right after.
        OuterRec = New Rect(BitmapSize)
        DrawSignature(dcon)
        OuterRec = tmpR
        InnerRec = tmpInner
        dcon.Close()

        'renders dvis to BitM
        BitM.Render(dvis)
        Return BitM
    End Function

    Public Function GetByteArray(ByVal HighRes As Boolean) As Byte()
        ' Falls back to the normal string when the high-res one holds no point beyond its prefix.
        If HighRes AndAlso SignatureStringHighRes.Length > 4 Then
            Return Converter.Binary.HexStringToByteArray2(SignatureStringHighRes)
        Else
            Return Converter.Binary.HexStringToByteArray2(SignatureString)
        End If
    End Function

    Public Sub SetFromByteArray(ByVal Arr As Byte())
        If Arr.Length > 2 Then
            ' Arrays of two bytes or fewer are ignored. A high-res array replaces only the high-res
            ' string; a normal array also drops the high-res string and the undo stacks.
            If Arr(0) = 255 And Arr(1) = 255 Then
                SignatureStringHighRes = BitConverter.ToString(Arr).Replace("-", "")
            Else
                SignatureString = BitConverter.ToString(Arr).Replace("-", "")
                SignatureStringHighRes = ""
                UndoStack.Clear()
                UndoStackHighRes.Clear()
            End If
        End If
    End Sub

#Region "Private methods"

    Private Sub BeginSignature(ByVal NewPoint As Point)
        If InnerRec.Contains(NewPoint) And IsDrawingEnabled Then
            StrokeCounter = 0
            StartPoint = NewPoint
            m_IsDrawing = True
            CalculateScaleFactor()
            Dim TmpPoint As New Point
            TmpPoint.X = (NewPoint.X - InnerRec.X) / ScaleFacX
            ' Start points carry Y + 128, which marks them as stroke starts. Example: InnerRec
            ' 420x200 gives a scale of 2, so a click at (100,50) inside it is stored as (50,153),
            ' written "3299".
            TmpPoint.Y = (NewPoint.Y - InnerRec.Y) / ScaleFacY + 128
            AppendPoint(TmpPoint)
        End If
    End Sub

    Private Sub BeginSignatureHighRes(ByVal NewPoint As Point)
        If InnerRec.Contains(NewPoint) And IsDrawingEnabled Then
            StrokeCounter = 0
            StartPoint = NewPoint
            m_IsDrawing = True
            CalculateScaleFactorHighRes()
            Dim TmpPoint As New Point
            TmpPoint.X = (NewPoint.X - InnerRec.X) / ScaleFacX
            ' Same scheme with an offset of 1280. Regular Y values stay at or below 1000, so
            ' anything above 1279 is a stroke start.
            TmpPoint.Y = (NewPoint.Y - InnerRec.Y) / ScaleFacY + 1280
            ' The prefix is written only once, before the very first high-res point.
            If SignatureStringHighRes = "" Then SignatureStringHighRes = HighResIndicator
            AppendPointHighRes(TmpPoint)
        End If
    End Sub

    Private Sub AppendSignature(ByVal NewPoint As Point)
        ' Points outside InnerRec are dropped, which keeps X at or below 210 and Y at or below 100
        ' so each value fits in two hex digits.
        If InnerRec.Contains(NewPoint) And IsDrawingEnabled And m_IsDrawing Then
            StrokeCounter += 1
            CalculateScaleFactor()
            Dim TmpPoint As New Point
            TmpPoint.X = (NewPoint.X - InnerRec.X) / ScaleFacX
            TmpPoint.Y = (NewPoint.Y - InnerRec.Y) / ScaleFacY
            AppendPoint(TmpPoint)
        End If
    End Sub

    Private Sub AppendSignatureHighRes(ByVal NewPoint As Point)
        If InnerRec.Contains(NewPoint) And IsDrawingEnabled And m_IsDrawing Then
            StrokeCounter += 1
            CalculateScaleFactorHighRes()
            Dim TmpPoint As New Point
            TmpPoint.X = (NewPoint.X - InnerRec.X) / ScaleFacX
            TmpPoint.Y = (NewPoint.Y - InnerRec.Y) / ScaleFacY
            AppendPointHighRes(TmpPoint)
        End If
    End Sub

    Private Sub EndSignature()
        StrokeCounter = 0
        m_IsDrawing = False
    End Sub

    Private Sub EndSignatureHighRes()
        StrokeCounter = 0
        m_IsDrawing = False
    End Sub

    'Here's where the rendering happens:

    Private Sub DrawSignature(ByVal gr As DrawingContext)
        Dim ARA1, ARA2 As Double

        'calculates the clientrect:
        ARA1 = OuterRec.Width / OuterRec.Height
        ' DefaultSize gives 2.1. Example: with OuterRec 300x200, 1.5 < 2.1, so InnerRec becomes
        ' 300x142.9 and is shifted down by 28.6.
        ARA2 = DefaultSize.Width / DefaultSize.Height

        If ARA1 < ARA2 Then 'wider
            InnerRec = New Rect(OuterRec.X, OuterRec.Y, OuterRec.Width, OuterRec.Width / ARA2)
            InnerRec.Y = OuterRec.Y + OuterRec.Height / 2 - InnerRec.Height / 2
        Else
            InnerRec = New Rect(OuterRec.X, OuterRec.Y, OuterRec.Height * ARA2, OuterRec.Height)
            InnerRec.X = OuterRec.X + OuterRec.Width / 2 - InnerRec.Width / 2
        End If

        'if the ctrl is too small nothing is rendered
        If InnerRec.Width <= 0 OrElse InnerRec.Height <= 0 Then Exit Sub

        ' Until Freeze has run, brushes and pens are rebuilt on every render so that property
        ' changes take effect. A normal string needs at least two points (8 characters). A
        ' high-res string needs the prefix plus two points (4 + 16 characters).
        If Not IsFrozen Then InitBrushes()
        If SignatureString.Length >= 8 OrElse SignatureStringHighRes.Length >= 20 Then
            DrawBackground(gr)
            DrawBorder(gr)
            DrawSignHere(gr)
            If IsHighRes Then
                DrawSigLineHighRes(gr)
            Else
                DrawSigLine(gr)
            End If
        Else
            DrawBackground(gr)
            DrawBorder(gr)
            DrawSignHere(gr)
        End If
    End Sub

    Private Sub DrawBackground(ByVal gr As DrawingContext)
        'The background brushes are stretched to the complete control
        'and clipped accordingly. 

        'Calculate snapping to device pixels:
        If BorderPen IsNot Nothing Then
            ' The guidelines are offset by half the pen thickness so the border lines snap to
            ' device pixels instead of being blurred across two.
            Dim lineoffset As Double = BorderPen.Thickness / 2
            Dim myGuidelineSet As New GuidelineSet()
            myGuidelineSet.GuidelinesX.Add(InnerRec.Left + lineoffset)
            myGuidelineSet.GuidelinesX.Add(InnerRec.Right + lineoffset)
            myGuidelineSet.GuidelinesY.Add(InnerRec.Top + lineoffset)
            myGuidelineSet.GuidelinesY.Add(InnerRec.Bottom + lineoffset)
            gr.PushGuidelineSet(myGuidelineSet)
        End If

        gr.DrawRectangle(Background, Nothing, OuterRec)
        gr.DrawRectangle(InnerBackground, Nothing, InnerRec)

        If BackgroundImage IsNot Nothing Then
            'Calculate the Image rectangle:
            Dim ImageRec As New Rect
            Dim ARA1, ARA2 As Double
            ARA1 = InnerRec.Width / InnerRec.Height
            ' The image keeps its own aspect ratio and is centred inside InnerRec, using the same
            ' fitting rule as InnerRec inside OuterRec.
            ARA2 = BackgroundImage.Width / BackgroundImage.Height
            If ARA1 < ARA2 Then 'wider
                ImageRec = New Rect(InnerRec.X, InnerRec.Y, InnerRec.Width, InnerRec.Width / ARA2)
                ImageRec.Y = InnerRec.Y + InnerRec.Height / 2 - ImageRec.Height / 2
            Else
                ImageRec = New Rect(InnerRec.X, InnerRec.Y, InnerRec.Height * ARA2, InnerRec.Height)
                ImageRec.X = InnerRec.X + InnerRec.Width / 2 - ImageRec.Width / 2
            End If
            gr.DrawImage(BackgroundImage, ImageRec)
        End If
    End Sub

    Private Sub DrawBorder(ByVal gr As DrawingContext)
        If ShowBorder Then gr.DrawRectangle(Nothing, BorderPen, InnerRec)
    End Sub

    Private Sub DrawSigLine(ByVal gr As DrawingContext)
        Dim X1, X2, Y1, Y2 As Double
        Dim HalfThickness = SignatureThickness * 0.5

        CalculateScaleFactor()
        Dim SigPos = 0

        Dim TmpGeometry As New StreamGeometry()
        Dim TmpContext As StreamGeometryContext = TmpGeometry.Open

        ' Each point takes 4 characters. X1 and X2 are the current point; Y1 and Y2 hold the
        ' previous point.
        While SigPos < SignatureString.Length - 3 'X1 Y1: TextIndex + 3, X2 Y2: X1Y1+2
            X1 = Convert.ToByte(SignatureString.Substring(SigPos, 2), 16)
            X2 = Convert.ToByte(SignatureString.Substring(SigPos + 2, 2), 16)
            ' A Y value above 127 starts a new figure. The 128 offset is removed before use, and
            ' the figure is neither filled nor closed.
            If X2 > 127 Then
                Y1 = X1
                Y2 = X2 - 128
                ' ScaleFacX scales both axes; it is the smaller of the two factors, so the drawing
                ' keeps its aspect ratio.
                Dim PathStartPoint As New Point(Y1 * ScaleFacX + InnerRec.X, Y2 * ScaleFacX + InnerRec.Y)
                TmpContext.BeginFigure(PathStartPoint, False, False)
            Else
                Dim PathPoint As New Point(Y1 * ScaleFacX + InnerRec.X, Y2 * ScaleFacX + InnerRec.Y)
                Dim NewPoint As New Point(X1 * ScaleFacX + InnerRec.X, X2 * ScaleFacX + InnerRec.Y)
                ' A click without movement stores the start point plus the same point again from
                ' MouseUp. Such a zero-length stroke is drawn as a dot, since a line of zero
                ' length would not be visible.
                If PathPoint = NewPoint Then
                    ' SigPos - 2 is the Y byte of the previous point and SigPos + 6 that of the
                    ' next one. This relies on the string beginning with a stroke start, so the
                    ' previous point exists.
                    If IsNewStroke(SigPos - 2, False) Then                          'if true, this line is a single point
                        If SigPos = SignatureString.Length - 4 OrElse IsNewStroke(SigPos + 6, False) Then        'if true the line point is at the end of the sig
                            gr.DrawEllipse(SignatureBrush, SignaturePen, PathPoint, HalfThickness, HalfThickness)
                            Y1 = X1
                            Y2 = X2
                            SigPos += 4
                            Continue While
                        End If
                    End If
                End If
                TmpContext.LineTo(NewPoint, True, True)
                Y1 = X1
                Y2 = X2
            End If
            SigPos += 4
        End While
        TmpContext.Close()
        gr.DrawGeometry(Nothing, SignaturePen, TmpGeometry)
    End Sub

    Private Sub DrawSigLineHighRes(ByVal gr As DrawingContext)
        Dim X1, X2, Y1, Y2 As Double
        Dim HalfThickness = SignatureThickness * 0.5

        CalculateScaleFactorHighRes()
        ' Starts at 4 to skip the prefix. Each high-res point takes 8 characters.
        Dim SigPos As Integer = 4

        Dim TmpGeometry As New StreamGeometry()
        Dim TmpContext As StreamGeometryContext = TmpGeometry.Open

        While SigPos < SignatureStringHighRes.Length - 7
            X1 = Convert.ToUInt16(SignatureStringHighRes.Substring(SigPos, 4), 16)
            X2 = Convert.ToUInt16(SignatureStringHighRes.Substring(SigPos + 4, 4), 16)
            If X2 > 1279 Then
                Y1 = X1
                Y2 = X2 - 1280
                Dim PathStartPoint As New Point(Y1 * ScaleFacX + InnerRec.X, Y2 * ScaleFacX + InnerRec.Y)
                TmpContext.BeginFigure(PathStartPoint, False, False)
            Else
                Dim PathPoint As New Point(Y1 * ScaleFacX + InnerRec.X, Y2 * ScaleFacX + InnerRec.Y)
                Dim NewPoint As New Point(X1 * ScaleFacX + InnerRec.X, X2 * ScaleFacX + InnerRec.Y)
                If PathPoint = NewPoint Then
                    ' SigPos - 4 is the Y half of the previous point and SigPos + 12 that of the
                    ' next one.
                    If IsNewStroke(SigPos - 4, True) Then           'if true, this line is a single point
                        If SigPos = SignatureStringHighRes.Length - 8 OrElse IsNewStroke(SigPos + 12, True) Then        'if true the line point is at the end of the sig
                            gr.DrawEllipse(SignatureBrush, SignaturePen, PathPoint, HalfThickness, HalfThickness)
                            Y1 = X1
                            Y2 = X2
                            SigPos += 8
                            Continue While
                        End If
                    End If
                End If
                TmpContext.LineTo(NewPoint, True, True)
                Y1 = X1
                Y2 = X2
            End If
            SigPos += 8
        End While
        TmpContext.Close()
        gr.DrawGeometry(Nothing, SignaturePen, TmpGeometry)
    End Sub

    Private Sub DrawSignHere(ByVal gr As DrawingContext)
        If SignHereText <> "" And ShowSignHere Then
            Dim TextPos As New Point(0, 0)
            Dim TextBlock As New FormattedText(SignHereText, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, DefaultFont, SignHereFontSize, SignHereBrush, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
            TextBlock.MaxTextWidth = InnerRec.Width
            TextBlock.MaxTextHeight = InnerRec.Height
            TextBlock.TextAlignment = TextAlignment.Center
            TextPos.X = InnerRec.X
            ' The text is centred vertically by hand. Horizontal centring comes from MaxTextWidth
            ' together with centre alignment starting at InnerRec.X.
            TextPos.Y = InnerRec.Height / 2 + InnerRec.Y - TextBlock.Height / 2
            gr.DrawText(TextBlock, TextPos)
        End If
    End Sub

    Private Sub CalculateScaleFactor()
        'calculates the scalefactors
        ScaleFacX = InnerRec.Width / DefaultSize.Width
        ScaleFacY = InnerRec.Height / DefaultSize.Height

        ' InnerRec already has the default aspect ratio, so both factors are nearly equal. Taking
        ' the smaller one keeps scaled points inside InnerRec.
        If ScaleFacY < ScaleFacX Then ScaleFacX = ScaleFacY
    End Sub

    Private Sub CalculateScaleFactorHighRes()
        'calculates the scalefactors
        ScaleFacX = InnerRec.Width / DefaultSizeHighRes.Width
        ScaleFacY = InnerRec.Height / DefaultSizeHighRes.Height

        If ScaleFacY < ScaleFacX Then ScaleFacX = ScaleFacY
    End Sub

    Private Sub AppendPoint(ByVal NewPoint As Point)
        ' Hex rounds the coordinate to a whole number. Padding to two digits keeps every point
        ' exactly 4 characters long, which all offset arithmetic here depends on.
        SignatureString &= Hex(NewPoint.X).PadLeft(2, "0"c) & Hex(NewPoint.Y).PadLeft(2, "0"c)
    End Sub

    Private Sub AppendPointHighRes(ByVal NewPoint As Point)
        ' Values reach at most 2100 for X and 2280 for a start Y, so four hex digits always
        ' suffice.
        SignatureStringHighRes &= Hex(NewPoint.X).PadLeft(4, "0"c) & Hex(NewPoint.Y).PadLeft(4, "0"c)
    End Sub

    ''' <summary>
    ''' Returns True, if the point at SigPos is a start point of a new stroke. 
    ''' </summary>
    Private Function IsNewStroke(ByVal SigPos As Integer, ByVal HighRes As Boolean) As Boolean
        If HighRes Then
            ' Values above 1279 or 127 can only come from the start-point offsets, since regular
            ' coordinates stay within DefaultSizeHighRes or DefaultSize.
            Return Convert.ToUInt16(SignatureStringHighRes.Substring(SigPos, 4), 16) > 1279
        Else
            Return Convert.ToByte(SignatureString.Substring(SigPos, 2), 16) > 127
        End If
    End Function

#End Region

End Class
End Namespace
