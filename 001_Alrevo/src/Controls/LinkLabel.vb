' Makes a TextBlock behave like a hyperlink: it uses the blue resource brush, is underlined with a
' hand cursor on hover, is darkened while pressed and raises Click on mouse-up. The full text is
' kept in OrgText, and on every size or text change SetTextTrim shortens it with an ellipsis at
' the start or in the middle until it fits. With TrimEnd, or when TextTrimming is None, the text
' is left to the TextBlock's own trimming.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Namespace Alrevo.Controls
<DefaultEvent("Click")>
Public Class LinkLabel
	Inherits TextBlock

	Public Event Click(sender As Object, e As RoutedEventArgs)

	Public Enum eTrimType
		TrimEnd
		TrimStart
		TrimCenter
	End Enum

	''' <summary>
	''' A default TextDecoration draws an underline; this one instance is added on enter and removed
	''' on leave.
	''' </summary>
	Dim td As New TextDecoration()
	Dim br1 As SolidColorBrush
	Dim br2 As SolidColorBrush

	''' <summary>
	''' Trimming always starts again from this full text, never from a string that was already
	''' shortened.
	''' </summary>
	Dim OrgText As String = ""

	Public Sub New()
		br1 = DirectCast(System.Windows.Application.Current.Resources("BlueTextBrush"), SolidColorBrush)

		Me.Foreground = br1
	End Sub
	Private m_TrimType As eTrimType = eTrimType.TrimEnd

	''' <summary>
	''' Gets or sets whether text should be trimmed
	''' </summary>
	Public Property TrimType As eTrimType
		Get
			Return m_TrimType
		End Get
		Set(value As eTrimType)
			m_TrimType = value
			SetTextTrim()
		End Set
	End Property

	''' <summary>
	''' Gets or sets the text shown in the control
	''' </summary>
	Public Shadows Property Text As String
		Get
			Return MyBase.Text
		End Get
		Set(value As String)
			MyBase.Text = value
			OrgText = MyBase.Text
			SetTextTrim()
		End Set
	End Property

	Private Sub LinkLabel_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
		OrgText = MyBase.Text
	End Sub

	Private Sub LinkLabel_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
		SetTextTrim()
	End Sub

	Private Sub LinkLabel_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseEnter
		' The current brush is saved so that leave and mouse-up restore it; the cast needs a
		' SolidColorBrush foreground.
		br1 = DirectCast(Foreground, SolidColorBrush)
		TextDecorations.Add(td)
		Me.Cursor = Input.Cursors.Hand
	End Sub

	Private Sub LinkLabel_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseLeave
		Me.Foreground = br1
		TextDecorations.Remove(td)
		Me.Cursor = Input.Cursors.Arrow
	End Sub

	Private Sub LinkLabel_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseDown
		br1 = DirectCast(Foreground, SolidColorBrush)
		Dim cl As Color = br1.Color
		' Each colour channel is scaled by 0.7 and alpha is kept; for example 255 gives 178.5,
		' which CByte rounds to 178.
		cl.R = CByte(cl.R * 0.7)
		cl.G = CByte(cl.G * 0.7)
		cl.B = CByte(cl.B * 0.7)

		br2 = New SolidColorBrush(cl)

		Me.Foreground = br2
	End Sub

	Private Sub LinkLabel_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseUp
		Me.Foreground = br1
		' Click is raised on any mouse-up over the control, even when the press started elsewhere.
		RaiseEvent Click(Me, New RoutedEventArgs(e.RoutedEvent))
	End Sub

	Private Sub SetTextTrim()
		Dim OrgTextPart As String
		Dim MiddlePartLen As Single
		Dim sTrimText As String = OrgText
		Dim sWorkText As String = OrgText

		If TextTrimming = TextTrimming.None OrElse TrimType = eTrimType.TrimEnd Then Exit Sub

		Dim frmText As New FormattedText(sWorkText, System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(FontFamily.ToString()), FontSize, Brushes.Black, VisualTreeHelper.GetDpi(Me).PixelsPerDip)

		' With a 5 pixel margin, a full text that fits is restored, which undoes an earlier trim
		' when the control grows.
		If frmText.Width <= (ActualWidth - 5) Then
			MyBase.Text = OrgText
			Exit Sub
		End If

		' Each pass drops one character and measures the result again, until it fits or nothing is
		' left.
		Do Until frmText.Width < (ActualWidth - 5) OrElse sWorkText.Length = 0
			If TrimType = eTrimType.TrimStart Then
				' For example "abcd" becomes "bcd" and is measured as "...bcd".
				sWorkText = sWorkText.Substring(1, sWorkText.Length - 1)
				sTrimText = "..." & sWorkText
			ElseIf TrimType = eTrimType.TrimCenter Then
				' For example "abcdef" has half 3, so it keeps "abc" and "ef", drops "d" and is
				' measured as "abc...ef"; "abcde" drops "c".
				MiddlePartLen = CSng(sWorkText.Length / 2)

				OrgTextPart = sWorkText.Substring(0, CInt(Math.Floor(MiddlePartLen)))
				Dim EndPart As String = sWorkText.Substring(CInt(Math.Floor(MiddlePartLen) + 1), CInt(sWorkText.Length - Math.Floor(MiddlePartLen) - 1))

				sWorkText = OrgTextPart & EndPart
				sTrimText = OrgTextPart & "..." & EndPart
			End If

			frmText = New FormattedText(sTrimText, System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(FontFamily.ToString()), FontSize, Brushes.Black, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
		Loop

		' Only the displayed text is trimmed; OrgText still holds the full string.
		MyBase.Text = sTrimText
	End Sub

End Class
End Namespace
