Imports Alrevo.Logbook
Namespace Alrevo.Logbook
''' <summary>Search and Filter for the Logbook.</summary>
''' <remarks></remarks>
Public Class Search

    ' Define local parameters
    Private m_SearchString As String
    Private m_Field As SearchField
    Private m_Columns As String
    Private m_Parameter As SearchParameter
    Private m_SortOrder As eSortOrder

    ''' <summary> The Searchstring of the Search.</summary>
    Public Property SearchString() As String
        Get
            Return m_SearchString
        End Get
        Set(ByVal value As String)
            m_SearchString = value
        End Set
    End Property

    ''' <summary> The SearchField of the Search.</summary>
    Public Property Field() As SearchField
        Get
            Return m_Field
        End Get
        Set(ByVal value As SearchField)
            m_Field = value
        End Set
    End Property

    ''' <summary> The Columns of the Search.</summary>
    Public Property Columns() As String
        Get
            Return m_Columns
        End Get
        Set(ByVal value As String)
            m_Columns = value
        End Set
    End Property

    ''' <summary> The SearchParameter of the Search.</summary>
    Public Property Parameter() As SearchParameter
        Get
            Return m_Parameter
        End Get
        Set(ByVal value As SearchParameter)
            m_Parameter = value
        End Set
    End Property

    ''' <summary> The Sortorder of the search Result.</summary>
    Public Property SortOrder() As eSortOrder
        Get
            Return m_SortOrder
        End Get
        Set(ByVal value As eSortOrder)
            m_SortOrder = value
        End Set
    End Property

    ''' <summary> Create a Search-Object for a Search.</summary>
    Public Sub New()
        MyBase.New()
        m_SearchString = ""
        ' The default field and parameter equal the "Log Number" entry of GetFieldList and the
        ' first numeric entry of GetParameterList, because equality compares ItemField only.
        m_Field = New SearchField("Log Number", "Number", SearchField.FieldType.ftNumber)
        m_Columns = "Divedate, Place"
        m_Parameter = New SearchParameter("=", "= ?")
        m_SortOrder = eSortOrder.Ascending
    End Sub

    ''' <summary> Returns a list of all searchable fields.</summary>
    Public Function GetFieldList() As List(Of SearchField)
        Dim ReturnList As New List(Of SearchField)
        ReturnList.Add(New SearchField("Log Number", "Number", SearchField.FieldType.ftNumber))
        ReturnList.Add(New SearchField("Divedate", "Divedate", SearchField.FieldType.ftDate))
        ReturnList.Add(New SearchField("Day", "Day(Divedate)", SearchField.FieldType.ftNumber))
        ReturnList.Add(New SearchField("Month", "Month(Divedate)", SearchField.FieldType.ftNumber))
        ReturnList.Add(New SearchField("Year", "Year(Divedate)", SearchField.FieldType.ftNumber))
        ReturnList.Add(New SearchField("Depth", "Depth", SearchField.FieldType.ftNumber))
        ReturnList.Add(New SearchField("Divetime", "Divetime", SearchField.FieldType.ftNumber))
        ReturnList.Add(New SearchField("Country", "Country", SearchField.FieldType.ftString))
        ReturnList.Add(New SearchField("City / Island", "City", SearchField.FieldType.ftString))
        ReturnList.Add(New SearchField("Dive Site", "Place", SearchField.FieldType.ftString))
        ReturnList.Add(New SearchField("Buddy", "Buddy", SearchField.FieldType.ftString))
        ReturnList.Add(New SearchField("Comments", "Comments", SearchField.FieldType.ftString))
        ReturnList.Add(New SearchField("Tank Size", "Tanksize", SearchField.FieldType.ftNumber))
        ReturnList.Add(New SearchField("Start Pressure", "PresS", SearchField.FieldType.ftNumber))
        ReturnList.Add(New SearchField("End Pressure", "PresE", SearchField.FieldType.ftNumber))
        ReturnList.Add(New SearchField("Weather", "Weather", SearchField.FieldType.ftString))
        ReturnList.Add(New SearchField("Air Temperature", "Airtemp", SearchField.FieldType.ftNumber))
        ReturnList.Add(New SearchField("Water Temperature", "Watertemp", SearchField.FieldType.ftNumber))
        ReturnList.Add(New SearchField("Surface", "Surface", SearchField.FieldType.ftString))
        ReturnList.Add(New SearchField("Current", "UWCurrent", SearchField.FieldType.ftString))
        ReturnList.Add(New SearchField("Altitude", "Altitude", SearchField.FieldType.ftString))
        ReturnList.Add(New SearchField("Weight", "Weight", SearchField.FieldType.ftNumber))
        ReturnList.Add(New SearchField("Divesuit", "Divesuit", SearchField.FieldType.ftString))
        ReturnList.Add(New SearchField("Computer", "Computer", SearchField.FieldType.ftString))
        ReturnList.Add(New SearchField("Deco", "Deco", SearchField.FieldType.ftBoolean))
        ReturnList.Add(New SearchField("Repetitive", "Rep", SearchField.FieldType.ftBoolean))
        ReturnList.Add(New SearchField("Horizontal Visibility", "VisHor", SearchField.FieldType.ftString))
        ReturnList.Add(New SearchField("Vertical Visibility", "VisVer", SearchField.FieldType.ftString))
        ReturnList.Add(New SearchField("Divemaster", "Divemaster", SearchField.FieldType.ftString))
        ReturnList.Add(New SearchField("Boat", "Boat", SearchField.FieldType.ftString))
        ReturnList.Add(New SearchField("O2", "O2", SearchField.FieldType.ftNumber))
        ReturnList.Add(New SearchField("He", "He", SearchField.FieldType.ftNumber))
        ReturnList.Add(New SearchField("Double Tank", "DblTank", SearchField.FieldType.ftBoolean))
        ReturnList.Add(New SearchField("Rating", "Rating", SearchField.FieldType.ftNumber))
        ReturnList.Add(New SearchField("Decostops", "Decostops", SearchField.FieldType.ftString))
        Return ReturnList
    End Function

    ''' <summary> Returns a list of all searchable parameters for a given field, based on the supplied type.</summary>
    Public Function GetParameterList(ByVal Field As SearchField) As List(Of SearchParameter)
        Dim ReturnList As New List(Of SearchParameter)
        Select Case Field.ItemFieldType
            Case SearchField.FieldType.ftString
                ' In every template "?" marks where GetSQL inserts the search text. String
                ' templates already carry their own quotes, so GetSQL only has to escape quotes
                ' inside the text.
                ReturnList.Add(New SearchParameter(Common.lngDLL.LoadText(3033), "LIKE '%?%'"))       '="Contains"
                ReturnList.Add(New SearchParameter(Common.lngDLL.LoadText(3035), "LIKE '?%'"))        '="Begins with"
                ReturnList.Add(New SearchParameter(Common.lngDLL.LoadText(3036), "LIKE '%?'"))        '="Ends with"
                ReturnList.Add(New SearchParameter(Common.lngDLL.LoadText(3034), "= '?'"))            '="Is equal to"
            Case SearchField.FieldType.ftNumber
                ReturnList.Add(New SearchParameter("=", "= ?"))
                ReturnList.Add(New SearchParameter(">", "> ?"))
                ReturnList.Add(New SearchParameter(">=", ">= ?"))
                ReturnList.Add(New SearchParameter("<", "< ?"))
                ReturnList.Add(New SearchParameter("<=", "<= ?"))
            Case SearchField.FieldType.ftDate
                ' Date templates wrap the value in # signs. GetSQL supplies the date as M/d/yyyy
                ' to fit between them.
                ReturnList.Add(New SearchParameter(Common.lngDLL.LoadText(3034), "= #?#"))
                ReturnList.Add(New SearchParameter(Common.lngDLL.LoadText(3040), "< #?#"))
                ReturnList.Add(New SearchParameter(Common.lngDLL.LoadText(3041), "> #?#"))
            Case SearchField.FieldType.ftBoolean
                ' Boolean templates are complete conditions with no "?", so they need no search
                ' text.
                ReturnList.Add(New SearchParameter(Common.lngDLL.LoadText(18078), "= True"))        '="Yes"
                ReturnList.Add(New SearchParameter(Common.lngDLL.LoadText(18079), "= False"))       '="No"
        End Select
        ' Field types other than the four handled above return an empty list.
        Return ReturnList
    End Function

    ''' <summary> Get the actual statement to get Searchresult from DB.</summary>
    Public Function GetSQL() As String
        Dim LastSQL As String = ""

        ' Get list of all Columns: e.g. Divedate, Depth, Divetime and make a proper SQL-Command out of it.
        ' Attach Columns to the default SQL String
        If m_Columns <> "" AndAlso Not m_Columns.StartsWith(",") Then m_Columns = ", " & m_Columns
        ' With the default columns this gives "SELECT ID, Number, Profile<>'' AS Profile,
        ' Divedate, Place FROM Logbook ". The trailing space lets WHERE or ORDER BY follow
        ' directly.
        Dim ActualSQL As String = String.Format("SELECT ID, Number, Profile<>'' AS Profile{0} FROM Logbook ", m_Columns)
        Dim sSortOrder As String

        ' Attach the SortOrder to the SQL String
        Dim sSearchstring As String = m_SearchString
        ' Only Descending adds " DESC". Ascending leaves ORDER BY in its default direction.
        If m_SortOrder = eSortOrder.Descending Then
            sSortOrder = " DESC"
        Else
            sSortOrder = ""
        End If

        ' Depending on a given searchstring and searchfield choose the SQL String
        If sSearchstring = "" And Not m_Field.ItemFieldType = SearchField.FieldType.ftBoolean Then
            ' Empty text lists every dive by number. Boolean fields skip this branch because their
            ' condition needs no text.
            LastSQL = ActualSQL & "ORDER BY Number" & sSortOrder
        Else

            ' Set searchstring based on field type
            Select Case m_Field.ItemFieldType

                ' Quotes are doubled before the text goes into the template, so the template's own
                ' quotes stay single. For example, O'Neil with "LIKE '%?%'" becomes LIKE
                ' '%O''Neil%'.
                Case SearchField.FieldType.ftString
                    ' Change single qoute to double qoutes
                    sSearchstring = Replace(sSearchstring, "'", "''")

                    ' Change "?" to Searchstring
                    sSearchstring = Replace(m_Parameter.ItemField, "?", sSearchstring)

                    ' Attach all to SQL:
                    ' e.g. SELECT ID, Number, Profile<>'' AS Profile, Divedate, Place FROM Logbook WHERE Place = 'Malta' ORDER BY Number
                    LastSQL = ActualSQL & "WHERE " & m_Field.ItemField & " " & sSearchstring & " ORDER BY Number" & sSortOrder

                ' Text that is not numeric, or that also reads as a date, returns "" instead of a
                ' statement. A unit conversion turns the number back into text in the current
                ' culture. That is why commas become dots only after all conversions: 12,5 with ">
                ' ?" gives Depth > 12.5.
                Case SearchField.FieldType.ftNumber
                    ' If Numeric Discard not-numeric
                    If Not IsNumeric(sSearchstring) Then GetSQL = "" : Exit Function

                    ' If Date Discard datestrong
                    If IsDate(sSearchstring) Then GetSQL = "" : Exit Function

                    ' UnitConversion for Tanksize
                    If UnitCuft And m_Field.ItemField = "Tanksize" Then sSearchstring = Alrevo.Calculations.Units.ToLiter(CType(sSearchstring, Single))

                    ' UnitConversion for Temperature
                    If UnitFahrenh And (m_Field.ItemField = "Watertemp" Or m_Field.ItemField = "Airtemp") Then sSearchstring = Alrevo.Calculations.Units.ToCelsius(CType(sSearchstring, Single))

                    ' UnitConversion for Depth
                    If UnitFeet And (m_Field.ItemField = "Depth" Or m_Field.ItemField = "DepthAvg") Then sSearchstring = Alrevo.Calculations.Units.ToMeter(CType(sSearchstring, Single))

                    ' UnitConversion for Weigth
                    If UnitLbs And m_Field.ItemField = "Weight" Then sSearchstring = Alrevo.Calculations.Units.ToKg(CType(sSearchstring, Single))

                    ' UnitConversion for Tankpressure
                    If UnitPsi And (m_Field.ItemField = "PresS" Or m_Field.ItemField = "PresE" Or m_Field.ItemField = "PresW") Then sSearchstring = Alrevo.Calculations.Units.ToBar(CType(sSearchstring, Single))

                    ' Change "," to "." for a dot-language
                    sSearchstring = Replace(sSearchstring, ",", ".")

                    ' Change "?" to Searchstring
                    sSearchstring = Replace(m_Parameter.ItemField, "?", sSearchstring)

                    ' Attach all to SQL:
                    ' e.g. SELECT ID, Number, Profile<>'' AS Profile, Divedate, Place FROM Logbook WHERE Divetime < 00:50 ORDER BY Number
                    LastSQL = ActualSQL & "WHERE " & m_Field.ItemField & " " & sSearchstring & " ORDER BY Number" & sSortOrder

                ' The text must parse as a date and be at least 6 characters long. Shorter strings
                ' return "" even when IsDate accepts them.
                Case SearchField.FieldType.ftDate
                    ' If not Date Discard NON-datestrong===Exit sub
                    If Not IsDate(sSearchstring) Then GetSQL = "" : Exit Function
                    If sSearchstring.Length < 6 Then GetSQL = "" : Exit Function
                    ' The escaped slashes keep "/" as the separator in any culture. So 2005-01-01
                    ' becomes 1/1/2005, and with "> #?#" the condition reads Divedate >
                    ' #1/1/2005#.
                    sSearchstring = CDate(sSearchstring).ToString("M\/d\/yyyy")

                    ' Change "?" to Searchstring
                    sSearchstring = Replace(m_Parameter.ItemField, "?", sSearchstring)

                    ' Attach all to SQL:
                    ' e.g. SELECT ID, Number, Profile<>'' AS Profile, Divedate, Place FROM Logbook WHERE Divedate >= #1/1/2005# ORDER BY Number
                    LastSQL = ActualSQL & "WHERE " & m_Field.ItemField & " " & sSearchstring & " ORDER BY Number" & sSortOrder

                ' The search text is ignored. The parameter's condition is used as it stands, e.g.
                ' WHERE Rep = True.
                Case SearchField.FieldType.ftBoolean
                    sSearchstring = m_Parameter.ItemField

                    ' Attach all to SQL:
                    ' e.g. SELECT ID, Number, Profile<>'' AS Profile, Divedate, Place FROM Logbook WHERE Rep = TRUE ORDER BY Number
                    LastSQL = ActualSQL & "WHERE " & m_Field.ItemField & " " & sSearchstring & " ORDER BY Number" & sSortOrder

            End Select
        End If
        ' Stays "" when the field type has no case above and search text was given.
        Return LastSQL
    End Function

    ''' <summary> Get the actual statement to get Searchresult from DB based on a searchstring.</summary>
    Public Function GetSQL(pSearchstring As String) As String
        ' The overloads store their arguments, so later calls to the parameterless GetSQL reuse
        ' the same text, field and parameter.
        m_SearchString = pSearchstring
        Return GetSQL()
    End Function

    ''' <summary> Get the actual statement to get Searchresult from DB based on a searchstring and in a specific field.</summary>
    Public Function GetSQL(pSearchstring As String, pSearchField As SearchField) As String
        m_SearchString = pSearchstring
        m_Field = pSearchField
        ' Keep the stored parameter only if it belongs to the field's type; otherwise use the first one listed for that type.
        Dim FieldParameters As List(Of SearchParameter) = GetParameterList(pSearchField)
        If FieldParameters.Count > 0 AndAlso Not FieldParameters.Contains(m_Parameter) Then m_Parameter = FieldParameters(0)
        Return GetSQL()
    End Function

    ''' <summary> Get the actual statement to get Searchresult from DB based on a searchstring and in a specific field, as a specific parameter.</summary>
    Public Function GetSQL(pSearchstring As String, pSearchField As SearchField, ByVal pSearchParameter As SearchParameter) As String
        m_SearchString = pSearchstring
        m_Field = pSearchField
        m_Parameter = pSearchParameter
        Return GetSQL()
    End Function

    ''' <summary> Class for a Search Field in the Logbook and a structure for the ComboBoxes. </summary>
    ''' <remarks></remarks>
    Public Class SearchField
        Implements IComparable, IEquatable(Of SearchField)

        ' Define local parameters
        Private m_ItemLabel As String
        Private m_ItemField As String
        Private m_ItemFieldType As FieldType

        ' Enumeration of field types
        Public Enum FieldType
            ftString
            ftNumber
            ftDate
            ftBoolean
            ftList
            ftLinked
            ftLinkArr
            ftListEdit
        End Enum

        ' Create a searchfield
        Public Sub New(ByVal ItemLabel As String, ByVal ItemField As String, ByVal ItemFieldType As FieldType)
            m_ItemLabel = ItemLabel
            m_ItemField = ItemField
            m_ItemFieldType = ItemFieldType
        End Sub

        ' Get Label String
        Public ReadOnly Property ItemLabel() As String
            Get
                Return m_ItemLabel
            End Get
        End Property

        ' Get Field String
        Public ReadOnly Property ItemField() As String
            Get
                Return m_ItemField
            End Get
        End Property

        ' Get Type of Field
        Public ReadOnly Property ItemFieldType() As FieldType
            Get
                Return m_ItemFieldType
            End Get
        End Property

        ' Customization of Output-String
        Public Overrides Function ToString() As String
            Return m_ItemLabel
        End Function

        ' Comparing
        Public Function CompareTo(ByVal obj As Object) As Integer _
            Implements IComparable.CompareTo
            If TypeOf obj Is SearchField Then
                Dim temp As SearchField = DirectCast(obj, SearchField)
                ' Ordering and equality use ItemField only, never the label. A relabelled or
                ' translated field therefore still matches its list entry.
                Return Me.m_ItemField.CompareTo(temp.m_ItemField)
            Else
                ' Any argument that is not a SearchField, including Nothing, throws here.
                Throw New ArgumentException("Object is not a SearchField")
            End If
        End Function

        ' Equality
        Public Overloads Function Equals(ByVal other As SearchField) As Boolean _
            Implements IEquatable(Of SearchField).Equals
            If Me.m_ItemField = other.ItemField Then
                Equals = True
            Else
                Equals = False
            End If
        End Function

        ' Equality
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then
                ' For Nothing, MyBase.Equals returns False.
                Return MyBase.Equals(obj)
            End If
            If Not TypeOf obj Is SearchField Then
                Return False
            Else
                Return Equals(DirectCast(obj, SearchField))
            End If
        End Function

        ' Equality
        Public Shared Operator =(ByVal SearchField1 As SearchField, ByVal SearchField2 As SearchField) As Boolean
            Return SearchField1.Equals(SearchField2)
        End Operator

        ' InEquality
        Public Shared Operator <>(ByVal SearchField1 As SearchField, ByVal SearchField2 As SearchField) As Boolean
            Return Not SearchField1.Equals(SearchField2)
        End Operator

    End Class

    ''' <summary> Class for a Search Parameter for the Fields in the Logbook and a structure for the ComboBoxes. </summary>
    ''' <remarks></remarks>
    Public Class SearchParameter
        Implements IComparable, IEquatable(Of SearchParameter)

        ' Define local parameters
        Private m_ItemLabel As String
        Private m_ItemField As String

        ' Create a searchparameter
        Public Sub New(ByVal ItemLabel As String, ByVal ItemField As String)
            m_ItemLabel = ItemLabel
            m_ItemField = ItemField
        End Sub

        ' Get Label String
        Public ReadOnly Property ItemLabel() As String
            Get
                Return m_ItemLabel
            End Get
        End Property

        ' Get Field String
        Public ReadOnly Property ItemField() As String
            Get
                Return m_ItemField
            End Get
        End Property

        ' Customization of Output-String
        Public Overrides Function ToString() As String
            Return m_ItemLabel
        End Function

        ' Comparing
        Public Function CompareTo(ByVal obj As Object) As Integer _
            Implements IComparable.CompareTo
            If TypeOf obj Is SearchParameter Then
                Dim temp As SearchParameter = DirectCast(obj, SearchParameter)
                ' As with fields, only the template counts. Two parameters with different labels
                ' but the same template are equal.
                Return Me.m_ItemField.CompareTo(temp.m_ItemField)
            Else
                Throw New ArgumentException("Object is not a SearchParameter")
            End If
        End Function

        ' Equality
        Public Overloads Function Equals(ByVal other As SearchParameter) As Boolean _
            Implements IEquatable(Of SearchParameter).Equals
            If Me.m_ItemField = other.ItemField Then
                Equals = True
            Else
                Equals = False
            End If
        End Function

        ' Equality
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then
                Return MyBase.Equals(obj)
            End If
            If Not TypeOf obj Is SearchParameter Then
                Return False
            Else
                Return Equals(DirectCast(obj, SearchParameter))
            End If
        End Function

        ' Equality
        Public Shared Operator =(ByVal SearchParameter1 As SearchParameter, ByVal SearchParameter2 As SearchParameter) As Boolean
            Return SearchParameter1.Equals(SearchParameter2)
        End Operator

        ' InEquality
        Public Shared Operator <>(ByVal SearchParameter1 As SearchParameter, ByVal SearchParameter2 As SearchParameter) As Boolean
            Return Not SearchParameter1.Equals(SearchParameter2)
        End Operator

    End Class

    Public Enum eSortOrder
        Ascending
        Descending
    End Enum

End Class
End Namespace
