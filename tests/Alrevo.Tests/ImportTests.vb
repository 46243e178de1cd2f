Imports Alrevo.Import
Imports Alrevo.Logbook

''' <summary>
''' Each file-parsing importer reads a small hand-made file of its format from Data/ the way the
''' import window drives it: file, preview, all dives, import into the dive list.
''' </summary>
Public Class ImportTests

    ' A preview that shows a WPF message box on a broken file cannot run here (no WPF): those
    ' importers are run with Preview False, which their Import does not need.
    Private Shared Function Run(Importer As ImportBase, File As String, Optional Preview As Boolean = True) As List(Of Dive)
        ' Relative names resolve under the Data folder beside the test binary. Path.Combine
        ' returns a rooted second argument unchanged, so the temp folders and temp files passed by
        ' some tests are used as they are.
        Importer.ImportFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", File)
        ' With AddToTable False the dives collect only in DiveList, so no DiveTable is needed.
        Importer.AddToTable = False
        If Preview Then Importer.CreatePreview()
        ' ImportAll must be set before Import so that every dive in the file is taken, not just a
        ' selection.
        Importer.ImportAll = True
        Importer.Import()
        Return Importer.DiveList
    End Function

    ''' <summary>The samples of a depth profile string.</summary>
    Friend Shared Function Points(Profile As String) As Integer
        ' Counts whole sample blocks. The length is divided by the block length that
        ' ProfileBuilder reports for 1, and integer division drops any partial block at the end.
        Return Profile.Length \ New ProfileBuilder().BlockLength(1)
    End Function

    ''' <summary>The one dive a file yields: its date, its depth and the samples of its profile.</summary>
    Friend Shared Sub AssertDive(Dives As List(Of Dive), Day As Date, Depth As Double, ProfilePoints As Integer)
        ' Assert.Single comes first, so the Dives(0) checks below never index an empty list.
        Assert.Single(Dives)
        ' Only the day is compared. The entry time lives in Entrytime.
        Assert.Equal(Day, Dives(0).Divedate.Date)
        ' The precision argument rounds both values to one decimal place before comparing.
        Assert.Equal(Depth, Dives(0).Depth, 1)
        Assert.Equal(ProfilePoints, Points(Dives(0).Profile))
    End Sub

    <Fact>
    Public Sub ParalenzReadsOneDivePerFile()
        Dim Dives = Run(New Paralenz, "Paralenz.csv")
        AssertDive(Dives, New Date(2021, 6, 5), 3.5, 5)
    End Sub

    <Fact>
    Public Sub DanReadsDl7Dive()
        Dim Dives = Run(New DAN, "DAN.zxu")
        AssertDive(Dives, New Date(2021, 6, 5), 5.0, 3)
    End Sub

    ''' <summary>Each dive of a file takes the site and memo of the ZAR block before its ZDH.</summary>
    <Fact>
    Public Sub DanGivesEachDiveTheZarBlockBeforeIt()
        Dim Dives = Run(New DAN, "DANTwoDives.zxu")
        ' Dives are expected in file order, each with the place and memo of its own ZAR block and
        ' not those of the previous one.
        Assert.Equal({"Reef", "Wreck"}, Dives.Select(Function(Dive) Dive.Place))
        Assert.Equal({"First", "Second"}, Dives.Select(Function(Dive) Dive.Comments))
    End Sub

    <Fact>
    Public Sub UddfReadsDiveInSIUnits()
        Dim Dives = Run(New UDDF, "UDDF.uddf", False)
        AssertDive(Dives, New Date(2021, 6, 5), 5.0, 3)
    End Sub

    <Fact>
    Public Sub SharkPointReadsDivesWithTheirProfileFile()
        Dim Dives = Run(New SharkPoint, "Log_Dives.csv")
        AssertDive(Dives, New Date(2021, 6, 5), 18.5, 3)
        Assert.Equal(40.0, Dives(0).Divetime, 1)
        Assert.Equal("Ann", Dives(0).Buddy)
    End Sub

    <Fact>
    Public Sub UdcfReadsDiveWithDeltaSamples()
        Dim Dives = Run(New UDCF, "UDCF.udcf")
        AssertDive(Dives, New Date(2021, 6, 5), 12.5, 4)
        Assert.Equal("Reef", Dives(0).Place)
    End Sub

    <Fact>
    Public Sub SubsurfaceReadsDiveWithItsSite()
        ' LocationToPlace sends the site text into Place, which the assertion below checks.
        Dim Dives = Run(New Subsurface With {.LocationAssignment = ImportBase.eLocationAssignment.LocationToPlace}, "Subsurface.ssrf")
        AssertDive(Dives, New Date(2021, 6, 5), 18.5, 3)
        Assert.Equal(40.0, Dives(0).Divetime, 1)
        Assert.Equal("Reef", Dives(0).Place)
    End Sub

    <Fact>
    Public Sub SubsurfaceReadsDiveWithOneSampleAtZero()
        Dim Dives = Run(New Subsurface, "SubsurfaceOneSample.ssrf")
        Assert.Single(Dives)
        ' A profile holding a single sample at depth zero still counts as one point, not as an
        ' empty profile.
        Assert.Equal(1, Points(Dives(0).Profile))
    End Sub

    <Fact>
    Public Sub VmsReadsRebreatherDive()
        Dim Dives = Run(New VMS, "VMS.xml")
        AssertDive(Dives, New Date(2021, 6, 5), 30.5, 3)
        Assert.Equal(40.0, Dives(0).Divetime, 1)
        ' O2 is nullable, so .Value fails the test if the importer left it unset.
        Assert.Equal(21.0, Dives(0).O2.Value, 1)
    End Sub

    <Fact>
    Public Sub WorkbenchReadsLogFile()
        Dim Dives = Run(New Workbench, "Workbench.log")
        AssertDive(Dives, New Date(2021, 6, 5), 21.5, 4)
        Assert.Equal(35.0, Dives(0).Divetime, 1)
        Assert.Equal("Reef", Dives(0).Place)
    End Sub

    <Fact>
    Public Sub ApecsReadsSamplesAndItsGases()
        Dim Dives = Run(New Apecs, "Apecs.csv")
        AssertDive(Dives, New Date(2021, 6, 5), 12.0, 4)
        ' The first gas is the dive's own, a second one becomes a further tank.
        Assert.Equal(21.0, Dives(0).O2.Value, 1)
        ' TankList.Single needs exactly one further tank, the second gas. The first gas stays on
        ' the dive itself.
        Assert.Equal(50.0F, Dives(0).TankList.Single.O2)
    End Sub

    ''' <summary>
    ''' A minimal logbook table for the AddDiveToTable and rescan tests. Rows added with fewer
    ''' values than columns leave UUID empty.
    ''' </summary>
    Friend Shared Function LogbookTable() As DataTable
        Dim Table As New DataTable("Logbook")
        Table.Columns.Add("ID", GetType(Integer))
        Table.Columns.Add("Number", GetType(Integer))
        Table.Columns.Add("Divedate", GetType(Date))
        Table.Columns.Add("Depth", GetType(Double))
        Table.Columns.Add("Place", GetType(String))
        Table.Columns.Add("UUID", GetType(String))
        Return Table
    End Function

    <Fact>
    Public Sub AddDiveToTableAddsNewRowsAndUpdatesOnlyEmptyFieldsWithoutOverwrite()
        Dim Table = LogbookTable()
        ' The existing row has ID 5, Number 3, no Depth and Place "Old". The updates below target
        ' it.
        Table.Rows.Add(5, 3, New Date(2020, 1, 1), DBNull.Value, "Old")
        ' NextID is shared static state. Setting it fixes the ID that the next new row receives.
        ImportBase.NextID = 10
        ' With no update ID the dive is appended. It takes ID 10, NextID moves on to 11, and the
        ' dive's own Number 4 is returned. GetLastDiveNumber then finds 4, the larger of 3 and 4.
        Dim Number = ImportBase.AddDiveToTable(New Dive With {.Number = 4, .Divedate = New Date(2021, 6, 5), .Depth = 12, .Place = "Reef"}, Table)
        Assert.Equal(4, Number)
        Assert.Equal(10, CInt(Table.Rows(1)("ID")))
        Assert.Equal(11L, ImportBase.NextID)
        Assert.Equal(4, ImportBase.GetLastDiveNumber(Table))

        ' This call updates row 5 with False as the fourth argument. The returned number is the
        ' row's 3, not the dive's 9, and no row is added. Place keeps "Old" because it was filled,
        ' while Depth was DBNull and takes 20.
        Number = ImportBase.AddDiveToTable(New Dive With {.Number = 9, .Divedate = New Date(2021, 7, 1), .Depth = 20, .Place = "New"}, Table, 5, False)
        Assert.Equal(3, Number)
        Assert.Equal(2, Table.Rows.Count)
        Assert.Equal("Old", Table.Rows(0)("Place"))
        Assert.Equal(20.0, CDbl(Table.Rows(0)("Depth")))

        ' With the fourth argument left out, the filled Place is replaced by "New".
        ImportBase.AddDiveToTable(New Dive With {.Divedate = New Date(2021, 7, 1), .Place = "New"}, Table, 5)
        Assert.Equal("New", Table.Rows(0)("Place"))
    End Sub

    <Fact>
    Public Sub AssignLocationSplitsOrAssignsTheWholeText()
        Dim Importer As New Paralenz With {.SplitLocation = True, .SplitSeperator = ","}
        Dim Dive As New Dive
        Importer.AssignLocation(Dive, "Reef, Hurghada, Egypt")
        ' The split pieces are expected trimmed and in Place, City, Country order.
        Assert.Equal({"Reef", "Hurghada", "Egypt"}, {Dive.Place, Dive.City, Dive.Country})

        Importer.SplitLocation = False
        Importer.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry
        Dive = New Dive
        Importer.AssignLocation(Dive, "Reef, Hurghada")
        ' Without splitting, the whole text, comma included, goes to the field chosen by
        ' LocationAssignment, and Place stays Nothing.
        Assert.Equal("Reef, Hurghada", Dive.Country)
        Assert.Null(Dive.Place)
    End Sub

    <Fact>
    Public Sub ZObtaVanReadsCommaSeparatedLogWithDepthList()
        Dim Dives = Run(New ZObtaVan, "ZObtaVan.txt")
        AssertDive(Dives, New Date(2021, 6, 5), 12.5, 4)
        Assert.Equal("Reef", Dives(0).Place)
        Assert.Equal("Ann", Dives(0).Buddy)
    End Sub

    <Fact>
    Public Sub SeabearReadsHeaderAndSemicolonSamples()
        Dim Dives = Run(New Seabear, "Seabear_5.csv")
        AssertDive(Dives, New Date(2021, 6, 5), 12.0, 4)
        Assert.Equal(10, Dives(0).ProfileInt)
    End Sub

    <Fact>
    Public Sub CressiLeonardoReadsTabSeparatedLog()
        Dim Dives = Run(New CressiLeonardo, "CressiLeonardo.txt")
        AssertDive(Dives, New Date(2021, 6, 5), 16.5, 4)
        Assert.Equal(35.0, Dives(0).Divetime, 1)
        Assert.Equal("Reef", Dives(0).Place)
    End Sub

    <Fact>
    Public Sub BftReadsLineOrientedLog()
        Dim Dives = Run(New BFT, "dive12.txt")
        AssertDive(Dives, New Date(2021, 6, 5), 18.2, 5)
        Assert.Equal(35.0, Dives(0).Divetime, 1)
        Assert.Equal(10, Dives(0).ProfileInt)
    End Sub

    <Fact>
    Public Sub DivePalReadsXmlLogWithTankAndPoints()
        Dim Dives = Run(New DivePal, "DivePal.xml")
        AssertDive(Dives, New Date(2021, 6, 5), 17.5, 3)
        Assert.Equal(40.0, Dives(0).Divetime, 1)
        Assert.Equal(32.0, Dives(0).O2.Value, 1)
        Assert.Equal(30, Dives(0).ProfileInt)
    End Sub

    <Fact>
    Public Sub SeikoPCLogBookReadsVersion1Rows()
        ' The file version is set explicitly instead of being left to the importer.
        Dim Dives = Run(New SeikoPCLogBook With {.FileVersion = SeikoPCLogBook.eFileVersion.Version1}, "PCLogBook1.csv")
        Assert.Single(Dives)
        Assert.Equal(New Date(2021, 6, 5), Dives(0).Divedate.Date)
        Assert.Equal(14.5, Dives(0).Depth, 1)
        Assert.Equal(38.0, Dives(0).Divetime, 1)
        Assert.Equal("Reef", Dives(0).Place)
    End Sub

    <Fact>
    Public Sub LiquivisionReadsCsvExportWithItsSampleInterval()
        Dim Dives = Run(New Liquivision, "Liquivision.csv")
        AssertDive(Dives, New Date(2021, 6, 5), 20.5, 4)
        Assert.Equal("Reef", Dives(0).Place)
        Assert.Equal(10, Dives(0).ProfileInt)
    End Sub

    ''' <summary>
    ''' The third record of the file reads only with the byte scan, so the first pass fails after the
    ''' first two dives: the rescan writes each dive once, the first again into the row to update.
    ''' </summary>
    <Fact>
    Public Sub LiquivisionRescanWritesEachDiveOnceWithItsUpdateID()
        Using Logbook As New TestLogbook
            Dim Table = LogbookTable()
            ' The row with ID 5 is the one the first dive updates through UpdateIDs.
            Table.Rows.Add(5, 1, New Date(2020, 1, 1), DBNull.Value, "Old")
            ImportBase.NextID = 10
            Dim Importer As New Liquivision With {.DiveTable = Table, .UpdateDives = True, .ImportFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "LiquivisionRescan.lvd")}
            Importer.UpdateIDs.Add(5)
            Importer.CreatePreview()
            Importer.ImportAll = True
            Importer.Import()
            ' Three rows are the updated row 5 plus the second and third dives, each appended
            ' once. A second copy of any dive would raise the count.
            Assert.Equal(3, Table.Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' A 3.0 record with pressure notes of two transmitters gets one more tank, not two; the next
    ''' record, without a gas switch, keeps the start gas and not the switch of the one before.
    ''' </summary>
    <Fact>
    Public Sub LiquivisionGivesEachRecordItsOwnGasAndTanks()
        Dim Dives = Run(New Liquivision, "LiquivisionV3.lvd")
        ' The record's two transmitters' pressure notes must produce one further tank, not two.
        Assert.Single(Dives(0).TankList)
        Assert.Equal(32.0, Dives(0).O2.Value)
        ' The second record's O2 is expected as 0, not the 32 switched to in the record before it.
        Assert.Equal(0.0, Dives(1).O2.Value)
    End Sub

    <Fact>
    Public Sub SensusManagerReadsTheDatFilesOfAFolder()
        ' The importer gets a folder, not a file. Its .dat files are read from it.
        Dim Dives = Run(New SensusManager With {.AdjustDepth = False}, "Sensus")
        Assert.Single(Dives)
        ' The full start time is Divedate's day plus Entrytime's time of day.
        Assert.Equal(New Date(2021, 6, 5, 10, 15, 0), Dives(0).Divedate.Date.Add(Dives(0).Entrytime.Value.TimeOfDay))
        Assert.Equal(20.0, Dives(0).Depth, 1)
        Assert.Equal("Sensus Ultra", Dives(0).Computer)
        Assert.Equal(3, Points(Dives(0).Profile))
    End Sub

    <Fact>
    Public Sub AndroidAddsNewDivesToTheTableAndSkipsOnesNotNewer()
        Dim Table = LogbookTable()
        For Each Column In {"Entrytime", "Updated"}
            Table.Columns.Add(Column, GetType(Date))
        Next
        For Each Column In {"City", "Country", "Comments", "Buddy", "Surfint"}
            Table.Columns.Add(Column, GetType(String))
        Next
        For Each Column In {"PresS", "PresE", "Airtemp", "Watertemp", "Divetime", "Weight", "PlaceID"}
            Table.Columns.Add(Column, GetType(Double))
        Next
        ' Each pass uses a new importer on the same table. Rows reach Table here without
        ' AddToTable being set, and the second pass adds nothing because its dive is not newer
        ' than the stored one, which leaves 1 row.
        For Pass = 1 To 2
            Dim Importer As New Android With {.DiveTable = Table, .ImportFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "dives.txt")}
            Importer.CreatePreview()
            Importer.ImportAll = True
            Importer.Import()
        Next
        Assert.Equal(1, Table.Rows.Count)
        Dim Row = Table.Rows(0)
        Assert.Equal(New Date(2021, 6, 5), CDate(Row("Divedate")).Date)
        Assert.Equal(18.5, CDbl(Row("Depth")))
        Assert.Equal(40.0, CDbl(Row("Divetime")))
        Assert.Equal("Hurghada", Row("City"))
        Assert.Equal("Egypt", Row("Country"))
    End Sub

    <Fact>
    Public Sub VPlannerReadsX1CsvWithDateFromTheFileName()
        ' The dive's date comes from the file name "05-Jun-2021", and X1 with Metric sets how the
        ' rows are read.
        Dim Dives = Run(New VPlanner With {.FileFormat = VPlanner.eFileFormat.X1, .FileUnit = VPlanner.eFileUnit.Metric}, "5_05-Jun-2021.csv")
        AssertDive(Dives, New Date(2021, 6, 5), 12.5, 4)
        Assert.Equal(10, Dives(0).ProfileInt)
    End Sub

    <Fact>
    Public Sub VPlannerTakesTheWholeMinuteBetweenRowsAsInterval()
        Dim Dives = Run(New VPlanner With {.FileFormat = VPlanner.eFileFormat.X1, .FileUnit = VPlanner.eFileUnit.Metric}, "6_06-Jun-2021.csv")
        ' Rows a whole minute apart give a 60-second interval, and the dive lasts 4 minutes.
        Assert.Equal(60, Dives(0).ProfileInt)
        Assert.Equal(4.0, Dives(0).Divetime, 1)
    End Sub

    <Fact>
    Public Sub PoseidonReadsTheSampleFilesOfAFolder()
        Dim Dives = Run(New Poseidon, "Poseidon")
        AssertDive(Dives, New Date(2021, 6, 5), 10.0, 4)
        Assert.Equal(1, Dives(0).ProfileInt)
    End Sub

    ''' <summary>
    ''' A file named without its date is dated today, and a second with no depth after a logged
    ''' surface stays at the surface.
    ''' </summary>
    <Fact>
    Public Sub PoseidonReadsAFileNamedWithoutItsDateAndKeepsTheSurface()
        Dim Folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(Folder)
        Try
            ' "MkVI.csv" carries no date, so the dive is dated Date.Today. Its four sample rows
            ' give the four points expected below.
            IO.File.WriteAllText(IO.Path.Combine(Folder, "MkVI.csv"), "0,8,0" & vbLf & "1,8,20" & vbLf & "2,8,0" & vbLf & "3,39,120" & vbLf)
            AssertDive(Run(New Poseidon, Folder), Date.Today, 10.0, 4)
        Finally
            ' The folder and its file are removed even when an assertion fails.
            IO.Directory.Delete(Folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub SeikoDCReadsTheLogFilesItsListNames()
        ' A folder is passed. Only the log files its list names are read.
        Dim Dives = Run(New SeikoObtaVanBook, "SeikoDC")
        AssertDive(Dives, New Date(2021, 6, 5), 14.5, 5)
        Assert.Equal(35.0, Dives(0).Divetime, 1)
        Assert.Equal("Reef", Dives(0).Place)
        Assert.Equal(32.0, Dives(0).O2.Value, 1)
        Assert.Equal(20, Dives(0).ProfileInt)
    End Sub

    <Fact>
    Public Sub HSExplorerReadsTextLogWithGasAndSamples()
        Dim Dives = Run(New HSExplorer, "HSExplorer.txt")
        AssertDive(Dives, New Date(2021, 6, 5), 18.5, 5)
        Assert.Equal(40.0, Dives(0).Divetime, 1)
        Assert.Equal(21.0, Dives(0).O2.Value, 1)
    End Sub

    <Fact>
    Public Sub AVManagerReadsBinaryHeaderAndProfileBytes()
        Dim Dives = Run(New AVManager, "AVManager.bin")
        Assert.Single(Dives)
        Assert.Equal(New Date(2021, 6, 5, 10, 15, 0), Dives(0).Divedate.Date.Add(Dives(0).Entrytime.Value.TimeOfDay))
        Assert.Equal(12.0, Dives(0).Depth, 1)
        Assert.Equal(35.0, Dives(0).Divetime, 1)
        Assert.Equal(5, Points(Dives(0).Profile))
    End Sub

    <Fact>
    Public Sub DivesoftReadsHeaderAndSecondSamples()
        Dim Dives = Run(New Divesoft, "Divesoft.dlf")
        AssertDive(Dives, New Date(2021, 6, 5), 5.0, 4)
        Assert.Equal(4.0, Dives(0).Divetime, 1)
        Assert.Equal(23.5, Dives(0).Watertemp.Value, 1)
    End Sub

    <Fact>
    Public Sub CitizenReadsFixedWidthTableAndItsLogFile()
        Dim Dives = Run(New Citizen, "Citizen.csv")
        AssertDive(Dives, New Date(2021, 6, 5), 18.5, 4)
        Assert.Equal(40.0, Dives(0).Divetime, 1)
        Assert.Equal("Reef", Dives(0).Place)
        Assert.Equal(32.0, Dives(0).O2.Value, 1)
    End Sub

    <Fact>
    Public Sub ApdReadsTheBinaryFileWithThePastedProfile()
        ' This importer is driven directly, because the profile has to be set on the preview entry
        ' between CreatePreview and Import.
        Dim Importer As New APD With {.ImportFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "APD_210605_1015.apd"), .AddToTable = False}
        Importer.CreatePreview()
        ' The profile text that the preview entry would take from the clipboard is read from a
        ' file instead.
        CType(Importer.PreviewList(0), APD.APDDive).ClipboardProfile = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "APD_profile.txt"))
        Importer.ImportAll = True
        Importer.Import()
        Dim Dive = Importer.DiveList.Single
        Assert.Equal(New Date(2021, 6, 5, 10, 15, 0), Dive.Divedate.Date.Add(Dive.Entrytime.Value.TimeOfDay))
        Assert.Equal(5.0, Dive.Depth, 1)
        Assert.Equal("Reef", Dive.Place)
        Assert.Equal("Ann", Dive.Buddy)
        Assert.Equal(4, Points(Dive.Profile))
    End Sub

    ''' <summary>
    ''' A Cochran logbook: an index of dive offsets, the format byte, a header whose byte &amp;H133
    ''' names the model, then each dive's log entry at 18708 and its samples. The key (its length
    ''' less one at &amp;H101) is two zero bytes, which leave the data as written.
    ''' </summary>
    <Fact>
    Public Sub CochranReadsCommanderLogEntryAndDepthChanges()
        ' The header starts at 262144, the dive 512 bytes later at 262656, and its log entry 18708
        ' bytes further on at 281364.
        Const Header As Integer = 262144, DiveStart As Integer = Header + 512, Entry As Integer = DiveStart + 18708
        Dim Samples As Byte() = {&H40, 0, &H28, 0, &H68, 0, &H5C, 0}
        ' The array holds the entry's 256 bytes plus the eight sample bytes, 281628 bytes in all,
        ' so it ends exactly where the samples end.
        Dim Data(Entry + 256 + Samples.Length - 1) As Byte
        ' Index slot 0 holds the dive's start offset as four bytes in BitConverter's byte order,
        ' and the next slot holds the end of the data.
        BitConverter.GetBytes(DiveStart).CopyTo(Data, 0)
        BitConverter.GetBytes(Data.Length).CopyTo(Data, 4)
        Data(Header) = &H46
        Data(Header + &H101) = 1
        ' This model byte leads to the expected computer name "Cochran Commander".
        Data(Header + &H133) = AscW("2"c)
        ' Date, time, bottom time, maximum and start depth (quarter feet), O2 and sample interval.
        Dim Fields(,) As Integer = {{4, 21}, {5, 6}, {2, 5}, {3, 10}, {0, 15}, {166, 40}, {168, 243}, {56, 28}, {211, 21}, {237, 10}}
        For i = 0 To Fields.GetUpperBound(0)
            Data(Entry + Fields(i, 0)) = CByte(Fields(i, 1))
        Next
        ' The samples follow the 256-byte log entry. These eight bytes are expected to give four
        ' profile points.
        Samples.CopyTo(Data, Entry + 256)
        Dim File = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".can")
        IO.File.WriteAllBytes(File, Data)
        Try
            Dim Dives = Run(New Cochran, File)
            Assert.Single(Dives)
            Assert.Equal(New Date(2021, 6, 5, 10, 15, 0), Dives(0).Divedate.Date.Add(Dives(0).Entrytime.Value.TimeOfDay))
            Assert.Equal(18.5, Dives(0).Depth, 1)
            Assert.Equal(40.0, Dives(0).Divetime, 1)
            Assert.Equal("Cochran Commander", Dives(0).Computer)
            Assert.Equal(4, Points(Dives(0).Profile))
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub DiveSystemReadsTheSampleFilesOfItsArchive()
        Try
            ' The archive is passed as the import file, and its sample files supply the profile.
            Dim Dives = Run(New DiveSystem, "DiveSystem.zip")
            AssertDive(Dives, New Date(2021, 6, 5), 18.5, 4)
            Assert.Equal(10, Dives(0).ProfileInt)
            Assert.Equal(23.5, Dives(0).Watertemp.Value, 1)
        Finally
            ' The archive is unpacked into the program's data folder.
            IO.Directory.Delete(Common.AppDataPath & "ObtaVanger", True)
        End Try
    End Sub

    <Fact>
    Public Sub AquaObtaVanReadsTheLogbookAndEachDiveFile()
        ' The logbook file lies in its own folder, next to the dive files it refers to.
        Dim Dives = Run(New AquaObtaVan, IO.Path.Combine("AquaObtaVan", "logbook.csv"))
        Assert.Single(Dives)
        Assert.Equal(New Date(2021, 6, 5, 10, 15, 0), Dives(0).Divedate.Date.Add(Dives(0).Entrytime.Value.TimeOfDay))
        Assert.Equal(18.5, Dives(0).Depth, 1)
        Assert.Equal(40.0, Dives(0).Divetime, 1)
        Assert.Equal("Reef", Dives(0).Place)
        Assert.Equal(4, Points(Dives(0).Profile))
    End Sub

    <Fact>
    Public Sub DataTrakReadsLogbookRecordWithItsAladinProfile()
        Dim Dives = Run(New DataTrak, "DataTrak.log")
        Assert.Single(Dives)
        Assert.Equal(New Date(2021, 6, 5, 10, 15, 0), Dives(0).Divedate.Date.Add(Dives(0).Entrytime.Value.TimeOfDay))
        Assert.Equal(18.5, Dives(0).Depth, 1)
        Assert.Equal(40.0, Dives(0).Divetime, 1)
        Assert.Equal("Reef", Dives(0).Place)
        Assert.Equal("Ann", Dives(0).Buddy)
        Assert.Equal(50.0, Dives(0).PresE.Value, 1)
        Assert.Equal(20, Dives(0).ProfileInt)
        Assert.Equal(4, Points(Dives(0).Profile))
    End Sub

    <Fact>
    Public Sub JObtaVanReadsDiveWithItsSiteTankAndSamples()
        ' Preview is skipped, as Import does not need it.
        Dim Dives = Run(New JObtaVan, "JObtaVan.xml", False)
        Assert.Single(Dives)
        Assert.Equal(New Date(2021, 6, 5, 10, 15, 0), Dives(0).Divedate.Date.Add(Dives(0).Entrytime.Value.TimeOfDay))
        Assert.Equal(18.5, Dives(0).Depth, 1)
        Assert.Equal(40.0, Dives(0).Divetime, 1)
        Assert.Equal({"Reef", "Hurghada", "Egypt"}, {Dives(0).Place, Dives(0).City, Dives(0).Country})
        Assert.Equal(32.0, Dives(0).O2.Value, 1)
        Assert.Equal(4, Points(Dives(0).Profile))
    End Sub

    ''' <summary>A dive that has only its DIVE node keeps the date, depth and time read from it.</summary>
    <Fact>
    Public Sub JObtaVanKeepsTheValuesOfADiveNode()
        Dim File = IO.Path.GetTempFileName()
        Try
            ' A minimal file with only a DIVE node. A 20-second DELTA and four D samples peaking
            ' at 18.5 give the depth and the four points checked below.
            IO.File.WriteAllText(File, "<JObtaVan><JDive><DIVE><DATE><YEAR>2021</YEAR><MONTH>6</MONTH><DAY>5</DAY></DATE><SURFACEINTERVAL>infinity</SURFACEINTERVAL>" &
                                       "<SAMPLES><DELTA>20</DELTA><D>0</D><D>18.5</D><D>9</D><D>0</D></SAMPLES></DIVE></JDive></JObtaVan>")
            Dim Dives = Run(New JObtaVan, File, False)
            AssertDive(Dives, New Date(2021, 6, 5), 18.5, 4)
            ' Only a positive Divetime is required, because the file states none.
            Assert.True(Dives(0).Divetime > 0)
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

End Class

''' <summary>Importers that give a dive site its position save it in the open logbook.</summary>
<Collection("Common")>
Public Class ImportPlaceTests

    <Fact>
    Public Sub DiviacReadsQuotedRecordsAndSavesTheSite()
        Using Logbook As New TestLogbook
            ' The site is saved in the open logbook, so its Place table must exist before Import.
            Common.LogDB.SQLQuery("CREATE TABLE Place (ID INTEGER PRIMARY KEY, Place TEXT, Lat TEXT, Lon TEXT, UUID TEXT, Updated TEXT)")
            Dim Importer As New Diviac With {.ImportFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Diviac.csv"), .AddToTable = False}
            Importer.CreatePreview()
            Importer.ImportAll = True
            Importer.Import()
            Dim Dive = Importer.DiveList.Single
            Assert.Equal(New Date(2021, 6, 5, 10, 15, 0), Dive.Divedate.Date.Add(Dive.Entrytime.Value.TimeOfDay))
            Assert.Equal(18.5, Dive.Depth, 1)
            Assert.Equal(40.0, Dive.Divetime, 1)
            Assert.Equal(10, Dive.ProfileInt)
            Assert.Equal(4, ImportTests.Points(Dive.Profile))
            ' The first saved place gets ID 1, and the dive refers to it.
            Assert.Equal(1L, Dive.PlaceID)
            Assert.Equal("Reef", Common.LogDB.SQLScalar("SELECT Place FROM Place WHERE ID=?", -1, Dive.PlaceID))
        End Using
    End Sub

    ''' <summary>
    ''' The import window's write (AddToTable): a dive with its site and a second gas goes into the
    ''' Logbook table, the further tank and the site into the logbook. Imported again over the same
    ''' dive it keeps one tank and its place; a site of that name elsewhere is a place of its own.
    ''' The Logbook table is a plain DataTable: DBConn.LoadData names WPF's message box, which
    ''' Mono lacks.
    ''' </summary>
    <Fact>
    Public Sub ImportWritesTheDiveItsTankAndItsSiteAndAnUpdateReplacesThem()
        Using Logbook As New TestLogbook
            Common.LogDB.SQLQuery("CREATE TABLE Place (ID INTEGER PRIMARY KEY, Place TEXT, Lat TEXT, Lon TEXT, UUID TEXT, Updated TEXT)")
            ' Further gases of an imported dive are stored in this table.
            Common.LogDB.SQLQuery("CREATE TABLE Tank (ID INTEGER PRIMARY KEY, LogID INTEGER, TankID INTEGER, SortOrd INTEGER, O2 REAL, He REAL, Tanksize REAL, Tanktype INTEGER, DblTank INTEGER, SupplyType INTEGER, PresS REAL, PresE REAL, PresW REAL, MinPPO2 REAL, MaxPPO2 REAL, UUID TEXT, Updated TEXT)")
            Dim Table = ImportTests.LogbookTable()
            ' The importer writes the site's ID and the first gas into these added columns.
            Table.Columns.Add("PlaceID", GetType(Long))
            Table.Columns.Add("O2", GetType(Double))
            ' Starting at 1 gives the imported row ID 1. UpdateIDs and the Tank query's LogID=1
            ' both rely on this.
            ImportBase.NextID = 1
            For Pass = 1 To 2
                Dim Importer As New DAN With {.ImportFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "DANSite.zxu"),
                                              .DiveTable = Table, .AddToTable = True, .UpdateDives = Pass = 2}
                If Pass = 2 Then Importer.UpdateIDs.Add(1)
                Importer.CreatePreview()
                Importer.ImportAll = True
                Importer.Import()
            Next
            ' Single proves that the update pass changed the row instead of appending a second
            ' one.
            Dim Row As DataRow = Table.Rows.Cast(Of DataRow).Single
            Assert.Equal(5.0, CDbl(Row("Depth")))
            Assert.Equal(21.0, CDbl(Row("O2")))
            ' The second gas's 50 is stored as tank 1 of dive 1, while the row keeps 21.
            Assert.Equal(50.0, CDbl(Common.LogDB.SQLScalar("SELECT O2 FROM Tank WHERE LogID=1 AND TankID=1")))
            Assert.Equal(1L, Common.LogDB.SQLScalar("SELECT Count(*) FROM Tank"))
            ' After both passes there is still one tank and one place, so the update replaced them
            ' instead of adding copies.
            Assert.Equal(1L, Common.LogDB.SQLScalar("SELECT Count(*) FROM Place"))
            Assert.Equal("Reef", Common.LogDB.SQLScalar("SELECT Place FROM Place WHERE ID=?", -1, Row("PlaceID")))

            Dim Elsewhere As New Dive With {.Place = "Reef"}
            ' A site of the same name at 28, 34 becomes a new place with ID 2, because the stored
            ' Reef lies elsewhere.
            ImportBase.ParseLatLon(Elsewhere, 28.0, 34.0, True)
            Assert.Equal(2L, Elsewhere.PlaceID)
            ' Place 1 keeps the latitude that DoubleToWG84 writes for 27.2, so the new place did
            ' not overwrite it.
            Assert.Equal(Converter.Geo.DoubleToWG84(27.2, Converter.Geo.eCoordinateType.Latitude), Common.LogDB.SQLScalar("SELECT Lat FROM Place WHERE ID=1"))
        End Using
    End Sub
End Class
