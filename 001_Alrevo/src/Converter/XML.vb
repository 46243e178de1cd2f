Imports System.Text
Imports System.Xml

Namespace Alrevo.Converter
Public Class XML
    ''' <summary>
    ''' XPath-Anfrage für XML; versucht es mit Standard-XPath, dann mit Kleinbuchstaben, dann mit Großbuchstaben
    ''' </summary>
    ''' <param name="node">Node</param>
    ''' <param name="xpath">XPath-String</param>
    ''' <returns>node</returns>
    Public Overloads Shared Function SelectSingleNode(ByVal node As XmlNode, ByVal xpath As String) As XmlNode
        ' The first non-null result wins, tried in the order: as given, lower case, upper case.
        ' The case change covers the whole expression, including literals in predicates. A
        ' mixed-case name such as "ObtaVan" only matches on the first try.
        Dim resultNode As XmlNode = Nothing

        'unverändert versuchen
        resultNode = node.SelectSingleNode(xpath)
        If resultNode IsNot Nothing Then Return resultNode

        'in Kleinbuchstaben versuchen
        resultNode = node.SelectSingleNode(xpath.ToLower())
        If resultNode IsNot Nothing Then Return resultNode

        'in Großbuchstaben versuchen
        resultNode = node.SelectSingleNode(xpath.ToUpper())
        Return resultNode
    End Function

    ''' <summary>
    ''' XPath-Anfrage für XML; versucht es mit Standard-XPath, dann mit Kleinbuchstaben, dann mit Großbuchstaben
    ''' </summary>
    ''' <param name="xmldoc">XmlDocument</param>
    ''' <param name="xpath">XPath-String</param>
    ''' <returns>node</returns>
    Public Overloads Shared Function SelectSingleNode(ByVal xmldoc As XmlDocument, ByVal xpath As String) As XmlNode
        ' Same order and rules as the XmlNode overload, applied to the whole document.
        Dim resultNode As XmlNode = Nothing

        'unverändert versuchen
        resultNode = xmldoc.SelectSingleNode(xpath)
        If resultNode IsNot Nothing Then Return resultNode

        'in Kleinbuchstaben versuchen
        resultNode = xmldoc.SelectSingleNode(xpath.ToLower())
        If resultNode IsNot Nothing Then Return resultNode

        'in Großbuchstaben versuchen
        resultNode = xmldoc.SelectSingleNode(xpath.ToUpper())
        Return resultNode
    End Function

    ''' <summary>
    ''' XPath-Anfrage für XML; versucht es mit Standard-XPath, dann mit Kleinbuchstaben, dann mit Großbuchstaben
    ''' </summary>
    ''' <param name="xmldoc">XmlDocument</param>
    ''' <param name="xpath">XPath-String</param>
    ''' <returns>XMLNodeList</returns>
    Public Overloads Shared Function SelectNodes(ByVal xmldoc As XmlDocument, ByVal xpath As String) As XmlNodeList

        'unverändert versuchen
        Dim resultNodes = xmldoc.SelectNodes(xpath)
        ' An empty list moves on to the next case variant. If all three are empty, the last empty
        ' result is returned.
        If resultNodes.Count > 0 Then Return resultNodes

        'in Kleinbuchstaben versuchen
        resultNodes = xmldoc.SelectNodes(xpath.ToLower())
        If resultNodes.Count > 0 Then Return resultNodes

        'in Großbuchstaben versuchen
        resultNodes = xmldoc.SelectNodes(xpath.ToUpper())
        If resultNodes.Count > 0 Then Return resultNodes

        Return resultNodes
    End Function
    ''' <summary>
    ''' XPath-Anfrage für XML; versucht es mit Standard-XPath, dann mit Kleinbuchstaben, dann mit Großbuchstaben
    ''' </summary>
    ''' <param name="node">Node</param>
    ''' <param name="xpath">XPath-String</param>
    ''' <returns>XMLNodeList</returns>
    Public Overloads Shared Function SelectNodes(ByVal node As XmlNode, ByVal xpath As String) As XmlNodeList

        'unverändert versuchen
        Dim resultNodes = node.SelectNodes(xpath)
        ' Same order as the document overload.
        If resultNodes.Count > 0 Then Return resultNodes

        'in Kleinbuchstaben versuchen
        resultNodes = node.SelectNodes(xpath.ToLower())
        If resultNodes.Count > 0 Then Return resultNodes

        'in Großbuchstaben versuchen
        resultNodes = node.SelectNodes(xpath.ToUpper())
        If resultNodes.Count > 0 Then Return resultNodes

        Return resultNodes
    End Function

    ''' <summary>
    ''' Picks both the conversion in GetXMLValue and the default returned for a missing node or
    ''' attribute.
    ''' </summary>
    Public Enum NodeType
        TypeString
        TypeInteger
        TypeDouble
        TypeDate
        TypeLong
        TypeXml
    End Enum

    ''' <summary>
    ''' Gibt den Value von einem Node zurück
    ''' </summary>
    ''' <param name="Node">Node</param>
    ''' <param name="NType">Datentyp</param>
    ''' <returns>Node-Value</returns>
    Public Shared Function GetXMLValue(ByVal Node As XmlNode, ByVal NType As NodeType) As Object
        ' A missing node does not throw. It returns the type's default: 0, 0.0, 0L, "", or Nothing
        ' for a date.
        If Not Node Is Nothing Then
            Dim Value As String = Node.InnerText

            Select Case NType
                Case NodeType.TypeInteger
                    ' The text goes through Format.ToComma first. If CInt cannot convert the
                    ' result it throws, and nothing here catches it.
                    Return CInt(Format.ToComma(Value))
                Case NodeType.TypeDouble
                    ' Returns Format.ToComma's result as it is, while a missing node gives a
                    ' Double 0.0.
                    Return Format.ToComma(Value)
                Case NodeType.TypeDate
                    Dim MyDate As DateTime
                    ' Parsed with the current culture. Text that does not parse returns Nothing,
                    ' the same as a missing node.
                    If DateTime.TryParse(Value, MyDate) Then
                        Return MyDate
                    Else
                        Return Nothing
                    End If
                Case NodeType.TypeLong
                    Return CLng(Format.ToComma(Value))
                Case NodeType.TypeXml
                    'z.B. für VendorSpecific, ... wobei dort #cdata-section enthalten sind
                    'im Attribut .innertext sind sie nicht mehr enthalten
                    Return Node.InnerXml
                Case Else
                    Return Value
            End Select

        Else
            Select Case NType
                Case NodeType.TypeInteger
                    Return 0
                Case NodeType.TypeDouble
                    Return 0.0
                Case NodeType.TypeDate
                    Return Nothing
                Case NodeType.TypeLong
                    Return 0L
                Case NodeType.TypeXml
                    Return ""
                Case Else
                    Return ""
            End Select
        End If
    End Function
    ''' <summary>
    ''' Gibt den Value von einem XMLAttribut zurück
    ''' </summary>
    ''' <param name="NodeAtt">NodeAttribut</param>
    ''' <param name="NType">Datentyp</param>
    ''' <returns>Node-Value</returns>
    Public Shared Function GetXMLValue(ByVal NodeAtt As XmlAttribute, ByVal NType As NodeType) As Object
        ' Same rules as the XmlNode overload, applied to an attribute.
        If Not NodeAtt Is Nothing Then
            Dim Value As String = NodeAtt.InnerText

            Select Case NType
                Case NodeType.TypeInteger
                    Return CInt(Format.ToComma(Value))
                Case NodeType.TypeDouble
                    Return Format.ToComma(Value)
                Case NodeType.TypeDate
                    Dim MyDate As DateTime
                    If DateTime.TryParse(Value, MyDate) Then
                        Return MyDate
                    Else
                        Return Nothing
                    End If
                Case NodeType.TypeLong
                    Return CLng(Format.ToComma(Value))
                Case NodeType.TypeXml
                    'z.B. für VendorSpecific, ... wobei dort #cdata-section enthalten sind
                    'im Attribut .innertext sind sie nicht mehr enthalten
                    Return NodeAtt.InnerXml
                Case Else
                    Return Value
            End Select

        Else
            Select Case NType
                Case NodeType.TypeInteger
                    Return 0
                Case NodeType.TypeDouble
                    Return 0.0
                Case NodeType.TypeDate
                    Return Nothing
                Case NodeType.TypeLong
                    Return 0L
                Case NodeType.TypeXml
                    Return ""
                Case Else
                    Return ""
            End Select
        End If
    End Function
    ''' <summary>
    ''' Gibt eine Zahl als String, so dass es als Wert im XML-File benutzt werden kann, zurück
    ''' </summary>
    ''' <param name="Value">Double-Wert</param>
    ''' <returns>XML-String</returns>
    Public Shared Function NumberToXMLString(ByVal Value As Object) As String
        ' -1 means no rounding; the value's own ToString is used.
        Return NumberToXMLString(Value, -1)
    End Function
    Public Shared Function NumberToXMLString(ByVal Value As Object, ByVal Rnd As Integer) As String
        Dim Text As String
        Dim Rounded As Double
        Dim ZeroChar As Char = "0"
        ' Non-numeric input, including Nothing, returns "".
        If IsNumeric(Value) = False Then
            Return ""
        Else
            If Rnd = -1 Then
                Text = Value.ToString
            Else
                Dim Formatter As New StringBuilder
                ' Builds a fixed format with Rnd decimals. Example: Rnd 2 gives "0.00", so 3.14159
                ' becomes "3.14" and 3 becomes "3.00". An Rnd below -1 makes Append throw.
                Formatter.Append("0.").Append(ZeroChar, Rnd)
                ' Math.Round rounds halves to even by default.
                Rounded = Math.Round(Value, Rnd)
                Text = Rounded.ToString(Formatter.ToString)
            End If
            ' Culture formatting may give a comma decimal separator, so the returned text always
            ' uses a period.
            Return Text.Replace(",", ".")
        End If
    End Function
    ''' <summary>
    ''' Gibt eine Boolean-Variable zurück, ob ein XML-Element existiert
    ''' </summary>
    ''' <param name="node">XML-Parent-Node</param>
    ''' <param name="xpath">XML-Anfrage</param>
    Public Shared Function NodeExists(ByVal node As XmlNode, ByVal xpath As String) As Boolean
        ' A Nothing node gives False. The xpath is used as given, without the case fallbacks of
        ' SelectSingleNode.
        If Not node Is Nothing Then
            If Not node.SelectSingleNode(xpath) Is Nothing Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Gibt eine Boolean-Variable zurück, ob ein XML-Attribut existiert
    ''' </summary>
    ''' <param name="node">XML-Node</param>
    ''' <param name="attribute">Attribut-Name</param>
    Public Shared Function AttributeExists(ByVal node As XmlNode, ByVal attribute As String) As Boolean
        ' node must not be Nothing.
        If Not node.Attributes(attribute) Is Nothing Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The element is created by xmlDoc but not appended anywhere; the caller must insert it.
    ''' Setting InnerText escapes markup characters in Value.
    ''' </summary>
    Public Shared Function AddTag(ByVal xmlDoc As XmlDocument, ByVal Name As String, ByVal Value As String) As XmlElement
        Dim NewChildTag As XmlElement = xmlDoc.CreateElement(Name)
        NewChildTag.InnerText = Value
        Return NewChildTag
    End Function
End Class
End Namespace
