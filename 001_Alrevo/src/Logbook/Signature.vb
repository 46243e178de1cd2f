Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Alrevo.Logbook
''' <summary>
''' Basic signature component.
''' </summary>
Public Class Signature
	''' <summary>
	''' Letterboxed drawing area with the 2.1 aspect ratio of DefaultSize. DrawSignature and
	''' SetRectangle set it, and every recorded point is measured from it, so nothing is recorded
	''' until one of them has run.
	''' </summary>
	Private InnerRec As Rectangle
	''' <summary>
	''' Pixels per signature unit. After CalculateScaleFactor this holds the smaller of both axis
	''' factors, and drawing uses it for both axes.
	''' </summary>
	Private ScaleFacX As Single
	Private ScaleFacY As Single
	'---counter for signature strokes
	Private StrokeCounter As Integer
	Private StartPoint As Point

	'---signature string: 4 hex digits per point "XXYY" (padded with zeros)
	' a new stroke starts with 128 added to YY (YY >= 80)
	'---hi-res signature string: "FFFF" followed by 8 hex digits per point "XXXXYYYY"
	' a new stroke starts with 1280 added to YYYY

	Private m_SignatureString As String = ""
	Private m_SignatureColor As Color = Color.Black
	Private m_SignatureThickness As Single = 2.5
	Private m_BackColor1 As Color = Color.White
	Private m_BackColor2 As Color = Color.White
	Private m_ShowBorder As Boolean = True
	Private m_BorderThickness As Single = 1
	Private m_BorderColor As Color = Color.FromArgb(155, 185, 201)
	Private m_ShowSignHere As Boolean = True
	Private m_SignHereText As String = "Please sign here"
	Private m_SignHereColor As Color = Color.FromArgb(200, 155, 185, 201)
	Private m_SignHereFont As Font = New Font(SystemFonts.MessageBoxFont.FontFamily, 16)
	Private m_Enabled As Boolean = True
	''' <summary>
	''' True only between a Begin call and an End call; Append calls made outside that span are
	''' ignored.
	''' </summary>
	Private m_IsDrawing As Boolean = False
	''' <summary>
	''' Recorded hi-res X values stay at or below 2100 (hex 834), so this prefix cannot be taken for
	''' a point.
	''' </summary>
	Private Const HighResIndicator As String = "FFFF"
	Private _SignatureStringHighRes As String = ""
	Private _DrawHighRes As Boolean = True
	Public Property SignatureStringHighRes As String
		Get
			Return _SignatureStringHighRes
		End Get
		Set
			_SignatureStringHighRes = Value
		End Set
	End Property
	Public Property DrawHighRes As Boolean
		Get
			Return _DrawHighRes
		End Get
		Set
			_DrawHighRes = Value
		End Set
	End Property
	Public Property SignatureString As String
		Get
			Return m_SignatureString
		End Get
		Set(ByVal value As String)
			m_SignatureString = value
		End Set
	End Property
	Public Property SignatureColor As Color
		Get
			Return m_SignatureColor
		End Get
		Set(ByVal value As Color)
			m_SignatureColor = value
		End Set
	End Property
	Public Property SignatureThickness As Single
		Get
			Return m_SignatureThickness
		End Get
		Set(ByVal value As Single)
			m_SignatureThickness = value
		End Set
	End Property
	Public Property BackColor1 As Color
		Get
			Return m_BackColor1
		End Get
		Set(ByVal value As Color)
			m_BackColor1 = value
		End Set
	End Property
	Public Property BackColor2 As Color
		Get
			Return m_BackColor2
		End Get
		Set(ByVal value As Color)
			m_BackColor2 = value
		End Set
	End Property
	Public Property ShowBorder As Boolean
		Get
			Return m_ShowBorder
		End Get
		Set(ByVal value As Boolean)
			m_ShowBorder = value
		End Set
	End Property
	Public Property BorderThickness As Single
		Get
			Return m_BorderThickness
		End Get
		Set(ByVal value As Single)
			m_BorderThickness = value
		End Set
	End Property
	Public Property BorderColor As Color
		Get
			Return m_BorderColor
		End Get
		Set(ByVal value As Color)
			m_BorderColor = value
		End Set
	End Property
	Public Property ShowSignHere As Boolean
		Get
			Return m_ShowSignHere
		End Get
		Set(ByVal value As Boolean)
			m_ShowSignHere = value
		End Set
	End Property
	Public Property SignHereText As String
		Get
			Return m_SignHereText
		End Get
		Set(ByVal value As String)
			m_SignHereText = value
		End Set
	End Property
	Public Property SignHereColor As Color
		Get
			Return m_SignHereColor
		End Get
		Set(ByVal value As Color)
			m_SignHereColor = value
		End Set
	End Property
	Public Property SignHereFont As Font
		Get
			Return m_SignHereFont
		End Get
		Set(ByVal value As Font)
			m_SignHereFont = value
		End Set
	End Property
	Public Property Enabled As Boolean
		Get
			Return m_Enabled
		End Get
		Set(ByVal value As Boolean)
			m_Enabled = value
		End Set
	End Property
	Public ReadOnly Property IsDrawing As Boolean
		Get
			Return m_IsDrawing
		End Get
	End Property
	Public ReadOnly Property IsHighRes As Boolean
		Get
			' An empty normal string with DrawHighRes set counts as hi-res, so a cleared pad
			' starts recording the next signature in hi-res.
			If (Me.SignatureStringHighRes <> "") OrElse ((Me.SignatureString = "") AndAlso Me.DrawHighRes) Then
				Return True
			End If
			Return False
		End Get
	End Property

	Public Shared ReadOnly Property DefaultSize As Size
		Get
			' Width to height is 2.1, the same ratio as DefaultSizeHighRes, so one InnerRec serves
			' both encodings.
			Return New Size(210, 100)
		End Get
	End Property

	Public Shared ReadOnly Property DefaultSizeHighRes As Size
		Get
			Return New Size(2100, 1000)
		End Get
	End Property

	''' <summary>
	''' Renders the signature to the given Graphics object
	''' with the given rectangle as outer bounds
	''' </summary>
	''' <param name="gr"></param>
	''' <param name="grRec"></param>
	''' <remarks></remarks>
	Public Sub DrawSignature(ByVal gr As Graphics, ByVal grRec As Rectangle)
		' Example: grRec 420x100 has ratio 4.2, wider than 2.1, so InnerRec becomes 210x100,
		' centred at grRec.X + 105.
		Dim targetRatio As Single = grRec.Width / grRec.Height
		Dim originalRatio As Single = DefaultSize.Width / DefaultSize.Height
		If (targetRatio < originalRatio) Then
			' target is higher/narrower than original
			InnerRec = New Rectangle(grRec.X, grRec.Y, grRec.Width, grRec.Width / originalRatio)
			InnerRec.Y = grRec.Y + grRec.Height / 2 - InnerRec.Height / 2
		Else
			' target is flatter/wider than original
			InnerRec = New Rectangle(grRec.X, grRec.Y, grRec.Height * originalRatio, grRec.Height)
			InnerRec.X = grRec.X + grRec.Width / 2 - InnerRec.Width / 2
		End If

		' This guard also keeps the gradient brush in DrawBackground from being built on an empty
		' InnerRec.
		If (InnerRec.Width <= 0 OrElse InnerRec.Height <= 0) Then
			' no valid drawing area
			Exit Sub
		End If

		' set quality
		gr.SmoothingMode = SmoothingMode.HighQuality

		' 8 characters are two normal points; 20 are the "FFFF" prefix plus two hi-res points.
		' Below both, no stroke is drawn.
		If (m_SignatureString.Length < 8 AndAlso SignatureStringHighRes.Length < 20) Then
			'---render background and signature rect only
			DrawBackground(gr)
			DrawFrame(gr)
			DrawSignHere(gr)
		Else
			'---render all the components
			DrawBackground(gr)
			DrawFrame(gr)
			' The hint is drawn before the strokes, so the strokes paint over it.
			DrawSignHere(gr)
			If Me.IsHighRes Then
				Me.DrawSigLineHighRes(gr)
			Else
				DrawSigLine(gr)
			End If
		End If
	End Sub

	''' <summary>
	''' Clears the signature (e.g. when "Clear" button is clicked)
	''' </summary>
	''' <remarks></remarks>
	Public Sub ClearSignature()
		m_SignatureString = ""
		' With both strings empty, IsHighRes follows DrawHighRes again.
		SignatureStringHighRes = ""
	End Sub

	''' <summary>
	''' Notify the signature component that a new signature part should be started.
	''' Scale the arguments to Signature space.
	''' </summary>
	''' <param name="NewPoint"></param>
	''' <remarks></remarks>
	Public Sub BeginSignature(ByVal NewPoint As Point)
		'---start new signature if mouse is inside the component
		If (InnerRec.Contains(NewPoint) And m_Enabled = True) Then
			' reset the counter for the new signature part
			StrokeCounter = 0

			StartPoint = NewPoint
			m_IsDrawing = True

			'---recalc signature space (which is 210x100 for now)
			CalculateScaleFactor()
		Else
			Exit Sub
		End If

		' add new point
		Dim P As Point
		P.X = ((NewPoint.X - InnerRec.X) / ScaleFacX)
		' Adding 128 marks a stroke start. Scaled Y stays within 0..100, so a marked Y is 128..228
		' and still fits two hex digits. Example: (10, 20) gives "0A94".
		P.Y = ((NewPoint.Y - InnerRec.Y) / ScaleFacY) + 128
		AppendPoint(P)
	End Sub

	Public Sub BeginSignatureHighRes(ByVal NewPoint As Point)
		'---start new signature if mouse is inside the component
		If (InnerRec.Contains(NewPoint) And m_Enabled = True) Then
			' reset the counter for the new signature part
			StrokeCounter = 0

			StartPoint = NewPoint
			m_IsDrawing = True

			'---recalc signature space (which is 2100x1000 for hi-res)
			CalculateScaleFactorHighRes()
		Else
			Exit Sub
		End If

		' add new point
		Dim P As Point
		P.X = ((NewPoint.X - InnerRec.X) / ScaleFacX)
		' Same marker at ten times the scale: a Y of 200 is stored as 1480, which is "05C8".
		P.Y = ((NewPoint.Y - InnerRec.Y) / ScaleFacY) + 1280

		' The prefix is written once, before the first point of the first stroke.
		If Me.SignatureStringHighRes = "" Then
			Me.SignatureStringHighRes = HighResIndicator
		End If
		AppendPointHighRes(P)
	End Sub

	''' <summary>
	''' Notify the signature component that a new point has been added to the signature part
	''' </summary>
	''' <param name="NewPoint"></param>
	Public Sub AppendSignature(ByVal NewPoint As Point)
		'---Continue only if the signature has begun first
		If (InnerRec.Contains(NewPoint) And m_Enabled = True And m_IsDrawing = True) Then
			' Increment counter
			StrokeCounter += 1

			' recalc signature space (which is 210x100 for now)
			CalculateScaleFactor()

			' add new point to signature
			Dim P As Point
			P.X = ((NewPoint.X - InnerRec.X) / ScaleFacX)
			' Continuation points carry no marker, so their Y must stay below 128.
			P.Y = ((NewPoint.Y - InnerRec.Y) / ScaleFacY)
			AppendPoint(P)
		Else
			Exit Sub
		End If
	End Sub

	Public Sub AppendSignatureHighRes(ByVal NewPoint As Point)
		'---Continue only if the signature has begun first
		If (InnerRec.Contains(NewPoint) And m_Enabled = True And m_IsDrawing = True) Then
			' Increment counter
			StrokeCounter += 1

			' recalc signature space (which is 2100x1000 for hi-res)
			CalculateScaleFactorHighRes()

			' add new point to signature
			Dim P As Point
			P.X = ((NewPoint.X - InnerRec.X) / ScaleFacX)
			P.Y = ((NewPoint.Y - InnerRec.Y) / ScaleFacY)
			AppendPointHighRes(P)
		Else
			Exit Sub
		End If
	End Sub

	''' <summary>
	''' Notify the signature component that end of a signature part has been reached.
	''' </summary>
	Public Sub EndSignature()
		StrokeCounter = 0
		' Further Append calls are ignored until the next Begin call.
		m_IsDrawing = False
	End Sub

	''' <summary>
	''' Notify the signature component that end of a signature part has been reached.
	''' </summary>
	Public Sub EndSignatureHighRes()
		StrokeCounter = 0
		m_IsDrawing = False
	End Sub

	''' <summary>
	''' Sets the absolute rectangle (for point translation etc.) without drawing anything
	''' </summary>
	''' <param name="grRec"></param>
	Public Sub SetRectangle(ByVal grRec As Rectangle)
		' This must map exactly like DrawSignature, or input points land away from where they are
		' drawn.
		Dim targetRatio As Single = grRec.Width / grRec.Height
		Dim originalRatio As Single = DefaultSize.Width / DefaultSize.Height
		If (targetRatio < originalRatio) Then
			' target is higher/narrower than original
			InnerRec = New Rectangle(grRec.X, grRec.Y, grRec.Width, grRec.Width / originalRatio)
			InnerRec.Y = grRec.Y + grRec.Height / 2 - InnerRec.Height / 2
		Else
			' target is flatter/wider than original
			InnerRec = New Rectangle(grRec.X, grRec.Y, grRec.Height * originalRatio, grRec.Height)
			InnerRec.X = grRec.X + grRec.Width / 2 - InnerRec.Width / 2
		End If
	End Sub

	Private Sub DrawBackground(ByVal gr As Graphics)
		Dim b As LinearGradientBrush
		b = New LinearGradientBrush(InnerRec, m_BackColor1,
									m_BackColor2, LinearGradientMode.Vertical)
		gr.FillRectangle(b, InnerRec)
		b.Dispose()
	End Sub

	Private Sub DrawFrame(ByVal gr As Graphics)
		If (m_ShowBorder = True) Then
			Dim p As Pen
			p = New Pen(m_BorderColor, m_BorderThickness)
			p.DashStyle = DashStyle.Dot
			p.DashPattern = {2, 3}
			' The border is drawn one pixel inside the fill. InnerRec is restored right after
			' because the hint and the strokes use it next.
			InnerRec.Inflate(-1, -1)
			gr.DrawRectangle(p, InnerRec)
			InnerRec.Inflate(1, 1)
			p.Dispose()
		End If
	End Sub

	Private Sub DrawSigLine(ByVal gr As Graphics)
		Dim pl As Pen = New Pen(m_SignatureColor, m_SignatureThickness)
		' Vr1.5
		Dim plb As SolidBrush = New SolidBrush(m_SignatureColor)
		Dim plthick As Single = m_SignatureThickness * 1.5
		' ^^^
		Dim X As Single
		Dim Y As Single
		Dim cX As Single
		Dim cY As Single

		Dim P1 As PointF
		Dim P2 As PointF
		Dim itcPs As List(Of PointF) = New List(Of PointF)()

		'---recalc signature space (which is 210x100 for now)
		CalculateScaleFactor()

		' Steps over whole 4-digit groups; a trailing partial group is skipped.
		For i As Integer = 0 To m_SignatureString.Length - 4 Step 4
			X = Convert.ToByte(m_SignatureString.Substring(i, 2), 16)
			Y = Convert.ToByte(m_SignatureString.Substring(i + 2, 2), 16)
			' check new stroke
			If (Y > 127) Then
				cX = X
				cY = Y - 128
				' Closes the previous stroke. A curve needs at least two points.
				If itcPs.Count > 1 Then
					gr.DrawCurve(pl, itcPs.ToArray())
				End If
				itcPs.Clear()
				' Both axes are scaled by ScaleFacX, so strokes keep their proportions.
				itcPs.Add(New PointF(cX * ScaleFacX + InnerRec.X, cY * ScaleFacX + InnerRec.Y))
				Continue For
			End If
			' scale points
			P1 = New PointF(cX * ScaleFacX + InnerRec.X, cY * ScaleFacX + InnerRec.Y)
			P2 = New PointF(X * ScaleFacX + InnerRec.X, Y * ScaleFacX + InnerRec.Y)
			' Vr1.5 - show point if tap only
			If (P1 = P2 AndAlso IsNewStroke(i - 2) AndAlso (i = m_SignatureString.Length - 4 OrElse IsNewStroke(i + 6))) Then
				' Reached for a tap: the point repeats the stroke start (i - 2 is the previous
				' group's Y), and the group at i + 6 starts a new stroke or none follows. It draws
				' a dot 1.5 times the pen width.
				gr.FillEllipse(plb, P1.X - plthick / 2, P1.Y - plthick / 2, plthick, plthick)
			Else
				itcPs.Add(P2)
			End If
			' ^^^
			cX = X
			cY = Y
		Next
		' The last stroke has no following marker, so it is flushed here.
		If itcPs.Count > 1 Then
			gr.DrawCurve(pl, itcPs.ToArray())
		End If

		pl.Dispose()
		' Vr1.5
		plb.Dispose()
		' ^^^
	End Sub

	Private Sub DrawSigLineHighRes(ByVal gr As Graphics)
		Dim pl As Pen = New Pen(m_SignatureColor, m_SignatureThickness)
		Dim plb As SolidBrush = New SolidBrush(m_SignatureColor)
		Dim plthick As Single = m_SignatureThickness * 1.5
		Dim X As Single
		Dim Y As Single
		Dim cX As Single
		Dim cY As Single
		Dim P1 As PointF
		Dim P2 As PointF
		Dim itcPs As List(Of PointF) = New List(Of PointF)()

		'---recalc signature space (which is 2100x1000 for hi-res)
		CalculateScaleFactorHighRes()

		' FFFF is encoding indicator (hi-res)

		For i As Integer = 4 To SignatureStringHighRes.Length - 8 Step 8
			' Starts at 4 to skip the "FFFF" prefix.
			X = Convert.ToUInt16(Me.SignatureStringHighRes.Substring(i, 4), 16)
			Y = Convert.ToUInt16(Me.SignatureStringHighRes.Substring(i + 4, 4), 16)
			' check new stroke
			If (Y > 1279) Then
				cX = X
				cY = Y - 1280
				If itcPs.Count > 1 Then
					gr.DrawCurve(pl, itcPs.ToArray())
				End If
				itcPs.Clear()
				itcPs.Add(New PointF(cX * ScaleFacX + InnerRec.X, cY * ScaleFacX + InnerRec.Y))
				Continue For
			End If
			' scale points
			P1 = New PointF(cX * ScaleFacX + InnerRec.X, cY * ScaleFacX + InnerRec.Y)
			P2 = New PointF(X * ScaleFacX + InnerRec.X, Y * ScaleFacX + InnerRec.Y)
			' Vr1.5 - show point if tap only
			If (P1 = P2 AndAlso IsNewStroke(i - 4) AndAlso (i = SignatureStringHighRes.Length - 8 OrElse IsNewStroke(i + 12))) Then
				' Same tap test with 8-digit groups: i - 4 is the previous Y and i + 12 the next
				' one.
				gr.FillEllipse(plb, P1.X - plthick / 2, P1.Y - plthick / 2, plthick, plthick)
			Else
				itcPs.Add(P2)
			End If
			' ^^^
			cX = X
			cY = Y
		Next
		If itcPs.Count > 1 Then
			gr.DrawCurve(pl, itcPs.ToArray())
		End If

		pl.Dispose()
		' Vr1.5
		plb.Dispose()
		' ^^^
	End Sub

	Private Sub DrawSignHere(ByVal gr As Graphics)
		If (m_SignHereText = "" Or m_ShowSignHere = False) Then
			Exit Sub
		End If
		Dim sb As SolidBrush = New SolidBrush(m_SignHereColor)

		Dim P As Point
		P = New Point()
		' Centres the hint on InnerRec. The coordinates are converted to whole pixels by the
		' assignment to Point.
		P.X = InnerRec.Width / 2 + InnerRec.X - gr.MeasureString(m_SignHereText, m_SignHereFont).Width / 2
		P.Y = InnerRec.Height / 2 + InnerRec.Y - gr.MeasureString(m_SignHereText, m_SignHereFont).Height / 2
		gr.DrawString(m_SignHereText, m_SignHereFont, sb, P)
		sb.Dispose()
	End Sub

	Private Sub CalculateScaleFactor()
		ScaleFacX = InnerRec.Width / DefaultSize.Width
		ScaleFacY = InnerRec.Height / DefaultSize.Height
		' Use smaller one of both so ratio stays perma
		If ScaleFacY < ScaleFacX Then
			' InnerRec already has the DefaultSize ratio, so the two factors differ only by
			' rounding.
			ScaleFacX = ScaleFacY
		End If
	End Sub

	Private Sub CalculateScaleFactorHighRes()
		ScaleFacX = InnerRec.Width / DefaultSizeHighRes.Width
		ScaleFacY = InnerRec.Height / DefaultSizeHighRes.Height
		' Use smaller one of both so ratio stays perma
		If ScaleFacY < ScaleFacX Then
			ScaleFacX = ScaleFacY
		End If
	End Sub

	Private Sub AppendPoint(ByVal NewPoint As Point)
		' PadLeft only widens to 2 digits, so each value must stay in 0..255 to keep the 4-digit
		' grouping. Example: scale 2 maps a pixel offset of 84 to 42, which is "2A".
		m_SignatureString = m_SignatureString & Hex(NewPoint.X).PadLeft(2, "0"c) & Hex(NewPoint.Y).PadLeft(2, "0"c)
	End Sub

	Private Sub AppendPointHighRes(ByVal NewPoint As Point)
		SignatureStringHighRes = SignatureStringHighRes & Hex(NewPoint.X).PadLeft(4, "0"c) & Hex(NewPoint.Y).PadLeft(4, "0"c)
	End Sub

	Private Function IsNewStroke(ByVal SigPos As Integer) As Boolean
		If Me.IsHighRes Then
			' SigPos is the offset of a group's Y digits, not of the group itself.
			Dim y As Integer = Convert.ToUInt16(Me.SignatureStringHighRes.Substring(SigPos, 4), 16)
			Return (y > 1279)
		Else
			Dim y As Integer = Convert.ToByte(Me.SignatureString.Substring(SigPos, 2), 16)
			Return (y > 127)
		End If
	End Function
End Class
End Namespace
