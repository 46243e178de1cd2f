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
        Importer.ImportFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", File)
        Importer.AddToTable = False
        If Preview Then Importer.CreatePreview()
        Importer.ImportAll = True
        Importer.Import()
        Return Importer.DiveList
    End Function

    ''' <summary>The samples of a depth profile string.</summary>
    Private Shared Function Points(Profile As String) As Integer
        Return Profile.Length \ New ProfileBuilder().BlockLength(1)
    End Function

    <Fact>
    Public Sub ParalenzReadsOneDivePerFile()
        Dim Dives = Run(New Paralenz, "Paralenz.csv")
        Assert.Single(Dives)
        Assert.Equal(New Date(2021, 6, 5), Dives(0).Divedate.Date)
        Assert.Equal(3.5, Dives(0).Depth, 1)
        Assert.Equal(5, Points(Dives(0).Profile))
    End Sub

    <Fact>
    Public Sub DanReadsDl7Dive()
        Dim Dives = Run(New DAN, "DAN.zxu")
        Assert.Single(Dives)
        Assert.Equal(New Date(2021, 6, 5), Dives(0).Divedate.Date)
        Assert.Equal(5.0, Dives(0).Depth, 1)
        Assert.Equal(3, Points(Dives(0).Profile))
    End Sub

    <Fact>
    Public Sub UddfReadsDiveInSIUnits()
        Dim Dives = Run(New UDDF, "UDDF.uddf", False)
        Assert.Single(Dives)
        Assert.Equal(New Date(2021, 6, 5), Dives(0).Divedate.Date)
        Assert.Equal(5.0, Dives(0).Depth, 1)
        Assert.Equal(3, Points(Dives(0).Profile))
    End Sub

    <Fact>
    Public Sub SharkPointReadsDivesWithTheirProfileFile()
        Dim Dives = Run(New SharkPoint, "Log_Dives.csv")
        Assert.Single(Dives)
        Assert.Equal(New Date(2021, 6, 5), Dives(0).Divedate.Date)
        Assert.Equal(18.5, Dives(0).Depth, 1)
        Assert.Equal(40.0, Dives(0).Divetime, 1)
        Assert.Equal("Ann", Dives(0).Buddy)
        Assert.Equal(3, Points(Dives(0).Profile))
    End Sub

    <Fact>
    Public Sub UdcfReadsDiveWithDeltaSamples()
        Dim Dives = Run(New UDCF, "UDCF.udcf")
        Assert.Single(Dives)
        Assert.Equal(New Date(2021, 6, 5), Dives(0).Divedate.Date)
        Assert.Equal(12.5, Dives(0).Depth, 1)
        Assert.Equal("Reef", Dives(0).Place)
        Assert.Equal(4, Points(Dives(0).Profile))
    End Sub

    <Fact>
    Public Sub SubsurfaceReadsDiveWithItsSite()
        Dim Dives = Run(New Subsurface With {.LocationAssignment = ImportBase.eLocationAssignment.LocationToPlace}, "Subsurface.ssrf")
        Assert.Single(Dives)
        Assert.Equal(New Date(2021, 6, 5), Dives(0).Divedate.Date)
        Assert.Equal(18.5, Dives(0).Depth, 1)
        Assert.Equal(40.0, Dives(0).Divetime, 1)
        Assert.Equal("Reef", Dives(0).Place)
        Assert.Equal(3, Points(Dives(0).Profile))
    End Sub

    <Fact>
    Public Sub VmsReadsRebreatherDive()
        Dim Dives = Run(New VMS, "VMS.xml")
        Assert.Single(Dives)
        Assert.Equal(New Date(2021, 6, 5), Dives(0).Divedate.Date)
        Assert.Equal(30.5, Dives(0).Depth, 1)
        Assert.Equal(40.0, Dives(0).Divetime, 1)
        Assert.Equal(21.0, Dives(0).O2.Value, 1)
        Assert.Equal(3, Points(Dives(0).Profile))
    End Sub

    <Fact>
    Public Sub WorkbenchReadsLogFile()
        Dim Dives = Run(New Workbench, "Workbench.log")
        Assert.Single(Dives)
        Assert.Equal(New Date(2021, 6, 5), Dives(0).Divedate.Date)
        Assert.Equal(21.5, Dives(0).Depth, 1)
        Assert.Equal(35.0, Dives(0).Divetime, 1)
        Assert.Equal("Reef", Dives(0).Place)
        Assert.Equal(4, Points(Dives(0).Profile))
    End Sub

End Class
