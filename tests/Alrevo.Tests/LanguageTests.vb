Imports System.Globalization
Imports System.Threading

' Job: the program's texts in the user's language (004 Language).
Public Class LanguageTests

    <Fact>
    Public Sub PicksTheLanguageFromTheCultureAndFallsBackToEnglish()
        ' The culture is thread-wide state that the Language constructor reads, so the previous
        ' culture is saved here and put back in Finally; otherwise later tests on this thread
        ' would run under Icelandic.
        Dim saved = Thread.CurrentThread.CurrentCulture
        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-BR")
            ' pt-BR and pt-PT share the language "pt" but are expected to map to different enum
            ' values, so the region counts; is-IS has no entry of its own and is expected to fall
            ' back to English.
            Assert.Equal(Global.Alrevo.Language.eLanguages.PortugueseBR, New Global.Alrevo.Language().SelectedLanguage)
            Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-PT")
            Assert.Equal(Global.Alrevo.Language.eLanguages.Portuguese, New Global.Alrevo.Language().SelectedLanguage)
            Thread.CurrentThread.CurrentCulture = New CultureInfo("is-IS")
            Assert.Equal(Global.Alrevo.Language.eLanguages.English, New Global.Alrevo.Language().SelectedLanguage)
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub LoadTextReturnsTheEnglishTextWithItsParameter()
        Dim lng As New Global.Alrevo.Language(Global.Alrevo.Language.eLanguages.English)
        ' Text 1019 takes one parameter, and the checks expect three things: no error marker, the
        ' %1 placeholder replaced, and the argument in its place.
        Dim text = lng.LoadText(1019, "Nemo")
        Assert.DoesNotContain("### error loading text", text)
        Assert.DoesNotContain("%1", text)
        Assert.Contains("Nemo", text)
    End Sub

End Class
