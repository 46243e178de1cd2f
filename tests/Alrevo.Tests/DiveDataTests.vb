Imports Alrevo.Logbook

' Job: the rules of the dive data (Logbook.Tank, Logbook.Data, Logbook.Dive, Logbook.Bookmark).
<Collection("Common")>
Public Class DiveDataTests

    <Fact>
    Public Sub GasAndSupplyKinds()
        ' Gas kinds are decided from the oxygen and helium percentages; 0 % oxygen is invalid.
        Assert.True(Tank.IsAir(21, 0))
        Assert.True(Tank.IsNitrox(32, 0))
        Assert.False(Tank.IsNitrox(21, 0))
        Assert.True(Tank.IsTrimix(18, 45))
        Assert.True(Tank.IsOxygen(100))
        Assert.True(Tank.IsInvalid(0, 0))
        For Each Rebreather In {eSupplyType.SCR, eSupplyType.CCR, eSupplyType.PSCR}
            Assert.True(Tank.IsRebreather(Rebreather))
        Next
        For Each Open In {eSupplyType.OC, eSupplyType.Sidemount, eSupplyType.Surface, eSupplyType.Bailout}
            Assert.False(Tank.IsRebreather(Open))
        Next
        ' Bailout is open circuit, and it was also shown above not to be a rebreather.
        Assert.True(Tank.IsOC(eSupplyType.Bailout))
        ' The True flag doubles the size: 12 becomes 24.
        Assert.Equal(24.0F, Tank.GetTanksize(12.0F, True))
        ' One rebreather tank is enough to make a rebreather dive, and an empty list is not one.
        Assert.True(Dive.IsRebreatherDive(New List(Of Tank) From {New Tank, New Tank With {.Rebreather = True}}))
        Assert.False(Dive.IsRebreatherDive(New List(Of Tank)))
    End Sub

    <Fact>
    Public Sub GasTextGivesTheOxygenShare()
        ' The oxygen share is taken from the number in the text. "Air" and empty text mean 21, and
        ' "Trimix" without a number gives 0.
        Assert.Equal(32.0F, Data.ParseGas("EAN32"))
        Assert.Equal(36.0F, Data.ParseGas("Nitrox 36"))
        Assert.Equal(50.0F, Data.ParseGas("O2=50"))
        Assert.Equal(21.0F, Data.ParseGas("Air"))
        Assert.Equal(21.0F, Data.ParseGas(""))
        Assert.Equal(0.0F, Data.ParseGas("Trimix"))
    End Sub

    <Fact>
    Public Sub BookmarkIndexFollowsTheInterval()
        ' 27 s at a 10 s interval rounds to index 3. An interval of 0 returns 27 unchanged instead
        ' of dividing by zero.
        Assert.Equal(3, New Bookmark("Turn", Bookmark.eBookmarkType.Bookmark, 27).GetProfileIndex(10))
        Assert.Equal(27, New Bookmark("Turn", Bookmark.eBookmarkType.Bookmark, 27).GetProfileIndex(0))
    End Sub

    <Fact>
    Public Sub SacProfileFollowsTheSampleInterval()
        ' Two minutes at 10 m in 2 s samples, 1 bar of a 10 l tank used a sample.
        Dim PB As New ProfileBuilder With {.Interval = 2}
        For i = 0 To 59
            PB.Append1(10)
            PB.Append2(20, 200 - i, 0)
        Next
        PB.TankList.Add(New Tank With {.ID = 0, .Tanksize = 10})
        PB.CalcValues()
        PB.CalcSACProfile(30)
        ' SACProfile holds one value per sample: 60. A 30-sample window at 2 s spans one minute.
        ' The expected SAC is 30 bar × 10 L / (1 min × 2 bar at 10 m) = 150 L/min.
        Assert.Equal(60, PB.SACProfile.Count)
        ' The second block of 30 samples uses 30 bar in one minute.
        Assert.Equal(Calculations.SAC.GetSAC(30, 10, 1, 10, Calculations.SAC.SACUnit.LiterPerMin), CSng(PB.GetSAC(59)), 3)
        Assert.True(PB.MinSAC > 0)
    End Sub

    <Fact>
    Public Sub NewTankTakesTheFirstFreeNumberOfTheDive()
        Using Logbook As New TestLogbook
            ' Dive 7 uses tank numbers 1, 2 and 4, so the gap 3 is expected, not 5. Dive 8's tank
            ' 3 must not count. Dive 9 has no tanks and starts at 1.
            Common.LogDB.SQLQuery("CREATE TABLE Tank (ID INTEGER PRIMARY KEY, LogID INTEGER, TankID INTEGER, SortOrd INTEGER)")
            For Each Number In {1, 2, 4}
                Common.LogDB.SQLQuery("INSERT INTO Tank (LogID, TankID, SortOrd) VALUES (7, ?, ?)", Number, Number)
            Next
            Common.LogDB.SQLQuery("INSERT INTO Tank (LogID, TankID, SortOrd) VALUES (8, 3, 1)")
            Assert.Equal(3, Tank.GetNextID(7))
            Assert.Equal(1, Tank.GetNextID(9))
        End Using
    End Sub

    <Fact>
    Public Sub NewDiveNumbersFollowTheLastDive()
        Using Logbook As New TestLogbook
            Common.LogDB.SQLQuery("CREATE TABLE Logbook (ID INTEGER PRIMARY KEY, Number INTEGER)")
            ' An empty logbook has no last dive, so the first copy or new dive gets number 1.
            Assert.Equal(0, Info.LastDive)
            ' The numbers are inserted out of order. So LastDive must be the highest (9), not the
            ' last inserted (5), FirstDive the lowest (3), and DiveCount the row count (3).
            For Each Number In {3, 9, 5}
                Common.LogDB.SQLQuery("INSERT INTO Logbook (Number) VALUES (?)", Number)
            Next
            Assert.Equal(9, Info.LastDive)
            Assert.Equal(3, Info.FirstDive)
            Assert.Equal(3, Info.DiveCount)
        End Using
    End Sub
End Class
