' Exports one or more DataTables to an Excel workbook by driving a hidden Excel instance over COM,
' with one worksheet per table. Export starts Excel on the calling thread and hands the work to
' the BackgroundWorker. DoWork fills the cells one by one, converts unit columns and comment text,
' saves in the chosen format and quits Excel. ProgressChanged and RunWorkerCompleted turn the
' worker's results into the ExportProgress, ExportComplete and ExportError events. The ExcelApp
' field is shared by Export and DoWork, so each Export call must create it again before the worker
' uses it.
Imports System.ComponentModel
Imports Microsoft.Win32

Namespace Alrevo.Export

    Public Class Excel
        Inherits ExportBase

        ''' <summary>
        ''' Filter entries appear in the same order as the eFileFormat members: the first is .xls
        ''' and the second is .xlsx.
        ''' </summary>
        Public Const SaveFileFilter As String = "Excel 97-2003 (*.xls)|*.xls|Excel 2007 (*.xlsx)|*.xlsx"

        ''' <summary>
        ''' New sets XLS_97_2003 as the default; DoWork maps XLSX_OOXML to xlOpenXMLWorkbook and any
        ''' other value to xlWorkbookNormal.
        ''' </summary>
        Public Enum eFileFormat
            XLS_97_2003
            XLSX_OOXML
        End Enum

        ''' <summary>
        ''' Progress is the percentage of rows written in the current table, so it starts again near
        ''' zero on each new sheet.
        ''' </summary>
        Public Event ExportProgress(ByVal Progress As Integer, ByVal Message As String)
        Public Event ExportComplete()
        Public Event ExportError(ByVal Message As String)

        ''' <summary>
        ''' ProgressChanged and RunWorkerCompleted are raised on the synchronization context that
        ''' was current when RunWorkerAsync was called, not on the DoWork thread.
        ''' </summary>
        Private WithEvents BWorker As New System.ComponentModel.BackgroundWorker()
        ''' <summary>
        ''' CreateExcelObject sets this in Export; DoWork uses it, releases it and sets it back to
        ''' Nothing.
        ''' </summary>
        Private ExcelApp As Microsoft.Office.Interop.Excel.Application

        Private m_FileFormat As eFileFormat
        Private m_ColumnHeaders As Boolean
        Private m_AutosizeColumns As Boolean
        Private m_LineFeedComments As Boolean
        ''' <summary>
        ''' When True, a unit column is converted only if the matching Common unit flag is also set;
        ''' when False, stored values are exported as they are.
        ''' </summary>
        Private m_ConvertUnits As Boolean


        ' Properties 
        <Browsable(False)>
        Public Property FileFormat() As eFileFormat
            Get
                Return m_FileFormat
            End Get
            Set(ByVal value As eFileFormat)
                m_FileFormat = value
            End Set
        End Property

        Public Property ColumnHeaders() As Boolean
            Get
                Return m_ColumnHeaders
            End Get
            Set(ByVal value As Boolean)
                m_ColumnHeaders = value
            End Set
        End Property

        Public Property AutosizeColumns() As Boolean
            Get
                Return m_AutosizeColumns
            End Get
            Set(ByVal value As Boolean)
                m_AutosizeColumns = value
            End Set
        End Property

        Public Property LineFeedComments() As Boolean
            Get
                Return m_LineFeedComments
            End Get
            Set(ByVal value As Boolean)
                m_LineFeedComments = value
            End Set
        End Property

        Public Property ConvertUnits() As Boolean
            Get
                Return m_ConvertUnits
            End Get
            Set(ByVal value As Boolean)
                m_ConvertUnits = value
            End Set
        End Property


        ' Constuctor
        Public Sub New()
            MyBase.New()
            ' This is the default column list for this exporter; DoWork itself writes every column
            ' of each table, whatever this string holds.
            m_SelectedColumns = "Number,Divedate,Divetime,Depth,Country,City,Place"
            m_FileFormat = eFileFormat.XLS_97_2003
            m_ColumnHeaders = True
            m_AutosizeColumns = True
            m_LineFeedComments = False
            m_ConvertUnits = True
        End Sub

        Public Overrides Sub Export()

            ' Any failure while starting Excel goes out through ExportError: a missing file, a COM
            ' error or a message that mentions ActiveX all map to the same localized text, and any
            ' other error passes on its own message.
            Try
                CreateExcelObject()

                With BWorker
                    .WorkerReportsProgress = True
                    ' RunWorkerAsync throws InvalidOperationException if it is called while a run
                    ' is still in progress, so a busy worker starts nothing new.
                    If BWorker.IsBusy = False Then
                        BWorker.RunWorkerAsync()
                    End If
                End With

            Catch ex As System.IO.FileNotFoundException
                RaiseEvent ExportError(Common.lngDLL.LoadText(16843))
            Catch ex As System.Runtime.InteropServices.COMException
                RaiseEvent ExportError(Common.lngDLL.LoadText(16843))
            Catch ex As Exception
                If ex.Message.Contains("ActiveX") Then
                    RaiseEvent ExportError(Common.lngDLL.LoadText(16843))
                Else
                    RaiseEvent ExportError(ex.Message)
                End If
            End Try

        End Sub

        ''' <summary>
        ''' CreateObject starts Excel late-bound by ProgID. Keeping it hidden with ScreenUpdating
        ''' off stops the many single-cell writes in DoWork from redrawing the screen.
        ''' </summary>
        Private Sub CreateExcelObject()
            ExcelApp = CType(CreateObject("Excel.Application"), Microsoft.Office.Interop.Excel.Application)
            ExcelApp.Visible = False
            ExcelApp.ScreenUpdating = False
        End Sub

        ''' <summary>
        ''' Runs on a thread-pool thread, so an ExportError raised here reaches handlers on that
        ''' thread. An empty ExportFile quits Excel and leaves before any workbook is created.
        ''' </summary>
        Private Sub BWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork

            If m_ExportFile = "" Then
                ExcelApp.Application.Quit()
                If System.Runtime.InteropServices.Marshal.IsComObject(ExcelApp) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ExcelApp)
                ExcelApp = Nothing
                Exit Sub
            End If
            ' DeleteFile removes an existing target only when DeleteExportFile is set, and its
            ' Boolean result is not checked here.
            DeleteFile()

            Dim i As Integer
            Dim j As Integer
            Dim Length As Integer
            Dim pos As Integer

            Dim iRow As DataRow
            Dim ws As Microsoft.Office.Interop.Excel.Worksheet
            Dim wb As Microsoft.Office.Interop.Excel.Workbook
            Dim FieldValue As Object

            Dim Enum_eFileFormat As Microsoft.Office.Interop.Excel.XlFileFormat
            Dim TemplateBook As Microsoft.Office.Interop.Excel.XlWBATemplate


            Select Case m_FileFormat
                Case eFileFormat.XLSX_OOXML
                    Enum_eFileFormat = Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook
                Case Else
                    Enum_eFileFormat = Microsoft.Office.Interop.Excel.XlFileFormat.xlWorkbookNormal
            End Select

            ' The xlWBATWorksheet template makes a workbook with exactly one sheet, and the first
            ' table fills that sheet before any other sheet is added.
            TemplateBook = Microsoft.Office.Interop.Excel.XlWBATemplate.xlWBATWorksheet
            wb = ExcelApp.Workbooks.Add(TemplateBook)

            ' SheetsCnt counts the tables written so far. A sheet is appended after the last one
            ' only when every existing sheet is used: table 1 fills the single starting sheet,
            ' then with SheetsCnt=1 and Count=1, table 2 adds sheet 2.
            Dim SheetsCnt As Integer = 0
            Try
                For Each DT As DataTable In m_DiveTables

                    ' Select() with no filter returns current rows only and leaves out Deleted
                    ' rows, which matches the rows the loop below writes; this count is the
                    ' denominator for progress.
                    Length = DT.Select().Length
                    i = 0

                    If SheetsCnt >= wb.Sheets.Count Then
                        wb.Sheets.Add(, wb.Sheets(wb.Sheets.Count))
                    End If

                    ' The target is always the last sheet, which is either the one just added or,
                    ' for the first table, the only one.
                    ws = CType(wb.Sheets(wb.Sheets.Count), Microsoft.Office.Interop.Excel.Worksheet)

                    ' A table with an empty name keeps the default sheet name Excel gives it.
                    If DT.TableName <> "" Then
                        ws.Name = DT.TableName
                    End If

                    ' Header names go in row 1. Data starts at row 2 either way, so row 1 stays
                    ' empty when headers are off.
                    If m_ColumnHeaders Then
                        For pos = 0 To DT.Columns.Count - 1
                            ws.Cells(1, pos + 1).value = DT.Columns(pos).ColumnName
                        Next
                    End If

                    For j = 0 To DT.Rows.Count - 1
                        iRow = DT.Rows(j)
                        ' Deleted rows are skipped and do not advance i, so the written rows stay
                        ' contiguous.
                        If iRow.RowState <> DataRowState.Deleted Then

                            For pos = 0 To DT.Columns.Count - 1
                                FieldValue = iRow(pos)

                                ' The column name chooses the treatment. Columns not listed, and
                                ' unit columns whose flags are off, are written unchanged.
                                Select Case DT.Columns(pos).ColumnName
                                    Case "Depth", "DepthAvg"
                                        If Common.UnitFeet Then
                                            If m_ConvertUnits Then FieldValue = Calculations.Units.ToFeet(Converter.Format.ToNumericSng(FieldValue))
                                        End If
                                    Case "Tanksize"
                                        If Common.UnitCuft Then
                                            ' Tank size conversion also needs the working pressure
                                            ' from this row's PresW column, which is read straight
                                            ' from iRow and so is still in stored units.
                                            If m_ConvertUnits Then FieldValue = Calculations.Units.ToCuFt(Converter.Format.ToNumericSng(FieldValue), Converter.Format.ToNumericSng(iRow("PresW")))
                                        End If
                                    Case "PresS", "PresE", "PresW"
                                        If Common.UnitPsi Then
                                            If m_ConvertUnits Then FieldValue = Calculations.Units.ToPSI(Converter.Format.ToNumericSng(FieldValue))
                                        End If
                                    Case "Weight"
                                        If Common.UnitLbs Then
                                            If m_ConvertUnits Then FieldValue = Calculations.Units.ToLbs(Converter.Format.ToNumericSng(FieldValue))
                                        End If
                                    Case "Airtemp", "Watertemp"
                                        If Common.UnitFahrenh Then
                                            If m_ConvertUnits Then FieldValue = Calculations.Units.ToFahrenheit(Converter.Format.ToNumericSng(FieldValue))
                                        End If
                                    Case "Comments"
                                        ' RTF comments are reduced to plain text. Unless
                                        ' LineFeedComments is set, each LF becomes a space so the
                                        ' comment stays on one line in its cell.
                                        FieldValue = Converter.RTF.ToText(Converter.Format.ToNormalString(FieldValue))
                                        If Not m_LineFeedComments Then
                                            FieldValue = FieldValue.ToString.Replace(vbLf, " ")
                                        End If
                                    Case "UUID"
                                        FieldValue = Converter.Format.ToNormalString(iRow(pos))
                                End Select

                                ' Excel cells are 1-based: row i+2 puts the first written row
                                ' under the header row, and column pos+1 puts DataTable column 0
                                ' in column A.
                                ws.Cells(i + 2, pos + 1).Value = FieldValue
                            Next
                            i += 1
                            ' i / Length is floating-point division and CInt rounds half to even,
                            ' so 3 of 8 rows gives 37.5, which becomes 38.
                            BWorker.ReportProgress(CInt(i / Length * 100), Common.lngDLL.LoadText(12036) & " " & DT.TableName & " " & i.ToString & "/" & Length.ToString)
                        End If

                    Next

                    SheetsCnt += 1

                    If m_AutosizeColumns Then
                        ' Only columns A to AZ are fitted, which is the first 52; any later
                        ' columns keep the default width.
                        ws.Columns("A:AZ").AutoFit
                    End If

                Next
            Catch ex As Exception
                ' A write that throws, such as a table name that Excel refuses as a sheet name,
                ' closes the workbook unsaved and quits Excel before the error goes on to
                ' RunWorkerCompleted.
                CType(ExcelApp.ActiveWorkbook, Microsoft.Office.Interop.Excel._Workbook).Close(False)
                ExcelApp.Application.Quit()
                If System.Runtime.InteropServices.Marshal.IsComObject(ExcelApp) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ExcelApp)
                ExcelApp = Nothing
                Throw
            End Try

            Try
                ' If the save fails, the workbook closes unsaved and ExportError is raised from
                ' this worker thread, but DoWork still returns normally, so RunWorkerCompleted
                ' then raises ExportComplete as well.
                CType(ExcelApp.ActiveWorkbook, Microsoft.Office.Interop.Excel._Workbook).SaveAs(m_ExportFile, Enum_eFileFormat)
                CType(ExcelApp.ActiveWorkbook, Microsoft.Office.Interop.Excel._Workbook).Close()
            Catch ex As Exception
                CType(ExcelApp.ActiveWorkbook, Microsoft.Office.Interop.Excel._Workbook).Close(False)
                RaiseEvent ExportError("Could not save the file:" & vbNewLine & vbNewLine & m_ExportFile)
            End Try

            ' Closing any workbook still open comes before Quit.
            ExcelApp.Workbooks.Close()
            ExcelApp.Application.Quit()

            ' Quitting first and then releasing the Application reference lets the Excel process
            ' end. A stand-in that is no COM object has no reference to release.
            If System.Runtime.InteropServices.Marshal.IsComObject(ExcelApp) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ExcelApp)

            ' Clearing wb and ws along with ExcelApp leaves this method holding no managed
            ' references to the COM objects.
            wb = Nothing

            ws = Nothing

            ExcelApp = Nothing

        End Sub

        Private Sub BWorker_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
            ' Values above 100 are dropped. UserState carries the status text built in DoWork.
            If e.ProgressPercentage <= 100 Then
                RaiseEvent ExportProgress(e.ProgressPercentage, e.UserState.ToString)
            End If

        End Sub

        ''' <summary>
        ''' Fires after every run: one where DoWork threw reports its error instead of completing.
        ''' </summary>
        Private Sub BWorker_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
            If e.Error IsNot Nothing Then
                RaiseEvent ExportError(e.Error.Message)
                Return
            End If
            RaiseEvent ExportComplete()
            ' OpenFile runs only after ExportComplete and opens the file only when
            ' OpenFileAfterExport is set and the file exists.
            OpenFile()
        End Sub

        ''' <summary>
        ''' Member order matters, because OfficeAppInstalled passes nComponent + 1 to Choose:
        ''' MSAccess (0) selects the first ProgID.
        ''' </summary>
        Public Enum MSOfficeComponent
            MSAccess
            MSExcel
            MSOutlook
            MSPowerPoint
            MSWord
        End Enum

        Public Enum MSOfficeVersion
            Office95 = 7
            Office97 = 8
            Office2000 = 9
            OfficeXP = 10
            Office2003 = 11
            Office2007 = 12
            Office14 = 14
        End Enum

        ''' <summary>
        ''' This checks whether the ProgID key exists under HKEY_CLASSES_ROOT and returns a Boolean
        ''' typed as Object. For example, MSExcel (1) gives Choose(2, ...), which is
        ''' "Excel.Application".
        ''' </summary>
        Public Function OfficeAppInstalled(ByVal nComponent As MSOfficeComponent) As Object
            Dim sComponent As String = CStr(Choose(nComponent + 1, "Access.Application", "Excel.Application", "Outlook.Application", "PowerPoint.Application", "Word.Application"))
            Dim oReg As RegistryKey = Registry.ClassesRoot
            Return oReg.OpenSubKey(sComponent) IsNot Nothing
        End Function

        ''' <summary>
        ''' For example, Office2007 = 12 builds SOFTWARE\Microsoft\Office\12.0\Common\InstallRoot
        ''' under HKEY_LOCAL_MACHINE. The Path value is read first with OfficeBin as the fallback,
        ''' and a missing key or two empty values return "".
        ''' </summary>
        Public Function OfficeInstallPath(ByVal nVersion As MSOfficeVersion) As String
            Dim sRegVersion As String = "SOFTWARE\Microsoft\Office\" & CStr(CInt(nVersion)) & ".0\Common\InstallRoot"
            Dim sPath As String = ""
            Dim oRegSubKey As RegistryKey
            oRegSubKey = Registry.LocalMachine.OpenSubKey(sRegVersion)
            If oRegSubKey IsNot Nothing Then
                sPath = CStr(oRegSubKey.GetValue("Path", ""))
                If sPath.Length = 0 Then sPath = CStr(oRegSubKey.GetValue("OfficeBin", ""))
            End If
            Return sPath
        End Function


    End Class

End Namespace
