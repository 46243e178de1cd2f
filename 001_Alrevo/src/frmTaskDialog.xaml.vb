' Shows a small dialog whose two buttons get their labels from the language resource, based on
' Buttons. Buttons is read only in the Loaded handler, so it must be set before the window loads.
' Both button handlers either set DialogResult or close the window, depending on whether the
' dialog is running modally.
Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Controls

Namespace Alrevo
Public Class frmTaskDialog

    ''' <summary>
    ''' Defaults to OKCancel; values other than OKCancel, YesNo and OK leave the button contents as
    ''' they are.
    ''' </summary>
    Private m_Buttons As MessageBoxButtons = Forms.MessageBoxButtons.OKCancel

    Public Property Buttons As MessageBoxButtons
        Get
            Return m_Buttons
        End Get
        Set(value As MessageBoxButtons)
            m_Buttons = value
        End Set
    End Property

    Private Sub frmTaskDialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim lng As Language

        ' The information icon is only a fallback, so an icon assigned before loading is kept.
        If picIcon.Source Is Nothing Then picIcon.Source = Tools.SystemTools.GetSystemIcon(System.Drawing.SystemIcons.Information)

        lng = lngDLL
        Select Case m_Buttons
            Case MessageBoxButtons.OKCancel
                btnOK.Content = lng.LoadText(4559)
                btnCancel.Content = lng.LoadText(20047)

            Case MessageBoxButtons.YesNo
                btnOK.Content = lng.LoadText(18078)
                btnCancel.Content = lng.LoadText(18079)

            Case MessageBoxButtons.OK
                ' With OK alone, the visible button is the cancel one carrying the OK-style text,
                ' so it reports False when modal.
                btnOK.Visibility = Visibility.Collapsed
                btnCancel.Content = lng.LoadText(4559)
        End Select
        lng = Nothing

        If txtInput.Visibility = Visibility.Visible Then
            txtInput.Focus()
            ' Selecting the prefilled text lets typing replace it at once.
            If Not txtInput.Text = "" Then txtInput.SelectAll()
        End If

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' Setting DialogResult on a window that was not shown modally raises an exception in WPF,
        ' so non-modal use just closes.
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
End Class
End Namespace
