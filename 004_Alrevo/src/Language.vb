' Picks a display language from the current culture or from a caller's choice, and serves
' localized strings from embedded resources whose base name is "Alrevo." plus the selected enum
' member's name. Each lookup builds a fresh ResourceManager from the current selection, so a
' change takes effect on the next call. The single-ID LoadText does the real work. The parameter,
' range and colon overloads all call it and then adjust its result. Only the SelectedLanguage
' setter raises LanguageChanged; the constructors and SetLanguage change the field silently.
Imports System.Globalization
Imports System.Resources
Imports System.Reflection

Public Class Language

#Region "Constructors"

    Public Sub New()
        ' Only the two-letter code is checked, so "de-AT" and "de-CH" both give German, and "nb"
        ' and "nn" both give Norwegian. Any unlisted code, including Icelandic's, falls back to
        ' English.
        Select Case CultureInfo.CurrentCulture.TwoLetterISOLanguageName
            Case "cs"
                m_SelectedLanguage = eLanguages.Czech
            Case "da"
                m_SelectedLanguage = eLanguages.Danish
            Case "nl"
                m_SelectedLanguage = eLanguages.Dutch
            Case "en"
                m_SelectedLanguage = eLanguages.English
            Case "fi"
                m_SelectedLanguage = eLanguages.Finnish
            Case "fr"
                m_SelectedLanguage = eLanguages.French
            Case "de"
                m_SelectedLanguage = eLanguages.German
            Case "it"
                m_SelectedLanguage = eLanguages.Italian
            Case "nb", "nn"
                m_SelectedLanguage = eLanguages.Norwegian
            Case "pl"
                m_SelectedLanguage = eLanguages.Polish
            Case "pt"
                ' Only the exact name "pt-BR" gives PortugueseBR; "pt-PT" and any other Portuguese
                ' culture give Portuguese.
                If CultureInfo.CurrentCulture.Name = "pt-BR" Then
                    m_SelectedLanguage = eLanguages.PortugueseBR
                Else
                    m_SelectedLanguage = eLanguages.Portuguese
                End If
            Case "ru"
                m_SelectedLanguage = eLanguages.Russian
            Case "es"
                m_SelectedLanguage = eLanguages.Spanish
            Case "sv"
                m_SelectedLanguage = eLanguages.Swedish
            Case "tr"
                m_SelectedLanguage = eLanguages.Turkish
            Case "ca"
                m_SelectedLanguage = eLanguages.Catalan
            Case "hu"
                m_SelectedLanguage = eLanguages.Hungarian
            Case "ja"
                m_SelectedLanguage = eLanguages.Japanese
            Case Else
                m_SelectedLanguage = eLanguages.English
        End Select

    End Sub

    ''' <summary>
    ''' Sets the selection directly, without raising LanguageChanged.
    ''' </summary>
    Public Sub New(ByVal SelLanguage As eLanguages)

        m_SelectedLanguage = SelLanguage

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Member names are used as they are for the resource base-name suffix, for GetLanguageArray
    ''' and for SetLanguage, so renaming a member changes which resource is loaded.
    ''' </summary>
    Public Enum eLanguages
        English
        German
        Dutch
        Italian
        French
        Spanish
        Portuguese
        Czech
        Swedish
        Finnish
        Norwegian
        Danish
        Russian
        Polish
        Turkish
        Catalan
        Icelandic
        PortugueseBR
        Hungarian
        Japanese
    End Enum


    Public Event LanguageChanged(ByVal NewLang As eLanguages)
    Private m_SelectedLanguage As eLanguages

    Public Property SelectedLanguage() As eLanguages
        Get
            Return m_SelectedLanguage
        End Get
        Set(ByVal value As eLanguages)
            m_SelectedLanguage = value
            ' The event fires on every assignment, even when the value equals the current
            ' selection.
            RaiseEvent LanguageChanged(value)
        End Set
    End Property

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Builds the base name from the selected member, for example Czech gives "Alrevo.Czech". A
    ''' new manager is created on every call.
    ''' </summary>
    Private Function GetResMan() As ResourceManager
        Dim ResManFilenameString As String

        Try
            ' If the name lookup throws, the English resource base name is used instead.
            ResManFilenameString = "Alrevo." & System.Enum.GetName(GetType(eLanguages), m_SelectedLanguage)
        Catch Ex As System.Exception
            ResManFilenameString = "Alrevo.English"
        End Try

        Return New ResourceManager(ResManFilenameString, System.Reflection.Assembly.GetExecutingAssembly())
    End Function

    Public Function LoadText(ByVal ResID As Long) As String
        Dim Text As String
        Dim ResStringKey As String
        Dim ResMan As ResourceManager

        ResMan = GetResMan()

        ' Keys are "str" plus the decimal ID, so ID 42 reads key "str42".
        ResStringKey = "str" & ResID.ToString
        Try
            Text = ResMan.GetString(ResStringKey)
        Catch Ex As System.Exception
            Text = "### error loading text " & ResID.ToString & " ###"
        End Try

        ' A missing key and an empty string get the same marker text, which includes the ID, so
        ' callers never receive Nothing.
        If IsNothing(Text) OrElse Text = "" Then
            Text = "### error loading text " & ResID.ToString & " ###"
        End If
        ' The literal two-character sequence "/n" in resource text becomes CR LF, so "A/nB" is
        ' returned as two lines.
        Text = Text.Replace("/n", ControlChars.CrLf)

        Return Text

    End Function

    Public Function LoadText(ByVal ResID As Long, ByVal Param1 As String) As String
        Dim Temp_Teststring As String

        ' Bestimmten Text aus Tabelle auslesen

        Temp_Teststring = Me.LoadText(ResID)
        ' Every occurrence of "%1" is replaced as plain text, with no escaping.
        Temp_Teststring = Temp_Teststring.Replace("%1", Param1)
        LoadText = Temp_Teststring

    End Function

    Public Function LoadText(ByVal ResID As Long, ByVal Param1 As String, ByVal Param2 As String) As String
        Dim Temp_Teststring As String

        ' Bestimmten Text aus Tabelle auslesen

        Temp_Teststring = Me.LoadText(ResID)
        Temp_Teststring = Temp_Teststring.Replace("%1", Param1)
        ' "%1" is substituted first, so a Param1 containing "%2" is itself replaced: Param1 "%2"
        ' and Param2 "x" give "x".
        Temp_Teststring = Temp_Teststring.Replace("%2", Param2)
        LoadText = Temp_Teststring

    End Function

    Public Function LoadText(ByVal ResID1 As Long, ByVal ResID2 As Long) As List(Of String)
        Dim ResList As New List(Of String)
        Dim ResID As Long
        Dim Text As String

        ResList.Clear()

        ' The range is inclusive, so 10 to 12 gives three strings, and ResID1 greater than ResID2
        ' gives an empty list.
        For ResID = ResID1 To ResID2
            Text = LoadText(ResID)
            ResList.Add(Text)
        Next

        Return ResList

    End Function

    Public Function LoadText(ByVal ResID As Long, ByVal RemoveColon As Boolean) As String
        Dim Text As String

        ' Get text from resource and delete or not delete the colon

        Text = LoadText(ResID)
        If RemoveColon Then
            ' Removes every colon in the text, not just a trailing one.
            Text = Text.Replace(":", "")
        End If
        Return Text

    End Function

    Public Function LoadText() As IDictionaryEnumerator
        Dim Reader As System.Collections.IDictionaryEnumerator

        ' Ressource einlesen

        Dim resmgr As ResourceManager
        resmgr = GetResMan()

        Dim resset As ResourceSet
        ' The base name already fixes the language. The enumerator yields raw entries keyed like
        ' "str42", without the "/n" or placeholder handling.
        resset = resmgr.GetResourceSet(CultureInfo.CurrentCulture, True, True)

        Reader = resset.GetEnumerator()

        Return Reader

    End Function

    Public Function GetLanguageArray() As String()

        ' Names come back in declaration order, English first, matching the spellings SetLanguage
        ' accepts.
        Return [Enum].GetNames(GetType(eLanguages))

    End Function

    Public Sub SetLanguage(ByVal LanguageName As String)
        ' Enum.Parse is case-sensitive here and throws ArgumentException for an unknown name. No
        ' LanguageChanged event is raised.
        m_SelectedLanguage = [Enum].Parse(GetType(eLanguages), LanguageName)
    End Sub

#End Region


End Class
