Imports System.Threading
Imports Alrevo.Export

''' <summary>
''' Each file-writing export writes a small logbook table the way the export window hands it on,
''' and the test reads back what the file holds.
''' </summary>
<Collection("Common")>
Public Class ExportTests
    Implements IDisposable

    ''' <summary>
    ''' Holds every path that TempFile hands out, so Dispose can delete them. xUnit builds a new
    ''' instance for each test and disposes it afterwards, so each test's files go away even when an
    ''' assertion fails first.
    ''' </summary>
    Private ReadOnly Written As New List(Of String)

    Public Sub Dispose() Implements IDisposable.Dispose
        ' File.Delete raises no error for a path that was never written, so a path whose export
        ' failed or never ran is harmless here.
        Written.ForEach(AddressOf IO.File.Delete)
    End Sub

    ''' <summary>
    ''' Builds a one-row table shaped like the one the export window passes on. Numeric columns are
    ''' Double, text columns are String, and two Date columns and a Boolean follow, which fixes the
    ''' order of the values in Rows.Add below.
    ''' </summary>
    Private Shared Function Logbook() As DataTable
        Dim Table As New DataTable("Logbook")
        For Each Column In {"ID", "Number", "Divetime", "Depth", "Watertemp", "Airtemp", "Tanksize", "PresS", "PresE", "PresW", "ProfileInt", "Water", "PlaceID", "Rating", "DepthAvg"}
            Table.Columns.Add(Column, GetType(Double))
        Next
        For Each Column In {"Place", "City", "Country", "Comments", "Profile", "Profile2", "Altitude"}
            Table.Columns.Add(Column, GetType(String))
        Next
        Table.Columns.Add("Divedate", GetType(Date))
        Table.Columns.Add("Entrytime", GetType(Date))
        Table.Columns.Add("DblTank", GetType(Boolean))
        ' The values follow the column order: 15 numbers, 7 strings, then Divedate, Entrytime and
        ' DblTank. Entrytime carries only a time of day on the date 1899-12-30, and Divedate
        ' carries the day. The DAN test expects them joined as 20210605101500, and 10:15 plus the
        ' 40-minute Divetime as 105500. The UDCF test expects three samples from the 36-character
        ' Profile.
        Table.Rows.Add(1, 7, 40, 18.5, 22, 25, 12, 200, 60, 200, 20, 1, 0, 4, 9.5, "Reef", "Hurghada", "Egypt", "Nice dive", "000000000000001850000000000000000000", "", "",
                       New Date(2021, 6, 5), New Date(1899, 12, 30, 10, 15, 0), False)
        Return Table
    End Function

    Private Function TempFile(Extension As String) As String
        ' The name is a fresh GUID plus the extension in the temp folder. Only the name is made
        ' here, not the file. It is recorded before it is returned, so Written.Last is the path
        ' just added.
        Written.Add(IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString & Extension))
        Return Written.Last
    End Function

    ''' <summary>Runs Export and waits for the exporter's completion, raised on its worker.</summary>
    Private Shared Sub RunExport(Exporter As ExportBase, Done As ManualResetEventSlim)
        ' DiveTable must be set before Export, because Export reads it.
        Exporter.DiveTable = Logbook()
        ' Export returns before the work is done, and completion is raised later on the exporter's
        ' worker.
        Exporter.Export()
        ' Waits at most 20 seconds, so a completion that never comes fails with this message
        ' instead of hanging the run. ManualResetEventSlim stays set, so a completion raised
        ' before Wait starts still counts. The caller's handlers must therefore be attached before
        ' this call.
        Assert.True(Done.Wait(20000), "export did not complete")
    End Sub

    <Fact>
    Public Sub CsvWritesHeaderAndRow()
        Dim Exp As New Export.CSV With {.ExportFile = TempFile(".csv")}
        Dim Done As New ManualResetEventSlim
        AddHandler Exp.ExportComplete, Sub() Done.Set()
        RunExport(Exp, Done)
        Dim Lines = IO.File.ReadAllLines(Exp.ExportFile)
        ' A header line plus the single row gives 2 lines.
        Assert.Equal(2, Lines.Length)
        Assert.Contains("Place", Lines(0))
        Assert.Contains("Reef", Lines(1))
        ' Turning ",5" into ".5" lets the check pass whichever decimal separator the current
        ' culture writes for 18.5.
        Assert.Contains("18.5", Lines(1).Replace(",5", ".5"))
    End Sub

    <Fact>
    Public Sub ExcelWritesTheTableThroughCreateObject()
        Dim Exp As New Export.Excel With {.ExportFile = TempFile(".xls")}
        Dim Done As New ManualResetEventSlim
        Dim ErrorText As String = Nothing
        AddHandler Exp.ExportComplete, Sub() Done.Set()
        AddHandler Exp.ExportError, Sub(Message) ErrorText = Message
        RunExport(Exp, Done)
        ' The ExportError handler only records the message. Completion still has to come through
        ' ExportComplete, and any error fails this test.
        Assert.Null(ErrorText)
        Using Stream = IO.File.OpenRead(Exp.ExportFile)
            ' Reads the file back with NPOI's reader for the binary .xls format. The sheet is
            ' expected to carry the table's name, Logbook.
            Dim Sheet = New NPOI.HSSF.UserModel.HSSFWorkbook(Stream).GetSheet("Logbook")
            ' Columns are located by their header text, so the checks do not depend on the order
            ' in which the exporter writes the columns.
            Dim Header = Sheet.GetRow(0).Cells.Select(Function(c) c.StringCellValue).ToList
            Assert.Equal(7.0, Sheet.GetRow(1).GetCell(Header.IndexOf("Number")).NumericCellValue)
            Assert.Equal("Reef", Sheet.GetRow(1).GetCell(Header.IndexOf("Place")).StringCellValue)
        End Using
    End Sub

    <Fact>
    Public Sub ExcelReportsAWriteThatThrows()
        ' A tank size in cubic feet is worked out from PresW, which these columns leave out.
        Dim Exp As New Export.Excel With {.ExportFile = TempFile(".xls")}
        Dim Done As New ManualResetEventSlim
        Dim ErrorText As String = Nothing
        AddHandler Exp.ExportComplete, Sub() Done.Set()
        ' This handler also sets Done, because the error is the expected end of this export and
        ' Wait must return on it.
        AddHandler Exp.ExportError, Sub(Message)
                                        ErrorText = Message
                                        Done.Set()
                                    End Sub
        ' The table is set up here instead of through RunExport, because a column has to be
        ' removed before Export runs.
        Exp.DiveTable = Logbook()
        Exp.DiveTable.Columns.Remove("PresW")
        ' UnitCuft is shared state. It is saved and then restored in Finally so that later tests
        ' see the original unit. The Common collection keeps these tests from running in parallel.
        Dim Cuft As Boolean = Common.UnitCuft
        Common.UnitCuft = True
        Try
            Exp.Export()
            Assert.True(Done.Wait(20000), "export did not complete")
        Finally
            Common.UnitCuft = Cuft
        End Try
        ' The reported message is expected to name the missing column.
        Assert.Contains("PresW", ErrorText)
    End Sub

    <Fact>
    Public Sub DanWritesHeaderProfileAndTrailerOfEachDive()
        Dim Exp As New Export.DAN With {.ExportFile = TempFile(".zxu")}
        Dim Done As New ManualResetEventSlim
        AddHandler Exp.ExportComplete, Sub() Done.Set()
        RunExport(Exp, Done)
        ' Records are split on CR only, and empty entries are dropped.
        Dim Lines = IO.File.ReadAllText(Exp.ExportFile).Split({vbCr}, StringSplitOptions.RemoveEmptyEntries)
        ' ID 1 and Number 7 come from the row, and the date is Divedate joined with the 10:15
        ' Entrytime.
        Assert.StartsWith("ZDH|1|7|I|Q20S|20210605101500|", Lines.Single(Function(l) l.StartsWith("ZDH")))
        ' 18.5 is the row's Depth. The end time 10:55 is 10:15 plus the 40-minute Divetime.
        Assert.StartsWith("ZDT|1|7|18.5|20210605105500|", Lines.Single(Function(l) l.StartsWith("ZDT")))
        ' Contains on the line array needs one line to equal "ZDP{" exactly.
        Assert.Contains("ZDP{", Lines)
    End Sub

    <Fact>
    Public Sub DanReportsAFileItCannotWrite()
        ' The path lies inside a GUID-named folder that does not exist, so the write fails. The
        ' path is not added to Written.
        Dim Exp As New Export.DAN With {.ExportFile = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N"), "Log.zxu")}
        Dim Done As New ManualResetEventSlim
        Dim ErrorText As String = Nothing
        AddHandler Exp.ExportComplete, Sub() Done.Set()
        AddHandler Exp.ExportError, Sub(Message)
                                        ErrorText = Message
                                        Done.Set()
                                    End Sub
        RunExport(Exp, Done)
        Assert.NotNull(ErrorText)
    End Sub

    <Fact>
    Public Sub UdcfWritesPlaceDateAndSamples()
        ' The table's Country, City and Place are expected to come out joined in that order, the
        ' reverse of the columns.
        Dim Exp As New Export.UDCF With {.ExportFile = TempFile(".udcf")}
        Dim Done As New ManualResetEventSlim
        AddHandler Exp.ExportComplete, Sub() Done.Set()
        RunExport(Exp, Done)
        Dim Doc As New Xml.XmlDocument
        Doc.Load(Exp.ExportFile)
        Dim Dive = Doc.SelectSingleNode("//DIVE")
        Assert.Equal("Egypt, Hurghada, Reef", Dive.SelectSingleNode("PLACE").InnerText)
        Assert.Equal("2021", Dive.SelectSingleNode("DATE/YEAR").InnerText)
        Assert.Equal(3, Dive.SelectNodes("SAMPLES/D").Count)
    End Sub

End Class
