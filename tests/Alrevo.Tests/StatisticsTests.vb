Imports Alrevo
Imports Alrevo.Statistics

' The tests share the program's state (Common.LogDB, the settings), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Job: general statistics of the logbook (Statistics.General) on a small SQLite logbook.
Public Class StatisticsTests

    <Fact>
    Public Sub GeneralCountsAndMeasuresTheFilteredDives()
        Dim SavedDB As DBConn = Common.LogDB
        Try
            Common.LogDB = New DBConn(DBConn.DBTypes.SQLiteDB) With {.DBFile = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString & ".db")}
            Common.LogDB.NewDB()
            Assert.True(Common.LogDB.OpenDB())
            Common.LogDB.SQLQuery("CREATE TABLE Logbook (ID INTEGER PRIMARY KEY, Number INTEGER, Divetime REAL, Depth REAL, Watertemp REAL)")
            Common.LogDB.SQLQuery("INSERT INTO Logbook (Number, Divetime, Depth, Watertemp) VALUES (1, 40, 18.5, 24), (2, 55, 31, 21), (3, 35, 12, 26)")
            Dim Stats As New General
            Assert.Equal(3, Stats.GetDiveCount())
            Assert.Equal(31.0F, Stats.GetDepthMax())
            Assert.Equal(21.0F, Stats.GetWaterTempMin())
            Stats.WhereSQL = "Depth < 20"
            Assert.Equal(2, Stats.GetDiveCount())
            Assert.Equal(3, Stats.GetLastNumber())
            Assert.Equal(18.5F, Stats.GetDepthMax())
            Common.LogDB.CloseDB()
        Finally
            Common.LogDB = SavedDB
        End Try
    End Sub

End Class
