' Stand-in for the Windows Runtime (the Windows host): toast notifications and their XML, only the
' members the program calls. The templates are built here; showing a toast is the host's.
Imports Windows.Data.Xml.Dom

Namespace Windows.UI.Notifications
    Public Enum ToastTemplateType
        ToastImageAndText01
        ToastImageAndText02
        ToastImageAndText03
        ToastImageAndText04
        ToastText01
        ToastText02
        ToastText03
        ToastText04
    End Enum

    Public NotInheritable Class ToastNotificationManager
        Private Sub New()
        End Sub

        ''' <summary>One text element for the 01 templates, two for 02 and 03, three for 04; the
        ''' image templates also hold one image element.</summary>
        Public Shared Function GetTemplateContent(Type As ToastTemplateType) As XmlDocument
            Dim Name As String = Type.ToString
            Dim Content As String = If(Name.StartsWith("ToastImage"), "<image id=""1"" src=""""/>", "")
            For I = 1 To {1, 2, 2, 3}(CInt(Name.Substring(Name.Length - 1)) - 1)
                Content &= "<text id=""" & I & """></text>"
            Next
            Dim Document As New XmlDocument
            Document.LoadXml("<toast><visual><binding template=""" & Name & """>" & Content & "</binding></visual></toast>")
            Return Document
        End Function

        Public Shared Function CreateToastNotifier(ApplicationId As String) As ToastNotifier
            ' The application id is ignored here, while Windows uses it to tell which app the
            ' toasts come from.
            Return New ToastNotifier
        End Function
    End Class

    Public Class ToastNotification
        Public ReadOnly Property Content As XmlDocument

        Public Sub New(Content As XmlDocument)
            Me.Content = Content
        End Sub
    End Class

    Public Class ToastNotifier
        Public Sub Show(Notification As ToastNotification)
        End Sub
    End Class
End Namespace

Namespace Windows.Data.Xml.Dom
    Public Interface IXmlNode
        Property NodeValue As Object
        ReadOnly Property Attributes As XmlNamedNodeMap
        Function AppendChild(NewChild As IXmlNode) As IXmlNode
    End Interface

    ''' <summary>A node of the document, kept on a node of System.Xml.</summary>
    Public Class XmlNode
        Implements IXmlNode
        Friend ReadOnly Node As Global.System.Xml.XmlNode

        Friend Sub New(Node As Global.System.Xml.XmlNode)
            Me.Node = Node
        End Sub

        Public Property NodeValue As Object Implements IXmlNode.NodeValue
            Get
                Return Node.Value
            End Get
            Set(Value As Object)
                Node.Value = CStr(Value)
            End Set
        End Property

        Public ReadOnly Property Attributes As XmlNamedNodeMap Implements IXmlNode.Attributes
            Get
                Return New XmlNamedNodeMap(Node.Attributes)
            End Get
        End Property

        Public Function AppendChild(NewChild As IXmlNode) As IXmlNode Implements IXmlNode.AppendChild
            Node.AppendChild(DirectCast(NewChild, XmlNode).Node)
            Return NewChild
        End Function
    End Class

    Public Class XmlText
        Inherits XmlNode

        Friend Sub New(Node As Global.System.Xml.XmlNode)
            MyBase.New(Node)
        End Sub
    End Class

    Public Class XmlDocument
        Inherits XmlNode

        Public Sub New()
            MyBase.New(New Global.System.Xml.XmlDocument)
        End Sub

        Public Sub LoadXml(Xml As String)
            DirectCast(Node, Global.System.Xml.XmlDocument).LoadXml(Xml)
        End Sub

        Public Function CreateTextNode(Data As String) As XmlText
            Return New XmlText(DirectCast(Node, Global.System.Xml.XmlDocument).CreateTextNode(Data))
        End Function

        Public Function GetElementsByTagName(TagName As String) As XmlNodeList
            Return New XmlNodeList(DirectCast(Node, Global.System.Xml.XmlDocument).GetElementsByTagName(TagName))
        End Function
    End Class

    Public Class XmlNodeList
        Private ReadOnly List As Global.System.Xml.XmlNodeList

        Friend Sub New(List As Global.System.Xml.XmlNodeList)
            Me.List = List
        End Sub

        Default Public ReadOnly Property Item(Index As Integer) As IXmlNode
            Get
                Return New XmlNode(List(Index))
            End Get
        End Property
    End Class

    Public Class XmlNamedNodeMap
        Private ReadOnly Map As Global.System.Xml.XmlAttributeCollection

        Friend Sub New(Map As Global.System.Xml.XmlAttributeCollection)
            Me.Map = Map
        End Sub

        Public Function GetNamedItem(Name As String) As IXmlNode
            Dim Found = Map.GetNamedItem(Name)
            Return If(Found Is Nothing, Nothing, New XmlNode(Found))
        End Function
    End Class
End Namespace
