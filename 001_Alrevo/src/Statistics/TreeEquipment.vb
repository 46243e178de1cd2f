' Counts how many dives used each piece of equipment and lists the dives for one piece.
' GetEquipment builds keys that join the object name and its ID with "%%%", so objects with the
' same name stay separate, and stores each key's ID in the EquipmentDict field. GetDives looks up
' keys in that field, so it only finds dives after GetEquipment has run. FormatEquipment turns a
' key back into display text.
Imports Alrevo.Converter
Imports Alrevo.Logbook

Namespace Alrevo.Statistics
Public Class TreeEquipment

    ''' <summary>
    ''' Maps each name-and-ID key to its equipment ID for use by GetDives. It is cleared and
    ''' refilled on every GetEquipment call.
    ''' </summary>
    Private EquipmentDict As New Dictionary(Of String, Integer)

    Public Function GetEquipment() As Dictionary(Of String, Integer)
        Dim EquipmentDict As New Dictionary(Of String, Integer)
        Dim EquipNameDict As New Dictionary(Of Integer, String)
        Dim SQL As String
        Dim SingleEquipment As String
        Dim EquipName As String

        Me.EquipmentDict.Clear()

        SQL = "SELECT * FROM Equipment ORDER BY Object"
        LogDB.LoadData(SQL, "Equipment")
        For Each row As DataRow In LogDB.DBTable.Rows
            ' For example, object "Fins" with ID 4 becomes the key "Fins%%%4", which stays
            ' distinct from another "Fins" with a different ID.
            EquipName = ToNormalString(row("Object")) & "%%%" & row("ID")
            EquipNameDict.Add(row("ID"), EquipName)
            If Not EquipmentDict.ContainsKey(EquipName) Then EquipmentDict.Add(EquipName, 0)
            If Not Me.EquipmentDict.ContainsKey(EquipName) Then Me.EquipmentDict.Add(EquipName, CInt(row("ID")))
        Next

        SQL = "SELECT UsedEquip FROM Logbook"
        LogDB.LoadData(SQL, "Equipment")
        For Each row As DataRow In LogDB.DBTable.Rows
            ' UsedEquip is a comma-separated list of equipment IDs. Each numeric ID found in
            ' EquipNameDict adds one to its object's count, and other entries are skipped.
            For Each SingleEquipment In ToNormalString(row("UsedEquip")).Split(",")
                If IsNumeric(SingleEquipment) Then
                    If EquipNameDict.ContainsKey(SingleEquipment) Then
                        EquipmentDict(EquipNameDict(SingleEquipment)) += 1
                    End If
                End If
            Next
        Next

        Return EquipmentDict
    End Function

    Public Function GetDives(ByVal EquipmentName As String) As List(Of Dive)
        Dim DivesList As New List(Of Dive)
        Dim SQL As String
        Dim SingleDive As Dive
        Dim SingleEquipment As String

        SQL = "SELECT ID, Number, Divedate, Divetime, Depth, Place, UsedEquip FROM Logbook ORDER BY Number"
        LogDB.LoadData(SQL, "Equipment")
        For Each row As DataRow In LogDB.DBTable.Rows
            For Each SingleEquipment In ToNormalString(row("UsedEquip")).Split(",")
                ' ContainsKey is checked before the lookup, so an EquipmentName unknown to the
                ' field yields an empty list rather than an error.
                If IsNumeric(SingleEquipment) AndAlso (EquipmentDict.ContainsKey(EquipmentName) AndAlso CInt(SingleEquipment) = EquipmentDict(EquipmentName)) Then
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

    ''' <summary>
    ''' Item must contain "%%%", or Substring gets length -1 and throws. The text before "%%%" is
    ''' kept, and a " (" suffix is appended only when it lies after "%%%". So "Fins%%%4 (12)" gives
    ''' "Fins (12)", while "Fins (spare)%%%4" gives "Fins (spare)" with the bracket kept only once.
    ''' </summary>
    Public Function FormatEquipment(ByVal Item As String) As String
        Dim NewItem As String

        NewItem = Item.Substring(0, Item.IndexOf("%%%"))
        If Item.Contains(" (") AndAlso Item.LastIndexOf(" (") > Item.IndexOf("%%%") Then NewItem &= Item.Substring(Item.LastIndexOf(" ("))

        Return NewItem
    End Function
End Class
End Namespace
