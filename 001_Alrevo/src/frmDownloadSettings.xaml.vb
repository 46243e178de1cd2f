' A fixed-size dialog whose caption and button texts come from lngDLL.LoadText when it loads. OK
' and Cancel give the caller a dialog result when the window runs modally, and otherwise just
' close the window.
Imports System.Windows.Interop
Imports System.Windows
Namespace Alrevo
Public Class frmDownloadSettings

    Public DownloadForm As frmDownload
#Region "Window start and stop"
    Public Sub New()

        Windows.Forms.Application.EnableVisualStyles()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Runs once the window has loaded. It turns off maximize and minimize, then fills the title
    ''' and all three button captions.
    ''' </summary>
    Private Sub frmDownloadSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded


        ' SetCanMaximize
        Tools.WindowCustomizer.SetCanMaximize(Me, False)

        ' SetCanMinimize
        Tools.WindowCustomizer.SetCanMinimize(Me, False)


        Title = lngDLL.LoadText(20033)


        ' Translation

        btnOK.Content = lngDLL.LoadText(20046)
        btnCancel.Content = lngDLL.LoadText(20047)
        btnReset.Content = lngDLL.LoadText(20048)

    End Sub

#End Region

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' DialogResult may be set only on a window opened with ShowDialog. Setting it also closes
        ' the window.
        If ComponentDispatcher.IsThreadModal = True Then
            Me.DialogResult = True

        Else
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Same modal test as OK, but ShowDialog returns False.
        If ComponentDispatcher.IsThreadModal = True Then
            Me.DialogResult = False

        Else
            Me.Close()
        End If
    End Sub

    Private Sub btnReset_Click(sender As Object, e As RoutedEventArgs) Handles btnReset.Click

    End Sub
End Class
End Namespace
