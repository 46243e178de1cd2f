Namespace Alrevo.Converter
Public Class SQL
    ''' <summary>
    ''' bereinigt einen SQLString
    ''' </summary>
    ''' <param name="SQLString">SQL-Text</param>
    ''' <returns>bereinigtet SQLString</returns>
    Public Shared Function ToSQLString(ByVal SQLString As String) As String
        ' Starting at -1 makes the first search begin at position 1.
        Dim Position As Integer = -1

        Do
            ' Each found quote gets a second one inserted right after it. The next search starts
            ' past both, so an inserted quote is never found again. Example: "it's" becomes
            ' "it''s".
            Position = InStr(Position + 2, SQLString, "'")
            If Position > 0 Then
                SQLString = Mid(SQLString, 1, Position) & "'" & _
                            Mid(SQLString, Position + 1)
            End If
        Loop While Position <> 0

        Return SQLString
    End Function

    ''' <summary>
    ''' bereinigt Zahlen, wenn sie in SQL eingebaut werden
    ''' </summary>
    ''' <param name="SQLString">enthält Nummer</param>
    ''' <returns>bereinigter Text</returns>
    Public Shared Function ToSQLNumber(ByVal SQLString As String) As String
        ' Example: "3,5" gives "3.5", which reads as a numeric literal in SQL.
        Return Replace(SQLString, ",", ".")
    End Function

    ''' <summary>
    ''' Spalten (Columns) für SQL-Anfrage von Array in String wandeln (aus Columns(0) wird x, Columns(1) wird x, ...) als x,x
    ''' </summary>
    ''' <param name="Columns">Spaltenname-Array</param>
    Public Shared Function ColumnArrayToString(ByVal Columns As String()) As String
        Dim SQL As String = ""

        'spalten eintragen
        For Each column As String In Columns
            SQL = SQL + column + ","
        Next
        'das letzte Komma abschneiden
        SQL = SQL.TrimEnd(",")

        Return SQL
    End Function

    Public Shared Function CombineWhere(ByVal OptionalWhere As String) As String
        If OptionalWhere <> "" Then
            Return " WHERE " & OptionalWhere
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Verbinden vorhandener Where-Argumente (aus Where in Where wird Where and (Where))
    ''' </summary>
    ''' <param name="ExistingWhere">vorhandenes Where</param>
    ''' <param name="OptionalWhere">einzufügendes Where</param>
    Public Shared Function CombineWhere(ByVal ExistingWhere As String, ByVal OptionalWhere As String) As String
        If OptionalWhere <> "" Then
            ' Each part is wrapped in parentheses so an OR inside one part cannot bind across the
            ' AND. An empty OptionalWhere returns ExistingWhere unchanged.
            Return "(" & ExistingWhere & ") AND (" & OptionalWhere & ")"
        Else
            Return ExistingWhere
        End If
    End Function
End Class
End Namespace
