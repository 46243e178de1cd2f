Imports Alrevo.Logbook

' Job: dive templates (Logbook.Templates: save a template, list it as the ribbon and the template
' view do, and load it back).
<Collection("Common")>
Public Class TemplateTests

    <Fact>
    Public Sub TemplateIsSavedAndLoadedBack()
        Using Logbook As New TestLogbook
            Dim T As New Templates With {.Description = "Reef dive"}
            T.Fields.Add("Place", "Blue Hole")
            T.Fields.Add("Buddy", "%NULL%")
            T.SaveTemplate("Reef")
            Assert.Equal({"Reef"}, T.GetTemplateNames(True))
            Assert.Equal({"Reef.xml"}, T.GetTemplateNames(False))

            Dim Loaded As New Templates
            Loaded.LoadTemplate("Reef")
            Assert.Equal("Reef dive", Loaded.Description)
            Assert.Equal(2, Loaded.FieldCount)
            Assert.Equal("Blue Hole", Loaded.Fields("Place"))
            Assert.Equal("%NULL%", Loaded.Fields("Buddy"))
            Assert.Contains("6.0.0.0", Loaded.TemplateInfo)

            ' A missing template leaves the fields as they were.
            Loaded.LoadTemplate("Missing")
            Assert.Equal(2, Loaded.FieldCount)
        End Using
    End Sub
End Class
