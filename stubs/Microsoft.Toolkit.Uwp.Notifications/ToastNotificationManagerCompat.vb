' Stand-in for Microsoft.Toolkit.Uwp.Notifications: toast activation. Windows (the host) raises
' OnActivated when the user clicks a toast of the program; nothing here raises it.

Public Delegate Sub OnActivated(e As ToastNotificationActivatedEventArgsCompat)

Public NotInheritable Class ToastNotificationManagerCompat
    Private Sub New()
    End Sub

    Public Shared Event OnActivated As OnActivated
End Class

Public Class ToastNotificationActivatedEventArgsCompat
    ''' <summary>The argument string of the toast or button that was clicked.</summary>
    Public Property Argument As String = ""
End Class
