' Imports dives from a SQLite database whose divedata table holds one row per dive, with related
' sites, locations, buddies, gas mixes and profile samples in further tables keyed by SITEID,
' LOCID and DIVEID. CreatePreview lists each dive's start date and time, and Import walks the same
' rows in the same STARTTIME order, so a selected preview index is the dive's row index. Start and
' end times are seconds added to a fixed start date. Each imported dive is filled from these
' tables, optionally added to m_DiveList and m_DiveTable, and reported through ImportProgress.
Imports System.Data.SQLite
Imports Alrevo.Logbook
Imports Alrevo.Converter

Namespace Alrevo.Import
Public Class Hollis
    Inherits ImportBase

    Public Sub New()
        ' The default location is a folder under the user's My Documents.
        m_DefaultPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Hollis\DiveExplorer\data"
    End Sub

#Region " Preview "
    Public Overrides Sub CreatePreview()
        Dim dbCon As New DBConn
        Dim row As System.Data.DataRow
        Dim divedate As Date
        Dim startDate As New Date(1991, 12, 31)

        ClearPreview()
        dbCon.DBType = DBConn.DBTypes.SQLiteDB
        dbCon.DBFile = m_ImportFile
        ' A failed open is reported through ImportError, leaving the preview empty.
        If dbCon.OpenDB = False Then
            RaiseEvent ImportError("Error opening import database!")
            Exit Sub
        End If
        ' Sorting by STARTTIME here and in Import keeps preview indices aligned with Import's
        ' St_RowNr.
        Dim sqlQuery As String = "SELECT DIVEDATE, STARTTIME FROM divedata ORDER BY STARTTIME"
        dbCon.LoadData(sqlQuery, "Logbook")

        For Each row In dbCon.DBTable.Rows
            divedate = startDate.AddSeconds(ToNumericDbl(row.Item("STARTTIME")))
            m_PreviewList.Add(divedate.ToShortDateString & " - " & divedate.ToShortTimeString)
        Next

        dbCon.CloseDB()
    End Sub

#End Region

#Region " Import "
    Public Delegate Sub ImportProgressEventHandler(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
    Public Event ImportProgress As ImportProgressEventHandler
    Public Delegate Sub ImportErrorEventHandler(ByVal ErrorMessage As String)
    Public Event ImportError As ImportErrorEventHandler

    Public Overrides Sub Import()
        Dim ImportNr As Integer
        Dim ObtavanNr As Integer
        Dim TotalNr As Integer
        Dim Count As Integer
        Dim dbCon As New DBConn
        Dim row As System.Data.DataRow
        Dim rowSt As DataRow
        Dim st As DataTable
        Dim sqlQuery As String
        Dim St_RowNr As Integer
        Dim obtaVan As Dive
        Dim profileBuilder1 As New ProfileBuilder
        Dim startDate As New Date(1991, 12, 31)
        Dim divedate As DateTime
        Dim divetime As TimeSpan
        Dim actValue As Double
        Dim tankList As New Dictionary(Of Integer, Tank)
        Dim gasTank As Tank
        Dim profileTank As Integer

        dbCon.DBType = DBConn.DBTypes.SQLiteDB
        dbCon.DBFile = m_ImportFile
        If dbCon.OpenDB = False Then
            ' Here a failed open shows a message box rather than raising ImportError.
            System.Windows.MessageBox.Show("Error opening SQLite database!", "Converting...", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            Exit Sub
        End If

        Try
        sqlQuery = "SELECT * FROM divedata ORDER BY STARTTIME"
        dbCon.LoadData(sqlQuery, "Logbook")
        ' The logbook rows are held in st because the per-dive lookups below call LoadData again
        ' and read dbCon.DBTable.
        st = dbCon.DBTable

        St_RowNr = 0
        Count = 0
        If m_ImportAll = True Then
            TotalNr = dbCon.DBTable.Rows.Count
        Else
            TotalNr = m_PreviewListSel.Count
        End If

        For Each row In st.Rows
            If (m_PreviewListSel.Contains(St_RowNr) Or m_ImportAll = True) Then
                ' Dive logbook entry
                obtaVan = New Dive
                ObtavanNr = GetLastDiveNumber() + 1
                obtaVan.Number = ObtavanNr
                ' ImportNr is the dive's 1-based row position in the STARTTIME order.
                ImportNr = St_RowNr + 1
                obtaVan.Computer = "Hollis Explorer"

                ' Divedate
                divedate = startDate.AddSeconds(ToNumericDbl(row.Item("STARTTIME")))
                ' The dive time is ENDTIME minus STARTTIME in seconds, rounded to whole minutes,
                ' so 2700 seconds gives 45.
                divetime = TimeSpan.FromSeconds(ToNumericDbl(row.Item("ENDTIME")) - ToNumericDbl(row.Item("STARTTIME")))
                obtaVan.Divedate = ToDateWithoutTime(divedate)
                ' Entrytime
                obtaVan.Entrytime = ToEntrytime(divedate)
                ' Divetime
                obtaVan.Divetime = Math.Round(divetime.TotalMinutes)

                ' Tauchtiefe
                obtaVan.Depth = ToNumericDbl(row.Item("MAXDEPTH"))
                obtaVan.ProfileInt = ToNumericInt(row.Item("INTERVAL"))
                obtaVan.Comments = ToNormalString(row.Item("MEMO"))
                obtaVan.CNS = ToNumericDbl(row.Item("DCNS"))
                obtaVan.SupplyType = eSupplyType.CCR
                obtaVan.PresS = ToNumericInt(row.Item("HPCYLINDER1"))

                ' Divesite & city & country
                sqlQuery = "SELECT * FROM divesites WHERE SITEID = " & row.Item("SITEID").ToString
                dbCon.LoadData(sqlQuery, "Site")
                ' Site and location fields are taken only when the lookup returns exactly one row.
                If dbCon.DBTable.Rows.Count = 1 Then
                    rowSt = dbCon.DBTable.Rows(0)
                    obtaVan.Place = ToNormalString(rowSt.Item("DIVESITE"))
                End If
                sqlQuery = "SELECT * FROM locations WHERE LOCID = " & row.Item("LOCID").ToString
                dbCon.LoadData(sqlQuery, "Location")
                If dbCon.DBTable.Rows.Count = 1 Then
                    rowSt = dbCon.DBTable.Rows(0)
                    obtaVan.City = ToNormalString(rowSt.Item("CITY"))
                    obtaVan.Country = ToNormalString(rowSt.Item("COUNTRY"))
                    ' Geo data
                    Dim LAT As Double = ToComma(rowSt.Item("LATTITUTE"))
                    Dim LON As Double = ToComma(rowSt.Item("LOGITUDE"))
                    ' Coordinates are passed on only when both are non-zero and a site name was
                    ' found.
                    If LAT <> 0 AndAlso LON <> 0 AndAlso obtaVan.Place <> "" Then
                        ParseLatLon(obtaVan, LAT, LON, True)
                    End If
                End If

                ' Buddy
                Dim buddy As String = ""
                sqlQuery = "SELECT * FROM buddies WHERE DIVEID = " & row.Item("DIVEID").ToString
                dbCon.LoadData(sqlQuery, "Buddies")
                For Each rowSt In dbCon.DBTable.Rows
                    ' Each buddy's name is looked up in userinfo, with -1 passed to SQLScalar, and
                    ' appended with ", "; TrimEnd then strips trailing commas and spaces.
                    buddy = buddy & dbCon.SQLScalar("SELECT NAME FROM userinfo WHERE USERID = " & rowSt.Item("USERID").ToString, -1) & ", "
                Next
                obtaVan.Buddy = buddy.TrimEnd(", ".ToCharArray)

                ' Gas info
                tankList.Clear()
                sqlQuery = "SELECT * FROM gasinfo WHERE DIVEID = " & row.Item("DIVEID").ToString & " AND ACTIVE = 1 ORDER BY GASID"
                dbCon.LoadData(sqlQuery, "Gas")
                ' Active gases, ordered by GASID, get keys 0, 1, 2… by position, and the profile's
                ' GASID values are looked up against these keys; O2 is whatever He and N2 leave,
                ' so He 35 and N2 44 give O2 21.
                For Each rowSt In dbCon.DBTable.Rows
                    gasTank = New Tank
                    gasTank.ID = tankList.Count
                    gasTank.He = ToNumericDbl(rowSt.Item("HE"))
                    gasTank.O2 = 100 - gasTank.He - ToNumericDbl(rowSt.Item("N2"))
                    tankList.Add(gasTank.ID, gasTank)
                Next

                ' Profile data
                profileBuilder1.Clear()
                profileBuilder1.Interval = obtaVan.ProfileInt
                sqlQuery = "SELECT * FROM divedetails WHERE DIVEID = " & row.Item("DIVEID").ToString & " ORDER BY RECID"
                dbCon.LoadData(sqlQuery, "Profile")
                For Each rowSt In dbCon.DBTable.Rows
                    actValue = ToNumericDbl(rowSt.Item("CEILING"))
                    ' Ceiling values above 999 are stored as 0.
                    If actValue > 999 Then actValue = 0 ' HH workaround
                    profileTank = ToNumericInt(rowSt.Item("GASID"))
                    If tankList.ContainsKey(profileTank) Then
                        gasTank = tankList.Item(profileTank)
                        ' The sample's gas is mapped to the dive's own tank ID by its O2/He mix; a
                        ' GASID without a matching gas becomes tank 0.
                        profileTank = GetTankID(obtaVan, gasTank.O2, gasTank.He, True)
                    Else
                        profileTank = 0
                    End If
                    profileBuilder1.Append1(ToNumericDbl(rowSt.Item("DEPTH")))
                    profileBuilder1.Append2(ToNumericDbl(rowSt.Item("TEMPERATURE")), ToNumericDbl(rowSt.Item("HP")), profileTank, 0)
                    profileBuilder1.Append4(0, 0, actValue)
                    ' RESERVED and SETPOINT are stored in hundredths, so a SETPOINT of 130 becomes
                    ' 1.3.
                    profileBuilder1.Append5(ToNumericInt(rowSt.Item("RESERVED")) / 100, Nothing, Nothing, Nothing, Nothing, ToNumericDbl(rowSt.Item("SETPOINT")) / 100)
                Next
                obtaVan.Profile = profileBuilder1(1)
                ' Profiles 2, 4 and 5 are set only when they hold data, while profile 1 is set for
                ' every dive.
                If profileBuilder1.IsEmptyProfile(2) = False Then obtaVan.Profile2 = profileBuilder1(2)
                If profileBuilder1.IsEmptyProfile(4) = False Then obtaVan.Profile4 = profileBuilder1(4)
                If profileBuilder1.IsEmptyProfile(5) = False Then obtaVan.Profile5 = profileBuilder1(5)

                ' Add to list
                If m_AddToList = True Then
                    m_DiveList.Add(obtaVan)
                End If

                ' Add to table
                If m_AddToTable = True Then
                    ' Queued UpdateIDs are consumed in order, one per imported dive, so existing
                    ' entries are updated before new ones are appended.
                    If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                        ObtavanNr = AddDiveToTable(obtaVan, m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        ObtavanNr = AddDiveToTable(obtaVan, m_DiveTable)
                    End If
                End If

                Count += 1
                ' When the dive went into the table, ObtavanNr is the number returned from there.
                ' Otherwise it is the one computed above.
                RaiseEvent ImportProgress(ImportNr, ObtavanNr, Count, TotalNr)
            End If
            ' St_RowNr counts every row, imported or not, so it matches the preview index.
            St_RowNr += 1
        Next

        Finally
            ' The database is closed even if reading a dive throws.
            dbCon.CloseDB()
        End Try
    End Sub

#End Region
End Class
End Namespace
