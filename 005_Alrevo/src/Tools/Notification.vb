' Fills and shows Windows toast notifications, one shared method per template type. Each method
' follows the same path: it fetches the template's XML, appends the given lines as text nodes to
' the "text" elements in document order, and, for image templates, points the first "image"
' element at a local file. It then wraps the XML in a ToastNotification and shows it through a
' notifier created for the given AppID. The class holds no state, so the methods can be called in
' any order and each call stands alone.
Imports Windows.UI.Notifications
Imports System.IO
Imports Alrevo.Tools

Namespace Tools
Public Class Notification

    ''' <summary>
    ''' Callers are expected to check this before using the toast API, which exists only where
    ''' SystemTools.RunsOnWin8 returns True.
    ''' </summary>
    Public Shared Function IsSupported() As Boolean
        Return SystemTools.RunsOnWin8()
    End Function


    ''' <summary>
    ''' Single-line image toast: only text element 0 is filled.
    ''' </summary>
    Public Shared Sub ShowToastImageAndText01(AppID As String, Line1 As String, ImgPath As String)
        Dim toastXml As Windows.Data.Xml.Dom.XmlDocument =
        ToastNotificationManager.GetTemplateContent(ToastTemplateType.ToastImageAndText01)

        Dim toastTextElements As Windows.Data.Xml.Dom.XmlNodeList = toastXml.GetElementsByTagName("text")
        ' The template's text elements start empty, so appending a text node sets the line; index
        ' 0 is the first line of the template.
        toastTextElements(0).AppendChild(toastXml.CreateTextNode(Line1))

        ' File.Exists returns False for Nothing, an empty string or a missing file, so in each of
        ' those cases the image src keeps the template's default and no exception is raised.
        If File.Exists(ImgPath) Then
            Dim toastImageElements As Windows.Data.Xml.Dom.XmlNodeList = toastXml.GetElementsByTagName("image")
            toastImageElements(0).Attributes.GetNamedItem("src").NodeValue = "file:///" & ImgPath
        End If

        Dim toast As ToastNotification = New ToastNotification(toastXml)
        ' A new notifier is created on every call, bound to the AppID the caller passes in.
        Dim toastNotifier As ToastNotifier = ToastNotificationManager.CreateToastNotifier(AppID)
        toastNotifier.Show(toast)
    End Sub

    ''' <summary>
    ''' Two-line image toast: lines go to text elements 0 and 1 in that order.
    ''' </summary>
    Public Shared Sub ShowToastImageAndText02(AppID As String, Line1 As String, Line2 As String, ImgPath As String)
        Dim toastXml As Windows.Data.Xml.Dom.XmlDocument =
        ToastNotificationManager.GetTemplateContent(ToastTemplateType.ToastImageAndText02)

        Dim toastTextElements As Windows.Data.Xml.Dom.XmlNodeList = toastXml.GetElementsByTagName("text")
        toastTextElements(0).AppendChild(toastXml.CreateTextNode(Line1))
        toastTextElements(1).AppendChild(toastXml.CreateTextNode(Line2))

        If File.Exists(ImgPath) Then
            Dim toastImageElements As Windows.Data.Xml.Dom.XmlNodeList = toastXml.GetElementsByTagName("image")
            toastImageElements(0).Attributes.GetNamedItem("src").NodeValue = "file:///" & ImgPath
        End If

        Dim toast As ToastNotification = New ToastNotification(toastXml)
        Dim toastNotifier As ToastNotifier = ToastNotificationManager.CreateToastNotifier(AppID)
        toastNotifier.Show(toast)
    End Sub

    ''' <summary>
    ''' Same filling as ShowToastImageAndText02; only the template type differs, so the platform
    ''' lays the two lines out differently.
    ''' </summary>
    Public Shared Sub ShowToastImageAndText03(AppID As String, Line1 As String, Line2 As String, ImgPath As String)
        Dim toastXml As Windows.Data.Xml.Dom.XmlDocument =
        ToastNotificationManager.GetTemplateContent(ToastTemplateType.ToastImageAndText03)

        Dim toastTextElements As Windows.Data.Xml.Dom.XmlNodeList = toastXml.GetElementsByTagName("text")
        toastTextElements(0).AppendChild(toastXml.CreateTextNode(Line1))
        toastTextElements(1).AppendChild(toastXml.CreateTextNode(Line2))

        If File.Exists(ImgPath) Then
            Dim toastImageElements As Windows.Data.Xml.Dom.XmlNodeList = toastXml.GetElementsByTagName("image")
            toastImageElements(0).Attributes.GetNamedItem("src").NodeValue = "file:///" & ImgPath
        End If

        Dim toast As ToastNotification = New ToastNotification(toastXml)
        Dim toastNotifier As ToastNotifier = ToastNotificationManager.CreateToastNotifier(AppID)
        toastNotifier.Show(toast)
    End Sub

    ''' <summary>
    ''' Three-line image toast: Line1 to Line3 fill text elements 0, 1 and 2.
    ''' </summary>
    Public Shared Sub ShowToastImageAndText04(AppID As String, Line1 As String, Line2 As String, Line3 As String, ImgPath As String)
        Dim toastXml As Windows.Data.Xml.Dom.XmlDocument =
        ToastNotificationManager.GetTemplateContent(ToastTemplateType.ToastImageAndText04)

        Dim toastTextElements As Windows.Data.Xml.Dom.XmlNodeList = toastXml.GetElementsByTagName("text")
        toastTextElements(0).AppendChild(toastXml.CreateTextNode(Line1))
        toastTextElements(1).AppendChild(toastXml.CreateTextNode(Line2))
        toastTextElements(2).AppendChild(toastXml.CreateTextNode(Line3))

        If File.Exists(ImgPath) Then
            Dim toastImageElements As Windows.Data.Xml.Dom.XmlNodeList = toastXml.GetElementsByTagName("image")
            toastImageElements(0).Attributes.GetNamedItem("src").NodeValue = "file:///" & ImgPath
        End If

        Dim toast As ToastNotification = New ToastNotification(toastXml)
        Dim toastNotifier As ToastNotifier = ToastNotificationManager.CreateToastNotifier(AppID)
        toastNotifier.Show(toast)
    End Sub

    ''' <summary>
    ''' Text-only templates have no image element, so these methods skip the image step and take no
    ''' ImgPath.
    ''' </summary>
    Public Shared Sub ShowToastText01(AppID As String, Line1 As String)
        Dim toastXml As Windows.Data.Xml.Dom.XmlDocument =
        ToastNotificationManager.GetTemplateContent(ToastTemplateType.ToastText01)

        Dim toastTextElements As Windows.Data.Xml.Dom.XmlNodeList = toastXml.GetElementsByTagName("text")
        toastTextElements(0).AppendChild(toastXml.CreateTextNode(Line1))


        Dim toast As ToastNotification = New ToastNotification(toastXml)
        Dim toastNotifier As ToastNotifier = ToastNotificationManager.CreateToastNotifier(AppID)
        toastNotifier.Show(toast)
    End Sub


    ''' <summary>
    ''' Two lines into text elements 0 and 1 of the ToastText02 template.
    ''' </summary>
    Public Shared Sub ShowToastText02(AppID As String, Line1 As String, Line2 As String)
        Dim toastXml As Windows.Data.Xml.Dom.XmlDocument =
        ToastNotificationManager.GetTemplateContent(ToastTemplateType.ToastText02)

        Dim toastTextElements As Windows.Data.Xml.Dom.XmlNodeList = toastXml.GetElementsByTagName("text")
        toastTextElements(0).AppendChild(toastXml.CreateTextNode(Line1))
        toastTextElements(1).AppendChild(toastXml.CreateTextNode(Line2))

        Dim toast As ToastNotification = New ToastNotification(toastXml)
        Dim toastNotifier As ToastNotifier = ToastNotificationManager.CreateToastNotifier(AppID)
        toastNotifier.Show(toast)
    End Sub

    ''' <summary>
    ''' Same steps as ShowToastText02 with the ToastText03 template.
    ''' </summary>
    Public Shared Sub ShowToastText03(AppID As String, Line1 As String, Line2 As String)
        Dim toastXml As Windows.Data.Xml.Dom.XmlDocument =
        ToastNotificationManager.GetTemplateContent(ToastTemplateType.ToastText03)

        Dim toastTextElements As Windows.Data.Xml.Dom.XmlNodeList = toastXml.GetElementsByTagName("text")
        toastTextElements(0).AppendChild(toastXml.CreateTextNode(Line1))
        toastTextElements(1).AppendChild(toastXml.CreateTextNode(Line2))

        Dim toast As ToastNotification = New ToastNotification(toastXml)
        Dim toastNotifier As ToastNotifier = ToastNotificationManager.CreateToastNotifier(AppID)
        toastNotifier.Show(toast)
    End Sub

    ''' <summary>
    ''' Three lines into text elements 0 to 2; the number of lines filled matches the template's
    ''' text slots.
    ''' </summary>
    Public Shared Sub ShowToastText04(AppID As String, Line1 As String, Line2 As String, Line3 As String)
        Dim toastXml As Windows.Data.Xml.Dom.XmlDocument =
        ToastNotificationManager.GetTemplateContent(ToastTemplateType.ToastText04)

        Dim toastTextElements As Windows.Data.Xml.Dom.XmlNodeList = toastXml.GetElementsByTagName("text")
        toastTextElements(0).AppendChild(toastXml.CreateTextNode(Line1))
        toastTextElements(1).AppendChild(toastXml.CreateTextNode(Line2))
        toastTextElements(2).AppendChild(toastXml.CreateTextNode(Line3))

        Dim toast As ToastNotification = New ToastNotification(toastXml)
        Dim toastNotifier As ToastNotifier = ToastNotificationManager.CreateToastNotifier(AppID)
        toastNotifier.Show(toast)
    End Sub

End Class
End Namespace
