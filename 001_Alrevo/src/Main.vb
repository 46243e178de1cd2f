' Main is a shared helper module for moving values between database fields, text and the file
' system. SQLExpr prepares text for embedding in SQL literals. NullCheck, NullString and TextToDbl
' convert between DBNull and display values. The rest locates the application folder and embedded
' images, removes duplicate list entries and checks for the administrator role.
Imports System.IO

Namespace Alrevo
    Public Module Main

#Region "Public functions and subs"

        Public Function SQLExpr(ByVal sExpr As String) As String

            ' Anführungszeichen zwischen Hochkomma gültig machen
            Dim Pos As Integer = -1
            ' InStr is 1-based, and Pos starts at -1 so the first search begins at position 1.
            ' After an apostrophe at Pos is doubled, the next search starts at Pos + 2, past the
            ' inserted one. For example, "O'Brien" becomes "O''Brien", the next search from
            ' position 4 finds nothing, and the loop ends.
            Do
                Pos = InStr(Pos + 2, sExpr, "'")
                If Pos > 0 Then
                    sExpr = Mid(sExpr, 1, Pos) & "'" & Mid(sExpr, Pos + 1)
                End If
            Loop Until Pos = 0

            ' Komma durch Punkt ersetzen (bei Zahlen)
            sExpr = Replace(sExpr, ",", ".")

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
        ''' Dropdown and Datum fall through to "". Any non-DBNull value, including Nothing, is
        ''' returned unchanged.
        ''' </summary>
        Public Function NullCheck(ByVal Feld As Object, ByVal Typ As FTyp) As Object

            If IsDBNull(Feld) Then
                If Typ = FTyp.Text Then
                    NullCheck = ""
                ElseIf Typ = FTyp.Zahl Then
                    NullCheck = 0
                ElseIf Typ = FTyp.ZahlToText Then
                    NullCheck = ""
                ElseIf Typ = FTyp.JaNein Then
                    NullCheck = False
                ElseIf Typ = FTyp.GetNothing Then
                    Return Nothing
                Else
                    NullCheck = ""
                End If
            Else
                Return Feld
            End If

        End Function


        Public Function NullString(ByVal Feld As Object, ByVal Typ As FTyp, Optional ByVal Rnd As Integer = 0) As String

            If IsDBNull(Feld) Then
                If Typ = FTyp.GetNothing Then
                    Return Nothing
                Else
                    Return ""
                End If
            Else
                If Typ = FTyp.Datum Then
                    ' The date text uses the current culture's short date format.
                    NullString = CType(Feld, Date).ToShortDateString
                ElseIf Typ = FTyp.Zahl Or Typ = FTyp.ZahlToText Then
                    ' For example, 12.345 with Rnd 1 gives "12.3". A value that cannot be
                    ' converted to Double makes CType throw.
                    NullString = Math.Round(CType(Feld, Double), Rnd).ToString
                Else
                    Return Feld.ToString
                End If

                Return NullString
            End If

        End Function

        ''' <summary>
        ''' Empty or non-numeric text becomes DBNull.Value, so the result can be stored directly in
        ''' a nullable numeric field.
        ''' </summary>
        Public Function TextToDbl(ByVal TextStr As String) As Object

            If TextStr = "" Then
                Return DBNull.Value
            End If
            If IsNumeric(TextStr) Then
                Return Double.Parse(TextStr)
            Else
                Return DBNull.Value
            End If

        End Function


        ' public Function to get application folder
        Public Function AppPath() As String

            Dim strAppPath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase)

            Return strAppPath

        End Function

        Public Function LoadImage(ByVal imageName As String) As System.Drawing.Bitmap

            ' Resource names are prefixed with "Alrevo.", so the caller passes only the embedded
            ' file name. If no resource with that name exists, the stream is Nothing and the
            ' Bitmap constructor throws.
            Dim image As New System.Drawing.Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Alrevo." & imageName))

            Return image

        End Function


        ' Remove double items in List(Of String)
        Public Function RemoveDoubleItems(List As List(Of String)) As List(Of String)

            Dim e As String
            Dim e_Dummy As New Dictionary(Of String, String)
            Dim e_list As New List(Of String)

            ' Each string is kept only at its first occurrence, and the original order is
            ' preserved. The default comparer is case-sensitive, and a Nothing entry makes
            ' ContainsKey throw.
            For Each e In List

                If Not e_Dummy.ContainsKey(e) Then
                    e_Dummy.Add(e, String.Empty)
                    e_list.Add(e)
                End If

            Next

            Return e_list

        End Function

        ''' <summary>
        ''' True when the program runs with the administrator role, as attaching a database file
        ''' to SQL Server needs on Windows Vista and later.
        ''' </summary>
        Public Function HasAdminRights() As Boolean
            Return New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent()).IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)
        End Function

#End Region

    End Module
End Namespace
