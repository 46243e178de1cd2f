' Reads a CSV logbook export into a string grid and turns its records into Logbook.Dive objects,
' using one of three column layouts chosen by FileVersion. FileOpened fills ArrImport.
' CreatePreview lists one entry per record so the user can select some. Import then dispatches to
' the matching ReadFileVer routine, which walks the same records, imports the selected ones (or
' all of them), optionally adds each to a list and a table, and raises ImportProgress after each.
' Version1 stores one dive per column of the grid, while Version2 and Version4 store one dive per
' row; index 0 of the dive dimension is skipped in every loop.
Namespace Alrevo.Import
Public Class SeikoPCLogBook
  Inherits ImportBase

  ''' <summary>
  ''' Grid parsed from the import file, indexed (field, dive) for Version1 and (dive, field) for
  ''' Version2 and Version4.
  ''' </summary>
  Private ArrImport As String(,)

  Public Enum eFileVersion
    Version1 = 1
    Version2 = 2
    Version4 = 4
  End Enum

  ''' <summary>
  ''' Raised once per imported dive with the number read from the file, the number the dive was
  ''' stored under, how many dives are done so far and the total expected.
  ''' </summary>
  Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)

  ''' <summary>
  ''' Runs the whole file through CSV.CSVtoArray; CreatePreview and Import read only this cached
  ''' grid, so it must be filled before they run.
  ''' </summary>
  Protected Overrides Sub FileOpened()
    Dim objCSV As CSV = New CSV(m_ImportFile)
    ArrImport = objCSV.CSVtoArray
  End Sub

  ''' <summary>
  ''' Preview entry n stands for record n+1 because the loops start at 1, and the ReadFileVer
  ''' routines rely on this when they test m_PreviewListSel.Contains(i - 1). A FileVersion outside
  ''' the three cases leaves the preview empty.
  ''' </summary>
  Public Overrides Sub CreatePreview()
    Dim i As Integer

    ClearPreview()

    Select Case m_FileVersion
      Case (eFileVersion.Version1)
        For i = 1 To UBound(ArrImport, 2)
          m_PreviewList.Add(ArrImport(1, i) & " - " & ArrImport(2, i))
        Next i

      Case (eFileVersion.Version2)
        For i = 1 To UBound(ArrImport, 1)
          m_PreviewList.Add(ArrImport(i, 0) & " - " & ArrImport(i, 1))
        Next i

      Case (eFileVersion.Version4)
        For i = 1 To UBound(ArrImport,1)
          m_PreviewList.Add(ArrImport(i, 1) & " - " & ArrImport(i, 2))
        Next i
    End Select
  End Sub

  Public Overrides Sub Import()
    Select Case m_FileVersion
      Case (eFileVersion.Version1)
        ReadFileVer1()

      Case (eFileVersion.Version2)
        ReadFileVer2()

      Case (eFileVersion.Version4)
        ReadFileVer4()
    End Select
  End Sub

  ''' <summary>
  ''' Reads Version1 records, where dive i sits in column i of the grid and each field is a row. The
  ''' date field is cut by position as year 1-4, month 6-7 and day 9-10, so "2010-07-15" gives 15
  ''' July 2010. Surface intervals whose first two characters read 24 or more are left unset.
  ''' </summary>
  Private Sub ReadFileVer1()
    Dim i, ImportNr, AsNr, CurCount, Count As Integer
    Dim objDive As Logbook.Dive
    Dim objPrBuild As New Logbook.ProfileBuilder

    ClearDives()
    m_DeviceVendor = ""

    CurCount = 0
    ' Count is the total reported in ImportProgress: every record when importing all, otherwise
    ' just the number of selected preview entries.
    If m_ImportAll Then Count = UBound(ArrImport, 2) Else Count = m_PreviewListSel.Count
    For i = 1 To UBound(ArrImport, 2)
      ' Selecting the first preview entry (index 0) imports record i = 1.
      If m_PreviewListSel.Contains(i - 1) Or m_ImportAll Then
        objDive = New Logbook.Dive

        ' Provisional number one past the last existing dive; if the dive goes into the table,
        ' AsNr is replaced by the number AddDiveToTable returns.
        AsNr = GetLastDiveNumber() + 1

        'Nummer
        objDive.Number = AsNr

        'Import
        ImportNr = ArrImport(1, i)

        'Place
        objDive.Place = ArrImport(0, i)

        'Divedatum
        objDive.Divedate = New Date(Mid(ArrImport(2, i), 1, 4), Mid(ArrImport(2, i), 6, 2), Mid(ArrImport(2, i), 9, 2))

        'Divetabletime
        objDive.Divetime = ArrImport(10, i)

        'Depth
        If m_ImperialUnits Then
          ' For imperial files the depth passes through ToComma first and is then converted to
          ' meters; the water temperature below is converted to Celsius the same way.
          objDive.Depth = Calculations.Units.ToMeter(Converter.Format.ToComma(ArrImport(7, i)))
        Else
          objDive.Depth = Converter.Format.ToComma(ArrImport(7, i))
        End If

        'Deco
        objDive.Deco = IIf(ArrImport(19, i) = "Warning", True, False)

        'Altitude
        objDive.Altitude = ArrImport(4, i)

        'Water Temp
        If m_ImperialUnits Then
          objDive.Watertemp = Calculations.Units.ToCelsius(Converter.Format.ToComma(ArrImport(9, i)))
        Else
          objDive.Watertemp = Converter.Format.ToComma(ArrImport(9, i))
        End If

        'Entrytime
        objDive.Entrytime = ArrImport(11, i)

        'Surfint
        If Left(ArrImport(14, i), 2) < 24 Then objDive.Surfint = CDate(ArrImport(14, i))

        objDive.Computer = "Cressi Archimede"
        objDive.ProfileInt = ArrImport(16, i)

        If m_AddToList Then m_DiveList.Add(objDive)

        If m_AddToTable Then
          ' IDs in UpdateIDs are consumed front to back, one per imported dive, so the first
          ' imported dive overwrites UpdateIDs(0). Once the list is empty, further dives are added
          ' as new rows.
          If UpdateDives AndAlso UpdateIDs.Count > 0 Then
            AsNr = AddDiveToTable(objDive, m_DiveTable, UpdateIDs(0))
            UpdateIDs.RemoveAt(0)
          Else
            AsNr = AddDiveToTable(objDive, m_DiveTable)
          End If
        End If

        CurCount += 1
        RaiseEvent ImportProgress(ImportNr, AsNr, CurCount, Count)
      End If
    Next i
  End Sub

  ''' <summary>
  ''' Reads Version2 records, one dive per row, with depth samples starting at column 21. The date
  ''' is cut as month 1-2, day 4-5 and year 7-10, so "07/15/2010" gives 15 July 2010.
  ''' </summary>
  Private Sub ReadFileVer2()
    Dim ImportNr, AsNr, CurCount, Count As Integer
    Dim i, x As Integer
    Dim objDive As Logbook.Dive
    Dim objPrBuild As New Logbook.ProfileBuilder

    ClearDives()
    m_DeviceVendor = ""

    'Logbuch importieren 
    CurCount = 0
    If m_ImportAll Then Count = UBound(ArrImport, 1) Else Count = m_PreviewListSel.Count
    For i = 1 To UBound(ArrImport, 1)
      If m_PreviewListSel.Contains(i - 1) Or m_ImportAll Then
        objDive = New Logbook.Dive

        AsNr = GetLastDiveNumber() + 1

        'Nummer
        objDive.Number = AsNr

        'Import
        ImportNr = ArrImport(i, 0)

        'Divedatum
        objDive.Divedate = New Date(Mid(ArrImport(i, 1), 7, 4), Mid(ArrImport(i, 1), 1, 2), Mid(ArrImport(i, 1), 4, 2))

        'Divetabletime
        objDive.Divetime = ArrImport(i, 8)

        'Depth
        If m_ImperialUnits Then
          objDive.Depth = Calculations.Units.ToMeter(Converter.Format.ToComma(ArrImport(i, 5)))
        Else
          objDive.Depth = Converter.Format.ToComma(ArrImport(i, 5))
        End If

        'Deco
        objDive.Deco = IIf(ArrImport(i, 15) = "Warning", True, False)

        'Altitude
        objDive.Altitude = ArrImport(i, 2)

        'Water Temp
        If m_ImperialUnits Then
          objDive.Watertemp = Calculations.Units.ToCelsius(Double.Parse(Converter.Format.ToComma(ArrImport(i, 7))))
        Else
          objDive.Watertemp = Converter.Format.ToComma(ArrImport(i, 7))
        End If

        'Entrytime
        objDive.Entrytime = ArrImport(i, 9)

        'Surfint
        If Left(ArrImport(i, 11), 2) < 24 Then objDive.Surfint = ArrImport(i, 11)

        objDive.Computer = "Cressi Archimede"
        objDive.ProfileInt = Integer.Parse(ArrImport(i, 13))

        ' The builder is reused across dives, so it is cleared before each profile. Every
        ' non-empty cell from the first sample column to the last column is parsed as a Single
        ' (converted to meters for imperial files) and appended in order.
        objPrBuild.Clear()
        For x = 21 To UBound(ArrImport, 2)
          If Not IsNothing(ArrImport(i, x)) And ArrImport(i, x) <> "" Then
            Dim Temp As Single

            If m_ImperialUnits Then
              Temp = Calculations.Units.ToMeter(Converter.Format.ToComma(ArrImport(i, x)))
            Else
              Temp = Single.Parse(Converter.Format.ToComma(ArrImport(i, x)))
            End If
            objPrBuild.Append1(Temp)
          ElseIf ArrImport(i, x) = "0" And Not IsNothing(ArrImport(i, x)) Then
            objPrBuild.Append1()
          End If
        Next x

        ' A final Append1 with no value is added only when the profile already holds samples, so a
        ' dive without samples keeps an empty profile.
        If objPrBuild(1).Length > 0 Then objPrBuild.Append1()
        objDive.Profile = objPrBuild(1)

        If m_AddToList Then m_DiveList.Add(objDive)

        If m_AddToTable Then
          If UpdateDives AndAlso UpdateIDs.Count > 0 Then
            AsNr = AddDiveToTable(objDive, m_DiveTable, UpdateIDs(0))
            UpdateIDs.RemoveAt(0)
          Else
            AsNr = AddDiveToTable(objDive, m_DiveTable)
          End If
        End If

        CurCount += 1
        RaiseEvent ImportProgress(ImportNr, AsNr, CurCount, Count)
      End If
    Next i

  End Sub

  ''' <summary>
  ''' Reads Version4 records, one dive per row, with the computer name in column 0 and depth samples
  ''' from column 25. The date is parsed with the invariant culture first, and only on failure is it
  ''' cut by position as in Version2.
  ''' </summary>
  Private Sub ReadFileVer4()
    Dim ImportNr, AsNr, CurCount, Count As Integer
    Dim i, x As Integer
    Dim objDive As Logbook.Dive
    Dim objPrBuild As New Logbook.ProfileBuilder

    ClearDives()
    m_DeviceVendor = ""

    'Logbuch importieren 
    CurCount = 0
    If m_ImportAll Then Count = UBound(ArrImport, 1) Else Count = m_PreviewListSel.Count
    For i = 1 To UBound(ArrImport, 1)
      If m_PreviewListSel.Contains(i - 1) Or m_ImportAll Then
        objDive = New Logbook.Dive

        AsNr = GetLastDiveNumber() + 1

        'Nummer
        objDive.Number = AsNr

        'Import
        ImportNr = ArrImport(i, 1)

        'Divedatum
        If Not Date.TryParse(ArrImport(i, 2), System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, objDive.Divedate) Then objDive.Divedate = New Date(Mid(ArrImport(i, 2), 7, 4), Mid(ArrImport(i, 2), 1, 2), Mid(ArrImport(i, 2), 4, 2))

        'Divetabletime
        If InStr(1, ArrImport(i, 9), "'") > 0 Then
          ' Dive time may be written as minutes'seconds, and the seconds are rounded to the
          ' nearest minute, so 45'30 gives 46 and 45'29 gives 45.
          objDive.Divetime = Left(ArrImport(i, 9), InStr(1, ArrImport(i, 9), "'") - 1)
          If Mid(ArrImport(i, 9), InStr(1, ArrImport(i, 9), "'") + 1) >= 30 Then objDive.Divetime += 1
        Else
          objDive.Divetime = ArrImport(i, 9)
        End If

        'Depth
        If m_ImperialUnits Then
          objDive.Depth = Calculations.Units.ToMeter(Converter.Format.ToComma(ArrImport(i, 6)))
        Else
          objDive.Depth = Converter.Format.ToComma(ArrImport(i, 6))
        End If

        'Deco
        objDive.Deco = IIf(ArrImport(i, 19) = "Warning", True, False)

        'Altitude
        objDive.Altitude = ArrImport(i, 3)

        'Water Temp
        If m_ImperialUnits Then
          objDive.Watertemp = Calculations.Units.ToCelsius(Double.Parse(Converter.Format.ToComma(ArrImport(i, 8))))
        Else
          objDive.Watertemp = Converter.Format.ToComma(ArrImport(i, 8))
        End If

        'Entrytime
        objDive.Entrytime = ArrImport(i, 10)

        'Surfint
        objDive.Surfint = ArrImport(i, 12)

        ' DeviceVendor is reset at the start of the read and takes the computer name of the first
        ' imported dive.
        objDive.Computer = ArrImport(i, 0)
        If m_DeviceVendor = "" Then m_DeviceVendor = objDive.Computer

        objDive.ProfileInt = Integer.Parse(ArrImport(i, 14))

        ' The water type must match exactly: Sea maps to 1, Fresh to 2, and any other text to 0.
        If ArrImport(i, 18) = "Sea" Then
          objDive.Water = 1
        ElseIf ArrImport(i, 18) = "Fresh" Then
          objDive.Water = 2
        Else
          objDive.Water = 0
        End If

        objPrBuild.Clear()
        For x = 25 To UBound(ArrImport, 2)
          If Not IsNothing(ArrImport(i, x)) And ArrImport(i, x) <> "" Then
            Dim Temp As Single

            If m_ImperialUnits Then
              Temp = Calculations.Units.ToMeter(Converter.Format.ToComma(ArrImport(i, x)))
            Else
              Temp = Single.Parse(Converter.Format.ToComma(ArrImport(i, x)))
            End If
            objPrBuild.Append1(Temp)
          ElseIf ArrImport(i, x) = "0" And Not IsNothing(ArrImport(i, x)) Then
            objPrBuild.Append1()
          End If
        Next x

        If objPrBuild(1).Length > 0 Then objPrBuild.Append1()
        objDive.Profile = objPrBuild(1)

        If m_AddToList Then m_DiveList.Add(objDive)

        If m_AddToTable Then
          If UpdateDives AndAlso UpdateIDs.Count > 0 Then
            AsNr = AddDiveToTable(objDive, m_DiveTable, UpdateIDs(0))
            UpdateIDs.RemoveAt(0)
          Else
            AsNr = AddDiveToTable(objDive, m_DiveTable)
          End If
        End If

        CurCount += 1
        RaiseEvent ImportProgress(ImportNr, AsNr, CurCount, Count)
      End If
    Next i

  End Sub

  ''' <summary>
  ''' Picks the column layout for CreatePreview and Import, so it must be set before either is
  ''' called when the file is not Version1.
  ''' </summary>
  Private m_FileVersion As eFileVersion = eFileVersion.Version1
  Public Property FileVersion As eFileVersion
    Get
      Return m_FileVersion
    End Get
    Set(value As eFileVersion)
      m_FileVersion = value
    End Set
  End Property

  ''' <summary>
  ''' Filled only by ReadFileVer4; the other readers clear it to an empty string.
  ''' </summary>
  Private m_DeviceVendor As String = ""
  Public ReadOnly Property DeviceVendor As String
    Get
      Return m_DeviceVendor
    End Get
  End Property

End Class
End Namespace
