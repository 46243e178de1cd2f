' Reads dives from a SQLite database file by querying its ZDIVES table in date order, and turns
' them into Logbook.Dive records. CreatePreview lists one timestamp per row so rows can be chosen.
' Import then rereads the same table in the same order and uses each zero-based row position to
' match the choices held in m_PreviewListSel, unless m_ImportAll is set. Each row's date and start
' time columns pass through ConvertFromCoreDataTimestamp. Each imported dive goes to m_DiveList,
' m_DiveTable or both, and ImportProgress is raised once per dive.
Imports System.Data.SQLite
Imports System.Windows

Namespace Alrevo.Import
Public Class DiversBook
    Inherits ImportBase
#Region "Event"
    ''' <summary>
    ''' ImportNr is the one-based source row, AsNr the number given to the dive, CurCount how many
    ''' dives are done so far and Count how many this run will import.
    ''' </summary>
    Public Delegate Sub ImportProgressEventHandler(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
    Public Event ImportProgress As ImportProgressEventHandler

    Public Delegate Sub ImportErrorEventHandler(ByVal ErrorMessage As String)
    Public Event ImportError As ImportErrorEventHandler
#End Region

#Region "Base Methods"
    Public Overrides Sub CreatePreview()
        Dim strSql As String
        Dim Dives As DBConn
        Dim row As DataRow
        Dim ParsedDate As Date

        Dives = New DBConn

        ' Clears earlier entries so that repeated calls don't append duplicates.
        ClearPreview()

        Dives.DBType = DBConn.DBTypes.SQLiteDB
        Dives.DBFile = m_ImportFile

        If Dives.OpenDB() = False Then
            RaiseEvent ImportError("Error opening import database!")
            Exit Sub
        End If

        Try
            ' The ORDER BY must match the Import query, because list positions here become row
            ' indexes there.
            strSql = "SELECT trim(ZDDATE) AS Divedate, trim(ZDSTARTTIME) AS Starttime FROM ZDIVES ORDER BY ZDDATE"
            Dives.LoadData(strSql, "Logbook")

            For Each row In Dives.DBTable.Rows
                ParsedDate = ConvertFromCoreDataTimestamp(row("Divedate").ToString, row("Starttime").ToString)
                m_PreviewList.Add(ParsedDate.ToString)
            Next
        Catch ex As Exception
            ' Any failure while loading or converting is reported through the event and then
            ' swallowed, so CloseDB below still runs; preview entries added before the failure
            ' stay in the list.
            RaiseEvent ImportError("Error reading Divers Book file.")
        End Try

        Dives.CloseDB()
    End Sub

    Public Overrides Sub Import()
        Dim Dives As DBConn
        Dim row As DataRow
        Dim Dive As Logbook.Dive
        Dim DivesTable As DataTable
        Dim strSql As String
        Dim AsNr, ImportNr, CurCount, Count As Integer
        Dim RowIndex As Integer

        Dives = New DBConn

        Dives.DBType = DBConn.DBTypes.SQLiteDB
        Dives.DBFile = m_ImportFile

        ' Unlike CreatePreview, an open failure here shows a message box instead of raising
        ' ImportError, and nothing is imported.
        If Dives.OpenDB() = False Then
            MessageBox.Show("Error opening SQLite database!", "Converting...", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Try
        strSql = "SELECT ZDDECO, ZDTZOFFSET, trim(ZDDATE) AS Divedate, ZDDURATION, trim(ZDSTARTTIME) AS Starttime, ZDSURFACEINTERVAL, ZDPPO2, "
        strSql += "ZDAIRMIX, ZDAIRTEMP, ZDALTITUDE, ZDBOTTOMTEMP, ZDBUDDY, ZDCITY, ZDCOMMENT, ZDCOUNTRY, ZDCURRENT, ZDENDTANK, ZDENTRYTYPE, "
        strSql += "ZDFINALPG, ZDINITIALPG, ZDMAXDEPTH, ZDPRESSURE, ZDRBT, ZDSAMPINT, ZDSAMPLES, ZDSITE, ZDSTARTTANK, ZDSURFACE, ZDTANKSIZE, ZDTANKTYPE, "
        strSql += "ZDVISIBILITY, ZDWATERTEMP, ZDWATERTYPE, ZDWEATHER, ZDWEIGHT FROM ZDIVES ORDER BY ZDDATE"
        Dives.LoadData(strSql, "Logbook")

        DivesTable = Dives.DBTable
        RowIndex = 0
        CurCount = 0
        ' Count sizes the progress report: either every row or only the number of selected
        ' indexes.
        If m_ImportAll = True Then
            Count = Dives.DBTable.Rows.Count
        Else
            Count = m_PreviewListSel.Count
        End If

        For Each row In DivesTable.Rows

            ' RowIndex advances on every row, selected or not, so it stays aligned with the
            ' preview position.
            If m_PreviewListSel.Contains(RowIndex) = True Or m_ImportAll = True Then
                Dive = New Logbook.Dive

                ' A provisional number one past the last dive; when the dive is added to the
                ' table, the value returned by AddDiveToTable replaces it for the progress event.
                AsNr = GetLastDiveNumber() + 1
                Dive.Number = AsNr
                ImportNr = RowIndex + 1

                Dim fulltime = ConvertFromCoreDataTimestamp(row("Divedate").ToString(), row("Starttime").ToString())
                ' The round trip through the short date string drops the time of day and keeps
                ' only the date; the time goes to Entrytime.
                Dive.Divedate = CDate(fulltime.ToShortDateString())
                Dive.Entrytime = Alrevo.Converter.Format.ToEntrytime(fulltime)
                Dive.Deco = Alrevo.Converter.Format.ToBoolean(row("ZDDECO"))
                ' The duration column is read as seconds and stored as minutes, e.g. 2700 becomes
                ' 45.
                Dive.Divetime = Alrevo.Converter.Format.ToNumericInt(row("ZDDURATION")) / 60
                Dive.Surfint = Alrevo.Converter.Format.ToSurfaceInterval(TimeSpan.FromSeconds(Alrevo.Converter.Format.ToNumericInt(row("ZDSURFACEINTERVAL"))))
                Dive.Gas = Alrevo.Converter.Format.ToNormalString(row("ZDAIRMIX"))
                ' Val reads the leading number of the text and yields 0 when there is none, so
                ' empty or non-numeric cells don't throw; the other Val calls below work the same
                ' way.
                Dive.Airtemp = Val(Alrevo.Converter.Format.ToNormalString(row("ZDAIRTEMP")))
                Dive.Altitude = Alrevo.Converter.Format.ToNormalString(row("ZDALTITUDE"))
                Dive.Watertemp = Val(Alrevo.Converter.Format.ToNormalString(row("ZDWATERTEMP")))
                Dive.Buddy = Alrevo.Converter.Format.ToNormalString(row("ZDBUDDY"))
                Dive.City = Alrevo.Converter.Format.ToNormalString(row("ZDCITY"))
                Dive.Comments = Alrevo.Converter.Format.ToNormalString(row("ZDCOMMENT"))
                Dive.Country = Alrevo.Converter.Format.ToNormalString(row("ZDCOUNTRY"))
                Dive.UWCurrent = Alrevo.Converter.Format.ToNormalString(row("ZDCURRENT"))
                Dive.PresE = Val(Alrevo.Converter.Format.ToNormalString(row("ZDENDTANK")))
                Dive.PGEnd = Alrevo.Converter.Format.ToNormalString(row("ZDFINALPG"))
                Dive.PGStart = Alrevo.Converter.Format.ToNormalString(row("ZDINITIALPG"))
                Dive.Depth = Val(Alrevo.Converter.Format.ToNormalString(row("ZDMAXDEPTH")))
                Dive.Place = Alrevo.Converter.Format.ToNormalString(row("ZDSITE"))
                Dive.PresS = Val(Alrevo.Converter.Format.ToNormalString(row("ZDSTARTTANK")))
                Dive.Surface = Alrevo.Converter.Format.ToNormalString(row("ZDSURFACE"))
                Dive.Tanksize = Val(Alrevo.Converter.Format.ToNormalString(row("ZDTANKSIZE")))
                Dive.Weather = Alrevo.Converter.Format.ToNormalString(row("ZDWEATHER"))
                Dive.Weight = Val(Alrevo.Converter.Format.ToNormalString(row("ZDWEIGHT")))

                ' Only these exact spellings are mapped; any other text, including empty, leaves
                ' Entry at the new Dive's default, and the same holds for the three blocks below.
                Select Case Alrevo.Converter.Format.ToNormalString(row("ZDENTRYTYPE"))
                    Case "Ufer"
                        Dive.Entry = 1
                    Case "Boot"
                        Dive.Entry = 2
                End Select
                Select Case Alrevo.Converter.Format.ToNormalString(row("ZDTANKTYPE"))
                    Case "Aluminium"
                        Dive.Tanktype = 1
                    Case "Stahl"
                        Dive.Tanktype = 2
                End Select
                Select Case Alrevo.Converter.Format.ToNormalString(row("ZDVISIBILITY"))
                    Case "Gut"
                        Dive.Visibility = 1
                    Case "Mittlere"
                        Dive.Visibility = 2
                    Case "Schlechte"
                        Dive.Visibility = 3
                End Select
                Select Case Alrevo.Converter.Format.ToNormalString(row("ZDWATERTYPE"))
                    Case "Salz"
                        Dive.Water = 1
                    Case "Süßwasser"
                        Dive.Water = 2
                End Select

                If m_AddToList = True Then
                    m_DiveList.Add(Dive)
                End If
                If m_AddToTable = True Then
                    ' When updating, existing IDs are used up in order, one per imported dive;
                    ' once they run out, further dives are added as new rows.
                    If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                        AsNr = AddDiveToTable(Dive, m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        AsNr = AddDiveToTable(Dive, m_DiveTable)
                    End If
                End If

                CurCount = CurCount + 1
                RaiseEvent ImportProgress(ImportNr, AsNr, CurCount, Count)
            End If
            RowIndex = RowIndex + 1
        Next

        Finally
            ' Runs whether or not an exception occurs; exceptions are not caught here, so they
            ' reach the caller after the database is closed.
            Dives.CloseDB()
        End Try
    End Sub
#End Region

#Region "Supporting Functions"
    ''' <summary>
    ''' Treats both strings as second counts, adds them and applies the sum to a fixed base of
    ''' 2002-01-02 02:00:00. For example, "3600" and "60" give 3660 seconds, so the result is
    ''' 2002-01-02 03:01:00. CDbl follows the current culture and throws on empty or non-numeric
    ''' text; CreatePreview reports that through ImportError, while Import passes it on to its
    ''' caller.
    ''' </summary>
    Private Function ConvertFromCoreDataTimestamp(ByVal Divedate As String, ByVal Starttime As String) As DateTime
        Dim UnixTimestamp As DateTime

        UnixTimestamp = New DateTime(2002, 1, 2, 2, 0, 0)
        Dim fulltime = CDbl(Divedate) + CDbl(Starttime)

        UnixTimestamp = UnixTimestamp.AddSeconds(fulltime)

        Return UnixTimestamp
    End Function
#End Region
End Class
End Namespace
