Imports Alrevo.Logbook

' Job: search and filter of the logbook (Logbook.Search, Logbook.Filter).
Public Class SearchFilterTests

    ''' <summary>
    ''' Every Search query starts with this column list; Profile&lt;&gt;'' turns the profile column
    ''' into a true/false flag instead of its text.
    ''' </summary>
    Private Const SelectPart As String = "SELECT ID, Number, Profile<>'' AS Profile, Divedate, Place FROM Logbook "

    <Fact>
    Public Sub SearchBuildsTheWhereClauseForEachFieldType()
        Dim S As New Search()
        ' With no field given, the search is expected to run on Number with "= ?", so "12" goes in
        ' unquoted and sorts ascending by Number.
        Assert.Equal(SelectPart & "WHERE Number = 12 ORDER BY Number", S.GetSQL("12"))
        Dim Place As New Search.SearchField("Place", "Place", Search.SearchField.FieldType.ftString)
        ' The '?' in the parameter template is replaced by the search text, and the apostrophe in
        ' O'Neil is doubled so the quoted literal stays closed.
        Assert.Equal(SelectPart & "WHERE Place LIKE '%O''Neil%' ORDER BY Number",
                     S.GetSQL("O'Neil", Place, New Search.SearchParameter("contains", "LIKE '%?%'")))
        Dim Divedate As New Search.SearchField("Date", "Divedate", Search.SearchField.FieldType.ftDate)
        ' ISO date text is expected in the #M/D/YYYY# form, so 2005-01-31 becomes #1/31/2005#.
        Assert.Equal(SelectPart & "WHERE Divedate >= #1/31/2005# ORDER BY Number",
                     S.GetSQL("2005-01-31", Divedate, New Search.SearchParameter("from", ">= #?#")))
    End Sub

    <Fact>
    Public Sub SearchRejectsTextThatDoesNotFitTheField()
        Dim S As New Search()
        ' Text that cannot fit the field gives an empty string, meaning no query at all: "deep" is
        ' not a number for the default Number field, and "1/2/3" is not a date.
        Assert.Equal("", S.GetSQL("deep"))
        Dim Divedate As New Search.SearchField("Date", "Divedate", Search.SearchField.FieldType.ftDate)
        Assert.Equal("", S.GetSQL("1/2/3", Divedate, New Search.SearchParameter("from", ">= #?#")))
        ' Empty text is not rejected: the WHERE clause is left out and Descending adds DESC.
        Assert.Equal(SelectPart & "ORDER BY Number DESC", New Search() With {.SortOrder = Search.eSortOrder.Descending}.GetSQL(""))
    End Sub

    <Fact>
    Public Sub FilterJoinsItsConditions()
        Dim F As New Filter("Logbook")
        Dim Depth As New Search.SearchField("Depth", "Depth", Search.SearchField.FieldType.ftNumber)
        ' A number value is inserted without quotes, while the string template carries its own
        ' quotes.
        F.FilterList.Add(New Filter.FilterValue(Depth, New Search.SearchParameter(">", "> ?"), "30"))
        Dim Place As New Search.SearchField("Place", "Place", Search.SearchField.FieldType.ftString)
        F.FilterList.Add(New Filter.FilterValue(Place, New Search.SearchParameter("=", "= '?'"), "Malta"))
        ' Contains is used so the order of the conditions is left open; the next test pins the
        ' joining AND.
        Dim SQL As String = F.GetSQL()
        Assert.Contains("Depth > 30", SQL)
        Assert.Contains("Place = 'Malta'", SQL)
    End Sub

    <Fact>
    Public Sub FilterTestsEmptyValuesForNull()
        Dim F As New Filter("Logbook")
        Dim Depth As New Search.SearchField("Depth", "Depth", Search.SearchField.FieldType.ftNumber)
        F.FilterList.Add(New Filter.FilterValue(Depth, New Search.SearchParameter("<>", "<> ?"), ""))
        Dim Place As New Search.SearchField("Place", "Place", Search.SearchField.FieldType.ftString)
        F.FilterList.Add(New Filter.FilterValue(Place, New Search.SearchParameter("=", "= '?'"), ""))
        ' An empty value turns a condition into a null test: <> on a number gives Is Not Null, and
        ' = on a string matches both empty and null text.
        Assert.Equal("Depth Is Not Null AND (Place = '' OR Place Is Null)", F.GetSQL())
    End Sub
End Class
