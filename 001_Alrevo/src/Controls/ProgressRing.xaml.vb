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
        ' The new IsVisible value is read, so a ring hidden by a parent container is stopped
        ' even while its own Visibility stays Visible.
        If CBool(e.NewValue) Then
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
