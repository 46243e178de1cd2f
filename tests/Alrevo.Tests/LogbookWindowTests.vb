Imports Alrevo.Logbook

' Job of the logbook window's ribbon: the search field list, whose first parameter the window
' takes on each change of field (Logbook.Search).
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
End Class
