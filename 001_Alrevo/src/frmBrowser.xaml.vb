' Window hosting a WebBrowser control that turns off maximizing and minimizing once loaded and
' passes each completed navigation on to listeners through BrowserNavigated.
Imports System.Windows

Namespace Alrevo
Partial Public Class frmBrowser

    ''' <summary>
    ''' Carries the browser's navigation arguments unchanged to subscribers.
    ''' </summary>
    Public Event BrowserNavigated(ByVal e As System.Windows.Navigation.NavigationEventArgs)

    Private Sub frmBrowser_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Tools.WindowCustomizer.SetCanMaximize(Me, False)
        Tools.WindowCustomizer.SetCanMinimize(Me, False)
    End Sub

    Private Sub WebBrowser_Navigated(sender As Object, e As System.Windows.Navigation.NavigationEventArgs) Handles WebBrowser.Navigated
        RaiseEvent BrowserNavigated(e)
    End Sub
End Class
End Namespace
