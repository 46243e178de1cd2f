' Stand-in for Microsoft Excel's automation library (the members the Excel export calls). The
' Application class carries Excel's ProgId, so CreateObject("Excel.Application") makes it; the cells
' are kept in memory and SaveAs writes the workbook with NPOI, as .xls or .xlsx.
Imports System.Runtime.InteropServices
Imports NPOI.SS.UserModel

Public Enum XlFileFormat
    xlWorkbookNormal = -4143
    xlOpenXMLWorkbook = 51
End Enum

Public Enum XlWBATemplate
    xlWBATWorksheet = -4167
End Enum

<ProgId("Excel.Application")>
Public Class Application
    Public Property Visible As Boolean
    Public Property ScreenUpdating As Boolean = True
    Public ReadOnly Property Workbooks As New Workbooks(Me)
    Public Property ActiveWorkbook As Workbook

    Public ReadOnly Property Application As Application
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Does nothing, unlike Excel, where Quit ends the Excel process.
    ''' </summary>
    Public Sub Quit()
    End Sub
End Class

Public Class Workbooks
    Private ReadOnly m_App As Application

    Friend Sub New(ByVal App As Application)
        m_App = App
    End Sub

    Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook
        m_App.ActiveWorkbook = New Workbook
        Return m_App.ActiveWorkbook
    End Function

    Public Sub Close()
    End Sub
End Class

Public Class _Workbook
    Public ReadOnly Property Sheets As New Sheets

    ''' <summary>Writes every sheet to Filename: the Excel 97-2003 format, or OOXML for xlOpenXMLWorkbook.</summary>
    Public Sub SaveAs(ByVal Filename As Object, Optional ByVal FileFormat As Object = Nothing)
        Dim Book As IWorkbook
        If CInt(FileFormat) = XlFileFormat.xlOpenXMLWorkbook Then Book = New NPOI.XSSF.UserModel.XSSFWorkbook Else Book = New NPOI.HSSF.UserModel.HSSFWorkbook
        For Each Sheet As Worksheet In Sheets.Items
            Dim Target As ISheet = Book.CreateSheet(Sheet.Name)
            For Each Cell In Sheet.Cells.Values
                Dim TargetRow As IRow = If(Target.GetRow(Cell.Key.Item1 - 1), Target.CreateRow(Cell.Key.Item1 - 1))
                Dim TargetCell As ICell = TargetRow.CreateCell(Cell.Key.Item2 - 1)
                Dim Value As Object = Cell.Value
                If TypeOf Value Is Boolean Then
                    TargetCell.SetCellValue(CBool(Value))
                ElseIf Value IsNot Nothing AndAlso Not IsDBNull(Value) AndAlso (TypeOf Value Is IConvertible) AndAlso Not (TypeOf Value Is String OrElse TypeOf Value Is Date) AndAlso IsNumeric(Value) Then
                    TargetCell.SetCellValue(CDbl(Value))
                ElseIf Value IsNot Nothing AndAlso Not IsDBNull(Value) Then
                    TargetCell.SetCellValue(Value.ToString)
                End If
                If Sheet.AutoFitColumns Then
                    Dim Width As Integer = Math.Min(255, TargetCell.ToString.Length + 2) * 256
                    If Width > Target.GetColumnWidth(TargetCell.ColumnIndex) Then Target.SetColumnWidth(TargetCell.ColumnIndex, Width)
                End If
            Next
        Next
        Using Stream As New System.IO.FileStream(CStr(Filename), System.IO.FileMode.Create)
            Book.Write(Stream)
        End Using
    End Sub

    ''' <summary>
    ''' Ignores SaveChanges and saves nothing, while Excel's Close saves the workbook when
    ''' SaveChanges is True.
    ''' </summary>
    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
    End Sub
End Class

Public Class Workbook
    Inherits _Workbook
End Class

Public Class Sheets
    Friend ReadOnly Items As New List(Of Worksheet) From {New Worksheet("Sheet1")}

    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    ''' <summary>A sheet, 1-based.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Object
        Get
            Return Items(CInt(Index) - 1)
        End Get
    End Property

    ''' <summary>
    ''' Before is ignored: with no After the new sheet always goes first, where Excel inserts it
    ''' ahead of the Before sheet.
    ''' </summary>
    Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing) As Object
        Dim Sheet As New Worksheet("Sheet" & (Items.Count + 1))
        If After IsNot Nothing Then Items.Insert(Items.IndexOf(CType(After, Worksheet)) + 1, Sheet) Else Items.Insert(0, Sheet)
        Return Sheet
    End Function
End Class

Public Class Worksheet
    Public Property Name As String
    Public ReadOnly Property Cells As New Range(Me, 0, 0)
    Friend AutoFitColumns As Boolean

    Friend Sub New(ByVal pName As String)
        Name = pName
    End Sub

    Public ReadOnly Property Columns As Range
        Get
            Return Cells
        End Get
    End Property
End Class

''' <summary>The cells of a sheet (Row 0), or one cell of it.</summary>
Public Class Range
    Private ReadOnly m_Sheet As Worksheet
    Private ReadOnly m_Row, m_Column As Integer
    Friend ReadOnly Values As New SortedDictionary(Of Tuple(Of Integer, Integer), Object)

    Friend Sub New(ByVal Sheet As Worksheet, ByVal Row As Integer, ByVal Column As Integer)
        m_Sheet = Sheet
        m_Row = Row
        m_Column = Column
    End Sub

    ''' <summary>The cell at RowIndex, ColumnIndex (1-based), or the columns named like "A:AZ".</summary>
    Default Public ReadOnly Property Item(ByVal RowIndex As Object, Optional ByVal ColumnIndex As Object = Nothing) As Object
        Get
            ' Without a column index the whole sheet comes back whatever the address, unlike
            ' Excel, which gives only the named columns.
            If ColumnIndex Is Nothing Then Return Me
            Return New Range(m_Sheet, CInt(RowIndex), CInt(ColumnIndex))
        End Get
    End Property

    Public Property Value As Object
        Get
            Dim Result As Object = Nothing
            m_Sheet.Cells.Values.TryGetValue(Tuple.Create(m_Row, m_Column), Result)
            Return Result
        End Get
        Set(ByVal NewValue As Object)
            m_Sheet.Cells.Values(Tuple.Create(m_Row, m_Column)) = NewValue
        End Set
    End Property

    ''' <summary>
    ''' Marks the whole sheet for widening at SaveAs, unlike Excel, which fits only this range's
    ''' columns at once.
    ''' </summary>
    Public Sub AutoFit()
        m_Sheet.AutoFitColumns = True
    End Sub
End Class
