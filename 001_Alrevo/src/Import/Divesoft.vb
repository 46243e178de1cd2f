' Reads binary dive log files that begin with the four-byte marker "DivE" and turns them into
' preview entries and full Dive records. CreatePreview opens every file in m_ImportFiles and reads
' only the header timestamp. Import reopens the files that were selected in the preview, or all of
' them when m_ImportAll is set. For each file it decodes the header bit fields, walks the 16-byte
' records to fill a ProfileBuilder, then stores the Dive in the list and/or the table.
' GetValueFromBits extracts the packed integer fields used throughout.
Imports Alrevo.Logbook
Imports System.IO
Imports Alrevo.Converter


Namespace Alrevo.Import
Public Class Divesoft
	Inherits ImportBase

	''' <summary>
	''' ImportNr counts recognised files, AsNr is the dive number, CurCount counts every processed
	''' file and Count is the total; failed or unrecognised files report -1 for the first two.
	''' </summary>
	Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
	Public Event ImportError(ErrorMessage As String)

	Private _ImportStartPos As Boolean
	''' <summary>
	''' When True, position records (type 7, subtype 4) set Dive.Place and are passed to
	''' ParseLatLon; otherwise they are ignored.
	''' </summary>
	Property ImportStartPos As Boolean
		Get
			Return _ImportStartPos
		End Get
		Set(value As Boolean)
			_ImportStartPos = value
		End Set
	End Property

	''' <summary>
	''' Adds one m_PreviewList entry per file, either a local date string or "File Error".
	''' m_PreviewDateList only grows for files that carry the marker.
	''' </summary>
	Public Overrides Sub CreatePreview()
		Dim fs As FileStream = Nothing
		Dim sr As BinaryReader = Nothing
		Dim Datadate As Date

		ClearPreview()
		For i = 0 To UBound(m_ImportFiles)
			Try
				m_ImportFile = m_ImportFiles(i)
				fs = New FileStream(m_ImportFile, FileMode.Open, FileAccess.Read)
				sr = New BinaryReader(fs, System.Text.Encoding.Default)

				'Date, Time, Depth, Divetime
				If System.Text.Encoding.Default.GetString(sr.ReadBytes(4)) = "DivE" Then
					' After the marker come four skipped bytes, then seconds since 2000-01-01 UTC;
					' for example, 86400 gives 2000-01-02 00:00 UTC before conversion to local
					' time.
					sr.ReadInt32() 'Empty
					Dim ddate As New DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc)
					ddate = ddate.AddSeconds(CDbl(sr.ReadInt32())) 'Is hopefully UTC!
					Datadate = ddate.ToLocalTime
					m_PreviewList.Add(Datadate.ToString)
					m_PreviewDateList.Add(Datadate)
				Else
					m_PreviewList.Add("File Error")
				End If

				sr.Close()
				fs.Close()
				sr.Dispose()
				fs.Dispose()
			Catch ex As Exception
				' The failing file still gets an entry, so m_PreviewList keeps one entry per file
				' index.
				If sr IsNot Nothing Then sr.Close()
				If fs IsNot Nothing Then fs.Close()
				m_PreviewList.Add("File Error")
			End Try
		Next
	End Sub

	Public Overrides Sub Import()
		Dim Dive As Dive
		Dim pb As New ProfileBuilder
		Dim DiveCount As Integer
		Dim ImportCount As Integer
		Dim ImportCountAll As Integer

		Dim i As Integer
		Dim ImportAsNumber As Integer
		Dim fs As FileStream = Nothing
		Dim sr As BinaryReader = Nothing
		Dim Datadate As Date
		Dim fld As BitArray
		Dim filedata() As Byte
		Dim _Type As Integer
		Dim td As Integer
		Dim cnt As Integer
		Dim subType As Integer

		Dim val As Integer
		Dim pressure As Single
		Dim pressure2 As Single
		Dim depth As Single
		Dim _temperature As Integer
		Dim _temperature2 As Single
		Dim airtime As Integer
		Dim airtime2 As Integer
		Dim ttime As Integer
		Dim fid As Integer

		Dim imported As Boolean
		Dim switchO2 As Boolean
		Dim supplyType As Integer
		Dim TransAutoFlag As Boolean
		Dim rbo2 As Single
		Dim rbdil As Single
		Dim rbeo2 As Single
		Dim TankDic As New Dictionary(Of Integer, Tank)

		' Results from any earlier import are discarded before files are read.
		ClearDives()

		ImportCount = 0
		ImportAsNumber = 0
		If m_ImportAll Then
			ImportCountAll = m_ImportFiles.Length
		Else
			ImportCountAll = m_PreviewListSel.Count
		End If

		For i = 0 To UBound(m_ImportFiles)
			' The index i is compared with the preview selection, so m_PreviewListSel holds file
			' indices.
			If m_PreviewListSel.Contains(i) Or m_ImportAll Then
				Try
					m_ImportFile = m_ImportFiles(i)
					fs = New FileStream(m_ImportFile, FileMode.Open, FileAccess.Read)
					sr = New BinaryReader(fs, System.Text.Encoding.Default)

					'Date, Time, Depth, Divetime
					If System.Text.Encoding.Default.GetString(sr.ReadBytes(4)) = "DivE" Then
						Dive = New Dive
						' This provisional number may be replaced by the value AddDiveToTable
						' returns.
						DiveCount = GetLastDiveNumber() + 1
						ImportAsNumber = ImportAsNumber + 1

						Dive.Number = DiveCount
						sr.ReadInt32() 'Empty
						Dim ddate As New DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc)
						ddate = ddate.AddSeconds(CDbl(sr.ReadInt32())) 'Is hopefully UTC!
						Datadate = ddate.ToLocalTime ' To Sourcetime!
						Dive.Divedate = Datadate.ToShortDateString
						Dive.Entrytime = Format.ToEntrytime(Datadate)
						' First header mask: bits 0-16 hold the dive time in seconds (3600 gives
						' 60 minutes), a clear bit 24 means deco, and bits 27-29 hold the supply
						' code.
						fld = New BitArray(sr.ReadBytes(4))
						Dive.Divetime = New Timespan(0, 0, GetValueFromBits(fld, 0, 17)).TotalMinutes
						Dive.Deco = Not Format.ToBoolean(fld.Item(24)) 'Deko=0
						supplyType = GetValueFromBits(fld, 27, 30)
						' Codes 2 and 3 map to OC and codes 6 and 7 to CCR; every other code,
						' including 0, is treated as Bailout.
						Select Case supplyType
							Case 2, 3
								Dive.SupplyType = eSupplyType.OC
							Case 6, 7
								Dive.SupplyType = eSupplyType.CCR
							Case Else
								Dive.SupplyType = eSupplyType.Bailout
						End Select

						fld = New BitArray(sr.ReadBytes(4))

						' Second mask: bits 0-17 give the number of 16-byte records that follow,
						' and bits 18-27 give the water temperature in tenths (215 gives 21.5).
						cnt = GetValueFromBits(fld, 0, 18)
						Dive.Watertemp = GetValueFromBits(fld, 18, 28) / 10
						' Stored in hundredths, so 4250 becomes 42.5.
						Dive.Depth = sr.ReadInt16 / 100
						sr.ReadInt16() 'Total Water Counter [x10l]
						sr.ReadInt16() 'Altitude?
						' Both branches consume five bytes, so the offset of the following byte is
						' the same for every supply type.
						If Dive.SupplyType = eSupplyType.Bailout Then
							sr.ReadBytes(5) 'BO:5x Byte


						Else
							Dive.O2 = sr.ReadByte 'O2 Percent
							Dive.He = sr.ReadByte 'He Percent
							sr.ReadBytes(3) 'Serial?, trans-types?!

						End If


						' Bits 1-7 of this byte hold CNS; the values 126 and 127 leave CNS unset.
						fld = New BitArray(sr.ReadBytes(1))
						td = GetValueFromBits(fld, 1, 8)
						If td <> 127 AndAlso td <> 126 Then Dive.CNS = td


						' All per-dive sample state is reset here, because these variables are
						' shared across files in the loop.
						pb.Clear()
						pb.Interval = 1
						val = 0

						pressure = 0
						pressure2 = 0
						imported = False

						_temperature = 0
						_temperature2 = 0

						airtime = 0
						airtime2 = 0

						depth = 0

						TransAutoFlag = False
						fid = 0

						td = 0

						rbo2 = 0
						rbdil = 0
						rbeo2 = 0

						ttime = 0
						TankDic.Clear()
						' Each record is a 4-byte mask (bits 0-3 type, bits 4-20 time td, bits
						' 21-30 subtype) followed by a 12-byte payload.
						For cnter As Integer = 0 To cnt - 1
							fld = New BitArray(sr.ReadBytes(4))
							filedata = sr.ReadBytes(12)

							_Type = GetValueFromBits(fld, 0, 4)
							td = GetValueFromBits(fld, 4, 21)

							Select Case _Type
								Case 0
									subType = GetValueFromBits(fld, 21, 31)
									' Sample records are used only with subtype 0 or 1023; all
									' others are skipped.
									If subType <> 0 AndAlso subType <> 1023 Then
										Continue For
									End If

									' val is the number of points written so far. If this sample
									' lies beyond val, the gap is filled by interpolating depth
									' and pressure between the previous sample at ttime and this
									' one. For example, with ttime=10, val=11 and td=14, points
									' 11-13 are interpolated and this sample becomes point 14,
									' leaving val=15.
									If (td > val) Then
										Dim prevDepth As Single = depth
										Dim prevPressure As Single = pressure
										depth = (BitConverter.ToUInt16(filedata, 0) / 100)
										fld = New BitArray(BitConverter.GetBytes(BitConverter.ToUInt32(filedata, 4)))
										' Pressure comes from bits 20-29 of the payload dword at
										' offset 4, in tenths.
										pressure = GetValueFromBits(fld, 20, 30) / 10

										While (val < td)
											Dim depthVal As Single = Calculations.Interpolate.SixValues(ttime, val, td, prevDepth, depth)
											Dim pressureVal As Single = Calculations.Interpolate.SixValues(ttime, val, td, prevPressure, pressure)
											pb.Append1(depthVal, False, False, imported, TransAutoFlag, False)
											pb.Append2(pressureVal, rbo2, fid, 0)
											pb.Append3(rbdil, rbeo2, 0, 0)
											pb.Append4(airtime, airtime2, _temperature)
											pb.Append5(pressure2, 0, 0, 0, 0, _temperature2)

											val = val + 1
										End While
									End If

									' Payload layout: bytes 0-1 hold depth/100, bytes 2-3 hold
									' pressure2/10000, and the dword at offset 4 holds airtime in
									' bits 0-9, airtime2 in bits 10-19 and pressure in bits 20-29.
									' Bytes 8-9 hold temperature/100, which is rounded into an
									' Integer (2150 gives 22), and byte 11 holds the second
									' temperature/100.
									depth = (BitConverter.ToUInt16(filedata, 0) / 100)
									pressure2 = BitConverter.ToUInt16(filedata, 2) / 10000
									fld = New BitArray(BitConverter.GetBytes(BitConverter.ToUInt32(filedata, 4)))
									airtime = GetValueFromBits(fld, 0, 10)
									airtime2 = GetValueFromBits(fld, 10, 20)
									pressure = GetValueFromBits(fld, 20, 30) / 10
									_temperature = BitConverter.ToUInt16(filedata, 8) / 100
									_temperature2 = filedata(11) / 100

									' This point is written even when td is not above val, such as
									' a repeated time, so the profile can run ahead of td.
									pb.Append1(depth, False, False, imported, TransAutoFlag, False)
									pb.Append2(pressure, rbo2, fid, 0)
									pb.Append3(rbdil, rbeo2, 0, 0)
									pb.Append4(airtime, airtime2, _temperature)
									pb.Append5(pressure2, 0, 0, 0, 0, _temperature2)
									val = val + 1

									' ttime becomes the start of the next interpolation. The event
									' flags are cleared, so they mark only the points written by
									' the next sample.
									ttime = td

									imported = False
									TransAutoFlag = False

								Case 1, 2, 3, 4, 5
									' For event records, the event code is the first UInt16 of the
									' payload.
									Select Case BitConverter.ToUInt16(filedata, 0)
										Case 5 'Tank
											' The resulting fid is carried into every later point
											' through Append2, until the next gas event.
											fid = GetTankID(Dive, filedata(2), filedata(3))
										Case 23 'Dil1
											fid = GetTankID(Dive, filedata(2), filedata(3), True)
										Case 24
											' For code 24, the third GetTankID argument is True
											' when payload byte 4 is 2, 3, 6 or 7.
											Select Case (filedata(4))
												Case 2, 3, 6, 7
													switchO2 = True
												Case Else
													switchO2 = False
											End Select
											fid = GetTankID(Dive, filedata(2), filedata(3), switchO2)
										Case 7 'Imported
											imported = True
										Case 8, 20 'Trans-Auto-On
											TransAutoFlag = True
										Case 26 'Bookmark
											' The bookmark is placed at this record's time td.
											Dive.BookmarkList.Add(New Bookmark("Bookmark", Bookmark.eBookmarkType.Bookmark, td))
									End Select

								Case 6 'Other Data
									Select Case (GetValueFromBits(fld, 21, 31))
										Case 0
										Case 1
										Case 2
										Case 3
										Case 4
										Case 5 'Computer Liberty
											If filedata(0) = 1 Then
												Dive.Computer = "Divesoft CCR Liberty"
											Else
												Dive.Computer = "Divesoft Freedom"
											End If

										Case 7 'Tank List
											' Byte 6 is the tank ID, and only IDs 0-11 go into
											' TankDic. A repeated ID makes TankDic.Add throw, and
											' the file is then counted as failed.
											Dim PresS As Integer = filedata(0)
											Dim PresE As Integer = filedata(1)
											Dim tsize As Double = filedata(2) / 10
											Dim TID As Integer = filedata(6)
											If TID >= 0 AndAlso TID < 12 Then
												TankDic.Add(TID, New Tank(TID, "", PresS, PresE))
											End If

											If PresS = 100 AndAlso PresE = 0 Then
												Dive.TankList.Add(New Tank(Dive.TankList.Count + 1, "", PresS, PresE) With {.Tanksize = tsize})
											End If


											' When bytes 0 and 1 equal the dive's O2 and He, this
											' record's size becomes the dive's tank size.
											If PresS = Dive.O2 Then
												If PresE = Dive.He Then
													Dive.Tanksize = tsize
												End If
											End If

										Case Else

									End Select

								Case 7
									Select Case (GetValueFromBits(fld, 21, 31))
										Case 4
											If ImportStartPos Then
												' Signed Int32 values in millionths; for example,
												' 48123456 gives 48.123456.
												Dim lat As Double = (BitConverter.ToInt32(filedata, 0) / 1000000)
												Dim lon As Double = (BitConverter.ToInt32(filedata, 4) / 1000000)
												Dive.Place = "Divesoft " & Datadate.ToString
												ParseLatLon(Dive, lat, lon, AddToTable)
											End If
										Case 7 'Bottom-Timer
											' For the first three tank IDs in TankDic, the payload
											' byte at the index equal to that ID is doubled when
											' it lies in 1-254 (70 gives 140). The results fill
											' rbo2, rbdil and rbeo2, which later samples carry.
											If TankDic.Count >= 1 AndAlso filedata(TankDic.Keys(0)) > 0 AndAlso filedata(TankDic.Keys(0)) < 255 Then
												rbo2 = filedata(TankDic.Keys(0)) * 2
											End If
											If TankDic.Count >= 2 AndAlso filedata(TankDic.Keys(1)) > 0 AndAlso filedata(TankDic.Keys(1)) < 255 Then
												rbdil = filedata(TankDic.Keys(1)) * 2
											End If
											If TankDic.Count >= 3 AndAlso filedata(TankDic.Keys(2)) > 0 AndAlso filedata(TankDic.Keys(2)) < 255 Then
												rbeo2 = filedata(TankDic.Keys(2)) * 2
											End If
									End Select

							End Select
						Next

						' The profile is finalised here, before profiles and pressure extremes are
						' read from the builder.
						pb.EnsureZeroDepthEnd()
						pb.FixZeroValuesAtStart()
						pb.CalcValues()

						Dive.ProfileInt = pb.Interval
						Dive.Profile = pb.Profile(1)
						If Not pb.IsEmptyProfile(2) Then Dive.Profile2 = pb.Profile(2)
						If Not pb.IsEmptyProfile(3) Then Dive.Profile3 = pb.Profile(3)
						If Not pb.IsEmptyProfile(4) Then Dive.Profile4 = pb.Profile(4)
						If Not pb.IsEmptyProfile(5) Then Dive.Profile5 = pb.Profile(5)

						' The pressure range of channel 1 belongs to the first TankDic tank. If
						' that gas equals the dive gas, it sets the dive pressures; otherwise it
						' sets the first TankList entry with the same O2/He. Channels 2 and 3
						' follow the same rule with the second and third tanks, and a zero maximum
						' or minimum skips the channel.
						If pb.MaxPress1(True) > 0 AndAlso pb.MinPress1(True) > 0 AndAlso TankDic.Count >= 1 Then
							If Dive.O2 = TankDic.Values(0).O2 AndAlso Dive.He = TankDic.Values(0).He Then
								'Single tank
								Dive.PresS = pb.MaxPress1(True)
								Dive.PresE = pb.MinPress1(True)
							Else
								'Multi tank
								For cnter As Integer = 0 To Dive.TankList.Count - 1
									If Dive.TankList(cnter).O2 = TankDic.Values(0).O2 AndAlso Dive.TankList(cnter).He = TankDic.Values(0).He Then
										'Correct Tank, set pressure
										Dive.TankList(cnter).PresS = pb.MaxPress1(True)
										Dive.TankList(cnter).PresE = pb.MinPress1(True)
										Exit For
									End If
								Next
							End If
						End If

						If pb.MaxPress2(True) > 0 AndAlso pb.MinPress2(True) > 0 AndAlso TankDic.Count >= 2 Then
							If Dive.O2 = TankDic.Values(1).O2 AndAlso Dive.He = TankDic.Values(1).He Then
								'Single tank
								Dive.PresS = pb.MaxPress2(True)
								Dive.PresE = pb.MinPress2(True)
							Else
								'Multi tank
								For cnter As Integer = 0 To Dive.TankList.Count - 1
									If Dive.TankList(cnter).O2 = TankDic.Values(1).O2 AndAlso Dive.TankList(cnter).He = TankDic.Values(1).He Then
										'Tank Specified
										Dive.TankList(cnter).PresS = pb.MaxPress2(True)
										Dive.TankList(cnter).PresE = pb.MinPress2(True)
										Exit For
									End If
								Next
							End If
						End If

						If pb.MaxPress3(True) > 0 AndAlso pb.MinPress3(True) > 0 AndAlso TankDic.Count >= 3 Then
							If Dive.O2 = TankDic.Values(2).O2 AndAlso Dive.He = TankDic.Values(2).He Then
								'Single tank
								Dive.PresS = pb.MaxPress3(True)
								Dive.PresE = pb.MinPress3(True)
							Else
								'Multi tank
								For cnter As Integer = 0 To Dive.TankList.Count - 1
									If Dive.TankList(cnter).O2 = TankDic.Values(2).O2 AndAlso Dive.TankList(cnter).He = TankDic.Values(2).He Then
										'Tank specified
										Dive.TankList(cnter).PresS = pb.MaxPress3(True)
										Dive.TankList(cnter).PresE = pb.MinPress3(True)
										Exit For
									End If
								Next
							End If
						End If

						' On a rebreather, the first listed tank is flagged as the rebreather tank
						' only if it is pure oxygen.
						If Tank.IsRebreather(Dive.SupplyType) Then
							If Dive.TankList.Count > 0 Then
								With Dive.TankList(0)
									If .O2 = 100 AndAlso .He = 0 Then
										.Rebreather = True
									End If
								End With
							End If
						End If

						'Add
						If (m_AddToList = True) Then m_DiveList.Add(Dive)

						If m_AddToTable Then
							' Existing entries are overwritten in UpdateIDs order, with one ID
							' consumed per imported dive. When the IDs run out, the remaining
							' dives are added as new entries.
							If UpdateDives AndAlso UpdateIDs.Count > 0 Then
								DiveCount = AddDiveToTable(Dive, m_DiveTable, UpdateIDs(0))
								UpdateIDs.RemoveAt(0)
							Else
								DiveCount = AddDiveToTable(Dive, m_DiveTable)
							End If
						End If

						ImportCount = ImportCount + 1
						RaiseEvent ImportProgress(ImportAsNumber, DiveCount, ImportCount, ImportCountAll)
					Else
						'No Divesoft file

						ImportCount = ImportCount + 1
						' The file lacks the marker; it still advances the progress count.
						RaiseEvent ImportProgress(-1, -1, ImportCount, ImportCountAll)
					End If

				Catch ex As Exception
					ImportCount = ImportCount + 1
					' Any read or decode failure skips the file and reports it like a non-matching
					' file.
					RaiseEvent ImportProgress(-1, -1, ImportCount, ImportCountAll)
				Finally
					If sr IsNot Nothing Then sr.Close()
					If fs IsNot Nothing Then fs.Close()

					If sr IsNot Nothing Then sr.Dispose()
					If fs IsNot Nothing Then fs.Dispose()
				End Try
			End If
		Next
	End Sub

	''' <summary>
	''' Returns bits sidx through eidx-1, taking bit sidx as the least significant. A BitArray built
	''' from bytes places bit 0 of byte 0 at index 0, so fields read in little-endian order. For
	''' example, indices 0-3 holding 1,0,1,0 give 5.
	''' </summary>
	Private Function GetValueFromBits(TempArray As BitArray, sidx As Integer, eidx As Integer) As Integer
		Dim TempVal As Integer
		Dim i As Integer
		TempVal = 0
		For i = (sidx) To (eidx - 1)
			If TempArray.Item(i) = True Then TempVal = TempVal Or (1 << (i - sidx))
		Next
		Return TempVal
	End Function

End Class
End Namespace
