' Imports dive files into Dive records, reading either a hex-text line format or a binary block
' format, with the depth profile coming from text the user pastes. CreatePreview builds one
' APDDive entry per file, and Import walks the files in the same index order, reads each chosen
' one through ReadBinaryFile or ReadTextFile, and then stores it in a list and/or a dive table.
' Both readers fill the shared fields m_Lat, m_Lon, m_DiveType and m_DiveTypeOther, so after an
' import those properties reflect the last file that held such records. ParseProfileFromClipboard
' turns tab-separated profile text into the Dive's profile channels and summary values.
' ImportProgress fires once per imported file.
Imports System.Text
Imports System.Windows
Imports Alrevo.Logbook
Imports Alrevo.Converter

Namespace Alrevo.Import
''' <summary>
''' Import step for one set of files in m_ImportFiles; the preview list must be built by
''' CreatePreview before Import runs, because Import casts each preview entry by file index.
''' </summary>
Public Class APD
  Inherits ImportBase

  ''' <summary>
  ''' ImportNr is the one-based file index, AsNr is the dive number the dive ended up with, CurCount
  ''' is how many files are done so far, and Count is the total expected for this run.
  ''' </summary>
  Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
  ''' <summary>
  ''' Raised by ReadBinaryFile when a block indicator does not match the expected value; the reader
  ''' then returns without reading that file's text fields.
  ''' </summary>
  Public Event ImportError(ByVal ErrorMessage As String)
  Private m_Boat As String
  Private m_Lat As String
  Private m_Lon As String
  ''' <summary>
  ''' Filled from an 8B record with 19 named flags; it is cleared before each refill, so a second 8B
  ''' record replaces the flags instead of failing on duplicate keys.
  ''' </summary>
  Private m_DiveType As Dictionary(Of String, Boolean) = New Dictionary(Of String, Boolean)
  Private m_DiveTypeOther As String
  ''' <summary>
  ''' Set to True by CreatePreview, which marks every preview entry as binary.
  ''' </summary>
  Private m_ContainsBinary As Boolean

#Region "Properties"

  Public ReadOnly Property Boat As String
    Get
      Return m_Boat
    End Get
  End Property

  Public ReadOnly Property Lat As String
    Get
      Return m_Lat
    End Get
  End Property

  Public ReadOnly Property Lon As String
    Get
      Return m_Lon
    End Get
  End Property

  Public ReadOnly Property DiveType As Dictionary(Of String, Boolean)
    Get
      Return m_DiveType
    End Get
  End Property

  Public ReadOnly Property DiveTypeOther As String
    Get
      Return m_DiveTypeOther
    End Get
  End Property

  Public ReadOnly Property ContainsBinary As Boolean
    Get
      Return m_ContainsBinary
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Builds one preview entry per import file, numbered from 1 and flagged as binary, so Import
  ''' reads every file through ReadBinaryFile. Each file is opened and a line is read, so an
  ''' unreadable file throws here before any import starts.
  ''' </summary>
  Public Overrides Sub CreatePreview()
    ClearPreview()
    m_ContainsBinary = True
    Dim i As Integer

    For i = 0 To UBound(m_ImportFiles)
      Dim DiveReader As New IO.StreamReader(m_ImportFiles(i), System.Text.Encoding.Default, True)
      DiveReader.ReadLine() 'Skip first line
      ' The preview entry sits at the same index as its file in m_ImportFiles; Import depends on
      ' that match when it looks up the entry by i.
      m_PreviewList.Add(New APDDive(i + 1, m_ImportFiles(i), True))
      DiveReader.Close()
    Next
  End Sub

  ''' <summary>
  ''' Reads each selected file (or every file when m_ImportAll is set) into a new Dive and numbers
  ''' it after the current highest dive number. It then adds the dive to m_DiveList and/or
  ''' m_DiveTable and reports progress after each one.
  ''' </summary>
  Public Overrides Sub Import()
    ClearDives()
    Dim KDNo As Integer
    Dim Count As Integer
    Dim ImportCount As Integer
    Dim ImportNr As Integer

    Count = 0
    ' The total used only for progress: all files, or just the number of selected preview indices.
    If m_ImportAll Then
      ImportCount = m_ImportFiles.Length
    Else
      ImportCount = m_PreviewListSel.Count
    End If

    For i = 0 To UBound(m_ImportFiles)

      ' m_PreviewListSel holds zero-based file indices; the non-short-circuit Or evaluates both
      ' tests, which has no side effects here.
      If m_PreviewListSel.Contains(i) Or m_ImportAll Then

        Dim TempDive As New Dive
        'Get new empty divenumber for all divetables
        KDNo = GetLastDiveNumber() + 1

        TempDive.Number = KDNo
        ImportNr = i + 1

        ' Each entry's Binary flag picks the reader, and its ClipboardProfile carries any profile
        ' text pasted for that file; an empty string means no pasted profile.
        Dim apd As APDDive = CType(m_PreviewList(i), APDDive)
        If apd.Binary Then
          ReadBinaryFile(m_ImportFiles(i), TempDive, apd.ClipboardProfile)
        Else
          ReadTextFile(m_ImportFiles(i), TempDive, apd.ClipboardProfile)
        End If

        ' The list and table targets are independent flags, so a dive can go to both, to one, or
        ' to neither.
        If m_AddToList Then m_DiveList.Add(TempDive)

        If m_AddToTable Then
          ' When updating, each imported dive overwrites the row whose ID is first in UpdateIDs,
          ' consumed front to back; once the IDs run out, the remaining dives are added as new
          ' rows.
          If UpdateDives AndAlso UpdateIDs.Count > 0 Then
            KDNo = AddDiveToTable(TempDive, m_DiveTable, UpdateIDs.Item(0))
            UpdateIDs.RemoveAt(0)
          Else
            KDNo = AddDiveToTable(TempDive, m_DiveTable)
          End If
        End If

        Count += 1
        ' KDNo is the number returned by AddDiveToTable when a table is used, otherwise the number
        ' computed above.
        RaiseEvent ImportProgress(ImportNr, KDNo, Count, ImportCount)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Parses a text file in which each line is one record: two hex characters give the record ID,
  ''' and the rest is hex-encoded data. String fields take the data after the ID and drop the final
  ''' two hex characters of the line. Depth samples are collected into a ProfileBuilder and written
  ''' to the dive when the first descriptive record appears.
  ''' </summary>
  Private Sub ReadTextFile(ByVal FileName As String, ByRef TempDive As Dive, ByVal ProfileString As String)
    Dim profile As New ProfileBuilder
    Dim strRead As String
    Dim DiveReader As New IO.StreamReader(FileName, System.Text.Encoding.Default, True)
    Dim IDValue As String
    Dim ComputerInfo As String = ""
    Dim ComputerEnd As Integer
    Dim Depth As Single = 0.0F
    Dim Temp As Single
    ' -999 means no 04 record has been seen yet; temperature samples are added only after one sets
    ' a real value.
    Dim AirTemp As Single = -999.0F
    Dim DiveDateTime As DateTime
    Dim LastLoc As Boolean = False
    Dim HasDate As Boolean = False

    Try
    profile.Clear()

    strRead = DiveReader.ReadLine()
    ' In VB, comparing Nothing to "" with = is True, so the loop ends at end of file or at the
    ' first blank line.
    While Not (strRead = "") And Not (strRead = Nothing)

      IDValue = strRead.Substring(0, 2)
      ' The first record whose ID is 0x80 or above, other than FF, ends the sample section. For
      ' example, "06" (6) is a sample, while "80" (128) triggers this branch once. LastLoc stops
      ' it from running again, and a file without such a record never writes a profile to the
      ' dive.
      If Convert.ToByte(strRead.Substring(0, 2), 16) >= 128 And _
      Convert.ToByte(strRead.Substring(0, 2), 16) <> 255 And _
      Not LastLoc Then 'First location
        ' A pasted profile takes precedence over the samples read from the file.
        If ProfileString.Length > 0 Then
          ParseProfileFromClipboard(TempDive, ProfileString)
        Else
          profile.Interval = 10
          profile.CalcValues()
          If profile.GetDepth(profile.ProfilePoints(1)) > 0 Then profile.Append1()
          TempDive.ProfileInt = profile.Interval
          TempDive.Profile = profile.Profile(1)
          TempDive.Profile2 = profile.Profile(2)

          TempDive.Depth = profile.MaxDepth(True)
          TempDive.Divetime = profile.DiveTime
          TempDive.Watertemp = profile.MinTemp(True)
        End If
        LastLoc = True
      End If
      Select Case IDValue
        Case "02" 'Header 'record 2
          ' Baseline depth in hundredths, later subtracted from every sample. For example, "0064"
          ' gives 100 / 100 = 1.00.
          Depth = Convert.ToUInt16(strRead.Substring(2, 4), 16) / 100.0
        Case "03" 'Date 'record 3
          Dim DateTime(5) As Byte

          DateTime(0) = Convert.ToByte(strRead.Substring(2, 2), 16)
          DateTime(1) = Convert.ToByte(strRead.Substring(4, 2), 16)
          DateTime(2) = Convert.ToByte(strRead.Substring(6, 2), 16)
          DateTime(3) = Convert.ToByte(strRead.Substring(8, 2), 16)
          DateTime(4) = Convert.ToByte(strRead.Substring(10, 2), 16)
          DateTime(5) = Convert.ToByte(strRead.Substring(12, 2), 16)

          ' The bytes are day, month, two-digit year, hour, minute and second in that order, and
          ' the year is offset by 2000; values out of range make the Date constructor throw.
          DiveDateTime = New Date(DateTime(2) + 2000, DateTime(1), DateTime(0), DateTime(3), DateTime(4), DateTime(5))
          TempDive.Divedate = DiveDateTime.ToShortDateString
          TempDive.Entrytime = Format.ToEntrytime(DiveDateTime)
          HasDate = True
        Case "04" 'Temperature and comp. info 'record 4
          ' Four hex digits at character offset 22 hold tenths of a degree, so "00FA" gives 250 /
          ' 10 = 25.0.
          AirTemp = Convert.ToUInt16(strRead.Substring(22, 4), 16) / 10.0
          ' Stored as air temperature only when this record comes before the date record; the
          ' value is still kept for the sample channel.
          If Not HasDate Then TempDive.Airtemp = AirTemp
        Case "06" 'Depth time 'record 6
          Temp = Convert.ToUInt16(strRead.Substring(2, 4), 16) / 100.0
          ' With no nonzero header depth, the first sample becomes the baseline, so the profile
          ' starts at 0. For example, a baseline of 1.00 and a sample of "03E8" (10.00) give a
          ' stored depth of 9.00; negative results clamp to 0.
          If Depth = 0 Then Depth = Temp
          Temp = Temp - Depth
          If Temp < 0 Then Temp = 0

          ' Samples before the date record are dropped, and every kept sample repeats the same
          ' temperature from record 04 on channel 2.
          If HasDate Then
            profile.Append1(Temp)
            If AirTemp > -999 Then profile.Append2(AirTemp)
          End If
        Case "80" 'City 'record 128
          ' GetPlainText turns each hex pair into one character.
          TempDive.City = GetPlainText(strRead.Substring(2, strRead.Length - 4))
        Case "81" 'Location 'record 129
          TempDive.Place = GetPlainText(strRead.Substring(2, strRead.Length - 4))
        Case "82" 'Visibility 'record 130
          TempDive.VisHor = GetPlainText(strRead.Substring(2, strRead.Length - 4))
        Case "83" 'Buddy 'record 131
          TempDive.Buddy = GetPlainText(strRead.Substring(2, strRead.Length - 4))
        Case "84" 'Boat 'record 132
          TempDive.Boat = GetPlainText(strRead.Substring(2, strRead.Length - 4))
        Case "85" 'Location lat lon 'record 133
          ' Latitude bytes are hemisphere letter, degrees, minutes and seconds, reordered so the
          ' letter comes last. For example, "4E0C2238" becomes 12°34'56"N. Longitude uses the next
          ' four bytes the same way.
          m_Lat = Convert.ToByte(strRead.Substring(4, 2), 16).ToString & "°"
          m_Lat &= Convert.ToByte(strRead.Substring(6, 2), 16).ToString & "'"
          m_Lat &= Convert.ToByte(strRead.Substring(8, 2), 16).ToString & """"
          m_Lat &= Chr(Convert.ToByte(strRead.Substring(2, 2), 16))
          m_Lon = Convert.ToByte(strRead.Substring(12, 2), 16).ToString & "°"
          m_Lon &= Convert.ToByte(strRead.Substring(14, 2), 16).ToString & "'"
          m_Lon &= Convert.ToByte(strRead.Substring(16, 2), 16).ToString & """"
          m_Lon &= Chr(Convert.ToByte(strRead.Substring(10, 2), 16))
        Case "86" 'Weather 'record 134
          Select Case strRead.Substring(2, 2)
            Case "00"
              TempDive.Weather = "Clear"
            Case "01"
              TempDive.Weather = "Cloudy"
            Case "02"
              TempDive.Weather = "Mist / Fog"
            Case "03"
              TempDive.Weather = "Rain"
            Case "04"
              TempDive.Weather = "Snow"
            Case Else
              TempDive.Weather = ""
          End Select
        ' Wind and current records are recognised but not stored.
        Case "87" 'Wind 'record 135
        Case "88" 'Current 'record 136
        Case "89" 'Surface 'record 137
          Select Case strRead.Substring(2, 2)
            Case "00"
              TempDive.Surface = "Calm"
            Case "01"
              TempDive.Surface = "Smooth"
            Case "02"
              TempDive.Surface = "Slight"
            Case "03"
              TempDive.Surface = "Moderate"
            Case "04"
              TempDive.Surface = "Rough"
            Case "05"
              TempDive.Surface = "Very Rough"
            Case "06"
              TempDive.Surface = "High"
            Case Else
              TempDive.Surface = ""
          End Select
        Case "8B"
          m_DiveType.Clear()
          ' CBool parses each two-character field as numeric text, so "00" is False and "01" is
          ' True.
          m_DiveType.Add("Sea", CBool(strRead.Substring(2, 2)))
          m_DiveType.Add("River", CBool(strRead.Substring(4, 2)))
          m_DiveType.Add("Lake", CBool(strRead.Substring(6, 2)))
          m_DiveType.Add("Cave", CBool(strRead.Substring(8, 2)))
          m_DiveType.Add("Reef", CBool(strRead.Substring(10, 2)))
          m_DiveType.Add("Wall", CBool(strRead.Substring(12, 2)))
          m_DiveType.Add("Wreck", CBool(strRead.Substring(14, 2)))
          m_DiveType.Add("Drift", CBool(strRead.Substring(16, 2)))
          m_DiveType.Add("Shore", CBool(strRead.Substring(18, 2)))
          m_DiveType.Add("Education", CBool(strRead.Substring(20, 2)))
          m_DiveType.Add("Instruction", CBool(strRead.Substring(22, 2)))
          m_DiveType.Add("Night", CBool(strRead.Substring(24, 2)))
          m_DiveType.Add("Search", CBool(strRead.Substring(26, 2)))
          m_DiveType.Add("Recovery", CBool(strRead.Substring(28, 2)))
          m_DiveType.Add("Research", CBool(strRead.Substring(30, 2)))
          m_DiveType.Add("Photo", CBool(strRead.Substring(32, 2)))
          m_DiveType.Add("SightSeeing", CBool(strRead.Substring(34, 2)))
          m_DiveType.Add("Ice", CBool(strRead.Substring(36, 2)))
          m_DiveType.Add("Other", CBool(strRead.Substring(38, 2)))
        Case "8C"
          m_DiveTypeOther = GetPlainText(strRead.Substring(2, strRead.Length - 4))
        Case "8D" 'Comments 'record 141
          TempDive.Comments = GetPlainText(strRead.Substring(2, strRead.Length - 4))
        ' Reserved records A0 to AC and B0 carry nothing the importer keeps.
        Case "A0" 'Reserved 'record 160
        Case "A1" 'Reserved 'record 161
        Case "A2" 'Reserved 'record 162
        Case "A3" 'Reserved 'record 163
        Case "A4" 'Reserved 'record 164
        Case "A5" 'Reserved 'record 165
        Case "A6" 'Reserved 'record 166
        Case "A7" 'Reserved 'record 167
        Case "A8" 'Reserved 'record 168
        Case "A9" 'Reserved 'record 169
        Case "AA" 'Reserved 'record 170
        Case "AB" 'Reserved 'record 171
        Case "AC" 'Reserved 'record 172
        Case "B0" 'Reserved 'record 176
        Case "B1" 'Computer info 'record 177
          ' Only the first B1 record sets the computer name; later ones are ignored.
          If ComputerInfo.Length = 0 Then
            Dim ComputerInfoStart As Integer

            ' The name is the hex text between the end of the first "202020" marker and the next
            ' "2020" after it, decoded and then passed through Format.FormatText.
            ComputerInfoStart = strRead.IndexOf("202020") + 6
            ComputerEnd = strRead.IndexOf("2020", ComputerInfoStart)
            ComputerInfo = GetPlainText(strRead.Substring(ComputerInfoStart, ComputerEnd - ComputerInfoStart))
            ComputerInfo = Format.FormatText(ComputerInfo.Trim)
            TempDive.Computer = ComputerInfo
          End If
      End Select

      strRead = DiveReader.ReadLine()
    End While

    Finally
    ' Closing in Finally releases the file even when a conversion throws; the exception still
    ' reaches Import.
    DiveReader.Close()
    End Try
  End Sub

  ''' <summary>
  ''' Reads a binary file built from blocks, each with a 2-byte indicator, a 4-byte length, the data
  ''' and 4 trailing bytes. The trailing bytes are read and not checked here; CalcCheckSum builds a
  ''' CRC32 over the same indicator, length and data layout. Date and time come from the file name,
  ''' and the profile comes only from pasted text.
  ''' </summary>
  Private Sub ReadBinaryFile(ByVal FileName As String, ByRef TempDive As Dive, ByVal ProfileString As String)
#Disable Warning BC42016 ' Implicit conversion from 'Integer' to 'Byte'.
    Dim DiveReaderFS As IO.FileStream = New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read)
    Dim DiveReaderBR As IO.BinaryReader = New IO.BinaryReader(DiveReaderFS, System.Text.Encoding.Default)
    Dim DataLength As Integer
    Dim TotalLength As Integer
    ' ASCIIEncoding turns bytes above 127 into "?" in the decoded text fields.
    Dim Encoder As System.Text.Encoding = New ASCIIEncoding
    Dim strByte As String

    Try
    TempDive.Divedate = GetDateFromFilename(FileName).ToShortDateString
    TempDive.Entrytime = Format.ToEntrytime(GetDateFromFilename(FileName))
    TempDive.Computer = "APD"

    ' The profile is parsed before any header check, so a file rejected below still keeps its
    ' pasted profile and file-name date.
    ParseProfileFromClipboard(TempDive, ProfileString)

    ' The first block must have indicator 0; its data is skipped.
    If Binary.InvertBytes(DiveReaderBR.ReadBytes(2)) <> 0 Then
      RaiseEvent ImportError("Error reading file")
      DiveReaderBR.Close()
      DiveReaderFS.Close()
      Exit Sub
    End If

    'Read dive protocol
    DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
    DiveReaderBR.ReadBytes(DataLength)

    'Read dive number
    Binary.InvertBytes(DiveReaderBR.ReadBytes(4))

    ' The second block must have indicator 32; its data is skipped as well.
    If Binary.InvertBytes(DiveReaderBR.ReadBytes(2)) <> 32 Then
      RaiseEvent ImportError("Error reading file")
      DiveReaderBR.Close()
      DiveReaderFS.Close()
      Exit Sub
    End If
    'Read dive dat
    DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
    DiveReaderBR.ReadBytes(DataLength)

    'Read dive time/no
    Binary.InvertBytes(DiveReaderBR.ReadBytes(4))

    ' Block 33 is optional and holds tagged records. TotalLength is its end offset, so with a
    ' DataLength of 40 read at position 20 the loop runs until position 60.
    If Binary.InvertBytes(DiveReaderBR.ReadBytes(2)) = 33 Then
      DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
      TotalLength = CInt(DataLength + DiveReaderFS.Position)

      While DiveReaderFS.Position < TotalLength
        ' Hex gives uppercase digits without a leading zero, so 0x8B becomes "8B". An unlisted tag
        ' consumes only its own byte, and the next bytes are then read as tags.
        Select Case Hex(DiveReaderBR.ReadByte)
          Case "80" 'City 'record 128
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            TempDive.City = Encoder.GetString(DiveReaderBR.ReadBytes(DataLength))
          Case "81" 'Location 'record 129
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            TempDive.Place = Encoder.GetString(DiveReaderBR.ReadBytes(DataLength))
          Case "82" 'Visibility 'record 130
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            ' Visibility and boat text are read to advance the stream and then discarded.
            Encoder.GetString(DiveReaderBR.ReadBytes(DataLength))
          Case "83" 'Buddy
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            TempDive.Buddy = Encoder.GetString(DiveReaderBR.ReadBytes(DataLength))
          Case "84" 'Boat
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            Encoder.GetString(DiveReaderBR.ReadBytes(DataLength))
          Case "85" 'Location lat lon
            ' Reads a fixed 8 bytes (hemisphere letter, degrees, minutes, seconds, twice); the
            ' stored length is not used to skip.
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            strByte = Encoder.GetString(DiveReaderBR.ReadBytes(1))
            m_Lat = DiveReaderBR.ReadByte.ToString & "°"
            m_Lat &= DiveReaderBR.ReadByte.ToString & "'"
            m_Lat &= DiveReaderBR.ReadByte.ToString & """"
            m_Lat &= strByte
            strByte = Encoder.GetString(DiveReaderBR.ReadBytes(1))
            m_Lon = DiveReaderBR.ReadByte.ToString & "°"
            m_Lon &= DiveReaderBR.ReadByte.ToString & "'"
            m_Lon &= DiveReaderBR.ReadByte.ToString & """"
            m_Lon &= strByte
          Case "86" 'Weather
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            ' Weather and surface use only the first data byte, and the length is read without
            ' skipping any further bytes.
            Select Case DiveReaderBR.ReadByte
              Case 0
                TempDive.Weather = "Clear"
              Case 1
                TempDive.Weather = "Cloudy"
              Case 2
                TempDive.Weather = "Mist / Fog"
              Case 3
                TempDive.Weather = "Rain"
              Case 4
                TempDive.Weather = "Snow"
              Case Else
                TempDive.Weather = ""
            End Select
          Case "87" 'Wind 
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            DiveReaderBR.ReadBytes(DataLength)
          Case "88" 'Current 
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            DiveReaderBR.ReadBytes(DataLength)
          Case "89" 'Surface
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            Select Case DiveReaderBR.ReadByte
              Case 0
                TempDive.Surface = "Calm"
              Case 1
                TempDive.Surface = "Smooth"
              Case 2
                TempDive.Surface = "Slight"
              Case 3
                TempDive.Surface = "Moderate"
              Case 4
                TempDive.Surface = "Rough"
              Case 5
                TempDive.Surface = "Very Rough"
              Case 6
                TempDive.Surface = "High"
              Case Else
                TempDive.Surface = ""
            End Select
          Case "8B"
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            m_DiveType.Clear()
            ' Each byte is converted to Boolean, where 0 is False and any other value is True.
            m_DiveType.Add("Sea", DiveReaderBR.ReadByte)
            m_DiveType.Add("River", DiveReaderBR.ReadByte)
            m_DiveType.Add("Lake", DiveReaderBR.ReadByte)
            m_DiveType.Add("Cave", DiveReaderBR.ReadByte)
            m_DiveType.Add("Reef", DiveReaderBR.ReadByte)
            m_DiveType.Add("Wall", DiveReaderBR.ReadByte)
            m_DiveType.Add("Wreck", DiveReaderBR.ReadByte)
            m_DiveType.Add("Drift", DiveReaderBR.ReadByte)
            m_DiveType.Add("Shore", DiveReaderBR.ReadByte)
            m_DiveType.Add("Education", DiveReaderBR.ReadByte)
            m_DiveType.Add("Instruction", DiveReaderBR.ReadByte)
            m_DiveType.Add("Night", DiveReaderBR.ReadByte)
            m_DiveType.Add("Search", DiveReaderBR.ReadByte)
            m_DiveType.Add("Recovery", DiveReaderBR.ReadByte)
            m_DiveType.Add("Research", DiveReaderBR.ReadByte)
            m_DiveType.Add("Photo", DiveReaderBR.ReadByte)
            m_DiveType.Add("SightSeeing", DiveReaderBR.ReadByte)
            m_DiveType.Add("Ice", DiveReaderBR.ReadByte)
            m_DiveType.Add("Other", DiveReaderBR.ReadByte)
          Case "8C"
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            m_DiveTypeOther = Encoder.GetString(DiveReaderBR.ReadBytes(DataLength))
          Case "8D" 'Comments
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            TempDive.Comments = Encoder.GetString(DiveReaderBR.ReadBytes(DataLength))
          Case "A0" 'Reserved
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            DiveReaderBR.ReadBytes(DataLength)
          Case "A1" 'Reserved
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            DiveReaderBR.ReadBytes(DataLength)
          Case "A2" 'Reserved
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            DiveReaderBR.ReadBytes(DataLength)
          Case "A3" 'Reserved
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            DiveReaderBR.ReadBytes(DataLength)
          Case "A4" 'Reserved
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            DiveReaderBR.ReadBytes(DataLength)
          Case "A5" 'Reserved
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            DiveReaderBR.ReadBytes(DataLength)
          Case "A6" 'Reserved
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            DiveReaderBR.ReadBytes(DataLength)
          Case "A7" 'Reserved
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            DiveReaderBR.ReadBytes(DataLength)
          Case "A8" 'Reserved
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            DiveReaderBR.ReadBytes(DataLength)
          Case "A9" 'Reserved
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            DiveReaderBR.ReadBytes(DataLength)
          Case "AA" 'Reserved
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            DiveReaderBR.ReadBytes(DataLength)
          Case "AB" 'Reserved
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            DiveReaderBR.ReadBytes(DataLength)
          Case "AC" 'Reserved
            DataLength = Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
            DiveReaderBR.ReadBytes(DataLength)
        End Select
      End While
      ' The 4 bytes after block 33 are consumed and their value is ignored.
      Binary.InvertBytes(DiveReaderBR.ReadBytes(4))
    End If

    Finally
    DiveReaderBR.Close()
    DiveReaderFS.Close()
    End Try
  End Sub

  ''' <summary>
  ''' Splits the file name (through Tools.File.FileOnly) on "_"; the second part must start with
  ''' yymmdd and the third with hhmm, and seconds are set to 0. Fewer than three parts or short
  ''' parts throw. It is Shared so that APDDive can also call it.
  ''' </summary>
  Private Shared Function GetDateFromFilename(ByVal Filename As String) As DateTime
    Dim DateHour() As String

    DateHour = Split(Tools.File.FileOnly(Filename), "_")
    Return New Date("20" & DateHour(1).Substring(0, 2), DateHour(1).Substring(2, 2), DateHour(1).Substring(4, 2), _
                    DateHour(2).Substring(0, 2), DateHour(2).Substring(2, 2), 0)
  End Function

  ''' <summary>
  ''' Decodes hex text two characters at a time into characters, so "4869" gives "Hi"; a trailing
  ''' odd character is ignored.
  ''' </summary>
  Private Function GetPlainText(ByVal strHex As String) As String
    Dim Index As Integer
    Dim CharValue As Byte
    Dim strOutput As StringBuilder = New StringBuilder

    For Index = 0 To strHex.Length - 2 Step 2
      CharValue = Convert.ToByte(strHex.Substring(Index, 2), 16)
      strOutput.Append(Chr(CharValue))
    Next
    Return strOutput.ToString
  End Function

  ''' <summary>
  ''' XORs every byte except the last and compares the result with the last byte. For example,
  ''' "010203" passes because 01 Xor 02 = 03.
  ''' </summary>
  Private Function ValCheckSum(ByVal strHex As String) As Boolean
    Dim Index As Integer
    Dim CharValue As Byte
    Dim ChkSum As Byte

    For Index = 0 To strHex.Length - 4 Step 2
      CharValue = Convert.ToByte(strHex.Substring(Index, 2), 16)
      ChkSum = ChkSum Xor CharValue
    Next
    CharValue = Convert.ToByte(strHex.Substring(strHex.Length - 2, 2), 16)
    If ChkSum = CharValue Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' XOR of every hex byte pair in the string.
  ''' </summary>
  Private Function CalcCheckSum(ByVal strHex As String) As Byte
    Dim Index As Integer
    Dim CharValue As Byte
    Dim ChkSum As Byte

    For Index = 0 To strHex.Length - 2 Step 2
      CharValue = Convert.ToByte(strHex.Substring(Index, 2), 16)
      ChkSum = ChkSum Xor CharValue
    Next

    Return ChkSum
  End Function

  ''' <summary>
  ''' Builds a block of 2 indicator bytes, then 4 length bytes, then the data (length + 6 bytes in
  ''' all), reversing each integer's bytes before copying, and returns its CRC32.
  ''' </summary>
  Private Function CalcCheckSum(ByVal Indicator As Integer, ByVal ArrBytes() As Byte) As Integer
    Dim Datablock(ArrBytes.Length + 5) As Byte
    Dim CRC As New Tools.CRC32
    Dim Bytes() As Byte

    Bytes = BitConverter.GetBytes(Indicator)
    Array.Reverse(Bytes)
    Array.Copy(Bytes, 0, Datablock, 0, 2)
    Bytes = BitConverter.GetBytes(ArrBytes.Length)
    Array.Reverse(Bytes)
    Array.Copy(Bytes, 0, Datablock, 2, 4)
    Array.Copy(ArrBytes, 0, Datablock, 6, ArrBytes.Length)
    Return CRC.GetCRC32(Datablock)
  End Function

  ''' <summary>
  ''' Turns pasted tab-separated profile text into profile channels at interval 1. Row 0 holds
  ''' headers, and Data is indexed (column, row). The columns used are 0 time, 1 depth, 2 speed, 3
  ''' NDT, 4 temperature, 5 pressure, 15 ppO2, 16 and 17 SAC, and 18 or 19 deco. Empty text returns
  ''' before the dive is touched; otherwise the supply type is set to CCR.
  ''' </summary>
  Private Sub ParseProfileFromClipboard(ByRef TempDive As Dive, ByVal ProfileString As String)
    Dim i As Integer
    Dim Time As Integer
    Dim Depth As Single
    Dim Deco As Single
    Dim NDT As Single
    Dim SpeedText As Single
    Dim SAC As Single
    Dim CalcedSAC As Single
    Dim Temperatur As Single
    Dim Pressure As Single
    Dim ppO2 As Single
    Dim IsInMeter As Boolean
    Dim Data(,) As String
    Dim Profile As New ProfileBuilder
    Dim LastTime As Integer = -1
    Dim IsCNS2 As Boolean

    Profile.Clear()
    Profile.Interval = 1

    If ProfileString = "" Then Exit Sub

    Data = (New CSV(New System.IO.MemoryStream(System.Text.Encoding.Default.GetBytes(ProfileString)))).CSVtoArray(21, vbTab)
    ' IsInMeter is True when the depth header ends in "(ft)", and that branch passes values
    ' through the unit converters.
    If Data(1, 0).EndsWith("(ft)") Then
      IsInMeter = True
    Else
      IsInMeter = False
    End If
    ' A column-18 header starting with "CO2" moves deco to column 19.
    If Data(18, 0).StartsWith("CO2") Then
      IsCNS2 = True
    Else
      IsCNS2 = False
    End If

    For i = 1 To Data.GetUpperBound(1)
      Time = Format.ToComma(Data(0, i))
      ' Rows repeating the previous time are skipped, so the first row for each time wins.
      If Time <> LastTime Then
        If Time > LastTime + Profile.Interval Then
          ' Time gaps are filled by repeating the previous row's values. For example, LastTime 5
          ' and Time 8 append copies at 6 and 7 before row 8 is added.
          While LastTime + Profile.Interval < Time
            Profile.Append1(Depth)
            Profile.Append2(ppO2)
            Profile.Append4(0, 0, Deco)
            Profile.Append5(NDT, Temperatur, Pressure, SAC, CalcedSAC, SpeedText)
            LastTime += Profile.Interval
          End While
        End If
        LastTime = Time
        If IsInMeter Then
          Depth = Calculations.Units.ToMeter(Format.ToComma(Data(1, i)))
          ppO2 = Calculations.Units.ToCelsius(Format.ToComma(Data(15, i)))
          If IsCNS2 Then
            Deco = Calculations.Units.ToMeter(Format.ToComma(Data(19, i)))
          Else
            Deco = Calculations.Units.ToMeter(Format.ToComma(Data(18, i)))
          End If
        Else
          Depth = Format.ToComma(Data(1, i))
          ppO2 = Format.ToComma(Data(15, i))
          If IsCNS2 Then
            Deco = Format.ToComma(Data(19, i))
          Else
            Deco = Format.ToComma(Data(18, i))
          End If
        End If
        NDT = Format.ToComma(Data(3, i))
        Temperatur = Format.ToComma(Data(4, i))
        Pressure = Format.ToComma(Data(5, i))
        SAC = Format.ToComma(Data(16, i))
        CalcedSAC = Format.ToComma(Data(17, i))
        SpeedText = Format.ToComma(Data(2, i))

        ' Any positive deco value marks the dive as a deco dive; nothing here clears the flag.
        If Deco > 0 Then TempDive.Deco = True

        Profile.Append1(Depth)
        Profile.Append2(ppO2)
        Profile.Append4(0, 0, Deco)
        Profile.Append5(NDT, Temperatur, Pressure, SAC, CalcedSAC, SpeedText)
      End If
    Next
    Profile.EnsureZeroDepthEnd()
    Profile.CalcValues()
    TempDive.ProfileInt = Profile.Interval
    TempDive.Profile = Profile.Profile(1)
    TempDive.Profile2 = Profile.Profile(2)
    TempDive.Profile4 = Profile.Profile(4)
    TempDive.Profile5 = Profile.Profile(5)
    TempDive.SupplyType = eSupplyType.CCR
    TempDive.Depth = Profile.MaxDepth(True)
    TempDive.Divetime = Profile.DiveTime
    TempDive.Watertemp = Profile.MinTemp(True)
    TempDive.CNS = Profile.MaxCNS
  End Sub

#Region "APDDive Class"

  ''' <summary>
  ''' Preview entry for one import file, holding its number, path, reader choice and any pasted
  ''' profile text that Import passes to the readers.
  ''' </summary>
  Public Class APDDive
    Private m_DiveNumber As Integer = 0
    Private m_Filename As String = ""
    Private m_Binary As Boolean = False
    Private m_ClipboardProfile As String = ""

    Public Property DiveNumber As Integer
      Set(value As Integer)
        m_DiveNumber = value
      End Set
      Get
        Return m_DiveNumber
      End Get
    End Property

    Public Property Filename As String
      Set(value As String)
        m_Filename = value
      End Set
      Get
        Return m_Filename
      End Get
    End Property

    Public Property Binary As Boolean
      Set(value As Boolean)
        m_Binary = value
      End Set
      Get
        Return m_Binary
      End Get
    End Property

    Public Property ClipboardProfile As String
      Set(value As String)
        m_ClipboardProfile = value
      End Set
      Get
        Return m_ClipboardProfile
      End Get
    End Property

    ''' <summary>
    ''' Text entries always count as having a profile, while binary entries need pasted text.
    ''' </summary>
    Public ReadOnly Property HasProfile As Boolean
      Get
        If Not m_Binary OrElse m_ClipboardProfile.Length > 0 Then
          Return True
        Else
          Return False
        End If

      End Get
    End Property

    ''' <summary>
    ''' Derived from the file name each time it is read, so a name that does not fit the expected
    ''' pattern throws here and in ToString.
    ''' </summary>
    Public ReadOnly Property DiveDate As DateTime
      Get
        Return GetDateFromFilename(m_Filename)
      End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ByVal pDiveNumber As Integer, ByVal pFilename As String, ByVal pBinary As Boolean)
      m_DiveNumber = pDiveNumber
      m_Filename = pFilename
      m_Binary = pBinary
      m_ClipboardProfile = ""
    End Sub

    Public Sub New(ByVal pDiveNumber As Integer, ByVal pFilename As String, ByVal pBinary As Boolean, ByVal pClipboardProfile As String)
      m_DiveNumber = pDiveNumber
      m_Filename = pFilename
      m_Binary = pBinary
      m_ClipboardProfile = pClipboardProfile
    End Sub

    ''' <summary>
    ''' Takes clipboard text containing "(s)" directly. Otherwise it opens a dialog for manual
    ''' pasting, and a cancelled dialog leaves the earlier profile unchanged.
    ''' </summary>
    Public Sub PasteProfile(ByVal ImportForm As Window)
      Dim cb As String = My.Computer.Clipboard.GetText

      If cb.Contains("(s)") Then
        m_ClipboardProfile = cb
      Else
        Dim dialog As New frmTaskDialog
        dialog.Owner = ImportForm
        dialog.Title = "Paste profile data"
        dialog.lblHeader.Text = "Paste profile data into the text box"
        dialog.lblMessage.Text = "Another application is blocking Diving Log from reading the clipboard data or the clipboard does not contain profile data from APD."
        dialog.txtInput.VerticalScrollBarVisibility = ScrollBarVisibility.Visible
        dialog.txtInput.HorizontalScrollBarVisibility = ScrollBarVisibility.Visible
        dialog.txtInput.TextWrapping = TextWrapping.NoWrap
        dialog.txtInput.Margin = New Thickness(0, 10, 10, 10)
        ' Lets the third grid row, which holds the input box, stretch to fill the taller dialog.
        dialog.grdContent.RowDefinitions(2).Height = New GridLength(1, GridUnitType.Star)
        dialog.txtInput.AcceptsReturn = True
        dialog.txtInput.AcceptsTab = True
        dialog.Height = 400

        ' ShowDialog returns a nullable Boolean, and Nothing or False both skip the assignment.
        If dialog.ShowDialog Then
          m_ClipboardProfile = dialog.txtInput.Text
        End If
      End If
    End Sub

    ''' <summary>
    ''' Emptying the text makes HasProfile False again for a binary entry.
    ''' </summary>
    Public Sub ClearProfile()
      m_ClipboardProfile = ""
    End Sub

    Public Overrides Function ToString() As String
      Dim DiveDateTime As DateTime

      DiveDateTime = GetDateFromFilename(m_Filename)
      ' Produces text such as "03 - <date> - <time>", with the number padded to two digits.
      Return m_DiveNumber.ToString("00") & " - " & DiveDateTime.ToShortDateString & " - " & DiveDateTime.ToShortTimeString
    End Function
  End Class

#End Region

End Class
End Namespace
