Imports Alrevo
Imports Alrevo.Statistics

' Job: general statistics of the logbook (Statistics.General) on a small SQLite logbook.
Public Class StatisticsTests

    <Fact>
    Public Sub GeneralCountsAndSumsTheFilteredDives()
        Dim File As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString & ".db")
        Common.LogDB.DBType = DBConn.DBTypes.SQLiteDB
        Common.LogDB.DBFile = File
        Common.LogDB.NewDB()
        Assert.True(Common.LogDB.OpenDB())
        Common.LogDB.SQLQuery("CREATE TABLE Logbook (ID INTEGER PRIMARY KEY, Number INTEGER, Divetime REAL, Depth REAL, Watertemp REAL)")
        Common.LogDB.SQLQuery("CREATE TABLE DBInfo (DivetimeOffset INTEGER)")
        Common.LogDB.SQLQuery("INSERT INTO Logbook (Number, Divetime, Depth, Watertemp) VALUES (1, 40, 18.5, 24), (2, 55, 31, 21), (3, 35, 12, 26)")
        Dim Stats As New General
        Assert.Equal(3, Stats.GetDiveCount())
        Assert.Equal(31.0F, Stats.GetDepthMax())
        Stats.WhereSQL = "Depth < 20"
        Assert.Equal(2, Stats.GetDiveCount())
        Assert.Equal(3, Stats.GetLastNumber())
        Common.LogDB.CloseDB()
    End Sub

End Class
