Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

Namespace Alrevo.Controls
	Public Class NavigationPanel

		''' <summary>
		''' The "" default matches what Clear writes back, so a cleared panel equals a new one.
		''' </summary>
		Public Shared ReadOnly TargetProperty As DependencyProperty = DependencyProperty.Register("Target", GetType(String), GetType(NavigationPanel), New PropertyMetadata(""))
		''' <summary>
		''' Gets or sets the value assigned to the Target property.
		''' </summary>
		Public Property Target() As String
			Get
				Return GetValue(TargetProperty)
			End Get
			Set(ByVal value As String)
				SetValue(TargetProperty, value)
			End Set
		End Property
		Public Shared ReadOnly LatProperty As DependencyProperty = DependencyProperty.Register("Lat", GetType(String), GetType(NavigationPanel), New PropertyMetadata(""))
		''' <summary>
		''' Gets or sets the value assigned to the Lat property.
		''' </summary>
		Public Property Lat() As String
			Get
				Return GetValue(LatProperty)
			End Get
			Set(ByVal value As String)
				SetValue(LatProperty, value)
			End Set
		End Property
		Public Shared ReadOnly LonProperty As DependencyProperty = DependencyProperty.Register("Lon", GetType(String), GetType(NavigationPanel), New PropertyMetadata(""))
		''' <summary>
		''' Gets or sets the value assigned to the Lon property.
		''' </summary>
		Public Property Lon() As String
			Get
				Return GetValue(LonProperty)
			End Get
			Set(ByVal value As String)
				SetValue(LonProperty, value)
			End Set
		End Property
		Public Shared ReadOnly AltProperty As DependencyProperty = DependencyProperty.Register("Alt", GetType(String), GetType(NavigationPanel), New PropertyMetadata(""))
		''' <summary>
		''' Gets or sets the value assigned to the Alt property.
		''' </summary>
		Public Property Alt() As String
			Get
				Return GetValue(AltProperty)
			End Get
			Set(ByVal value As String)
				SetValue(AltProperty, value)
			End Set
		End Property
		Public Shared ReadOnly CourseProperty As DependencyProperty = DependencyProperty.Register("Course", GetType(String), GetType(NavigationPanel), New PropertyMetadata(""))
		''' <summary>
		''' Gets or sets the value assigned to the Course property.
		''' </summary>
		Public Property Course() As String
			Get
				Return GetValue(CourseProperty)
			End Get
			Set(ByVal value As String)
				SetValue(CourseProperty, value)
			End Set
		End Property
		Public Shared ReadOnly SpeedProperty As DependencyProperty = DependencyProperty.Register("Speed", GetType(String), GetType(NavigationPanel), New PropertyMetadata(""))
		''' <summary>
		''' Gets or sets the value assigned to the Speed property.
		''' </summary>
		Public Property Speed() As String
			Get
				Return GetValue(SpeedProperty)
			End Get
			Set(ByVal value As String)
				SetValue(SpeedProperty, value)
			End Set
		End Property
		Public Shared ReadOnly DistProperty As DependencyProperty = DependencyProperty.Register("Dist", GetType(String), GetType(NavigationPanel), New PropertyMetadata(""))
		''' <summary>
		''' Gets or sets the value assigned to the Dist property.
		''' </summary>
		Public Property Dist() As String
			Get
				Return GetValue(DistProperty)
			End Get
			Set(ByVal value As String)
				SetValue(DistProperty, value)
			End Set
		End Property
		Public Shared ReadOnly TimeToTargetProperty As DependencyProperty = DependencyProperty.Register("TimeToTarget", GetType(String), GetType(NavigationPanel), New PropertyMetadata(""))
		''' <summary>
		''' Gets or sets the value assigned to the TimeToTarget property.
		''' </summary>
		Public Property TimeToTarget() As String
			Get
				Return GetValue(TimeToTargetProperty)
			End Get
			Set(ByVal value As String)
				SetValue(TimeToTargetProperty, value)
			End Set
		End Property
		Public Shared ReadOnly ETAProperty As DependencyProperty = DependencyProperty.Register("ETA", GetType(String), GetType(NavigationPanel), New PropertyMetadata(""))
		''' <summary>
		''' Gets or sets the value assigned to the ETA property.
		''' </summary>
		Public Property ETA() As String
			Get
				Return GetValue(ETAProperty)
			End Get
			Set(ByVal value As String)
				SetValue(ETAProperty, value)
			End Set
		End Property

		Public Sub New()

			InitializeComponent()

			'Binding Properties
			Dim B As New System.Windows.Data.Binding()
			' An explicit Source ties each field to this panel's own properties, whatever
			' DataContext it inherits.
			B.Source = Me
			B.Path = New PropertyPath("Target")
			lblTarget.SetBinding(TextBlock.TextProperty, B)

			B = New System.Windows.Data.Binding()
			B.Source = Me
			B.Path = New PropertyPath("Lat")
			txtLat.SetBinding(TextBlock.TextProperty, B)

			B = New System.Windows.Data.Binding()
			B.Source = Me
			B.Path = New PropertyPath("Lon")
			txtLon.SetBinding(TextBlock.TextProperty, B)

			B = New System.Windows.Data.Binding()
			B.Source = Me
			B.Path = New PropertyPath("Alt")
			txtAlt.SetBinding(TextBlock.TextProperty, B)

			B = New System.Windows.Data.Binding()
			B.Source = Me
			B.Path = New PropertyPath("Course")
			txtCourse.SetBinding(TextBlock.TextProperty, B)

			B = New System.Windows.Data.Binding()
			B.Source = Me
			B.Path = New PropertyPath("Speed")
			txtSpeed.SetBinding(TextBlock.TextProperty, B)

			B = New System.Windows.Data.Binding()
			B.Source = Me
			B.Path = New PropertyPath("Dist")
			txtDist.SetBinding(TextBlock.TextProperty, B)

			B = New System.Windows.Data.Binding()
			B.Source = Me
			B.Path = New PropertyPath("TimeToTarget")
			txtTime.SetBinding(TextBlock.TextProperty, B)

			B = New System.Windows.Data.Binding()
			B.Source = Me
			B.Path = New PropertyPath("ETA")
			txtETA.SetBinding(TextBlock.TextProperty, B)

		End Sub

		''' <summary>
		''' Clear all Values
		''' </summary>
		Public Sub Clear()
			Me.Target = ""
			Me.Lat = ""
			Me.Lon = ""
			Me.Alt = ""
			Me.Course = ""
			Me.Speed = ""
			Me.Dist = ""
			Me.TimeToTarget = ""
			Me.ETA = ""
		End Sub
		''' <summary>
		''' Only the captions from altitude to ETA are loaded here. lblTarget, lblLat and lblLon are
		''' not touched. Call this again after the language changes.
		''' </summary>
		Public Sub Translate()
			With lngDLL
				lblAlt.Text = .LoadText(5324)
				lblCourse.Text = .LoadText(5325)
				lblSpeed.Text = .LoadText(5326)
				lblDist.Text = .LoadText(5327)
				lblTime.Text = .LoadText(5328)
				lblETA.Text = .LoadText(5329)
			End With

		End Sub

	End Class
	Public Class NavListBoxItem
		Property ID As Integer = -1
		Property Icon As ImageSource = Nothing
		Property Label As String = ""
		Property Tag As Object = Nothing
		Public Sub New()

		End Sub
		''' <summary>
		''' ID stays -1 and Tag stays Nothing unless the caller sets them.
		''' </summary>
		Public Sub New(ByVal pIcon As ImageSource, ByVal pLabel As String)
			Icon = pIcon
			Label = pLabel
			Tag = Nothing
		End Sub
	End Class
	Public Class PopupContentControl
		Inherits ContentControl

		''' <summary>
		''' Invert holds the last detected side, so InvertPlacement can report changes only.
		''' </summary>
		Private Invert As Boolean = False
		''' <summary>
		''' Offset is added after centring, so 0 keeps the popup centred on the target.
		''' </summary>
		Property Offset As Double = 0


		Public Sub New()
			MyBase.New()
		End Sub

		Private Sub PopupContentControl_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
			If Not ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then
				' Parent must be a Popup or Nothing. CType throws InvalidCastException for any
				' other parent type.
				Dim parentPopup As Popup = CType(Parent, Popup)

				If parentPopup IsNot Nothing Then
					AddHandler parentPopup.Opened, AddressOf Popup_Opened
				End If
			End If
		End Sub

		Private Sub PopupContentControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		End Sub
		Private Sub PopupContentControl_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
			' Layout is forced first so that ActualWidth, ActualHeight and TranslatePoint reflect
			' the new size before placement is recomputed.
			Me.UpdateLayout()
			' The result is ignored here because a size change always needs a re-layout. The call
			' is still made so that Invert is refreshed first.
			InvertPlacement()
			SetupLayout()
		End Sub

		Private Sub Popup_Opened(sender As Object, e As EventArgs)
			' On open, the arrow and offsets are only redone when the detected side differs from
			' the last one.
			If InvertPlacement() Then
				SetupLayout()
			End If
		End Sub

		Private Function InvertPlacement() As Boolean
			'check to see if there's a parent Popup that we need special handling for
			If TypeOf Parent Is Popup Then
				Dim parentPopup As Popup = DirectCast(Parent, Popup)
				'Get the X/Y location of this control's position relative to the parent Popup
				Dim locationFromParentPopup As Point = TranslatePoint(New Point(0, 0), parentPopup.PlacementTarget)
				'Get the current drop direction
				Dim requestInvert As Boolean
				' Any other placement mode leaves requestInvert False, which clears a previous
				' inversion.
				Select Case parentPopup.Placement
					Case PlacementMode.Left
						requestInvert = locationFromParentPopup.X > 0
					Case PlacementMode.Top
						requestInvert = locationFromParentPopup.Y > 0
					Case PlacementMode.Right
						requestInvert = locationFromParentPopup.X < 0
					Case PlacementMode.Bottom
						requestInvert = locationFromParentPopup.Y < 0
				End Select
				'check to see if the drop direction changed
				If requestInvert <> Invert Then
					Invert = requestInvert
					Return True
				End If
			End If
			Return False
		End Function

		''' <summary>
		''' Setup the Layout of the Popup
		''' </summary>
		Sub SetupLayout()


			' Any arrow missing from the template comes back as Nothing and is skipped by the
			' checks below.
			Dim leftA As Shapes.Polygon = Me.Template.FindName("LeftArrow", Me)
			Dim topA As Shapes.Polygon = Me.Template.FindName("TopArrow", Me)
			Dim rightA As Shapes.Polygon = Me.Template.FindName("RightArrow", Me)
			Dim bottomA As Shapes.Polygon = Me.Template.FindName("BottomArrow", Me)

			'First Hide All Arrows
			If leftA IsNot Nothing Then leftA.Visibility = Visibility.Collapsed
			If topA IsNot Nothing Then topA.Visibility = Visibility.Collapsed
			If rightA IsNot Nothing Then rightA.Visibility = Visibility.Collapsed
			If bottomA IsNot Nothing Then bottomA.Visibility = Visibility.Collapsed

			' This is an exact type match, so a subclass of Popup gets no arrow or offsets.
			' InvertPlacement accepts subclasses through TypeOf.
			If Me.Parent IsNot Nothing AndAlso Me.Parent.GetType Is GetType(System.Windows.Controls.Primitives.Popup) Then
				Dim p As System.Windows.Controls.Primitives.Popup = Me.Parent

				'check to see that placement is handled by this function
				Select Case p.Placement
					Case PlacementMode.Absolute
						' Not handled here. Listed first because a masked case below can equal zero.
					' The And turns Invert into -1 or 0, so only one mode in each pair can match.
					' With Invert False, Left shows the right arrow. With Invert True, Right shows
					' it instead. The arrow always faces the side the target is actually on.
					Case PlacementMode.Left And Not Invert, PlacementMode.Right And Invert
						If rightA IsNot Nothing Then rightA.Visibility = Visibility.Visible
						' This centres the popup along the target's edge, then shifts it by
						' Offset. For example, a target 40 high and a popup 100 high give 20 - 50
						' = -30, plus Offset.
						If p.PlacementTarget IsNot Nothing Then p.VerticalOffset = (DirectCast(p.PlacementTarget, FrameworkElement).ActualHeight / 2 - Me.ActualHeight / 2) + Offset
						' The Left/Top cases shift by +5, and the Right/Bottom cases by -5 as the
						' mirror.
						p.HorizontalOffset = 5

					Case PlacementMode.Top And Not Invert, PlacementMode.Bottom And Invert
						If bottomA IsNot Nothing Then bottomA.Visibility = Visibility.Visible
						If p.PlacementTarget IsNot Nothing Then p.HorizontalOffset = (DirectCast(p.PlacementTarget, FrameworkElement).ActualWidth / 2 - Me.ActualWidth / 2) + Offset
						p.VerticalOffset = 5

					Case PlacementMode.Right And Not Invert, PlacementMode.Left And Invert
						If leftA IsNot Nothing Then leftA.Visibility = Visibility.Visible
						If p.PlacementTarget IsNot Nothing Then p.VerticalOffset = (DirectCast(p.PlacementTarget, FrameworkElement).ActualHeight / 2 - Me.ActualHeight / 2) + Offset
						p.HorizontalOffset = -5

					Case PlacementMode.Bottom And Not Invert, PlacementMode.Top And Invert
						If topA IsNot Nothing Then topA.Visibility = Visibility.Visible
						If p.PlacementTarget IsNot Nothing Then p.HorizontalOffset = (DirectCast(p.PlacementTarget, FrameworkElement).ActualWidth / 2 - Me.ActualWidth / 2) + Offset
						p.VerticalOffset = -5

				End Select
			End If
		End Sub
	End Class
End Namespace
