' Exports the dive log held in the inherited dive table to one of two Android formats, selected
' through AndroidFormat, which also switches the save-dialog filter. Export dispatches to
' ExportObtaVan or ExportScubaLog. ExportObtaVan writes one pipe-separated UTF-8 text line per
' dive. ExportScubaLog creates a SQLite file with a fixed schema and fills its Dives, DiveSites
' and Certifications tables. Both paths skip deleted dive rows, stop after ten written dives when
' the program is not registered, and raise ExportProgress per row and ExportComplete when they
' finish normally.
Imports System.Text
Imports Alrevo.Converter
Imports Alrevo.Converter.Format

Namespace Alrevo.Export
  Public Class Android
    Inherits ExportBase

    ''' <summary>
    ''' Uses file-dialog filter syntax, "description|pattern". The AndroidFormat setter keeps it in
    ''' step, and this initial value matches the default ObtaVan format.
    ''' </summary>
    Public SaveFileFilter As String = "Android Dive Log (*.txt)|*.txt"
    Public Enum eAndroidFormat
      ObtaVan = 1
      ScubaLog = 2
    End Enum

    Public Event ExportProgress(ByVal Progress As Integer, ByVal Message As String)
    Public Event ExportComplete()
    Public Event ExportError(ByVal Message As String)

    ''' <summary>
    ''' Read by Export to choose the writer; a value outside the two enum members makes Export do
    ''' nothing.
    ''' </summary>
    Private m_AndroidFormat As eAndroidFormat = eAndroidFormat.ObtaVan
    Public Property AndroidFormat() As eAndroidFormat
      Get
        Return m_AndroidFormat
      End Get
      Set(value As eAndroidFormat)
        m_AndroidFormat = value
        ' A value outside the enum leaves the previous filter unchanged.
        Select Case m_AndroidFormat
          Case eAndroidFormat.ObtaVan
            SaveFileFilter = "Android Dive Log (*.txt)|*.txt"
          Case eAndroidFormat.ScubaLog
            SaveFileFilter = "Android SCUBALog (*.db)|*.db"
        End Select
      End Set
    End Property

    Public Sub New()
      ' Joins City and Country into one field of the ObtaVan line, giving "City, Country".
      m_LocSeperator = ", "
    End Sub

    ''' <summary>
    ''' Builds the semicolon-separated gas field of an ObtaVan line. With O2 32, He 0, SupplyType 0,
    ''' MinPPO2 0.18, MaxPPO2 1.4, and no UUID or Updated value, the result is
    ''' "0;0;0;1;32;68;0;0.18;1.4;;;;".
    ''' </summary>
    Private Function GetOptionString(ByVal DBRow As DataRow) As String
      ' Supply Version;O2 Content;Supply Type;Constant PO2;SetPO2;MinPO2;Bailout Supply??
      Dim dtm0 As DateTime = New DateTime(1970, 1, 1)
      Dim sOpt As String = "0;0;0;"
      Dim o2, n2, he As Double

      o2 = ToNumericDbl(DBRow("O2"))
      he = ToNumericDbl(DBRow("He"))
      ' A missing or zero O2 value is treated as air, so n2 becomes 79 minus the helium
      ' percentage.
      If o2 = 0 Then o2 = 21
      n2 = 100 - o2 - he

      ' Supply type 0 is written as Air only when O2 is exactly 21. Any other value for open
      ' circuit counts as EANx, and any non-zero supply type gives the constant-PO2 code.
      If ToNumericInt(DBRow("SupplyType")) = 0 Then
        If o2 = 21 Then
          sOpt = sOpt & "0;"         ' O2 Content = Air
        Else
          sOpt = sOpt & "1;"         ' O2 Content = EANx
        End If
      Else
        sOpt = sOpt & "2;"           ' O2 Content = Constant PO2
      End If
      sOpt = sOpt & CommaToPeriod(o2) & ";" & CommaToPeriod(n2) & ";" & CommaToPeriod(he) & ";"
      sOpt = sOpt & CommaToPeriod(ToNumericDbl(DBRow("MinPPO2"))) & ";" & CommaToPeriod(ToNumericDbl(DBRow("MaxPPO2"))) & ";"
      sOpt = sOpt & ";"

      If Not IsNull(DBRow("UUID")) Then
        ' The Guid constructor throws on text that is not a valid GUID; a valid one is re-emitted
        ' in the hyphenated default format.
        sOpt = sOpt & ";" & New Guid(DBRow("UUID").ToString).ToString
      Else
        sOpt = sOpt & ";"
      End If

      If Not IsNull(DBRow("Updated")) Then
        Dim dtDate As Date
        dtDate = CDate(DBRow("Updated"))
        sOpt = sOpt & ";" & dtDate.Subtract(dtm0).TotalMilliseconds.ToString()
      Else
        sOpt = sOpt & ";"
      End If

      Return sOpt
    End Function

    ''' <summary>
    ''' Returns latitude and longitude as two fields joined by Seperator, with "0.0" for either
    ''' coordinate that is empty.
    ''' </summary>
    Private Function GetLatLon(ByVal DBRow As DataRow, ByVal Seperator As String) As String
      Dim Lat As String = "0.0"
      Dim Lon As String = "0.0"

      If ToNormalString(DBRow("Lat")) <> "" Then
        Lat = CommaToPeriod(Geo.WG84ToDouble(CStr(DBRow("Lat"))))
      End If
      If ToNormalString(DBRow("Lon")) <> "" Then
        Lon = CommaToPeriod(Geo.WG84ToDouble(CStr(DBRow("Lon"))))
      End If

      Return Lat & Seperator & Lon
    End Function

    ''' <summary>
    ''' Values other than the two enum members fall through, and nothing is written.
    ''' </summary>
    Public Overrides Sub Export()
      Select Case m_AndroidFormat
        Case eAndroidFormat.ObtaVan
          ExportObtaVan()
        Case eAndroidFormat.ScubaLog
          ExportScubaLog()
      End Select
    End Sub

    ''' <summary>
    ''' Each line's fields are positional, so inserting or reordering an Append shifts every later
    ''' field the reader expects.
    ''' </summary>
    Private Sub ExportObtaVan()
      Dim sb As New StringBuilder
      Dim P As Integer
      Dim sep As String = "|"

      ' Append is False, so an existing file is overwritten; Encoding.UTF8 makes the StreamWriter
      ' emit a byte-order mark.
      Dim sw As New System.IO.StreamWriter(m_ExportFile, False, System.Text.Encoding.UTF8)
      Try
      P = 0
      Dim DiveCounter As Integer = 0
      For Each row As DataRow In m_DiveTable.Rows
        If row.RowState <> DataRowState.Deleted Then
          sb = New StringBuilder

          ' Build Date
          Dim dtDate As Date = CombineDateTime(CDate(row("Divedate")), row("Entrytime"))
          sb.Append(row("Number")).Append(sep)
          sb.Append(ToNormalString(row("Place"))).Append(sep)
          sb.Append(ToNormalString(row("City"))).Append(m_LocSeperator).Append(ToNormalString(row("Country"))).Append(sep)
          ' Comments are reduced from RTF to plain text and line breaks become "~~", keeping each
          ' dive on a single line.
          sb.Append(RTF.ReplaceLineFeed(RTF.ToText(ToNormalString(row("Comments"))), "~~")).Append(sep)
          sb.Append(GetOptionString(row)).Append(sep)
          ' GetLatLon is given the pipe separator, so it contributes two fields.
          sb.Append(GetLatLon(row, sep)).Append(sep)
          sb.Append(dtDate.Year).Append(sep)
          ' The month is written zero-based, so March is written as 2.
          sb.Append(dtDate.Month - 1).Append(sep)
          sb.Append(dtDate.Day).Append(sep)
          sb.Append(dtDate.Hour).Append(sep)
          sb.Append(dtDate.Minute).Append(sep)

          sb.Append(ToNormalString(row("Buddy"))).Append(sep)
          sb.Append("").Append(sep)       'Signature
          sb.Append("").Append(sep)       'name of dive master
          sb.Append("0").Append(sep)      'dive type
          sb.Append("0").Append(sep)      'Water Type
          sb.Append(CommaToPeriod(ToNumericDbl(row("PresS")))).Append(sep) 'Starting Pressure
          sb.Append(CommaToPeriod(ToNumericDbl(row("PresE")))).Append(sep) 'Ending Pressure
          ' The Surfint text is converted to a TimeSpan and CInt rounds its total minutes, so
          ' "1:30" becomes 90.
          sb.Append(CInt(ToSurfaceInterval(ToNormalString(row("Surfint"))).TotalMinutes)).Append(sep) 'Surface interval in minutes
          sb.Append("0").Append(sep) 'Altitude
          sb.Append("0").Append(sep) 'O2 of Tank
          sb.Append("0.0").Append(sep) 'CNS of Dive
          sb.Append(CommaToPeriod(ToNumericDbl(row("Airtemp")))).Append(sep)
          sb.Append(CommaToPeriod(ToNumericDbl(row("Watertemp")))).Append(sep)
          sb.Append(CommaToPeriod(ToNumericDbl(row("Depth")))).Append(sep)
          sb.Append(ToNumericInt(row("Divetime"))).Append(sep)
          sb.Append("0").Append(sep)
          sb.Append("0").Append(sep)
          sb.Append("0.0").Append(sep)
          sb.Append(CommaToPeriod(ToNumericDbl(row("Weight")))).Append(sep) ' Weight
          ' The last field has no trailing separator.
          sb.Append("0")                 ' Tank Material
          sw.WriteLine(sb.ToString())
          DiveCounter += 1
          ' The loop exits right after the tenth written dive and skips the progress event below,
          ' so an unregistered export never reports 100 percent.
          If Not Common.IsRegistered AndAlso DiveCounter = 10 Then
            Exit For
          End If
        End If
        ' P counts every row, deleted ones included, so the percentage is relative to the whole
        ' table.
        P += 1
        RaiseEvent ExportProgress(CInt((P / m_DiveTable.Rows.Count) * 100), Common.lngDLL.LoadText(12036) & " " & P.ToString & "/" & m_DiveTable.Rows.Count.ToString)
      Next
      Finally
        ' The file is closed even when a row throws. ExportComplete is raised only after a normal
        ' finish.
        sw.Close()
      End Try
      RaiseEvent ExportComplete()
    End Sub

    ''' <summary>
    ''' Builds a new SQLite database in the ScubaLog layout. Dives come from the in-memory dive
    ''' table, while sites and certifications are read from the main log database.
    ''' </summary>
    Private Sub ExportScubaLog()
      Dim row, DBRow As DataRow
      Dim table As DataTable
      Dim dc As New DBConn
      Dim P, DiveCounter As Integer
      Dim Tmp As String
      Dim i As Integer
      Dim dtDate, dtDate0 As Date
      Dim dDiveTime, dTotalDiveTime As Double
      Dim ts As New TimeSpan
      ' Carries the previous dive's end pressure group into the next dive's last_pressure_group. A
      ' single space stands in for an empty value.
      Dim strPGBefore As String = " "
      dtDate0 = New DateTime(1970, 1, 1)
      ts = Nothing

      DeleteFile()

      P = 0
      DiveCounter = 0
      dTotalDiveTime = 0.0
      strPGBefore = " "

      'Export Database
      dc.DBType = DBConn.DBTypes.SQLiteDB
      dc.DBFile = m_ExportFile
      Dim UseMetric As Boolean
      ' Imperial output is used only when all five unit settings are imperial; if any one is
      ' metric, every value is written in metric.
      If Common.UnitFeet AndAlso Common.UnitCuft AndAlso Common.UnitPsi AndAlso Common.UnitFahrenh And Common.UnitLbs Then
        UseMetric = False
      Else
        UseMetric = True
      End If
      ' On failure, a message box is shown and the method returns without raising ExportComplete.
      If Not dc.OpenDB() Then
        System.Windows.MessageBox.Show("Error opening SQLite database!", "Converting...", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        Return
      End If
      ' Sets the schema version and creates the tables and the locale row before any rows are
      ' inserted.
      dc.SQLQuery("PRAGMA user_version = 3")
      dc.SQLQuery("CREATE TABLE android_metadata (locale TEXT)")
      dc.SQLQuery("CREATE TABLE Certifications(_id INTEGER PRIMARY KEY AUTOINCREMENT, certification_number INTEGER NOT NULL, certification_date INTEGER NOT NULL, certification TEXT NOT NULL, certification_agency_number TEXT, certification_card_image BLOB, certification_dive_shop TEXT, certification_instructor TEXT, certification_instructor_number TEXT, certification_notes TEXT, certification_photos TEXT)")
      dc.SQLQuery("CREATE TABLE Dives(_id INTEGER PRIMARY KEY AUTOINCREMENT, dive_number INTEGER NOT NULL, date INTEGER NOT NULL,location TEXT NOT NULL,latitude FLOAT, longitude FLOAT, dive_shop TEXT, boat_shore TEXT, last_time_out INTEGER, last_pressure_group TEXT, surface_interval INTEGER, time_in INTEGER NOT NULL, start_pressure_group TEXT, max_depth TEXT, safety_stop INTEGER, time_out INTEGER NOT NULL, actual_bottom_time INTEGER NOT NULL, residual_nitrogen_time INTEGER, total_bottom_time INTEGER, end_pressure_group TEXT, cumulative_dive_time INTEGER NOT NULL, visibility TEXT, temperature TEXT, weather TEXT, water TEXT, computer TEXT, tank TEXT, gas TEXT, start_pressure TEXT, end_pressure TEXT, thermal TEXT, weight TEXT, notes TEXT, photos TEXT, buddy TEXT, buddy_signature BLOB, owsi_dm TEXT, owsi_dm_signature BLOB, owsi_dm_number TEXT, ppO2 FLOAT DEFAULT 0, ead TEXT, exposure_O2 INTEGER DEFAULT 0, cumulative_exposure_O2 INTEGER DEFAULT 0, measure_in INTEGER DEFAULT 0)")
      dc.SQLQuery("CREATE TABLE DiveSites(_id INTEGER PRIMARY KEY AUTOINCREMENT, site_number INTEGER NOT NULL UNIQUE, site_name TEXT NOT NULL, site_location TEXT, site_latitude FLOAT, site_longitude FLOAT, site_dive_shop TEXT, site_boat_shore TEXT, site_type TEXT, site_min_depth TEXT, site_max_depth TEXT, site_avg_depth TEXT, site_visibility TEXT, site_temperature TEXT, site_water TEXT, site_notes TEXT, site_photos TEXT, site_measure_in INTEGER DEFAULT 0)")
      dc.SQLQuery("CREATE TABLE Photos(_id INTEGER PRIMARY KEY AUTOINCREMENT, uri TEXT NOT NULL, photo BLOB NOT NULL, number_of_uses INTEGER NOT NULL)")
      dc.SQLQuery("INSERT INTO android_metadata (locale) VALUES ('en_US')")

      'Export Dives
      dc.LoadData("SELECT * FROM Dives WHERE _id=-1", "Dives")
      table = dc.DBTable
      For Each DBRow In m_DiveTable.Rows
        If DBRow.RowState <> DataRowState.Deleted Then
          'Set Row Content
          row = table.NewRow
          dDiveTime = ToNumericDbl(DBRow("Divetime"))
          ' A running total over the exported dives in table order, stored as
          ' cumulative_dive_time.
          dTotalDiveTime = dTotalDiveTime + dDiveTime

          row("dive_number") = DBRow("Number")
          row("location") = ToNormalString(DBRow("Place"))
          row("actual_bottom_time") = dDiveTime
          row("total_bottom_time") = dDiveTime
          row("cumulative_dive_time") = dTotalDiveTime
          row("weather") = DBRow("Weather")
          row("water") = DBRow("Surface")
          row("computer") = DBRow("Computer")
          row("gas") = Logbook.Tank.ToGasString(ToNumericDbl(DBRow("O2")), ToNumericDbl(DBRow("He")))
          row("thermal") = DBRow("Divesuit")
          row("notes") = RTF.ToText(ToNormalString(DBRow("Comments")))
          row("buddy") = DBRow("Buddy")
          row("ppO2") = DBRow("MaxPPO2")

          ' -1 is written for these values, which the source row does not supply.
          row("last_time_out") = -1
          row("safety_stop") = -1
          row("residual_nitrogen_time") = -1
          ' measure_in is 1 for imperial and 2 for metric; the DiveSites loop repeats the same
          ' encoding.
          If Not UseMetric Then
            row("measure_in") = 1
          Else
            row("measure_in") = 2
          End If

          ' Depth in feet is rounded to whole numbers, while metric depth keeps one decimal.
          If Not UseMetric AndAlso Not IsNull(DBRow("Depth")) Then
            Tmp = ToNumericString(Calculations.Units.ToFeet(CSng(DBRow("Depth"))), 0)
          Else
            Tmp = ToNumericString(DBRow("Depth"), 1)
          End If
          row("max_depth") = CommaToPeriod(Tmp)

          i = ToNumericInt(DBRow("Entry"))
          ' Lookup indices are range-checked before use, so entry types outside 1 to 2 leave
          ' boat_shore unset.
          If i > 0 AndAlso i <= 2 Then
            row("boat_shore") = Logbook.Collections.GetEntryList()(i)
          End If

          i = ToNumericInt(DBRow("Visibility"))
          ' Only visibility codes 0 to 3 are written, with VisHor appended in parentheses.
          If i >= 0 AndAlso i <= 3 Then
            Tmp = CombineStrings(Logbook.Collections.GetVisibilityList()(i), " (", ToNormalString(DBRow("VisHor")), ")")
            row("visibility") = Tmp
          End If

          i = ToNumericInt(DBRow("Tanktype"))
          If i > 0 AndAlso i <= 3 Then
            ' Tank types 1 to 3 add their name in parentheses after the size; other codes add
            ' nothing.
            Tmp = " (" & Logbook.Collections.GetTankTypeList()(i) & ")"
          Else
            Tmp = ""
          End If
          ' The cubic-feet conversion uses the working pressure when PresW is present.
          If Not UseMetric AndAlso Not IsNull(DBRow("Tanksize")) Then
            If IsNull(DBRow("PresW")) Then
              Tmp = ToNumericString(Calculations.Units.ToCuFt(CSng(DBRow("Tanksize"))), 1) & Tmp
            Else
              Tmp = ToNumericString(Calculations.Units.ToCuFt(CSng(DBRow("Tanksize")), CSng(DBRow("PresW"))), 1) & Tmp
            End If
          Else
            Tmp = ToNumericString(DBRow("Tanksize"), 1) & Tmp
          End If
          row("tank") = CommaToPeriod(Tmp)

          If Not UseMetric AndAlso Not IsNull(DBRow("PresS")) Then
            Tmp = ToNumericString(Calculations.Units.ToPSI(CSng(DBRow("PresS"))))
          Else
            Tmp = ToNumericString(DBRow("PresS"))
          End If
          row("start_pressure") = CommaToPeriod(Tmp)

          If Not UseMetric AndAlso Not IsNull(DBRow("PresE")) Then
            Tmp = ToNumericString(Calculations.Units.ToPSI(CSng(DBRow("PresE"))))
          Else
            Tmp = ToNumericString(DBRow("PresE"))
          End If
          row("end_pressure") = CommaToPeriod(Tmp)

          If Not UseMetric AndAlso Not IsNull(DBRow("Watertemp")) Then
            Tmp = ToNumericString(Calculations.Units.ToFahrenheit(CSng(DBRow("Watertemp"))), 1)
          Else
            Tmp = ToNumericString(DBRow("Watertemp"), 1)
          End If
          row("temperature") = CommaToPeriod(Tmp)

          If Not UseMetric AndAlso Not IsNull(DBRow("Weight")) Then
            Tmp = ToNumericString(Calculations.Units.ToLbs(CSng(DBRow("Weight"))), 1)
          Else
            Tmp = ToNumericString(DBRow("Weight"), 1)
          End If
          row("weight") = CommaToPeriod(Tmp)

          ' The order matters: last_pressure_group must be written before strPGBefore is
          ' overwritten with this dive's start and then end group.
          row("last_pressure_group") = strPGBefore
          strPGBefore = ToNormalString(DBRow("PGStart"))
          If strPGBefore = "" Then strPGBefore = " "
          row("start_pressure_group") = strPGBefore
          strPGBefore = ToNormalString(DBRow("PGEnd"))
          If strPGBefore = "" Then strPGBefore = " "
          row("end_pressure_group") = strPGBefore

          ' SQLScalar is given -1 as its fallback, so the text "-1" means no matching shop, and
          ' dive_shop stays empty.
          Tmp = ToNormalString(Common.LogDB.SQLScalar("SELECT ShopName FROM Shop WHERE ID=" & ToNumericInt(DBRow("ShopID")).ToString, -1))
          If Tmp <> "-1" Then
            row("dive_shop") = Tmp
          End If

          ' date holds minutes since 1970-01-01, and time_in holds minutes after midnight, so
          ' 14:35 gives 875.
          dtDate = CombineDateTime(DBRow("Divedate"), DBRow("Entrytime"))
          row("date") = dtDate.Subtract(dtDate0).TotalMinutes
          row("time_in") = dtDate.Hour * 60 + dtDate.Minute
          ' time_out wraps past midnight: 23:30 plus 60 minutes gives 30.
          dtDate = dtDate.AddMinutes(dDiveTime)
          row("time_out") = dtDate.Hour * 60 + dtDate.Minute

          ' Unlike the text export, the surface interval is parsed with TimeSpan.TryParse; text
          ' that does not parse is stored as -1.
          If TimeSpan.TryParse(ToNormalString(DBRow("SurfInt")), ts) Then
            row("surface_interval") = ts.TotalMinutes
          Else
            row("surface_interval") = -1
          End If

          ' Missing coordinates leave latitude and longitude null, unlike the sites table below.
          If ToNormalString(DBRow("Lat")) <> "" Then
            row("latitude") = Geo.WG84ToDouble(CStr(DBRow("Lat")))
          End If
          If ToNormalString(DBRow("Lon")) <> "" Then
            row("longitude") = Geo.WG84ToDouble(CStr(DBRow("Lon")))
          End If

          'Add new Dive to Table
          table.Rows.Add(row)
          DiveCounter += 1

          ' The same ten-dive limit applies to unregistered copies; sites and certifications are
          ' exported in full regardless.
          If Not Common.IsRegistered AndAlso DiveCounter = 10 Then
            Exit For
          End If
        End If
        P += 1
        RaiseEvent ExportProgress(CInt((P / m_DiveTable.Rows.Count) * 100), Common.lngDLL.LoadText(12036) & " " & P.ToString & "/" & m_DiveTable.Rows.Count.ToString)
      Next
      ' All collected dive rows are written in one UpdateData call after the loop.
      dc.UpdateData(table)

      ' Export DiveSites
      Common.LogDB.LoadData("SELECT * FROM Place", "Place")
      dc.LoadData("SELECT * FROM DiveSites WHERE _id=-1", "Sites")
      table = dc.DBTable
      For Each DBRow In Common.LogDB.DBTable.Rows
        'Set Row Content
        row = table.NewRow
        row("site_number") = DBRow("ID")
        row("site_name") = ToNormalString(DBRow("Place"))
        row("site_water") = DBRow("WaterName")
        row("site_notes") = DBRow("Comments")
        If Not UseMetric Then
          row("site_measure_in") = 1
        Else
          row("site_measure_in") = 2
        End If
        If Not UseMetric AndAlso Not IsNull(DBRow("MaxDepth")) Then
          Tmp = ToNumericString(Calculations.Units.ToFeet(CSng(DBRow("MaxDepth"))), 0)
        Else
          Tmp = ToNumericString(DBRow("MaxDepth"), 1)
        End If
        row("site_max_depth") = CommaToPeriod(Tmp)

        If ToNormalString(DBRow("Lat")) <> "" Then
          row("site_latitude") = Geo.WG84ToDouble(CStr(DBRow("Lat")))
        Else
          ' Empty coordinates are stored as 91 and 181, values outside the valid latitude and
          ' longitude ranges, rather than as null.
          row("site_latitude") = 91
        End If
        If ToNormalString(DBRow("Lon")) <> "" Then
          row("site_longitude") = Geo.WG84ToDouble(CStr(DBRow("Lon")))
        Else
          row("site_longitude") = 181
        End If

        'Add new Site to Table
        table.Rows.Add(row)
      Next
      dc.UpdateData(table)

      'Export Certifications
      Common.LogDB.LoadData("SELECT * FROM Brevets", "Brevets")
      dc.LoadData("SELECT * FROM Certifications WHERE _id=-1", "Certifications")
      table = dc.DBTable
      For Each DBRow In Common.LogDB.DBTable.Rows
        'Set Row Content
        row = table.NewRow
        row("certification_number") = DBRow("ID")
        ' Stored as minutes since 1970-01-01, the same convention as the dive date.
        row("certification_date") = ToDateOrEmptyDate(DBRow("CertDate")).Subtract(dtDate0).TotalMinutes
        row("certification") = ToNormalString(DBRow("Brevet"))
        ' Organisation and card number are joined by a space into a single field.
        Tmp = ToNormalString(DBRow("Org")) & " " & ToNormalString(DBRow("Number"))
        row("certification_agency_number") = Tmp
        row("certification_card_image") = DBRow("Scan2")
        row("certification_instructor") = DBRow("Instructor")
        row("certification_instructor_number") = DBRow("InstructorNo")
        'Add new Certification to Table
        table.Rows.Add(row)
      Next
      dc.UpdateData(table)
      ' The database is closed only after all three tables are written, and ExportComplete
      ' follows.
      dc.CloseDB()

      RaiseEvent ExportComplete()
    End Sub

  End Class
End Namespace
