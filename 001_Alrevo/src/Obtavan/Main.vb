' Shared helpers for the program. SQLExpr prepares a value for literal SQL text, NullCheck and
' TextToDbl convert between database nulls and UI values, and AppPath and LoadImage locate the
' running assembly's folder and its embedded bitmaps.
Imports System.IO
Imports System.Reflection

Namespace Obtavan
Module Main

    Public Function SQLExpr(ByVal sExpr As String) As String
        Dim lngPosition As Integer

        lngPosition = -1

        Do
            ' The search restarts two past the last hit so the quote just doubled is skipped: in
            ' O'Neil the hit at 2 gives O''Neil, and the next search starts at 4.
            lngPosition = InStr(lngPosition + 2, sExpr, "'")
            If lngPosition > 0 Then
                sExpr = Mid(sExpr, 1, lngPosition) & "'" & Mid(sExpr, lngPosition + 1)
            End If
        Loop Until lngPosition = 0

        'Komma (,) in Punkt (.) verwandeln
        sExpr = Replace(sExpr, ",", ".", , , CompareMethod.Binary)

        SQLExpr = sExpr
    End Function

    Public Enum FTyp
        Text
        Zahl
        ZahlToText
        Dropdown
        Datum
        JaNein
        GetNothing
    End Enum

    ''' <summary>
    ''' Turns DBNull into a default for the type: 0 for Zahl, False for JaNein, Nothing for
    ''' GetNothing and an empty string otherwise; other values pass through unchanged.
    ''' </summary>
    Public Function NullCheck(ByVal Feld As Object, ByVal Typ As FTyp) As Object
        If IsDBNull(Feld) = True Then
            If Typ = FTyp.Text Then
                NullCheck = ""
            ElseIf Typ = FTyp.Zahl Then
                NullCheck = 0
            ElseIf Typ = FTyp.ZahlToText Then
                NullCheck = ""
            ElseIf Typ = FTyp.JaNein Then
                NullCheck = False
            ElseIf Typ = FTyp.GetNothing Then
                NullCheck = Nothing
            Else
                NullCheck = ""
            End If
        Else
            NullCheck = Feld
        End If
    End Function

    ''' <summary>
    ''' Empty or non-numeric text becomes DBNull so it can be stored as a database null; "3.5"
    ''' yields a Double.
    ''' </summary>
    Public Function TextToDbl(ByVal TextStr As String) As Object
        If TextStr = "" Then
            TextToDbl = DBNull.Value
        Else
            If IsNumeric(TextStr) Then
                TextToDbl = Double.Parse(TextStr)
            Else
                TextToDbl = DBNull.Value
            End If
        End If
    End Function

    Public Function AppPath() As String
        AppPath = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly.GetName.CodeBase)
    End Function

    Public Function LoadImage(ByVal imageName As String) As Bitmap
        ' The resource name is "Obtavan." plus imageName, so the name must match an embedded
        ' resource exactly.
        LoadImage = New Bitmap(Assembly.GetExecutingAssembly.GetManifestResourceStream("Obtavan." & imageName))
    End Function

End Module
End Namespace
