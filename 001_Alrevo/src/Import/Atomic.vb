' Imports dives from a dive-logbook database file, opened as Access when the name ends in ".mdb"
' and as SQLite otherwise. CreatePreview lists the logbooks and the dive rows, and it stores the
' dive query in SQLstr. Import runs that same query again, so CreatePreview must come first, and
' the positions in m_PreviewListSel line up with the preview rows. For each selected row, Import
' builds a Logbook.Dive from the dive columns, the linked List items, the gas mixes and the track
' points. It then adds the dive to the list or table and raises ImportProgress.
Namespace Alrevo.Import
Public Class Atomic
    Inherits ImportBase
    Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
    Public Event ImportError(ErrorMessage As String)

    ''' <summary>
    ''' Dive query set by CreatePreview and reused unchanged by Import, so both see the same rows in
    ''' the same DiveNumber order.
    ''' </summary>
    Private SQLstr As String

    Public Sub New()
        m_DefaultPath = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\AtomicsAquatics\Cobalt-Logbook"
    End Sub

    Public Overrides Sub CreatePreview()
        ' -1 is the "All Logbooks" sentinel, so no UserId filter is applied.
        CreatePreview(-1)
    End Sub

    Public Overloads Sub CreatePreview(ByVal LogbookID As Integer)
        Dim db As New DBConn
        Dim DataRow As DataRow
        Dim CurItem As String

        ClearPreview()

        ' The extension check ignores case, and any file that is not ".mdb" is treated as SQLite.
        If m_ImportFile.ToLower.EndsWith(".mdb") Then
            db.DBType = DBConn.DBTypes.AccessDB
        Else
            db.DBType = DBConn.DBTypes.SQLiteDB
        End If
        db.DBFile = m_ImportFile

        If Not db.OpenDB() Then
            RaiseEvent ImportError("Error opening import database!")
            Exit Sub
        End If

        Try
            db.LoadData("SELECT Id, UName FROM UserProfile", "Logbook")
            ' The first entry carries id -1, matching the sentinel that CreatePreview(LogbookID)
            ' treats as unfiltered.
            m_LogbookList.Add(New ImportBase.ImportLogbook("All Logbooks", -1))

            For Each DataRow In db.DBTable.Rows
                CurItem = Converter.Format.ToNormalString(DataRow("UName"))
                m_LogbookList.Add(New ImportBase.ImportLogbook(CurItem, Converter.Format.ToNumericInt(DataRow("Id"))))
            Next

            If LogbookID = -1 Then
                SQLstr = "SELECT * FROM Dive ORDER BY DiveNumber"
            Else
                SQLstr = String.Format("SELECT * FROM Dive WHERE UserId={0} ORDER BY DiveNumber", LogbookID)
            End If
            db.LoadData(SQLstr, "Logbook")
            For Each DataRow In db.DBTable.Rows
                ' Each preview line reads as DiveNumber, a dash, then the short start date, for
                ' example "12 - 05.03.2019".
                m_PreviewList.Add(DataRow("DiveNumber").ToString & " - " & CDate(DataRow("DiveStartTime")).ToShortDateString)
            Next
        Catch ex As Exception
            ' Errors are only reported through the event; execution still reaches CloseDB below.
            RaiseEvent ImportError(ex.Message)
        End Try

        db.CloseDB()
    End Sub

    Public Overrides Sub [Import]()
        'db-field
        Dim DiveId As Integer

        'locals
        Dim db As New DBConn
        Dim tbl As DataTable
        Dim row As DataRow
        Dim SubRow As DataRow
        Dim DiveNr As Integer
        Dim ImportNr As Integer
        Dim DiveAsNr As Integer
        Dim ImportCount As Integer
        Dim ImportAll As Integer
        Dim dive As Logbook.Dive
        Dim builder As New Logbook.ProfileBuilder
        Dim Temp As Double
        Dim Prof As Double
        Dim Pres As Double
        Dim TOTu As Double
        Dim Sat As Double
        Dim GasMixId As Integer
        Dim Tank As Logbook.Tank
        Dim TankId As Integer
        Dim Ref As Double

        Dim TankList As New Dictionary(Of Integer, Logbook.Tank)
        Dim GasMixUsed As New Dictionary(Of Integer, Logbook.Tank)

        If m_ImportFile.ToLower.EndsWith(".mdb") Then
            db.DBType = DBConn.DBTypes.AccessDB
        Else
            db.DBType = DBConn.DBTypes.SQLiteDB
        End If
        db.DBFile = m_ImportFile

        If Not db.OpenDB() Then
            ' Unlike CreatePreview, an open failure here shows a message box instead of raising
            ' ImportError.
            System.Windows.MessageBox.Show("Error opening import database!", "Importing...", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand)
            Exit Sub
        End If

        Try
        db.LoadData(SQLstr, "Logbook")
        tbl = db.DBTable

        DiveNr = 0
        ImportCount = 0
        If m_ImportAll Then
            ' Total used only for the progress event: every row when importing all, otherwise the
            ' number of selected preview entries.
            ImportAll = tbl.Rows.Count
        Else
            ImportAll = m_PreviewListSel.Count
        End If

        For Each row In tbl.Rows
            ' DiveNr is the zero-based row position, which matches the preview index because the
            ' query and ordering are identical.
            If m_PreviewListSel.Contains(DiveNr) Or m_ImportAll Then
                dive = New Logbook.Dive
                ' The new dive is numbered after the highest existing dive number.
                DiveAsNr = GetLastDiveNumber() + 1
                dive.Number = DiveAsNr
                dive.Computer = "Cobalt"

                DiveId = Converter.Format.ToNumericInt(row("Id"))
                ImportNr = Converter.Format.ToNumericInt(row("DiveNumber"))
                ' Surface pressure is subtracted from every pressure reading before dividing by
                ' 100, so MaxDepthPressure 2013 with Ref 1013 gives (2013-1013)/100 = 10.
                Ref = Converter.Format.ToNumericDbl(row("SurfacePressure"))

                dive.Divedate = CDate(Converter.Format.ToDateString(row("DiveStartTime")))
                dive.Entrytime = Converter.Format.ToEntrytime(row("DiveStartTime"))
                dive.Surfint = Converter.Format.ToSurfaceInterval(New System.TimeSpan(Converter.Format.ToNumericInt(row("SurfHours")), Converter.Format.ToNumericInt(row("SurfMinutes")), 0))
                dive.Divetime = Converter.Format.ToNumericInt(row("DiveMinutes"))
                dive.Airtemp = Calculations.Units.ToCelsius(Converter.Format.ToNumericSng(row("Temperature")))
                dive.CNS = Converter.Format.ToNumericInt(row("CNS"))
                dive.ProfileInt = Converter.Format.ToNumericInt(row("LogPeriod"))
                dive.Depth = (Converter.Format.ToNumericDbl(row("MaxDepthPressure")) - Ref) / 100

                ' Comment text comes from the List entry of Type 5 for this dive.
                dive.Comments = Converter.Format.ToNormalString(db.SQLScalar("SELECT FIRST(Data) as Comments FROM List WHERE Type=5 AND DiveId=" & DiveId.ToString, -1))

                ' Get Location, Place, Weather, Visibility and Buddy data
                db.LoadData("SELECT Items.Type, List.Data FROM List INNER JOIN Items ON List.Id = Items.Value1 WHERE Items.DiveId=" & DiveId.ToString, "Logbook")
                For Each SubRow In db.DBTable.Rows
                    Select Case Converter.Format.ToNumericInt(SubRow("Type"))
                        Case 0
                            AssignLocation(dive, Converter.Format.ToNormalString(SubRow("Data")))
                        Case 1
                            dive.Place = Converter.Format.ToNormalString(SubRow("Data"))
                        Case 2
                            dive.Weather = Converter.Format.ToNormalString(SubRow("Data"))
                        Case 3
                            dive.VisHor = Converter.Format.ToNormalString(SubRow("Data"))
                        Case 4
                            dive.Buddy = Converter.Format.ToNormalString(SubRow("Data"))
                    End Select
                Next

                ' TankList is rebuilt per dive and keyed by gas mix number; a repeated number
                ' keeps the first row.
                TankList.Clear()
                db.LoadData("SELECT * FROM GasMixes WHERE DiveID=" & DiveId.ToString, "Logbook")
                For Each SubRow In db.DBTable.Rows
                    GasMixId = Converter.Format.ToNumericInt(SubRow("GasMixNumber"))
                    Tank = New Logbook.Tank(GasMixId, "", Converter.Format.ToNumericSng(SubRow("FO2")), Converter.Format.ToNumericSng(SubRow("FHe")))
                    ' The PO2 limit is stored in tenths, so 14 becomes 1.4.
                    Tank.MaxPPO2 = Converter.Format.ToNumericSng(SubRow("PO2Limit")) / 10
                    Tank.PresS = Calculations.Units.ToBar(Converter.Format.ToNumericSng(SubRow("StartingPressure")))
                    Tank.PresE = Calculations.Units.ToBar(Converter.Format.ToNumericSng(SubRow("EndingPressure")))
                    Tank.PresW = Calculations.Units.ToBar(Converter.Format.ToNumericSng(SubRow("TankPressure")))

                    ' With no working pressure, TankSize is only divided by 10; otherwise ToLiter
                    ' converts it using the working pressure.
                    If Tank.PresW = 0 Then
                        Tank.Tanksize = Converter.Format.ToNumericSng(SubRow("TankSize")) / 10
                    Else
                        Tank.Tanksize = Calculations.Units.ToLiter(Converter.Format.ToNumericSng(SubRow("TankSize")), CSng(Tank.PresW))
                    End If
                    If Not TankList.ContainsKey(GasMixId) Then TankList.Add(GasMixId, Tank)
                Next

                ' GasMixUsed records mixes in the order they first appear in the track points.
                GasMixUsed.Clear()
                builder.Clear()

                builder.Interval = dive.ProfileInt
                db.LoadData(String.Format("SELECT * FROM TrackPoints WHERE DiveId={0} ORDER BY runtime", DiveId), "Profile")
                For Each SubRow In db.DBTable.Rows
                    Prof = Converter.Format.ToNumericDbl(SubRow("DepthPressure")) - Ref
                    Prof /= 100
                    Temp = Calculations.Units.ToCelsius(Converter.Format.ToNumericSng(SubRow("Temperature")))
                    Pres = Calculations.Units.ToBar(Converter.Format.ToNumericSng(SubRow("GasPressure")))
                    TOTu = Converter.Format.ToNumericDbl(SubRow("TOTU"))
                    Sat = Converter.Format.ToNumericDbl(SubRow("Sat"))

                    GasMixId = Converter.Format.ToNumericInt(SubRow("GasMix"))
                    If TankList.ContainsKey(GasMixId) Then
                        If Not GasMixUsed.ContainsKey(GasMixId) Then
                            GasMixUsed.Add(GasMixId, TankList(GasMixId))
                            ' The ID is set on the same Tank object held in TankList, numbering
                            ' used tanks 0, 1, 2. For example, mix 3 used first gets 0 and mix 1
                            ' used later gets 1.
                            GasMixUsed(GasMixId).ID = GasMixUsed.Count - 1
                        End If
                    End If

                    If GasMixUsed.ContainsKey(GasMixId) Then
                        TankId = GasMixUsed(GasMixId).ID
                    Else
                        ' Samples whose mix has no GasMixes row are charged to tank 0.
                        TankId = 0
                    End If

                    ' Each sample feeds profile channels 1, 2, 4 and 5; the zeros fill slots this
                    ' source does not provide.
                    builder.Append1(Prof)
                    builder.Append2(Temp, Pres, TankId, 0)
                    builder.Append4(CInt(Sat))
                    builder.Append5(0, 0, 0, TOTu, 0, 0)
                Next
                ' CalcValues must run before MinTemp and the channel profiles are read.
                builder.CalcValues()

                dive.Watertemp = builder.MinTemp(True)
                dive.Profile = builder(1)
                dive.Profile2 = builder(2)
                dive.Profile4 = builder(4)
                dive.Profile5 = builder(5)
                ' The first-used tank (ID 0) fills the dive's own gas and pressure fields, and the
                ' others go to TankList. If no mix was matched, those fields keep their defaults.
                If GasMixUsed.Count > 0 Then
                    dive.TankList.Clear()
                    For Each pair As KeyValuePair(Of Integer, Logbook.Tank) In GasMixUsed
                        If pair.Value.ID = 0 Then
                            dive.O2 = pair.Value.O2
                            dive.He = pair.Value.He
                            dive.MaxPPO2 = pair.Value.MaxPPO2
                            dive.PresS = pair.Value.PresS
                            dive.PresE = pair.Value.PresE
                            dive.PresW = pair.Value.PresW
                            dive.Tanksize = pair.Value.Tanksize
                        Else
                            dive.TankList.Add(pair.Value)
                        End If
                    Next
                End If

                If m_AddToList Then
                    m_DiveList.Add(dive)
                End If

                If m_AddToTable Then
                    ' UpdateIDs is consumed front to back, one entry per imported dive, to
                    ' overwrite existing rows. Once it is empty, dives are appended, and DiveAsNr
                    ' takes the number the table returns.
                    If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                        DiveAsNr = AddDiveToTable(dive, m_DiveTable, UpdateIDs.Item(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        DiveAsNr = AddDiveToTable(dive, m_DiveTable)
                    End If
                End If

                ImportCount += 1
                RaiseEvent ImportProgress(ImportNr, DiveAsNr, ImportCount, ImportAll)
            End If
            ' The position advances for every row, selected or not, to stay aligned with the
            ' preview indices.
            DiveNr += 1
        Next

        Finally
        ' There is no Catch here, so errors propagate to the caller after the database is closed.
        db.CloseDB()
        End Try
    End Sub

End Class
End Namespace
