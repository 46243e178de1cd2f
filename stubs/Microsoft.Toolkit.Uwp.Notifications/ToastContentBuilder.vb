' Stand-in for Microsoft.Toolkit.Uwp.Notifications: building a toast and handing it to the notifier.
' The toast XML is built here; showing it and delivering scheduled toasts is the Windows host's, so
' the notifier only keeps what it is given. The two Windows Runtime toast types the program uses are
' held here too: a Windows namespace in the program's references would hide System.Windows there.

Public Enum ToastActivationType
    Foreground
End Enum

Public Class ToastContentBuilder
    Private ReadOnly m_Arguments As New List(Of String)
    Private ReadOnly m_Visual As New XElement("binding", New XAttribute("template", "ToastGeneric"))
    Private ReadOnly m_Actions As New XElement("actions")

    ''' <summary>The argument is written as "key=value", with ';', '=' and '%' escaped.</summary>
    Public Function AddArgument(Key As String, Value As Object) As ToastContentBuilder
        m_Arguments.Add(Escape(Key) & "=" & Escape(Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)))
        Return Me
    End Function

    Public Function AddText(Text As String) As ToastContentBuilder
        m_Visual.Add(New XElement("text", Text))
        Return Me
    End Function

    Public Function AddButton(Content As String, ActivationType As ToastActivationType, Arguments As String) As ToastContentBuilder
        m_Actions.Add(New XElement("action", New XAttribute("content", Content), New XAttribute("activationType", ActivationType.ToString.ToLowerInvariant), New XAttribute("arguments", Arguments)))
        Return Me
    End Function

    Public Function AddAppLogoOverride(Source As Uri) As ToastContentBuilder
        m_Visual.Add(New XElement("image", New XAttribute("placement", "appLogoOverride"), New XAttribute("src", Source.ToString)))
        Return Me
    End Function

    Public Function GetXml() As XmlDocument
        Dim Toast As New XElement("toast", New XAttribute("launch", String.Join(";", m_Arguments)), New XElement("visual", m_Visual))
        If m_Actions.HasElements Then Toast.Add(m_Actions)
        Dim Document As New XmlDocument
        Document.LoadXml(Toast.ToString(SaveOptions.DisableFormatting))
        Return Document
    End Function

    Private Shared Function Escape(Value As String) As String
        Return Value.Replace("%", "%25").Replace(";", "%3B").Replace("=", "%3D")
    End Function
End Class

Public Class ToastNotifierCompat
    Private Shared ReadOnly Scheduled As New List(Of ScheduledToastNotification)

    Public Sub Show(Notification As ToastNotification)
        ToastNotificationManagerCompat.History.Add(Notification)
    End Sub

    Public Sub AddToSchedule(Notification As ScheduledToastNotification)
        Scheduled.Add(Notification)
    End Sub

    Public Sub RemoveFromSchedule(Notification As ScheduledToastNotification)
        Scheduled.Remove(Notification)
    End Sub

    Public Function GetScheduledToastNotifications() As IReadOnlyList(Of ScheduledToastNotification)
        Return Scheduled.ToList
    End Function
End Class

Public Class ToastNotificationHistoryCompat
    Private ReadOnly Shown As New List(Of ToastNotification)

    Friend Sub Add(Notification As ToastNotification)
        Shown.Add(Notification)
    End Sub

    Public Function GetHistory() As IReadOnlyList(Of ToastNotification)
        Return Shown.ToList
    End Function

    Public Sub Clear()
        Shown.Clear()
    End Sub
End Class

Partial Public NotInheritable Class ToastNotificationManagerCompat
    Public Shared ReadOnly Property History As New ToastNotificationHistoryCompat

    Public Shared Function CreateToastNotifier() As ToastNotifierCompat
        Return New ToastNotifierCompat
    End Function

    ''' <summary>Whether Windows started this process from a toast; it never does here.</summary>
    Public Shared Function WasCurrentProcessToastActivated() As Boolean
        Return False
    End Function
End Class

Public Class ToastNotification
    Public ReadOnly Property Content As XmlDocument
    Public Property Tag As String = ""
    Public Property SuppressPopup As Boolean

    Public Sub New(Content As XmlDocument)
        Me.Content = Content
    End Sub
End Class

Public Class ScheduledToastNotification
    Public ReadOnly Property Content As XmlDocument
    Public Property Tag As String = ""

    Public Sub New(Content As XmlDocument, DeliveryTime As DateTimeOffset)
        Me.Content = Content
    End Sub
End Class
