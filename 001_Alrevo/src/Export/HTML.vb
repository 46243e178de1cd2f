' Writes the dive table to a standalone XHTML page on a background worker and provides shared
' helpers that turn list view contents into tab-separated text, a DataTable, a CSV file or an
' Excel file. For the page, callers set the properties and the inherited table and file fields,
' then call Export; DoWork streams the page, and the progress and completion handlers relay the
' outcome through the three public events. The list view helpers build a DataTable first and hand
' it to the CSV or Excel exporters. The Excel path shows a shared progress dialog that the Excel
' exporter's events update and finally close.
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Namespace Alrevo.Export
Public Class HTML
    Inherits ExportBase

    ''' <summary>
    ''' Raised from ProgressChanged with a percentage and a text of the form "label n/total".
    ''' </summary>
    Public Event ExportProgress(Progress As Integer, Message As String)
    Public Event ExportComplete()
    Public Event ExportError(Message As String)

    ''' <summary>
    ''' Doing the work here keeps file writing off the calling thread. Its progress and completion
    ''' handlers relay results through the events above.
    ''' </summary>
    Private WithEvents BWorker As New ComponentModel.BackgroundWorker

    Private m_Title As String
    Private m_Header As String
    Private m_Footer As String
    Private m_StyleCSS As String
    Private m_Descending As Boolean

    Public Const SaveFileFilter As String = "HTML (*.htm;*.html)|*.htm;*.html"

    Public Sub New()
        ' With a logbook user set, the title becomes a localized prefix plus that user; otherwise
        ' the program title is used. The header starts out equal to whichever title results.
        Dim strUser As String = Alrevo.Logbook.Info.LogbookUser
        If strUser <> "" Then
            m_Title = lngDLL.LoadText(2000) & strUser
        Else
            m_Title = ProgramTitle
        End If
        ' Default column list stored in the inherited field; this class does not read it when
        ' building the page.
        m_SelectedColumns = "Number,Divedate,Divetime,Depth,Country,City,Place"
        m_Header = m_Title
        ' Builds an anchor to the program's web address that opens in a new browser tab, labelled
        ' with localized text plus the program title.
        m_Footer = "<a href=" & Chr(34) & Tools.Web.GetAlreVoURL() & _
            Chr(34) & " target=" & Chr(34) & "_blank" & _
            Chr(34) & ">" & lngDLL.LoadText(16653) & ProgramTitle & "</a>"

        ' Default stylesheet path under the application documents folder; DoWork skips it quietly
        ' when the file does not exist.
        m_StyleCSS = AppDocumentsPath & "CSS\Blue.css"
        m_Descending = False
    End Sub

#Region "Properties"
    Public Property Title() As String
        Get
            Return m_Title
        End Get
        Set(Value As String)
            m_Title = Value
        End Set
    End Property

    Public Property Header() As String
        Get
            Return m_Header
        End Get
        Set(Value As String)
            m_Header = Value
        End Set
    End Property
    Public Property Footer() As String
        Get
            Return m_Footer
        End Get
        Set(Value As String)
            m_Footer = Value
        End Set
    End Property
    <ComponentModel.Description("Edit this file to change the design of the HTML page")>
    Public Property StyleCSS() As String
        Get
            Return m_StyleCSS
        End Get
        Set(Value As String)
            m_StyleCSS = Value
        End Set
    End Property

    Public Property Descending() As Boolean
        Get
            Return m_Descending
        End Get
        Set(Value As Boolean)
            m_Descending = Value
        End Set
    End Property
#End Region

#Region "Export"
    ''' <summary>
    ''' A call made while a previous export is still running is ignored rather than queued. Progress
    ''' reporting must be enabled before RunWorkerAsync, or ReportProgress in DoWork would throw.
    ''' </summary>
    Public Overrides Sub Export()
        BWorker.WorkerReportsProgress = True
        If Not BWorker.IsBusy Then
            BWorker.RunWorkerAsync()
        End If
    End Sub

    Private Sub BWorker_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
        Dim sb As New StringBuilder
        Dim Str As IO.StreamWriter    'writing
        Dim CounterProgress As Integer
        Dim V As String
        Dim rwData As DataRow
        Dim CL As String
        Dim Alternate As Boolean = False

        ' Opening with False truncates any existing file. Any exception thrown after this reaches
        ' RunWorkerCompleted as e.Error once Finally has closed the stream.
        Str = New IO.StreamWriter(m_ExportFile, False, System.Text.Encoding.UTF8)
        Try
        CounterProgress = 0

        '-----Kopfdaten-----
        Str.WriteLine("<!DOCTYPE html PUBLIC " & Chr(34) & "-//W3C//DTD XHTML 1.0 Transitional//EN" & _
                Chr(34) & " " & Chr(34) & "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd" & _
                Chr(34) & ">")
        Str.WriteLine("<html xmlns=" & Chr(34) & "http://www.w3.org/1999/xhtml" & Chr(34) & ">")
        Str.WriteLine("<head>")
        ' Title and header are written as given, so they can carry markup of their own.
        Str.WriteLine(String.Format("<title>{0}</title>", m_Title))
        Str.WriteLine(String.Format("<meta http-equiv={0}Content-Type{0} content={0}text/html; charset=utf-8{0} />", Chr(34)))
        If System.IO.File.Exists(m_StyleCSS) Then
            ' The file's text is inserted into head unchanged, so it must already hold whatever
            ' markup the page needs around the CSS.
            Str.WriteLine(System.IO.File.ReadAllText(m_StyleCSS))
        End If

        Str.WriteLine("</head>")

        Str.WriteLine("<body class=" & Chr(34) & "Body" & Chr(34) & ">")
        Str.WriteLine(String.Format("<p id={0}heading{0}>{1}</p>", Chr(34), m_Header))

        Str.WriteLine("<table id=" & Chr(34) & "dives" & Chr(34) & ">")

        '---Erste Zeile mit den Feldnamen---
        Str.WriteLine(vbTab & "<tr>")
        ' Starts at index 1, so column 0 is left out of the header. The cell loop below starts at
        ' the same index, which keeps headers and cells aligned.
        For Col As Integer = 1 To m_DiveTable.Columns.Count - 1
            Str.WriteLine(vbTab & vbTab & String.Format("<th>{0}</th>", m_DiveTable.Columns(Col).ColumnName))
        Next
        Str.WriteLine(vbTab & "</tr>")
        '---Jetzt nur noch die Werte---
        For Each rwData In m_DiveTable.Rows
            ' Deleted rows produce no output and do not advance the progress counter.
            If rwData.RowState <> DataRowState.Deleted Then 'Dive is not deleted
                ' Rows alternate starting with a plain row: rows 1, 3, 5 get a plain tr and rows
                ' 2, 4, 6 get class "alt" for the stylesheet to colour.
                If Alternate Then
                    Str.WriteLine(vbTab & String.Format("<tr class={0}alt{0}>", Chr(34)))  'Alternate Rowcolor
                    Alternate = False
                Else
                    Str.WriteLine(vbTab & "<tr>")
                    Alternate = True
                End If
                For Col As Integer = 1 To m_DiveTable.Columns.Count - 1
                    ' Null cells become a non-breaking space so the table cell still renders with
                    ' height.
                    If Converter.Format.IsNull(rwData(Col)) = True Then
                        V = "&nbsp;"
                    Else
                        V = rwData(Col).ToString
                        'Wieder mit UnitConversion
                        Select Case m_DiveTable.Columns(Col).ColumnName
                            Case "Depth", "DepthAvg"
                                If UnitFeet Then
                                    V = Calculations.Units.ToFeet(V)
                                End If
                            Case "Tanksize"
                                If UnitCuft Then
                                    ' The cubic feet value depends on the same row's PresW value,
                                    ' so a table that has Tanksize must also have a PresW column.
                                    V = Calculations.Units.ToCuFt(V, Converter.Format.ToNumericSng(rwData("PresW")))
                                End If
                            Case "PresS", "PresE", "PresW"
                                If UnitPsi Then
                                    V = Calculations.Units.ToPSI(V)
                                End If
                            Case "Weight"
                                If UnitLbs Then
                                    V = Calculations.Units.ToLbs(V)
                                End If
                            Case "Airtemp", "Watertemp"
                                If UnitFahrenh Then
                                    V = Calculations.Units.ToFahrenheit(V)
                                End If
                            Case "Comments"
                                ' Comments are stored as RTF, so they are reduced to plain text
                                ' before HTML conversion.
                                V = Converter.RTF.ToText(V)
                                V = Converter.HTML.TextToHTML2(V)
                            Case "Divedate"
                                V = Converter.Format.ToDateString(V)
                            Case "Entrytime"
                                V = Converter.Format.ToTimeString(V)
                            Case Else
                                V = Converter.HTML.TextToHTML2(V)
                        End Select
                    End If
                    Str.WriteLine(vbTab & vbTab & String.Format("<td>{0}</td>", V))
                Next
                Str.WriteLine(vbTab & "</tr>")

                CounterProgress += 1
                ' The total counts every row in the table, deleted ones included. For that reason
                ' the shown numerator can stop short of the total.
                CL = lngDLL.LoadText(12036) + " " + CounterProgress.ToString + "/" + m_DiveTable.Rows.Count.ToString()
                ' Example: 3 rows done of 8 gives 3/8*100 = 37.5, and CInt rounds half to even, so
                ' 38 is reported.
                BWorker.ReportProgress(CInt(CounterProgress / m_DiveTable.Rows.Count * 100), CL)
            End If
        Next

        '-----Fussdaten-----
        Str.WriteLine("</table>")

        Str.WriteLine(String.Format("<p id={0}footer{0}>{1}</p>", Chr(34), m_Footer))
        Str.WriteLine("</body>")
        Str.WriteLine("</html>")

        Finally
            Str.Close()
        End Try
    End Sub

    Private Sub BWorker_ProgressChanged(sender As Object, e As ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
        ' Only percentages up to 100 are forwarded. UserState holds the text built in DoWork, so
        ' it is never Nothing here.
        If e.ProgressPercentage <= 100 Then
            RaiseEvent ExportProgress(e.ProgressPercentage, e.UserState.ToString())
        End If
    End Sub

    ''' <summary>
    ''' This runs after DoWork has ended and opens the exported file unless the export failed.
    ''' </summary>
    Private Sub BWorker_RunWorkerCompleted(sender As Object, e As ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        ' An exception from DoWork arrives here as e.Error; in that case only ExportError is
        ' raised and the file is not opened.
        If e.Error IsNot Nothing Then
            RaiseEvent ExportError(e.Error.Message)
            Return
        End If
        RaiseEvent ExportComplete()
        Me.OpenFile()
    End Sub
#End Region
End Class

''' <summary>
''' Shared helpers that export either a ListView's GridView or a list of string arrays with a column
''' collection. Both inputs go through the same steps: text, DataTable, then CSV or Excel.
''' </summary>
Public Class ListViewData
    Public Delegate Sub DelgExportComplete()
    ''' <summary>
    ''' One dialog reference is shared by all Excel exports. Starting another export replaces it,
    ''' and ExportComplete closes whichever dialog is current and clears it.
    ''' </summary>
    Private Shared frmProgress As frmTaskDialog
    Public Shared Sub ToClipboard(ByVal ListViewControl As ListView)
        Clipboard.SetText(ToString(ListViewControl))
    End Sub
    Public Shared Sub ToTextFile(ByVal ListViewControl As ListView, ByVal Filename As String)
        System.IO.File.WriteAllText(Filename, ToString(ListViewControl))
    End Sub
    Public Shared Sub ToCSVFile(ByVal ListViewControl As ListView, ByVal Filename As String)
        Dim dt As DataTable = ToDataTable(ListViewControl)
        Dim ExportCSV As New Export.CSV
        ExportCSV.DiveTable = dt
        ExportCSV.ExportFile = Filename
        ' Semicolon separator is fixed for both CSV overloads.
        ExportCSV.Seperator = Export.CSV.eSeperator.Semicolon
        ExportCSV.Export()
    End Sub
    Public Shared Sub ToExcelFile(ByVal ListViewControl As ListView, ByVal Filename As String)
        Dim dt As DataTable = ToDataTable(ListViewControl)
        frmProgress = New frmTaskDialog
        frmProgress.Title = "Excel"
        frmProgress.lblHeader.Text = lngDLL.LoadText(16800)
        frmProgress.lblMessage.Text = ""
        frmProgress.txtInput.Visibility = Windows.Visibility.Collapsed
        frmProgress.ProgressBar1.Visibility = Windows.Visibility.Visible
        frmProgress.btnOK.Visibility = Windows.Visibility.Collapsed
        frmProgress.btnCancel.Content = lngDLL.LoadText(16839)
        ' The dialog is shown modeless and owned by the main window, so the UI stays responsive
        ' while the Excel exporter reports progress through the handlers below.
        frmProgress.Owner = MainForm
        frmProgress.Show()

        Dim Exp2XL As New Export.Excel
        AddHandler Exp2XL.ExportProgress, AddressOf ExportProgress
        AddHandler Exp2XL.ExportError, AddressOf ExportError
        AddHandler Exp2XL.ExportComplete, AddressOf ExportComplete
        Exp2XL.DiveTables.Clear()
        Exp2XL.DiveTables.Add(dt)
        ' The lower-cased extension picks the format: "Dives.XLSX" gives OOXML, and ".xls", any
        ' other extension or none gives the 97-2003 format.
        If Filename.ToLower.EndsWith(".xlsx") Then
            Exp2XL.FileFormat = Export.Excel.eFileFormat.XLSX_OOXML
        Else
            Exp2XL.FileFormat = Export.Excel.eFileFormat.XLS_97_2003
        End If
        Exp2XL.ExportFile = Filename
        Exp2XL.Export()
    End Sub

    Public Shared Sub ToClipboard(ByVal ListViewItems As List(Of String()), ByVal Columns As GridViewColumnCollection)
        Clipboard.SetText(ToString(ListViewItems, Columns))
    End Sub
    Public Shared Sub ToTextFile(ByVal ListViewItems As List(Of String()), ByVal Columns As GridViewColumnCollection, ByVal Filename As String)
        System.IO.File.WriteAllText(Filename, ToString(ListViewItems, Columns))
    End Sub
    Public Shared Sub ToCSVFile(ByVal ListViewItems As List(Of String()), ByVal Columns As GridViewColumnCollection, ByVal Filename As String)
        Dim dt As DataTable = ToDataTable(ListViewItems, Columns)
        Dim ExportCSV As New Export.CSV
        ExportCSV.DiveTable = dt
        ExportCSV.ExportFile = Filename
        ExportCSV.Seperator = Export.CSV.eSeperator.Semicolon
        ExportCSV.Export()
    End Sub
    ''' <summary>
    ''' Same as the ListView overload except that ConvertUnits is switched off, leaving the string
    ''' values unconverted.
    ''' </summary>
    Public Shared Sub ToExcelFile(ByVal ListViewItems As List(Of String()), ByVal Columns As GridViewColumnCollection, ByVal Filename As String)
        Dim dt As DataTable = ToDataTable(ListViewItems, Columns)
        frmProgress = New frmTaskDialog
        frmProgress.Title = "Excel"
        frmProgress.lblHeader.Text = lngDLL.LoadText(16800)
        frmProgress.lblMessage.Text = ""
        frmProgress.txtInput.Visibility = Windows.Visibility.Collapsed
        frmProgress.ProgressBar1.Visibility = Windows.Visibility.Visible
        frmProgress.btnOK.Visibility = Windows.Visibility.Collapsed
        frmProgress.btnCancel.Content = lngDLL.LoadText(16839)
        frmProgress.Owner = MainForm
        frmProgress.Show()

        Dim Exp2XL As New Export.Excel
        AddHandler Exp2XL.ExportProgress, AddressOf ExportProgress
        AddHandler Exp2XL.ExportError, AddressOf ExportError
        AddHandler Exp2XL.ExportComplete, AddressOf ExportComplete
        Exp2XL.DiveTables.Clear()
        Exp2XL.DiveTables.Add(dt)
        If Filename.ToLower.EndsWith(".xlsx") Then
            Exp2XL.FileFormat = Export.Excel.eFileFormat.XLSX_OOXML
        Else
            Exp2XL.FileFormat = Export.Excel.eFileFormat.XLS_97_2003
        End If
        Exp2XL.ExportFile = Filename
        Exp2XL.ConvertUnits = False
        Exp2XL.Export()
    End Sub

    ''' <summary>
    ''' Mirrors the percentage on both the dialog and the taskbar; it relies on frmProgress having
    ''' been created by ToExcelFile.
    ''' </summary>
    Private Shared Sub ExportProgress(Progress As Integer, Message As String)
        frmProgress.ProgressBar1.Value = Progress
        frmProgress.lblMessage.Text = Message
        Tools.SystemTools.TaskbarSetProgress(Progress)
    End Sub
    Private Shared Sub ExportError(Message As String)
        ' Closes the dialog through the dispatcher when not on its thread, otherwise directly. The
        ' error box is shown only after that, with the same caption as the dialog header.
        If Not Dispatcher.CurrentDispatcher.CheckAccess Then
            Dim de As New DelgExportComplete(AddressOf ExportComplete)
            Dispatcher.CurrentDispatcher.Invoke(de)
        Else
            ExportComplete()
        End If
        MessageBox.Show(Message, lngDLL.LoadText(16800), MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub
    ''' <summary>
    ''' Closing, clearing the shared reference and hiding the taskbar progress make up the teardown
    ''' step for both the success and the error path.
    ''' </summary>
    Private Shared Sub ExportComplete()
        frmProgress.Close()
        frmProgress = Nothing
        Tools.SystemTools.TaskbarHideProgress()
    End Sub

    Public Shared Function ToString(ByVal ListViewControl As ListView) As String
        ' Gets the GridView from the ListView.
        Dim viewGrid As GridView = ListViewControl.View

        Dim gridViewString As New System.Text.StringBuilder

        Dim gridViewColumn As GridViewColumn
        For Each gridViewColumn In viewGrid.Columns
            ' Each header is followed by a tab, and the trailing tab is cut after the loop.
            ' Example: headers A, B and one row x, y give "A" tab "B" CRLF "x" tab "y", with the
            ' final CRLF also removed.
            gridViewString.Append(gridViewColumn.Header).Append(vbTab)
        Next

        gridViewString.Remove(gridViewString.Length - vbTab.Length, vbTab.Length)
        gridViewString.Append(vbNewLine)

        Dim item As Controls.CheckedListViewItem
        ' Each item is treated as a CheckedListViewItem, and its SubItems are written in order as
        ' tab-separated cells.
        For Each item In ListViewControl.Items
            Dim subItem As String
            For Each subItem In item.SubItems
                gridViewString.Append(subItem).Append(vbTab)
            Next
            gridViewString.Remove(gridViewString.Length - vbTab.Length, vbTab.Length)
            gridViewString.Append(vbNewLine)
        Next
        gridViewString.Remove(gridViewString.Length - vbNewLine.Length, vbNewLine.Length)
        Return gridViewString.ToString()
    End Function
    Public Shared Function ToString(ByVal ListViewItems As List(Of String()), ByVal Columns As GridViewColumnCollection) As String
        ' A Nothing list yields an empty string. A Nothing column collection only drops the header
        ' line, leaving the rows.
        If ListViewItems Is Nothing Then
            Return ""
        End If

        Dim gridViewString As New System.Text.StringBuilder

        If Not Columns Is Nothing Then
            Dim gridViewColumn As GridViewColumn
            For Each gridViewColumn In Columns
                gridViewString.Append(gridViewColumn.Header).Append(vbTab)
            Next
            gridViewString.Remove(gridViewString.Length - vbTab.Length, vbTab.Length)
            gridViewString.Append(vbNewLine)
        End If

        For Each item In ListViewItems
            Dim subItem As String
            For Each subItem In item
                gridViewString.Append(subItem).Append(vbTab)
            Next
            gridViewString.Remove(gridViewString.Length - vbTab.Length, vbTab.Length)
            gridViewString.Append(vbNewLine)
        Next
        gridViewString.Remove(gridViewString.Length - vbNewLine.Length, vbNewLine.Length)
        Return gridViewString.ToString()
    End Function

    ''' <summary>
    ''' Column names come from the GridView headers. Sub-items are copied by position, so each item
    ''' needs no more sub-items than there are columns.
    ''' </summary>
    Public Shared Function ToDataTable(ByVal ListViewControl As ListView) As DataTable
        Dim viewGrid As GridView = ListViewControl.View
        Dim dt As New DataTable("Export")
        Dim tmpData As DataRow
        Dim Col As Integer
        ' DataTable columns are added untyped, so every cell is stored as the text of the list
        ' view entry.
        For Each gridViewColumn In viewGrid.Columns
            dt.Columns.Add(gridViewColumn.Header)
        Next
        For Each item As Controls.CheckedListViewItem In ListViewControl.Items
            tmpData = dt.NewRow
            For Col = 0 To item.SubItems.Count - 1
                tmpData(Col) = item.SubItems(Col)
            Next
            dt.Rows.Add(tmpData)
        Next
        Return dt
    End Function
    Public Shared Function ToDataTable(ByVal ListViewItems As List(Of String()), ByVal Columns As GridViewColumnCollection) As DataTable
        ' A Nothing list returns an empty, unnamed table rather than one called "Export".
        If ListViewItems Is Nothing Then
            Return New DataTable
        End If
        Dim dt As New DataTable("Export")
        If Not Columns Is Nothing Then
            For Each gridViewColumn In Columns
                dt.Columns.Add(gridViewColumn.Header)
            Next
        End If
        Dim tmpData As DataRow
        Dim Col As Integer
        For Each item As String() In ListViewItems
            tmpData = dt.NewRow
            ' Values are placed by array index, so each array must fit within the columns created
            ' from the headers.
            For Col = 0 To item.Length - 1
                tmpData(Col) = item(Col)
            Next
            dt.Rows.Add(tmpData)
        Next
        Return dt
    End Function

End Class
End Namespace
