Imports Alrevo.Printing

' Job: print through List & Label (Printing.ListLabel*): the report file's ending picks a card or a
' list report, and its [PageLayout] gives the label layout that duplex printing orders by.
Public Class PrintingTests

    <Fact>
    Public Sub ReportFileSetsTheReportTypeAndGivesItsPageLayout()
        Dim Folder As String = IO.Path.GetTempPath()
        Dim Card As String = IO.Path.Combine(Folder, Guid.NewGuid.ToString & ".crd")
        IO.File.WriteAllLines(Card, {"[PageLayout]", "Layout.Size.cx=210000", "Layout.Count.x=1", "Layout.Count.y=3", "PaperFormat.Orientation=1"})
        Try
            Dim Print As New ListLabelDetail With {.ReportFile = IO.Path.Combine(Folder, "Places.lst")}
            Assert.Equal(eReportType.List, Print.ReportType)
            Print.ReportFile = Card
            Assert.Equal(eReportType.Detailed, Print.ReportType)
            Assert.Equal(210.0, Print.GetLayoutSizeX)
            Assert.Equal(3, Print.GetLayoutCountY)
            Assert.Equal(1, Print.GetPageOrientation)
            Print.ReportFile = IO.Path.Combine(Folder, "Places.txt")
            Assert.Equal(eReportType.Detailed, Print.ReportType)
            Assert.Equal(0, Print.GetLayoutCountY)
        Finally
            IO.File.Delete(Card)
        End Try
    End Sub

End Class
