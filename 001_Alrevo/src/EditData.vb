' Builds one SQL INSERT or UPDATE statement, one field at a time, from the items of a Resco
' DetailView or from values passed in. The caller first sets EditTyp, Tabelle, EditID and
' DetailView, then calls NewString, then calls AddField once per column, and finally reads SQLstr.
' NewString fixes a template that holds placeholder markers. Every AddField call appends to the
' shared column and value strings and then rebuilds SQLstr from that template. As a result, SQLstr
' always holds the complete statement for the fields added so far.
Option Explicit On
Option Strict On

Imports Resco.Controls.DetailView
Imports Alrevo.Main

Namespace Alrevo
Public Class EditData

    ''' <summary>
    ''' Einfuegen makes NewString choose the INSERT template, and Bearbeiten makes it choose the
    ''' UPDATE template.
    ''' </summary>
    Public Enum ETyp
        Einfuegen
        Bearbeiten
    End Enum

    ''' <summary>
    ''' Decides how AddField writes the value. Text and Datum values are wrapped in single quotes,
    ''' Zahl values go through SQLExpr, and Dropdown and JaNein values are written without quotes.
    ''' </summary>
    Public Enum FTyp
        Text
        Zahl
        Dropdown
        Datum
        JaNein
    End Enum

    Private m_DetailView As Resco.Controls.DetailView.DetailView
    ''' <summary>
    ''' m_TemplateStr is written only by NewString. AddField never changes it; it copies it into
    ''' m_SQLstr on every call.
    ''' </summary>
    Private m_SQLstr, m_TemplateStr As String
    ''' <summary>
    ''' m_Str1 collects the column list for INSERT or the column=value pairs for UPDATE. m_Str2
    ''' collects the value list and is used only for INSERT.
    ''' </summary>
    Private m_Str1, m_Str2 As String
    ''' <summary>
    ''' While this is True, every added field ends with a comma. It must be set to False before the
    ''' last AddField, or the statement ends with a trailing comma.
    ''' </summary>
    Private m_Endkomma As Boolean = True
    Private m_EditTyp As ETyp
    ''' <summary>
    ''' m_EditID is pasted unquoted after "WHERE ID=", so it must already be valid SQL on its own.
    ''' </summary>
    Private m_EditID, m_Tabelle As String

    Public Property DetailView As Resco.Controls.DetailView.DetailView
        Get
            DetailView = m_DetailView
        End Get
        Set(ByVal Value As Resco.Controls.DetailView.DetailView)
            m_DetailView = Value
        End Set
    End Property
    Public Property SQLstr As String
        Get
            SQLstr = m_SQLstr
        End Get
        Set(ByVal Value As String)
            m_SQLstr = Value
        End Set
    End Property
    Public Property Endkomma As Boolean
        Get
            Endkomma = m_Endkomma
        End Get
        Set(ByVal Value As Boolean)
            m_Endkomma = Value
        End Set
    End Property
    Public Property EditTyp As ETyp
        Get
            EditTyp = m_EditTyp
        End Get
        Set(ByVal Value As ETyp)
            m_EditTyp = Value
        End Set
    End Property
    Public Property EditID As String
        Get
            EditID = m_EditID
        End Get
        Set(ByVal Value As String)
            m_EditID = Value
        End Set
    End Property
    Public Property Tabelle() As String
        Get
            Tabelle = m_Tabelle
        End Get
        Set(ByVal Value As String)
            m_Tabelle = Value
        End Set
    End Property

    ''' <summary>
    ''' Doubles every single quote: O'Neil becomes O''Neil. The search restarts two characters on,
    ''' so an inserted quote is never doubled again. Every comma becomes a period; numbers use it,
    ''' while text only has its quotes doubled.
    ''' </summary>
    Private Function SQLExpr(ByVal sExpr As String) As String
        ' Starting at -1 makes the first InStr search begin at position 1. For the input a'b, the
        ' quote is found at 2 and the string becomes a''b. The next search starts at 4 and returns
        ' 0, which ends the loop.
        Dim i As Integer = -1
        Do
            i = InStr(i + 2, sExpr, "'")
            If i > 0 Then sExpr = Mid$(sExpr, 1, i) + "'" + Mid$(sExpr, i + 1)
        Loop Until i = 0
        sExpr = Replace(sExpr, ",", ".")
        Return sExpr
    End Function
    ''' <summary>
    ''' Tabelle and EditID are read only here, so changing them later has no effect until NewString
    ''' runs again. Because this clears the accumulated strings, it also has to run before the first
    ''' AddField.
    ''' </summary>
    Public Sub NewString()
        m_Str1 = ""
        m_Str2 = ""
        m_SQLstr = ""
        If m_EditTyp = ETyp.Bearbeiten Then
            ' With Tabelle set to Dives and EditID set to 5, the template is "UPDATE Dives SET
            ' $$$STR1$$$ WHERE ID=5".
            m_TemplateStr = "UPDATE " + m_Tabelle + " SET $$$STR1$$$ WHERE ID=" + m_EditID
        ElseIf m_EditTyp = ETyp.Einfuegen Then
            m_TemplateStr = "INSERT INTO " + m_Tabelle + " ($$$STR1$$$) VALUES ($$$STR2$$$)"
        End If
    End Sub
    Public Sub New()
    End Sub
    ''' <summary>
    ''' A Wert that is passed in replaces the value read from the DetailView item called Feldname.
    ''' For Dropdown and Datum, however, that item is still read even when Wert is given.
    ''' </summary>
    Public Sub AddField(ByVal Feldname As String, ByVal Feldtyp As FTyp, Optional ByVal Wert As String = Nothing)
        Dim vergl As String
        vergl = ""
        If IsDBNull(Wert) Then Wert = Nothing
        If m_Endkomma Then vergl = ","
        ' Because each call starts again from the template and inserts the full accumulated
        ' strings, fields are never substituted twice.
        m_SQLstr = m_TemplateStr
        If m_EditTyp = ETyp.Einfuegen Then
            Select Case Feldtyp
                ' Case 0 is FTyp.Text. Quotes are doubled here, but commas are kept, unlike
                ' numbers that pass through SQLExpr.
                Case 0 ' Text Eingabe
                    If IsNothing(Wert) Then Wert = CType(m_DetailView.Items.Item(Feldname).Value, String)
                    m_Str1 = m_Str1 + Feldname + vergl
                    m_Str2 = m_Str2 + "'" + Replace(Wert, "'", "''") + "'" + vergl

                Case FTyp.Zahl ' Zahl
                    If IsNothing(Wert) Then Wert = CType(m_DetailView.Items.Item(Feldname).Value, String)
                    ' An empty number becomes the bare keyword Null. SQLExpr leaves that word
                    ' unchanged.
                    If Wert = "" Then Wert = "Null"
                    m_Str1 = m_Str1 + Feldname + vergl
                    ' SQLExpr turns a decimal comma into a period, so an input of 3,5 is written
                    ' as 3.5.
                    m_Str2 = m_Str2 + SQLExpr(Wert) + vergl

                Case FTyp.Dropdown ' Combofeld
                    Dim cbx As ItemComboBox
                    cbx = CType(m_DetailView.Items.Item(Feldname), ItemComboBox)
                    ' The position of the selected entry is stored, not its text. If nothing is
                    ' selected, the index is -1.
                    If IsNothing(Wert) Then Wert = cbx.SelectedIndex.ToString
                    m_Str1 = m_Str1 + Feldname + vergl
                    m_Str2 = m_Str2 + Wert + vergl

                Case FTyp.Datum ' Datum
                    ' Date.Parse runs even when Wert is supplied, so an unparsable control value
                    ' throws an exception here. The format writes month, day and four-digit year,
                    ' separated by periods.
                    Dim dDat As Date = Date.Parse(CType(m_DetailView.Items.Item(Feldname).Value, String))
                    If IsNothing(Wert) Then Wert = dDat.ToString("MM.dd.yyyy")
                    m_Str1 = m_Str1 + Feldname + vergl
                    m_Str2 = m_Str2 + "'" + Wert + "'" + vergl

                Case FTyp.JaNein ' Ja / Nein 
                    ' The control's Boolean value is written as 1 or 0.
                    If IsNothing(Wert) Then Wert = CType(IIf(CType(m_DetailView.Items.Item(Feldname).Value, System.Boolean), "1", "0"), System.String)
                    m_Str1 = m_Str1 + Feldname + vergl
                    m_Str2 = m_Str2 + Wert + vergl
            End Select

            ' For INSERT, both placeholders are replaced each time, keeping the column and value
            ' lists in step.
            m_SQLstr = Replace(m_SQLstr, "$$$STR1$$$", m_Str1)
            m_SQLstr = Replace(m_SQLstr, "$$$STR2$$$", m_Str2)
        ElseIf m_EditTyp = ETyp.Bearbeiten Then
            Select Case Feldtyp
                Case 0 'Text Eingabe
                    If IsNothing(Wert) Then Wert = CType(m_DetailView.Items.Item(Feldname).Value, String)
                    m_Str1 = m_Str1 + Feldname + "='" + Replace(Wert, "'", "''") + "'" + vergl

                Case FTyp.Zahl ' Zahl
                    If IsNothing(Wert) Then Wert = CType(m_DetailView.Items.Item(Feldname).Value, String)
                    If Wert = "" Then Wert = "Null"
                    m_Str1 = m_Str1 + Feldname + "=" + SQLExpr(Wert) + vergl

                Case FTyp.Dropdown ' Combofeld
                    Dim cbx As ItemComboBox
                    cbx = CType(m_DetailView.Items.Item(Feldname), ItemComboBox)
                    If IsNothing(Wert) Then Wert = cbx.SelectedIndex.ToString
                    m_Str1 = m_Str1 + Feldname + "=" + Wert + vergl

                Case FTyp.Datum 'Datum
                    Dim dDat As Date = Date.Parse(CType(m_DetailView.Items.Item(Feldname).Value, String))
                    If IsNothing(Wert) Then Wert = dDat.ToString("MM.dd.yyyy")
                    m_Str1 = m_Str1 + Feldname + "='" + Wert + "'" + vergl

                Case FTyp.JaNein ' Ja / Nein 
                    If IsNothing(Wert) Then Wert = CType(IIf(CType(m_DetailView.Items.Item(Feldname).Value, System.Boolean), "1", "0"), System.String)
                    m_Str1 = m_Str1 + Feldname + "=" + Wert + vergl
            End Select

            ' The UPDATE template has only the STR1 placeholder. m_Str2 stays empty in this mode.
            m_SQLstr = Replace(m_SQLstr, "$$$STR1$$$", m_Str1)
        End If

    End Sub

End Class
End Namespace
