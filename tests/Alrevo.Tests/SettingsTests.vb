Imports Alrevo

' Jobs: the main window's sidebar lists its entries from a settings category (Settings.GetAllStrings),
' and resetting the window sizes clears a category (Settings.DeleteAll).
<Collection("Common")>
Public Class SettingsTests

    <Fact>
    Public Sub ACategoryListsItsValuesAndIsClearedWhole()
        Dim Category As String = "Test" & Guid.NewGuid.ToString("N")
        Try
            Settings.SaveString(Category, "UnitFeet", "1")
            Settings.SaveString(Category, "Widgets", "Weather#1,Brevet#2")
            Assert.Equal(2, Settings.GetAllStrings(Category).Length)
            Settings.DeleteAll(Category)
            Assert.Equal("0", Settings.GetString(Category, "UnitFeet", "0"))
            Assert.Empty(Settings.GetAllStrings(Category))
        Finally
            ' Listing a missing category makes it anew.
            Settings.DeleteAll(Category)
        End Try
    End Sub

End Class
