' Loads one lookup table from the logbook database into PrintTable and passes its rows to the List
' & Label engine for printing, preview, export or the report designer. LoadData uses DetailedData
' to choose the query, the sort column and the name prefix, and it also applies the base-class
' filter, the reverse-order flag and the compatibility flag. Print, PrintPreview, Design and
' Export each call LoadData before they start the engine. The engine then raises DefineVariables
' or DefineFields, and the handler that matches m_ReportType converts each column, adds QR codes
' and advances PrintCounter. LoadData resets that counter, so it must run before every job.
Imports combit.ListLabel15
Imports Alrevo.Converter

Namespace Alrevo.Printing

    ''' <summary>
    ''' Class for printing the records of a lookup table
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ListLabelDetail
        Inherits ListLabelBase

        ''' <summary>
        ''' Data available event handler
        ''' </summary>
        ''' <remarks></remarks>
        Public Event DataAvailable()

        ''' <summary>
        ''' No data available event handler
        ''' </summary>
        ''' <remarks></remarks>
        Public Event NoDataAvailable()


        ''' <summary>
        ''' Enumeration of lookup tables to print
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum eDetailedData
            ''' <summary>
            ''' Each member selects a table, a sort column and a variable prefix in LoadData. Only
            ''' Trip joins other tables.
            ''' </summary>
            Country
            City
            Place
            Buddy
            Equipment
            Shop
            Trip
            Fish
        End Enum

#Region "Properties"

        ''' <summary>
        ''' ListLabel print engine
        ''' </summary>
        ''' <remarks></remarks>
        Private WithEvents LL As New ListLabel

        ''' <summary>
        ''' Backing field for DetailedData. The constructor sets it to Country explicitly, although
        ''' Country is already the enum's zero value.
        ''' </summary>
        Private m_DetailedData As eDetailedData

        ''' <summary>
        ''' Type of lookup table to be printed
        ''' </summary>
        ''' <remarks></remarks>
        Public Property DetailedData() As eDetailedData
            Get
                Return m_DetailedData
            End Get
            Set(ByVal value As eDetailedData)
                m_DetailedData = value
            End Set
        End Property
#End Region


#Region "Methods"

        ''' <summary>
        ''' Constructor of lookup table printing class
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' Both Define handlers skip columns with these names, so they never become report
            ' variables or fields. The QR and photo code still reads ID from the row.
            ExcludedFields.AddRange({"ID", "UUID", "Updated"})
            ' Licensing is assigned here so it is in place before any Print or Design call on this
            ' engine instance.
            LL.LicensingInfo = ListLabelLicense
            m_DetailedData = eDetailedData.Country
        End Sub

        ''' <summary>
        ''' Load data for printing to the print table
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub LoadData()
            ' The string stays empty only if m_DetailedData matches no case, for example an
            ' out-of-range value cast to the enum. In that case the load block below is skipped
            ' and PrintTable keeps its previous contents.
            Dim SQLString As String = ""

            ' Build the SQL string
            Select Case m_DetailedData

                ' Every case has the same shape: the filter from CombineWhere goes between the
                ' table and a single ORDER BY column. With DL40 compatibility the prefix is a
                ' short abbreviation, so for Country the prefix is "Cou" instead of "Country".
                Case eDetailedData.Country
                    SQLString = "SELECT * FROM Country" & Converter.SQL.CombineWhere(m_WhereSQL) &
                            " ORDER BY Country"
                    If m_CompatibilityDL40 = True Then
                        Prefix = "Cou"
                    Else
                        Prefix = "Country"
                    End If

                Case eDetailedData.City
                    SQLString = "SELECT * FROM City" & Converter.SQL.CombineWhere(m_WhereSQL) &
                            " ORDER BY City"
                    If m_CompatibilityDL40 = True Then
                        Prefix = "Cit"
                    Else
                        Prefix = "City"
                    End If

                Case eDetailedData.Place
                    SQLString = "SELECT * FROM Place" & Converter.SQL.CombineWhere(m_WhereSQL) &
                            " ORDER BY Place"
                    If m_CompatibilityDL40 = True Then
                        Prefix = "Pla"
                    Else
                        Prefix = "Place"
                    End If

                Case eDetailedData.Buddy
                    SQLString = "SELECT * FROM Buddy" & Converter.SQL.CombineWhere(m_WhereSQL) &
                            " ORDER BY FirstName"
                    If m_CompatibilityDL40 = True Then
                        Prefix = "Bud"
                    Else
                        Prefix = "Buddy"
                    End If

                Case eDetailedData.Equipment
                    SQLString = "SELECT * FROM Equipment" & Converter.SQL.CombineWhere(m_WhereSQL) &
                            " ORDER BY Object"
                    If m_CompatibilityDL40 = True Then
                        Prefix = "Equ"
                    Else
                        Prefix = "Equipment"
                    End If

                Case eDetailedData.Shop
                    SQLString = "SELECT * FROM Shop" & Converter.SQL.CombineWhere(m_WhereSQL) &
                            " ORDER BY ShopName"
                    If m_CompatibilityDL40 = True Then
                        Prefix = "Shp"
                    Else
                        Prefix = "Shop"
                    End If

                Case eDetailedData.Trip
                    ' The nested RIGHT JOINs keep every Trip row even when it has no matching shop
                    ' or country. ShopName and Country are then null for that trip.
                    SQLString = "SELECT Trip.*, Shop.ShopName, Country.Country" &
                                " FROM Shop RIGHT JOIN (Country RIGHT JOIN Trip ON Country.ID = Trip.CountryID) ON Shop.ID = Trip.ShopID" &
                                Converter.SQL.CombineWhere(m_WhereSQL) &
                                " ORDER BY TripName"
                    If m_CompatibilityDL40 = True Then
                        Prefix = "Trp"
                    Else
                        Prefix = "Trip"
                    End If

                ' Fish uses the same prefix in both branches, so the compatibility flag does not
                ' change the names for this table.
                Case eDetailedData.Fish
                    SQLString = "SELECT * FROM Fish" & Converter.SQL.CombineWhere(m_WhereSQL) &
                            " ORDER BY CommonName"
                    If m_CompatibilityDL40 = True Then
                        Prefix = "Fish"
                    Else
                        Prefix = "Fish"
                    End If
            End Select

            ' Reverse sort order
            If m_ReverseOrder = True Then
                ' DESC is appended after the single ORDER BY column, so only that column's
                ' direction flips. For Trip, this gives TripName descending.
                SQLString &= " DESC"
            End If

            ' Load the data into the data table
            If SQLString <> "" Then
                ' The query result is stored in LogDB under the name "PrintTable". PrintTable is
                ' then pointed at LogDB.DBTable, and the Define handlers read from it.
                Common.LogDB.LoadData(SQLString, "PrintTable")
                PrintTable = Common.LogDB.DBTable

                ' These events only inform the caller about an empty result. The public print
                ' methods still go on to call the engine after LoadData returns.
                If PrintTable.Rows.Count = 0 Then
                    RaiseEvent NoDataAvailable()
                Else
                    RaiseEvent DataAvailable()
                End If
            End If

            ' Reset the print counter
            PrintCounter = 0

            ' The option is set on the engine core inside LoadData, so it is already in effect
            ' when Print, PrintPreview, Design or Export calls the engine right afterwards.
            If m_NoFileUpgradeWarning = True Then
                LL.Core.LlSetOption(LlOption.LL_OPTION_NOFILEVERSIONUPGRADEWARNING, 1)
            End If
        End Sub

        ''' <summary>
        ''' Print the report
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Print()
            ' LoadData runs first so the table, the prefix and the progress counter are fresh for
            ' this job. The engine then raises the Define events for each record.
            LoadData()
            ' Normal mode sends the report to the printer. Unlike PrintPreview, this call passes
            ' True for the option after the title.
            LL.Print(ProjectType, m_ReportFile, False, LlPrintMode.Normal, LlBoxType.NormalMeter,
                     m_Title, True, "")
        End Sub

        ''' <summary>
        ''' Show the print preview
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub PrintPreview()
            ' Preview also reloads the data, so changes made to the filter or sort since the last
            ' job are picked up.
            LoadData()
            ' Preview mode passes False for the option after the title. Everything else matches
            ' Print.
            LL.Print(ProjectType, m_ReportFile, False, LlPrintMode.Preview, LlBoxType.NormalMeter,
                     m_Title, False, "")
        End Sub

        ''' <summary>
        ''' Open the report designer
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Design()
            ' The data is loaded before the designer opens, so the designer offers names built
            ' from the real table columns.
            LoadData()
            ' In the designer, the Define events arrive with IsDesignMode set, so the handlers
            ' declare names without advancing PrintCounter.
            LL.Design(m_Title, ProjectType, m_ReportFile, False)
        End Sub

        ''' <summary>
        ''' Export the report
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Export()
            LoadData()
            ' Export uses the same arguments as Print and differs only in the print mode.
            LL.Print(ProjectType, m_ReportFile, False, LlPrintMode.Export, LlBoxType.NormalMeter,
                     m_Title, True, "")
        End Sub

        ''' <summary>
        ''' Event handler for ListLabels DefineVariables event
        ''' Loads the current row into ListLabel variables
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub LL_DefineVariables(ByVal sender As Object, ByVal e As DefineElementsEventArgs) _
            Handles LL.DefineVariables

            ' Only Detailed reports fill variables. List reports are served by LL_DefineFields,
            ' and any other report type gets nothing from this handler.
            If m_ReportType = eReportType.Detailed Then
                ' Read the columns from the data table
                For i As Integer = 0 To PrintTable.Columns.Count - 1

                    ' Add database fields to ListLabel
                    If Not ExcludedFields.Contains(GetName(i)) Then

                        ' The name check is a substring match, so any column containing "Path" is
                        ' treated as a photo. The image key is the table name joined with the row
                        ' ID, so a Place row with ID 12 gives "Place12".
                        If GetName(i).Contains("Path") Then
                            ' Photo
                            LL.Variables.Add(GetName(Prefix, i),
                                             Logbook.Photo.GetImageFile(Format.ToNormalString(GetValue(i)),
                                                                        System.Enum.GetName(GetType(eDetailedData),
                                                                                            m_DetailedData) &
                                                                        GetValue("ID")), LlFieldType.Drawing)

                        ElseIf GetName(i) = "MaxDepth" AndAlso (m_DetailedData = eDetailedData.Place) Then
                            ' Depth
                            If UnitFeet = True AndAlso Format.IsNull(GetValue(i)) = False Then
                                ' MaxDepth is converted to feet only for Place and only when a
                                ' value is present. A null value skips the conversion and goes
                                ' straight to ToNumericSng.
                                LL.Variables.Add(GetName(Prefix, i), Calculations.Units.ToFeet(Format.ToNumericSng(GetValue(i))))
                            Else
                                LL.Variables.Add(GetName(Prefix, i), Format.ToNumericSng(GetValue(i)))
                            End If

                        ElseIf GetName(i) = "Weight" AndAlso (m_DetailedData = eDetailedData.Equipment) Then
                            ' Weight
                            If UnitLbs = True AndAlso Format.IsNull(GetValue(i)) = False Then
                                ' Weight is converted to pounds only for Equipment and only when a
                                ' value is present. Nulls are handled the same way as for depth.
                                LL.Variables.Add(GetName(Prefix, i), Calculations.Units.ToLbs(Format.ToNumericSng(GetValue(i))))
                            Else
                                LL.Variables.Add(GetName(Prefix, i), Format.ToNumericSng(GetValue(i)))
                            End If

                        Else

                            ' The branch depends on the column's declared type, not on the value
                            ' in the row. Int32, Double and Decimal become Double numerics, while
                            ' types such as Int16, Int64 or Single fall through to Case Else
                            ' untyped.
                            Select Case GetColumnTypeCode(i)
                                Case TypeCode.String
                                    LL.Variables.Add(GetName(Prefix, i), Format.ToNormalString(GetValue(i)),
                                              LlFieldType.Text)
                                Case TypeCode.Int32, TypeCode.Double, TypeCode.Decimal
                                    LL.Variables.Add(GetName(Prefix, i), Format.ToNumericDbl(GetValue(i)),
                                                                   LlFieldType.Numeric)
                                Case TypeCode.DateTime
                                    ' A null date is still declared with the Date type, so the
                                    ' name exists with its type even when the row has no value.
                                    If Format.IsNull(GetValue(i)) Then
                                        LL.Variables.Add(GetName(Prefix, i), "", LlFieldType.Date)
                                    Else
                                        LL.Variables.Add(GetName(Prefix, i), CDate(GetValue(i)))
                                    End If
                                Case Else
                                    ' A null binary column is declared as a drawing, so the
                                    ' variable keeps a picture type even when the row holds no
                                    ' data.
                                    If GetColumnType(i) = GetType(Byte()) AndAlso Format.IsNull(GetValue(i)) Then
                                        LL.Variables.Add(GetName(Prefix, i), CStr(New Byte()), LlFieldType.Drawing)
                                    Else
                                        ' Any other column is passed without an explicit type,
                                        ' which leaves the choice of type to the engine's Add
                                        ' overload.
                                        LL.Variables.Add(GetName(Prefix, i), GetValue(i))
                                    End If
                            End Select

                        End If
                    End If
                Next

                ' Add QR-Codes
                Select Case m_DetailedData
                    ' Buddy and Shop both read URL, Email, Phone, Mobile, Street, City and Zip, so
                    ' both tables must have these columns. The QR names use the fixed "QRCodes."
                    ' prefix instead of Prefix, so they are the same for both tables.
                    Case eDetailedData.Buddy, eDetailedData.Shop
                        LL.Variables.Add(GetName("QRCodes.", "Website"),
                                         Tools.Graphic.GetQRWebsite(Format.ToNormalString(GetValue("URL"))))
                        LL.Variables.Add(GetName("QRCodes.", "Email"),
                                         Tools.Graphic.GetQREmail(Format.ToNormalString(GetValue("Email"))))
                        LL.Variables.Add(GetName("QRCodes.", "Phone"),
                                         Tools.Graphic.GetQRPhone(Format.ToNormalString(GetValue("Phone"))))
                        LL.Variables.Add(GetName("QRCodes.", "Mobile"),
                                         Tools.Graphic.GetQRPhone(Format.ToNormalString(GetValue("Mobile"))))

                        ' This is the contact name for the vCard-style code: the first and last
                        ' name for a buddy, or ShopName for a shop.
                        Dim Name As String
                        If (m_DetailedData = eDetailedData.Buddy) Then
                            Name = Logbook.Buddy.BuddyToString(Format.ToNormalString(GetValue("FirstName")),
                                                               Format.ToNormalString(GetValue("LastName")))
                        Else
                            Name = Format.ToNormalString(GetValue("ShopName"))
                        End If

                        ' The parts are joined with ", " even when some are blank. For example,
                        ' Street "Main 1", an empty City and Zip "123" give "Main 1, , 123".
                        Dim Address As String = Format.ToNormalString(GetValue("Street")) & ", " &
                            Format.ToNormalString(GetValue("City")) & ", " & Format.ToNormalString(GetValue("Zip"))

                        LL.Variables.Add(GetName("QRCodes.", "Contact"),
                                         Tools.Graphic.GetQRContact(Name, Address,
                                                                    Format.ToNormalString(GetValue("Phone")),
                                                                    Format.ToNormalString(GetValue("Email"))))

                    ' For Place, the latitude and longitude are passed as text to build a single
                    ' location code.
                    Case eDetailedData.Place
                        LL.Variables.Add(GetName("QRCodes.", "Location"),
                                         Tools.Graphic.GetQRLocation(Format.ToNormalString(GetValue("Lat")),
                                                                     Format.ToNormalString(GetValue("Lon"))))

                End Select

                ' Raise the progress change event
                If e.IsDesignMode = False Then
                    ' PrintCounter counts only real records, never designer calls. For the 3rd of
                    ' 8 rows the result is 3 / 8 * 100 = 37.5, which CInt rounds to 38.
                    PrintCounter += 1
                    ' The row-count check prevents a division by zero when the query returned no
                    ' rows.
                    If PrintTable.Rows.Count > 0 Then e.ProgressPercent = CInt((PrintCounter / PrintTable.Rows.Count) * 100)
                    ' With an empty table the first call sets the counter to 1, and 1 >= 0 marks
                    ' that call as the last record.
                    If PrintCounter >= PrintTable.Rows.Count Then e.IsLastRecord = True
                End If
            End If
        End Sub


        ''' <summary>
        ''' Event handler for ListLabels DefineFields event
        ''' Loads the current row into ListLabel fields
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub LL_DefineFields(ByVal sender As Object, ByVal e As DefineElementsEventArgs) _
            Handles LL.DefineFields

            ' This mirrors LL_DefineVariables line for line, so a list report gets as fields the
            ' data a card report gets as variables. Any change to the column handling or the QR
            ' codes must be made in both handlers, or the two will differ.
            If m_ReportType = eReportType.List Then
                ' Read the columns from the data table 
                For i As Integer = 0 To PrintTable.Columns.Count - 1

                    ' Add database fields to ListLabel
                    If Not ExcludedFields.Contains(GetName(i)) Then

                        ' This uses the same Prefix and GetName call as the variable handler, so a
                        ' column gets the same name whether the report is a card or a list.
                        If GetName(i).Contains("Path") Then
                            ' Photo
                            LL.Fields.Add(GetName(Prefix, i),
                                             Logbook.Photo.GetImageFile(Format.ToNormalString(GetValue(i)),
                                                                        System.Enum.GetName(GetType(eDetailedData),
                                                                                            m_DetailedData) &
                                                                        GetValue("ID")), LlFieldType.Drawing)

                        ElseIf GetName(i) = "MaxDepth" AndAlso (m_DetailedData = eDetailedData.Place) Then
                            ' Depth
                            If UnitFeet = True AndAlso Format.IsNull(GetValue(i)) = False Then
                                LL.Fields.Add(GetName(Prefix, i), Calculations.Units.ToFeet(Format.ToNumericSng(GetValue(i))))
                            Else
                                LL.Fields.Add(GetName(Prefix, i), Format.ToNumericSng(GetValue(i)))
                            End If

                        ElseIf GetName(i) = "Weight" AndAlso (m_DetailedData = eDetailedData.Equipment) Then
                            ' Weight
                            If UnitLbs = True AndAlso Format.IsNull(GetValue(i)) = False Then
                                LL.Fields.Add(GetName(Prefix, i), Calculations.Units.ToLbs(Format.ToNumericSng(GetValue(i))))
                            Else
                                LL.Fields.Add(GetName(Prefix, i), Format.ToNumericSng(GetValue(i)))
                            End If

                        Else

                            Select Case GetColumnTypeCode(i)
                                Case TypeCode.String
                                    LL.Fields.Add(GetName(Prefix, i), Format.ToNormalString(GetValue(i)),
                                              LlFieldType.Text)
                                Case TypeCode.Int32, TypeCode.Double, TypeCode.Decimal
                                    ' Here too, numeric columns become Double fields only for
                                    ' Int32, Double and Decimal. Other number types go to Case
                                    ' Else.
                                    LL.Fields.Add(GetName(Prefix, i), Format.ToNumericDbl(GetValue(i)),
                                                                   LlFieldType.Numeric)
                                Case TypeCode.DateTime
                                    If Format.IsNull(GetValue(i)) Then
                                        LL.Fields.Add(GetName(Prefix, i), "", LlFieldType.Date)
                                    Else
                                        LL.Fields.Add(GetName(Prefix, i), CDate(GetValue(i)))
                                    End If
                                Case Else
                                    If GetColumnType(i) = GetType(Byte()) AndAlso Format.IsNull(GetValue(i)) Then
                                        ' A null binary column becomes an empty drawing field, so
                                        ' list cells for that column keep a picture type.
                                        LL.Fields.Add(GetName(Prefix, i), CStr(New Byte()), LlFieldType.Drawing)
                                    Else
                                        LL.Fields.Add(GetName(Prefix, i), GetValue(i))
                                    End If
                            End Select

                        End If
                    End If
                Next

                ' Add QR-Codes
                Select Case m_DetailedData
                    ' Only one handler fills anything for a given job, since each checks
                    ' m_ReportType. The QR codes are added as fields only for list reports.
                    Case eDetailedData.Buddy, eDetailedData.Shop
                        LL.Fields.Add(GetName("QRCodes.", "Website"),
                                         Tools.Graphic.GetQRWebsite(Format.ToNormalString(GetValue("URL"))))
                        LL.Fields.Add(GetName("QRCodes.", "Email"),
                                         Tools.Graphic.GetQREmail(Format.ToNormalString(GetValue("Email"))))
                        LL.Fields.Add(GetName("QRCodes.", "Phone"),
                                         Tools.Graphic.GetQRPhone(Format.ToNormalString(GetValue("Phone"))))
                        LL.Fields.Add(GetName("QRCodes.", "Mobile"),
                                         Tools.Graphic.GetQRPhone(Format.ToNormalString(GetValue("Mobile"))))

                        Dim Name As String
                        If (m_DetailedData = eDetailedData.Buddy) Then
                            Name = Logbook.Buddy.BuddyToString(Format.ToNormalString(GetValue("FirstName")),
                                                               Format.ToNormalString(GetValue("LastName")))
                        Else
                            Name = Format.ToNormalString(GetValue("ShopName"))
                        End If

                        Dim Address As String = Format.ToNormalString(GetValue("Street")) & ", " &
                            Format.ToNormalString(GetValue("City")) & ", " & Format.ToNormalString(GetValue("Zip"))

                        LL.Fields.Add(GetName("QRCodes.", "Contact"),
                                         Tools.Graphic.GetQRContact(Name, Address,
                                                                    Format.ToNormalString(GetValue("Phone")),
                                                                    Format.ToNormalString(GetValue("Email"))))

                    ' Lat and Lon must exist in the Place table, because they are read by name
                    ' here.
                    Case eDetailedData.Place
                        LL.Fields.Add(GetName("QRCodes.", "Location"),
                                         Tools.Graphic.GetQRLocation(Format.ToNormalString(GetValue("Lat")),
                                                                     Format.ToNormalString(GetValue("Lon"))))

                End Select

                ' Raise the progress change event
                If e.IsDesignMode = False Then
                    ' This handler shares PrintCounter with the variable handler. Because only one
                    ' of them runs for a given report type, each list row advances the counter
                    ' exactly once.
                    PrintCounter += 1
                    If PrintTable.Rows.Count > 0 Then e.ProgressPercent = CInt((PrintCounter / PrintTable.Rows.Count) * 100)
                    ' With 8 rows, the 8th row brings the counter to 8 and is flagged as the last
                    ' record.
                    If PrintCounter >= PrintTable.Rows.Count Then e.IsLastRecord = True
                End If
            End If
        End Sub

#End Region
    End Class
End Namespace
