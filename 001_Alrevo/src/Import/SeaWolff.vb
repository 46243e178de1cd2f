' Reads dives from an Access database table named "dive log" and turns each chosen row into a
' Dive. CreatePreview fills the preview list with one "number - date" line per row. Import walks
' the same rows in the same order, so a selected preview index picks the matching row. Converted
' dives go to the dive list, the dive table or both, depending on the inherited flags, and each
' imported dive raises ImportProgress.
Imports System.Windows
Imports Alrevo.Calculations
Imports Alrevo.Converter.DateAndTime
Imports Alrevo.Converter
Imports Alrevo.Logbook

Namespace Alrevo.Import
    Public Class SeaWolff
        Inherits ImportBase

#Region "Events"

        Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
        Public Event ImportError(ByVal ErrorMessage As String)

#End Region

        Public Sub New()

        End Sub

#Region "Method"

        ''' <summary>
        ''' Problems are reported through ImportError rather than thrown. Once the database is open,
        ''' it is closed whether loading succeeded or not.
        ''' </summary>
        Public Overrides Sub CreatePreview()
            Dim m_IDBConn As New DBConn
            Dim DataRw As DataRow

            ClearPreview()
            m_IDBConn.DBType = DBConn.DBTypes.AccessDB
            m_IDBConn.DBFile = m_ImportFile
            If m_IDBConn.OpenDB = False Then
                RaiseEvent ImportError("Error opening import database!")
                Exit Sub
            End If
            Try
                ' Import sorts by secondary number too, so row positions here and there are
                ' identical, and Import relies on that when matching m_PreviewListSel indices.
                m_IDBConn.LoadData("SELECT [secondary number], [Date] FROM [dive log] ORDER BY [secondary number]", "Logbook")
                For Each DataRw In m_IDBConn.DBTable.Rows
                    m_PreviewList.Add(ToNormalString(DataRw.Item("secondary number")) & " - " & ToDateString(DataRw.Item("Date")))
                Next
            Catch ex As Exception
                RaiseEvent ImportError("Error opening import database!")
            End Try
            m_IDBConn.CloseDB()
        End Sub

        Public Overrides Sub Import()
            Dim m_IDBConn As New DBConn
            Dim m_ImportNr As Integer
            Dim m_DiveNr As Integer
            Dim m_Count As Integer
            Dim m_CountAll As Integer
            Dim m_Dive As Dive
            Dim m_DataRw As DataRow
            Dim m_CurLine As Integer

            m_IDBConn.DBType = DBConn.DBTypes.AccessDB
            m_IDBConn.DBFile = m_ImportFile
            ' Unlike CreatePreview, an open failure here is shown to the user in a message box and
            ' no event is raised.
            If m_IDBConn.OpenDB = False Then
                MessageBox.Show("Error opening import database!", "Importing...", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' There is no Catch, so a failure such as an unparsable surface interval stops the
            ' loop and reaches the caller. Finally still closes the database, and dives added
            ' before the failure stay added.
            Try
            m_IDBConn.LoadData("SELECT * FROM [dive log] ORDER BY [secondary number]", "Logbook")
            m_CurLine = 0
            m_Count = 0
            If m_ImportAll = True Then
                m_CountAll = m_IDBConn.DBTable.Rows.Count
            Else
                m_CountAll = m_PreviewListSel.Count
            End If
            For Each m_DataRw In m_IDBConn.DBTable.Rows
                If m_PreviewListSel.Contains(m_CurLine) Or m_ImportAll Then
                    m_Dive = New Dive
                    ' This number is provisional: when the dive is written to the table, the value
                    ' returned by AddDiveToTable replaces it in the progress report.
                    m_DiveNr = GetLastDiveNumber() + 1
                    m_Dive.Number = m_DiveNr
                    m_ImportNr = m_DataRw.Item("secondary number")
                    m_Dive.Divedate = m_DataRw.Item("Date")
                    m_Dive.Place = ToNormalString(m_DataRw.Item("site"))
                    m_Dive.Depth = ToMeter(ToNumericSng(m_DataRw.Item("depth1")))
                    m_Dive.Entrytime = ToNothingOrTime(m_DataRw.Item("Time In"))
                    m_Dive.Deco = ToBoolean(m_DataRw.Item("Decomp Required"))
                    ' Nullable columns are assigned only when a value is present, so a missing
                    ' value leaves the Dive property untouched.
                    If IsNull(m_DataRw.Item("start psi/bar")) = False Then
                        m_Dive.PresS = CDbl(ToBar(m_DataRw.Item("start psi/bar")))
                    End If
                    If IsNull(m_DataRw.Item("end psi/bar")) = False Then
                        m_Dive.PresE = CDbl(ToBar(m_DataRw.Item("end psi/bar")))
                    End If
                    m_Dive.Gas = ToNormalString(m_DataRw.Item("Gas Used"))
                    If IsNull(m_DataRw.Item("Surface Interval")) = False Then
                        m_Dive.Surfint = ToSurfaceInterval(TimeSpan.Parse(m_DataRw.Item("Surface Interval")))
                    End If
                    m_Dive.Buddy = ToNormalString(m_DataRw.Item("Buddy"))
                    If IsNull(m_DataRw.Item("Air Temp")) = False Then
                        m_Dive.Airtemp = CDbl(ToCelsius(m_DataRw.Item("Air Temp")))
                    End If
                    If IsNull(m_DataRw.Item("Water Temp")) = False Then
                        m_Dive.Watertemp = CDbl(ToCelsius(m_DataRw.Item("Water Temp")))
                    End If
                    m_Dive.UWCurrent = ToNormalString(m_DataRw.Item("Current"))
                    m_Dive.Surface = ToNormalString(m_DataRw.Item("Surf"))
                    m_Dive.Divetime = ToNumericSng(m_DataRw.Item("Depth 1 Time"))
                    m_Dive.Comments = ToNormalString(m_DataRw.Item("Comments"))
                    m_Dive.Tanksize = CDbl(ToLiter(ToNumericSng(m_DataRw.Item("CuFt"))))
                    If IsNull(m_DataRw.Item("Weight")) = False Then
                        m_Dive.Weight = CDbl(ToNumericSng(m_DataRw.Item("Weight")))
                    End If
                    If m_AddToList = True Then
                        m_DiveList.Add(m_Dive)
                    End If
                    If m_AddToTable = True Then
                        ' When updating, each imported dive overwrites the ID at the front of
                        ' UpdateIDs, which is then removed. Once the list is used up, the
                        ' remaining dives are added as new records.
                        If UpdateDives = True AndAlso UpdateIDs.Count > 0 Then
                            m_DiveNr = AddDiveToTable(m_Dive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            m_DiveNr = AddDiveToTable(m_Dive, m_DiveTable)
                        End If
                    End If
                    m_Count = m_Count + 1
                    RaiseEvent ImportProgress(m_ImportNr, m_DiveNr, m_Count, m_CountAll)
                End If
                m_CurLine = m_CurLine + 1
            Next
            Finally
            m_IDBConn.CloseDB()
            End Try
        End Sub

#End Region

    End Class
End Namespace
