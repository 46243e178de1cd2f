' Imports dives from a password-protected SQL Server Compact database into the logbook, as a
' subclass of ImportBase. CreatePreview opens the file, fills the logbook list from tab_user and
' the preview list with dive dates, and stores the chosen logbook. Import then reruns the same
' dive query with that logbook and turns each selected row into a Dive. It looks up buddies, site,
' computer, tanks and profile samples in related tables. Row positions link the two calls: a
' preview index picked by the user is matched against Import's row counter, so both queries must
' return dives in the same order.
Imports System.Windows
Imports Alrevo.Import.ImportBase
Imports Alrevo.Logbook
Imports Alrevo.Calculations
Imports Alrevo.Converter

Namespace Alrevo.Import
Public Class DiveOrganizer : Inherits ImportBase

#Region " Event definitions "
    ''' <summary>
    ''' Raised once per imported dive: ImportNr is the 1-based row position in the dive query, AsNr
    ''' the number the dive received, and CurCount/Count the progress against the total to import.
    ''' </summary>
    Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
    ''' <summary>
    ''' Raised when neither driver version can open the file; the call then ends without touching
    ''' the preview or the dives.
    ''' </summary>
    Public Event ImportError(ByVal ErrorMessage As String)
#End Region

    Private Const DBPass As String = "<DB_PASSWORD>"
    ''' <summary>
    ''' Logbook filter shared between CreatePreview and Import; -1 means dives of every diver.
    ''' </summary>
    Private m_LogbookID As Integer = -1

    Sub New()
        m_DefaultPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DiveOrganizer"
    End Sub

    ''' <summary>
    ''' Previews all logbooks by passing -1, the same value as the "All Logbooks" entry.
    ''' </summary>
    Public Overrides Sub CreatePreview()
        CreatePreview(-1)
    End Sub

    ''' <summary>
    ''' Checks for a Compact OLE DB provider, offering the download pages when none is installed,
    ''' then lists logbooks and dive dates. The preview is rebuilt from scratch on each call, and
    ''' m_LogbookID is stored only after the provider check passes, so Import follows the filter of
    ''' the last preview that got that far.
    ''' </summary>
    Public Overloads Sub CreatePreview(ByVal LogbookID As Integer)
        Dim DBConn1 As New DBConn
        If Not (DBConn1.CheckOLEDBProvider("Microsoft.SQLSERVER.CE.OLEDB.3.5") OrElse DBConn1.CheckOLEDBProvider("Microsoft.SQLSERVER.CE.OLEDB.4.0")) Then
            If MessageBox.Show("This import requires the 'Microsoft SQL Server Compact 3.5 or 4.0'." & ControlChars.CrLf & _
                               "Do you want to open the download website in your browser?", "Importing...", _
                               MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                Alrevo.Tools.Web.OpenWebsite("http://www.microsoft.com/downLoads/details.aspx?displaylang=en&FamilyID=dc614aee-7e1c-4881-9c32-3a6ce53384d9")
                Alrevo.Tools.Web.OpenWebsite("http://www.microsoft.com/en-us/download/details.aspx?id=30709")
            End If
            ' Nothing is cleared when no provider is found, so an earlier preview stays intact.
            Exit Sub
        End If
        ClearPreview()

        m_LogbookID = LogbookID
        With DBConn1
            .DBType = DBConn.DBTypes.SqlServerCE
            .DBFile = m_ImportFile
            .DBPassword = DBPass
            .DBDriverVersion = "3.5"

            ' The 3.5 driver is tried first; if it cannot open the file the 4.0 driver is tried
            ' before giving up.
            If Not .OpenDB() Then
                .DBDriverVersion = "4.0"
                If Not .OpenDB() Then
                    RaiseEvent ImportError("Error opening import database!")
                    Exit Sub
                End If
            End If

            'Get logbooks
            Dim SelectCmd As String = "SELECT user_id, login FROM tab_user" & _
                                      " ORDER BY login"
            .LoadData(SelectCmd, "User")
            ' The first entry carries -1, which CreatePreview and Import treat as no diver filter.
            m_LogbookList.Add(New ImportLogbook("All Logbooks", -1))
            For Each r As DataRow In .DBTable.Rows
                ' Each user login becomes a logbook name, with its user_id as the logbook id used
                ' in the diver_id filter.
                Me.m_LogbookList.Add(New ImportLogbook(Format.ToNormalString(r.Item("login")), Format.ToNumericInt(r.Item("user_id"))))
            Next

            'Get dives
            If LogbookID = -1 Then
                ' Filter and ORDER BY must match the query in Import, because preview positions
                ' are later matched against Import's row counter.
                SelectCmd = "SELECT dive_date FROM tab_dive ORDER BY dive_date"
            Else
                SelectCmd = String.Format("SELECT dive_date FROM tab_dive " & _
                            "WHERE diver_id={0} ORDER BY dive_date", LogbookID)
            End If
            .LoadData(SelectCmd, "Logbook")
            For Each r As DataRow In .DBTable.Rows
                ' Each preview entry is the dive date as text; its position in this list is what
                ' the selection stores.
                m_PreviewList.Add(CDate(r.Item("dive_date")).ToString)
            Next
            .CloseDB()
        End With
    End Sub

    ''' <summary>
    ''' Reopens the database, walks the dive rows in preview order and builds a Dive for each
    ''' selected row, or for every row when m_ImportAll is set. It then adds the dive to the
    ''' in-memory list, the dive table or both. Relies on m_LogbookID and the selection left by the
    ''' last CreatePreview.
    ''' </summary>
    Public Overrides Sub Import()
        Dim DBConn1 As New DBConn
        With DBConn1
            Dim Dives As DataTable
            Dim SelectCmd As String
            Dim row As DataRow
            Dim SectionRow As DataRow
            Dim rowIndex As Integer
            Dim chkGasTable As Boolean
            Dim nr, asnr, progress, total As Integer
            Dim value1 As Integer
            Dim value2 As Double
            Dim value3 As String
            Dim value4 As Double
            Dim dive As Dive
            ' One builder serves every dive and is cleared before each profile is built.
            Dim pBuilder As New ProfileBuilder
            Dim ts As TimeSpan
            Dim tank As Alrevo.Logbook.Tank

            .DBType = DBConn.DBTypes.SqlServerCE
            .DBFile = m_ImportFile
            .DBPassword = DBPass
            .DBDriverVersion = "3.5"

            If Not .OpenDB() Then
                .DBDriverVersion = "4.0"
                If Not .OpenDB() Then
                    RaiseEvent ImportError("Error opening import database!")
                    Exit Sub
                End If
            End If

            ' Opening happens before the Try, so a failed open exits without CloseDB; once open,
            ' Finally closes the connection even when converting a row throws and ends the import.
            Try
            If m_LogbookID = -1 Then
                SelectCmd = "SELECT * FROM tab_dive ORDER BY dive_date"
            Else
                SelectCmd = String.Format("SELECT * FROM tab_dive" & " WHERE diver_id={0} ORDER BY dive_date", m_LogbookID)
            End If

            ' Checked once for all dives: with tab_tank, gases come from that table; otherwise a
            ' single gas is read from the dive row.
            chkGasTable = .TableExists("tab_tank")

            .LoadData(SelectCmd, "Logbook")
            Dives = .DBTable
            rowIndex = 0
            progress = 0
            ' This total feeds the progress event: every row when importing all, otherwise the
            ' number of selected preview entries.
            If m_ImportAll Then
                total = Dives.Rows.Count
            Else
                total = m_PreviewListSel.Count
            End If
            For Each row In Dives.Rows
                ' rowIndex counts every row, selected or not, so it lines up with the preview list
                ' index.
                If m_PreviewListSel.Contains(rowIndex) Or m_ImportAll Then
                    dive = New Alrevo.Logbook.Dive
                    ' Provisional number; it is replaced below by the number AddDiveToTable
                    ' returns when the dive goes into the table.
                    asnr = GetLastDiveNumber() + 1
                    dive.Number = asnr
                    nr = rowIndex + 1

                    'Comments
                    dive.Comments = Format.ToNormalString(row.Item("dive_comment"))
                    ' Both the dive date and the entry time are taken from the single dive_date
                    ' value.
                    dive.Divedate = CDate(Format.ToDateString(row.Item("dive_date")))
                    dive.Entrytime = Format.ToEntrytime(row.Item("dive_date"))
                    dive.Depth = Format.ToNumericDbl(row.Item("max_depth_dm"))
                    dive.Watertemp = Format.ToNothingOrDouble(row.Item("min_temp"))
                    dive.Deco = Format.ToBoolean(row.Item("deco_dive"))
                    dive.Weight = Format.ToNothingOrDouble(row.Item("weight"))
                    dive.CNS = Format.ToNothingOrDouble(row.Item("CNS_end_dive"))

                    ' When tab_buddy exists, buddy and guide are GUID references resolved to
                    ' names; otherwise they are plain text columns on the dive row.
                    If .TableExists("tab_buddy") Then
                        'Buddy
                        value3 = Format.ToNormalString(row.Item("buddy_guid"))
                        If value3 <> "" Then
                            ' Single quotes are doubled so the GUID text stays inside the SQL
                            ' literal.
                            SelectCmd = String.Format("SELECT * FROM tab_buddy WHERE buddy_guid='{0}'", value3.Replace("'", "''"))
                            .LoadData(SelectCmd, "Buddy")
                            ' Only a single matching row sets the name; zero or several rows leave
                            ' it empty.
                            If .DBTable.Rows.Count = 1 Then
                                dive.Buddy = Format.CombineNames(.DBTable.Rows(0).Item("first_name"), .DBTable.Rows(0).Item("last_name"))
                            End If
                        End If
                        'Divemaster
                        value3 = Format.ToNormalString(row.Item("guide_guid"))
                        If value3 <> "" Then
                            SelectCmd = String.Format("SELECT * FROM tab_buddy WHERE buddy_guid='{0}'", value3.Replace("'", "''"))
                            .LoadData(SelectCmd, "Buddy")
                            If .DBTable.Rows.Count = 1 Then
                                dive.Divemaster = Format.CombineNames(.DBTable.Rows(0).Item("first_name"), .DBTable.Rows(0).Item("last_name"))
                            End If
                        End If
                    Else
                        'Buddy
                        dive.Buddy = Format.ToNormalString(row.Item("dive_buddy"))
                        'Divemaster
                        dive.Divemaster = Format.ToNormalString(row.Item("dive_guide"))
                    End If

                    'Profile interval
                    value1 = Format.ToNumericInt(row.Item("sample_interval"))
                    ' Values above 120 are scaled down by 1000, e.g. 10000 becomes 10; smaller
                    ' values are used as they are.
                    If value1 > 120 Then
                        dive.ProfileInt = CInt(value1 / 1000)
                    Else
                        dive.ProfileInt = value1
                    End If

                    'Divetime
                    value1 = Format.ToNumericInt(row.Item("dive_time"))
                    ' The dive time value decides the unit of both fields. Above 60 it is read as
                    ' seconds: 2700 gives 45, and a surface_time of 3600 becomes one hour.
                    ' Otherwise both are read as minutes, e.g. 45 and 60.
                    If value1 > 60 Then
                        dive.Divetime = value1 / 60
                        ts = TimeSpan.FromSeconds(Format.ToNumericInt(row.Item("surface_time")))
                        dive.Surfint = Format.ToSurfaceInterval(ts)
                    Else
                        dive.Divetime = value1
                        ts = TimeSpan.FromMinutes(Format.ToNumericInt(row.Item("surface_time")))
                        dive.Surfint = Format.ToSurfaceInterval(ts)
                    End If

                    'Location
                    .LoadData("SELECT area_id, site_name FROM tab_dive_site WHERE dive_site_id = " & Format.ToNumericInt(row.Item("dive_site_id")), "Location")
                    ' Site, area and country resolve in a chain, and each step needs exactly one
                    ' row, so a missing or ambiguous link stops the chain there.
                    If .DBTable.Rows.Count = 1 Then
                        dive.Place = Format.ToNormalString(.DBTable.Rows(0).Item("site_name"))
                        ' LoadData replaces DBTable, but the area_id argument is read from the
                        ' current table before the call overwrites it; the same holds for
                        ' country_id below.
                        .LoadData("SELECT area_name, country_id FROM tab_area WHERE area_id = " & Format.ToNumericInt(.DBTable.Rows(0).Item("area_id")), "Location")
                        If .DBTable.Rows.Count = 1 Then
                            dive.City = Format.ToNormalString(.DBTable.Rows(0).Item("area_name"))
                            .LoadData("SELECT country_name FROM tab_country WHERE country_id = " & Format.ToNumericInt(.DBTable.Rows(0).Item("country_id")), "Location")
                            If .DBTable.Rows.Count = 1 Then
                                dive.Country = Format.ToNormalString(.DBTable.Rows(0).Item("country_name"))
                            End If
                        End If
                    End If

                    'Computer
                    If .ColumnExists("model_name", "tab_c_model") Then
                        ' The model name column differs between schema versions; the first one
                        ' present is queried, and the result is read by position, so the column
                        ' name does not matter there.
                        .LoadData("SELECT tab_c_model.model_name FROM tab_c_model INNER JOIN tab_computer ON tab_c_model.cmodel_id = tab_computer.cmodel_id WHERE tab_computer.computer_id=" & Format.ToNumericInt(row.Item("computer_id")), "Computer")
                    ElseIf .ColumnExists("display_name", "tab_c_model") Then
                        .LoadData("SELECT tab_c_model.display_name FROM tab_c_model INNER JOIN tab_computer ON tab_c_model.cmodel_id = tab_computer.cmodel_id WHERE tab_computer.computer_id=" & Format.ToNumericInt(row.Item("computer_id")), "Computer")
                    ElseIf .ColumnExists("product_name", "tab_c_model") Then
                        .LoadData("SELECT tab_c_model.product_name FROM tab_c_model INNER JOIN tab_computer ON tab_c_model.cmodel_id = tab_computer.cmodel_id WHERE tab_computer.computer_id=" & Format.ToNumericInt(row.Item("computer_id")), "Computer")
                    End If
                    If .DBTable.Rows.Count = 1 Then dive.Computer = Format.ToNormalString(.DBTable.Rows(0).Item(0))

                    'SaltFresh
                    If Not Format.IsNull(row.Item("water_type_S_F")) Then
                        ' A null value leaves Water unset; code 0 maps to 1 and code 1 to 2, and
                        ' any other code is ignored.
                        value1 = Format.ToNumericInt(row.Item("water_type_S_F"))
                        Select Case value1
                            Case 0 : dive.Water = 1
                            Case 1 : dive.Water = 2
                        End Select
                    End If

                    'Weather
                    If Not Format.IsNull(row.Item("weather")) Then
                        ' The remaining enumerations follow the same pattern: a null or unknown
                        ' code leaves the field unset.
                        value1 = Format.ToNumericInt(row.Item("weather"))
                        Select Case value1
                            Case 0 : dive.Weather = "Sun"
                            Case 1 : dive.Weather = "Rain"
                            Case 2 : dive.Weather = "Fog"
                        End Select
                    End If

                    'Visibility
                    If Not Format.IsNull(row.Item("visibility")) Then
                        value1 = Format.ToNumericInt(row.Item("visibility"))
                        Select Case value1
                            Case 0 : dive.Visibility = 1
                            Case 1 : dive.Visibility = 2
                            Case 2 : dive.Visibility = 3
                        End Select
                    End If

                    'Current
                    If Not Format.IsNull(row.Item("corrente")) Then
                        value1 = Format.ToNumericInt(row.Item("corrente"))
                        Select Case value1
                            Case 0 : dive.UWCurrent = "None"
                            Case 1 : dive.UWCurrent = "Light"
                            Case 2 : dive.UWCurrent = "Strong"
                        End Select
                    End If

                    'Suit
                    If Not Format.IsNull(row.Item("suit_type")) Then
                        value1 = Format.ToNumericInt(row.Item("suit_type"))
                        Select Case value1
                            Case 0 : dive.Divesuit = "Wetsuit"
                            Case 1 : dive.Divesuit = "Dry suit"
                            Case 2 : dive.Divesuit = "Other"
                        End Select
                    End If

                    'Gas
                    If chkGasTable Then
                        ' Tanks are read in tab_tank_id order, so the extra tank list keeps the
                        ' order of the source.
                        SelectCmd = String.Format("SELECT * FROM tab_tank WHERE dive_id={0} ORDER BY tab_tank_id", row.Item("dive_id"))
                        .LoadData(SelectCmd, "Gas")
                        If .DBTable.Rows.Count > 0 Then
                            For Each SectionRow In .DBTable.Rows
                                value1 = Format.ToNumericInt(SectionRow.Item("oxy_number"))
                                ' oxy_number is the gas slot; a missing oxygen percentage defaults
                                ' to 21.
                                tank = New Alrevo.Logbook.Tank(value1, "", _
                                                                            CSng(Format.ToValueOrDefault(SectionRow.Item("nitrox_O2"), 21)), _
                                                                            Format.ToNumericSng(SectionRow.Item("helium_percentage")))

                                tank.MaxPPO2 = Format.ToNothingOrDouble(SectionRow.Item("PPO2"))
                                If Not tank.MaxPPO2 Is Nothing Then
                                    ' Values above 100 are scaled down by 1000, e.g. 1400 becomes
                                    ' 1.4.
                                    If tank.MaxPPO2.Value > 100 Then tank.MaxPPO2 = tank.MaxPPO2 / 1000
                                End If
                                tank.PresS = Format.ToNothingOrDouble(SectionRow.Item("initial_tank_pressure"))
                                tank.PresE = Format.ToNothingOrDouble(SectionRow.Item("end_tank_pressure"))
                                tank.PresW = Format.ToNothingOrDouble(SectionRow.Item("tank_press_psi"))
                                If Not tank.PresW Is Nothing Then
                                    ' Working pressures above 500 are treated as psi and converted
                                    ' to bar.
                                    If tank.PresW > 500 Then tank.PresW = Calculations.Units.ToBar(tank.PresW)
                                End If
                                tank.Tanksize = Format.ToNothingOrDouble(SectionRow.Item("tank_vol"))
                                If Not tank.Tanksize Is Nothing Then
                                    If Not tank.PresW Is Nothing Then
                                        ' Sizes above 30 are converted with Units.ToLiter using
                                        ' the working pressure, so they stay unconverted when that
                                        ' pressure is unknown.
                                        If tank.Tanksize > 30 Then tank.Tanksize = Calculations.Units.ToLiter(tank.Tanksize, tank.PresW)
                                    End If
                                End If

                                'Add gas to lists
                                If value1 = 0 Then
                                    ' Slot 0 is the main gas and fills the dive's own gas fields;
                                    ' every other slot becomes an extra tank.
                                    dive.O2 = CDbl(tank.O2)
                                    dive.He = CDbl(tank.He)
                                    dive.MaxPPO2 = tank.MaxPPO2
                                    dive.Tanksize = tank.Tanksize
                                    dive.PresS = tank.PresS
                                    dive.PresE = tank.PresE
                                    dive.PresW = tank.PresW
                                Else
                                    dive.TankList.Add(tank)
                                End If
                            Next
                        End If
                    Else
                        ' Without tab_tank, only one gas is stored: no helium, no working
                        ' pressure, and PPO2 is taken without the scaling applied to tank rows.
                        dive.O2 = Format.ToNothingOrDouble(row.Item("nitrox_O2"))
                        dive.MaxPPO2 = Format.ToNothingOrDouble(row.Item("PPO2"))
                        dive.Tanksize = Format.ToNothingOrDouble(row.Item("tank_vol"))
                        dive.PresS = Format.ToNothingOrDouble(row.Item("initial_tank_pressure"))
                        dive.PresE = Format.ToNothingOrDouble(row.Item("end_tank_pressure"))
                    End If

                    ' The column exists only in some schema versions, so ScrubberTime stays unset
                    ' otherwise.
                    If .ColumnExists("end_scrubber_time", "tab_dive") Then
                        dive.ScrubberTime = Format.ToNothingOrDouble(row.Item("end_scrubber_time"))
                    End If

                    'Profile
                    pBuilder.Clear()
                    value4 = 0
                    ' Samples are read in dive_profile_id order, and each one adds an
                    ' Append1/Append2 pair to the builder.
                    SelectCmd = String.Format("SELECT * FROM tab_profile WHERE dive_id={0} ORDER BY dive_profile_id", row.Item("dive_id"))
                    .LoadData(SelectCmd, "Profile")
                    For Each SectionRow In .DBTable.Rows
                        ' Depths are stored as positive values and negated for the profile.
                        pBuilder.Append1(CSng(-Format.ToNumericDbl(SectionRow.Item("max_depth"))))
                        value2 = Format.ToNumericDbl(SectionRow.Item("high_pressure"))
                        ' A sample without a positive pressure repeats the last positive reading,
                        ' e.g. 200, 0, 195 gives 200, 200, 195; leading samples stay 0 until a
                        ' positive value appears.
                        If value2 > 0 Then value4 = value2
                        pBuilder.Append2(CSng(Format.ToNumericDbl(SectionRow.Item("temperature"))), CSng(value4), Format.ToNumericInt(SectionRow.Item("oxy_number")), 0)
                    Next
                    pBuilder.FixZeroValuesAtStart()
                    pBuilder.EnsureZeroDepthEnd()
                    pBuilder.CalcValues()
                    ' A start or end pressure of zero is replaced by the highest or lowest
                    ' pressure in the processed profile.
                    If dive.PresS = 0 Then dive.PresS = pBuilder.MaxPress1(True)
                    If dive.PresE = 0 Then dive.PresE = pBuilder.MinPress1(True)
                    dive.Profile = pBuilder(1)
                    dive.Profile2 = pBuilder(2)

                    'Add to list
                    If m_AddToList Then m_DiveList.Add(dive)
                    If m_AddToTable Then
                        ' When updating, existing dive IDs are used front to back, one per
                        ' imported dive; once the list is empty, further dives are added as new.
                        If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                            asnr = AddDiveToTable(dive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            asnr = AddDiveToTable(dive, m_DiveTable)
                        End If
                    End If
                    progress = progress + 1
                    ' asnr is the table number when the dive went into the table, otherwise the
                    ' provisional number.
                    RaiseEvent ImportProgress(nr, asnr, progress, total)
                End If
                rowIndex = rowIndex + 1
            Next
            Finally
                .CloseDB()
            End Try
        End With
    End Sub

End Class
End Namespace
