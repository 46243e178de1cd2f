' Reads dives from a SeacSync SQLite database, whose path is in m_ImportFile, into the logbook.
' CreatePreview lists each dive header as text in m_PreviewList. Import reads the same header rows
' in the same dive_number order, so a row's position matches the preview indices in
' m_PreviewListSel. For each selected dive, Import fills a Dive from the header columns, builds
' its profile from the dive_data rows with a ProfileBuilder, and stores it according to
' m_AddToList and m_AddToTable, raising ImportProgress after each dive.
Imports System.Windows
Imports Alrevo.Logbook
Imports Alrevo.Converter

Namespace Alrevo.Import
    Public Class SeacSync

        Inherits ImportBase

        Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)

        Public Event ImportError(ByVal ErrorMessage As String)


        Public Sub New()

            MyBase.New()
            ' Points to a SeacSync folder under the user's application data folder, ending in a
            ' backslash.
            m_DefaultPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\SeacSync\"

        End Sub

        Public Overrides Sub CreatePreview()

            Dim db As New DBConn
            ClearPreview()

            'Datenbankverbindung aufbauen
            db.DBType = DBConn.DBTypes.SQLiteDB
            db.DBFile = m_ImportFile


            ' If the file cannot be opened, ImportError is raised and the preview stays empty.
            If db.OpenDB() = False Then
                RaiseEvent ImportError("Error opening SeacSync database!")
                Exit Sub
            End If


            'Datentabelle mit Daten füllen
            Try
                ' The ORDER BY must match the header query in Import, because preview positions
                ' are used there as selection indices.
                db.LoadData("SELECT dive_number, date, time, timezone FROM headers_dive ORDER BY dive_number", "Logbook")

                Dim dRow As DataRow
                Dim StartTime As Date

                For Each dRow In db.DBTable.Rows
                    StartTime = ParseDateTime(CStr(dRow("date")), CStr(dRow("time")), CInt(dRow("timezone")))

                    ' Each entry reads "dive_number - short date - short time", formatted in the
                    ' current culture.
                    m_PreviewList.Add(dRow("dive_number") & " - " & StartTime.ToShortDateString & " - " & StartTime.ToShortTimeString)

                Next

            Catch ex As Exception

                ' Any failure while reading or parsing stops the loop, but entries already added
                ' stay in the list. The database is still closed below.
                RaiseEvent ImportError("Error reading SeacSync database!")

            End Try

            db.CloseDB()


        End Sub

        Public Overrides Sub Import()

            Dim db As New DBConn
            Dim tRow, dRow As DataRow
            Dim DiveNumber, Counter, CountTotal As Integer
            Dim Dive As Dive
            Dim Profile As New ProfileBuilder
            Dim DepthValue As Single

            'Datenbankverbindung aufbauen
            db.DBType = DBConn.DBTypes.SQLiteDB
            db.DBFile = m_ImportFile


            If db.OpenDB() = False Then
                MessageBox.Show("Error opening SQLite database!", "Converting...", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            Try
            db.LoadData("SELECT * FROM headers_dive ORDER BY dive_number", "Logbook")
            Dim DiveTable As DataTable = db.DBTable

            ' ImportNr counts every header row, selected or not, so that it matches the preview
            ' index. Counter counts only the dives actually imported.
            Dim ImportNr As Integer = 0
            Counter = 0

            ' The progress total is either all header rows or the number of selected preview
            ' entries.
            If m_ImportAll = True Then

                CountTotal = db.DBTable.Rows.Count

            Else

                CountTotal = m_PreviewListSel.Count

            End If

            ' Einzelne Tauchgaenge importieren
            For Each tRow In DiveTable.Rows

                If m_PreviewListSel.Contains(ImportNr) Or m_ImportAll = True Then

                    Dive = New Dive

                    ' Each imported dive is numbered one past the last number in the logbook.
                    DiveNumber = GetLastDiveNumber() + 1
                    Dive.Number = DiveNumber
                    Dim AsNr As Integer = tRow("dive_number")
                    Dim StartTime As Date = ParseDateTime(CStr(tRow("date")), CStr(tRow("time")), CInt(tRow("timezone")))
                    Dive.Divedate = Format.ToDateWithoutTime(StartTime)
                    Dive.Entrytime = ToEntrytime(StartTime)
                    Dive.Computer = "Seac Action"

                    Dive.Surfint = ToSurfaceInterval(TimeSpan.FromSeconds(ToNumericInt(tRow("elapsed_surface_time"))))
                    ' Seconds become minutes. For example, 5430 gives 90.5.
                    Dive.DesaturationTime = ToNumericInt(tRow("new_desat_time")) / 60

                    ' These columns hold hundredths. For example, a max_depth of 2350 gives 23.5.
                    ' Air temperature is taken from the maximum temperature and water temperature
                    ' from the minimum.
                    Dive.Depth = ToNumericInt(tRow("max_depth")) / 100
                    Dive.Airtemp = ToNumericInt(tRow("max_temperature")) / 100
                    Dive.Watertemp = ToNumericInt(tRow("min_temperature")) / 100
                    Dive.DepthAvg = ToNumericInt(tRow("average_depth")) / 100

                    Dive.Comments = ToNormalString(tRow("comment"))

                    ' Code 100 sets Water to 2 and 150 sets it to 1. Any other value leaves Water
                    ' unchanged.
                    Select Case ToNormalString(tRow("water_type"))

                        Case "100" 'Frischwasser
                            Dive.Water = 2

                        Case "150"
                            Dive.Water = 1


                    End Select

                    ' Profildaten erstellen
                    Profile.Clear()
                    Profile.Interval = 5

                    Dim TankID As Integer
                    Dim Temperature As Single
                    Dim StopDepth As Single
                    Dim StopTime As Single
                    Dim NDLTTS As Single
                    Dim CNS As Integer

                    'Datenbankverbindung aufbauen
                    db.LoadData("SELECT * FROM dive_data WHERE dive_id = " & CLng(tRow("dive_id")).ToString & " ORDER BY runtime_s", "Profile")

                    ' Each dive_data row of this dive, in runtime order, becomes one profile
                    ' sample.
                    For Each dRow In db.DBTable.Rows

                        ' Depth and temperature are scaled down by 100, and stop time and NDL/TTS
                        ' go from seconds to minutes.
                        DepthValue = CSng(dRow("depth_cm") / 100)
                        TankID = GetTankID(Dive, CSng(dRow("active_O2_fr")), 0)
                        Temperature = CSng(dRow("temperature_mCx10") / 100)
                        StopDepth = CSng(dRow("first_stop_depth_cm") / 100)
                        StopTime = CSng(dRow("first_stop_time_s") / 60)
                        NDLTTS = CSng(dRow("ndl_tts_s") / 60)
                        CNS = CInt(dRow("cns"))

                        ' A pending stop marks the whole dive as a deco dive. For that sample the
                        ' NDL/TTS value is written as 0, and only the stop time and depth are
                        ' kept. For example, first_stop_depth_cm 300 gives StopDepth 3.
                        If StopDepth > 0 Then
                            Dive.Deco = True
                            NDLTTS = 0
                        End If

                        Profile.Append1(DepthValue, (StopDepth > 0), False, False, False, False)
                        Profile.Append2(Temperature, 0, TankID, 0)
                        Profile.Append4(NDLTTS, StopTime, StopDepth)
                        Profile.Append5(0, 0, 0, 0, CNS, 0)

                    Next

                    ' DiveTime and MaxCNS are read only after these steps, so they already include
                    ' the adjusted start and end.
                    Profile.FixZeroValuesAtStart()
                    Profile.EnsureZeroDepthEnd()
                    Profile.CalcValues()

                    Dive.Divetime = Profile.DiveTime

                    ' A profile without CNS values leaves the dive's CNS as it was.
                    If Profile.MaxCNS > 0 Then
                        Dive.CNS = Profile.MaxCNS
                    End If

                    Dive.ProfileInt = Profile.Interval
                    Dive.Profile = Profile(1)
                    Dive.Profile2 = Profile(2)
                    Dive.Profile3 = Profile(3)
                    Dive.Profile4 = Profile(4)
                    Dive.Profile5 = Profile(5)


                    If m_AddToList = True Then m_DiveList.Add(Dive)

                    If m_AddToTable = True Then

                        ' When updating, pending IDs are used up in the order of the imported
                        ' dives. Once none are left, dives are added as new rows.
                        If UpdateDives = True AndAlso UpdateIDs.Count > 0 Then

                            DiveNumber = AddDiveToTable(Dive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)

                        Else

                            DiveNumber = AddDiveToTable(Dive, m_DiveTable)

                        End If

                    End If


                    Counter = Counter + 1

                    RaiseEvent ImportProgress(AsNr, DiveNumber, Counter, CountTotal)

                End If

                ' ImportNr advances for every header row, so it keeps matching the preview
                ' positions.
                ImportNr = ImportNr + 1

            Next

            Finally
                ' The database is closed even when an exception leaves the loop.
                db.CloseDB()
            End Try

        End Sub


        Private Function ParseDateTime(StartDate As String, StartTime As String, Timezone As Integer) As Date

            Dim result As Date

            ' The date and time text is parsed in the current culture. If parsing fails, Nothing
            ' is returned, which is Date's default value.
            If (Date.TryParse(StartDate & " " & StartTime, result)) Then

                Return result

            Else

                Return Nothing

            End If

        End Function

    End Class
End Namespace
