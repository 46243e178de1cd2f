' Builds List & Label reports of brevet records plus the owner's personal data. Each public entry
' point first calls LoadData, which refills PrintTable from the Brevets table, loads the Personal
' table into UserData, picks the name prefix and resets PrintCounter. It then hands control to
' ListLabel. ListLabel raises DefineVariables and DefineFields, which turn the current column
' values into report variables or fields. The report type decides the path: Detailed reports
' register brevet data as variables, List reports register it as fields. In both cases
' PrintCounter advances once per record event until the last row.
Imports System.Drawing.Printing
Imports combit.ListLabel15
Imports Alrevo.Logbook
Imports Alrevo.Converter


Namespace Alrevo.Printing
    Public Class ListLabelUser
        Inherits ListLabelBase


        ''' <summary>
        ''' Exactly one of these is raised on each LoadData call, after the brevet query, and
        ''' printing continues either way.
        ''' </summary>
        Public Event DataAvailable()
        Public Event NoDataAvailable()

        ''' <summary>
        ''' Declared WithEvents so the Handles clauses below receive ListLabel's DefineVariables and
        ''' DefineFields callbacks.
        ''' </summary>
        Private WithEvents LL As New ListLabel
        ''' <summary>
        ''' Rows(0) is read unconditionally by LL_DefineVariables, so LoadData guarantees at least
        ''' one row.
        ''' </summary>
        Private UserData As DataTable

        Public Sub New()
            ' These names are skipped for both the brevet columns and the Personal columns.
            ExcludedFields.AddRange(New String() {"ID", "UUID", "Updated"})
            LL.LicensingInfo = ListLabelLicense
        End Sub

        Public Overrides Sub LoadData()
            Dim str As String = ""


            ' Rows come oldest certificate first; the optional DESC turns "ORDER BY CertDate" into
            ' "ORDER BY CertDate DESC".
            str = "SELECT * FROM Brevets ORDER BY CertDate"

            ' The prefix becomes the first part of every brevet variable or field name, so report
            ' files written for one naming must be opened with the matching setting.
            If m_CompatibilityDL40 = True Then
                Me.Prefix = "Brev"
            Else
                Me.Prefix = "Brevets"
            End If

            If m_ReverseOrder = True Then
                str = str & " DESC"
            End If

            LogDB.LoadData(str, "PrintTable")
            ' The result is read from LogDB.DBTable after each LoadData call, so this assignment
            ' must follow the query and precede the next one.
            Me.PrintTable = LogDB.DBTable
            If PrintTable.Rows.Count = 0 Then
                RaiseEvent NoDataAvailable()
            Else
                RaiseEvent DataAvailable()
            End If
            ' Reset before every print, preview, design or export, because the define handlers use
            ' it to detect the last record.
            PrintCounter = 0

            If m_NoFileUpgradeWarning = True Then
                ' The option is only ever switched on here, never back off.
                LL.Core.LlSetOption(LlOption.NoFileVersionUpgradeWarning, 1)
            End If

            LogDB.LoadData("SELECT * FROM Personal", "Userdata")
            UserData = LogDB.DBTable
            If UserData.Rows.Count = 0 Then
                ' A blank row keeps Rows(0) valid for the user and QR code variables when no
                ' personal data exists.
                UserData.Rows.Add(UserData.NewRow)
            End If

        End Sub

        Public Overrides Sub Print()
            LoadData()
            ' Print, PrintPreview and Export differ only in the print mode and the seventh
            ' argument; Design opens the designer on the same report file.
            LL.Print(ProjectType, m_ReportFile, False, LlPrintMode.Normal, LlBoxType.NormalMeter, m_Title, True, "")
        End Sub

        Public Overrides Sub PrintPreview()
            LoadData()
            LL.Print(ProjectType, m_ReportFile, False, LlPrintMode.Preview, LlBoxType.NormalMeter, m_Title, False, "")
        End Sub

        Public Overrides Sub Design()
            LoadData()
            LL.Design(m_Title, ProjectType, m_ReportFile, False)
        End Sub

        Public Overrides Sub Export()
            LoadData()
            LL.Print(ProjectType, m_ReportFile, False, LlPrintMode.Export, LlBoxType.NormalMeter, m_Title, True, "")
        End Sub

        ''' <summary>
        ''' Runs per record, and also in design mode; brevet values are added only for Detailed
        ''' reports, while user and QR code variables are added every time.
        ''' </summary>
        Private Sub LL_DefineVariables(ByVal sender As Object, ByVal e As DefineElementsEventArgs) Handles LL.DefineVariables
            Dim i As Integer
            If m_ReportType = eReportType.Detailed Then
                For i = 0 To PrintTable.Columns.Count - 1

                    If (ExcludedFields.Contains(GetName(i)) = False) Then
                        If GetName(i).Contains("Path") Then
                            ' Path columns are resolved to image files. The name is "Brevet", then
                            ' GetName(i), then the ID value; for a column ImagePath and ID 7 that
                            ' gives "BrevetImagePath7".
                            LL.Variables.Add(GetName(Prefix, i), Photo.GetImageFile(Format.ToNormalString(GetValue(i)), "Brevet" & GetName(i) & GetValue("ID")), LlFieldType.Drawing)
                        Else
                            Select Case GetColumnTypeCode(i)

                                Case TypeCode.String
                                    LL.Variables.Add(GetName(Prefix, i), Format.ToNormalString(GetValue(i)), LlFieldType.Text)
                                ' Other numeric types such as Int64 or Boolean fall through to
                                ' Case Else and are passed unconverted.
                                Case TypeCode.Int32, TypeCode.Double, TypeCode.Decimal
                                    LL.Variables.Add(GetName(Prefix, i), Format.ToNumericDbl(GetValue(i)), LlFieldType.Numeric)
                                Case TypeCode.DateTime
                                    ' A null date is registered as an empty Date variable, so the
                                    ' name still exists in the report.
                                    If Format.IsNull(GetValue(i)) Then
                                        LL.Variables.Add(GetName(Prefix, i), "", LlFieldType.Date)
                                    Else
                                        LL.Variables.Add(GetName(Prefix, i), CDate(GetValue(i)))
                                    End If
                                Case Else
                                    ' Null byte-array columns are still registered, with type
                                    ' Drawing.
                                    If GetColumnType(i) = GetType(Byte()) AndAlso Format.IsNull(GetValue(i)) Then
                                        LL.Variables.Add(GetName(Prefix, i), CStr(CByte(Nothing)), LlFieldType.Drawing)
                                    Else
                                        LL.Variables.Add(GetName(Prefix, i), GetValue(i))
                                    End If
                            End Select
                        End If
                    End If
                Next
            End If

            ' User values come from the first Personal row and are named with the "User" prefix.
            ' Path detection applies only to String columns here.
            For i = 0 To UserData.Columns.Count - 1
                If (ExcludedFields.Contains(UserData.Columns(i).ColumnName) = False) Then
                    Select Case Type.GetTypeCode(UserData.Columns(i).DataType)
                        Case TypeCode.String
                            If UserData.Columns(i).ColumnName.Contains("Path") Then
                                LL.Variables.Add(GetName("User", UserData.Columns(i).ColumnName), Photo.GetImageFile(Format.ToNormalString(UserData.Rows(0)(i)), "User" & UserData.Columns(i).ColumnName, 1000), LlFieldType.Drawing)
                            Else
                                LL.Variables.Add(GetName("User", UserData.Columns(i).ColumnName), Format.ToNormalString(UserData.Rows(0)(i)), LlFieldType.Text)
                            End If
                        Case TypeCode.Int32, TypeCode.Double, TypeCode.Decimal
                            LL.Variables.Add(GetName("User", UserData.Columns(i).ColumnName), Format.ToNumericDbl(UserData.Rows(0)(i)), LlFieldType.Numeric)
                        Case TypeCode.DateTime
                            If Format.IsNull(UserData.Rows(0)(i)) Then
                                LL.Variables.Add(GetName("User", UserData.Columns(i).ColumnName), "", LlFieldType.Date)
                            Else
                                LL.Variables.Add(GetName("User", UserData.Columns(i).ColumnName), CDate(UserData.Rows(0)(i)))
                            End If
                        Case Else
                            If UserData.Columns(i).DataType = GetType(Byte()) AndAlso Format.IsNull(UserData.Rows(0)(i)) Then
                                LL.Variables.Add(GetName("User", UserData.Columns(i).ColumnName), CStr(CByte(Nothing)), LlFieldType.Drawing)
                            Else
                                LL.Variables.Add(GetName("User", UserData.Columns(i).ColumnName), UserData.Rows(0)(i))
                            End If
                    End Select
                End If
            Next

            'QR Codes
            LL.Variables.Add(GetName("QRCodes.", "Website"), Tools.Graphic.GetQRWebsite(Format.ToNormalString(UserData.Rows(0)("URL"))))
            ' The Personal row must contain URL, Email, Phone, Mobile, FirstName, LastName,
            ' Street, City and Zip, since a DataRow indexer throws on an unknown column name.
            LL.Variables.Add(GetName("QRCodes.", "Email"), Tools.Graphic.GetQREmail(Format.ToNormalString(UserData.Rows(0)("Email"))))
            LL.Variables.Add(GetName("QRCodes.", "Phone"), Tools.Graphic.GetQRPhone(Format.ToNormalString(UserData.Rows(0)("Phone"))))
            LL.Variables.Add(GetName("QRCodes.", "Mobile"), Tools.Graphic.GetQRPhone(Format.ToNormalString(UserData.Rows(0)("Mobile"))))
            Dim contactname As String = Buddy.BuddyToString(Format.ToNormalString(UserData.Rows(0)("FirstName")), Format.ToNormalString(UserData.Rows(0)("LastName")))
            ' Joined as Street, City, Zip; for example "Main St 1, Springfield, 12345", or ", , "
            ' when all three are empty.
            Dim contactAddress As String = Format.ToNormalString(UserData.Rows(0)("Street")) & ", " & Format.ToNormalString(UserData.Rows(0)("City")) & ", " & Format.ToNormalString(UserData.Rows(0)("Zip"))
            LL.Variables.Add(GetName("QRCodes.", "Contact"), Tools.Graphic.GetQRContact(contactname, contactAddress, Format.ToNormalString(UserData.Rows(0)("Phone")), Format.ToNormalString(UserData.Rows(0)("Email"))))

            ' Counting happens here only in Detailed mode, because List mode counts in
            ' LL_DefineFields. This way each mode advances once per record.
            If e.IsDesignMode = False AndAlso m_ReportType = eReportType.Detailed Then
                PrintCounter += 1
                If PrintTable.Rows.Count > 0 Then
                    ' With 4 rows, the third call gives CInt(3 / 4 * 100) = 75 and the fourth
                    ' gives 100 and sets IsLastRecord.
                    e.ProgressPercent = CInt(PrintCounter / PrintTable.Rows.Count * 100)
                End If
                If PrintCounter >= PrintTable.Rows.Count Then e.IsLastRecord = True
            End If

        End Sub

        ''' <summary>
        ''' Used only for List reports; each call registers the current brevet row as table fields.
        ''' </summary>
        Private Sub LL_DefineFields(ByVal sender As Object, ByVal e As DefineElementsEventArgs) Handles LL.DefineFields
            If m_ReportType = eReportType.List Then
                Dim i As Integer
                For i = 0 To PrintTable.Columns.Count - 1

                    If (ExcludedFields.Contains(GetName(i)) = False) Then

                        If GetName(i).Contains("Path") Then
                            LL.Fields.Add(GetName(Prefix, i), Photo.GetImageFile(Format.ToNormalString(GetValue(i)), "Brevet" & GetName(i) & GetValue("ID")), LlFieldType.Drawing)
                        Else
                            Select Case GetColumnTypeCode(i)
                                Case TypeCode.String
                                    LL.Fields.Add(GetName(Prefix, i), Format.ToNormalString(GetValue(i)), LlFieldType.Text)
                                Case TypeCode.Int32, TypeCode.Double, TypeCode.Decimal
                                    LL.Fields.Add(GetName(Prefix, i), Format.ToNumericDbl(GetValue(i)), LlFieldType.Numeric)
                                Case TypeCode.DateTime
                                    If Format.IsNull(GetValue(i)) Then
                                        LL.Fields.Add(GetName(Prefix, i), "", LlFieldType.Date)
                                    Else
                                        LL.Fields.Add(GetName(Prefix, i), CDate(GetValue(i)))
                                    End If

                                Case Else
                                    If GetColumnType(i) = GetType(Byte()) AndAlso Format.IsNull(GetValue(i)) Then
                                        LL.Fields.Add(GetName(Prefix, i), CStr(CByte(Nothing)), LlFieldType.Drawing)
                                    Else
                                        LL.Fields.Add(GetName(Prefix, i), GetValue(i))
                                    End If
                            End Select

                        End If
                    End If
                Next

                ' Design mode leaves the counter untouched, so designing a report never consumes
                ' records.
                If e.IsDesignMode = False Then
                    PrintCounter += 1
                    If PrintTable.Rows.Count > 0 Then
                        e.ProgressPercent = CInt(PrintCounter / PrintTable.Rows.Count * 100)
                    End If
                    If PrintCounter >= PrintTable.Rows.Count Then e.IsLastRecord = True
                End If
            End If

        End Sub


    End Class
End Namespace
