' Reads dives from a password-protected Access logbook database and turns them into Dive objects
' with tanks, locations and sample profiles. CreatePreview must run before Import: it fills the
' logbook and preview lists and stores in SQLstr the query that Import runs again, so the row
' positions in the preview match the row positions Import checks against m_PreviewListSel. Import
' builds one Dive per selected row: first the header fields, then locations, a gas dictionary and
' optional GasChanges tanks, and last a profile from TrackPoints and Bookmarks. It raises
' ImportProgress after each dive.
Imports System.IO
Imports Alrevo.Calculations
Imports Alrevo.Converter
Imports Alrevo.IO
Imports Alrevo.Import
Imports Alrevo.Logbook

Namespace Alrevo.Import
Public Class Suunto2
    Inherits ImportBase

    ''' <summary>
    ''' ImportNr is the one-based position of the row in the preview query, and AsNr is the dive
    ''' number assigned. CurCount counts the dives imported so far, out of Count.
    ''' </summary>
    Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
    Public Event ImportError(ErrorMessage As String)

    ''' <summary>
    ''' Password passed to DBConn on every open, in both CreatePreview and Import.
    ''' </summary>
    Const DBPass As String = "koira"
    ''' <summary>
    ''' Dive query built by CreatePreview and read again by Import. If CreatePreview has not run,
    ''' Import has no query to load.
    ''' </summary>
    Private SQLstr As String

    ''' <summary>
    ''' When set, Import splits the t_custom3 text with m_SplitSeperator and sends up to two parts
    ''' to LocSel1 and LocSel2. When clear, the whole text goes to LocSel1.
    ''' </summary>
    Private m_SplitLoc1 As Boolean = False
    ''' <summary>
    ''' Same as m_SplitLoc1, but for t_custom4 with LocSel3 and LocSel4. Those targets are applied
    ''' after the first pair, so they overwrite any field the first pair already set.
    ''' </summary>
    Private m_SplitLoc2 As Boolean = False
    Private m_LocSel1 As eLocTarget = eLocTarget.Country
    Private m_LocSel2 As eLocTarget = eLocTarget.City
    Private m_LocSel3 As eLocTarget = eLocTarget.Place
    Private m_LocSel4 As eLocTarget = eLocTarget.Place
    ''' <summary>
    ''' When false, the preview query adds b_custom2=0, so rows with any other b_custom2 value are
    ''' neither listed nor imported.
    ''' </summary>
    Private m_ShowIgnoredDives As Boolean = False

    Public Property SplitLoc1 As Boolean
        Get
            Return m_SplitLoc1
        End Get
        Set(value As Boolean)
            m_SplitLoc1 = value
        End Set
    End Property

    Public Property SplitLoc2 As Boolean
        Get
            Return m_SplitLoc2
        End Get
        Set(value As Boolean)
            m_SplitLoc2 = value
        End Set
    End Property

    Public Property LocSel1 As eLocTarget
        Get
            Return m_LocSel1
        End Get
        Set(value As eLocTarget)
            m_LocSel1 = value
        End Set
    End Property

    Public Property LocSel2 As eLocTarget
        Get
            Return m_LocSel2
        End Get
        Set(value As eLocTarget)
            m_LocSel2 = value
        End Set
    End Property

    Public Property LocSel3 As eLocTarget
        Get
            Return m_LocSel3
        End Get
        Set(value As eLocTarget)
            m_LocSel3 = value
        End Set
    End Property

    Public Property LocSel4 As eLocTarget
        Get
            Return m_LocSel4
        End Get
        Set(value As eLocTarget)
            m_LocSel4 = value
        End Set
    End Property

    Public Property ShowIgnoredDives As Boolean
        Get
            Return m_ShowIgnoredDives
        End Get
        Set(value As Boolean)
            m_ShowIgnoredDives = value
        End Set
    End Property

    ''' <summary>
    ''' Selects which Dive field, Country, City or Place, receives a location text or split part.
    ''' </summary>
    Public Enum eLocTarget
        Country = 0
        City = 1
        Place = 2
    End Enum

    Public Sub New()
        ' Default folder is the Suunto subfolder of the machine-wide application data folder.
        m_DefaultPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Suunto"
    End Sub

    Public Overrides Sub CreatePreview()
        ' -1 means no UserID filter, so the dives of every logbook are listed.
        CreatePreview(-1)
    End Sub

    ''' <summary>
    ''' Opens the database, lists every Type=0 item as a logbook, then lists the Type=33 dive names
    ''' in StartTime order into m_PreviewList. On failure it raises ImportError rather than
    ''' throwing, and CloseDB still runs after a caught exception.
    ''' </summary>
    Public Overloads Sub CreatePreview(LogbookID As Integer)
        Dim dbSuunto As New DBConn
        Dim objRow As DataRow

        ' Clears earlier results so that repeated previews do not add to them.
        ClearPreview()

        dbSuunto.DBType = DBConn.DBTypes.AccessDB
        dbSuunto.DBPassword = DBPass
        dbSuunto.DBFile = m_ImportFile
        If Not dbSuunto.OpenDB() Then
            RaiseEvent ImportError("Error opening import database!")
            Exit Sub
        End If
        Try
            dbSuunto.LoadData("SELECT * FROM Items WHERE Type=0", "Logbook")
            ' A synthetic first entry with ID -1 matches the all-users path of this method.
            m_LogbookList.Add(New ImportLogbook("All Users", -1))
            For Each objRow In dbSuunto.DBTable.Rows
                m_LogbookList.Add(New ImportLogbook(ToNormalString(objRow("Name")), ToNumericInt(objRow("ItemID"))))
            Next
            ' The chosen query is kept in SQLstr so that Import loads exactly the same rows in the
            ' same order.
            If LogbookID = -1 Then
                If m_ShowIgnoredDives Then
                    SQLstr = "SELECT * FROM Items WHERE Type=33 ORDER BY StartTime"
                Else
                    SQLstr = "SELECT * FROM Items WHERE Type=33 AND b_custom2=0 ORDER BY StartTime"
                End If
            Else
                If m_ShowIgnoredDives Then
                    SQLstr = String.Format("SELECT * FROM Items WHERE Type=33 AND UserID={0} ORDER BY StartTime", LogbookID)
                Else
                    SQLstr = String.Format("SELECT * FROM Items WHERE Type=33 AND b_custom2=0 AND UserID={0} ORDER BY StartTime", LogbookID)
                End If
            End If

            dbSuunto.LoadData(SQLstr, "Logbook")
            For Each objRow In dbSuunto.DBTable.Rows
                m_PreviewList.Add(ToNormalString(objRow("Name")))
            Next
        Catch ex As Exception
            RaiseEvent ImportError("Error opening Suunto 2.x/3.x file.")
        End Try
        dbSuunto.CloseDB()
    End Sub

    ''' <summary>
    ''' Imports every row when m_ImportAll is set, otherwise only the rows whose zero-based position
    ''' appears in m_PreviewListSel. The Finally block closes the database even when a row throws.
    ''' </summary>
    Public Overrides Sub Import()
        Dim ImportNr As Integer, AsNr As Integer
        Dim dbSuunto As New DBConn
        Dim DiveProfile As New ProfileBuilder
        Dim LogTable As DataTable, ProfileTable As DataTable
        Dim objRow As DataRow, objWProw As DataRow, objSamplerow As DataRow
        Dim curDive As Dive
        Dim curDiveID As Integer, curCount As Integer, maxCount As Integer
        Dim sSQL As String, sLocs As String
        Dim sLocParts() As String
        Dim nO2 As Integer
        Dim bHasGases As Boolean
        Dim lastDepth As Single, lastTemp As Single, lastTankpress As Single
        Dim bIsDeco As Boolean
        Dim CurrentMode As String
        Dim LastSampletime As Integer, lastGasMixID As Integer

        ' Maps an oxygen percentage to a tank ID, with 0 for the dive's main gas, so that
        ' gas-change bookmarks can be turned into the tank index stored in the profile. It is
        ' cleared for each dive.
        Dim dic As New Dictionary(Of Integer, Integer)

        dbSuunto.DBType = DBConn.DBTypes.AccessDB
        dbSuunto.DBPassword = DBPass
        dbSuunto.DBFile = m_ImportFile
        If Not dbSuunto.OpenDB() Then
            System.Windows.MessageBox.Show("Error opening import database!", "Importing...", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            Exit Sub
        End If
        Try
        ' GasChanges is queried only if the table exists in this database.
        bHasGases = dbSuunto.TableExists("GasChanges")
        dbSuunto.LoadData(SQLstr, "Logbook")
        LogTable = dbSuunto.DBTable

        curDiveID = 0
        curCount = 0
        If m_ImportAll Then
            ' maxCount is the total reported through ImportProgress. It equals the number of rows
            ' to import, not the number of rows scanned.
            maxCount = LogTable.Rows.Count
        Else
            maxCount = m_PreviewListSel.Count
        End If
        For Each objRow In LogTable.Rows
            ' curDiveID is the row's position in the query result. It goes up for every row,
            ' whether or not the row is selected, so it stays in line with the preview indices.
            If m_PreviewListSel.Contains(curDiveID) Or m_ImportAll Then
                curDive = New Dive
                ' This number is provisional. It is replaced by the return value of AddDiveToTable
                ' when the dive is added to the table.
                AsNr = GetLastDiveNumber() + 1
                curDive.Number = AsNr
                ImportNr = curDiveID + 1
                dic.Clear()
                'main Dive
                curDive.Divedate = CType(objRow("StartTime"), Date).ToShortDateString
                ' Distance holds seconds here and is rounded to minutes. For example, 2730 gives
                ' 45.5, and Math.Round's default to-even rounding makes that 46.
                curDive.Divetime = Math.Round(objRow("Distance") / 60)
                curDive.Depth = Math.Round(objRow("d_custom9"), 1)
                curDive.Buddy = ToNormalString(objRow("t_custom8"))
                curDive.Weather = ToNormalString(objRow("t_custom11"))
                curDive.Weight = ToNothingOrDouble(objRow("d_custom5"))
                curDive.Airtemp = ToNothingOrDouble(objRow("i_custom13"))
                curDive.Watertemp = ToNothingOrDouble(objRow("i_custom14"))
                curDive.Entrytime = ToEntrytime(objRow("StartTime"))
                curDive.Surfint = ToSurfaceInterval(TimeSpan.FromSeconds(objRow("d_custom1")))
                curDive.Computer = ToNormalString(objRow("t_custom1"))
                curDive.ProfileInt = ToNothingOrInteger(objRow("i_custom4"))
                curDive.Divemaster = ToNormalString(objRow("t_custom9"))
                curDive.Boat = ToNormalString(objRow("t_custom6"))
                curDive.Comments = ToNormalString(objRow("memo"))
                curDive.VisHor = ToNormalString(objRow("t_custom10"))
                curDive.O2 = ToNumericInt(objRow("i_custom8"))
                curDive.MaxPPO2 = ToNumericDbl(objRow("d_custom6"))


                If m_SplitLoc1 Then
                    sLocs = ToNormalString(objRow("t_custom3"))
                    ' An empty string splits into one empty element, so UBound is 0 and the second
                    ' target is not touched. For "A/B" with separator "/", "A" goes to LocSel1 and
                    ' "B" goes to LocSel2. Any further parts are ignored.
                    sLocParts = Split(sLocs, m_SplitSeperator)
                    If sLocs <> "" Then
                        Select Case m_LocSel1
                            Case eLocTarget.Country
                                curDive.Country = sLocParts(0)
                            Case eLocTarget.City
                                curDive.City = sLocParts(0)
                            Case eLocTarget.Place
                                curDive.Place = sLocParts(0)
                        End Select
                    End If
                    If UBound(sLocParts) > 0 Then
                        Select Case m_LocSel2
                            Case eLocTarget.Country
                                curDive.Country = sLocParts(1)
                            Case eLocTarget.City
                                curDive.City = sLocParts(1)
                            Case eLocTarget.Place
                                curDive.Place = sLocParts(1)
                        End Select
                    End If
                Else
                    Select Case m_LocSel1
                        Case eLocTarget.Country
                            curDive.Country = ToNormalString(objRow("t_custom3"))
                        Case eLocTarget.City
                            curDive.City = ToNormalString(objRow("t_custom3"))
                        Case eLocTarget.Place
                            curDive.Place = ToNormalString(objRow("t_custom3"))
                    End Select
                End If
                If m_SplitLoc2 Then
                    sLocs = ToNormalString(objRow("t_custom4"))
                    sLocParts = Split(sLocs, m_SplitSeperator)
                    ' Unlike the first location, this assigns part 0 even when the text is empty.
                    Select Case m_LocSel3
                        Case eLocTarget.Country
                            curDive.Country = sLocParts(0)
                        Case eLocTarget.City
                            curDive.City = sLocParts(0)
                        Case eLocTarget.Place
                            curDive.Place = sLocParts(0)
                    End Select
                    If UBound(sLocParts) > 0 Then
                        Select Case m_LocSel4
                            Case eLocTarget.Country
                                curDive.Country = sLocParts(1)
                            Case eLocTarget.City
                                curDive.City = sLocParts(1)
                            Case eLocTarget.Place
                                curDive.Place = sLocParts(1)
                        End Select
                    End If
                Else
                    Select Case m_LocSel3
                        Case eLocTarget.Country
                            curDive.Country = ToNormalString(objRow("t_custom4"))
                        Case eLocTarget.City
                            curDive.City = ToNormalString(objRow("t_custom4"))
                        Case eLocTarget.Place
                            curDive.Place = ToNormalString(objRow("t_custom4"))
                    End Select
                End If

                ' Stored oxygen values above 100 are reduced by a fixed offset. For example,
                ' 1392672 becomes 32.
                If Not curDive.O2 Is Nothing AndAlso curDive.O2 > 100 Then curDive.O2 = curDive.O2 - 1392640
                If Not curDive.O2 Is Nothing Then
                    ' The main gas takes tank ID 0 in the dictionary, so later tanks with the same
                    ' oxygen value are skipped.
                    dic.Add(curDive.O2, 0)
                End If
                nO2 = ToNumericInt(objRow("i_custom9"))
                If nO2 > 100 Then nO2 = nO2 - 1392640
                ' Only positive, not yet seen oxygen values create a tank. i_custom9 gives tank 1
                ' and i_custom10 gives tank 2, so a duplicate mix leaves a gap in the IDs.
                If nO2 > 0 Then
                    If Not dic.ContainsKey(nO2) Then
                        Dim t As Tank = New Tank(1, "", nO2)
                        curDive.TankList.Add(t)
                        dic.Add(nO2, 1)
                    End If
                End If
                nO2 = ToNumericInt(objRow("i_custom10"))
                If nO2 > 100 Then nO2 = nO2 - 1392640
                If nO2 > 0 Then
                    If Not dic.ContainsKey(nO2) Then
                        Dim t As Tank = New Tank(2, "", nO2)
                        curDive.TankList.Add(t)
                        dic.Add(nO2, 2)
                    End If
                End If
                ' Pressures are stored scaled by 1000. For example, 200000 becomes 200.
                curDive.PresS = Math.Round(objRow("d_custom13") / 1000)
                curDive.PresE = Math.Round(objRow("d_custom14") / 1000)
                curDive.PresW = Math.Round(objRow("d_custom12") / 1000)
                ' When i_custom6 is 0, the size is taken as is. Otherwise it is converted by
                ' ToLiter using the working pressure, so PresW must be set before this line.
                If objRow("i_custom6") = 0 Then
                    curDive.Tanksize = ToNothingOrDouble(objRow("d_custom11"))
                Else
                    curDive.Tanksize = ToLiter(objRow("d_custom11"), curDive.PresW)
                End If

                If bHasGases Then
                    sSQL = "SELECT * FROM GasChanges WHERE LogID = " & objRow("ItemID")
                    dbSuunto.LoadData(sSQL, "GasChanges")
                    ' When gas-change rows exist, they replace the tank data above. Row 0 becomes
                    ' the main gas and pressures, and rows 1 onward become tanks with IDs 1, 2 and
                    ' so on, numbered by row index.
                    If dbSuunto.DBTable.Rows.Count > 0 Then
                        curDive.O2 = ToNumericDbl(dbSuunto.DBTable.Rows(0)("Oxygenmix"))
                        curDive.He = ToNumericDbl(dbSuunto.DBTable.Rows(0)("Heliummix"))
                        curDive.PresS = Math.Round(dbSuunto.DBTable.Rows(0)("StartPressure") / 1000)
                        curDive.PresE = Math.Round(dbSuunto.DBTable.Rows(0)("EndPressure") / 1000)
                        curDive.PresW = Math.Round(dbSuunto.DBTable.Rows(0)("WorkPressure") / 1000)
                        If dbSuunto.DBTable.Rows(0)("CylinderUnits") = 0 Then
                            curDive.Tanksize = ToNothingOrDouble(dbSuunto.DBTable.Rows(0)("CylinderSize"))
                        Else
                            curDive.Tanksize = ToLiter(ToNumericDbl(dbSuunto.DBTable.Rows(0)("CylinderSize")), curDive.PresW)
                        End If
                        curDive.TankList.Clear()
                        ' The dictionary is rebuilt so that bookmark lookups match the new tank
                        ' list. The first tank that has a given oxygen value keeps the mapping.
                        dic.Clear()
                        If Not curDive.O2 Is Nothing Then dic.Add(curDive.O2, 0)
                        For i = 1 To dbSuunto.DBTable.Rows.Count - 1
                            Dim t As New Tank(i, "", ToNumericSng(dbSuunto.DBTable.Rows(i)("Oxygenmix")), ToNumericSng(dbSuunto.DBTable.Rows(i)("Heliummix")))
                            t.PresS = Math.Round(dbSuunto.DBTable.Rows(i)("StartPressure") / 1000)
                            t.PresE = Math.Round(dbSuunto.DBTable.Rows(i)("EndPressure") / 1000)
                            t.PresW = Math.Round(dbSuunto.DBTable.Rows(i)("WorkPressure") / 1000)
                            If dbSuunto.DBTable.Rows(i)("CylinderUnits") = 0 Then
                                t.Tanksize = ToNothingOrDouble(dbSuunto.DBTable.Rows(i)("CylinderSize"))
                            Else
                                t.Tanksize = ToLiter(dbSuunto.DBTable.Rows(i)("CylinderSize"), t.PresW)
                            End If
                            curDive.TankList.Add(t)
                            If Not dic.ContainsKey(t.O2) Then
                                dic.Add(t.O2, t.ID)
                            End If
                        Next i
                    End If
                End If

                sSQL = String.Format("SELECT * FROM TrackPoints WHERE LogID={0} ORDER BY SampleTime", objRow("ItemID"))
                dbSuunto.LoadData(sSQL, "Profile")
                ProfileTable = dbSuunto.DBTable
                ' The profile builder and all carried-over sample values are reset for each dive.
                ' lastDepth is not reset, but every sample overwrites it.
                DiveProfile.Clear()
                lastTemp = 0
                lastTankpress = 0
                bIsDeco = False
                LastSampletime = 0
                lastGasMixID = 0
                If ProfileTable.Rows.Count > 0 Then
                    For Each objSamplerow In ProfileTable.Rows
                        lastDepth = objSamplerow("Altitude")
                        ' A temperature of 0 is treated as no reading, so the last non-zero
                        ' temperature carries forward.
                        If objSamplerow("Temperature") <> 0 Then lastTemp = objSamplerow("Temperature")
                        lastTankpress = ToNumericDbl(objSamplerow("d_custom3")) / 1000
                        ' The mode is reset for every sample. A bookmark code therefore marks only
                        ' the sample that follows it, while the gas ID and the deco flag persist.
                        CurrentMode = "00000"

                        'prüfen ob gaswechsel
                        sSQL = String.Format("SELECT Type, Oxygenmix FROM Bookmarks WHERE (SampleTime BETWEEN {0} AND {1}) AND LogID = {2} ORDER BY SampleTime", LastSampletime, objSamplerow("SampleTime"), objSamplerow("LogID"))
                        ' Looks up bookmarks from the previous sample time to this one. BETWEEN is
                        ' inclusive at both ends, so a bookmark exactly on a sample time can be
                        ' read by two neighbouring samples.
                        dbSuunto.LoadData(sSQL, "Bookmarks")
                        If dbSuunto.DBTable.Rows.Count > 0 Then
                            For Each objWProw In dbSuunto.DBTable.Rows
                                ' Codes 120 and 126 set the mode string for this sample, and 126
                                ' also flags the whole dive as deco. Code 135 switches the current
                                ' gas ID, but only if its oxygen value is in the dictionary;
                                ' otherwise the previous ID is kept.
                                Select Case objWProw("Type")
                                    Case 120
                                        CurrentMode = "00100"
                                    Case 126
                                        CurrentMode = "10000"
                                        bIsDeco = True
                                    Case 135
                                        nO2 = ToNumericInt(objWProw("Oxygenmix"))
                                        If dic.ContainsKey(nO2) Then
                                            lastGasMixID = dic(nO2)
                                        End If
                                End Select
                            Next
                        End If
                        LastSampletime = objSamplerow("Sampletime")
                        ' Each sample appends depth and mode through Append1, and temperature,
                        ' tank pressure and gas ID through Append2, always in that pairing.
                        DiveProfile.Append1(lastDepth, CurrentMode)
                        DiveProfile.Append2(lastTemp, lastTankpress, lastGasMixID, 0)
                    Next
                    ' A final call with no arguments comes after the last sample, before the two
                    ' profile strings are read.
                    DiveProfile.Append1()
                    curDive.Deco = bIsDeco
                    ' The profile and the deco flag are set only when samples exist, so a dive
                    ' without samples keeps its defaults.
                    curDive.Profile = DiveProfile(1)
                    curDive.Profile2 = DiveProfile(2)
                End If

                'Add the dive to the list
                If m_AddToList Then
                    m_DiveList.Add(curDive)
                End If

                'add the dive to the table
                If m_AddToTable Then
                    ' In update mode, the ID at the head of UpdateIDs is used and then removed.
                    ' Existing records are therefore replaced in list order until the list runs
                    ' out, after which new rows are added.
                    If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                        AsNr = ImportBase.AddDiveToTable(curDive, m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        AsNr = ImportBase.AddDiveToTable(curDive, m_DiveTable)
                    End If
                End If
                curCount = curCount + 1
                RaiseEvent ImportProgress(ImportNr, AsNr, curCount, maxCount)
            End If
            curDiveID = curDiveID + 1
        Next

        Finally
            dbSuunto.CloseDB()
        End Try
    End Sub


End Class
End Namespace
