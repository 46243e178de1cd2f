' Shows one image in a bordered area and offers a popup for choosing, removing or viewing it.
' Pressing and releasing the mouse on the border opens the file dialog at once when no image is
' shown, and otherwise opens the popup below the border. The mouse-up handler stores the target
' Image in the popup's Tag, and the three button handlers read it back from there. Adding or
' removing an image updates the stored file path, the drop shadow and the placeholder label, then
' raises ImageChanged.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Win32
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects
Namespace Alrevo.Controls
Public Class ImagePanel1
	Inherits UserControl

	Public Event ImageChanged(sender As Object, e As RoutedEventArgs)
	Public Property Source() As ImageSource
		Get
			Return imgImage.Source
		End Get
		Set
			' Setting Source directly clears the stored path because the image did not come from a
			' chosen file; ToggleImage then shows the placeholder label only when the new source
			' is Nothing.
			imgImage.Source = value
			m_ImagePath = ""
			ToggleImage()
		End Set
	End Property

	Private m_ImagePath As String = ""
	Public Property ImagePath As String
		Get
			Return m_ImagePath
		End Get
		Set(value As String)
			m_ImagePath = value
		End Set
	End Property

#Region "Dependency properties"
	''' <summary>
	''' Property ShowDropShadowProperty: enables or disables the Drop Shadow
	''' </summary>
	Public Shared ReadOnly ShowDropShadowProperty As DependencyProperty =
		 DependencyProperty.Register("ShowDropShadow", GetType(Boolean), GetType(ImagePanel1),
		 New PropertyMetadata(True, New PropertyChangedCallback(AddressOf OnShowDropShadowPropertyChanged)))

	''' <summary>
	''' Enables or disables DropShadowEffect
	''' </summary>
	Public Property ShowDropShadow() As Boolean
		Get
			Return CType(GetValue(ShowDropShadowProperty), Boolean)
		End Get
		Set
			SetValue(ShowDropShadowProperty, Value)
			If Value = True Then
				' Clearing the local Effect lets any effect from style or markup apply again,
				' rather than creating a shadow here.
				Me.brdImage.ClearValue(FrameworkElement.EffectProperty)
			Else
				Me.brdImage.Effect = Nothing
			End If
		End Set
	End Property
#End Region

	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		m_ImagePath = ""
		' In the designer the application resources are not looked up, so the popup keeps its
		' default style.
		If DesignerProperties.GetIsInDesignMode(Me) Then Return
		popImage.Style = DirectCast(Application.Current.Resources("PopupStyle"), Style)
	End Sub

	Public Sub Translate()
		Dim lng = lngDLL

		btnImageAdd.ToolTip = lng.LoadText(7096)				'TOOL_SELECT_IMAGE
		btnImageRemove.ToolTip = lng.LoadText(18033)				'TOOL_REMOVE_IMAGE
		btnImageView.ToolTip = lng.LoadText(21014)				'TOOL_VIEW_IMAGE
		lblImage.Text = lng.LoadText(2142)				'Choose image

		lng = Nothing
	End Sub

	Public Sub Translate(SelectLabel As String)
		Translate()

		lblImage.Text = SelectLabel
	End Sub

	Private Sub brdStamp_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles brdImage.MouseLeftButtonDown
		brdImage.CaptureMouse()
	End Sub

	Private Sub brdStamp_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles brdImage.MouseLeftButtonUp
		' Only a release that follows a press on this border counts as a click, because only that
		' press captured the mouse.
		If brdImage.IsMouseCaptured = False Then Exit Sub
		brdImage.ReleaseMouseCapture()

		' Each button handler acts on this Tag, so it must be set before the popup or the file
		' dialog is opened.
		popImage.Tag = imgImage
		popImage.PlacementTarget = brdImage
		popImage.Placement = PlacementMode.Bottom
		DirectCast(popImage.Child, PopupContentControl).SetupLayout()

		If (imgImage.Source Is Nothing) Then
			btnImageAdd_Click(Nothing, Nothing)
			' The add handler does not update the label itself, so the label is refreshed here
			' after the dialog closes.
			ToggleImage()
		Else
			popImage.IsOpen = True
		End If
	End Sub

	Private Sub btnImageAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnImageAdd.Click
		' The popup is closed first so it does not stay open above the dialog or the viewer.
		popImage.IsOpen = False

		Dim dlgImage = New OpenFileDialog()
		Dim imgTmp As Image = DirectCast(popImage.Tag, Image)

		dlgImage.Filter = Tools.Graphic.GetImageExtensions()
		dlgImage.FileName = ""
		If (dlgImage.ShowDialog() = True) Then
			Try
				' If loading throws, the path, the shadow and the event are skipped and only the
				' warning message is shown.
				imgTmp.Source = Tools.SystemTools.GetImageFromFile(dlgImage.FileName)
				m_ImagePath = dlgImage.FileName
				' A loaded image turns the shadow off, and removing the image turns it back on.
				ShowDropShadow = False
				RaiseEvent ImageChanged(Me, New RoutedEventArgs())
			Catch ex2 As Exception
				MessageBox.Show(ex2.Message, String.Empty, MessageBoxButton.OK, MessageBoxImage.Warning)
			End Try
		End If
	End Sub

	Private Sub btnImageRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnImageRemove.Click
		popImage.IsOpen = False

		Dim imgTmp As Image = DirectCast(popImage.Tag, Image)

		imgTmp.Source = Nothing
		m_ImagePath = ""
		ToggleImage()
		ShowDropShadow = True
		RaiseEvent ImageChanged(Me, New RoutedEventArgs())
	End Sub

	Private Sub btnImageView_Click(sender As Object, e As RoutedEventArgs) Handles btnImageView.Click
		popImage.IsOpen = False
		Dim imgTmp As Image = DirectCast(popImage.Tag, Image)

		If imgTmp.Source Is Nothing Then Exit Sub

		Dim frmViewer As New frmImageViewer()

		' The path may be empty when the image was set through Source rather than chosen in the
		' dialog.
		frmViewer.SetCurrentImage(New Logbook.Photo(m_ImagePath, imgTmp.Source))
		frmViewer.Show()
	End Sub

	Private Sub ToggleImage()
		If imgImage.Source Is Nothing Then
			lblImage.Visibility = Visibility.Visible
		Else
			lblImage.Visibility = Visibility.Collapsed
		End If
	End Sub

	''' <summary>
	''' ShowDropShadowProperty change event
	''' </summary>
	''' <param name="source">Element being changed</param>
	''' <param name="e">Changes</param>
	Private Shared Sub OnShowDropShadowPropertyChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim ctl = TryCast(source, ImagePanel1)
		If ctl IsNot Nothing Then
			' Applies the same rule as the property setter, so values set through bindings or
			' styles also update the effect.
			If e.NewValue = True Then
				ctl.brdImage.ClearValue(FrameworkElement.EffectProperty)
			Else
				ctl.brdImage.Effect = Nothing
			End If
		End If
	End Sub
End Class
End Namespace
