' Reads dives and their depth profiles from a TPS database file and turns them into logbook dives.
' CreatePreview must run first on the same instance: it finds the dive and profile table numbers
' that Import reuses, and it fills the preview list. Both methods sort dive rows by their fifth
' value, so a preview position equals Import's DiveIndex for the same dive. Import first groups
' every profile record by its owning dive ID. It then maps each selected dive row's fields onto a
' Logbook.Dive, looks up that dive's profile records by its DIV:DIVESYSID and feeds the sorted
' samples into a reused ProfileBuilder.
Imports TpsParse

Namespace Alrevo.Import
Public Class Suunto1
	Inherits ImportBase
	''' <summary>
	''' ImportNr is the dive number read from the file. AsNr is the number AddDiveToTable returned,
	''' or GetLastDiveNumber()+1 when the dive is not added to a table. CurCount counts the dives
	''' imported so far and Count is the expected total.
	''' </summary>
	Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
	Public Event ImportError(ErrorMessage As String)

	''' <summary>
	''' When set, DIV:LOCATION (SplitLoc1) or DIV:SITE (SplitLoc2) is split on m_SplitSeperator, and
	''' its first two parts go to the targets chosen by LocSel1/LocSel2 or LocSel3/LocSel4.
	''' </summary>
	Public Property SplitLoc1 As Boolean
	Public Property SplitLoc2 As Boolean
	''' <summary>
	''' Targets are assigned in order LocSel1 to LocSel4, so a later one overwrites an earlier one
	''' on the same field; with the defaults, the site text replaces any Place set from the
	''' location.
	''' </summary>
	Public Property LocSel1 As eLocTarget
	Public Property LocSel2 As eLocTarget
	Public Property LocSel3 As eLocTarget
	Public Property LocSel4 As eLocTarget
	Public Property ShowIgnoredDives As Boolean

	Public Enum eLocTarget
		Country
		City
		Place
	End Enum

	''' <summary>
	''' Only CreatePreview sets these, by table name; if Import runs without it, both stay 0 and
	''' GetTable looks for table number 0.
	''' </summary>
	Private DiveTableNum As Integer
	Private ProfileTableNum As Integer

	Public Sub New()
		MyBase.New
		m_DefaultPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Suunto"
		SplitLoc1 = False
		SplitLoc2 = False
		LocSel1 = eLocTarget.Country
		LocSel2 = eLocTarget.City
		LocSel3 = eLocTarget.Place
		LocSel4 = eLocTarget.Place
		ShowIgnoredDives = False
	End Sub

	Public Overrides Sub CreatePreview()
		Dim readstream As IO.FileStream = Nothing
		Dim dbase As Tps.TpsFile
		Dim DiveTable As List(Of Tps.Record.DataRecord)
		Dim TableDef As List(Of Tps.Record.TableDefinitionRecord)
		Dim TableDiveDefinition As Tps.Record.TableDefinitionRecord
		Dim DiveFields As List(Of Tps.Record.FieldDefinitionRecord)
		' Dates are stored as a day count from this base, so dd = 4 gives 1 Jan 1801; time of day
		' is divided by 100 as hundredths of a second, e.g. 3600000 becomes 36000 s, which is
		' 10:00:00.
		Dim StartDate As DateTime = New Date(1800, 12, 28)
		Dim dd As Double
		Dim t As Double


		ClearPreview()
		Try
			' Opened read-only and shared for reading, so other readers of the file are not
			' blocked.
			readstream = IO.File.Open(m_ImportFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
			dbase = New Tps.TpsFile(readstream)
			' A file without the TPS header signature is rejected before any table is read; the
			' Finally block still closes the stream.
			If dbase.GetHeader.TopSpeed <> "tOpS" Then
				RaiseEvent ImportError("Error opening import database: Header not found")
				Exit Sub
			End If
			' A table name that is missing leaves the matching number at its previous value.
			For Each table As Tps.Record.TableNameRecord In dbase.GetTableNames
				Select Case table.Name
					Case "DIVES" : DiveTableNum = table.TableNumber
					Case "PROFILE" : ProfileTableNum = table.TableNumber
				End Select
			Next
			TableDef = dbase.GetTableDefinitions
			TableDiveDefinition = GetTable(TableDef, DiveTableNum)
			DiveFields = TableDiveDefinition.Fields
			DiveTable = dbase.GetDataRecords(TableDiveDefinition)
			' Sorting by the fifth value must stay identical to the sort in Import, otherwise
			' selected preview indexes point to different dives.
			For Each row In From d As Tps.Record.DataRecord In DiveTable Order By d.Values(4)
				                Select d
				dd = row.Values(GetFieldIndex(DiveFields, "DIV:DIVEDATE"))
				t = row.Values(GetFieldIndex(DiveFields, "DIV:TIMEOFDAY")) / 100
				m_PreviewList.Add(row.Values(GetFieldIndex(DiveFields, "DIV:DIVENUMBER")) & " - " & StartDate.AddDays(dd).AddSeconds(t).ToString)
			Next
		Catch ex As Exception
			RaiseEvent ImportError("Error opening import database: " & ex.Message)
		Finally
			If readstream IsNot Nothing Then
				readstream.Close()
				readstream.Dispose()
			End If
		End Try
	End Sub

	Public Overrides Sub Import()
		Dim readstream As IO.FileStream
		Dim dbase As Tps.TpsFile
		Dim dive As Logbook.Dive
		Dim profile As New Logbook.ProfileBuilder
		Dim DiveTable, ProfileRecords As List(Of Tps.Record.DataRecord)
		Dim TableDef As List(Of Tps.Record.TableDefinitionRecord)
		Dim TableDiveDefinition, TableProfileDefinition As Tps.Record.TableDefinitionRecord
		Dim DiveFields, ProfileFields As List(Of Tps.Record.FieldDefinitionRecord)
		Dim ProfileList As New List(Of Tps.Record.DataRecord)
		Dim ProfileFilter As New Dictionary(Of Integer, List(Of Integer))
		Dim ProfileSysID As Integer
		Dim DiveNr As Integer
		Dim DiveIndex As Integer
		Dim StartDate As DateTime = New Date(1800, 12, 28)
		Dim DiveIdent As DateTime
		Dim dd As Double
		Dim t As Double
		Dim loc As String
		Dim sloc() As String
		Dim ProfileIndex As New List(Of Integer)
		Dim Profile1 As List(Of Tps.Record.DataRecord)
		Dim v As Double
		Dim depth As Double
		Dim DataTime As Integer
		Dim DecoDepth As Integer
		Dim IsDeco As Boolean
		Dim IsAlarm As Boolean
		Dim pressure As Single
		Dim ppo2 As Single
		Dim otu As Single
		Dim d1 As Integer
		Dim importedcount As Integer
		Dim dispcount As Integer

		' The file is opened outside the Try, so a failure to open reaches the caller instead of
		' raising ImportError.
		readstream = IO.File.Open(m_ImportFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
		Try
			dbase = New Tps.TpsFile(readstream)
			TableDef = dbase.GetTableDefinitions
			TableDiveDefinition = GetTable(TableDef, DiveTableNum)
			DiveFields = TableDiveDefinition.Fields
			TableProfileDefinition = GetTable(TableDef, ProfileTableNum)
			ProfileFields = TableProfileDefinition.Fields
			DiveIndex = 0
			importedcount = 0
			' Progress total is the number of selected dives, or every row when m_ImportAll is
			' set.
			dispcount = m_PreviewListSel.Count
			ProfileSysID = -1
			ProfileRecords = dbase.GetDataRecords(TableProfileDefinition)
			' Builds a map from each profile record's second value (the owning dive ID) to its
			' record positions in file order; IDs 7, 9, 7 give {7: [0, 2], 9: [1]}.
			For ct As Integer = 0 To ProfileRecords.Count - 1
				ProfileSysID = ProfileRecords(ct).Values(1)
				If ProfileFilter.ContainsKey(ProfileSysID) Then
					ProfileIndex = ProfileFilter.Item(ProfileSysID)
				Else
					ProfileIndex = New List(Of Integer)
					ProfileFilter.Add(ProfileSysID, ProfileIndex)
				End If
				ProfileIndex.Add(ct)
			Next
			DiveTable = dbase.GetDataRecords(TableDiveDefinition)
			If m_ImportAll Then dispcount = DiveTable.Count
			For Each row In From d As Tps.Record.DataRecord In DiveTable Order By d.Values(4)
				                Select d
				' DiveIndex advances for every sorted row, selected or not, so it matches the
				' preview position; Or evaluates both operands.
				If m_PreviewListSel.Contains(DiveIndex) Or m_ImportAll Then
					dive = New Logbook.Dive
					' d1 holds the next logbook number and is replaced by AddDiveToTable's result
					' when the dive goes into the table.
					d1 = GetLastDiveNumber() + 1
					dive.Number = d1
					DiveNr = row.Values(GetFieldIndex(DiveFields, "DIV:DIVENUMBER"))
					dd = row.Values(GetFieldIndex(DiveFields, "DIV:DIVEDATE"))
					t = row.Values(GetFieldIndex(DiveFields, "DIV:TIMEOFDAY")) / 100
					DiveIdent = StartDate.AddDays(dd).AddSeconds(t)
					dive.Divedate = DiveIdent.ToShortDateString
					dive.Entrytime = Converter.Format.ToEntrytime(DiveIdent)
					dive.Comments = row.Values(GetFieldIndex(DiveFields, "DIV:NOTES")).ToString.Trim
					dive.ProfileInt = Converter.Format.ToNumericInt(row.Values(GetFieldIndex(DiveFields, "DIV:DCSAMPLERATESEC")).ToString.Trim)
					dive.Weather = row.Values(GetFieldIndex(DiveFields, "DIV:WEATHER")).ToString.Trim
					dive.VisHor = row.Values(GetFieldIndex(DiveFields, "DIV:WATERVISIBILITY")).ToString.Trim
					dive.Buddy = row.Values(GetFieldIndex(DiveFields, "DIV:BUDDY")).ToString.Trim
					dive.Divemaster = row.Values(GetFieldIndex(DiveFields, "DIV:DIVEMASTER")).ToString.Trim
					dive.Boat = row.Values(GetFieldIndex(DiveFields, "DIV:BOATNAME")).ToString.Trim
					' Seconds divided by 60 with VB's / gives a Double, so 2730 s becomes 45.5
					' minutes before it is stored.
					dive.Divetime = Converter.Format.ToNumericInt(row.Values(GetFieldIndex(DiveFields, "DIV:DIVETIMESEC")).ToString.Trim) / 60
					dive.Surfint = Converter.Format.ToSurfaceInterval(TimeSpan.FromSeconds(Converter.Format.ToNumericDbl(row.Values(GetFieldIndex(DiveFields, "DIV:SURFACEINTERVALSEC")).ToString.Trim)))
					dive.Computer = GetComputerName(Converter.Format.ToNumericInt(row.Values(GetFieldIndex(DiveFields, "DIV:DCDEVICEMODEL")).ToString.Trim))
					' Zero is treated as "not recorded": each optional value is assigned only when
					' nonzero, so a real 0 leaves the dive's default.
					v = Converter.Format.ToNumericDbl(row.Values(GetFieldIndex(DiveFields, "DIV:PO2MAX")))
					If v <> 0 Then
						dive.MaxPPO2 = v
					End If
					v = Converter.Format.ToNumericDbl(row.Values(GetFieldIndex(DiveFields, "DIV:O2PCT")))
					If v <> 0 Then
						dive.O2 = v
					End If
					v = Converter.Format.ToNumericDbl(row.Values(GetFieldIndex(DiveFields, "DIV:MAXDEPTHFEET")))
					If v <> 0 Then
						dive.Depth = Calculations.Units.ToMeter(v)
					End If
					v = Converter.Format.ToNumericDbl(row.Values(GetFieldIndex(DiveFields, "DIV:AIRTEMPF")))
					If v <> 0 Then
						dive.Airtemp = Calculations.Units.ToCelsius(v)
					End If
					v = Converter.Format.ToNumericDbl(row.Values(GetFieldIndex(DiveFields, "DIV:WATERTEMPF")))
					If v <> 0 Then
						dive.Watertemp = Calculations.Units.ToCelsius(v)
					End If
					v = Converter.Format.ToNumericDbl(row.Values(GetFieldIndex(DiveFields, "DIV:CYLINDERSTARTPRESSUREPSI")))
					If v <> 0 Then
						dive.PresS = Calculations.Units.ToBar(v)
					End If
					v = Converter.Format.ToNumericDbl(row.Values(GetFieldIndex(DiveFields, "DIV:CYLINDERENDPRESSUREPSI")))
					If v <> 0 Then
						dive.PresE = Calculations.Units.ToBar(v)
					End If
					' Working pressure must be set before the cylinder size block, because the
					' unit-code-2 branch converts size using dive.PresW.
					v = Converter.Format.ToNumericDbl(row.Values(GetFieldIndex(DiveFields, "DIV:CYLINDERWORKPRESSUREPSI")))
					If v <> 0 Then
						dive.PresW = Calculations.Units.ToBar(v)
					End If
					v = Converter.Format.ToNumericDbl(row.Values(GetFieldIndex(DiveFields, "DIV:CNSPCT")))
					If v <> 0 Then
						dive.CNS = v
					End If
					v = Converter.Format.ToNumericDbl(row.Values(GetFieldIndex(DiveFields, "DIV:WEIGHT")))
					If v <> 0 Then
						dive.Weight = Math.Round(Calculations.Units.ToKg(v), 1)
					End If
					v = Converter.Format.ToNumericDbl(row.Values(GetFieldIndex(DiveFields, "DIV:CYLINDERSIZE")))
					' With unit code 2, size goes through ToLiter with the working pressure; any
					' other code stores it unchanged.
					If row.Values(GetFieldIndex(DiveFields, "DIV:CYLINDERUNITS")) = 2 Then
						If v <> 0 Then
							dive.Tanksize = Calculations.Units.ToLiter(v, dive.PresW)
						End If
					Else
						If v <> 0 Then
							dive.Tanksize = v
						End If
					End If
					'== Location 1 ==
					loc = row.Values(GetFieldIndex(DiveFields, "DIV:LOCATION")).ToString.Trim
					' With the default separator mapping, "Egypt/Dahab" gives Country = Egypt
					' (LocSel1) and City = Dahab (LocSel2); the first part is written only when
					' the location is not empty.
					If SplitLoc1 Then
						sloc = Split(loc, m_SplitSeperator)
						If loc <> "" Then
							Select Case LocSel1
								Case eLocTarget.Country
									dive.Country = sloc(0)
								Case eLocTarget.City
									dive.City = sloc(0)
								Case eLocTarget.Place
									dive.Place = sloc(0)
							End Select
						End If
						' A single-part location has no second element, so the jump skips the
						' sloc(1) assignment.
						If UBound(sloc) <= 0 Then GoTo loc2
						Select Case LocSel2
							Case eLocTarget.Country
								dive.Country = sloc(1)
							Case eLocTarget.City
								dive.City = sloc(1)
							Case eLocTarget.Place
								dive.Place = sloc(1)
						End Select
					Else
						Select Case LocSel1
							Case eLocTarget.Country
								dive.Country = loc
							Case eLocTarget.City
								dive.City = loc
							Case eLocTarget.Place
								dive.Place = loc
						End Select
					End If
					'== Location 2 ==
loc2:
					loc = row.Values(GetFieldIndex(DiveFields, "DIV:SITE")).ToString.Trim
					If SplitLoc2 Then
						' Unlike the location block, the first site part is assigned even when the
						' site is empty, because Split of an empty string yields one empty
						' element.
						sloc = Split(loc, m_SplitSeperator)
						Select Case LocSel3
							Case eLocTarget.Country
								dive.Country = sloc(0)
							Case eLocTarget.City
								dive.City = sloc(0)
							Case eLocTarget.Place
								dive.Place = sloc(0)
						End Select
						' The label leads to the profile section, not to the end of the dive, so
						' profile and table handling still run.
						If UBound(sloc) <= 0 Then GoTo endimport
						Select Case LocSel4
							Case eLocTarget.Country
								dive.Country = sloc(1)
							Case eLocTarget.City
								dive.City = sloc(1)
							Case eLocTarget.Place
								dive.Place = sloc(1)
						End Select
					Else
						Select Case LocSel3
							Case eLocTarget.Country
								dive.Country = loc
							Case eLocTarget.City
								dive.City = loc
							Case eLocTarget.Place
								dive.Place = loc
						End Select
					End If
					'== Profile ==
endimport:
					' The dive's system ID is the key into ProfileFilter; a profile is built only
					' when records exist for it and DIV:NOPROFILE is false.
					ProfileSysID = Converter.Format.ToNumericInt(row.Values(GetFieldIndex(DiveFields, "DIV:DIVESYSID")).ToString.Trim)
					If ProfileFilter.ContainsKey(ProfileSysID) AndAlso Not Converter.Format.ToBoolean(row.Values(GetFieldIndex(DiveFields, "DIV:NOPROFILE")).ToString.Trim) Then
						' The builder and ProfileList are shared across dives, so both are cleared
						' before each dive's samples are added.
						profile.Clear()
						profile.Interval = dive.ProfileInt
						ProfileIndex = ProfileFilter.Item(ProfileSysID)
						ProfileList.Clear()
						For Each i As Integer In ProfileIndex
							ProfileList.Add(ProfileRecords(i))
						Next
						' Samples are ordered by their third value, because file order within a
						' dive is not relied on.
						Profile1 = (From p As Tps.Record.DataRecord In ProfileList Order By p.Values(2)).ToList
						For Each row1 In Profile1
							depth = Calculations.Units.ToMeter(Converter.Format.ToNumericDbl(row1.Values(GetFieldIndex(ProfileFields, "DP:DEPTHFEET"))))
							IsAlarm = Converter.Format.ToBoolean(row1.Values(GetFieldIndex(ProfileFields, "DP:ALARMS")), "5")
							DataTime = Converter.Format.ToNumericInt(row1.Values(GetFieldIndex(ProfileFields, "DP:TIMEREMAINMINS")))
							DecoDepth = Calculations.Units.ToMeter(Converter.Format.ToNumericDbl(row1.Values(GetFieldIndex(ProfileFields, "DP:DISPCEILDEPTHFEET"))))
							IsDeco = Converter.Format.ToBoolean(row1.Values(GetFieldIndex(ProfileFields, "DP:DECOMPRESS")))
							pressure = Calculations.Units.ToBar(Converter.Format.ToNumericDbl(row1.Values(GetFieldIndex(ProfileFields, "DP:CYLINDERPRESSUREPSI"))))
							ppo2 = Converter.Format.ToNumericDbl(row1.Values(GetFieldIndex(ProfileFields, "DP:CNSPCT")))
							otu = Converter.Format.ToNumericDbl(row1.Values(GetFieldIndex(ProfileFields, "DP:OTUPCT")))
							' Every sample appends once to channels 1, 2, 4 and 5, which keeps the
							' channels the same length. In a deco sample the remaining time goes
							' to Append4's second argument with the ceiling depth; otherwise it
							' goes to the first argument. One deco sample is enough to mark the
							' whole dive as deco.
							profile.Append2(0, pressure, 0, 0)
							profile.Append5(0, 0, 0, otu, ppo2, 0)
							If IsDeco Then
								dive.Deco = True
								profile.Append1(depth, True, False, IsAlarm, False, False)
								profile.Append4(0, DataTime, DecoDepth)
							Else
								profile.Append1(depth, False, False, IsAlarm, False, False)
								profile.Append4(DataTime, 0, 0)
							End If
						Next
						' Only channels holding data after the zero-depth end is ensured are
						' copied onto the dive.
						profile.EnsureZeroDepthEnd()
						If Not profile.IsEmptyProfile(1) Then dive.Profile = profile.Profile(1)
						If Not profile.IsEmptyProfile(2) Then dive.Profile2 = profile.Profile(2)
						If Not profile.IsEmptyProfile(4) Then dive.Profile4 = profile.Profile(4)
						If Not profile.IsEmptyProfile(5) Then dive.Profile5 = profile.Profile(5)
					End If
					If m_AddToList Then
						m_DiveList.Add(dive)
					End If
					' With UpdateDives, each imported dive consumes the next ID from UpdateIDs in
					' order; once the list is empty, further dives are added as new rows.
					If m_AddToTable Then
						If UpdateDives AndAlso UpdateIDs.Count > 0 Then
							d1 = AddDiveToTable(dive, m_DiveTable, UpdateIDs(0))
							UpdateIDs.RemoveAt(0)
						Else
							d1 = AddDiveToTable(dive, m_DiveTable)
						End If
					End If
					importedcount += 1
					RaiseEvent ImportProgress(DiveNr, d1, importedcount, dispcount)
				End If
				DiveIndex += 1
			Next
		Catch ex As Exception
			RaiseEvent ImportError("Error opening import database: " & ex.Message)
		Finally
			readstream.Close()
			readstream.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Returns Nothing when no definition has the requested number.
	''' </summary>
	Private Function GetTable(ByVal TableList As List(Of Tps.Record.TableDefinitionRecord), ByVal TableNumber As Integer) As Tps.Record.TableDefinitionRecord
		Dim t As Tps.Record.TableDefinitionRecord
		t = TableList.FirstOrDefault(Function(Table As Tps.Record.TableDefinitionRecord) Table.TableNumber = TableNumber)
		Return t
	End Function

	''' <summary>
	''' Returns -1 for an unknown field name; callers pass the result straight to Values without
	''' checking it.
	''' </summary>
	Private Function GetFieldIndex(ByVal FieldList As List(Of Tps.Record.FieldDefinitionRecord), ByVal FieldName As String) As Integer
		Dim f As Tps.Record.FieldDefinitionRecord
		f = FieldList.FirstOrDefault(Function(Field As Tps.Record.FieldDefinitionRecord) Field.FieldName = FieldName)
		If f Is Nothing Then
			Return -1
		Else
			Return f.Index
		End If
	End Function

	''' <summary>
	''' Maps the device model code to a display name; unknown codes give an empty string.
	''' </summary>
	Private Function GetComputerName(ByVal DeviceModel As Integer) As Object
		Select Case DeviceModel
			Case 11 : Return "Suunto Vytec"
			Case 3 : Return "Suunto Stinger"
			Case 4 : Return "Suunto Mosquito"
			Case 5 : Return "Suunto D3"
			Case 10 : Return "Suunto Vyper"
			Case 12 : Return "Suunto Cobra"
			Case 20 : Return "Suunto Spyder"
			Case 251 : Return "Suunto Eon"
			Case 252 : Return "Solution Nitrox"
			Case 253 : Return "Solution Alpha"
			Case 254 : Return "Suunto Solution"
			Case Else : Return ""
		End Select
	End Function

End Class
End Namespace
