Imports Alrevo.Logbook

' Jobs of the logbook window's ribbon: the search field list, whose first parameter the window
' takes on each change of field (Logbook.Search), and the template list of the ribbon and the
' template view (Logbook.Templates.GetTemplateNames).
<Collection("Common")>
Public Class LogbookWindowTests

    <Fact>
    Public Sub EachSearchFieldOffersTheParametersOfItsType()
        Dim S As New Search
        Dim Fields As List(Of Search.SearchField) = S.GetFieldList
        Assert.Contains(S.Field, Fields)
        Dim FirstParameter As New Dictionary(Of Search.SearchField.FieldType, String) From {
            {Search.SearchField.FieldType.ftString, "LIKE '%?%'"},
            {Search.SearchField.FieldType.ftNumber, "= ?"},
            {Search.SearchField.FieldType.ftDate, "= #?#"},
            {Search.SearchField.FieldType.ftBoolean, "= True"}}
        For Each Field In Fields
            Assert.Equal(FirstParameter(Field.ItemFieldType), S.GetParameterList(Field)(0).ItemField)
        Next
    End Sub

    <Fact>
    Public Sub TemplateNamesLeaveOutFolderAndExtension()
        Using Logbook As New TestLogbook
            Dim T As New Templates With {.Description = "Wreck"}
            T.Fields.Add("Place", "Thistlegorm")
            T.SaveTemplate("Wreck")
            Assert.Equal({"Wreck"}, T.GetTemplateNames(True))
            Assert.Equal({"Wreck.xml"}, T.GetTemplateNames(False))
        End Using
    End Sub
End Class
