' Imports selected dives from a SQL Server database into an Access logbook file through a
' four-page wizard, and can also copy sites, divers, equipment, trips and organisms. Page 1 sets
' up and reads the source connection and fills ListBox1 with one line per dive. Page 2 picks dives
' and page 3 sets options. Finish copies the choices into fields and starts BWorker, whose DoWork
' runs Import off the UI thread. Import matches the selected list indices to rows of the same
' ordered Dives query, converts units when imperial is chosen, rebuilds the depth profile at a
' fixed interval and writes through DBConn. Progress text comes back through ReportProgress, and
' the strProt log is shown once the worker completes.
Imports Microsoft.Win32
Imports System.ComponentModel

Public Class Form1

    ' Classen
    Dim SbDB As New DBConn
    Dim ImpConv As New ImperialConvert
    ''' <summary>
    ''' One builder serves every dive. Import calls Clear before building each dive's profile and
    ''' reads the finished strings through Profile(1), Profile(2) and Profile(4).
    ''' </summary>
    Dim Profile As New Logbook.ProfileBuilder

    ' Logbook
    Private Server As String
    ''' <summary>
    ''' Path of the target Access logbook. It is copied from txtAlreVo on the last wizard step, so
    ''' Import reads it from this field rather than from the text box while it runs on the worker
    ''' thread.
    ''' </summary>
    Private Logfile As String

    ' Verwaltung
    Private Bild As Integer
    ''' <summary>
    ''' Starts True, and while it stays True neither of Import's ten-dive limit checks fires.
    ''' </summary>
    Private IsRegistered As Boolean = True
    ''' <summary>
    ''' Import writes its log here one line per dive, and BWorker_RunWorkerCompleted copies it into
    ''' txtProt. Import resets it to an empty string at the start of each run.
    ''' </summary>
    Private strProt As String
    Private ToImport As Integer

    ' Background worker
    Private WithEvents BWorker As New BackgroundWorker
    ''' <summary>
    ''' Zero-based indices of the ListBox1 rows chosen on page 2, filled when moving to page 3.
    ''' Import compares them with row indices of its own Dives query. Both queries must therefore
    ''' keep the same ORDER BY DiveDiver, DiveNumber so that an index names the same dive.
    ''' </summary>
    Private SelList As New List(Of Integer)
    ''' <summary>
    ''' These import options are copied from the check boxes on Finish, just before the worker
    ''' starts, so Import reads these fields instead of the controls.
    ''' </summary>
    Private ImpPlace As Boolean
    Private ImpBuddy As Boolean
    Private ImpEquipment As Boolean
    Private ImpTrip As Boolean
    Private ImpFish As Boolean
    Private ImpPic As Boolean


    ''' <summary>
    ''' Shows page 1 and fills the logbook path and connection fields. With at least two
    ''' command-line arguments, the second is compared with a fixed token. On a match, the first
    ''' argument becomes the logbook path, the picker controls are hidden and the form stays on top.
    ''' On a mismatch, the controls stay visible and the path box is left as it was. With fewer
    ''' arguments, the path comes from the registry.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Bild is the wizard page number, 1 to 4. btnNext_Click raises it and btnBack_Click lowers
        ' it.
        Bild = 1

        ' Somit ist immer Panel1 (Seite 1) im Vordergrund
        Panel1.BringToFront()

        ' Background worker
        BWorker.WorkerReportsProgress = True

        ' Commad Line Args
        Dim CmdLArgs As String() = System.Environment.GetCommandLineArgs
        ' Index 0 is the program path, so UBound > 1 means at least two arguments, which the
        ' token check below needs. With fewer, the registry default below is loaded.
        If UBound(CmdLArgs) > 1 Then

            ' Any exception in the argument handling is swallowed, so a bad argument does not stop
            ' the form from loading.
            Try
                If CmdLArgs(2) = "w4bMFu5MoR" Then

                    txtAlreVo.Text = CmdLArgs(1)
                    txtAlreVo.Visible = False
                    Label3.Visible = False
                    Label8.Visible = False
                    btnBrowse2.Visible = False

                    ' Always ontop
                    Me.TopMost = True
                Else
                    txtAlreVo.Visible = True
                    Label3.Visible = True
                    Label8.Visible = True
                    btnBrowse2.Visible = True

                    ' Always ontop
                    Me.TopMost = False
                End If
            Catch ex As Exception
            End Try

        Else
            ' Registry.GetValue returns the given default when the value is absent and Nothing
            ' when the key is absent. CStr turns Nothing into an empty string, so the box is empty
            ' in both cases.
            txtAlreVo.Text = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\Alrevo\Alrevo60\Start", "History01", ""))
        End If

        ' Standard der Datenbank
        cmbServer.Text = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\Scubase\General", "Server", ""))
        ' Both boxes get the last stored server and database, which btnRead_Click later uses to
        ' configure SbDB.
        cmbDatabase.Text = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\Scubase\General", "Database", ""))

    End Sub

    ''' <summary>
    ''' Runs on the BackgroundWorker thread. It opens the target logbook and loads its Logbook table
    ''' into a DataSet. For each dive whose row index is in SelList, it builds a Logbook row from
    ''' the source Dives row, its site, its picture file names and its profile series, then reports
    ''' progress. All dive rows are written by one UpdateData call, followed by the picture inserts.
    ''' Optional blocks then copy whole source tables, each saved with its own UpdateData.
    ''' </summary>
    Private Sub Import()

        On Error GoTo ErrorHandler

        ' Deklarationen
        Dim ProfilSec As Integer
        Dim ActualProfilTime As Integer
        Dim Adapter As OleDb.OleDbDataAdapter
        Dim TargetDB As DBConn
        Dim LogbookID As Integer
        Dim LogbookNumber As Integer = 0
        Dim ds As DataSet
        Dim dr As DataRow
        Dim ImportedDives As Integer = 0
        Dim IntCount As Integer
        Dim ProfCount As Integer
        Dim DiveCount As Integer
        ' ErrorHandler raises this for every error 5, and the count is reported as ignored columns
        ' after the dive loop.
        Dim SkipedDives As Integer = 0
        Dim dt As DataTable
        Dim sProfile As Single
        Dim sBaseline As Single
        Dim BaseLineDate As Integer
        Dim LastBaseline As Boolean
        Dim dtb As DataTable
        Dim sTemp As Single
        Dim LastTemp As Boolean
        Dim dtt As DataTable
        Dim sTank As Single
        Dim TempDate As Integer
        Dim TankDate As Integer
        Dim DepthDate As Integer
        Dim NDLDate As Integer
        Dim dtp As DataTable
        Dim LastTank As Boolean
        Dim dtd As DataTable
        Dim sDepth As Single
        Dim LastDepth As Boolean
        Dim dtn As DataTable
        Dim sNDL As Single
        Dim LastNDL As Boolean
        Dim dtx As DataTable
        Dim dr0 As DataRow
        Dim gas() As String
        Dim gasobj As String
        Dim dr1 As DataRow
        Dim key As String
        Dim ergstr As String
        Dim strLog As String
        Dim PictureID As Integer
        Dim PicSQL As New List(Of String)

        ' Fortschrittsanzeige
        ergstr = "%1 of %2 Dive(s) Imported."

        ' Open Diving Log logbook file
        TargetDB = New DBConn

        ' Deklarationen
        key = ""
        ' DiveCount counts the dives added in this run and drives the ten-dive limit inside the
        ' loop.
        DiveCount = 0
        strProt = ""

        ' Open Logbook
        TargetDB.DBType = DBConn.DBTypes.AccessDB
        ' The target is always an Access file named by Logfile. If it will not open, Import stops
        ' here and RunWorkerCompleted still shows whatever strProt holds.
        TargetDB.DBFile = Logfile
        If Not TargetDB.OpenDB Then
            MsgBox("Error open Diving Log logbook file.", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If
        ' GetNextID supplies the first free ID of each table. LogbookID and PictureID then rise by
        ' one per added row, so IDs within a run are consecutive.
        LogbookID = CInt(TargetDB.GetNextID("Logbook"))
        PictureID = CInt(TargetDB.GetNextID("Pictures"))

        ' Rows come ordered by Number, so the last row holds the highest number, which seeds
        ' LogbookNumber for continued numbering. With an empty logbook numbering starts from 0, so
        ' the first imported dive becomes 1. The adapter is kept because UpdateData needs the
        ' adapter that filled this table.
        TargetDB.LoadData("SELECT * FROM Logbook ORDER BY Number", "Logbook")
        ds = TargetDB.DBDataSet
        Adapter = TargetDB.DBDataAdapterOle

        ' Choose last numbers
        If TargetDB.DBTable.Rows.Count > 0 Then LogbookNumber = CInt(TargetDB.DBTable.Rows(TargetDB.DBTable.Rows.Count - 1).Item("Number"))

        ' The %1 placeholder is replaced with DiveCount whenever the limit message is shown.
        key = "No Diving Log licence found on this computer. There are %1"
        key += " dives in the logbook, but you can import in the demo version only 10 dives." & vbCrLf & vbCrLf
        key += "Please go to www.vendor-site.example to obtain a licence or delete some dives from the logbook."

        If DiveCount >= 10 And Not (IsRegistered) Then
            MessageBox.Show(Replace(key, "%1", CStr(DiveCount)), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else

            ' Open Database
            If SbDB.OpenDB Then

                '########################## DIVES ##########################

                If SbDB.LoadData("SELECT * FROM Dives ORDER BY DiveDiver, DiveNumber", "Dives") Then

                    ' dt holds every source dive in the same order as ListBox1. IntCount is
                    ' therefore both the row index here and the list index stored in SelList.
                    dt = SbDB.DBTable

                    ' Start the DB import
                    For IntCount = 0 To dt.Rows.Count - 1

                        ' Continue with next, if the dive is not selected
                        If SelList.Contains(IntCount) = False Then Continue For

                        ' Create new record
                        dr = ds.Tables("Logbook").NewRow
                        ' Most fields are assigned twice, first from an X-prefixed column and then
                        ' from the plain column. When a column does not exist, DataRow.Item raises
                        ' error 5, and ErrorHandler counts it and resumes on the next statement.
                        ' Whichever column exists supplies the value, and the plain column wins
                        ' when both exist.
                        With dr

                            ''#### First setze basic data ####''

                            ' Dive number
                            If chkKeepNumber.Checked Then
                                ' With chkKeepNumber checked, the source DiveNumber is reused;
                                ' otherwise numbering continues from the last number. For example,
                                ' if the logbook ends at 57 and three dives are selected, they
                                ' become 58, 59 and 60.
                                LogbookNumber = CInt(dt.Rows(IntCount).Item("DiveNumber"))
                            Else
                                LogbookNumber += 1
                            End If

                            ' Dive Number
                            .Item("ID") = LogbookID
                            .Item("Number") = LogbookNumber

                            ' Dive Date
                            .Item("Divedate") = FormatDateTime(CDate(dt.Rows(IntCount).Item("DiveStart")), DateFormat.ShortDate)

                            ' Dive Entry Time
                            Dim dteTime As System.DateTime = CDate(FormatDateTime(CDate(dt.Rows(IntCount).Item("DiveStart")), DateFormat.ShortTime))
                            ' DiveStart is split in two. Divedate gets the short date text.
                            ' Entrytime gets a date value carrying only the time of day, rebuilt
                            ' by CDate from the short time text.
                            .Item("Entrytime") = dteTime

                            ' Max depth
                            If optImperial.Checked Then

                                ' With imperial selected, every measure passes through ImpConv
                                ' with the same options: feet to meters, Fahrenheit to Celsius,
                                ' psi to bar, cubic feet to liters and pounds to kilograms. The
                                ' weight goes through Main.NullCheck and Double.Parse first.
                                .Item("Depth") = ImpConv.impConv(dt.Rows(IntCount).Item("XMaxDepth"), ImperialConvert.impConvert.FeetToMeter, 2, False, True)
                                .Item("Depth") = ImpConv.impConv(dt.Rows(IntCount).Item("MaxDepth"), ImperialConvert.impConvert.FeetToMeter, 2, False, True)
                                ' Min temp
                                .Item("Watertemp") = ImpConv.impConv(dt.Rows(IntCount).Item("XTempBottom"), ImperialConvert.impConvert.FahrenhToCelsius, 2, False, True)
                                .Item("Watertemp") = ImpConv.impConv(dt.Rows(IntCount).Item("TempBottom"), ImperialConvert.impConvert.FahrenhToCelsius, 2, False, True)

                                ' Presm
                                .Item("PresS") = ImpConv.impConv(dt.Rows(IntCount).Item("XTankStart"), ImperialConvert.impConvert.PsiToBar, 2, False, True)
                                .Item("PresS") = ImpConv.impConv(dt.Rows(IntCount).Item("TankStart"), ImperialConvert.impConvert.PsiToBar, 2, False, True)

                                ' Preem
                                .Item("PresE") = ImpConv.impConv(dt.Rows(IntCount).Item("XTankEnd"), ImperialConvert.impConvert.PsiToBar, 2, False, True)
                                .Item("PresE") = ImpConv.impConv(dt.Rows(IntCount).Item("TankEnd"), ImperialConvert.impConvert.PsiToBar, 2, False, True)

                                ' Tanksize
                                .Item("Tanksize") = ImpConv.impConv(dt.Rows(IntCount).Item("XTanksize"), ImperialConvert.impConvert.CuftToLiter, 2, False, True)
                                .Item("Tanksize") = ImpConv.impConv(dt.Rows(IntCount).Item("Tanksize"), ImperialConvert.impConvert.CuftToLiter, 2, False, True)

                                ' Air temp
                                .Item("Airtemp") = ImpConv.impConv(dt.Rows(IntCount).Item("XAirTemperature"), ImperialConvert.impConvert.FahrenhToCelsius, 2, False, True)
                                .Item("Airtemp") = ImpConv.impConv(dt.Rows(IntCount).Item("AirTemperature"), ImperialConvert.impConvert.FahrenhToCelsius, 2, False, True)

                                ' Pres wp
                                .Item("PresW") = ImpConv.impConv(dt.Rows(IntCount).Item("XTankWP"), ImperialConvert.impConvert.PsiToBar, 2, False, True)
                                .Item("PresW") = ImpConv.impConv(dt.Rows(IntCount).Item("TankWP"), ImperialConvert.impConvert.PsiToBar, 2, False, True)

                                ' Weight
                                .Item("Weight") = ImpConv.impConv(Double.Parse(CStr(Main.NullCheck(dt.Rows(IntCount).Item("XWeights"), Main.FTyp.Zahl))), ImperialConvert.impConvert.LbsToKg, 2, False, True)
                                .Item("Weight") = ImpConv.impConv(Double.Parse(CStr(Main.NullCheck(dt.Rows(IntCount).Item("Weights"), Main.FTyp.Zahl))), ImperialConvert.impConvert.LbsToKg, 2, False, True)

                            Else
                                ' Metric source values are copied unchanged, in the same
                                ' X-then-plain column order as the imperial branch.
                                .Item("Depth") = dt.Rows(IntCount).Item("XMaxDepth")
                                .Item("Depth") = dt.Rows(IntCount).Item("MaxDepth")

                                ' Min temp
                                .Item("Watertemp") = dt.Rows(IntCount).Item("XTempBottom")
                                .Item("Watertemp") = dt.Rows(IntCount).Item("TempBottom")

                                ' Presm
                                .Item("PresS") = dt.Rows(IntCount).Item("XTankStart")
                                .Item("PresS") = dt.Rows(IntCount).Item("TankStart")

                                ' Preem
                                .Item("PresE") = dt.Rows(IntCount).Item("XTankEnd")
                                .Item("PresE") = dt.Rows(IntCount).Item("TankEnd")

                                ' Tanksize
                                .Item("Tanksize") = dt.Rows(IntCount).Item("XTanksize")
                                .Item("Tanksize") = dt.Rows(IntCount).Item("Tanksize")

                                ' Air temp
                                .Item("Airtemp") = dt.Rows(IntCount).Item("XAirTemperature")
                                .Item("Airtemp") = dt.Rows(IntCount).Item("AirTemperature")

                                ' Pres wp
                                .Item("PresW") = dt.Rows(IntCount).Item("XTankWP")
                                .Item("PresW") = dt.Rows(IntCount).Item("TankWP")

                                ' Weight
                                .Item("Weight") = Double.Parse(CStr(Main.NullCheck(dt.Rows(IntCount).Item("XWeights"), Main.FTyp.Zahl)))
                                .Item("Weight") = Double.Parse(CStr(Main.NullCheck(dt.Rows(IntCount).Item("Weights"), Main.FTyp.Zahl)))

                            End If

                            ' Bottom time
                            .Item("Divetime") = dt.Rows(IntCount).Item("XBottomTime")
                            ' Bottom time, surface interval, visibility and current are copied
                            ' without unit conversion whichever unit option is chosen.
                            .Item("Divetime") = dt.Rows(IntCount).Item("BottomTime")

                            ' Surface interval
                            .Item("Surfint") = dt.Rows(IntCount).Item("XSurfaceInterval")
                            .Item("Surfint") = dt.Rows(IntCount).Item("SurfaceInterval")

                            ' Buddy
                            .Item("Buddy") = dt.Rows(IntCount).Item("XBuddy")
                            .Item("Buddy") = dt.Rows(IntCount).Item("Buddy")

                            ' Divemaster
                            .Item("Divemaster") = dt.Rows(IntCount).Item("XGuide")

                            ' Visibility
                            .Item("VisHor") = dt.Rows(IntCount).Item("XVisibility")
                            .Item("VisHor") = dt.Rows(IntCount).Item("Visibility")

                            ' Current
                            .Item("UWCurrent") = dt.Rows(IntCount).Item("XCurrentStrength")
                            .Item("UWCurrent") = dt.Rows(IntCount).Item("CurrentStrength")

                            ' Gas, O2, He
                            .Item("Gas") = ""
                            ' Gas is set to an empty string first, so it holds a defined value
                            ' even if both gas columns are missing.
                            .Item("Gas") = dt.Rows(IntCount).Item("XGas")
                            .Item("Gas") = dt.Rows(IntCount).Item("Gas")

                            ' Select Case True takes the first case that matches. "Air" gives O2
                            ' 21, and "32" gives O2 32. "EAN32" gives O2 32 through Val.
                            ' "Tri18/45" becomes "18/45" once "tri" is removed, giving O2 18 and
                            ' He 45. Any other text leaves O2 and He unset.
                            Select Case True
                                Case .Item("Gas").ToString = "Air"
                                    .Item("O2") = 21
                                Case IsNumeric(.Item("Gas"))
                                    .Item("O2") = Converter.Format.ToNumericDbl(.Item("Gas"))
                                Case .Item("Gas").ToString.ToLower.StartsWith("ean")
                                    .Item("O2") = Val(.Item("Gas").ToString.ToLower.Replace("ean", ""))
                                Case .Item("Gas").ToString.ToLower.StartsWith("tri")
                                    gasobj = .Item("Gas").ToString
                                    gas = gasobj.ToLower.Replace("tri", "").Split("/"c)
                                    If gas.Length >= 2 Then
                                        .Item("O2") = Val(gas(0))
                                        .Item("He") = Val(gas(1))
                                    End If
                            End Select

                            ' Rebreather
                            If Converter.Format.ToBoolean(dt.Rows(IntCount).Item("XRebreather")) = True Then .Item("SupplyType") = 2

                            ' Waves / Surface
                            If Not dt.Rows(IntCount).Item("XWaves") Is DBNull.Value Then

                                ' Wenn es Ja/Nein verschluesselt ist 
                                Dim Waves As Boolean
                                ' A value that parses as a boolean ("True" or "False") is written
                                ' as "Yes" or "No", and any other text is copied as is. A DBNull
                                ' value leaves Surface untouched.
                                If Boolean.TryParse(CStr(dt.Rows(IntCount).Item("XWaves")), Waves) Then
                                    If Waves Then
                                        .Item("Surface") = "Yes"
                                    Else
                                        .Item("Surface") = "No"
                                    End If
                                Else
                                    .Item("Surface") = dt.Rows(IntCount).Item("XWaves")
                                End If

                            End If

                            ' Comment
                            .Item("Comments") = dt.Rows(IntCount).Item("XComment")
                            .Item("Comments") = dt.Rows(IntCount).Item("Comment")

                            ' Dekozapfenlaenge
                            .Item("Deco") = dt.Rows(IntCount).Item("XDeco")
                            .Item("Deco") = dt.Rows(IntCount).Item("Deco")

                            ' Wetter
                            .Item("Weather") = dt.Rows(IntCount).Item("XWeather")
                            .Item("Weather") = dt.Rows(IntCount).Item("Weather")

                            ' Divesuite
                            .Item("Divesuit") = dt.Rows(IntCount).Item("XDivesuit")
                            .Item("Divesuit") = dt.Rows(IntCount).Item("Divesuit")

                            ' Computer
                            .Item("Computer") = dt.Rows(IntCount).Item("XComputer")
                            .Item("Computer") = dt.Rows(IntCount).Item("Computer")

                        End With

                        ' Ort einfuegen
                        SbDB.LoadData("SELECT * FROM Sites WHERE SiteID = " & dt.Rows(IntCount).Item("SiteID"), "Site")
                        ' The site is looked up by the dive's SiteID, and only the first matching
                        ' row is used. With no match, Country, City, Place and Altitude stay
                        ' empty.
                        If SbDB.DBTable.Rows.Count > 0 Then
                            dr.Item("Country") = SbDB.DBTable.Rows(0).Item("SiteRegion")
                            dr.Item("City") = SbDB.DBTable.Rows(0).Item("SiteLandReference")
                            dr.Item("Place") = SbDB.DBTable.Rows(0).Item("Site")
                            dr.Item("Altitude") = SbDB.DBTable.Rows(0).Item("SiteAltitude")

                        End If

                        ' Bild einfuegen
                        SbDB.LoadData("SELECT * FROM PicturesDive WHERE ParentID = " & dt.Rows(IntCount).Item("DiveID"), "Pictures")
                        ' The PicturesDive query runs for every dive, but its rows are used only
                        ' when picture import is on. Each picture gets its own PictureID and
                        ' points at the current dive through LogbookID.
                        If ImpPic AndAlso SbDB.DBTable.Rows.Count > 0 Then
                            For Each dr0 In SbDB.DBTable.Rows
                                ' Picture rows are collected with the LogbookID of this dive and
                                ' written only after UpdateData has saved the dive rows.
                                ' Apostrophes in the file name are doubled so the SQL string
                                ' literal stays intact.
                                PicSQL.Add(String.Format("INSERT INTO Pictures (ID, LogID, Path) VALUES ({0}, {1}, '{2}')", PictureID, LogbookID, dr0.Item("FileName").ToString.Replace("'", "''")))
                                PictureID += 1
                            Next
                        End If

                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        ' Profil
                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        SbDB.LoadData("SELECT * FROM Profiles WHERE DiveID = " & dt.Rows(IntCount).Item("DiveID") & " AND Series = 2 ORDER BY DiveTime", "Profile")

                        ' Single data in profile (profile starts always with ProfileInt)
                        If SbDB.DBTable.Rows.Count > 1 Then

                            ' Time int
                            ProfilSec = CInt(SbDB.DBTable.Rows(1).Item("DiveTime") - SbDB.DBTable.Rows(0).Item("DiveTime"))
                            ' ProfilSec is the sample interval, taken from the gap between the
                            ' first two series 2 samples; every later gap is measured against it.
                            ' For example, samples at 0 and 10 give an interval of 10.
                            Profile.Clear()

                            ' First data of profile to zero
                            sProfile = CSng(SbDB.DBTable.Rows(0).Item("ProfileValue"))
                            ' The first depth sample is converted from feet to meters when
                            ' imperial is on, like every later one, before it is appended.
                            If optImperial.Checked = True Then sProfile = CSng(ImpConv.impConv(sProfile, ImperialConvert.impConvert.FeetToMeter, 2, False, False))

                            ' First value
                            Profile.Append1(sProfile)

                            ' Builds a depth series with one value per interval. Where a gap
                            ' exceeds ProfilSec, the later sample's value is repeated until the
                            ' gap is covered. With interval 10 and times 0, 10, 20, 40, the row at
                            ' 40 starts the inner loop at 20 and appends its value for 20 and 30.
                            ' Five values are appended in all.
                            For ProfCount = 1 To SbDB.DBTable.Rows.Count - 1

                                ' Zeitloch
                                If (SbDB.DBTable.Rows(ProfCount).Item("DiveTime") - SbDB.DBTable.Rows(ProfCount - 1).Item("DiveTime")) > ProfilSec Then

                                    ' Loch
                                    ActualProfilTime = CInt(SbDB.DBTable.Rows(ProfCount - 1).Item("DiveTime"))
                                    ' The loop runs while the running time is below the later
                                    ' sample's time. A gap that is not a whole multiple of the
                                    ' interval still ends after its last step below that time; a
                                    ' gap of 25 with interval 10 appends three values.
                                    Do While ActualProfilTime < SbDB.DBTable.Rows(ProfCount).Item("DiveTime")

                                        ' Profilwert holen
                                        sProfile = CSng(SbDB.DBTable.Rows(ProfCount).Item("ProfileValue"))
                                        If optImperial.Checked = True Then sProfile = CSng(ImpConv.impConv(sProfile, ImperialConvert.impConvert.FeetToMeter, 2, False, False))
                                        Profile.Append1(sProfile)

                                        ' Zeit weiterrechnen
                                        ActualProfilTime += ProfilSec

                                    Loop
                                Else
                                    sProfile = CSng(SbDB.DBTable.Rows(ProfCount).Item("ProfileValue"))
                                    If optImperial.Checked = True Then sProfile = CSng(ImpConv.impConv(sProfile, ImperialConvert.impConvert.FeetToMeter, 2, False, False))
                                    Profile.Append1(sProfile)
                                End If

                            Next

                            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                            ' Laden der Werte, die mit den Profildaten gemeinsam laufen
                            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                            ' Water Temperature
                            SbDB.LoadData("SELECT * FROM Profiles WHERE DiveID = " & dt.Rows(IntCount).Item("DiveID") & " AND Series = 5 ORDER BY DiveTime", "Profile")
                            ' Series 5 is loaded for water temperature. Its first value, converted
                            ' when imperial is on, is the starting temperature and is held until a
                            ' later sample matches a point time.
                            dtt = SbDB.DBTable
                            If dtt.Rows.Count > 0 Then
                                LastTemp = True
                                sTemp = CSng(dtt.Rows(0).Item("ProfileValue"))
                                If optImperial.Checked Then sTemp = CSng(ImpConv.impConv(sTemp, ImperialConvert.impConvert.FahrenhToCelsius, 2, False, False))
                            Else
                                LastTemp = False
                                sTemp = 0
                            End If

                            ' Tankpressure
                            SbDB.LoadData("SELECT * FROM Profiles WHERE DiveID = " & dt.Rows(IntCount).Item("DiveID") & " AND Series = 9 ORDER BY DiveTime", "Profile")
                            ' Series 9 is loaded for tank pressure and converted from psi to bar
                            ' when imperial is on. It is held between matching samples just like
                            ' temperature.
                            dtp = SbDB.DBTable
                            If dtp.Rows.Count > 0 Then
                                LastTank = True
                                sTank = CSng(dtp.Rows(0).Item("ProfileValue"))
                                If optImperial.Checked Then sTank = CSng(ImpConv.impConv(sTank, ImperialConvert.impConvert.PsiToBar, 2, False, False))
                            Else
                                LastTank = False
                                sTank = 0
                            End If

                            ' Loop due data
                            If LastTemp Or LastTank Then

                                ' Erzeugen des Profils auch mit allen anderen Werten
                                Profile.CalcValues()

                                ' TempDate and TankDate are read positions in dtt and dtp. Each
                                ' advances only when its next sample's DiveTime equals the current
                                ' point time ProfCount * ProfilSec.
                                TempDate = 0
                                TankDate = 0

                                ' After CalcValues, one Append2 call is made for each point index
                                ' from 1 to Profile.ProfilePoints(1). With interval 10 and
                                ' temperature samples at 10 and 40, points 1 to 3 carry the first
                                ' temperature and points 4 onward carry the second.
                                For ProfCount = 1 To Profile.ProfilePoints(1)

                                    ' Temp
                                    If TempDate < dtt.Rows.Count Then
                                        If dtt.Rows(TempDate).Item("DiveTime") = (ProfCount * ProfilSec) Then
                                            sTemp = CSng(dtt.Rows(TempDate).Item("ProfileValue"))
                                            If optImperial.Checked Then sTemp = CSng(ImpConv.impConv(sTemp, ImperialConvert.impConvert.FahrenhToCelsius, 2, False, False))
                                            TempDate += 1
                                        End If
                                    End If

                                    ' Tank
                                    If TankDate < dtp.Rows.Count Then
                                        If dtp.Rows(TankDate).Item("DiveTime") = (ProfCount * ProfilSec) Then
                                            sTank = CSng(dtp.Rows(TankDate).Item("ProfileValue"))
                                            If optImperial.Checked Then sTank = CSng(ImpConv.impConv(sTank, ImperialConvert.impConvert.PsiToBar, 2, False, False))
                                            TankDate += 1
                                        End If
                                    End If
                                    ' The last two Append2 arguments are always passed as 0 here.
                                    Profile.Append2(sTemp, sTank, 0, 0)

                                Next

                            End If

                            ' Baseline
                            SbDB.LoadData("SELECT * FROM Profiles WHERE DiveID = " & dt.Rows(IntCount).Item("DiveID") & " AND Series = 4 ORDER BY DiveTime", "Profile")
                            ' Series 4, 3 and 1 are loaded for the baseline, depth and NDL tracks.
                            ' Only the NDL values are converted from feet when imperial is on;
                            ' baseline and depth values are used as stored.
                            dtb = SbDB.DBTable
                            If dtb.Rows.Count > 0 Then
                                LastBaseline = True
                                sBaseline = CSng(dtb.Rows(0).Item("ProfileValue"))
                            Else
                                LastBaseline = False
                                sBaseline = 0
                            End If

                            ' Depth
                            SbDB.LoadData("SELECT * FROM Profiles WHERE DiveID = " & dt.Rows(IntCount).Item("DiveID") & " AND Series = 3 ORDER BY DiveTime", "Profile")
                            dtd = SbDB.DBTable
                            If dtd.Rows.Count > 0 Then
                                LastDepth = True
                                sDepth = CSng(dtd.Rows(0).Item("ProfileValue"))
                            Else
                                LastDepth = False
                                sDepth = 0
                            End If

                            ' NDL
                            SbDB.LoadData("SELECT * FROM Profiles WHERE DiveID = " & dt.Rows(IntCount).Item("DiveID") & " AND Series = 1 ORDER BY DiveTime", "Profile")
                            dtn = SbDB.DBTable
                            If dtn.Rows.Count > 0 Then
                                LastNDL = True
                                sNDL = CSng(dtn.Rows(0).Item("ProfileValue"))
                                If optImperial.Checked Then sNDL = CSng(ImpConv.impConv(sNDL, ImperialConvert.impConvert.FeetToMeter, 2, False, False))
                            Else
                                LastNDL = False
                                sNDL = 0
                            End If

                            ' Loop due data
                            If LastBaseline Or LastDepth Or LastNDL Then

                                ' Erzeugen des Profils auch mit allen anderen Werten
                                Profile.CalcValues()

                                ' These three read positions work like TempDate and TankDate. A
                                ' value changes only on an exact time match and otherwise carries
                                ' over from the previous point.
                                BaseLineDate = 0
                                DepthDate = 0
                                NDLDate = 0

                                ' CalcValues is called again before this pass, then one Append4
                                ' call is made for each point index from 1 to
                                ' Profile.ProfilePoints(1).
                                For ProfCount = 1 To Profile.ProfilePoints(1)

                                    ' Baseline
                                    If BaseLineDate < dtb.Rows.Count Then
                                        If dtb.Rows(BaseLineDate).Item("DiveTime") = (ProfCount * ProfilSec) Then
                                            sBaseline = CSng(dtb.Rows(BaseLineDate).Item("ProfileValue"))
                                            BaseLineDate += 1
                                        End If
                                    End If

                                    ' Depth
                                    If DepthDate < dtd.Rows.Count Then
                                        If dtd.Rows(DepthDate).Item("DiveTime") = (ProfCount * ProfilSec) Then
                                            sDepth = CSng(dtd.Rows(DepthDate).Item("ProfileValue"))
                                            DepthDate += 1
                                        End If
                                    End If

                                    ' NDL
                                    If NDLDate < dtn.Rows.Count Then
                                        If dtn.Rows(NDLDate).Item("DiveTime") = (ProfCount * ProfilSec) Then
                                            sNDL = CSng(dtn.Rows(NDLDate).Item("ProfileValue"))
                                            If optImperial.Checked Then sNDL = CSng(ImpConv.impConv(sNDL, ImperialConvert.impConvert.FeetToMeter, 2, False, False))
                                            NDLDate += 1
                                        End If
                                    End If

                                    ' CInt rounds to the nearest integer with ties to even, so 2.5
                                    ' becomes 2 and 3.5 becomes 4 before the values reach Append4.
                                    Profile.Append4(CInt(sBaseline), CInt(sDepth), CInt(sNDL))

                                Next

                            End If

                            ' Write data
                            dr.Item("ProfileInt") = ProfilSec
                            ' The interval is stored with the three profile strings taken from
                            ' Profile after all Append calls for this dive. With fewer than two
                            ' series 2 samples, only an empty Profile is written and ProfileInt
                            ' stays unset.
                            dr.Item("Profile") = Profile(1)
                            dr.Item("Profile2") = Profile(2)
                            dr.Item("Profile4") = Profile(4)

                        Else

                            ' Kein Profil
                            dr.Item("Profile") = ""

                        End If

                        ' Save record
                        ds.Tables("Logbook").Rows.Add(dr)

                        '##############################################################'

                        ' Im Log eintragen
                        strLog = Replace("Imported dive %1 as number %2", "%1", CStr(dt.Rows(IntCount).Item("DiveNumber")))
                        ' For example, source dive 12 stored as number 58 gives the line "Imported
                        ' dive 12 as number 58".
                        strLog = Replace(strLog, "%2", CStr(LogbookNumber))
                        strProt &= strLog & vbCrLf

                        ' Count and Label m auf dem aktuellen stand halten
                        ImportedDives = ImportedDives + 1
                        ' The progress total is SelList.Count, as in "2 of 5 Dive(s) Imported.".
                        ' ReportProgress passes the text as UserState to BWorker_ProgressChanged,
                        ' which updates Label10 on the UI thread.
                        strLog = Replace("%1 of %2 Dive(s) Imported.", "%1", CStr(ImportedDives))
                        strLog = Replace(strLog, "%2", CStr(SelList.Count))

                        ' Report progress
                        BWorker.ReportProgress(0, strLog)

                        ' Weiterzaehlen
                        LogbookID += 1
                        ' LogbookID rises once per added dive, so each row keeps a unique ID and
                        ' the pictures collected above point at the right dive.
                        DiveCount = DiveCount + 1

                        ' Exit if too much records
                        If DiveCount >= 10 And Not (IsRegistered) Then
                            ' When the limit applies, the loop stops after the tenth added dive.
                            ' Exit For still leads to UpdateData, so the dives added so far are
                            ' saved.
                            MessageBox.Show(Replace(key, "%1", CStr(DiveCount)), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Exit For
                        End If

                    Next

                    ' Save data
                    BWorker.ReportProgress(0, "Please wait, storing data...")
                    ' All dive rows are written in this one call; nothing reaches the logbook
                    ' table before it. The collected picture rows follow it.
                    TargetDB.UpdateData(ds, "Logbook", Adapter)
                    ' Each picture insert runs as its own SQL statement once the dive rows exist
                    ' in the logbook table.
                    For Each PicQuery As String In PicSQL
                        TargetDB.SQLQuery(PicQuery)
                    Next

                End If

            End If

            ' From here on errors still go to ErrorHandler. This includes the optional site,
            ' buddy, equipment, trip and organism imports below.
            On Error GoTo ErrorHandler

            ' SkipedDives counts every error 5 raised so far, so dividing by the number of
            ' selected dives gives an average per dive; 6 over 3 prints 2. The / operator yields a
            ' Double, so 7 over 3 prints a long fraction.
            If SkipedDives > 0 Then
                strProt &= "Ignored Columns: " & (SkipedDives / SelList.Count).ToString
            End If

        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Add Sites

        'import places
        If ImpPlace Then

            ' Querying ID=-1 returns the table's columns and, as long as no row has that ID, no
            ' rows, giving an empty Place table to fill. It is loaded under the name "Logbook", so
            ' ds.Tables("Logbook") below refers to Place. The same pattern repeats for Buddy,
            ' Equipment, Trip and Fish.
            TargetDB.LoadData("SELECT * FROM Place WHERE ID=-1", "Logbook")
            ds = TargetDB.DBDataSet
            Adapter = TargetDB.DBDataAdapterOle

            ' prepare FS database
            SbDB.LoadData("SELECT * FROM Sites ORDER BY Site", "Sites")
            dtx = SbDB.DBTable
            ' Every source site is copied, not only those used by the imported dives. New IDs
            ' start at the next free Place ID and rise by one per site.
            Dim SiteID As Integer = CInt(TargetDB.GetNextID("Place"))

            ' write data
            For Each dr1 In dtx.Rows
                dr = ds.Tables("Logbook").NewRow
                dr.Item("ID") = SiteID
                dr.Item("Place") = dr1.Item("Site")
                dr.Item("WaterName") = dr1.Item("SiteWaterBody")
                dr.Item("Altitude") = dr1.Item("SiteAltitude")
                dr.Item("Difficulty") = dr1.Item("SiteDifficulty")
                ' The stored comment goes through ToNormalString and then RTF.ToText, turning rich
                ' text into plain text.
                dr.Item("Comments") = Converter.RTF.ToText(Converter.Format.ToNormalString(dr1.Item("SiteComment")))

                ' Bin weder in Afrika noch auf Island!
                If dr1.Item("SiteLatitude") IsNot DBNull.Value Then dr.Item("Lat") = Converter.Geo.DoubleToWG84(CDbl(dr1.Item("SiteLatitude")), Converter.Geo.eCoordinateType.Latitude)
                ' Coordinates are written only when present. DoubleToWG84 converts the stored
                ' decimal value, with the coordinate type telling latitude from longitude.
                If dr1.Item("SiteLongitude") IsNot DBNull.Value Then dr.Item("Lon") = Converter.Geo.DoubleToWG84(CDbl(dr1.Item("SiteLongitude")), Converter.Geo.eCoordinateType.Longitude)

                ' Water is 1 for "Salt" and 2 for "Fresh"; any other text leaves it unset.
                If Converter.Format.ToNormalString(dr1.Item("SiteWater")) = "Salt" Then
                    dr.Item("Water") = 1
                ElseIf Converter.Format.ToNormalString(dr1.Item("SiteWater")) = "Fresh" Then
                    dr.Item("Water") = 2
                End If

                ' The rating is the count of asterisks, so "***" gives 3. An empty value or any
                ' other text gives 0.
                Select Case Converter.Format.ToNormalString(dr1.Item("SiteRating"))
                    Case "*"
                        dr.Item("Rating") = 1
                    Case "**"
                        dr.Item("Rating") = 2
                    Case "***"
                        dr.Item("Rating") = 3
                    Case "****"
                        dr.Item("Rating") = 4
                    Case "*****"
                        dr.Item("Rating") = 5
                    Case Else
                        dr.Item("Rating") = 0
                End Select

                ' Bild einfuegen
                If ImpPic Then
                    ' Only the first picture found for the site is used: its picture data goes to
                    ' Map and its file name to MapPath.
                    SbDB.LoadData("SELECT * FROM PicturesSite WHERE ParentID = " & dr1.Item("SiteID"), "Pictures")
                    If SbDB.DBTable.Rows.Count > 0 Then
                        dr.Item("Map") = SbDB.DBTable.Rows(0).Item("Picture")
                        dr.Item("MapPath") = SbDB.DBTable.Rows(0).Item("FileName")
                    End If
                End If

                ' Save record
                ds.Tables("Logbook").Rows.Add(dr)
                SiteID += 1

            Next

            ' Save data
            TargetDB.UpdateData(ds, "Logbook", Adapter)

        End If

        ' import Divers
        If ImpBuddy Then

            ' Every source diver is copied into Buddy, with name, address, phone and email mapped
            ' one to one. IDs continue from the next free Buddy ID.
            TargetDB.LoadData("SELECT * FROM Buddy WHERE ID=-1", "Logbook")
            ds = TargetDB.DBDataSet
            Adapter = TargetDB.DBDataAdapterOle

            ' prepare FS database
            SbDB.LoadData("SELECT * FROM Divers ORDER BY Diver", "Divers")
            dtx = SbDB.DBTable
            Dim BuddyID As Integer = CInt(TargetDB.GetNextID("Buddy"))

            ' write data
            For Each dr1 In dtx.Rows
                dr = ds.Tables("Logbook").NewRow
                dr.Item("ID") = BuddyID
                dr.Item("Firstname") = dr1.Item("DiverFirstName")
                dr.Item("Lastname") = dr1.Item("DiverLastName")
                dr.Item("Street") = dr1.Item("DiverAddress1")
                dr.Item("City") = dr1.Item("DiverCity")
                dr.Item("State") = dr1.Item("DiverState")
                dr.Item("Country") = dr1.Item("DiverCountry")
                dr.Item("Zip") = dr1.Item("DiverZip")
                dr.Item("Phone") = dr1.Item("DiverPhone")
                dr.Item("Email") = dr1.Item("DiverEmail")
                dr.Item("Comments") = Converter.RTF.ToText(Converter.Format.ToNormalString(dr1.Item("DiverComment")))

                ' Bild einfuegen
                If ImpPic Then
                    ' As with sites, only the first matching picture of each diver fills Photo and
                    ' PhotoPath.
                    SbDB.LoadData("SELECT * FROM PicturesDiver WHERE ParentID = " & dr1.Item("DiverID"), "Pictures")
                    If SbDB.DBTable.Rows.Count > 0 Then
                        dr.Item("Photo") = SbDB.DBTable.Rows(0).Item("Picture")
                        dr.Item("PhotoPath") = SbDB.DBTable.Rows(0).Item("FileName")
                    End If
                End If

                ' Save record
                ds.Tables("Logbook").Rows.Add(dr)
                BuddyID += 1

            Next

            ' Save data
            TargetDB.UpdateData(ds, "Logbook", Adapter)

        End If

        ' Import Equipment
        If ImpEquipment Then

            ' Equipment rows go into an empty Equipment table in the same way, with IDs from the
            ' next free Equipment ID.
            TargetDB.LoadData("SELECT * FROM Equipment WHERE ID=-1", "Logbook")
            ds = TargetDB.DBDataSet
            Adapter = TargetDB.DBDataAdapterOle

            ' prepare FS database
            SbDB.LoadData("SELECT * FROM Equipment ORDER BY Equipment", "Equipment")
            dtx = SbDB.DBTable
            Dim EquipmentID As Integer = CInt(TargetDB.GetNextID("Equipment"))

            ' write data
            For Each dr1 In dtx.Rows
                dr = ds.Tables("Logbook").NewRow
                dr.Item("ID") = EquipmentID
                ' CombineStrings builds Object from the equipment name and model, with a space as
                ' the separator.
                dr.Item("Object") = Converter.Format.CombineStrings(Converter.Format.ToNormalString(dr1.Item("Equipment")), " ", Converter.Format.ToNormalString(dr1.Item("EquipmentModel")))
                dr.Item("Serial") = dr1.Item("EquipmentSerialNumber")
                dr.Item("Manufacturer") = dr1.Item("EquipmentManufacturer")
                dr.Item("Shop") = dr1.Item("EquipmentDealer")
                dr.Item("DateP") = dr1.Item("EquipmentPurchaseDate")
                dr.Item("Price") = dr1.Item("EquipmentPurchasePrice")
                dr.Item("DateRN") = dr1.Item("EquipmentNextMaintenance")
                dr.Item("Comments") = Converter.RTF.ToText(Converter.Format.ToNormalString(dr1.Item("EquipmentComment")))

                ' Bild einfuegen
                If ImpPic Then
                    ' Only the first picture of each equipment item is used.
                    SbDB.LoadData("SELECT * FROM PicturesEquipment WHERE ParentID = " & dr1.Item("EquipmentID"), "Pictures")
                    If SbDB.DBTable.Rows.Count > 0 Then
                        dr.Item("Photo") = SbDB.DBTable.Rows(0).Item("Picture")
                        dr.Item("PhotoPath") = SbDB.DBTable.Rows(0).Item("FileName")
                    End If
                End If

                ' Save record
                ds.Tables("Logbook").Rows.Add(dr)
                EquipmentID += 1

            Next

            ' Save data
            TargetDB.UpdateData(ds, "Logbook", Adapter)

        End If

        ' Trips
        If ImpTrip Then

            ' Trips are copied in start-date order, with start, end, name and plain-text comment
            ' mapped. IDs continue from the next free Trip ID.
            TargetDB.LoadData("SELECT * FROM Trip WHERE ID=-1", "Logbook")
            ds = TargetDB.DBDataSet
            Adapter = TargetDB.DBDataAdapterOle

            ' prepare FS database
            SbDB.LoadData("SELECT * FROM Trips ORDER BY TripStart", "Trips")
            dtx = SbDB.DBTable
            Dim TripID As Integer = CInt(TargetDB.GetNextID("Trip"))

            ' write data
            For Each dr1 In dtx.Rows
                dr = ds.Tables("Logbook").NewRow
                dr.Item("ID") = TripID
                dr.Item("StartDate") = dr1.Item("TripStart")
                dr.Item("EndDate") = dr1.Item("TripEnd")
                dr.Item("TripName") = dr1.Item("YName")
                dr.Item("Comments") = Converter.RTF.ToText(Converter.Format.ToNormalString(dr1.Item("YComment")))

                ' Bild einfuegen
                If ImpPic Then
                    SbDB.LoadData("SELECT * FROM PicturesTrip WHERE ParentID = " & dr1.Item("TripID"), "Pictures")
                    If SbDB.DBTable.Rows.Count > 0 Then
                        dr.Item("Photo") = SbDB.DBTable.Rows(0).Item("Picture")
                        dr.Item("PhotoPath") = SbDB.DBTable.Rows(0).Item("FileName")
                    End If
                End If

                ' Save record
                ds.Tables("Logbook").Rows.Add(dr)
                TripID += 1

            Next

            ' Save data
            TargetDB.UpdateData(ds, "Logbook", Adapter)

        End If

        ' Organisms
        If ImpFish Then

            ' Organisms go into Fish, with the source classification columns mapped to Kingdom,
            ' Phylum, Class, Ord and Family. IDs continue from the next free Fish ID.
            TargetDB.LoadData("SELECT * FROM Fish WHERE ID=-1", "Logbook")
            ds = TargetDB.DBDataSet
            Adapter = TargetDB.DBDataAdapterOle

            ' prepare FS database
            SbDB.LoadData("SELECT * FROM Organisms ORDER BY Organism", "Organisms")
            dtx = SbDB.DBTable
            Dim fishID As Integer = CInt(TargetDB.GetNextID("Fish"))

            ' write data
            For Each dr1 In dtx.Rows
                dr = ds.Tables("Logbook").NewRow
                dr.Item("ID") = fishID
                dr.Item("CommonName") = dr1.Item("Organism")
                dr.Item("CommonCat") = dr1.Item("OrganismType")
                dr.Item("ScientificName") = dr1.Item("OrganismScientficName")
                dr.Item("Kingdom") = dr1.Item("OrganismCategory")
                dr.Item("Phylum") = dr1.Item("OrganismPhylum")
                dr.Item("Class") = dr1.Item("OrganismClass")
                dr.Item("Ord") = dr1.Item("OrganismOrder")
                dr.Item("Family") = dr1.Item("OrganismFamily")
                dr.Item("Comments") = Converter.RTF.ToText(Converter.Format.ToNormalString(dr1.Item("OrganismComment")))

                ' Bild einfuegen
                If ImpPic Then
                    ' Uses the same first-picture rule as the other tables.
                    SbDB.LoadData("SELECT * FROM PicturesOrganism WHERE ParentID = " & dr1.Item("OrganismID"), "Pictures")
                    If SbDB.DBTable.Rows.Count > 0 Then
                        dr.Item("Photo") = SbDB.DBTable.Rows(0).Item("Picture")
                        dr.Item("PhotoPath") = SbDB.DBTable.Rows(0).Item("FileName")
                    End If
                End If

                ' Save record
                ds.Tables("Logbook").Rows.Add(dr)
                fishID += 1

            Next

            ' Save data
            TargetDB.UpdateData(ds, "Logbook", Adapter)

        End If

        ' DB schliessen
        SbDB.CloseDB()
        TargetDB.CloseDB()

        ' Exit Sub keeps the normal path from falling into ErrorHandler.
        Exit Sub

' Error 5 is what DataRow.Item raises here for an unknown column name. It is counted and execution
' resumes on the next statement. Any other error shows its number and text, closes both databases
' and leaves Import. Rows not yet handed to UpdateData are then not written.
ErrorHandler:

        Select Case Err.Number

            Case 5

                ' Resume Next continues after the failed assignment, so one missing column costs
                ' only that field.
                SkipedDives = SkipedDives + 1
                Resume Next

            Case Else

                ' After the message and the closes, the Sub ends without Resume. BWorker then
                ' completes normally and shows the log built so far.
                MessageBox.Show("Error " & Err.Number & vbCrLf & vbCrLf & Err.Description, Me.Text,
                MessageBoxButtons.OK, MessageBoxIcon.Error)
                SbDB.CloseDB()
                TargetDB.CloseDB()

        End Select

    End Sub

    ''' <summary>
    ''' Lets the user pick a SQL Server .mdf file. btnRead_Click treats any name ending in ".mdf" as
    ''' a file rather than a database name.
    ''' </summary>
    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click

        OpenFileDialog1.FileName = cmbDatabase.Text
        OpenFileDialog1.Filter = "SQL Server Files (*.mdf)|*.mdf"

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then

            cmbDatabase.Text = OpenFileDialog1.FileName

        End If

    End Sub

    ''' <summary>
    ''' Picks the target Access .mdb logbook, starting from the current path.
    ''' </summary>
    Private Sub btnBrowse2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse2.Click

        OpenFileDialog1.FileName = txtAlreVo.Text
        OpenFileDialog1.Filter = "Diving Log (*.mdb)" & "|*.mdb"

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then

            txtAlreVo.Text = OpenFileDialog1.FileName

        End If

    End Sub

    ''' <summary>
    ''' Configures SbDB from the page 1 fields, opens it and lists every dive as number, diver and
    ''' start. A name ending in ".mdf" opens as a database file, with the version chosen by
    ''' optSQL2008. Any other name opens as a database on the server in cmbServer. These settings
    ''' stay on SbDB, and Import later opens the source with them.
    ''' </summary>
    Private Sub btnRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRead.Click

        Cursor = Cursors.WaitCursor

        ' Connection
        If cmbDatabase.Text.EndsWith(".mdf") Then

            SbDB.DBType = DBConn.DBTypes.SqlServerFile
            SbDB.DBFile = cmbDatabase.Text

            If optSQL2008.Checked Then
                SbDB.SQLVersion = DBConn.eSQLVersion.Ver2008
            Else
                SbDB.SQLVersion = DBConn.eSQLVersion.Ver2012
            End If

        Else

            SbDB.DBType = DBConn.DBTypes.SqlServerDB
            SbDB.DBName = cmbDatabase.Text
            SbDB.DBServer = cmbServer.Text

        End If


        ' Liste leeren
        ListBox1.Items.Clear()

        ' Open Logbook
        If SbDB.OpenDB Then

            ' Read Logbook entries
            If SbDB.LoadData("SELECT * FROM Dives ORDER BY DiveDiver, DiveNumber", "Dives") Then

                Dim IntCount As Integer
                Dim strData As String

                ' List order follows this query's ORDER BY, which Import repeats so that list
                ' indices and row indices agree.
                For IntCount = 0 To SbDB.DBTable.Rows.Count - 1
                    strData = SbDB.DBTable.Rows(IntCount).Item("DiveNumber").ToString
                    strData &= " (" & Converter.Format.ToNormalString(SbDB.DBTable.Rows(IntCount).Item("DiveDiver")) & ")"
                    strData &= " - " & SbDB.DBTable.Rows(IntCount).Item("DiveStart").ToString
                    ListBox1.Items.Add(strData)
                Next

            End If

            ' Verbindung trennen
            SbDB.CloseDB()

        ElseIf (RunsOnVista() And Not (Main.HasAdminRights())) Then
            ' RunsOnVista and Main.HasAdminRights only decide whether this hint is shown;
            ' otherwise a failed open leaves the list empty without a message.
            MessageBox.Show("Try to run the program as administrator on Windows Vista or later.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        ' Anzahl der Eintraege ausgeben
        Label4.Text = "Dives in logbook: " & ListBox1.Items.Count.ToString
        ' btnNext is enabled once at least one dive is listed; an empty result does not disable it
        ' again.
        If ListBox1.Items.Count > 0 Then btnNext.Enabled = True

        Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Selects every row. Each SetSelected call raises SelectedIndexChanged, which keeps Label7
    ''' current.
    ''' </summary>
    Private Sub btnSelAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelAll.Click

        For IntCount As Integer = 0 To ListBox1.Items.Count - 1
            ListBox1.SetSelected(IntCount, True)
        Next

    End Sub

    ''' <summary>
    ''' Clears the selection the same way, updating Label7 for each row.
    ''' </summary>
    Private Sub btnSelNone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelNone.Click

        For IntCount As Integer = 0 To ListBox1.Items.Count - 1
            ListBox1.SetSelected(IntCount, False)
        Next

    End Sub

    ''' <summary>
    ''' Moves the wizard forward one page and does that page's entry work; Bild after the increment
    ''' chooses the case.
    ''' </summary>
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click

        Bild = Bild + 1

        Select Case Bild

            ' Page 2 requires the logbook file to exist. Otherwise Bild is set back and the wizard
            ' stays on page 1.
            Case 2

                ' Check Diving Log logbook file
                If Not System.IO.File.Exists(txtAlreVo.Text) Then
                    MessageBox.Show("Diving Log Logbook file not found!", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Bild = Bild - 1
                    Exit Sub
                End If

                Panel2.BringToFront()
                lblInfo.Text = "Select Dives"

                ' Label7 then reads, for example, "3 of 12 Dive(s) Selected."
                Dim key As String = "%1 of %2 Dive(s) Selected."
                key = Replace(key, "%1", CStr(ListBox1.SelectedItems.Count))
                Label7.Text = Replace(key, "%2", CStr(ListBox1.Items.Count))

                btnBack.Enabled = True

            Case 3

                ' SelList is rebuilt from the current selection each time page 3 is entered, so a
                ' changed selection after going back is picked up.
                SelList.Clear()
                For IntCount As Integer = 0 To ListBox1.Items.Count - 1
                    If ListBox1.GetSelected(IntCount) Then SelList.Add(IntCount)
                Next

                Panel3.BringToFront()
                lblInfo.Text = "Import Options"
                btnNext.Text = "Finish"

            Case 4

                ' Page
                Panel4.BringToFront()
                lblInfo.Text = "Importing..."
                btnClose.Text = "Close"

                ' Close is disabled and navigation hidden while importing;
                ' BWorker_RunWorkerCompleted enables Close again.
                btnClose.Enabled = False
                btnNext.Visible = False
                btnBack.Visible = False

                ToImport = ListBox1.SelectedItems.Count

                ' The worker reads only fields, so every option Import needs is copied from the
                ' controls here before RunWorkerAsync.
                Logfile = txtAlreVo.Text
                ImpPlace = chkImpPlace.Checked
                ImpBuddy = chkImpBuddy.Checked
                ImpEquipment = chkImpEquipment.Checked
                ImpTrip = chkImpTrip.Checked
                ImpFish = chkImpFish.Checked
                ImpPic = chkImpPic.Checked

                ' The IsBusy check keeps a second run from starting while one is active.
                If Not BWorker.IsBusy Then BWorker.RunWorkerAsync()

        End Select

    End Sub

    ''' <summary>
    ''' Moves back one page. Only pages 1 and 2 have cases, since page 4 hides the Back button.
    ''' Returning to page 2 restores the Next caption that page 3 changed to Finish.
    ''' </summary>
    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click

        Bild = Bild - 1

        Select Case Bild

            Case 1

                Panel1.BringToFront()
                lblInfo.Text = "Enter the connection informations and click on 'Connect'"
                btnBack.Enabled = False

            Case 2

                Panel2.BringToFront()
                lblInfo.Text = "Select Dives"
                btnNext.Text = "Next >"

        End Select

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Opens the source with the current SbDB settings. It copies a text listing of every table,
    ''' with its column names and data types, to the clipboard and reports the result in a message
    ''' box.
    ''' </summary>
    Private Sub btnStructure_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStructure.Click

        ' Deklarationen
        Dim dt As DataTable
        Dim dr As DataRow
        Dim sBuilder As System.Text.StringBuilder
        Dim TablesList As List(Of String)
        Dim TableName As String

        If SbDB.OpenDB Then

            ' Initialisierungen
            sBuilder = New System.Text.StringBuilder
            TablesList = SbDB.GetTableNamesList

            ' Output
            sBuilder.Append("Number of Tables: " & TablesList.Count & vbCrLf & vbCrLf)

            ' Suchen aller Tabellen
            For Each TableName In TablesList

                ' Columns
                dt = SbDB.GetColumnNames(TableName)

                ' Ausgabe der gefundenen Datenbankstruktur
                sBuilder.Append("TABLE " & TableName & ", ")
                sBuilder.Append("Number of Columns: " & dt.Rows.Count & vbCrLf)
                sBuilder.Append("=======================================" & vbCrLf & vbCrLf)

                For Each dr In dt.Rows
                    ' Columns are listed as "NAME (TYPE), " on one line per table, read from the
                    ' COLUMN_NAME and DATA_TYPE columns that GetColumnNames returns.
                    sBuilder.Append(dr.Item("COLUMN_NAME") & " (" & dr.Item("DATA_TYPE") & "), ")
                Next

                ' Neue Tabelle
                sBuilder.Append(vbCrLf & vbCrLf)

            Next

            ' Verbindung trennen
            SbDB.CloseDB()

            ' Ausgabe
            My.Computer.Clipboard.SetText(sBuilder.ToString)
            MessageBox.Show("Database structure copied to clipboard!", "Database structure", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Else
            MessageBox.Show("Database is not opened!", "Database structure", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End If

    End Sub

    ''' <summary>
    ''' Keeps Label7 in step with the selection, for example "3 of 12 Dive(s) Selected."
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged

        Dim key As String = "%1 of %2 Dive(s) Selected."
        key = Replace(key, "%1", CStr(ListBox1.SelectedItems.Count))
        Label7.Text = Replace(key, "%2", CStr(ListBox1.Items.Count))

    End Sub

    ''' <summary>
    ''' Refills the server list each time it drops down. Each GetSQLServers row's first two columns
    ''' are joined with a backslash, so "HOST" and "SQLEXPRESS" give "HOST\SQLEXPRESS".
    ''' </summary>
    Private Sub cmbServer_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbServer.DropDown

        Cursor = Cursors.WaitCursor
        Dim IntCount As Integer
        Dim dt As DataTable = SbDB.GetSQLServers()

        ' List clear
        cmbServer.Items.Clear()

        ' fill list
        For IntCount = 0 To dt.Rows.Count - 1
            cmbServer.Items.Add(dt.Rows(IntCount).Item(0) & "\" & dt.Rows(IntCount).Item(1))
        Next
        Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Lists the databases on the chosen server, and does nothing while the server box is empty. It
    ''' switches SbDB to server mode, which btnRead_Click sets again before reading.
    ''' </summary>
    Private Sub cmbDatabase_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDatabase.DropDown

        If cmbServer.Text = "" Then Exit Sub

        Cursor = Cursors.WaitCursor

        SbDB.DBType = DBConn.DBTypes.SqlServerDB
        SbDB.DBServer = cmbServer.Text
        If SbDB.OpenDB Then

            Dim IntCount As Integer
            Dim dt As DataTable = SbDB.GetSQLDatabases()

            ' List clear
            cmbDatabase.Items.Clear()

            ' fill list
            For IntCount = 0 To dt.Rows.Count - 1

                ' master, model, tempdb and msdb are the SQL Server system databases and are
                ' skipped, so only user databases appear.
                Select Case dt.Rows(IntCount).Item(0)
                    Case "master", "model", "tempdb", "msdb"
                        ' nur anwenderdatenbanken eintragen
                    Case Else
                        cmbDatabase.Items.Add(dt.Rows(IntCount).Item(0))
                End Select

            Next
            SbDB.CloseDB()
        End If
        Cursor = Cursors.Default

    End Sub

#Region "Background worker"


    ''' <summary>
    ''' Import runs entirely on the worker thread; its progress and log reach the UI through the two
    ''' handlers below.
    ''' </summary>
    Private Sub BWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles BWorker.DoWork
        Import()
    End Sub

    ''' <summary>
    ''' Shows the UserState text passed to ReportProgress; this handler runs on the UI thread.
    ''' </summary>
    Private Sub BWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
        Label10.Text = e.UserState.ToString()
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after Import returns. It swaps the progress label for the finished
    ''' label and shows the log in txtProt.
    ''' </summary>
    Private Sub BWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted

        Label10.Visible = False
        Label11.Visible = True
        txtProt.Text = strProt
        btnClose.Enabled = True

    End Sub

#End Region

    ''' <summary>
    ''' Windows Vista reports OS version 6.0, so any version 6.0 or higher counts, including later
    ''' releases.
    ''' </summary>
    Public Shared Function RunsOnVista() As Boolean
        Return System.Environment.OSVersion.Version >= New Version(6, 0)
    End Function

    ''' <summary>
    ''' Turns a database blob into an Image. DBNull gives Nothing, and so does any value that is not
    ''' a byte array or cannot be decoded.
    ''' </summary>
    Public Shared Function ImageFromBlob(ByVal DBItem As Object) As Image
        If IsDBNull(DBItem) Then Return Nothing
        Dim MemStream As System.IO.MemoryStream
        Dim RetImage As Image
        Try
            ' Image.FromStream needs its stream to stay open for as long as the image is used, so
            ' MemStream is not closed here.
            MemStream = New System.IO.MemoryStream(CType(DBItem, Byte()))
            RetImage = Image.FromStream(MemStream)
            Return RetImage
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Encodes the image as PNG and returns its bytes in a new array sized to the encoded data.
    ''' </summary>
    Public Shared Function ImageToBlob(ByVal DBImage As Image) As Byte()
        Dim MemStream As New System.IO.MemoryStream
        DBImage.Save(MemStream, System.Drawing.Imaging.ImageFormat.Png)
        ' The array is sized to the stream length. The position is reset to 0 because Save leaves
        ' it at the end, so Read copies every byte from the start.
        Dim BlobData As Byte() = New Byte(CInt(MemStream.Length) - 1) {}
        MemStream.Position = 0
        MemStream.Read(BlobData, 0, CInt(MemStream.Length))
        Return BlobData
    End Function

End Class
