Imports Alrevo.Export

Namespace Alrevo
    ''' <summary>
    ''' Exports the open logbook to the format of ExportType: the file, the exporter's options in a
    ''' property grid, then the export with its progress.
    ''' </summary>
    Partial Public Class frmExport
        Inherits Window

        Public Enum eExportType
            CSV
            DAN
            Excel
            GoogleEarth
            HTML
            MySQL
            PDF
            SQLite
            UDCF
            UDDF
            XML
        End Enum

        Public Property ExportType As eExportType

        ''' <summary>
        ''' Only non-PDF exports set CurrentExport. PDF exports set PDFExport instead.
        ''' btnExport_Click tells the two apart by testing PDFExport.
        ''' </summary>
        Private CurrentExport As IExport
        Private PDFExport As Printing.ListLabelLogbook
        Private FileFilter As String

        Private Sub frmExport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            ' The enum member's name is appended to the window title as it stands, so the Excel
            ' type adds "Excel" and the XML type adds "XML".
            Title &= " " & ExportType.ToString
            ' Each exporter case creates its exporter, takes that type's save filter and wires the
            ' three result events to this form. SQLite reports progress through ExportProgress2
            ' and gets no ExportError handler. PDF takes the print-engine path and returns early,
            ' so it never reaches the column list.
            Select Case ExportType
                Case eExportType.CSV
                    Dim Exp As New Export.CSV : FileFilter = Export.CSV.SaveFileFilter : CurrentExport = Exp
                    AddHandler Exp.ExportProgress, AddressOf ExportProgress : AddHandler Exp.ExportComplete, AddressOf ExportComplete : AddHandler Exp.ExportError, AddressOf ExportError
                Case eExportType.DAN
                    Dim Exp As New Export.DAN : FileFilter = Export.DAN.SaveFileFilter : CurrentExport = Exp
                    AddHandler Exp.ExportProgress, AddressOf ExportProgress : AddHandler Exp.ExportComplete, AddressOf ExportComplete : AddHandler Exp.ExportError, AddressOf ExportError
                Case eExportType.Excel
                    Dim Exp As New Export.Excel : FileFilter = Export.Excel.SaveFileFilter : CurrentExport = Exp
                    AddHandler Exp.ExportProgress, AddressOf ExportProgress : AddHandler Exp.ExportComplete, AddressOf ExportComplete : AddHandler Exp.ExportError, AddressOf ExportError
                Case eExportType.GoogleEarth
                    Dim Exp As New Export.GoogleEarth : FileFilter = Export.GoogleEarth.SaveFileFilter : CurrentExport = Exp
                    AddHandler Exp.ExportProgress, AddressOf ExportProgress : AddHandler Exp.ExportComplete, AddressOf ExportComplete : AddHandler Exp.ExportError, AddressOf ExportError
                Case eExportType.HTML
                    Dim Exp As New Export.HTML : FileFilter = Export.HTML.SaveFileFilter : CurrentExport = Exp
                    AddHandler Exp.ExportProgress, AddressOf ExportProgress : AddHandler Exp.ExportComplete, AddressOf ExportComplete : AddHandler Exp.ExportError, AddressOf ExportError
                Case eExportType.MySQL
                    Dim Exp As New Export.MySQL : FileFilter = Export.MySQL.SaveFileFilter : CurrentExport = Exp
                    AddHandler Exp.ExportProgress, AddressOf ExportProgress : AddHandler Exp.ExportComplete, AddressOf ExportComplete : AddHandler Exp.ExportError, AddressOf ExportError
                Case eExportType.SQLite
                    Dim Exp As New Export.SQLite : FileFilter = Export.SQLite.SaveFileFilter : CurrentExport = Exp
                    AddHandler Exp.ExportProgress2, AddressOf ExportProgress : AddHandler Exp.ExportComplete, AddressOf ExportComplete
                Case eExportType.UDCF
                    Dim Exp As New Export.UDCF : FileFilter = Export.UDCF.SaveFileFilter : CurrentExport = Exp
                    AddHandler Exp.ExportProgress, AddressOf ExportProgress : AddHandler Exp.ExportComplete, AddressOf ExportComplete : AddHandler Exp.ExportError, AddressOf ExportError
                Case eExportType.UDDF
                    Dim Exp As New Export.UDDF : FileFilter = Export.UDDF.SaveFileFilter : CurrentExport = Exp
                    AddHandler Exp.ExportProgress, AddressOf ExportProgress : AddHandler Exp.ExportComplete, AddressOf ExportComplete : AddHandler Exp.ExportError, AddressOf ExportError
                Case eExportType.XML
                    Dim Exp As New Export.XMLFile : FileFilter = Export.XMLFile.SaveFileFilter : CurrentExport = Exp
                    AddHandler Exp.ExportProgress, AddressOf ExportProgress : AddHandler Exp.ExportComplete, AddressOf ExportComplete : AddHandler Exp.ExportError, AddressOf ExportError
                Case eExportType.PDF
                    ' PDF comes from the logbook report of the print engine (frmPrint's), exported without printing.
                    PDFExport = New Printing.ListLabelLogbook With {.ExportOnly = True, .Owner = Me,
                        .ReportFile = Settings.GetString("Reports", "Logbook", Common.AppReportPath & "Logbook.crd")}
                    FileFilter = Printing.ListLabelExportPDF.SaveFileFilter
                    grdOptions.SelectedObject = PDFExport.ExportPDF
                    Return
            End Select
            ' The property grid edits the exporter object itself, so option changes take effect on
            ' that instance before Export is called.
            grdOptions.SelectedObject = CurrentExport
            ' The table exports offer the logbook's columns, their own choice checked.
            If ExportType = eExportType.CSV OrElse ExportType = eExportType.Excel OrElse ExportType = eExportType.HTML Then
                ' Every logbook column gets a check box. A box starts checked when the exporter's
                ' current selection already names that column.
                Dim Selected As String() = CurrentExport.GetSelectedColums
                For Each Column As String In Common.LogDB.GetColumnNamesList("Logbook")
                    lstColumns.Items.Add(New CheckBox With {.Content = Column, .IsChecked = Selected.Contains(Column)})
                Next
                lstColumns.Visibility = Visibility.Visible
            End If
        End Sub

        Private Sub btnBrowse_Click(sender As Object, e As RoutedEventArgs) Handles btnBrowse.Click
            ' The filter comes from frmExport_Loaded, so Loaded must have run first. The dialog
            ' opens on whatever path the text box already holds.
            Dim FileDialog As New Microsoft.Win32.SaveFileDialog With {.Filter = FileFilter, .FileName = txtExportFile.Text}
            If FileDialog.ShowDialog(Me) = True Then txtExportFile.Text = FileDialog.FileName
        End Sub

        Private Sub btnExport_Click(sender As Object, e As RoutedEventArgs) Handles btnExport.Click
            ' With no path, the save dialog is offered once. If it is cancelled, the method
            ' returns before the button is disabled, so nothing changes.
            If txtExportFile.Text = "" Then
                btnBrowse_Click(Nothing, Nothing)
                If txtExportFile.Text = "" Then Return
            End If
            ' The button stays disabled until ExportComplete or ExportError enables it again. This
            ' keeps a second export from starting while one runs.
            btnExport.IsEnabled = False
            prgExport.Value = 0
            If PDFExport IsNot Nothing Then
                ' The chosen path is split for the print engine. For example, C:\Logs\dives.pdf
                ' gives ExportPath C:\Logs and ExportFile dives.pdf.
                PDFExport.ExportPDF.ExportPath = IO.Path.GetDirectoryName(txtExportFile.Text)
                PDFExport.ExportPDF.ExportFile = IO.Path.GetFileName(txtExportFile.Text)
                ' A user abort is caught and ignored without a message. Known print-engine errors
                ' show localized warnings, and any other exception shows its own message.
                Try
                    PDFExport.Export()
                Catch exp As combit.ListLabel15.LL_No_Printer_Exception
                    MessageBox.Show(Common.lngDLL.LoadText(15001), Title, MessageBoxButton.OK, MessageBoxImage.Warning)
                Catch exp As combit.ListLabel15.LL_CfgNotFound_Exception
                    MessageBox.Show(Common.lngDLL.LoadText(15019), Title, MessageBoxButton.OK, MessageBoxImage.Warning)
                Catch exp As combit.ListLabel15.LL_Expression_Exception
                    MessageBox.Show(Common.lngDLL.LoadText(15020), Title, MessageBoxButton.OK, MessageBoxImage.Warning)
                Catch exp As combit.ListLabel15.LL_User_Aborted_Exception
                Catch exp As Exception
                    MessageBox.Show(exp.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
                ' This runs whatever the outcome, so after a PDF export the bar always reads 100
                ' and the button is usable again.
                ExportComplete()
                Return
            End If
            ' The whole logbook in the order of the dive numbers; the table exports (CSV, HTML, Excel)
            ' take only the columns checked in lstColumns, HTML after the row's key, which it leaves
            ' out. Google Earth exports the dive sites, which the Place table holds, as the details
            ' editor hands them to it.
            If lstColumns.Visibility = Visibility.Visible Then
                ' Cast(Of CheckBox) holds because frmExport_Loaded adds only check boxes. A box
                ' whose IsChecked is Nothing counts as unchecked.
                CurrentExport.SetSelectedColumns(lstColumns.Items.Cast(Of CheckBox).Where(Function(Box) Box.IsChecked.GetValueOrDefault).Select(Function(Box) CStr(Box.Content)).ToList)
            End If
            Dim Columns As String = "*"
            ' CurrentExport must be an ExportBase here. An empty SelectedColumns keeps "*".
            ' Otherwise the columns are comma-joined, so a selection of Number and Date gives
            ' "Number, Date".
            If CType(CurrentExport, ExportBase).SelectedColumns <> "" Then Columns = String.Join(", ", CurrentExport.GetSelectedColums)
            ' HTML puts the key in front of an explicit list. Number and Date become "ID, Number,
            ' Date". A "*" query already includes ID.
            If ExportType = eExportType.HTML AndAlso Columns <> "*" Then Columns = "ID, " & Columns
            If ExportType = eExportType.Excel Then
                ' The extension test ignores case, so Dives.XLSX gives the OOXML format. Any other
                ' ending, including a missing one, gives the 97-2003 format.
                CType(CurrentExport, Export.Excel).FileFormat = If(txtExportFile.Text.ToLower.EndsWith(".xlsx"), Export.Excel.eFileFormat.XLSX_OOXML, Export.Excel.eFileFormat.XLS_97_2003)
            End If
            If ExportType = eExportType.GoogleEarth Then
                ' LoadData fills Common.LogDB.DBTable, which the exporter receives two lines
                ' below. The query must therefore run before DiveTable is assigned.
                Common.LogDB.LoadData("SELECT * FROM Place ORDER BY Place", "Place")
            Else
                Common.LogDB.LoadData("SELECT " & Columns & " FROM Logbook ORDER BY Number", "Logbook")
            End If
            CurrentExport.ExportFile = txtExportFile.Text
            CurrentExport.DiveTable = Common.LogDB.DBTable
            ' The form learns of progress, success or failure only through the events wired in
            ' frmExport_Loaded.
            CurrentExport.Export()
        End Sub

        Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
            Close()
        End Sub

        ''' <summary>
        ''' Progress is shown as given. The bar takes Progress as its value and lblProgress shows
        ''' Message.
        ''' </summary>
        Private Sub ExportProgress(ByVal Progress As Integer, ByVal Message As String)
            prgExport.Value = Progress
            lblProgress.Text = Message
        End Sub

        ''' <summary>
        ''' These handlers and ExportProgress set controls directly, unlike ExportError, so they
        ''' depend on being raised on the UI thread.
        ''' </summary>
        Private Sub ExportComplete()
            prgExport.Value = 100
            btnExport.IsEnabled = True
        End Sub

        ''' <summary>
        ''' Dispatcher.Invoke runs the message box and the button reset on this window's thread.
        ''' That lets an exporter raise this from another thread.
        ''' </summary>
        Private Sub ExportError(ByVal Message As String)
            ' Some exporters report errors from their worker thread.
            Dispatcher.Invoke(Sub()
                                  MessageBox.Show(Me, Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                                  ' After an error the button is enabled again, but the bar keeps
                                  ' its last progress value and is not set to 100.
                                  btnExport.IsEnabled = True
                              End Sub)
        End Sub
    End Class
End Namespace
