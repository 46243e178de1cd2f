' Counts logged dives per dive type and lists the dives of one type. GetDiveTypes reads the
' Divetype table, fills the two fields that GetDives relies on, and then tallies the
' comma-separated type IDs stored in each Logbook row. Types are counted by name, so several IDs
' with the same name share one count. GetDives therefore must run after GetDiveTypes.
Imports System.Data.OleDb
Imports Alrevo.Converter
Imports Alrevo.Logbook

Namespace Alrevo.Statistics
Public Class TreeDiveTypes
    ''' <summary>
    ''' Maps each type name to the first ID found with that name in SortOrd order. GetDives compares
    ''' entries against this ID.
    ''' </summary>
    Private DiveTypeDict As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' This maps each Divetype ID to its type name, so GetDives also finds IDs that share a name.
    ''' </summary>
    Private DiveTypeNames As New Dictionary(Of Integer, String)

    Public Function GetDiveTypes() As Dictionary(Of String, Integer)
        ' This local shadows the field of the same name and holds the per-name dive counts that
        ' are returned.
        Dim DiveTypeDict As New Dictionary(Of String, Integer)
        Dim DiveTypeNameDict As New Dictionary(Of Integer, String)
        Dim SQL As String
        Dim SingleDivetype As String
        Dim TypeName As String

        Me.DiveTypeDict.Clear()
        ' The field is pointed at the local dictionary before the loop fills it, so the entries
        ' added below are what GetDives later sees.
        Me.DiveTypeNames = DiveTypeNameDict

        SQL = "SELECT * FROM Divetype ORDER BY SortOrd"
        LogDB.LoadData(SQL, "Divetypes")
        For Each row As DataRow In LogDB.DBTable.Rows
            TypeName = ToNormalString(row("Typename"))
            DiveTypeNameDict.Add(row("ID"), TypeName)
            If Not DiveTypeDict.ContainsKey(TypeName) Then DiveTypeDict.Add(TypeName, 0)
            If Not Me.DiveTypeDict.ContainsKey(TypeName) Then Me.DiveTypeDict.Add(TypeName, CInt(row("ID")))
        Next

        SQL = "SELECT Divetype FROM Logbook"
        LogDB.LoadData(SQL, "Divetypes")
        For Each row As DataRow In LogDB.DBTable.Rows
            For Each SingleDivetype In ToNormalString(row("Divetype")).Split(",")
                If IsNumeric(SingleDivetype) Then
                    ' Say IDs 3 and 7 are both named Night. A dive listing "3,7" and another
                    ' listing "7" then give Night a count of 3. Non-numeric entries and IDs
                    ' missing from the Divetype table are ignored, and types that no dive uses
                    ' keep 0.
                    If DiveTypeNameDict.ContainsKey(SingleDivetype) Then DiveTypeDict(DiveTypeNameDict(SingleDivetype)) += 1
                End If
            Next
        Next

        Return DiveTypeDict
    End Function

    ''' <summary>
    ''' DiveType must be a name returned by GetDiveTypes. For any other name, the
    ''' DiveTypeDict(DiveType) lookup throws KeyNotFoundException once a row has a numeric entry. A
    ''' dive listing two IDs of the matching type is added once per such ID.
    ''' </summary>
    Public Function GetDives(ByVal DiveType As String) As List(Of Dive)
        Dim DivesList As New List(Of Dive)
        Dim SQL As String
        Dim SingleDive As Dive
        Dim SingleDivetype As String

        SQL = "SELECT ID, Number, Divedate, Divetime, Depth, Place, Divetype FROM Logbook ORDER BY Number"
        LogDB.LoadData(SQL, "Divetypes")
        For Each row As DataRow In LogDB.DBTable.Rows
            For Each SingleDivetype In ToNormalString(row("Divetype")).Split(",")
                If IsNumeric(SingleDivetype) AndAlso (CInt(SingleDivetype) = DiveTypeDict(DiveType) OrElse (DiveTypeNames.ContainsKey(CInt(SingleDivetype)) AndAlso DiveTypeNames(CInt(SingleDivetype)) = DiveType)) Then
                    SingleDive = New Dive
                    SingleDive.ID = row("ID")
                    SingleDive.Number = ToNumericInt(row("Number"))
                    SingleDive.Divedate = ToNothingOrDate(row("Divedate"))
                    SingleDive.Divetime = ToNumericDbl(row("Divetime"))
                    SingleDive.Depth = ToNumericDbl(row("Depth"))
                    SingleDive.Place = ToNormalString(row("Place"))
                    DivesList.Add(SingleDive)
                End If
            Next
        Next

        Return DivesList
    End Function
End Class
End Namespace
