' Shows a splash form with a status line drawn centred on a picture, scaled for screen DPI
' relative to 96. Setting Status stores the text and repaints the picture, marshalling the repaint
' to the UI thread when needed. Picture1_Paint then draws the stored text at a DPI-scaled vertical
' offset. KillMe restores the cursor and closes the form.
Namespace Alrevo
Public Class Splashscreen
    Private m_Status As String
    Private m_Ypos As Integer

    Private formGraphics As System.Drawing.Graphics
    Public Sub New()
        MyBase.New()
        ' The Graphics object is kept for the form's lifetime only to read DpiX and DpiY, and it
        ' is released in the Disposed handler.
        Me.formGraphics = Me.CreateGraphics
        InitializeComponent()
    End Sub

    Private Sub Splashscreen_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim LangID As New LanguageRes
        Dim fontSize As Integer

        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Status = (LangID.LoadText(1004))

        ' Scales the status text offset. For example, at 192 dpi this is 225*192/96 = 450.
        m_Ypos = (225 * formGraphics.DpiX / 96) 'Screen Scale 96dpi

    End Sub
    Private Sub Splashscreen_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        If formGraphics IsNot Nothing Then
            formGraphics.Dispose()
            formGraphics = Nothing
        End If
    End Sub
    Private Sub Splashscreen_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Picture1.Left = 0
        Picture1.Top = 0
        ' Sizes the picture to 240x292 at 96 dpi and stretches the image to fit that area.
        Picture1.Width = (240 * formGraphics.DpiX / 96) 'Screen Scale 96dpi
        Picture1.Height = (292 * formGraphics.DpiY / 96) 'Screen Scale 96dpi
        Picture1.SizeMode = PictureBoxSizeMode.StretchImage

    End Sub

    ''' <summary>
    ''' Its signature matches EventHandler, so it can be attached directly to an event that ends the
    ''' splash.
    ''' </summary>
    Public Sub KillMe(ByVal o As Object, ByVal e As System.EventArgs)
        System.Windows.Forms.Cursor.Current = Cursors.Default
        Me.Close()
    End Sub
    Delegate Sub DelgDrawStatus()

    Public WriteOnly Property Status() As String
        Set(ByVal Value As String)
            m_Status = Value
            ' Repainting from a non-UI thread goes through Invoke so the refresh runs on the
            ' form's thread.
            If Picture1.InvokeRequired = True Then
                Dim MySub As New DelgDrawStatus(AddressOf DrawStatus)
                MyBase.Invoke(MySub)
            Else
                DrawStatus()
            End If
        End Set
    End Property
    Private Sub DrawStatus()
        Picture1.Refresh()
    End Sub

    Private Sub Picture1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Picture1.Paint

        Dim myBrush As New SolidBrush(Color.Black)
        Dim myFont As New Font("Arial", 8, FontStyle.Regular)
        Dim RectangleF1 As Rectangle

        ' Centres the text horizontally using its measured width in the chosen font.
        RectangleF1.X = (Picture1.Width / 2) - (e.Graphics.MeasureString(m_Status, myFont).Width / 2)
        RectangleF1.Y = m_Ypos
        e.Graphics.DrawString(m_Status, myFont, myBrush, RectangleF1.X, RectangleF1.Y)
        myFont.Dispose()
        myBrush.Dispose()
    End Sub
End Class
End Namespace
