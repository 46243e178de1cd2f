' Shows an update notice with the same button labelling and close logic as the task dialog, plus
' an optional embedded browser area and a website link. The ShowWebsite and ShowLink setters act
' on named controls at once, so the window's content must already exist when they are set. Buttons
' only takes effect in the Loaded handler. The link opens one of two redirect addresses, chosen by
' the selected language.
Imports System
Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Controls
Imports Alrevo.Controls
Imports Alrevo.Tools

Namespace Alrevo
Public Class frmUpdate

    ''' <summary>
    ''' Defaults to OKCancel; unlisted enum values leave the button contents as they are.
    ''' </summary>
    Private m_Buttons As MessageBoxButtons = Forms.MessageBoxButtons.OKCancel
    Private m_ShowWebsite As Boolean
    Private m_ShowLink As Boolean


    Public Property Buttons As MessageBoxButtons
        Get
            Return m_Buttons
        End Get
        Set(value As MessageBoxButtons)
            m_Buttons = value
        End Set
    End Property

    Public Property ShowWebsite As Boolean
        Get
            Return (m_ShowWebsite)
        End Get
        Set(value As Boolean)
            m_ShowWebsite = value

            ' Switches between the large layout (550 by 350) with the browser border shown and the
            ' compact layout (456 by 211) with it collapsed.
            If value = True Then
                Me.Width = 550
                Me.Height = 350
                brdBrowser.Visibility = Visibility.Visible
            Else
                Me.Width = 456
                Me.Height = 211
                brdBrowser.Visibility = Visibility.Collapsed
            End If
        End Set
    End Property

    Public Property ShowLink As Boolean
        Get
            Return (m_ShowLink)
        End Get
        Set(value As Boolean)
            m_ShowLink = value
            ' The link and the option check box share a spot, so exactly one of them is visible.
            If value = True Then
                lnkWebsite.Visibility = Visibility.Visible
                chkOption.Visibility = Visibility.Collapsed
            Else
                lnkWebsite.Visibility = Visibility.Collapsed
                chkOption.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    Private Sub frmUpdate_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Dim lng As Language

        ' Keeps an icon assigned before loading and falls back to the information icon otherwise.
        If picIcon.Source Is Nothing Then picIcon.Source = Tools.SystemTools.GetSystemIcon(Drawing.SystemIcons.Information)

        lng = lngDLL
        lnkWebsite.Text = lng.LoadText(2047)
        Select Case m_Buttons
            Case MessageBoxButtons.OKCancel
                btnOK.Content = lng.LoadText(4559)
                btnCancel.Content = lng.LoadText(20047)

            Case MessageBoxButtons.YesNo
                btnOK.Content = lng.LoadText(18078)
                btnCancel.Content = lng.LoadText(18079)

            Case MessageBoxButtons.OK
                ' In OK-only mode the OK button is collapsed and the cancel button takes its text,
                ' so the single button yields False when modal.
                btnOK.Visibility = Visibility.Collapsed
                btnCancel.Content = lng.LoadText(4559)
        End Select
        lng = Nothing

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' WPF allows DialogResult only on windows shown with ShowDialog, so a non-modal window is
        ' simply closed.
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal = True Then
            Me.DialogResult = True
        Else
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal = True Then
            Me.DialogResult = False
        Else
            Me.Close()
        End If
    End Sub

    Private Sub lnkWebsite_Click(sender As Object, e As RoutedEventArgs) Handles lnkWebsite.Click
        ' German maps to redirect id 170, and every other language maps to 171.
        If lngDLL.SelectedLanguage = Global.Alrevo.Language.eLanguages.German Then
            Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(170))
        Else
            Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(171))
        End If
    End Sub

    Public Sub LoadWebsite(URL As String)
    End Sub
End Class
End Namespace
