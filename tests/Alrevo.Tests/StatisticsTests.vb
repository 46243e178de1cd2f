Imports Alrevo.Statistics

' Job: general statistics of the logbook (Statistics.General) on a small logbook.
<Collection("Common")>
Public Class StatisticsTests

    <Fact>
    Public Sub GeneralCountsAndMeasuresTheFilteredDives()
        ' The Logbook table is created here, so General sees exactly these three dives.
        Using Log As New TestLogbook
            Common.LogDB.SQLQuery("CREATE TABLE Logbook (ID INTEGER PRIMARY KEY, Number INTEGER, Divetime REAL, Depth REAL, Watertemp REAL)")
            Common.LogDB.SQLQuery("INSERT INTO Logbook (Number, Divetime, Depth, Watertemp) VALUES (1, 40, 18.5, 24), (2, 55, 31, 21), (3, 35, 12, 26)")
            Common.LogDB.SQLQuery("ALTER TABLE DBInfo ADD COLUMN DivetimeOffset INTEGER")
            ' The offset counts as minutes in the sum: 40+55+35 = 130, plus 600 gives the 730
            ' expected below.
            Common.LogDB.SQLQuery("UPDATE DBInfo SET DivetimeOffset = 600")
            Dim Stats As New General
            Assert.Equal(3, Stats.GetDiveCount())
            Assert.Equal(31.0F, Stats.GetDepthMax())
            Assert.Equal(21.0F, Stats.GetWaterTempMin())
            ' The logbook's offset of earlier dive time is added to the sum.
            Assert.Equal(TimeSpan.FromMinutes(730), Stats.GetDiveTimeOverall())
            ' The range of numbers 2 to 3 adds the offset too: 55+35 = 90, plus 600 = 690.
            Assert.Equal(TimeSpan.FromMinutes(690), Stats.GetDiveTimeOverall(2, 3))
            ' The filter keeps dives 1 and 3, so the count is 2, the last number 3 and the deepest
            ' 18.5.
            Stats.WhereSQL = "Depth < 20"
            Assert.Equal(2, Stats.GetDiveCount())
            Assert.Equal(3, Stats.GetLastNumber())
            Assert.Equal(18.5F, Stats.GetDepthMax())
        End Using
    End Sub

End Class
