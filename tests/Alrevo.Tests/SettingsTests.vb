Imports Alrevo

' Job: the settings window (frmSettings) saves its pages through Settings, and they are read back at
' the next start.
Public Class SettingsTests

    <Fact>
    Public Sub SettingsAreSavedAndReadBack()
        Dim Category As String = "Test\" & Guid.NewGuid.ToString("N")
        Assert.Equal("0", Settings.GetString(Category, "UnitFeet", "0"))
        Settings.SaveString(Category, "UnitFeet", "1")
        Settings.SaveString(Category, "Widgets", "Weather#1,Brevet#2")
        Assert.Equal("1", Settings.GetString(Category, "UnitFeet", "0"))
        Assert.Equal("Weather#1,Brevet#2", Settings.GetString(Category, "Widgets"))
        Assert.Equal(2, Settings.GetAllStrings(Category).Length)
        Settings.DeleteAll(Category)
        Assert.Empty(Settings.GetAllStrings(Category))
    End Sub

End Class
