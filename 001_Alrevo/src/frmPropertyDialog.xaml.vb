' A property dialog around Grid1, with an optional Reset button and a close-only mode.
' ResetVisisble shows or hides Reset and loads its caption when shown. CloseOnly is read only when
' the window loads, so set it before showing the window. Reset asks Grid1 to reset its selected
' property, and OK and Cancel follow the same modal check as the login dialog.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms

Namespace Alrevo
Public Class frmPropertyDialog

    Private m_CloseOnly As Boolean

    Public Property CloseOnly As Boolean
        Get
            Return m_CloseOnly
        End Get
        Set(value As Boolean)
            m_CloseOnly = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns True only for Visible, so a button set to Hidden reads as False. The
    ''' setter reloads the caption each time the button is shown.
    ''' </summary>
    Public Property ResetVisisble As Boolean
        Get
            If btnReset.Visibility = Visibility.Visible Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                btnReset.Content = Common.lngDLL.LoadText(20048)
                btnReset.Visibility = Visibility.Visible
            Else
                btnReset.Visibility = Visibility.Collapsed
            End If
        End Set
    End Property

    ''' <summary>
    ''' EnableVisualStyles only affects Windows Forms controls created after it is called, which is
    ''' why it comes before InitializeComponent.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        System.Windows.Forms.Application.EnableVisualStyles()
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.


    End Sub


#Region "Form Handler"
    Private Sub frmPropertyDialog_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' The dialog keeps its normal size and cannot be maximized or minimized.
        Tools.WindowCustomizer.SetCanMaximize(Me, False)
        Tools.WindowCustomizer.SetCanMinimize(Me, False)

        With Common.lngDLL
            btnOK.Content = .LoadText(4559)

            ' In close-only mode OK is hidden and Cancel gets a different caption, so Cancel is
            ' the only button that closes the window.
            If m_CloseOnly = True Then
                btnOK.Visibility = Visibility.Collapsed
                btnCancel.Content = Common.lngDLL.LoadText(12301)
            Else
                btnOK.Visibility = Visibility.Visible
                btnCancel.Content = Common.lngDLL.LoadText(20047)
            End If

        End With
    End Sub
#End Region

#Region "Button Handler"
    Private Sub btnReset_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnReset.Click
        Grid1.ResetSelectedProperty()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' When the dialog is modal, the caller gets True from OK and False from Cancel. A
        ' non-modal window just closes.
        If Windows.Interop.ComponentDispatcher.IsThreadModal = True Then
            Me.DialogResult = True
        Else
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        If Windows.Interop.ComponentDispatcher.IsThreadModal = True Then
            Me.DialogResult = False
        Else
            Me.Close()
        End If
    End Sub
#End Region


End Class
End Namespace
