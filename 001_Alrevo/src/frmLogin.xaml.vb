' A login dialog that collects a username and password and can show a link to an account page.
' When it loads, it hides that link if no AccountLink is set, loads the title and button captions
' from Common.lngDLL, and puts focus on the password box if a username is already filled in.
' AccountLink is read only when the window loads and when the link is clicked, so set it before
' showing the window.
Imports System.Windows
Imports System.Windows.Controls

Namespace Alrevo
Public Class frmLogin

    Private m_AccountLink As String

    Public Property AccountLink As String
        Get
            Return m_AccountLink
        End Get
        Set(value As String)
            m_AccountLink = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub


#Region "Form Handler"
    Private Sub frmLogin_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Only this check hides the link, so giving AccountLink a value after loading does not
        ' hide it again.
        If m_AccountLink Is Nothing OrElse m_AccountLink = "" Then lblLink.Visibility = Visibility.Collapsed

        With Common.lngDLL
            Me.Title = .LoadText(21111)
            btnOK.Content = .LoadText(4559)
            btnCancel.Content = .LoadText(20047)
            lblLink.Text = .LoadText(21114)
        End With

        ' If the caller already filled in the username, focus goes straight to the password box.
        If txtUsername.Text <> "" Then
            txtPassword.Focus()
        Else
            txtUsername.Focus()
        End If

    End Sub

#Region "Button Handlers"
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        ' DialogResult can only be set on a window opened with ShowDialog, so a window shown
        ' non-modally is closed instead.
        If Windows.Interop.ComponentDispatcher.IsThreadModal = True Then
            Me.DialogResult = True
        Else
            Me.Close()
        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click

        If Windows.Interop.ComponentDispatcher.IsThreadModal = True Then
            Me.DialogResult = False
        Else
            Me.Close()
        End If

    End Sub

    Private Sub lblLink_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles lblLink.Click
        ' Checks the link again so that an empty value is never handed to OpenWebsite.
        If m_AccountLink IsNot Nothing AndAlso m_AccountLink <> "" Then
            Tools.Web.OpenWebsite(m_AccountLink)
        End If
    End Sub
#End Region

#End Region

End Class
End Namespace
