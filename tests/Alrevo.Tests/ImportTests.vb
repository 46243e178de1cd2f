Imports Alrevo.Import
Imports Alrevo.Logbook

''' <summary>
''' Each file-parsing importer reads a small hand-made file of its format from Data/ the way the
''' import window drives it: file, preview, all dives, import into the dive list.
''' </summary>
Public Class ImportTests

    Private Shared Function Run(Importer As ImportBase, ParamArray Files() As String) As List(Of Dive)
        Dim Paths = Files.Select(Function(f) IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", f)).ToArray
        If Paths.Length = 1 Then Importer.ImportFile = Paths(0) Else Importer.ImportFiles = Paths
        Importer.AddToTable = False
        Importer.CreatePreview()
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

End Class
