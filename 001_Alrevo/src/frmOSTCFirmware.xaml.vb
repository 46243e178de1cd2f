' Shows a version and an ID supplied by the caller. A link opens a web page in the selected
' language, and Close ends with a False result.
Imports System.Windows.Interop
Imports System.Windows
Imports System.Windows.Controls
Namespace Alrevo
Public Class frmOstcFirmware

    ''' <summary>
    ''' These must be set before Loaded, which copies them into the text boxes only once.
    ''' </summary>
    Public strVersion As String
    Public strID As String

    Public ValidID As Boolean = False
    Private Sub frmOstcFirmware_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        txtVersion.Text = strVersion
        txtID.Text = strID

        lblHeader.Text = lngDLL.LoadText(20042)
        lblLink.Text = lngDLL.LoadText(20043)
        btnClose.Content = lngDLL.LoadText(20020)
    End Sub


    Private Sub lblLink_Click(sender As Object, e As RoutedEventArgs) Handles lblLink.Click
        ' German uses the plain address; any other language adds the English version parameter.
        If lngDLL.SelectedLanguage = Alrevo.Language.eLanguages.German Then
            Tools.Web.OpenWebsite("http://www.heinrichsweikamp.com/?id=57")
        Else
            Tools.Web.OpenWebsite("http://www.heinrichsweikamp.com/?id=57&version=en")
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        If ComponentDispatcher.IsThreadModal = True Then
            ' IsThreadModal may be true because another window is modal. Setting DialogResult then
            ' throws, so the window is closed directly.
            Try
                Me.DialogResult = False
            Catch ex As InvalidOperationException
                Me.Close()
            End Try
        Else
            Me.Close()
        End If
    End Sub
End Class
End Namespace
