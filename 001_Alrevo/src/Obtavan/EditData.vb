Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports Resco.Controls.DetailView
Imports Resco.Controls.AdvancedList
Imports LanguageDLL
Namespace Obtavan

''' <summary>
''' Builds one INSERT or UPDATE statement field by field: set Tabelle, EditTyp, EditID for updates
''' and DetailView, call NewString, then call AddField for each column and read SQLstr.
''' </summary>
Public Class EditData
    ''' <summary>
    ''' This is separate from Main.FTyp and numbered differently: Dropdown is 2 here and 3 there, so
    ''' values cannot be cast between the two.
    ''' </summary>
    Public Enum FTyp
        Text
        Zahl
        Dropdown
        Datum
        JaNein
    End Enum
    Public Enum ETyp
        Einfuegen
        Bearbeiten
    End Enum

    Private m_DetailView As DetailView
    Private m_SQLstr As String
    Private m_TemplateStr As String
    Private m_Str1 As String
    Private m_Str2 As String
    ''' <summary>
    ''' While this is True, every AddField puts a comma after its field, so it must be set False
    ''' before the last AddField. Fields A then B, with False on B, give "A,B"; otherwise the list
    ''' ends in "A,B,".
    ''' </summary>
    Private m_Endkomma As Boolean = True
    Private m_EditTyp As ETyp
    Private m_EditID As String
    Private m_Tabelle As String

    Public Property DetailView() As DetailView
        Get
            Return m_DetailView
        End Get
        Set(ByVal Value As DetailView)
            m_DetailView = Value
        End Set
    End Property

    Public Property SQLstr() As String
        Get
            Return m_SQLstr
        End Get
        Set(ByVal Value As String)
            m_SQLstr = Value
        End Set
    End Property

    Public Property Endkomma() As Boolean
        Get
            Return m_Endkomma
        End Get
        Set(ByVal Value As Boolean)
            m_Endkomma = Value
        End Set
    End Property

    Public Property EditTyp() As ETyp
        Get
            Return m_EditTyp
        End Get
        Set(ByVal Value As ETyp)
            m_EditTyp = Value
        End Set
    End Property

    Public Property EditID() As String
        Get
            Return m_EditID
        End Get
        Set(ByVal Value As String)
            m_EditID = Value
        End Set
    End Property

    Public Property Tabelle() As String
        Get
            Return m_Tabelle
        End Get
        Set(ByVal Value As String)
            m_Tabelle = Value
        End Set
    End Property

    Private Function SQLExpr(ByVal sExpr As String) As String
        Dim lngPosition As Integer

        lngPosition = -1

        Do
            lngPosition = InStr(lngPosition + 2, sExpr, "'")
            If lngPosition > 0 Then
                sExpr = Mid(sExpr, 1, lngPosition) & "'" & Mid(sExpr, lngPosition + 1)
            End If
        Loop Until lngPosition = 0

        'Komma (,) in Punkt (.) verwandeln
        sExpr = Replace(sExpr, ",", ".", , , CompareMethod.Binary)

        SQLExpr = sExpr
    End Function

    ''' <summary>
    ''' Call this after EditTyp, Tabelle and EditID are set, since they are copied into the template
    ''' here. EditID goes in unquoted.
    ''' </summary>
    Public Sub NewString()
        m_Str1 = ""
        m_Str2 = ""
        m_SQLstr = ""
        If m_EditTyp = ETyp.Bearbeiten Then 'Update
            m_TemplateStr = "UPDATE " & m_Tabelle & " SET $$$STR1$$$ WHERE ID=" & m_EditID
        ElseIf m_EditTyp = ETyp.Einfuegen Then  'Insert
            m_TemplateStr = "INSERT INTO " & m_Tabelle & " ($$$STR1$$$) VALUES ($$$STR2$$$)"
        End If

    End Sub

    Public Sub AddField(ByVal Feldname As String, ByVal Feldtyp As FTyp, Optional ByVal Wert As String = Nothing)
        Dim komma As String = ""
        Dim datSplit As Date

        If IsDBNull(Wert) Then Wert = Nothing

        If m_Endkomma Then
            komma = ","
        End If

        ' The template is filled again with the whole list so far, so SQLstr holds a complete
        ' statement after every call.
        m_SQLstr = m_TemplateStr

        'Insert into
        If m_EditTyp = ETyp.Einfuegen Then
            '-------------------------------------
            ' String wird zusammengebastelt
            '-------------------------------------
            ' Feldname1,,Feldname2,
            ' '10',,'15',
            If Feldtyp = FTyp.Text Then 'Text
                'Feld einlesen
                If IsNothing(Wert) Then Wert = CStr(m_DetailView.Items(Feldname).Value)  'hier Text lesen
                'Komma und SQL-String als Field einsetzen
                m_Str1 = m_Str1 & Feldname & komma
                ' A passed Wert is used instead of the control value, and only Nothing reads the
                ' control, so an empty string is kept as given. Text only has its quotes doubled,
                ' so its commas are kept.
                m_Str2 = m_Str2 & "'" & Replace(Wert, "'", "''") & "'" & komma
            ElseIf Feldtyp = FTyp.Zahl Then 'Zahl
                'Feld einlesen
                If IsNothing(Wert) Then Wert = CStr(m_DetailView.Items(Feldname).Value)
                ' An empty number becomes an unquoted Null. Numbers also pass through SQLExpr, so
                ' 1,5 is stored as 1.5.
                If Wert = "" Then Wert = "Null"
                'Komma und SQL-String als Field einsetzen
                m_Str1 = m_Str1 & Feldname & komma
                m_Str2 = m_Str2 & SQLExpr(Wert) & komma
            ElseIf Feldtyp = FTyp.Dropdown Then  'Combo
                'Feld einlesen
                'Die Variable currentItem hat die Eigenschaften vom Dropdown-Menü
                Dim currentItem As Resco.Controls.DetailView.ItemComboBox = CType(m_DetailView.Items(Feldname), Resco.Controls.DetailView.ItemComboBox)
                ' The selected index is stored, not the shown text, and FillDetailView2 reads it
                ' back as SelectedIndex.
                If IsNothing(Wert) Then Wert = currentItem.SelectedIndex.ToString
                'Komma und SQL-String als Field einsetzen
                m_Str1 = m_Str1 & Feldname & komma
                m_Str2 = m_Str2 & Wert & komma
            ElseIf Feldtyp = FTyp.Datum Then    'Zahl in Textformat umwandeln!
                'Feld einlesen
                datSplit = Date.Parse(CStr(m_DetailView.Items(Feldname).Value))
                ' The control must hold a parsable date even when Wert is given, because it is
                ' parsed first. The date is written month first with points, as MM.dd.yyyy.
                If IsNothing(Wert) Then Wert = datSplit.ToString("MM.dd.yyyy")
                'Komma und SQL-String als Field einsetzen
                m_Str1 = m_Str1 & Feldname & komma
                m_Str2 = m_Str2 & "'" & Wert & "'" & komma
            ElseIf Feldtyp = FTyp.JaNein Then
                'Feld einlesen
                If IsNothing(Wert) Then Wert = CStr(IIf(CBool(m_DetailView.Items(Feldname).Value), "1", "0"))
                'Komma und SQL-String als Field einsetzen
                m_Str1 = m_Str1 & Feldname & komma
                ' Yes/no values are written as 1 or 0.
                m_Str2 = m_Str2 & Wert & komma
            End If

            '-------------------------------------
            ' ganzen String zusammensetzen
            '-------------------------------------
            m_SQLstr = Replace(m_SQLstr, "$$$STR1$$$", m_Str1)
            m_SQLstr = Replace(m_SQLstr, "$$$STR2$$$", m_Str2)

            'Update set
        ElseIf m_EditTyp = ETyp.Bearbeiten Then
            '-------------------------------------
            ' String wird zusammengebastelt
            '-------------------------------------
            ' Feldname1=,Feldname2=Wert,
            ' Feldname1='10',Feldname='15',
            If Feldtyp = FTyp.Text Then ' Text
                'Feld einlesen
                If IsNothing(Wert) Then Wert = CStr(m_DetailView.Items(Feldname).Value)  'hier Text lesen
                'Komma und SQL-String als Field einsetzen
                m_Str1 = m_Str1 & Feldname & "='" & Replace(Wert, "'", "''") & "'" & komma
            ElseIf Feldtyp = FTyp.Zahl Then ' Zahl
                'Feld einlesen
                If IsNothing(Wert) Then Wert = CStr(m_DetailView.Items(Feldname).Value)
                ' UPDATE follows the same rules as INSERT but writes Name=value pairs into the SET
                ' list only.
                If Wert = "" Then Wert = "Null"
                'Komma und SQL-String als Field einsetzen
                m_Str1 = m_Str1 & Feldname & "=" & SQLExpr(Wert) & komma
            ElseIf Feldtyp = FTyp.Dropdown Then  'Combo
                'Feld einlesen
                'Die Variable currentItem hat die Eigenschaften vom Dropdown-Menü
                Dim currentItem As Resco.Controls.DetailView.ItemComboBox = CType(m_DetailView.Items(Feldname), Resco.Controls.DetailView.ItemComboBox)
                If IsNothing(Wert) Then Wert = currentItem.SelectedIndex.ToString
                'Komma und SQL-String als Field einsetzen
                m_Str1 = m_Str1 & Feldname & "=" & Wert & komma
            ElseIf Feldtyp = FTyp.Datum Then    'Zahl in Textformat umwandeln!
                'Feld einlesen
                datSplit = Date.Parse(CStr(m_DetailView.Items(Feldname).Value))
                If IsNothing(Wert) Then Wert = datSplit.ToString("MM.dd.yyyy")
                'Komma und SQL-String als Field einsetzen
                m_Str1 = m_Str1 & Feldname & "='" & Wert & "'" & komma
            ElseIf Feldtyp = FTyp.JaNein Then
                'Feld einlesen
                If IsNothing(Wert) Then Wert = CStr(IIf(CBool(m_DetailView.Items(Feldname).Value), "1", "0"))
                'Komma und SQL-String als Field einsetzen
                m_Str1 = m_Str1 & Feldname & "=" & Wert & komma
            End If

            'Update str bestimmen
            m_SQLstr = Replace(m_SQLstr, "$$$STR1$$$", m_Str1)
        End If

    End Sub

    Public Sub New()
    End Sub

End Class

End Namespace
