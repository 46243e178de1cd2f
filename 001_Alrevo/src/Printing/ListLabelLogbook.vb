' Feeds dive logbook records into a ListLabel report and handles the engine's callbacks for
' printing, previewing, designing and exporting. Each public entry point calls LoadData first.
' LoadData queries the selected dives into PrintTable, prepares user data, statistics and the
' contact QR image, and sets up the duplex page order. The engine then raises DefineVariables for
' detailed reports or DefineFields for list reports, once per record. Those handlers fill the
' shared profile, profile builder and signature objects for the current dive, which DrawUserObject
' later renders using settings stored in the template. PrintCounter drives progress and tells the
' engine when the last record is reached.
Imports System.Drawing
Imports System.Windows
Imports combit.ListLabel15
Imports Alrevo.Calculations
Imports Alrevo.Converter
Imports Alrevo.Logbook

Namespace Alrevo.Printing
	Public Class ListLabelLogbook
		Inherits ListLabelBase

#Region "Declaration"
		''' <summary>
		''' Declared WithEvents so the Handles clauses below receive the engine's define, draw, edit
		''' and print-option callbacks.
		''' </summary>
		Private WithEvents LL As New ListLabel

		''' <summary>
		''' These objects are reused for every record. The define handlers overwrite their data for
		''' the current dive, and the draw and edit handlers read or replace their settings, so
		''' their state carries over from one record to the next.
		''' </summary>
		Private clsProfile As New Logbook.Profile
		Private clsProfileB As New Logbook.ProfileBuilder
		Private clsProfileParam As New ProfileParameters(m_ReportType)
		Private clsSig As New Logbook.Signature
		Private clsSigParam As New SignatureParameters()

		Private clsStats As New Statistics.General


		''' <summary>
		''' Lookup tables loaded in LoadData and used to turn the stored dive type and equipment
		''' values into display strings.
		''' </summary>
		Private DiveTypeDict As Dictionary(Of Integer, DiveType)
		Private EquipmentDict As Dictionary(Of Integer, Equipment)

		'USER-Data
		Private UserData As DataTable

		'Statistics
		Private StatsDivetimeAll As Double
		''' <summary>
		''' Dive time totals in minutes, computed once in LoadData and added unchanged to every
		''' record's variables.
		''' </summary>
		Private StatsDivetimeToSel As Double
		Private StatsDivetimeBtSel As Double

		'QRCodes
		Private UserQR As Image

		'Duplex
		Private DuplexOrientation As Integer
		''' <summary>
		''' Duplex bookkeeping for SetPrintCounter: the orientation code taken from the layout,
		''' dives per page side, dives already placed on the current side, and whether the back side
		''' is being filled.
		''' </summary>
		Private DuplexDivesPerPage As Integer
		Private DuplexDivePageCount As Integer
		Private DuplexBack As Boolean


#End Region

#Region "Public Memberns"
		''' <summary>
		''' Raised by LoadData right after the query, depending on whether any dive was selected.
		''' </summary>
		Public Event DataAvailable()
		Public Event NoDataAvailable()

		''' <summary>
		''' Dive number range. LoadData filters with BETWEEN only when both values are greater than
		''' zero; otherwise only the base filter applies.
		''' </summary>
		Private m_StartNumber As Integer = 0
		Private m_EndNumber As Integer = 0
		Private m_ExportOnly As Boolean = False
		''' <summary>
		''' Replaced through the ExportPDF setter, which moves the PropertyChanged handler to the
		''' new object.
		''' </summary>
		Private m_ExportPDF As New ListLabelExportPDF

		''' <summary>
		''' Advances PrintCounter after each detailed record. Without duplex it adds 1. With duplex
		''' and N dives per side, the front pass steps by 2 and the back pass fills the gaps, so one
		''' front and one back side end on the next 2N boundary. For N=3 starting at 0, orientation
		''' 1 yields 2, 4, 1, 3, 5, 6 and orientation 2 yields 2, 4, 5, 3, 1, 6. With N=1 every call
		''' adds 1.
		''' </summary>
		Private Sub SetPrintCounter()
			If Duplex Then
				If Not DuplexBack Then
					' On the front side's last dive the counter jumps back into the same 2N block.
					' Orientation 1 goes to the block's first odd offset (for example 4 - 6 + 3 =
					' 1). Orientation 2 steps one forward to the last odd offset.
					If DuplexDivePageCount >= DuplexDivesPerPage - 1 Then
						If DuplexOrientation = 1 Then
							PrintCounter = PrintCounter - 2 * DuplexDivesPerPage + 3
						Else
							PrintCounter += 1
						End If
						DuplexDivePageCount = 0
						DuplexBack = True
					Else
						PrintCounter += 2
						DuplexDivePageCount += 1
					End If
				Else
					' On the back side's last dive both orientations land on the start of the next
					' 2N block. Orientation 1 adds 1 from start+2N-1; orientation 2 goes from
					' start+1 by subtracting 1 and adding 2N.
					If DuplexDivePageCount >= DuplexDivesPerPage - 1 Then
						If DuplexOrientation = 1 Then
							PrintCounter += 1
						Else
							PrintCounter = PrintCounter - 1 + 2 * DuplexDivesPerPage
						End If
						DuplexDivePageCount = 0
						DuplexBack = False
					Else
						If DuplexOrientation = 1 Then
							PrintCounter += 2
						Else
							PrintCounter -= 2
						End If
						DuplexDivePageCount += 1
					End If
				End If
			Else
				PrintCounter += 1
			End If
		End Sub

		Public Property StartNumber() As Integer
			Get
				Return m_StartNumber
			End Get
			Set(ByVal value As Integer)
				m_StartNumber = value
			End Set
		End Property

		Public Property EndNumber() As Integer
			Get
				Return m_EndNumber
			End Get
			Set(ByVal value As Integer)
				m_EndNumber = value
			End Set
		End Property

		Public Property ExportOnly() As Boolean
			Get
				Return m_ExportOnly
			End Get
			Set(ByVal value As Boolean)
				m_ExportOnly = value
			End Set
		End Property

		''' <summary>
		''' The getter copies the class's CompatibilityDL40 into the export settings before handing
		''' them out, and the setter takes the flag from the new object. ExportPropertyChanged keeps
		''' both in step while the object changes afterwards.
		''' </summary>
		Public Property ExportPDF() As ListLabelExportPDF
			Get
				m_ExportPDF.CompatibilityDL40 = CompatibilityDL40
				Return m_ExportPDF
			End Get
			Set(ByVal value As ListLabelExportPDF)
				RemoveHandler m_ExportPDF.PropertyChanged, AddressOf ExportPropertyChanged
				m_ExportPDF = value
				AddHandler m_ExportPDF.PropertyChanged, AddressOf ExportPropertyChanged
				CompatibilityDL40 = value.CompatibilityDL40
			End Set
		End Property

		Private _Owner As Window
		Public Property Owner() As Window
			Get
				Return _Owner
			End Get
			Set(ByVal value As Window)
				_Owner = value
			End Set
		End Property

		Private _Duplex As Boolean
		Public Property Duplex() As Boolean
			Get
				Return _Duplex
			End Get
			Set(ByVal value As Boolean)
				_Duplex = value
			End Set
		End Property

		''' <summary>
		''' Sets ReportFile as a side effect, then reads that template's layout. Duplex is offered
		''' only for detailed reports whose page holds several dives in one direction: orientation 1
		''' with one column and several rows, or orientation 2 with several columns and one row.
		''' LoadData uses the same pairing of orientation and layout count for DuplexDivesPerPage.
		''' </summary>
		Public ReadOnly Property DuplexAvailble(ByVal ReportFile As String) As Boolean
			Get
				Me.ReportFile = ReportFile

				If m_ReportType = Printing.eReportType.Detailed Then
					If GetPageOrientation = 1 AndAlso GetLayoutCountX = 1 AndAlso GetLayoutCountY > 1 Then
						Return True
					ElseIf GetPageOrientation = 2 AndAlso GetLayoutCountX > 1 AndAlso GetLayoutCountY = 1 Then
						Return True
					End If
				End If

				Return False
			End Get
		End Property

		Private Sub ExportPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
			CompatibilityDL40 = m_ExportPDF.CompatibilityDL40
		End Sub
#End Region

#Region "Initialize"
		''' <summary>
		''' Excluded column names are skipped by the define loops. ID is still read directly through
		''' GetValue, and Profile2 to Profile5 are read inside the Profile case.
		''' </summary>
		Public Sub New()
			ExcludedFields.AddRange(New String() {"ID", "UUID", "Updated", "Profile2", "Profile3", "Profile4", "Profile5"})

			LL.LicensingInfo = ListLabelLicense
			LL.Unit = LlUnits.Millimeter_1_10

			'DebugLogging
			If m_Debugging Then
				' The previous log file is deleted so the engine's log holds only the current
				' session.
				If IO.File.Exists(m_ErrorLog) Then
					IO.File.Delete(m_ErrorLog)
				End If

				LL.DebugLogFilePath = m_ErrorLog
				LL.Debug = LlDebug.Enabled Or LlDebug.LogToFile
			End If

			' Transparent backgrounds let the drawn signature and profile show the template's own
			' background.
			clsSig.BackColor1 = Color.Transparent
			clsSig.BackColor2 = Color.Transparent

			clsProfile.BackColor1 = Color.Transparent
			clsProfile.BackColor2 = Color.Transparent

			' The ExportPDF setter is not used for the initial object, so its handler is attached
			' here.
			AddHandler m_ExportPDF.PropertyChanged, AddressOf ExportPropertyChanged
		End Sub
#End Region

		''' <summary>
		''' Must run before every print, preview, design or export. It rebuilds PrintTable, resets
		''' PrintCounter and the duplex state, and reloads the lookup tables, user data, contact QR
		''' image and statistics that the define handlers read.
		''' </summary>
		Public Overrides Sub LoadData()
			'Load logbook data
			Dim Where As String
			' For example, start 10 and end 20 select Number BETWEEN 10 AND 20 combined with
			' m_WhereSQL; if either value is 0, only m_WhereSQL applies.
			If m_StartNumber > 0 And m_EndNumber > 0 Then
				Where = String.Format("SELECT Logbook.*, Country.FlagPic, Place.Lat, Place.Lon, Place.MapPath, Place.Rating, Place.Comments AS PlaceComments FROM (Logbook LEFT JOIN Place ON Logbook.PlaceID = Place.ID) LEFT JOIN Country ON Logbook.CountryID = Country.ID WHERE " & SQL.CombineWhere("Number BETWEEN {0} AND {1}", m_WhereSQL) & " ORDER BY Number", m_StartNumber, m_EndNumber)
			Else
				Where = "SELECT Logbook.*, Country.FlagPic, Place.Lat, Place.Lon, Place.MapPath, Place.Rating, Place.Comments AS PlaceComments FROM (Logbook LEFT JOIN Place ON Logbook.PlaceID = Place.ID) LEFT JOIN Country ON Logbook.CountryID = Country.ID " & SQL.CombineWhere(m_WhereSQL) & " ORDER BY Number"
			End If

			' DESC is appended after ORDER BY Number, reversing the dive order.
			If m_ReverseOrder Then
				Where &= " DESC"
			End If

			LogDB.LoadData(Where, "PrintTable")

			PrintTable = LogDB.DBTable

			If PrintTable.Rows.Count = 0 Then
				RaiseEvent NoDataAvailable()
			Else
				RaiseEvent DataAvailable()
			End If

			' Reset so that progress and last-record detection start from zero for this run.
			PrintCounter = 0

			If Duplex Then
				DuplexDivePageCount = 0
				DuplexBack = False
				' The layout count follows the orientation: columns for orientation 2, rows
				' otherwise.
				If GetPageOrientation = 2 Then
					DuplexOrientation = 2
					DuplexDivesPerPage = GetLayoutCountX
				Else
					DuplexOrientation = 1
					DuplexDivesPerPage = GetLayoutCountY
				End If

				' Blank rows are appended until the row count is a multiple of 2N, so the last
				' SetPrintCounter call lands exactly on the row count. For example, 7 dives with
				' N=3 are padded to 12 rows.
				If DuplexDivesPerPage > 1 Then
					Do While PrintTable.Rows.Count Mod (DuplexDivesPerPage * 2) <> 0
						PrintTable.Rows.Add(PrintTable.NewRow())
					Loop
				End If
			End If

			' Variable and field names get the prefix Log in compatibility mode and Logbook
			' otherwise. The draw and edit handlers compare object names built with the same
			' prefix.
			If m_CompatibilityDL40 Then Prefix = "Log" Else Prefix = "Logbook"

			'No file upgrade message
			If m_NoFileUpgradeWarning Then LL.Core.LlSetOption(LlOption.NoFileVersionUpgradeWarning, 1)

			'Profile darstellungsoptionen festlegen
			clsProfile.ProfileAsCurve = False
			' Profile drawing defaults are reset on each load. Export changes ProfileAsCurve
			' afterwards, so that change must follow this call.
			clsProfile.ShowDecoCeiling = True
			clsProfile.ShowAverage = False
			clsProfile.MarkerSize = 20
			DiveTypeDict = Collections.GetDiveTypeDict()
			EquipmentDict = Collections.GetEquipmentDict()

			'USER-Data laden und QR-Codes vorberechnen
			LogDB.LoadData("SELECT * FROM Personal", "Userdata")
			UserData = LogDB.DBTable

			'Es existieren keine UserData
			If UserData.Rows.Count = 0 Then
				' With no personal record, a new row with ID 1, a fresh UUID and the current UTC
				' time is saved. UserData.Rows(0) then exists for every later read in this class;
				' its other columns stay empty.
				Dim newRow As DataRow = UserData.NewRow
				newRow("ID") = 1
				newRow("UUID") = Guid.NewGuid()
				newRow("Updated") = DateTime.UtcNow

				UserData.Rows.Add(newRow)
				LogDB.UpdateData(UserData)
			End If

			Dim UserName As String = Buddy.BuddyToString(Converter.Format.ToNormalString(UserData.Rows(0).Item("FirstName")), Converter.Format.ToNormalString(UserData.Rows(0).Item("LastName")))
			Dim UserAddress As String = Converter.Format.ToNormalString(UserData.Rows(0).Item("Street")) & ", " & Converter.Format.ToNormalString(UserData.Rows(0).Item("City")) & ", " & Converter.Format.ToNormalString(UserData.Rows(0).Item("Zip"))

			' The contact QR image is built once per load because it depends only on user data.
			' The place QR code changes per dive and is built per record.
			UserQR = Tools.Graphic.GetQRContact(UserName, UserAddress, Converter.Format.ToNormalString(UserData.Rows(0).Item("Phone")), Converter.Format.ToNormalString(UserData.Rows(0).Item("Email")))

			'Statistics
			StatsDivetimeAll = clsStats.GetDiveTimeOverall.TotalMinutes
			' Totals in minutes: over all dives, over dives up to EndNumber, and between
			' StartNumber and EndNumber.
			StatsDivetimeToSel = clsStats.GetDiveTimeOverall(m_EndNumber).TotalMinutes
			StatsDivetimeBtSel = clsStats.GetDiveTimeOverall(m_StartNumber, m_EndNumber).TotalMinutes
		End Sub

		''' <summary>
		''' Each output mode reloads the data first, so repeated calls start from a fresh table and
		''' counter.
		''' </summary>
		Public Overrides Sub Print()
			LoadData()
			LL.Print(ProjectType, m_ReportFile, False, LlPrintMode.Normal, LlBoxType.NormalMeter, m_Title, True, "")
		End Sub

		Public Overrides Sub PrintPreview()
			LoadData()
			LL.Print(ProjectType, m_ReportFile, False, LlPrintMode.Preview, LlBoxType.NormalMeter, m_Title, False, "")
		End Sub

		Public Overrides Sub Design()
			LoadData()
			LL.Design(m_Title, ProjectType, m_ReportFile, False)
		End Sub

		Public Overrides Sub [Export]()
			LoadData()
			' Set after LoadData, which resets it to False, so only exports have ProfileAsCurve
			' enabled.
			clsProfile.ProfileAsCurve = True
			LL.Print(ProjectType, m_ReportFile, False, LlPrintMode.Export, LlBoxType.NormalMeter, m_Title, Not m_ExportOnly, "")
		End Sub

#Region "ListLabel"
		''' <summary>
		''' Raised by the engine for each record and in design mode. Per-dive values are added only
		''' for detailed reports. User-defined names, personal data, units, statistics and QR codes
		''' are added for every report type. The handler also fills the shared profile and signature
		''' objects that LL_DrawUserObject renders for this record.
		''' </summary>
		Private Sub LL_DefineVariables(ByVal sender As Object, ByVal e As DefineElementsEventArgs) Handles LL.DefineVariables
			Dim i, ID As Integer
			Dim MultipleTanks As Boolean

			' The dive ID keys the tank, bookmark, photo, fish, signature, trip-independent and
			' user-defined lookups below.
			ID = Format.ToNumericInt(GetValue("ID"))
			MultipleTanks = Dive.HasMultipleTanks(ID)
			Dim TankList As List(Of Tank) = Collections.GetTankList(ID)

			'Daten in Elemente übertragen
			If m_ReportType = Printing.eReportType.Detailed Then
				' Columns are mapped by name. Special columns get converted, looked-up or split
				' values; any other column falls through to a mapping by its data type.
				For i = 0 To PrintTable.Columns.Count - 1
					If Not ExcludedFields.Contains(GetName(i)) Then
						Select Case GetName(i)
							Case "Divetype"
								LL.Variables.Add(GetName(Prefix, i), DiveType.GetDiveTypeString(DiveTypeDict, Format.ToNormalString(GetValue(i))))
							Case "UsedEquip"
								LL.Variables.Add(GetName(Prefix, i), Equipment.GetEquipmentString(EquipmentDict, Format.ToNormalString(GetValue(i))))
							Case "Entrytime"
								LL.Variables.Add(GetName(Prefix, i), Format.ToTimeString(GetValue(i)))
								Dim exitTime As DateTime
								' Exit time is entry time plus Divetime minutes: entry 10:15 with
								' Divetime 47 gives 11:02. A null or unparsable entry time gives
								' an empty Exittime, so the variable still exists.
								If Not Format.IsNull(GetValue(i)) AndAlso DateTime.TryParse(GetValue(i), exitTime) Then
									LL.Variables.Add(GetName(Prefix, "Exittime"), Format.ToTimeString(exitTime.AddMinutes(Format.ToNumericDbl(GetValue("Divetime")))))
								Else
									LL.Variables.Add(GetName(Prefix, "Exittime"), "")
								End If
							Case "Comments"
								' Comments are offered twice, as the stored RTF and as plain text
								' converted from it.
								LL.Variables.Add(GetName(Prefix, i) & "RTF", Format.ToNormalString(GetValue(i)), LlFieldType.RTF)
								LL.Variables.Add(GetName(Prefix, i) & "TXT", RTF.ToText(Format.ToNormalString(GetValue(i))))
							Case "FlagPic"
								If Format.IsNull(GetValue(i)) Then
									' A null flag is sent as an empty drawing, so the variable
									' keeps its drawing type.
									LL.Variables.Add(GetName("Country", i), CStr(New Byte), LlFieldType.Drawing)
								Else
									LL.Variables.Add(GetName("Country", i), GetValue(i))
								End If
							Case "Lat", "Lon"
								LL.Variables.Add(GetName("Place", i), Format.ToNormalString(GetValue(i)))
							Case "MapPath"
								' The map image is requested under a per-dive name, PlaceMap
								' followed by the dive ID.
								LL.Variables.Add(GetName("Place", i), Photo.GetImageFile(Format.ToNormalString(GetValue(i)), "PlaceMap" & ID, 1000), LlFieldType.Drawing)
							Case "Rating"
								LL.Variables.Add(GetName("Place", i), Format.ToNumericInt(GetValue(i)))
							Case "PlaceComments"
								LL.Variables.Add(GetName("Place", "Comments"), Format.ToNormalString(GetValue(i)))
							' Unit conversions apply only to non-null values; nulls go through
							' ToNumericSng unconverted.
							Case "Depth"
								'Check unit
								If Common.UnitFeet AndAlso Not Format.IsNull(GetValue(i)) Then
									LL.Variables.Add(GetName(Prefix, i), Units.ToFeet(Format.ToNumericSng(GetValue(i))))
								Else
									LL.Variables.Add(GetName(Prefix, i), Format.ToNumericSng(GetValue(i)))
								End If
							' When a profile exists, the Profile case adds DepthAvg from the
							' profile builder instead. The stored column is skipped here so the
							' name is not defined twice.
							Case "DepthAvg"
								'Check unit
								If Not Format.IsNull(GetValue("Profile")) Then Continue For
								'Durchschnittstiefe hat selbst keinen Wert, aber wir können sie evl berechnen
								If Common.UnitFeet AndAlso Not Format.IsNull(GetValue(i)) Then
									LL.Variables.Add(GetName(Prefix, i), Units.ToFeet(Format.ToNumericSng(GetValue(i))))
								Else
									LL.Variables.Add(GetName(Prefix, i), Format.ToNumericSng(GetValue(i)))
								End If
							Case "Tanksize"
								'Check unit
								If Common.UnitCuft AndAlso Not Format.IsNull(GetValue(i)) Then
									' The cubic-foot conversion also needs the working pressure
									' PresW from the same row.
									LL.Variables.Add(GetName(Prefix, i), Units.ToCuFt(Format.ToNumericSng(GetValue(i)), Format.ToNumericSng(GetValue("PresW"))))
								Else
									LL.Variables.Add(GetName(Prefix, i), Format.ToNumericSng(GetValue(i)))
								End If
							Case "PresS", "PresE", "PresW"
								'Check unit
								If Common.UnitPsi AndAlso Not Format.IsNull(GetValue(i)) Then
									LL.Variables.Add(GetName(Prefix, i), Units.ToPSI(Format.ToNumericSng(GetValue(i))))
								Else
									LL.Variables.Add(GetName(Prefix, i), Format.ToNumericSng(GetValue(i)))
								End If
							Case "Airtemp", "Watertemp"
								'Check unit
								If Common.UnitFahrenh AndAlso Not Format.IsNull(GetValue(i)) Then
									LL.Variables.Add(GetName(Prefix, i), Units.ToFahrenheit(Format.ToNumericSng(GetValue(i))))
								Else
									LL.Variables.Add(GetName(Prefix, i), Format.ToNumericSng(GetValue(i)))
								End If
							Case "Weight"
								'Check unit
								If Common.UnitLbs AndAlso Not Format.IsNull(GetValue(i)) Then
									LL.Variables.Add(GetName(Prefix, i), Units.ToLbs(Format.ToNumericSng(GetValue(i))))
								Else
									LL.Variables.Add(GetName(Prefix, i), Format.ToNumericSng(GetValue(i)))
								End If
							' Rebuilds the profile builder for this dive from the sampling
							' interval and the five profile columns, then feeds it the tank list.
							' The gas, size, type, consumption and working-pressure strings are
							' collected one line per tank. The trailing line feed is trimmed
							' before the variables are added.
							Case "Profile"
								'Add Profile data
								clsProfileB.Clear()

								clsProfileB.Interval = Format.ToNumericInt(GetValue("ProfileInt"))
								clsProfileB(1) = Format.ToNormalString(GetValue("Profile"))
								clsProfileB(2) = Format.ToNormalString(GetValue("Profile2"))
								clsProfileB(3) = Format.ToNormalString(GetValue("Profile3"))
								clsProfileB(4) = Format.ToNormalString(GetValue("Profile4"))
								clsProfileB(5) = Format.ToNormalString(GetValue("Profile5"))

								clsProfileB.CalcValues()

								'Tankliste
								clsProfile.TankList.Clear()
								Dim tanklistGas, tanklistSize, TanklistType, tanklistPresC, tanklistPresW As String
								tanklistGas = ""
								tanklistSize = ""
								TanklistType = ""
								tanklistPresC = ""
								tanklistPresW = ""
								For Each currTank As Tank In TankList
									' A tank ID already in the profile's list is skipped, so a
									' duplicate tank appears neither in the builder nor in the
									' text lists.
									If Not clsProfile.TankList.ContainsKey(currTank.ID) Then
										clsProfile.TankList.Add(currTank.ID, currTank)
										clsProfileB.TankList.Add(currTank)
										tanklistGas &= currTank.ToGasString & vbLf
										tanklistSize &= currTank.ToTanksizeString & vbLf
										TanklistType &= currTank.ToTanktypeString & vbLf
										tanklistPresC &= currTank.ToConsumptionString & vbLf
										tanklistPresW &= currTank.ToPresWString & vbLf
									End If
								Next
								' The rebreather flag, tanks and markers are used when clsProfile
								' is set up, which happens below after the SAC values are known.
								clsProfile.IsRebreather = Dive.IsRebreatherDive(TankList)
								clsProfile.ProfileB = clsProfileB

								'Markerliste
								clsProfile.MarkerList = Collections.GetBookmarkList(ID)
								clsProfile.MarkerType = Profile.eMarkerType.Dot
								clsProfile.MarkerColor = Color.Goldenrod

								' Only a placeholder is registered here; the drawing happens in
								' LL_DrawUserObject from clsProfile's state.
								LL.Variables.AddUserObject(GetName(Prefix, "Profile"), "", True)
								LL.Variables.Add(GetName(Prefix, "TanklistGas"), tanklistGas.TrimEnd(vbLf))
								LL.Variables.Add(GetName(Prefix, "TanklistSize"), tanklistSize.TrimEnd(vbLf))
								LL.Variables.Add(GetName(Prefix, "TanklistType"), TanklistType.TrimEnd(vbLf))
								LL.Variables.Add(GetName(Prefix, "TanklistPresC"), tanklistPresC.TrimEnd(vbLf))
								LL.Variables.Add(GetName(Prefix, "TanklistPresW"), tanklistPresW.TrimEnd(vbLf))

								' Lets the template test which of the five profile slots hold
								' data.
								LL.Variables.Add(GetName(Prefix, "Profile1Available"), clsProfileB.ProfileAvailable(1))
								LL.Variables.Add(GetName(Prefix, "Profile2Available"), clsProfileB.ProfileAvailable(2))
								LL.Variables.Add(GetName(Prefix, "Profile3Available"), clsProfileB.ProfileAvailable(3))
								LL.Variables.Add(GetName(Prefix, "Profile4Available"), clsProfileB.ProfileAvailable(4))
								LL.Variables.Add(GetName(Prefix, "Profile5Available"), clsProfileB.ProfileAvailable(5))

								'Average Depth
								If Not Format.IsNull(GetValue("Profile")) Then LL.Variables.Add(GetName(Prefix, "DepthAvg"), clsProfileB.AvgDepth)
							Case "Signature"
								clsSig.SignatureString = Format.ToNormalString(GetValue(i))
								' The low-resolution signature comes from the logbook row. The
								' high-resolution one comes from the Signature table by LogID,
								' defaulting to an empty string.
								clsSig.SignatureStringHighRes = Format.ToNormalString(LogDB.SQLScalar("SELECT First(Signature) AS Signature FROM Signature WHERE LogID=" & ID, ""))
								LL.Variables.AddUserObject(GetName(Prefix, "Signature"), "", True)
							Case "TripID"
								' When no trip matches, the default -1 comes back, is compared as
								' the text "-1", and becomes an empty name.
								Dim TripName As String = Format.ToNormalString(LogDB.SQLScalar("SELECT First(TripName) AS TripName FROM Trip WHERE ID=" & Format.ToNumericInt(GetValue(i)), -1))
								If TripName = "-1" Then TripName = ""
								LL.Variables.Add(GetName(Prefix, i), Format.ToNumericInt(GetValue(i)), LlFieldType.Numeric)
								LL.Variables.Add(GetName(Prefix, "Trip"), TripName, LlFieldType.Text)
							Case "ShopID"
								Dim ShopName As String = Format.ToNormalString(LogDB.SQLScalar("SELECT First(ShopName) AS ShopName FROM Shop WHERE ID=" & Format.ToNumericInt(GetValue(i)), -1))
								If ShopName = "-1" Then ShopName = ""
								LL.Variables.Add(GetName(Prefix, i), Format.ToNumericInt(GetValue(i)), LlFieldType.Numeric)
								LL.Variables.Add(GetName(Prefix, "Shop"), ShopName, LlFieldType.Text)
							Case Else
								' Remaining columns are mapped by data type. A null date is sent
								' as an empty Date value, and numbers are sent as strings marked
								' numeric.
								Select Case GetColumnTypeCode(i)
									Case TypeCode.DateTime
										If Format.IsNull(GetValue(i)) Then
											LL.Variables.Add(GetName(Prefix, i), "", LlFieldType.Date)
										Else
											LL.Variables.Add(GetName(Prefix, i), CType(GetValue(i), DateTime))
										End If
									Case TypeCode.String
										LL.Variables.Add(GetName(Prefix, i), Format.ToNormalString(GetValue(i)), LlFieldType.Text)
									Case TypeCode.Double, TypeCode.Int32, TypeCode.Decimal
										LL.Variables.Add(GetName(Prefix, i), CStr(Format.ToNumericDbl(GetValue(i))), LlFieldType.Numeric)
									Case Else
										LL.Variables.Add(GetName(Prefix, i), GetValue(i))
								End Select
						End Select
					End If
				Next

				'Fisharten anhängen
				LL.Variables.Add(GetName(Prefix, "FishNames"), Fish.GetFishString(ID))

				'Unterschriften laden
				Dim SignByteArr() As Byte
				' The first stamp stored for this dive. Without one, an empty drawing is defined
				' so the template's reference still resolves.
				SignByteArr = Format.ToNothing(LogDB.SQLScalar("SELECT First(Stamp) AS Stamp FROM Signature WHERE LogID=" & ID, Nothing))
				If SignByteArr Is Nothing Then
					LL.Variables.Add(GetName(Prefix, "Stamp"), CStr(New Byte), LlFieldType.Drawing)
				Else
					LL.Variables.Add(GetName(Prefix, "Stamp"), SignByteArr)
				End If

				' SAC comes from the per-tank dictionary for multiple tanks, otherwise from the
				' imperial or metric single-tank calculation. Compatibility mode sends it as text
				' rounded to two decimals, so 14.567 becomes 14.57; otherwise the raw Double is
				' sent.
				Dim sac As Double
				Dim listOfDiveTanks As Dictionary(Of Integer, Tank) = Nothing
				'SAC-Rate
				If m_CompatibilityDL40 Then
					If MultipleTanks Then
						listOfDiveTanks = Calculations.SAC.GetMultipleTankSAC(ID, Not Common.UnitCuft)
						sac = Calculations.SAC.GetMultipleTankSAC(listOfDiveTanks)
					Else
						If Common.UnitCuft Then
							sac = Calculations.SAC.GetImperialSAC(ID)
						Else
							sac = Calculations.SAC.GetMetricSAC(ID)
						End If
					End If
					LL.Variables.Add(GetName(Prefix, "SAC"), Math.Round(sac, 2).ToString)
				Else
					If MultipleTanks Then
						listOfDiveTanks = Calculations.SAC.GetMultipleTankSAC(ID, Not Common.UnitCuft)
						sac = Calculations.SAC.GetMultipleTankSAC(listOfDiveTanks)
					Else
						If Common.UnitCuft Then
							sac = Calculations.SAC.GetImperialSAC(ID)
						Else
							sac = Calculations.SAC.GetMetricSAC(ID)
						End If
					End If
					LL.Variables.Add(GetName(Prefix, "SAC"), sac)
				End If

				' Per-tank SAC values are copied into the builder's tanks by ID, and a single tank
				' gets the overall value. The builder's tank list is filled only in the Profile
				' case above.
				If listOfDiveTanks IsNot Nothing AndAlso listOfDiveTanks.Count > 0 Then
					'SAC für Profile übertragen
					For Each currTank As Tank In clsProfileB.TankList
						If listOfDiveTanks.ContainsKey(currTank.ID) Then currTank.SAC = listOfDiveTanks(currTank.ID).SAC
					Next
				ElseIf clsProfileB.TankList.Count = 1 Then
					clsProfileB.TankList.Item(0).SAC = sac
				End If

				' Order matters. The tank and SAC profiles are computed after the tank SAC values
				' are set, and SetupProfile runs last on the finished builder.
				clsProfileB.CalcTankProfile()
				clsProfileB.CalcSACProfile(30)
				clsProfile.SetupProfile()

				'Photoliste laden
				Dim pics As ObjectModel.ObservableCollection(Of Photo) = Collections.GetPhotoList(ID, False)

				'Photos bereitstellen
				For i = 1 To 5
					' Exactly five picture and description variables are defined for detailed
					' reports. Slots beyond the dive's photo count get empty values, so templates
					' can reference all five.
					If i <= pics.Count Then
						' Each image is requested under a name built from the dive ID and slot,
						' for example DivePicture42-3.
						LL.Variables.Add(GetName(Prefix, "Picture" & i.ToString), pics(i - 1).GetImageFile("DivePicture" & ID & "-" & i, 1000), LlFieldType.Drawing)
						LL.Variables.Add(GetName(Prefix, "PictureDesc" & i.ToString), pics(i - 1).Description)
					Else
						LL.Variables.Add(GetName(Prefix, "Picture" & i.ToString), "", LlFieldType.Drawing)
						LL.Variables.Add(GetName(Prefix, "PictureDesc" & i.ToString), "")
					End If
				Next
			End If

			' User-defined entries are numbered from 01 with two digits, for example
			' UserDefName01. Values are added only for detailed reports, names for every report
			' type.
			Dim counter As Integer
			counter = 1
			For Each curr As KeyValuePair(Of String, String) In Collections.GetUserdefinedDict(ID)
				If m_ReportType = Printing.eReportType.Detailed Then
					LL.Variables.Add(GetName(Prefix, "UserDefValue" & counter.ToString("00")), curr.Value)
				End If
				LL.Variables.Add(GetName(Prefix, "UserDefName" & counter.ToString("00")), curr.Key)
				counter += 1
			Next

			'Userdaten verarbeiten
			For i = 0 To UserData.Columns.Count - 1
				' Personal data columns become User variables by data type. String columns whose
				' name contains Path are resolved to absolute paths and sent as drawings. A null
				' byte-array column becomes an empty drawing.
				If Not ExcludedFields.Contains(UserData.Columns(i).ColumnName) Then
					Select Case UserData.Columns(i).DataType
						Case GetType(DateTime)
							If Format.IsNull(UserData.Rows(0).Item(i)) Then
								LL.Variables.Add(GetName("User", UserData.Columns(i).ColumnName), "", LlFieldType.Date)
							Else
								LL.Variables.Add(GetName("User", UserData.Columns(i).ColumnName), CType(UserData.Rows(0).Item(i), DateTime))
							End If
						Case GetType(String)
							If UserData.Columns(i).ColumnName.Contains("Path") Then
								LL.Variables.Add(GetName("User", UserData.Columns(i).ColumnName), Photo.GetAbsolutePath(Format.ToNormalString(UserData.Rows(0).Item(i))), LlFieldType.Drawing)
							Else
								LL.Variables.Add(GetName("User", UserData.Columns(i).ColumnName), Format.ToNormalString(UserData.Rows(0).Item(i)), LlFieldType.Text)
							End If
						Case GetType(Double), GetType(Integer)
							LL.Variables.Add(GetName("User", UserData.Columns(i).ColumnName), CStr(Format.ToNumericDbl(UserData.Rows(0).Item(i))), LlFieldType.Numeric)
						Case Else
							If UserData.Columns(i).DataType Is GetType(Byte()) AndAlso Format.IsNull(UserData.Rows(0).Item(i)) Then
								LL.Variables.Add(GetName("User", UserData.Columns(i).ColumnName), CStr(New Byte), LlFieldType.Drawing)
							Else
								LL.Variables.Add(GetName("User", UserData.Columns(i).ColumnName), UserData.Rows(0).Item(i))
							End If
					End Select
				End If
			Next

			'Einheiten mitgeben
			LL.Variables.Add(GetName("Unit", "Depth"), Units.GetDepthString(Common.UnitFeet))
			' Unit labels follow the same flags as the conversions above, so printed values and
			' their units agree.
			LL.Variables.Add(GetName("Unit", "Pressure"), Units.GetPressureString(Common.UnitPsi))
			LL.Variables.Add(GetName("Unit", "Weight"), Units.GetWeightString(Common.UnitLbs))
			LL.Variables.Add(GetName("Unit", "Temperature"), Units.GetTemperatureString(Common.UnitFahrenh))
			LL.Variables.Add(GetName("Unit", "Volume"), Units.GetVolumeString(Common.UnitCuft))
			LL.Variables.Add(GetName("Unit", "SAC"), Units.GetSACString(Common.UnitCuft))

			'Statistics
			LL.Variables.Add(GetName("Stats", "DivetimeAll"), StatsDivetimeAll)
			LL.Variables.Add(GetName("Stats", "DivetimeToSel"), StatsDivetimeToSel)
			LL.Variables.Add(GetName("Stats", "DivetimeBtSel"), StatsDivetimeBtSel)

			'QRCodes
			LL.Variables.Add(GetName("QRCodes.", "PlaceLocation"), Tools.Graphic.GetQRLocation(Format.ToNormalString(GetValue("Lat")), Format.ToNormalString(GetValue("Lon"))))
			' The place QR code above is built per record from its coordinates; the contact code
			' reuses the image made in LoadData.
			LL.Variables.Add(GetName("QRCodes.", "UserContact"), UserQR)
			LL.Variables.Add(GetName("QRCodes.", "UserWebsite"), Tools.Graphic.GetQRWebsite(Format.ToNormalString(UserData.Rows(0).Item("URL"))))
			LL.Variables.Add(GetName("QRCodes.", "UserEmail"), Tools.Graphic.GetQREmail(Format.ToNormalString(UserData.Rows(0).Item("Email"))))
			LL.Variables.Add(GetName("QRCodes.", "UserPhone"), Tools.Graphic.GetQRPhone(Format.ToNormalString(UserData.Rows(0).Item("Phone"))))
			LL.Variables.Add(GetName("QRCodes.", "UserMobile"), Tools.Graphic.GetQRPhone(Format.ToNormalString(UserData.Rows(0).Item("Mobile"))))

			' Progress and end detection run only while printing detailed reports. For example,
			' with 12 rows and PrintCounter 6 the progress is 50%. The engine is told the last
			' record is reached once the counter reaches the row count, which includes any duplex
			' padding rows.
			If Not e.IsDesignMode AndAlso m_ReportType = Printing.eReportType.Detailed Then
				SetPrintCounter()

				If PrintTable.Rows.Count > 0 Then
					e.ProgressPercent = CInt((PrintCounter / PrintTable.Rows.Count) * 100)
				End If
				If PrintCounter >= PrintTable.Rows.Count Then e.IsLastRecord = True
			End If
		End Sub

		''' <summary>
		''' List-report counterpart of LL_DefineVariables; it adds per-record fields, and only for
		''' list reports. The column mapping is the same. The differences: the profile builder gets
		''' no tanks or markers, tanks appear as one combined text field, SAC is computed inline,
		''' user-defined values, units and the place QR code are fields, and the counter advances by
		''' one without duplex handling.
		''' </summary>
		Private Sub LL_DefineFields(ByVal sender As Object, ByVal e As DefineElementsEventArgs) Handles LL.DefineFields
			Dim i, ID As Integer

			ID = Format.ToNumericInt(GetValue("ID"))
			Dim MultipleTanks As Boolean = Dive.HasMultipleTanks(ID)
			Dim TankList As List(Of Tank) = Collections.GetTankList(ID)

			If m_ReportType = Printing.eReportType.List Then
				'Daten in Elemente übertragen
				For i = 0 To PrintTable.Columns.Count - 1
					If Not ExcludedFields.Contains(GetName(i)) Then
						Select Case GetName(i)
							Case "Divetype"
								LL.Fields.Add(GetName(Prefix, i), DiveType.GetDiveTypeString(DiveTypeDict, Format.ToNormalString(GetValue(i))))
							Case "UsedEquip"
								LL.Fields.Add(GetName(Prefix, i), Equipment.GetEquipmentString(EquipmentDict, Format.ToNormalString(GetValue(i))))
							Case "Entrytime"
								LL.Fields.Add(GetName(Prefix, i), Format.ToTimeString(GetValue(i)))
								Dim exitTime As DateTime
								If Not Format.IsNull(GetValue(i)) AndAlso DateTime.TryParse(GetValue(i), exitTime) Then
									LL.Fields.Add(GetName(Prefix, "Exittime"), Format.ToTimeString(exitTime.AddMinutes(Format.ToNumericDbl(GetValue("Divetime")))))
								Else
									LL.Fields.Add(GetName(Prefix, "Exittime"), "")
								End If
							Case "Comments"
								LL.Fields.Add(GetName(Prefix, i) & "RTF", Format.ToNormalString(GetValue(i)), LlFieldType.RTF)
								LL.Fields.Add(GetName(Prefix, i) & "TXT", RTF.ToText(Format.ToNormalString(GetValue(i))))
							Case "FlagPic"
								If Format.IsNull(GetValue(i)) Then
									LL.Fields.Add(GetName("Country", i), CStr(New Byte), LlFieldType.Drawing)
								Else
									LL.Fields.Add(GetName("Country", i), GetValue(i))
								End If
							Case "Lat", "Lon"
								LL.Fields.Add(GetName("Place", i), Format.ToNormalString(GetValue(i)))
							Case "MapPath"
								LL.Fields.Add(GetName("Place", i), Photo.GetImageFile(Format.ToNormalString(GetValue(i)), "PlaceMap" & ID, 1000), LlFieldType.Drawing)
							Case "Rating"
								LL.Fields.Add(GetName("Place", i), Format.ToNumericInt(GetValue(i)))
							Case "PlaceComments"
								LL.Fields.Add(GetName("Place", "Comments"), Format.ToNormalString(GetValue(i)))
							Case "Depth"
								'Check unit
								If Common.UnitFeet AndAlso Not Format.IsNull(GetValue(i)) Then
									LL.Fields.Add(GetName(Prefix, i), Units.ToFeet(Format.ToNumericSng(GetValue(i))))
								Else
									LL.Fields.Add(GetName(Prefix, i), Format.ToNumericSng(GetValue(i)))
								End If
							Case "DepthAvg"
								'Check unit
								If Not Format.IsNull(GetValue("Profile")) Then Continue For
								'Durchschnittstiefe hat selbst keinen Wert, aber wir können sie evl berechnen
								If Common.UnitFeet AndAlso Not Format.IsNull(GetValue(i)) Then
									LL.Fields.Add(GetName(Prefix, i), Units.ToFeet(Format.ToNumericSng(GetValue(i))))
								Else
									LL.Fields.Add(GetName(Prefix, i), Format.ToNumericSng(GetValue(i)))
								End If
							Case "Tanksize"
								'Check unit
								If Common.UnitCuft AndAlso Not Format.IsNull(GetValue(i)) Then
									LL.Fields.Add(GetName(Prefix, i), Units.ToCuFt(Format.ToNumericSng(GetValue(i)), Format.ToNumericSng(GetValue("PresW"))))
								Else
									LL.Fields.Add(GetName(Prefix, i), Format.ToNumericSng(GetValue(i)))
								End If
							Case "PresS", "PresE", "PresW"
								'Check unit
								If Common.UnitPsi AndAlso Not Format.IsNull(GetValue(i)) Then
									LL.Fields.Add(GetName(Prefix, i), Units.ToPSI(Format.ToNumericSng(GetValue(i))))
								Else
									LL.Fields.Add(GetName(Prefix, i), Format.ToNumericSng(GetValue(i)))
								End If
							Case "Airtemp", "Watertemp"
								'Check unit
								If Common.UnitFahrenh AndAlso Not Format.IsNull(GetValue(i)) Then
									LL.Fields.Add(GetName(Prefix, i), Units.ToFahrenheit(Format.ToNumericSng(GetValue(i))))
								Else
									LL.Fields.Add(GetName(Prefix, i), Format.ToNumericSng(GetValue(i)))
								End If
							Case "Weight"
								'Check unit
								If Common.UnitLbs AndAlso Not Format.IsNull(GetValue(i)) Then
									LL.Fields.Add(GetName(Prefix, i), Units.ToLbs(Format.ToNumericSng(GetValue(i))))
								Else
									LL.Fields.Add(GetName(Prefix, i), Format.ToNumericSng(GetValue(i)))
								End If
							Case "Profile"
								'Add Profile data
								clsProfileB.Clear()

								clsProfileB.Interval = Format.ToNumericInt(GetValue("ProfileInt"))
								clsProfileB(1) = Format.ToNormalString(GetValue("Profile"))
								clsProfileB(2) = Format.ToNormalString(GetValue("Profile2"))
								clsProfileB(3) = Format.ToNormalString(GetValue("Profile3"))
								clsProfileB(4) = Format.ToNormalString(GetValue("Profile4"))
								clsProfileB(5) = Format.ToNormalString(GetValue("Profile5"))

								clsProfileB.CalcValues()

								clsProfile.ProfileB = clsProfileB

								LL.Fields.AddUserObject(GetName(Prefix, "Profile"), "")
								LL.Fields.Add(GetName(Prefix, "Profile1Available"), clsProfileB.ProfileAvailable(1))
								LL.Fields.Add(GetName(Prefix, "Profile2Available"), clsProfileB.ProfileAvailable(2))
								LL.Fields.Add(GetName(Prefix, "Profile3Available"), clsProfileB.ProfileAvailable(3))
								LL.Fields.Add(GetName(Prefix, "Profile4Available"), clsProfileB.ProfileAvailable(4))
								LL.Fields.Add(GetName(Prefix, "Profile5Available"), clsProfileB.ProfileAvailable(5))

								'Average Depth
								If Not Format.IsNull(GetValue("Profile")) Then LL.Fields.Add(GetName(Prefix, "DepthAvg"), clsProfileB.AvgDepth)
							Case "Signature"
								clsSig.SignatureString = Format.ToNormalString(GetValue(i))
								clsSig.SignatureStringHighRes = Format.ToNormalString(LogDB.SQLScalar("SELECT First(Signature) AS Signature FROM Signature WHERE LogID=" & ID, ""))
								LL.Fields.AddUserObject(GetName(Prefix, "Signature"), "")
							Case "TripID"
								Dim TripName As String = Format.ToNormalString(LogDB.SQLScalar("SELECT First(TripName) AS TripName FROM Trip WHERE ID=" & Format.ToNumericInt(GetValue(i)), -1))
								If TripName = "-1" Then TripName = ""
								LL.Fields.Add(GetName(Prefix, i), Format.ToNumericInt(GetValue(i)), LlFieldType.Numeric)
								LL.Fields.Add(GetName(Prefix, "Trip"), TripName, LlFieldType.Text)
							Case "ShopID"
								Dim ShopName As String = Format.ToNormalString(LogDB.SQLScalar("SELECT First(ShopName) AS ShopName FROM Shop WHERE ID=" & Format.ToNumericInt(GetValue(i)), -1))
								If ShopName = "-1" Then ShopName = ""
								LL.Fields.Add(GetName(Prefix, i), Format.ToNumericInt(GetValue(i)), LlFieldType.Numeric)
								LL.Fields.Add(GetName(Prefix, "Shop"), ShopName, LlFieldType.Text)
							Case Else
								Select Case GetColumnTypeCode(i)
									Case TypeCode.DateTime
										If Format.IsNull(GetValue(i)) Then
											LL.Fields.Add(GetName(Prefix, i), "", LlFieldType.Date)
										Else
											LL.Fields.Add(GetName(Prefix, i), CType(GetValue(i), DateTime))
										End If
									Case TypeCode.String
										LL.Fields.Add(GetName(Prefix, i), Format.ToNormalString(GetValue(i)), LlFieldType.Text)
									Case TypeCode.Double, TypeCode.Int32, TypeCode.Decimal
										LL.Fields.Add(GetName(Prefix, i), CStr(Format.ToNumericDbl(GetValue(i))), LlFieldType.Numeric)
									Case Else
										LL.Fields.Add(GetName(Prefix, i), GetValue(i))
								End Select
						End Select
					End If
				Next

				'Fisharten anhängen
				LL.Fields.Add(GetName(Prefix, "FishNames"), Fish.GetFishString(ID))

				'Unterschriften laden
				Dim SignByteArr() As Byte
				SignByteArr = Format.ToNothing(LogDB.SQLScalar("SELECT First(Stamp) AS Stamp FROM Signature WHERE LogID=" & ID, Nothing))
				If SignByteArr Is Nothing Then
					LL.Fields.Add(GetName(Prefix, "Stamp"), CStr(New Byte), LlFieldType.Drawing)
				Else
					LL.Fields.Add(GetName(Prefix, "Stamp"), SignByteArr)
				End If

				'SAC-Rate
				If m_CompatibilityDL40 Then
					If MultipleTanks Then
						' The inner call returns this dive's per-tank dictionary, and the outer
						' call reduces it to one SAC value, rounded to two decimals in
						' compatibility mode.
						LL.Fields.Add(GetName(Prefix, "SAC"), Math.Round(Calculations.SAC.GetMultipleTankSAC(Calculations.SAC.GetMultipleTankSAC(ID, Not Common.UnitCuft)), 2).ToString)
					Else
						If Common.UnitCuft Then
							LL.Fields.Add(GetName(Prefix, "SAC"), Math.Round(Calculations.SAC.GetImperialSAC(ID), 2).ToString)
						Else
							LL.Fields.Add(GetName(Prefix, "SAC"), Math.Round(Calculations.SAC.GetMetricSAC(ID), 2).ToString)
						End If
					End If
				Else
					If MultipleTanks Then
						LL.Fields.Add(GetName(Prefix, "SAC"), Calculations.SAC.GetMultipleTankSAC(Calculations.SAC.GetMultipleTankSAC(ID, Not Common.UnitCuft)))
					Else
						If Common.UnitCuft Then
							LL.Fields.Add(GetName(Prefix, "SAC"), Calculations.SAC.GetImperialSAC(ID))
						Else
							LL.Fields.Add(GetName(Prefix, "SAC"), Calculations.SAC.GetMetricSAC(ID))
						End If
					End If
				End If

				'Tankliste
				Dim tanklistText As String = ""
				' Each tank contributes one line with its long description and consumption, each
				' line ending with a line feed.
				For Each currTank As Tank In TankList

					tanklistText &= currTank.ToLongTankString & ", " & currTank.ToConsumptionString & vbLf
				Next
				LL.Fields.Add(GetName(Prefix, "Tanklist"), tanklistText)

				'Photoliste laden
				Dim pics As ObjectModel.ObservableCollection(Of Photo) = Collections.GetPhotoList(ID, False)

				'Photos bereitstellen
				For i = 1 To 5
					If i <= pics.Count Then
						LL.Fields.Add(GetName(Prefix, "Picture" & i.ToString), pics(i - 1).GetImageFile("DivePicture" & ID & "-" & i, 1000), LlFieldType.Drawing)
						LL.Fields.Add(GetName(Prefix, "PictureDesc" & i.ToString), pics(i - 1).Description)
					Else
						LL.Fields.Add(GetName(Prefix, "Picture" & i.ToString), "", LlFieldType.Drawing)
						LL.Fields.Add(GetName(Prefix, "PictureDesc" & i.ToString), "")
					End If
				Next

				Dim counter As Integer = 1
				For Each curr As KeyValuePair(Of String, String) In Collections.GetUserdefinedDict(ID)
					LL.Fields.Add(GetName(Prefix, "UserDefValue" & counter.ToString("00")), curr.Value)
					LL.Fields.Add(GetName(Prefix, "UserDefName" & counter.ToString("00")), curr.Key)
					counter += 1
				Next
				'Einheiten mitgeben
				LL.Fields.Add(GetName("Unit", "Depth"), Units.GetDepthString(Common.UnitFeet))
				LL.Fields.Add(GetName("Unit", "Pressure"), Units.GetPressureString(Common.UnitPsi))
				LL.Fields.Add(GetName("Unit", "Weight"), Units.GetWeightString(Common.UnitLbs))
				LL.Fields.Add(GetName("Unit", "Temperature"), Units.GetTemperatureString(Common.UnitFahrenh))
				LL.Fields.Add(GetName("Unit", "Volume"), Units.GetVolumeString(Common.UnitCuft))
				LL.Fields.Add(GetName("Unit", "SAC"), Units.GetSACString(Common.UnitCuft))

				'QRCodes
				LL.Fields.Add(GetName("QRCodes.", "PlaceLocation"), Tools.Graphic.GetQRLocation(Format.ToNormalString(GetValue("Lat")), Format.ToNormalString(GetValue("Lon"))))

				' Outside design mode each list record advances the counter by one. Progress and
				' last-record detection then work as in LL_DefineVariables.
				If Not e.IsDesignMode Then
					PrintCounter += 1

					If PrintTable.Rows.Count > 0 Then
						e.ProgressPercent = CInt((PrintCounter / PrintTable.Rows.Count) * 100)
					End If
					If PrintCounter >= PrintTable.Rows.Count Then e.IsLastRecord = True
				End If
			End If
		End Sub

		''' <summary>
		''' Renders the profile and signature user objects. Parameters is the settings string stored
		''' with the object in the template. When it is empty, a new default parameter object
		''' replaces the shared one; otherwise the string is parsed into the existing instance. The
		''' settings are then copied onto the drawing object, which draws into the clip rectangle.
		''' </summary>
		Private Sub LL_DrawUserObject(ByVal sender As Object, ByVal e As DrawUserObjectEventArgs) Handles LL.DrawUserObject
			If e.Name = GetName(Prefix, "Profile") Then
				'Profilparameter setzen
				If IsNothing(e.Parameters) OrElse e.Parameters = "" Then
					clsProfileParam = New ProfileParameters(m_ReportType)
					clsProfileParam.ApplySettings(clsProfile)
				Else
					clsProfileParam.SetParameters(e.Parameters)
					clsProfileParam.ApplySettings(clsProfile)
				End If

				'Profile zeichnen
				clsProfile.DrawProfile(e.Graphics, e.ClipRectangle)
			ElseIf e.Name = GetName(Prefix, "Signature") Then
				If IsNothing(e.Parameters) OrElse e.Parameters = "" Then
					clsSigParam = New SignatureParameters
					clsSigParam.ApplySettings(clsSig)
				Else
					' Because the instance is reused, a string that SetParameters does not accept
					' leaves the values from the previously drawn or edited signature in place.
					clsSigParam.SetParameters(e.Parameters)
					clsSigParam.ApplySettings(clsSig)
				End If

				clsSig.DrawSignature(e.Graphics, e.ClipRectangle)
			End If
		End Sub

		''' <summary>
		''' Raised by the designer when a user object is edited. The parameter object is loaded from
		''' the stored string or reset to defaults, then shown in a property dialog. It is
		''' serialized back into e.Parameters only when the dialog returns true, so cancelling keeps
		''' the stored string.
		''' </summary>
		Private Sub LL_EditUserObject(ByVal sender As Object, ByVal e As EditUserObjectEventArgs) Handles LL.EditUserObject
			If e.Name = GetName(Prefix, "Profile") Then
				Dim dlg As New frmPropertyDialog
				If IsNothing(e.Parameters) OrElse e.Parameters = "" Then
					clsProfileParam = New ProfileParameters(m_ReportType)
				Else
					clsProfileParam.SetParameters(e.Parameters)
				End If
				dlg.ResetVisisble = True
				dlg.Grid1.SelectedObject = clsProfileParam
				dlg.Title = "Profile Properties"
				' Ties the dialog to the window set through the Owner property.
				dlg.Owner = Me.Owner
				If dlg.ShowDialog Then
					e.Parameters = clsProfileParam.GetParameters()
				End If
			ElseIf e.Name = GetName(Prefix, "Signature") Then
				Dim dlg As New frmPropertyDialog
				If IsNothing(e.Parameters) OrElse e.Parameters = "" Then
					clsSigParam = New SignatureParameters
				Else
					clsSigParam.SetParameters(e.Parameters)
				End If
				dlg.ResetVisisble = True
				dlg.Grid1.SelectedObject = clsSigParam
				dlg.Title = "Signature Properties"
				dlg.Owner = Me.Owner
				If dlg.ShowDialog Then
					e.Parameters = clsSigParam.GetParameters()
				End If
			End If
		End Sub

		''' <summary>
		''' Export options are set only for export-only runs. Boolean settings are passed as "0" or
		''' "1". The encryption level and passwords are sent only when encryption is on, with the
		''' same password used as both owner and user password.
		''' </summary>
		Private Sub LL_DefinePrintOptions(ByVal sender As Object, ByVal e As EventArgs) Handles LL.DefinePrintOptions
			If m_ExportOnly Then
				LL.Core.LlPrintSetOptionString(LlPrintOptionString.Export, m_ExportPDF.ExportName)
				LL.Core.LlXSetParameter(LlExtensionType.Export, m_ExportPDF.ExportName, "Export.Path", m_ExportPDF.ExportPath)
				LL.Core.LlXSetParameter(LlExtensionType.Export, m_ExportPDF.ExportName, "Export.File", m_ExportPDF.ExportFile)
				LL.Core.LlXSetParameter(LlExtensionType.Export, m_ExportPDF.ExportName, "Export.Quiet", Convert.ToInt32(m_ExportPDF.Quiet).ToString)
				LL.Core.LlXSetParameter(LlExtensionType.Export, m_ExportPDF.ExportName, "Export.ShowResult", Convert.ToInt32(m_ExportPDF.OpenFileAfterExport).ToString)
				LL.Core.LlXSetParameter(LlExtensionType.Export, m_ExportPDF.ExportName, "PDF.Title", m_ExportPDF.Title)
				LL.Core.LlXSetParameter(LlExtensionType.Export, m_ExportPDF.ExportName, "PDF.Subject", m_ExportPDF.Subject)
				LL.Core.LlXSetParameter(LlExtensionType.Export, m_ExportPDF.ExportName, "PDF.Encryption.EncryptFile", Convert.ToInt32(m_ExportPDF.Encrypt).ToString)
				If m_ExportPDF.Encrypt Then
					LL.Core.LlXSetParameter(LlExtensionType.Export, m_ExportPDF.ExportName, "PDF.Encryption.Level", m_ExportPDF.EncryptionLevel.ToString)
					LL.Core.LlXSetParameter(LlExtensionType.Export, m_ExportPDF.ExportName, "PDF.OwnerPassword", m_ExportPDF.Password)
					LL.Core.LlXSetParameter(LlExtensionType.Export, m_ExportPDF.ExportName, "PDF.UserPassword", m_ExportPDF.Password)
				End If
			End If

		End Sub
#End Region


	End Class
End Namespace
