' Builds a SQL condition string from an ordered list of per-column conditions on one database
' table, and saves that list to XML and loads it back. Each FilterValue holds one condition: a
' field, a comparison template with "?" and "@" placeholders, up to two values and an AND/OR flag.
' GetFieldList turns the table's column schema into typed search fields, GetParameterList gives
' the templates allowed for each field type, and GetSQL formats the values by type, fills them
' into the templates and joins the clauses from left to right. SaveToFile stores each template as
' its position in GetParameterList, so LoadFromFile only reads files correctly while that list
' keeps its order. Shared helpers supply option lists and IDs for list and link fields, and place
' a child window beside its parent.
Imports System.Windows
Imports System.Xml

Namespace Alrevo.Logbook
Public Class Filter

#Region "Properties"
    ''' <summary>
    ''' One condition: Field gives the column name and type, Parameter holds the SQL template, and
    ''' Value2 is used only by two-value templates.
    ''' </summary>
    Public Class FilterValue
        Public Property IsOR As Boolean
            Get
                Return m_IsOR
            End Get
            Set(value As Boolean)
                m_IsOR = value
            End Set
        End Property
        Public Property Field As Search.SearchField
            Get
                Return m_Field
            End Get
            Set(value As Search.SearchField)
                m_Field = value
            End Set
        End Property
        Public Property Parameter As Search.SearchParameter
            Get
                Return m_Parameter
            End Get
            Set(value As Search.SearchParameter)
                m_Parameter = value
            End Set
        End Property
        Public Property Value1 As Object
            Get
                Return m_Value1
            End Get
            Set(value As Object)
                m_Value1 = value
            End Set
        End Property
        Public Property Value2 As Object
            Get
                Return m_Value2
            End Get
            Set(value As Object)
                m_Value2 = value
            End Set
        End Property

        ''' <summary>
        ''' Looks for the substring "BETWEEN", so both "BETWEEN" and "NOT BETWEEN" templates count
        ''' as two-value. It reads m_Parameter directly, so a Parameter must be set first.
        ''' </summary>
        Public ReadOnly Property HasTwoValues() As Boolean
            Get
                Return m_Parameter.ItemField.Contains("BETWEEN")
            End Get
        End Property

        ''' <summary>
        ''' Leaves Field and Parameter as Nothing. Set both before calling ToValueString or
        ''' HasTwoValues, or before the object reaches GetSQL or SaveToFile.
        ''' </summary>
        Public Sub New()

        End Sub
        Public Sub New(pField As Search.SearchField, pParameter As Search.SearchParameter, pValue1 As Object)
            m_IsOR = False
            m_Field = pField
            m_Parameter = pParameter
            m_Value1 = pValue1
        End Sub
        Public Sub New(pField As Search.SearchField, pParameter As Search.SearchParameter, pValue1 As Object, pValue2 As Object)
            m_IsOR = False
            m_Field = pField
            m_Parameter = pParameter
            m_Value1 = pValue1
            m_Value2 = pValue2
        End Sub
        ''' <summary>
        ''' Builds display text rather than SQL. Date fields show a time for Entrytime and the
        ''' culture's short date otherwise, and a value that is not a date is shown as plain text.
        ''' For two-value parameters, " AND " and the second value are appended; for example, 10 and
        ''' 20 give "10 AND 20". A date field's second value is left out when it is not a date.
        ''' </summary>
        Public Function ToValueString() As String
            Dim strValue As String

            Select Case m_Field.ItemFieldType
                Case Search.SearchField.FieldType.ftDate
                    If IsDate(m_Value1) Then
                        If m_Field.ItemField = "Entrytime" Then
                            strValue = Converter.Format.ToTimeString(CDate(m_Value1))
                        Else
                            strValue = CDate(m_Value1).ToShortDateString()
                        End If
                    Else
                        strValue = m_Value1.ToString()
                    End If
                    If HasTwoValues Then
                        If IsDate(m_Value2) Then
                            If m_Field.ItemField = "Entrytime" Then
                                strValue &= " AND " & Converter.Format.ToTimeString(CDate(m_Value2))
                            Else
                                strValue &= " AND " & CDate(m_Value2).ToShortDateString()
                            End If
                        End If
                    End If
                Case Else
                    strValue = m_Value1.ToString()
                    If HasTwoValues Then
                        strValue &= " AND " & m_Value2
                    End If
            End Select

            Return strValue
        End Function

        Private m_IsOR As Boolean
        Private m_Field As Search.SearchField
        Private m_Parameter As Search.SearchParameter
        Private m_Value1 As Object
        Private m_Value2 As Object
    End Class

    ''' <summary>
    ''' Names the table whose columns GetFieldList reads. SaveToFile writes it to the header, and
    ''' LoadFromFile only accepts files whose header carries this same name.
    ''' </summary>
    Public Property DBTable As String
        Get
            Return m_DBTable
        End Get
        Set(ByVal value As String)
            m_DBTable = value
        End Set
    End Property
    ''' <summary>
    ''' Order matters: GetSQL joins the entries in sequence, and SaveToFile writes them in this same
    ''' order.
    ''' </summary>
    Public Property FilterList() As List(Of FilterValue)
        Get
            Return m_FilterList
        End Get
        Set(ByVal Value As List(Of FilterValue))
            m_FilterList = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal Value As String)
            m_Description = Value
        End Set
    End Property
#End Region

#Region "Private"

    Private m_DBTable As String
    Private m_FilterList As New List(Of FilterValue)
    Private m_Description As String

    ''' <summary>
    ''' Each of these name lists gives a column a special field type in GetFieldList. They are
    ''' filled only in the constructor.
    ''' </summary>
    Private ListFields As List(Of String)
    Private LinkFields As List(Of String)
    Private ListArrFields As List(Of String)
    Private ListEditFields As List(Of String)

#End Region

#Region "Initialise"

    ''' <summary>
    ''' Each name here has a matching Case in GetListOptions (ListFields), GetLinkOptions and
    ''' GetLinkID/GetLinkIndex (LinkFields and ListArrFields) or GetListEditOptions
    ''' (ListEditFields). A column added here also needs its Case there.
    ''' </summary>
    Public Sub New(TableName As String)
        m_DBTable = TableName
        ListFields = New List(Of String)({"Water", "Entry", "Tanktype", "Visibility", "SupplyType", "Type"})
        LinkFields = New List(Of String)({"CountryID", "CityID", "PlaceID", "ShopID", "TripID"})
        ListArrFields = New List(Of String)({"Divetype", "UsedEquip", "BuddyIDs"})
        ListEditFields = New List(Of String)({"CommonCat", "Kingdom", "Phylum", "Class", "Ord", "Family", "Genus"})
        m_Description = ""
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Reads the column schema through LogDB.GetColumnNames and makes one SearchField per column,
    ''' using the column name for both its name and its field. The DATA_TYPE code picks the base
    ''' type, and membership in the name lists refines it. For example, an integer column
    ''' "CountryID" becomes ftLinked, an integer "Depth" becomes ftNumber, and a text "Genus"
    ''' becomes ftListEdit.
    ''' </summary>
    Public Function GetFieldList() As List(Of Search.SearchField)
        Dim fieldList As New List(Of Search.SearchField)

        Dim clnList As DataTable = LogDB.GetColumnNames(m_DBTable)
        Dim sName As String

        For Each rowCln As DataRow In clnList.Rows
            sName = rowCln("COLUMN_NAME").ToString()

            ' Columns with a DATA_TYPE code not handled below get no SearchField. They cannot be
            ' filtered, and LoadFromFile skips any saved conditions on them.
            Select Case CInt(rowCln("DATA_TYPE"))
                Case 3, 5 'Integer
                    If ListFields.Contains(sName) Then
                        fieldList.Add(New Search.SearchField(sName, sName, Search.SearchField.FieldType.ftList))
                    ElseIf LinkFields.Contains(sName) Then
                        fieldList.Add(New Search.SearchField(sName, sName, Search.SearchField.FieldType.ftLinked))
                    Else
                        fieldList.Add(New Search.SearchField(sName, sName, Search.SearchField.FieldType.ftNumber))
                    End If
                Case 7 'Date
                    fieldList.Add(New Search.SearchField(sName, sName, Search.SearchField.FieldType.ftDate))
                Case 11 'Boolean
                    fieldList.Add(New Search.SearchField(sName, sName, Search.SearchField.FieldType.ftBoolean))
                Case 130 'Text
                    If ListArrFields.Contains(sName) Then
                        fieldList.Add(New Search.SearchField(sName, sName, Search.SearchField.FieldType.ftLinkArr))
                    ElseIf ListEditFields.Contains(sName) Then
                        fieldList.Add(New Search.SearchField(sName, sName, Search.SearchField.FieldType.ftListEdit))
                    Else
                        fieldList.Add(New Search.SearchField(sName, sName, Search.SearchField.FieldType.ftString))
                    End If
            End Select
        Next

        Return fieldList
    End Function

    ''' <summary>
    ''' Returns only the condition text, with no WHERE keyword, or "" when the list is empty.
    ''' Clauses are not put in parentheses, so a mix of AND and OR follows SQL precedence, where AND
    ''' binds first. For example, [Depth "&gt;= ?" with 30] followed by [CountryID "= ?" with 5,
    ''' IsOR] gives "Depth &gt;= 30 OR CountryID = 5".
    ''' </summary>
    Public Function GetSQL() As String
        Dim strSQL As String = ""
        Dim strCompare As String
        Dim strValue1, strValue2 As String

        strValue1 = ""
        strValue2 = ""

        For Each itmFilter In m_FilterList

            Select Case itmFilter.Field.ItemFieldType
                ' Text values pass through ToSQLString before they are placed inside the quoted
                ' templates. Both values are prepared even when the template uses only one.
                Case Search.SearchField.FieldType.ftString, Search.SearchField.FieldType.ftListEdit
                    strValue1 = Alrevo.Converter.SQL.ToSQLString(CStr(itmFilter.Value1))
                    strValue2 = Alrevo.Converter.SQL.ToSQLString(CStr(itmFilter.Value2))

                    ' An empty result means "no value". Marking it "NULL" sends the combine step
                    ' below to an empty-or-null test instead of a comparison.
                    If strValue1 = "" Then
                        strValue1 = "NULL"
                    End If
                    If strValue2 = "" Then
                        strValue2 = "NULL"
                    End If
                ' List and linked fields hold a numeric ID in Value1, and their templates take one
                ' value. Any non-numeric value becomes "NULL", which produces an Is Null or Is Not
                ' Null test.
                Case Search.SearchField.FieldType.ftList, Search.SearchField.FieldType.ftLinked
                    strValue1 = CStr(itmFilter.Value1)

                    If Not IsNumeric(strValue1) Then
                        strValue1 = "NULL"
                    End If
                ' Only Value1 is prepared, and it is never switched to "NULL". An empty value is
                ' compared literally inside the quoted template.
                Case Search.SearchField.FieldType.ftLinkArr
                    strValue1 = Alrevo.Converter.SQL.ToSQLString(CStr(itmFilter.Value1))

                ' The ToBoolean result becomes text through the assignment and is placed straight
                ' after "= ", because the Boolean template has no quotes.
                Case Search.SearchField.FieldType.ftBoolean
                    strValue1 = Alrevo.Converter.Format.ToBoolean(itmFilter.Value1)
                ' Both values are checked. Whichever is not numeric becomes "NULL", and when
                ' Value1 is "NULL" the clause turns into a null test.
                Case Search.SearchField.FieldType.ftNumber
                    strValue1 = CStr(itmFilter.Value1)
                    strValue2 = CStr(itmFilter.Value2)

                    If Not IsNumeric(strValue1) Then
                        strValue1 = "NULL"
                    End If
                    If Not IsNumeric(strValue2) Then
                        strValue2 = "NULL"
                    End If

                    ' Conversion runs only when Value1 is numeric and Value2 is either numeric or
                    ' unused. For example, with UnitFeet set, a Depth BETWEEN 30 and 60 passes
                    ' both values through ToMeter. A BETWEEN with a non-numeric second value is
                    ' left unconverted.
                    If strValue1 <> "NULL" AndAlso (strValue2 <> "NULL" OrElse Not itmFilter.HasTwoValues) Then

                        'Unit conversion
                        If UnitCuft AndAlso itmFilter.Field.ItemField = "Tanksize" Then
                            ' Each unit block checks its own flag and field names and rewrites the
                            ' values with the matching Calculations.Units function before they
                            ' reach the SQL text.
                            strValue1 = Calculations.Units.ToLiter(CSng(strValue1))
                            If strValue2 <> "NULL" Then
                                strValue2 = Calculations.Units.ToLiter(CSng(strValue2))
                            End If
                        End If
                        If UnitFahrenh Then
                            If itmFilter.Field.ItemField = "Watertemp" OrElse itmFilter.Field.ItemField = "Airtemp" Then
                                strValue1 = Calculations.Units.ToCelsius(CSng(strValue1))
                                If strValue2 <> "NULL" Then
                                    strValue2 = Calculations.Units.ToCelsius(CSng(strValue2))
                                End If
                            End If
                        End If
                        If UnitFeet Then
                            If itmFilter.Field.ItemField = "Depth" OrElse itmFilter.Field.ItemField = "DepthAvg" OrElse itmFilter.Field.ItemField = "MaxDepth" Then
                                strValue1 = Calculations.Units.ToMeter(CSng(strValue1))
                                If strValue2 <> "NULL" Then
                                    strValue2 = Calculations.Units.ToMeter(CSng(strValue2))
                                End If
                            End If
                        End If
                        If UnitLbs AndAlso itmFilter.Field.ItemField = "Weight" Then
                            strValue1 = Calculations.Units.ToKg(CSng(strValue1))
                            If strValue2 <> "NULL" Then
                                strValue2 = Calculations.Units.ToKg(CSng(strValue2))
                            End If
                        End If
                        If UnitPsi Then
                            If itmFilter.Field.ItemField = "PresS" OrElse itmFilter.Field.ItemField = "PresE" OrElse itmFilter.Field.ItemField = "PresW" Then
                                strValue1 = Calculations.Units.ToBar(CSng(strValue1))
                                If strValue2 <> "NULL" Then
                                    strValue2 = Calculations.Units.ToBar(CSng(strValue2))
                                End If
                            End If
                        End If

                        ' Runs after the unit conversions because their results are turned back
                        ' into text. The values are normalised only inside the guard.
                        strValue1 = Alrevo.Converter.Format.CommaToPeriod(strValue1)
                        strValue2 = Alrevo.Converter.Format.CommaToPeriod(strValue2)

                    End If
                ' Values are re-parsed with IsDate. Entrytime becomes a 24-hour "HH:mm" time; for
                ' example, 14:05 gives "#14:05#" in an "= #?#" template. Other dates use
                ' "M\/d\/yyyy", where the escaped slash keeps a literal "/" whatever the culture's
                ' date separator is. Values that do not parse become "NULL".
                Case Search.SearchField.FieldType.ftDate
                    strValue1 = CStr(itmFilter.Value1)
                    strValue2 = CStr(itmFilter.Value2)
                    If IsDate(strValue1) AndAlso itmFilter.Field.ItemField = "Entrytime" Then
                        strValue1 = CDate(strValue1).ToString("HH:mm")
                    ElseIf IsDate(strValue1) Then
                        strValue1 = CDate(strValue1).ToString("M\/d\/yyyy")
                    Else
                        strValue1 = "NULL"
                    End If
                    If IsDate(strValue2) AndAlso itmFilter.Field.ItemField = "Entrytime" Then
                        strValue2 = CDate(strValue2).ToString("HH:mm")
                    ElseIf IsDate(strValue2) Then
                        strValue2 = CDate(strValue2).ToString("M\/d\/yyyy")
                    Else
                        strValue2 = "NULL"
                    End If
            End Select

            'Combine fields
            If strValue1 = "NULL" Then
                ' With no usable value, the operator only decides between a "missing" test and a
                ' "present" test. Text fields treat both '' and Null as missing; for example, an
                ' empty "<> '?'" on text field X gives "X <> '' AND X Is Not Null". ftListEdit
                ' also turns empty values into "NULL", but it falls to the plain Is Null branch.
                If itmFilter.Field.ItemFieldType = Search.SearchField.FieldType.ftString Then
                    ' Only the not-equal templates begin with "<>". NOT LIKE and NOT BETWEEN do
                    ' not, so with an empty value they give the same missing test as the positive
                    ' operators.
                    If itmFilter.Parameter.ItemField.StartsWith("<>") Then
                        strCompare = itmFilter.Field.ItemField & " <> ''" & " AND " & itmFilter.Field.ItemField & " Is Not Null"
                    Else
                        strCompare = "(" & itmFilter.Field.ItemField & " = ''" & " OR " & itmFilter.Field.ItemField & " Is Null)"
                    End If
                Else
                    If itmFilter.Parameter.ItemField.StartsWith("<>") Then
                        strCompare = itmFilter.Field.ItemField & " Is Not Null"
                    Else
                        strCompare = itmFilter.Field.ItemField & " Is Null"
                    End If
                End If
            Else
                ' The column name is followed by the template, then "?" is replaced by the first
                ' value and "@" by the second. For example, Depth with "BETWEEN ? AND @" and the
                ' values 10 and 20 gives "Depth BETWEEN 10 AND 20".
                strCompare = itmFilter.Field.ItemField & " " & itmFilter.Parameter.ItemField
                strCompare = strCompare.Replace("?", strValue1)
                If itmFilter.HasTwoValues Then
                    strCompare = strCompare.Replace("@", strValue2)
                End If
            End If

            'Join comparisons
            If strSQL = "" Then
                ' The first clause starts the string, so its IsOR flag has no effect. Each later
                ' clause is joined with OR or AND according to its own flag.
                strSQL = strCompare
            Else
                If itmFilter.IsOR Then
                    strSQL &= " OR " & strCompare
                Else
                    strSQL &= " AND " & strCompare
                End If
            End If

        Next

        Return strSQL
    End Function

    ''' <summary>
    ''' Writes a "Filter" root holding a Header with the table, program and database versions, a
    ''' URL, the creation time, the log file name and the description. It then writes a Fields
    ''' element with one child per condition, in list order. Each child is named after its column
    ''' and carries Type, Parameter and IsOR attributes, plus Value1 and Value2 elements.
    ''' </summary>
    Public Sub SaveToFile(Filename As String)
        'Save filter to xml file
        Dim xdc As New XmlDocument
        Dim xde As XmlElement
        Dim xatt As XmlAttribute
        Dim elNode, elFields, elValueNode As XmlElement
        Dim xds As XmlDeclaration

        'Root
        xde = xdc.CreateElement("Filter")
        xdc.AppendChild(xde)

        'Declaration
        xds = xdc.CreateXmlDeclaration("1.0", "UTF-8", vbNullString)
        ' The root is appended first and the declaration and comment are inserted before it, so
        ' the declaration comes first in the saved file.
        xdc.InsertBefore(xds, xde)

        'Document type definition
        Dim docComment = xdc.CreateComment("Diving Log 6.0 Logbook Filter")
        xdc.InsertBefore(docComment, xde)

        'Header
        elNode = xdc.CreateElement("Header")
        xde.AppendChild(elNode)
        elValueNode = xdc.CreateElement("DBTable")
        elValueNode.InnerText = m_DBTable
        elNode.AppendChild(elValueNode)
        elValueNode = xdc.CreateElement("Program")
        elValueNode.InnerText = "Diving Log 6.0"
        elNode.AppendChild(elValueNode)
        elValueNode = xdc.CreateElement("Appversion")
        elValueNode.InnerText = My.Application.Info.Version.ToString(4)
        elNode.AppendChild(elValueNode)
        elValueNode = xdc.CreateElement("Dbversion")
        elValueNode.InnerText = Info.DBVersion.ToString
        elNode.AppendChild(elValueNode)
        elValueNode = xdc.CreateElement("Url")
        elValueNode.InnerText = Tools.Web.GetAlreVoURL()
        elNode.AppendChild(elValueNode)
        elValueNode = xdc.CreateElement("Datecreated")
        elValueNode.InnerText = Now.ToString
        elNode.AppendChild(elValueNode)
        elValueNode = xdc.CreateElement("Logfile")
        elValueNode.InnerText = Tools.File.FileOnly(Common.LogFile)
        elNode.AppendChild(elValueNode)
        elValueNode = xdc.CreateElement("Description")
        elValueNode.InnerText = m_Description
        elNode.AppendChild(elValueNode)

        'Fields
        elFields = xdc.CreateElement("Fields")
        xde.AppendChild(elFields)
        For Each flt In m_FilterList
            ' The element name is the column name, and LoadFromFile reads it back as the field
            ' name and checks it against the current columns.
            elNode = xdc.CreateElement(flt.Field.ItemField)
            xatt = xdc.CreateAttribute("Type")
            ' The field type is saved as its integer enum value, and LoadFromFile rebuilds the
            ' field with that type rather than the type in the current schema.
            xatt.Value = CStr(CInt(flt.Field.ItemFieldType))
            elNode.Attributes.Append(xatt)
            xatt = xdc.CreateAttribute("Parameter")
            ' Saves a position instead of the template text: the index IndexOf finds in a freshly
            ' built GetParameterList for this field. Loading resolves the same index, so
            ' reordering or inserting entries in GetParameterList changes the meaning of saved
            ' files.
            xatt.Value = GetParameterList(flt.Field).IndexOf(flt.Parameter)
            elNode.Attributes.Append(xatt)
            xatt = xdc.CreateAttribute("IsOR")
            ' The Boolean becomes "True" or "False" through the string assignment, and
            ' LoadFromFile reads it back with ToBoolean.
            xatt.Value = flt.IsOR
            elNode.Attributes.Append(xatt)

            elValueNode = xdc.CreateElement("Value1")
            elValueNode.InnerText = flt.Value1
            elNode.AppendChild(elValueNode)
            elValueNode = xdc.CreateElement("Value2")
            elValueNode.InnerText = flt.Value2
            elNode.AppendChild(elValueNode)

            elFields.AppendChild(elNode)
        Next

        'Save parameter file
        If Not Filename.Contains("\") Then
            Filename = Common.AppFilterPath & Filename
        End If
        If Not Filename.ToLower.EndsWith(".xml") Then
            Filename = Filename & ".xml"
        End If
        xdc.Save(Filename)
    End Sub

    ''' <summary>
    ''' Does nothing when the resolved file does not exist. If the header table differs, an error
    ''' box is shown and the current list is kept. Otherwise the list is cleared before reading, and
    ''' any exception during reading is shown in a message box. Conditions added before such an
    ''' exception stay in the list.
    ''' </summary>
    Public Sub LoadFromFile(Filename As String)
        'Load filter from xml file
        Dim xdc As New XmlDocument
        If Not Filename.Contains("\") Then
            Filename = Common.AppFilterPath & Filename
        End If
        If Not Filename.ToLower.EndsWith(".xml") Then
            Filename = Filename & ".xml"
        End If

        If IO.File.Exists(Filename) Then
            Try
                xdc.XmlResolver = Nothing   ' Don't download XML Dtd
                xdc.Load(Filename)

                'Header
                Dim strType As String
                Dim xmlFields As XmlNodeList
                Dim variaNode As XmlNode
                Dim srcFld As Search.SearchField
                Dim paramFld As Search.SearchParameter
                Dim fltValue As FilterValue

                ' Assumes the Filter/Header/DBTable path exists; a file without it raises an
                ' exception, which the Catch below reports.
                strType = xdc.SelectSingleNode("/Filter/Header").SelectSingleNode("DBTable").InnerText
                If strType = m_DBTable Then
                    m_FilterList.Clear()

                    ' The current column names are collected without regard to letter case, so
                    ' saved conditions on columns that are no longer in the table are skipped
                    ' without an error.
                    Dim columnNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For Each colFld As Search.SearchField In GetFieldList()
                        columnNames.Add(colFld.ItemField)
                    Next

                    xmlFields = xdc.SelectSingleNode("/Filter/Fields").ChildNodes
                    For Each variaNode In xmlFields
                        If Not columnNames.Contains(variaNode.Name) Then
                            Continue For
                        End If
                        ' The SearchField is rebuilt from the element name and the saved Type
                        ' attribute. Its Parameter index is then looked up in GetParameterList for
                        ' that type, and an index outside that list throws and is reported by the
                        ' Catch.
                        srcFld = New Search.SearchField(variaNode.Name, variaNode.Name, CInt(Alrevo.Converter.XML.GetXMLValue(variaNode.Attributes("Type"), Alrevo.Converter.XML.NodeType.TypeInteger)))
                        paramFld = GetParameterList(srcFld).Item(CInt(Alrevo.Converter.XML.GetXMLValue(variaNode.Attributes("Parameter"), Alrevo.Converter.XML.NodeType.TypeInteger)))
                        fltValue = New FilterValue(srcFld, paramFld, Alrevo.Converter.XML.GetXMLValue(variaNode.SelectSingleNode("Value1"), Alrevo.Converter.XML.NodeType.TypeString), Alrevo.Converter.XML.GetXMLValue(variaNode.SelectSingleNode("Value2"), Alrevo.Converter.XML.NodeType.TypeString))
                        fltValue.IsOR = Alrevo.Converter.Format.ToBoolean(variaNode.Attributes("IsOR").Value)
                        m_FilterList.Add(fltValue)
                    Next
                Else
                    ' Both the file's table name and the expected table name are passed to the
                    ' message text, and the filter list is left unchanged.
                    MessageBox.Show(lngDLL.LoadText(4058L, strType, m_DBTable), lngDLL.LoadText(4060L), MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            Catch ex As Exception
                MessageBox.Show(lngDLL.LoadText(4059L) & ": " & ex.Message, lngDLL.LoadText(4060L), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds a new list on each call. Each SearchParameter pairs display text from lngDLL.LoadText
    ''' with an SQL template, where "?" takes Value1 and "@" takes Value2. Text templates quote the
    ''' values, number, list and Boolean templates use them bare, and date templates wrap them in
    ''' "#". The order within each case is the index saved in filter files. A field type not listed
    ''' here gets an empty list.
    ''' </summary>
    Public Shared Function GetParameterList(Field As Search.SearchField) As List(Of Search.SearchParameter)
        Dim listComparisonParameters As New List(Of Search.SearchParameter)

        'Add field comparison parameter
        Select Case Field.ItemFieldType
            ' Text and editable-list fields share the full set of text operators, including LIKE
            ' patterns with "%" around the placeholder for contains, begins-with and ends-with.
            Case Search.SearchField.FieldType.ftString, Search.SearchField.FieldType.ftListEdit '(LocalList, External dynamic list)
                'Text
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4044L), "= '?'")) '"Is equal to")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4045L), "<> '?'")) '"Is not equal to")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4046L), "LIKE '%?%'")) '"Contains")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4047L), "LIKE '?%'")) '"Begins with")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4048L), "LIKE '%?'")) '"Ends with")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4049L), "NOT LIKE '%?%'")) '"Does not contain")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4050L), "NOT LIKE '?%'")) '"Not begins with")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4051L), "NOT LIKE '%?'")) '"Not ends with")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4052L), "> '?'")) '"Is greater than")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4053L), ">= '?'")) '"Is greater than or equal to")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4054L), "< '?'")) '"Is less than")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4055L), "<= '?'")) '"Is less than or equal to")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4056L), "BETWEEN '?' AND '@'")) '"Is between")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4057L), "NOT BETWEEN '?' AND '@'")) '"Is not between")
            ' ID-linked fields allow only equality and inequality, because their values are record
            ' IDs.
            Case Search.SearchField.FieldType.ftList, Search.SearchField.FieldType.ftLinked '(LocalList, LinkedTable)
                'Lists with ID links
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4044L), "= ?")) '"Is equal to")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4045L), "<> ?")) '"Is not equal to")
            ' Fields holding pipe-separated strings support equality and contains tests only.
            Case Search.SearchField.FieldType.ftLinkArr '(List_Arr)
                'Pipe separated value string
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4044L), "= '?'")) '"Is equal to")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4045L), "<> '?'")) '"Is not equal to")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4046L), "LIKE '%?%'")) '"Contains")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4049L), "NOT LIKE '%?%'")) '"Does not contain")
            Case Search.SearchField.FieldType.ftNumber
                'Numeric
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4044L), "= ?")) '"Is equal to")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4045L), "<> ?")) '"Is not equal to")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4052L), "> ?")) '"Is greater than")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4053L), ">= ?")) '"Is greater than or equal to")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4054L), "< ?")) '"Is less than")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4055L), "<= ?")) '"Is less than or equal to")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4056L), "BETWEEN ? AND @")) '"Is between")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4057L), "NOT BETWEEN ? AND @")) '"Is not between")
            Case Search.SearchField.FieldType.ftDate
                'Date
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4044L), "= #?#")) '"Is equal to")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4045L), "<> #?#")) '"Is not equal to")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4052L), "> #?#")) '"Is greater than")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4053L), ">= #?#")) '"Is greater than or equal to")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4054L), "< #?#")) '"Is less than")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4055L), "<= #?#")) '"Is less than or equal to")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4056L), "BETWEEN #?# AND #@#")) '"Is between")
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4057L), "NOT BETWEEN #?# AND #@#")) '"Is not between")
            ' Booleans have a single equality operator, so a saved Parameter index for them can
            ' only be 0.
            Case Search.SearchField.FieldType.ftBoolean
                listComparisonParameters.Add(New Search.SearchParameter(lngDLL.LoadText(4044L), "= ?")) '"Is equal to")
        End Select

        Return listComparisonParameters
    End Function

    ''' <summary>
    ''' Returns the fixed option list for each name in ListFields, or an empty list for any other
    ''' field.
    ''' </summary>
    Public Shared Function GetListOptions(Field As Search.SearchField) As List(Of String)
        Dim listOptions As List(Of String)

        Select Case Field.ItemField
            Case "Water"
                listOptions = Collections.GetWaterTypeList()
            Case "Entry"
                listOptions = Collections.GetEntryList()
            Case "Tanktype"
                listOptions = Collections.GetTankTypeList()
            Case "Visibility"
                listOptions = Collections.GetVisibilityList()
            Case "SupplyType"
                listOptions = Collections.GetSupplyList()
            Case "Type"
                listOptions = Collections.GetCityTypeList()
            Case Else
                listOptions = New List(Of String)
        End Select

        Return listOptions
    End Function

    ''' <summary>
    ''' Returns the selectable items for each name in LinkFields and ListArrFields as an array.
    ''' GetLinkID and GetLinkIndex handle the same field names.
    ''' </summary>
    Public Shared Function GetLinkOptions(Field As Search.SearchField) As Array
        Dim listOptions As Array

        Select Case Field.ItemField
            Case "CountryID"
                listOptions = Collections.GetCountryList(True).ToArray
            Case "CityID"
                listOptions = Collections.GetCityList("", True).ToArray
            Case "PlaceID"
                listOptions = Collections.GetPlaceList("", True).ToArray
            Case "ShopID"
                listOptions = Collections.GetShopList(False).ToArray
            Case "TripID"
                listOptions = Collections.GetTripList(False).ToArray
            Case "Divetype"
                listOptions = Collections.GetDiveTypeList().ToArray
            Case "UsedEquip"
                listOptions = Collections.GetEquipmentList().ToArray
            Case "BuddyIDs"
                listOptions = Collections.GetBuddyList().ToArray
            Case Else
                listOptions = New String(0) {}
        End Select

        Return listOptions
    End Function

    ''' <summary>
    ''' Returns the option list for each name in ListEditFields, or an empty list for any other
    ''' field.
    ''' </summary>
    Public Shared Function GetListEditOptions(Field As Search.SearchField) As List(Of String)
        Dim listOptions As List(Of String)

        Select Case Field.ItemField
            Case "CommonCat"
                listOptions = Collections.GetFishCategoryList
            Case "Kingdom"
                listOptions = Collections.GetFishKingdomList
            Case "Phylum"
                listOptions = Collections.GetFishPhylumList
            Case "Class"
                listOptions = Collections.GetFishClassList
            Case "Ord"
                listOptions = Collections.GetFishOrdList
            Case "Family"
                listOptions = Collections.GetFishFamilyList
            Case "Genus"
                listOptions = Collections.GetFishGenusList
            Case Else
                listOptions = New List(Of String)
        End Select

        Return listOptions
    End Function

    ''' <summary>
    ''' Casts the selected item to the type that belongs to the field name and returns its ID; for
    ''' example, a CountryID value must be a Country. Passing an item of another type makes CType
    ''' throw. Field names not listed here give 0.
    ''' </summary>
    Public Shared Function GetLinkID(Field As Search.SearchField, Value As Object) As Integer
        Dim intID As Integer

        Select Case Field.ItemField
            Case "CountryID"
                intID = CType(Value, Country).ID
            Case "CityID"
                intID = CType(Value, City).ID
            Case "PlaceID"
                intID = CType(Value, Place).ID
            Case "ShopID"
                intID = CType(Value, Shop).ID
            Case "TripID"
                intID = CType(Value, Trip).ID
            Case "Divetype"
                intID = CType(Value, DiveType).ID
            Case "UsedEquip"
                intID = CType(Value, Equipment).ID
            Case "BuddyIDs"
                intID = CType(Value, Buddy).ID
            Case Else
                intID = 0
        End Select

        Return intID
    End Function

    ''' <summary>
    ''' Finds the position of an ID in a list control's items by building a probe object that
    ''' carries only the ID and blank other data. The match therefore depends on each type's
    ''' equality comparison. ItemCollection.IndexOf gives -1 when nothing matches, and unlisted
    ''' field names give 0.
    ''' </summary>
    Public Shared Function GetLinkIndex(Field As Search.SearchField, Items As System.Windows.Controls.ItemCollection, ID As Integer) As Integer
        Dim intID As Integer

        Select Case Field.ItemField
            Case "CountryID"
                intID = Items.IndexOf(New Country(ID, "", False))
            Case "CityID"
                intID = Items.IndexOf(New City(ID, "", False))
            Case "PlaceID"
                intID = Items.IndexOf(New Place(ID, "", False))
            Case "ShopID"
                intID = Items.IndexOf(New Shop(ID, ""))
            Case "TripID"
                intID = Items.IndexOf(New Trip(ID, ""))
            Case "Divetype"
                intID = Items.IndexOf(New DiveType(ID, "", 0))
            Case "UsedEquip"
                intID = Items.IndexOf(New Equipment(ID, ""))
            Case "BuddyIDs"
                intID = Items.IndexOf(New Buddy(ID, ""))
            Case Else
                intID = 0
        End Select

        Return intID
    End Function


#Region "Window"

    ''' <summary>
    ''' Puts the child's left edge at the parent's right edge and centres it vertically on the
    ''' parent. Only horizontal overflow is corrected: the primary screen's working-area width in
    ''' pixels is divided by the DPI factor to match window units. For example, parent Left 100,
    ''' Width 800 and child Width 400 give X = 900. With a 1920-pixel work area at factor 1.5 the
    ''' limit is 1280, so 900 + 400 = 1300 overflows and X becomes 880.
    ''' </summary>
    Public Shared Function GetWindowPosition(ParentForm As Window, ChildForm As Window) As Point
        Dim formPosition As Point
        Dim screenArea As System.Drawing.Rectangle
        Dim dpiFactor As Size

        formPosition = New Point(ParentForm.Left + ParentForm.Width, ParentForm.Top + (ParentForm.Height / 2) - (ChildForm.Height / 2))

        'Adjust position to screen size
        screenArea = My.Computer.Screen.WorkingArea
        dpiFactor = Tools.Graphic.GetDPIFactor(ParentForm)
        If formPosition.X + ChildForm.Width > screenArea.Width / dpiFactor.Width Then
            formPosition.X = (screenArea.Width / dpiFactor.Width) - ChildForm.Width
        End If

        Return formPosition
    End Function

    ''' <summary>
    ''' Applies the position from GetWindowPosition. The parent and child sizes must already be set,
    ''' because the calculation uses both.
    ''' </summary>
    Public Shared Sub SetWindowPosition(ParentForm As Window, ChildForm As Window)
        Dim formPosition As Point

        formPosition = GetWindowPosition(ParentForm, ChildForm)
        ChildForm.Left = formPosition.X
        ChildForm.Top = formPosition.Y
    End Sub

#End Region

#End Region

End Class
End Namespace
