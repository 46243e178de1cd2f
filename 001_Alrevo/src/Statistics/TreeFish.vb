' Gives dive counts per fish species for the fish branch of the tree, plus the dives in which a
' chosen species was recorded. GetFish first loads every species from the Fish table at a count of
' 0. It then reads the number of FishRel rows per FishID and fills those counts in through an
' ID-to-species map. GetDives joins Logbook with FishRel for one species, and both methods read
' LogDB.DBTable right after each LoadData call, which replaces its contents.
Imports Common.LogDB
Imports Alrevo.Converter

Namespace Alrevo.Statistics

#Region "Tree Fish statistics"

    Public Class TreeFish

        ''' <summary>
        ''' Get all fish species with number of dives
        ''' </summary>
        Public Function GetFish() As Dictionary(Of Logbook.Fish, Integer)
            Dim FishList As New Dictionary(Of Logbook.Fish, Integer)
            Dim _fish As New Dictionary(Of Integer, Logbook.Fish)
            Dim sqlstr As String

            sqlstr = "SELECT ID, CommonName FROM Fish ORDER BY CommonName"
            LogDB.LoadData(sqlstr, "Fish")

            For Each r As DataRow In LogDB.DBTable.Rows
                Dim Fsh As New Logbook.Fish(CType(r("ID"), Integer), Format.ToNormalString(r("CommonName")))
                If Not FishList.ContainsKey(Fsh) Then FishList.Add(Fsh, 0)
                If Not _fish.ContainsKey(Fsh.ID) Then _fish.Add(Fsh.ID, Fsh)
            Next r

            ' The species rows were fully consumed by the loop above before this load replaces
            ' LogDB.DBTable.
            sqlstr = "SELECT FishID, Count(FishID) AS NumberOfDives FROM FishRel GROUP BY FishID"
            LogDB.LoadData(sqlstr, "Fish")

            For Each r As DataRow In LogDB.DBTable.Rows
                ' FishRel rows whose FishID has no entry in the Fish table are skipped, so only
                ' listed species get counts.
                If _fish.ContainsKey(CType(r("FishID"), Integer)) Then FishList(_fish(CType(r("FishID"), Integer))) = Format.ToNumericInt(r("NumberOfDives"))
            Next r

            Return FishList
        End Function

        ''' <summary>
        ''' Get all dives for a selected fish species
        ''' </summary>
        Public Function GetDives(FishID As Integer) As List(Of Logbook.Dive)
            Dim DiveList As New List(Of Logbook.Dive)
            Dim sqlstr As String
            Dim aDive As Logbook.Dive

            ' The inner join keeps only dives that have a FishRel row for this species; the
            ' selected Logbook.ID comes back as the column ID that is read below.
            sqlstr = "SELECT Logbook.ID, Number, Divedate, Divetime, Depth, Place FROM Logbook INNER JOIN FishRel ON Logbook.ID = FishRel.LogID WHERE FishRel.FishID = " & FishID & " ORDER BY Number"
            LogDB.LoadData(sqlstr, "Fish")

            For Each r As DataRow In LogDB.DBTable.Rows
                aDive = New Logbook.Dive

                aDive.ID = CType(r("ID"), Long)
                aDive.Number = Format.ToNumericInt(r("Number"))
                aDive.Divedate = CType(Format.ToNothingOrDate(r("Divedate")), Date)
                aDive.Divetime = Format.ToNumericDbl(r("Divetime"))
                aDive.Depth = Format.ToNumericDbl(r("Depth"))
                aDive.Place = Format.ToNormalString(r("Place"))

                DiveList.Add(aDive)
            Next r

            Return DiveList
        End Function
    End Class

#End Region

End Namespace
