' Computes summary figures for a dive logbook by running aggregate SQL queries through a Logbook
' object and caching the results in private fields that read-only properties return. A caller sets
' Logbook, calls GenStatistics, then reads the properties. Until GenStatistics runs, every figure
' holds 0, and the figures do not follow later changes to the data until it runs again. Each
' figure is filled in its own Try block, so a failing query sets only its own fields to -1 and the
' following blocks still run. Depths are kept in meters and converted to feet only when a depth
' property is read.
Namespace Obtavan
Public Class Statistics

#Region "Enumns"
    ''' <summary>
    ''' Picks which identifier a *At property returns: ID reads slot 0, and any other value reads
    ''' slot 1, which holds the dive's Number column.
    ''' </summary>
    Public Enum AtReturn
        ID = 1
        NR = 2
    End Enum

    ''' <summary>
    ''' The values start at 1 and are not array indexes; EntryType maps each one explicitly to slot
    ''' 0 to 3 of m_EntryType.
    ''' </summary>
    Public Enum EntryReturn
        UferCount = 1
        UferPercent = 2
        BootCount = 3
        BootPercent = 4
    End Enum

    ''' <summary>
    ''' Maps like EntryReturn, onto slots 0 to 5 of m_WaterType, with each count directly followed
    ''' by its percentage.
    ''' </summary>
    Public Enum WaterReturn
        SaltCount = 1
        SaltPercent = 2
        FreshCount = 3
        FreshPercent = 4
        BrakCount = 5
        BrakPercent = 6
    End Enum

    ''' <summary>
    ''' Count reads slot 0 of a two-slot array. Any other value reads slot 1, the whole-number
    ''' percentage.
    ''' </summary>
    Public Enum RangeReturn
        Count = 1
        Percent = 2
    End Enum

#End Region

#Region "Variablen"
    ''' <summary>
    ''' Consulted on every read of DepthMax, DepthMin and DepthAvg. It does not affect the depth
    ''' range bands, which are counted against the stored meter values.
    ''' </summary>
    Private Units As ImperialConvert = New ImperialConvert
    Private m_Logbook As Logbook
    ''' <summary>
    ''' The denominator of every percentage below. A -1 left here by a failed count makes those
    ''' percentages negative.
    ''' </summary>
    Private m_DiveCount As Long
    Private m_DiveTimeAll As Long
    Private m_DiveTimeAvg As Single
    Private m_DiveTimeMax As Long
    ''' <summary>
    ''' Each *At array holds the dive's ID in slot 0 and its Number in slot 1. Both are -1 when the
    ''' lookup failed.
    ''' </summary>
    Private m_DiveTimeMaxAt(1) As Long
    Private m_DiveTimeMin As Long
    Private m_DiveTimeMinAt(1) As Long
    Private m_DepthMax As Single
    Private m_DepthMaxAt(1) As Long
    Private m_DepthMin As Single
    Private m_DepthMinAt(1) As Long
    Private m_DepthAvg As Single
    ''' <summary>
    ''' Each range array holds the dive count in slot 0 and the rounded percentage of all dives in
    ''' slot 1.
    ''' </summary>
    Private m_DepthRange1(1) As Long
    Private m_DepthRange2(1) As Long
    Private m_DepthRange3(1) As Long
    Private m_DepthRange4(1) As Long
    Private m_DepthRange5(1) As Long
    Private m_DepthRange6(1) As Long
    ''' <summary>
    ''' Slots 0/1 are salt, 2/3 fresh and 4/5 brak, each as a count followed by a percentage.
    ''' </summary>
    Private m_WaterType(5) As Long
    ''' <summary>
    ''' Slots 0/1 are Ufer and 2/3 Boot, each as a count followed by a percentage.
    ''' </summary>
    Private m_EntryType(3) As Long
    ''' <summary>
    ''' Repdive and Decodive use the same count/percent layout as the range arrays.
    ''' </summary>
    Private m_Repdive(1) As Long
    Private m_Decodive(1) As Long
#End Region

#Region "Properties"
    Public Property Logbook() As Logbook
        Get
            Return m_Logbook
        End Get
        Set(ByVal value As Logbook)
            m_Logbook = value
        End Set
    End Property

    Public ReadOnly Property DiveCount() As Long
        Get
            Return m_DiveCount
        End Get
    End Property

    Public ReadOnly Property DiveTimeAll() As Long
        Get
            Return m_DiveTimeAll
        End Get
    End Property

    Public ReadOnly Property DiveTimeAvg() As Single
        Get
            Return m_DiveTimeAvg
        End Get
    End Property

    Public ReadOnly Property DiveTimeMax() As Long
        Get
            Return m_DiveTimeMax
        End Get
    End Property

    ''' <summary>
    ''' Returns the ID or Number of the dive found by GenStatistics for the longest dive time, or -1
    ''' if that lookup failed.
    ''' </summary>
    Public ReadOnly Property DiveTimeMaxAt(ByVal IDNr As AtReturn) As Long
        Get
            If IDNr = AtReturn.ID Then
                Return m_DiveTimeMaxAt(0)
            Else
                Return m_DiveTimeMaxAt(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DiveTimeMin() As Long
        Get
            Return m_DiveTimeMin
        End Get
    End Property

    Public ReadOnly Property DiveTimeMinAt(ByVal IDNr As AtReturn) As Long
        Get
            If IDNr = AtReturn.ID Then
                Return m_DiveTimeMinAt(0)
            Else
                Return m_DiveTimeMinAt(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthMax() As Single
        Get
            ' The conversion happens on every read, so switching units needs no new GenStatistics
            ' call. A -1 failure marker also goes through the conversion when feet are selected.
            If Units.UnitFeet = False Then
                Return m_DepthMax
            Else
                Return Units.impConv(m_DepthMax, ImperialConvert.impConvert.MeterToFeet, 1, False)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthMaxAt(ByVal IDNr As AtReturn) As Long
        Get
            If IDNr = AtReturn.ID Then
                Return m_DepthMaxAt(0)
            Else
                Return m_DepthMaxAt(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthMin() As Single
        Get
            If Units.UnitFeet = False Then
                Return m_DepthMin
            Else
                Return Units.impConv(m_DepthMin, ImperialConvert.impConvert.MeterToFeet, 1, False)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthMinAt(ByVal IDNr As AtReturn) As Long
        Get
            If IDNr = AtReturn.ID Then
                Return m_DepthMinAt(0)
            Else
                Return m_DepthMinAt(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthAvg() As Single
        Get
            If Units.UnitFeet = False Then
                Return m_DepthAvg
            Else
                Return Units.impConv(m_DepthAvg, ImperialConvert.impConvert.MeterToFeet, 1, False)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthRange1(ByVal CntPer As RangeReturn) As Long
        Get
            If CntPer = RangeReturn.Count Then
                Return m_DepthRange1(0)
            Else
                Return m_DepthRange1(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthRange2(ByVal CntPer As RangeReturn) As Long
        Get
            If CntPer = RangeReturn.Count Then
                Return m_DepthRange2(0)
            Else
                Return m_DepthRange2(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthRange3(ByVal CntPer As RangeReturn) As Long
        Get
            If CntPer = RangeReturn.Count Then
                Return m_DepthRange3(0)
            Else
                Return m_DepthRange3(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthRange4(ByVal CntPer As RangeReturn) As Long
        Get
            If CntPer = RangeReturn.Count Then
                Return m_DepthRange4(0)
            Else
                Return m_DepthRange4(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthRange5(ByVal CntPer As RangeReturn) As Long
        Get
            If CntPer = RangeReturn.Count Then
                Return m_DepthRange5(0)
            Else
                Return m_DepthRange5(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthRange6(ByVal CntPer As RangeReturn) As Long
        Get
            If CntPer = RangeReturn.Count Then
                Return m_DepthRange6(0)
            Else
                Return m_DepthRange6(1)
            End If
        End Get
    End Property

    ''' <summary>
    ''' If WType matches no branch, no Return runs, so the getter yields the default value 0.
    ''' </summary>
    Public ReadOnly Property WaterType(ByVal WType As WaterReturn) As Long
        Get
            If WType = WaterReturn.SaltCount Then
                Return m_WaterType(0)
            ElseIf WType = WaterReturn.SaltPercent Then
                Return m_WaterType(1)
            ElseIf WType = WaterReturn.FreshCount Then
                Return m_WaterType(2)
            ElseIf WType = WaterReturn.FreshPercent Then
                Return m_WaterType(3)
            ElseIf WType = WaterReturn.BrakCount Then
                Return m_WaterType(4)
            ElseIf WType = WaterReturn.BrakPercent Then
                Return m_WaterType(5)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Like WaterType, an unmatched EType falls through and returns 0.
    ''' </summary>
    Public ReadOnly Property EntryType(ByVal EType As EntryReturn) As Long
        Get
            If EType = EntryReturn.UferCount Then
                Return m_EntryType(0)
            ElseIf EType = EntryReturn.UferPercent Then
                Return m_EntryType(1)
            ElseIf EType = EntryReturn.BootCount Then
                Return m_EntryType(2)
            ElseIf EType = EntryReturn.BootPercent Then
                Return m_EntryType(3)
            End If
        End Get
    End Property

    Public ReadOnly Property Repdive(ByVal CntPer As RangeReturn) As Long
        Get
            If CntPer = RangeReturn.Count Then
                Return m_Repdive(0)
            Else
                Return m_Repdive(1)
            End If
        End Get
    End Property

    Public ReadOnly Property Decodive(ByVal CntPer As RangeReturn) As Long
        Get
            If CntPer = RangeReturn.Count Then
                Return m_Decodive(0)
            Else
                Return m_Decodive(1)
            End If
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Fills every statistic field from the current m_Logbook. The later blocks depend on fields
    ''' set by earlier ones: the *At lookups use the max and min values just read, and every
    ''' percentage divides by m_DiveCount. The order of the blocks must therefore be kept. If
    ''' m_Logbook is Nothing, every block throws, and each catch sets its fields to -1.
    ''' </summary>
    Public Sub GenStatistics()
        Dim SQL As String
        Try
            ' Count over an empty table returns 0 rather than NULL, so this figure is still valid
            ' when there are no dives.
            SQL = "SELECT Count(ID) AS DiveCount FROM Logbook"
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_DiveCount = m_Logbook.LogReader("DiveCount")
        Catch
            m_DiveCount = -1
        End Try

        Try
            ' Over no rows, Sum returns NULL. The DBNull cannot be converted to Long, so the catch
            ' stores -1.
            SQL = "SELECT Sum(Divetime) AS DiveTimeAll FROM Logbook"
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_DiveTimeAll = m_Logbook.LogReader("DiveTimeAll")
        Catch
            m_DiveTimeAll = -1
        End Try

        Try
            SQL = "SELECT Avg(Divetime) AS DiveTimeAvg FROM Logbook"
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            ' The average can be fractional; storing it in a Single keeps the fraction, unlike the
            ' Long time fields.
            m_DiveTimeAvg = m_Logbook.LogReader("DiveTimeAvg")
        Catch
            m_DiveTimeAvg = -1
        End Try

        Try
            SQL = "SELECT Max(Divetime) AS DiveTimeMax FROM Logbook"
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_DiveTimeMax = m_Logbook.LogReader("DiveTimeMax")
        Catch
            m_DiveTimeMax = -1
        End Try

        Try
            ' Looks the dive up by the maximum just stored. Only the first row the reader returns
            ' is used, so when several dives share the longest time, just one of them is reported.
            ' Replace turns a decimal comma from culture formatting into the point an SQL literal
            ' needs.
            SQL = "SELECT ID, Number FROM Logbook WHERE Divetime=" & m_DiveTimeMax.ToString().Replace(",", ".")
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_DiveTimeMaxAt(0) = m_Logbook.LogReader("ID")
            m_DiveTimeMaxAt(1) = m_Logbook.LogReader("Number")
        Catch
            m_DiveTimeMaxAt(0) = -1
            m_DiveTimeMaxAt(1) = -1
        End Try

        Try
            SQL = "SELECT Min(Divetime) AS DiveTimeMin FROM Logbook"
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_DiveTimeMin = m_Logbook.LogReader("DiveTimeMin")
        Catch
            m_DiveTimeMin = -1
        End Try

        Try
            ' Same tie rule as the maximum lookup. If the minimum failed, the query searches for a
            ' dive time of -1.
            SQL = "SELECT ID, Number FROM Logbook WHERE Divetime=" & m_DiveTimeMin.ToString().Replace(",", ".")
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_DiveTimeMinAt(0) = m_Logbook.LogReader("ID")
            m_DiveTimeMinAt(1) = m_Logbook.LogReader("Number")
        Catch
            m_DiveTimeMinAt(0) = -1
            m_DiveTimeMinAt(1) = -1
        End Try

        Try
            SQL = "SELECT Max(Depth) AS DepthMax FROM Logbook"
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_DepthMax = m_Logbook.LogReader("DepthMax")
        Catch
            m_DepthMax = -1
        End Try

        Try
            ' m_DepthMax is a Single, so under a culture with a decimal comma 23.5 formats as
            ' "23,5"; Replace makes it "23.5". The stored meter value is used here, never the
            ' converted feet value.
            SQL = "SELECT ID, Number FROM Logbook WHERE Depth=" & m_DepthMax.ToString().Replace(",", ".")
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_DepthMaxAt(0) = m_Logbook.LogReader("ID")
            m_DepthMaxAt(1) = m_Logbook.LogReader("Number")
        Catch
            m_DepthMaxAt(0) = -1
            m_DepthMaxAt(1) = -1
        End Try

        Try
            SQL = "SELECT Min(Depth) AS DepthMin FROM Logbook"
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_DepthMin = m_Logbook.LogReader("DepthMin")
        Catch
            m_DepthMin = -1
        End Try

        Try
            ' Same pattern as the maximum depth lookup. The minimum is read back from a Single
            ' field and turned into text, and that text must equal the stored Depth for the query
            ' to return a row.
            SQL = "SELECT ID, Number FROM Logbook WHERE Depth=" & m_DepthMin.ToString().Replace(",", ".")
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_DepthMinAt(0) = m_Logbook.LogReader("ID")
            m_DepthMinAt(1) = m_Logbook.LogReader("Number")
        Catch
            m_DepthMinAt(0) = -1
            m_DepthMinAt(1) = -1
        End Try

        Try
            SQL = "SELECT Avg(Depth) AS DepthAvg FROM Logbook"
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            ' Like the dive time average, a NULL average on an empty logbook leads to -1 here.
            m_DepthAvg = m_Logbook.LogReader("DepthAvg")
        Catch
            m_DepthAvg = -1
        End Try

        Try
            ' Band 1 includes both 0 and 10. Each later band excludes its lower bound, so a 10 m
            ' dive counts in band 1 and a 10.5 m dive in band 2. Negative or NULL depths fall in
            ' no band.
            SQL = "SELECT Count(Depth) AS Anzahl FROM Logbook WHERE Depth >= 0 AND Depth <=10"
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_DepthRange1(0) = m_Logbook.LogReader("Anzahl")
            ' Dividing Longs with / gives a Double, and assigning it to Long rounds to nearest
            ' with ties to even. With 3 dives, 1 gives 33.33 and stores 33, while 2 gives 66.67
            ' and stores 67, so band percentages need not add up to 100.
            m_DepthRange1(1) = (m_DepthRange1(0) / m_DiveCount) * 100
        Catch
            m_DepthRange1(0) = -1
            m_DepthRange1(1) = -1
        End Try

        Try
            SQL = "SELECT Count(Depth) AS Anzahl FROM Logbook WHERE Depth > 10 AND Depth <=20"
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_DepthRange2(0) = m_Logbook.LogReader("Anzahl")
            ' Computed the same way as band 1, so the same rounding applies.
            m_DepthRange2(1) = (m_DepthRange2(0) / m_DiveCount) * 100
        Catch
            m_DepthRange2(0) = -1
            m_DepthRange2(1) = -1
        End Try
        Try
            SQL = "SELECT Count(Depth) AS Anzahl FROM Logbook WHERE Depth > 20 AND Depth <=30"
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_DepthRange3(0) = m_Logbook.LogReader("Anzahl")
            m_DepthRange3(1) = (m_DepthRange3(0) / m_DiveCount) * 100
        Catch
            m_DepthRange3(0) = -1
            m_DepthRange3(1) = -1
        End Try

        Try
            SQL = "SELECT Count(Depth) AS Anzahl FROM Logbook WHERE Depth > 30 AND Depth <=40"
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_DepthRange4(0) = m_Logbook.LogReader("Anzahl")
            m_DepthRange4(1) = (m_DepthRange4(0) / m_DiveCount) * 100
        Catch
            m_DepthRange4(0) = -1
            m_DepthRange4(1) = -1
        End Try

        Try
            SQL = "SELECT Count(Depth) AS Anzahl FROM Logbook WHERE Depth > 40 AND Depth <=50"
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_DepthRange5(0) = m_Logbook.LogReader("Anzahl")
            m_DepthRange5(1) = (m_DepthRange5(0) / m_DiveCount) * 100
        Catch
            m_DepthRange5(0) = -1
            m_DepthRange5(1) = -1
        End Try

        Try
            ' The last band has no upper limit, so every depth above 50 lands here.
            SQL = "SELECT Count(Depth) AS Anzahl FROM Logbook WHERE Depth > 50"
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_DepthRange6(0) = m_Logbook.LogReader("Anzahl")
            m_DepthRange6(1) = (m_DepthRange6(0) / m_DiveCount) * 100
        Catch
            m_DepthRange6(0) = -1
            m_DepthRange6(1) = -1
        End Try

        Try
            ' GROUP BY returns one row per distinct Water code, so the loop below sees each code
            ' at most once.
            SQL = "SELECT Water, Count(Water) AS Anzahl FROM Logbook GROUP BY Water"
            m_Logbook.LoadData(SQL)
            ' All slots are cleared first, then only slots whose code appears in the result are
            ' written, so a water type with no dives reads 0. Codes other
            ' than 1, 2 and 3 are skipped.
            Array.Clear(m_WaterType, 0, m_WaterType.Length)
            While m_Logbook.LogReader.Read = True
                ' The code column is converted with CInt before comparing. A NULL code cannot be
                ' converted, so that row makes the whole block fall into the catch.
                If CInt(m_Logbook.LogReader("Water")) = 1 Then
                    m_WaterType(0) = m_Logbook.LogReader("Anzahl")
                    m_WaterType(1) = (m_WaterType(0) / m_DiveCount) * 100
                ElseIf CInt(m_Logbook.LogReader("Water")) = 2 Then
                    m_WaterType(2) = m_Logbook.LogReader("Anzahl")
                    m_WaterType(3) = (m_WaterType(2) / m_DiveCount) * 100
                ElseIf CInt(m_Logbook.LogReader("Water")) = 3 Then
                    m_WaterType(4) = m_Logbook.LogReader("Anzahl")
                    m_WaterType(5) = (m_WaterType(4) / m_DiveCount) * 100
                End If
            End While
        Catch
            ' On any failure all six slots become -1, including pairs the loop had already filled
            ' before the exception.
            m_WaterType(0) = -1
            m_WaterType(1) = -1
            m_WaterType(2) = -1
            m_WaterType(3) = -1
            m_WaterType(4) = -1
            m_WaterType(5) = -1
        End Try

        Try
            ' One row per distinct Entry code, handled the same way as the water types.
            SQL = "SELECT Entry, Count(Entry) AS Anzahl FROM Logbook GROUP BY Entry"
            m_Logbook.LoadData(SQL)
            Array.Clear(m_EntryType, 0, m_EntryType.Length)
            While m_Logbook.LogReader.Read = True
                ' Entry code 1 counts as Ufer and code 2 as Boot. Other codes are skipped, and a
                ' code with no rows reads 0.
                If CInt(m_Logbook.LogReader("Entry")) = 1 Then
                    m_EntryType(0) = m_Logbook.LogReader("Anzahl")
                    m_EntryType(1) = (m_EntryType(0) / m_DiveCount) * 100
                ElseIf CInt(m_Logbook.LogReader("Entry")) = 2 Then
                    m_EntryType(2) = m_Logbook.LogReader("Anzahl")
                    m_EntryType(3) = (m_EntryType(2) / m_DiveCount) * 100
                End If
            End While
        Catch
            ' As with water types, a failure discards any counts the loop had already written.
            m_EntryType(0) = -1
            m_EntryType(1) = -1
            m_EntryType(2) = -1
            m_EntryType(3) = -1
        End Try

        Try
            ' Only rows whose Rep is exactly 1 are counted; any other value counts as not
            ' repetitive.
            SQL = "SELECT Count(Rep) AS Anzahl FROM Logbook WHERE Rep=1"
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_Repdive(0) = m_Logbook.LogReader("Anzahl")
            m_Repdive(1) = (m_Repdive(0) / m_DiveCount) * 100
        Catch
            m_Repdive(0) = -1
            m_Repdive(1) = -1
        End Try

        Try
            ' Deco is treated the same way as Rep: only the value 1 counts.
            SQL = "SELECT Count(Deco) AS Anzahl FROM Logbook WHERE Deco=1"
            m_Logbook.LoadData(SQL)
            m_Logbook.LogReader.Read()
            m_Decodive(0) = m_Logbook.LogReader("Anzahl")
            ' This is the last percentage and is rounded like the others. If m_DiveCount is -1, it
            ' comes out negative.
            m_Decodive(1) = (m_Decodive(0) / m_DiveCount) * 100
        Catch
            m_Decodive(0) = -1
            m_Decodive(1) = -1
        End Try
    End Sub
End Class
End Namespace
