Namespace Alrevo
''' <summary>
''' Lists the dive templates; the template manager refreshes an open view after its changes.
''' </summary>
Public Class frmTemplateView

    Private Sub frmTemplateView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Title = Common.lngDLL.LoadText(18203)
        LoadTemplates()
    End Sub

    Public Sub LoadTemplates()
        lstTemplates.ItemsSource = New Logbook.Templates().GetTemplateNames(True)
    End Sub
End Class
End Namespace
