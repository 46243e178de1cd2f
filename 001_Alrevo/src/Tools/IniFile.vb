Imports System.IO

Namespace Alrevo.Tools
    ''' <summary>
    ''' Reads the values of an INI file ([Section] lines, then Key=Value lines). Section and key
    ''' names ignore case; a missing file, section or key gives the default.
    ''' </summary>
    Public Class IniFile

        ''' <summary>
        ''' Keys are the section and key names joined by "|", for example "Main|Width"; the comparer
        ''' makes lookups ignore case.
        ''' </summary>
        Private ReadOnly Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(FileName As String)
            ' An empty file name or a missing file leaves the dictionary empty, so every lookup
            ' returns its default.
            If String.IsNullOrEmpty(FileName) OrElse Not IO.File.Exists(FileName) Then Return
            ' Key=Value lines before the first [Section] line are stored under the empty section
            ' name.
            Dim Section As String = ""
            For Each Line As String In IO.File.ReadAllLines(FileName, Text.Encoding.Default)
                Line = Line.Trim
                If Line.StartsWith("[") AndAlso Line.EndsWith("]") Then
                    Section = Line.Substring(1, Line.Length - 2).Trim
                ElseIf Line.Contains("=") AndAlso Not Line.StartsWith(";") Then
                    Dim i As Integer = Line.IndexOf("="c)
                    ' Only the first "=" splits the line, so "Path=a=b" stores "a=b". A repeated
                    ' key keeps its last value.
                    Values(Section & "|" & Line.Substring(0, i).Trim) = Line.Substring(i + 1).Trim
                End If
            Next
        End Sub

        Public Function GetString(Section As String, Key As String, Optional DefaultValue As String = "") As String
            Dim Value As String = Nothing
            If Values.TryGetValue(Section & "|" & Key, Value) Then Return Value
            Return DefaultValue
        End Function

        Public Function GetInteger(Section As String, Key As String, Optional DefaultValue As Integer = 0) As Integer
            Dim Value As Integer
            ' A missing key gives "", which fails to parse, so the default is returned, just as it
            ' is for non-numeric text.
            If Integer.TryParse(GetString(Section, Key), Value) Then Return Value
            Return DefaultValue
        End Function

    End Class
End Namespace
