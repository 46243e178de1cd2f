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

        Private CurrentExport As IExport
        Private PDFExport As Printing.ListLabelLogbook
        Private FileFilter As String

        Private Sub frmExport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            Title &= " " & ExportType.ToString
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
                    ' PDF comes from the logbook report of the print engine, exported without printing.
                    PDFExport = New Printing.ListLabelLogbook With {.ExportOnly = True, .Owner = Me}
                    FileFilter = Printing.ListLabelExportPDF.SaveFileFilter
                    grdOptions.SelectedObject = PDFExport.ExportPDF
                    Return
            End Select
            grdOptions.SelectedObject = CurrentExport
        End Sub

        Private Sub btnBrowse_Click(sender As Object, e As RoutedEventArgs) Handles btnBrowse.Click
            Dim FileDialog As New Microsoft.Win32.SaveFileDialog With {.Filter = FileFilter, .FileName = txtExportFile.Text}
            If FileDialog.ShowDialog(Me) = True Then txtExportFile.Text = FileDialog.FileName
        End Sub

        Private Sub btnExport_Click(sender As Object, e As RoutedEventArgs) Handles btnExport.Click
            If txtExportFile.Text = "" Then
                btnBrowse_Click(Nothing, Nothing)
                If txtExportFile.Text = "" Then Return
            End If
            btnExport.IsEnabled = False
            prgExport.Value = 0
            If PDFExport IsNot Nothing Then
                PDFExport.ExportPDF.ExportPath = IO.Path.GetDirectoryName(txtExportFile.Text)
                PDFExport.ExportPDF.ExportFile = IO.Path.GetFileName(txtExportFile.Text)
                PDFExport.Export()
                ExportComplete()
                Return
            End If
            ' The whole logbook in the order of the dive numbers; the table exports (CSV, HTML, Excel)
            ' take only the columns their SelectedColumns option names. Google Earth exports the dive
            ' sites, which the Place table holds, as the details editor hands them to it.
            Dim Columns As String = "*"
            If CType(CurrentExport, ExportBase).SelectedColumns <> "" Then Columns = String.Join(", ", CurrentExport.GetSelectedColums)
            If ExportType = eExportType.GoogleEarth Then
                Common.LogDB.LoadData("SELECT * FROM Place ORDER BY Place", "Place")
            Else
                Common.LogDB.LoadData("SELECT " & Columns & " FROM Logbook ORDER BY Number", "Logbook")
            End If
            CurrentExport.ExportFile = txtExportFile.Text
            CurrentExport.DiveTable = Common.LogDB.DBTable
            CurrentExport.Export()
        End Sub

        Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
            Close()
        End Sub

        Private Sub ExportProgress(ByVal Progress As Integer, ByVal Message As String)
            prgExport.Value = Progress
            lblProgress.Text = Message
        End Sub

        Private Sub ExportComplete()
            prgExport.Value = 100
            btnExport.IsEnabled = True
        End Sub

        Private Sub ExportError(ByVal Message As String)
            ' Some exporters report errors from their worker thread.
            Dispatcher.Invoke(Sub()
                                  MessageBox.Show(Me, Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                                  btnExport.IsEnabled = True
                              End Sub)
        End Sub
    End Class
End Namespace
