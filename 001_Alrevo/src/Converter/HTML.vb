Imports System.Text.RegularExpressions

Namespace Alrevo.Converter
Public Class HTML
    Private Declare Function GetSysColor Lib "user32" (ByVal nIndex As Long) As Long
    ''' <summary>
    ''' macht aus Text HTML (z.B. ä => &auml;
    ''' </summary>
    ''' <param name="Value">Text</param>
    ''' <returns>Text in HTML</returns>
    Public Shared Function TextToHTML(ByVal Value As Object) As String
        If Format.IsNull(Value) Then
            Return ""
        Else
            ' Null input returns "". Umlauts and ß become named entities and < and > are escaped.
            ' Single quotes are doubled rather than turned into an entity.
            Return Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Value.ToString(), "ä", "&auml;"), "Ä", "&Auml;"), "ö", "&ouml;"), "Ö", "&Ouml;"), "ü", "&uuml;"), "Ü", "&Uuml;"), "ß", "&szlig;"), ">", "&gt;"), "<", "&lt;"), "'", "''")
        End If
    End Function
    ''' <summary>
    ''' macht aus Text HTML (z.B. ä => &auml;, ° => &deg;)
    ''' </summary>
    ''' <param name="Value">Text</param>
    ''' <returns>Text in HTML</returns>
    Public Shared Function TextToHTML2(ByVal Value As Object) As String
        ' The ampersand and the single quote become entities here, so the page shows them as
        ' typed; TextToHTML itself doubles single quotes for the MySQL export's SQL.
        Dim Text As String = TextToHTML(Replace(Replace(Format.ToNormalString(Value), "&", "&amp;"), "'", "&#39;"))

        Text = Replace(Text, """", "&quot;")
        Text = Replace(Text, "°", "&deg;")
        ' CRLF is replaced before a lone LF or CR, so one Windows line break gives a single <br>.
        Text = Replace(Text, vbCrLf, "<br>")
        Text = Replace(Text, vbLf, "<br>")
        Text = Replace(Text, vbCr, "<br>")

        ' Never returns an empty string; empty or null input gives &nbsp;.
        If Text = "" Then Text = "&nbsp;"

        Return Text
    End Function

    Public Shared Function GetHTMLColor(ByVal Col As System.Drawing.Color) As String
        Return System.Drawing.ColorTranslator.ToHtml(Col)
    End Function

    Public Shared Function GetPlainText(ByVal HtmlText As Object) As String
        If Format.IsNull(HtmlText) Then
            Return ""
        Else
            Dim Text As String
            ' Line breaks become CRLF before the tags are stripped; otherwise the regex would
            ' remove them.
            Text = HtmlText.ToString.Replace("<br>", vbCrLf).Replace("<br/>", vbCrLf).Replace("<br />", vbCrLf).Replace("&nbsp;", " ")
            ' The lazy (.|\n) match also removes tags that span several lines.
            Text = Regex.Replace(Text, "<(.|\n)*?>", "")
            ' Entities are decoded last, so a decoded &lt; or &gt; is not mistaken for a tag and
            ' stripped.
            Return System.Web.HttpUtility.HtmlDecode(Text)
        End If
    End Function

End Class
End Namespace
