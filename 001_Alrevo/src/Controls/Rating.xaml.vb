' Shows a five-star rating where Value fills that many stars: below 1 fills none and above 4 fills
' all five. Hovering a star border previews its rating by setting Value, and leaving restores the
' value saved on entry. A mouse-up keeps the previewed value and raises RatingChanged, and
' brdStar0 previews zero.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows

Namespace Alrevo.Controls
<System.ComponentModel.DefaultEvent("RatingChanged")>
Partial Public Class Rating
  Event RatingChanged(sender As Object, e As RoutedEventArgs)

  Private m_Value As Integer
  Public Property Value As Integer
    Get
      Return m_Value
    End Get
    Set(value As Integer)
      ' Setting the property repaints the stars at once, which is what lets the hover preview
      ' reuse it.
      m_Value = value
      SetStars()
    End Set
  End Property

  ''' <summary>
  ''' Value restored on mouse leave; mouse-up overwrites it with the previewed Value so that leaving
  ''' no longer reverts.
  ''' </summary>
  Private TempValue As Integer
  Private EmptyBrush As New SolidColorBrush(Colors.Transparent)

  Public Sub New()
    InitializeComponent()
  End Sub

  Public Sub New(RatValue As Integer)
    InitializeComponent()
    m_Value = RatValue
    SetStars()
  End Sub

  Private Sub Rating_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
    ' With an explicit Width, each star gets a fifth of the width after 4 pixels are reserved and
    ' is made square; for example, ActualWidth 104 gives 20 by 20 stars. Otherwise each star's
    ' width follows its rendered height.
    If Not Double.IsNaN(Me.Width) Then
      Star1.Width = (Me.ActualWidth - 4) / 5
      Star2.Width = (Me.ActualWidth - 4) / 5
      Star3.Width = (Me.ActualWidth - 4) / 5
      Star4.Width = (Me.ActualWidth - 4) / 5
      Star5.Width = (Me.ActualWidth - 4) / 5
      Star1.Height = Star1.Width
      Star2.Height = Star2.Width
      Star3.Height = Star3.Width
      Star4.Height = Star4.Width
      Star5.Height = Star5.Width

    Else
      Star1.Width = Star1.ActualHeight
      Star2.Width = Star2.ActualHeight
      Star3.Width = Star3.ActualHeight
      Star4.Width = Star4.ActualHeight
      Star5.Width = Star5.ActualHeight
    End If
  End Sub

  Private Sub SetStars()
    ' Each case fills stars 1 to n with the FillBrush resource and clears the rest with the
    ' transparent brush.
    Select Case m_Value
      Case Is < 1
        Star1.Fill = EmptyBrush
        Star2.Fill = EmptyBrush
        Star3.Fill = EmptyBrush
        Star4.Fill = EmptyBrush
        Star5.Fill = EmptyBrush
      Case 1
        Star1.Fill = DirectCast(Resources("FillBrush"), Brush)
        Star2.Fill = EmptyBrush
        Star3.Fill = EmptyBrush
        Star4.Fill = EmptyBrush
        Star5.Fill = EmptyBrush
      Case 2
        Star1.Fill = DirectCast(Resources("FillBrush"), Brush)
        Star2.Fill = DirectCast(Resources("FillBrush"), Brush)
        Star3.Fill = EmptyBrush
        Star4.Fill = EmptyBrush
        Star5.Fill = EmptyBrush
      Case 3
        Star1.Fill = DirectCast(Resources("FillBrush"), Brush)
        Star2.Fill = DirectCast(Resources("FillBrush"), Brush)
        Star3.Fill = DirectCast(Resources("FillBrush"), Brush)
        Star4.Fill = EmptyBrush
        Star5.Fill = EmptyBrush
      Case 4
        Star1.Fill = DirectCast(Resources("FillBrush"), Brush)
        Star2.Fill = DirectCast(Resources("FillBrush"), Brush)
        Star3.Fill = DirectCast(Resources("FillBrush"), Brush)
        Star4.Fill = DirectCast(Resources("FillBrush"), Brush)
        Star5.Fill = EmptyBrush
      Case Is > 4
        Star1.Fill = DirectCast(Resources("FillBrush"), Brush)
        Star2.Fill = DirectCast(Resources("FillBrush"), Brush)
        Star3.Fill = DirectCast(Resources("FillBrush"), Brush)
        Star4.Fill = DirectCast(Resources("FillBrush"), Brush)
        Star5.Fill = DirectCast(Resources("FillBrush"), Brush)
    End Select
  End Sub

  Private Sub Star_MouseEnter(sender As Object, e As MouseEventArgs) Handles brdStar0.MouseEnter, brdStar1.MouseEnter, brdStar2.MouseEnter, brdStar3.MouseEnter, brdStar4.MouseEnter, brdStar5.MouseEnter
    ' Saves the current value before previewing, so MouseLeave can put it back.
    TempValue = Value
    If DirectCast(sender, Border).Name = "brdStar0" Then
      Value = 0
    Else
      ' The border's position among the stkStars children plus one becomes the preview value, so
      ' panel order sets the rating; for example, the third child gives 3.
      Value = stkStars.Children.IndexOf(DirectCast(sender, UIElement)) + 1
    End If
  End Sub

  Private Sub Star_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles brdStar0.MouseUp, brdStar1.MouseUp, brdStar2.MouseUp, brdStar3.MouseUp, brdStar4.MouseUp, brdStar5.MouseUp
    TempValue = Value
    RaiseEvent RatingChanged(Me, New RoutedEventArgs)
  End Sub

  Private Sub Star_MouseLeave(sender As Object, e As MouseEventArgs) Handles brdStar0.MouseLeave, brdStar1.MouseLeave, brdStar2.MouseLeave, brdStar3.MouseLeave, brdStar4.MouseLeave, brdStar5.MouseLeave
    Value = TempValue
  End Sub
End Class
End Namespace
