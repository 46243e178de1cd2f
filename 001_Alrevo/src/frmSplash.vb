' A splash form that fades in from fully transparent, adding 0.1 opacity on each timer tick, about
' ten ticks in all. When it reaches full opacity it stops the timer and opens the main form. How
' it paints depends on Aero glass composition. With composition on, the background draws the
' Splashscreen image and the default paint is skipped. With composition off, the base paint runs,
' which raises Paint and draws the XP image.
Imports System.Windows.Forms
Imports System.Drawing

Namespace Alrevo
Public Class frmSplash

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        If Me.Opacity < 1 Then
            Me.Opacity += 0.1
        Else
            ' The timer is disabled first so that later ticks cannot open a second main form.
            Timer1.Enabled = False
            Dim frm As New frmMain
            frm.Show()
        End If
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Opacity = 0

        ' The busy cursor set here is put back to the default when the form closes.
        Cursor.Current = Cursors.AppStarting


        Timer1.Start()
    End Sub

    ''' <summary>
    ''' This handler runs only when composition is off, because the OnPaint override raises Paint
    ''' only through MyBase.OnPaint.
    ''' </summary>
    Private Sub frmSplash_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.DrawImage(My.Resources.resTools.SplashscreenXP, Me.ClientRectangle)

    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        If Tools.AeroGlass.IsCompositionEnabled() = False Then MyBase.OnPaint(e)
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' The double negation means "composition is enabled".
        If Not Tools.AeroGlass.IsCompositionEnabled() = False Then

            e.Graphics.DrawImage(My.Resources.resTools.Splashscreen, Me.ClientRectangle)
        Else
            MyBase.OnPaintBackground(e)
        End If
    End Sub

    Private Sub frmSplash_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Cursor.Current = Cursors.Default
    End Sub
End Class
End Namespace
