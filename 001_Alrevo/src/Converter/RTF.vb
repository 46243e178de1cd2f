' Turns RTF into plain text through a RichTextBox, recognises RTF by its opening control word, and
' flattens line breaks into a single line for use in SQL text.
Namespace Alrevo.Converter
Public Class RTF
    ''' <summary>
    ''' Wandelt einen RTF-Text in reinen Text um.
    ''' </summary>
    Public Shared Function ToText(ByVal input As String) As String
        Dim Text As String = String.Empty

        Try
            Using RichTextBox As New System.Windows.Forms.RichTextBox()
                RichTextBox.Rtf = input
                Text = RichTextBox.Text
            End Using

        Catch ex As Exception
            ' A parse failure, such as text that is not RTF at all, gives back the input unchanged
            ' rather than an empty string.
            Text = input
        End Try

        Return Text
    End Function

    Public Shared Function IsRTF(ByVal input As String) As Boolean
        ' The check ignores case, so "{\RTF1" also counts; a Nothing input throws from ToLower.
        Return input.ToLower().StartsWith("{\rtf")
    End Function
    ''' <summary>
    ''' Streicht LineFeed zum benutzen in einer SQL-Anfrage
    ''' </summary>
    Public Shared Function ReplaceLineFeed(ByVal input As String) As String
        Return ReplaceLineFeed(input, " ")
    End Function
    ''' <summary>
    ''' LF is replaced before CR is dropped, so CRLF and LF each become one LFChar while a lone CR
    ''' simply vanishes: "a" &amp; vbCrLf &amp; "b" with the default gives "a b".
    ''' </summary>
    Public Shared Function ReplaceLineFeed(ByVal input As String, ByVal LFChar As String) As String
        Return input.Replace(vbLf, LFChar).Replace(vbCr, "")
    End Function

End Class
End Namespace
