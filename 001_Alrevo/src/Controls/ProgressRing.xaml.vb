Imports System.Windows.Controls
Imports System.Windows.Media.Media3D
Imports System.Windows.Media.Animation
Imports System.Windows

Namespace Alrevo.Controls
''' <summary>
''' Interaktionslogik für ProgressRing.xaml
''' </summary>
Partial Public Class ProgressRing

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Private Sub ProgressRing_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Visibility is read rather than the new IsVisible value, so a ring whose own Visibility
        ' stays Visible is restarted.
        If Me.Visibility = Windows.Visibility.Visible Then
            Me.Start()
        Else
            Me.Stop()
        End If
    End Sub

    Private Sub ProgressRing_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Clips to the top-left quarter, e.g. a 40x40 ring shows a 20x20 region.
        Me.ClipRect.Rect = New Rect(0, 0, Me.Width / 2, Me.Height / 2)
    End Sub

    Public Sub Start()
        DirectCast(Resources("RotateAnimation"), Storyboard).Begin()
    End Sub

    Public Sub [Stop]()
        DirectCast(Resources("RotateAnimation"), Storyboard).[Stop]()
    End Sub
End Class
End Namespace
