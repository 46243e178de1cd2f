' Reads dives from a password-protected Access database through DBConn and turns each rl_log row
' into a Logbook.Dive. CreatePreview lists one "DiveNo - date" entry per row. Import reruns the
' query with the same ORDER BY DiveNo, so a row's position matches the preview index stored in
' m_PreviewListSel. Each imported row has its units converted to metric and its coded columns
' mapped through the lookup arrays. It is then optionally appended to m_DiveList and written to
' m_DiveTable, with ImportProgress raised once per imported dive.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports Alrevo.Converter

Namespace Alrevo.Import
    Public Class ReefLog
        Inherits ImportBase

        'ImportProgress Eventhandler
        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)

        ''' <summary>
        ''' Raised only by CreatePreview; Import reports an open failure with a message box instead.
        ''' </summary>
        Public Event ImportError(ErrorMessage As String)
        Private Const DBPass As String = "DB_PASSWORD_PLACEHOLDER"

        ''' <summary>
        ''' Indexed by the integer stored in the TankSize column: a stored 2 selects 65, which
        ''' ToLiter then converts. A code outside 0..8 leaves the dive's tank size unset.
        ''' </summary>
        Private Tanksizes() As Single = {50, 60, 65, 67, 72, 80, 95, 100, 120}
        ''' <summary>
        ''' Indexed by the Weather column code; the chosen text is copied to the dive as is, and an
        ''' out-of-range code leaves it unset.
        ''' </summary>
        Private Weather() As String = {"Clear", "Cloudy", "Fog", "Misty", "Overcast", "Partly Cloudy", "Stormy", "Rain", "Snow", "Sunny"}
        ''' <summary>
        ''' Indexed by the Conditions column code and written to the dive's Surface field, with the
        ''' same range check as the other lookups.
        ''' </summary>
        Private Waves() As String = {"Calm", "Light Current", "Strong Current", "Waves", "Surf", "Surge", "Calm/Light Current", "Calm/Strong Current", "Slight Seas < 1ft", "Moderate Seas 1-3ft", "Heavy Seas > 3ft"}

        '#### create import data preview ####
        Public Overrides Sub CreatePreview()
            Dim DB As New DBConn
            Dim Row As DataRow

            ' Emptied first so that calling the preview again does not append a second copy of
            ' every entry.
            ClearPreview()

            'Init Database
            DB.DBType = DBConn.DBTypes.AccessDB
            DB.DBPassword = DBPass
            DB.DBFile = m_ImportFile

            'Open database
            If Not DB.OpenDB() Then
                RaiseEvent ImportError("Error opening import database!")
                Exit Sub
            End If

            Try
                ' Must use the same ordering as Import, because Import matches selected preview
                ' positions against row positions.
                DB.LoadData("SELECT DiveNo, DiveDate FROM rl_log ORDER BY DiveNo", "Logbook")

                For Each Row In DB.DBTable.Rows
                    m_PreviewList.Add(Format.ToNormalString(Row("DiveNo")) & " - " & Format.ToDateString(Row("DiveDate")))
                Next
            Catch ex As Exception
                ' The Catch does not exit, so a failed query still reaches CloseDB below.
                RaiseEvent ImportError("Error opening ReefLog file.")
            End Try
            'Close Database
            DB.CloseDB()
        End Sub

        '#### Import everything ####
        Public Overrides Sub Import()
            Dim DB As New DBConn
            Dim Row As DataRow
            Dim TmpDive As Logbook.Dive
            Dim Datnum, DiveNum, CurCount, DCount As Integer


            'Init Database
            DB.DBType = DBConn.DBTypes.AccessDB
            DB.DBPassword = DBPass
            DB.DBFile = m_ImportFile

            'Open database
            If Not DB.OpenDB() Then
                MessageBox.Show("Error opening import database!", "Importing...", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' There is no Catch here, so an exception from a row escapes to the caller, but
            ' Finally still closes the database first.
            Try
            'Get Logbook
            DB.LoadData("SELECT * FROM rl_log ORDER BY DiveNo", "Logbook")

            'Copy data to new list
            Dim CurInd As Integer = 0
            CurCount = 0
            If m_ImportAll Then
                ' The total passed to ImportProgress is either every row or only the number of
                ' selected preview entries.
                DCount = DB.DBTable.Rows.Count
            Else
                DCount = m_PreviewListSel.Count
            End If

            For Each Row In DB.DBTable.Rows
                ' CurInd advances for every row, selected or not, so preview index 3 always means
                ' the fourth row of the ordered result.
                If m_PreviewListSel.Contains(CurInd) Or m_ImportAll Then

                    'Init Divelist
                    TmpDive = New Logbook.Dive

                    'Get max Divenr
                    DiveNum = GetLastDiveNumber() + 1
                    ' The dive is numbered one past the highest existing number. AddDiveToTable
                    ' below may replace DiveNum with the number it actually stores.
                    TmpDive.Number = DiveNum

                    'Original Divenr
                    Datnum = Row("DiveNo")

                    'Special First Variables
                    Dim tmpdat As DateTime
                    'Date
                    If DateTime.TryParse(Row("DiveDate").ToString, tmpdat) Then
                        ' An unparsable or empty date falls back to today's date rather than
                        ' leaving the dive undated.
                        TmpDive.Divedate = tmpdat.ToShortDateString
                    Else
                        TmpDive.Divedate = Now.ToShortDateString
                    End If
                    'Time
                    If DateTime.TryParse(Row("DiveTimeIn").ToString, tmpdat) Then
                        ' If the time cannot be parsed, Entrytime keeps whatever default a new
                        ' Dive has.
                        TmpDive.Entrytime = Format.ToEntrytime(tmpdat)
                    End If

                    AssignLocation(TmpDive, Format.ToNormalString(Row("Divelocation")))

                    TmpDive.Place = Format.ToNormalString(Row("DiveSite"))
                    TmpDive.Surfint = Row("SurfaceInterval")
                    TmpDive.Altitude = Row("Altitude")
                    TmpDive.Comments = Format.ToNormalString(Row("Comments"))
                    TmpDive.Buddy = Format.ToNormalString(Row("DiveBuddy"))
                    ' Numeric source values are converted to metric through Calculations.Units
                    ' before storing, e.g. PsiStart goes through ToBar.
                    TmpDive.Depth = Calculations.Units.ToMeter(Format.ToNumericSng(Row("Depth")))
                    TmpDive.Divetime = Format.ToNumericSng(Row("BottomTime"))
                    TmpDive.PresS = Calculations.Units.ToBar(Format.ToNumericSng(Row("PsiStart")))
                    TmpDive.PresE = Calculations.Units.ToBar(Format.ToNumericSng(Row("PsiEnd")))
                    TmpDive.Airtemp = Calculations.Units.ToCelsius(Format.ToNumericSng(Row("AirTemp")))
                    TmpDive.Watertemp = Calculations.Units.ToCelsius(Format.ToNumericSng(Row("WaterTemp")))
                    TmpDive.Weight = Calculations.Units.ToKg(Format.ToNumericSng(Row("Weight")))

                    'Tanksize
                    Dim index As Integer = Format.ToNumericInt(Row("TankSize"))
                    If index >= 0 And index < Tanksizes.Length Then
                        TmpDive.Tanksize = Calculations.Units.ToLiter(Tanksizes(index))
                    End If

                    'Weather
                    index = Format.ToNumericInt(Row("Weather"))
                    If index >= 0 And index < Weather.Length Then
                        TmpDive.Weather = Weather(index)
                    End If

                    'Conditions
                    index = Format.ToNumericInt(Row("Conditions"))
                    If index >= 0 And index < Waves.Length Then
                        TmpDive.Surface = Waves(index)
                    End If

                    'WaterType
                    Select Case Row("WaterType")
                        ' The source codes are swapped when mapped: source 0 becomes Water 2 and
                        ' source 1 becomes Water 1. Any other code leaves Water unset.
                        Case 0  'Salt
                            TmpDive.Water = 2
                        Case 1 'Fresh
                            TmpDive.Water = 1
                    End Select

                    'Tank
                    Select Case Row("Tank")
                        Case 0  'single
                            TmpDive.Tanktype = 1
                        Case 1 'double
                            TmpDive.Tanktype = 2
                    End Select

                    'EntryExit
                    Select Case Row("EntryExit")
                        Case 0  'Boat
                            TmpDive.Entry = 2
                        Case 1 'Shore
                            TmpDive.Entry = 1
                    End Select

                    'Add to List
                    If m_AddToList Then m_DiveList.Add(TmpDive)

                    'Add to Table
                    If m_AddToTable Then
                        ' UpdateIDs is consumed from the front. The first selected dives overwrite
                        ' those existing entries, and once the list is empty the remaining dives
                        ' are added as new ones.
                        If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                            DiveNum = AddDiveToTable(TmpDive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            DiveNum = AddDiveToTable(TmpDive, m_DiveTable)
                        End If
                    End If

                    'ImportProgress Event
                    CurCount += 1
                    ' Reports the source DiveNo alongside the number the dive received, so
                    ' listeners can pair the two.
                    RaiseEvent ImportProgress(Datnum, DiveNum, CurCount, DCount)

                End If
                CurInd += 1
            Next

            Finally
            'Close Database
            DB.CloseDB()
            End Try
        End Sub


    End Class
End Namespace
