' Paints the account panel and the create-account tile, and adds keyboard and focus conveniences
' to the login fields. The account panel paint scales its offsets and image size by the DPI
' factor. It fills a white left column for the user picture and a gradient area on the right for
' the two text lines strUserInfo1 and strUserInfo2. UserImage is form-level state: it is created
' blank when absent and replaced by a thumbnail on every paint. The create-account tile draws
' fixed text beside its own image, and clicking it calls CreateUser. Pressing Enter in either
' login field clicks btnLogin.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports Newtonsoft
Imports System.Security.Cryptography
Namespace Alrevo
Partial Public Class frmDilogs
    Inherits System.Windows.Forms.Form

    Private Sub PanUserInfo_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PanUserInfo.Paint

        ' The horizontal DPI factor scales every offset below; at a factor of 2 the picture box is
        ' 140x140 and the right-hand area starts at x=158.
        Dim DPI As Single = Tools.Graphic.GetDPIFactor(e.Graphics).Width
        Dim ImgSize As Size = New Size(70 * DPI, 70 * DPI)
        ' A blank placeholder makes sure the thumbnail and centering steps below always have an
        ' image; once set, the field is kept between paints.
        If UserImage Is Nothing Then UserImage = New Bitmap(ImgSize.Width, ImgSize.Height)
        Dim Color1 As Color = Color.FromArgb(255, 255, 255, 255)
        Dim Color2 As Color = Color.FromArgb(255, 237, 237, 237)
        Dim Color3 As Color = Color.FromArgb(255, 195, 195, 195)
        Dim gra As Graphics = e.Graphics
        Dim DrawPen As Pen = New Pen(Color3)
        ' Both rectangles are one pixel smaller than the panel so that DrawRectangle's border
        ' stays inside the visible area; the right area starts where the left column ends.
        Dim DrawRect As Rectangle = New Rectangle(79 * DPI, 0, PanUserInfo.Width - CInt(80 * DPI), PanUserInfo.Height - 1)
        Dim DrawRect2 As Rectangle = New Rectangle(0, 0, 79 * DPI, PanUserInfo.Height - 1)
        Dim ImgRect As RectangleF = New RectangleF(5 * DPI, 5 * DPI, ImgSize.Width, ImgSize.Height)
        Dim DrawBrush As LinearGradientBrush = New LinearGradientBrush(DrawRect, Color1, Color2, Drawing2D.LinearGradientMode.Vertical)
        Dim DrawBrush3 As SolidBrush = New SolidBrush(Color.FromArgb(255, 83, 130, 197))
        Dim DrawBrush4 As SolidBrush = New SolidBrush(Color.White)
        Dim HeaderFont As Font
        ' A first line longer than 14 characters drops from 15pt to 12pt so it fits in the header
        ' space.
        If strUserInfo1.Length > 14 Then
            HeaderFont = New Font(SystemFonts.MessageBoxFont.FontFamily, 12, FontStyle.Regular)
        Else
            HeaderFont = New Font(SystemFonts.MessageBoxFont.FontFamily, 15, FontStyle.Regular)
        End If
        Dim TextFont As Font = New Font(SystemFonts.MessageBoxFont.FontFamily, 10, FontStyle.Regular)

        gra.SmoothingMode = SmoothingMode.HighQuality
        gra.FillRectangle(DrawBrush4, DrawRect2)
        gra.FillRectangle(DrawBrush, DrawRect)
        gra.DrawRectangle(DrawPen, DrawRect2)
        gra.DrawRectangle(DrawPen, DrawRect)
        gra.DrawString(strUserInfo1, HeaderFont, DrawBrush3, 88 * DPI, 10 * DPI)
        gra.DrawString(strUserInfo2, TextFont, DrawBrush3, 88 * DPI, 40 * DPI)
        ' The thumbnail is regenerated at ImgSize on each paint and stored back into the field, so
        ' the next paint starts from this result.
        UserImage = Tools.Graphic.GenerateThumbnail(UserImage, ImgSize.Width, ImgSize.Height, True)
        ' The image is centred along its shorter side; with a 70x50 thumbnail at factor 1, it sits
        ' at x=5 and y=5+35-25=15, while a taller image is centred horizontally instead.
        If UserImage.Width > UserImage.Height Then
            gra.DrawImage(UserImage, ImgRect.X, CSng(ImgRect.Y + (ImgRect.Height / 2) - (UserImage.Height / 2)))
        Else
            gra.DrawImage(UserImage, CSng(ImgRect.X + (ImgRect.Width / 2) - (UserImage.Width / 2)), ImgRect.Y)
        End If
        ' Pens, brushes and fonts created here are disposed; e.Graphics is left alone because the
        ' paint event owns it.
        DrawPen.Dispose()
        DrawBrush.Dispose()
        DrawBrush3.Dispose()
        DrawBrush4.Dispose()
        HeaderFont.Dispose()
        TextFont.Dispose()

    End Sub
    Private Sub picCreateUser_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picCreateUser.Click
        CreateUser()
    End Sub
    Private Sub picCreateUser_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picCreateUser.Paint
        Dim Color1 As Color = Color.FromArgb(255, 255, 255, 255)
        Dim Color2 As Color = Color.FromArgb(255, 237, 237, 237)
        Dim Color3 As Color = Color.FromArgb(255, 195, 195, 195)
        Dim gra As Graphics = e.Graphics
        Dim DrawPen As Pen = New Pen(Color3)
        ' The border is drawn one pixel inside the control's edges, as in the panel paint above.
        Dim DrawRect As Rectangle = New Rectangle(0, 0, picCreateUser.Width - 1, picCreateUser.Height - 1)
        Dim DrawBrush As LinearGradientBrush = New LinearGradientBrush(DrawRect, Color1, Color2, Drawing2D.LinearGradientMode.Vertical)
        Dim DrawBrush3 As SolidBrush = New SolidBrush(Color.FromArgb(255, 83, 130, 197))

        Dim HeaderFont As Font = New Font(SystemFonts.MessageBoxFont.FontFamily, 13, FontStyle.Regular)
        Dim TextFont As Font = New Font(SystemFonts.MessageBoxFont.FontFamily, 8, FontStyle.Regular)

        gra.SmoothingMode = SmoothingMode.HighQuality
        gra.FillRectangle(DrawBrush, DrawRect)
        gra.DrawRectangle(DrawPen, DrawRect)
        ' These offsets are plain pixels and are not DPI-scaled, unlike the account panel.
        gra.DrawString("Create user account", HeaderFont, DrawBrush3, 55, 10)
        gra.DrawString("Sign up for a free Dilogs account", TextFont, DrawBrush3, 57, 35)
        ' Relies on picCreateUser.Image being set; it is drawn at x=5 and centred vertically.
        gra.DrawImage(picCreateUser.Image, 5, CSng((picCreateUser.Height / 2) - (picCreateUser.Image.Height / 2)))
        DrawPen.Dispose()
        DrawBrush.Dispose()
        DrawBrush3.Dispose()
        HeaderFont.Dispose()
        TextFont.Dispose()

    End Sub

    Private Sub LinkLearnMore_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkLearnMore.LinkClicked
        ' Opens a fixed web address through the shared Tools.Web helper.
        Tools.Web.OpenWebsite("http://www.scuba-logbook.example/redirect.php?ID=125")
    End Sub

    Private Sub LinkDilogs_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkDilogs.LinkClicked
        Tools.Web.OpenWebsite("http://www.dilogs.com")
    End Sub


    Private Sub txtUsername_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUsername.GotFocus
        ' Selecting everything on focus lets new typing replace the old value.
        txtUsername.SelectAll()
    End Sub

    Private Sub txtPassword_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPassword.GotFocus
        txtPassword.SelectAll()
    End Sub

    Private Sub txtUsername_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtUsername.KeyUp

        ' Enter in either login field submits the login, the same as clicking the button.
        If e.KeyCode = Keys.Enter Then btnLogin.PerformClick()

    End Sub

    Private Sub txtPassword_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtPassword.KeyUp

        If e.KeyCode = Keys.Enter Then btnLogin.PerformClick()

    End Sub

End Class
End Namespace
