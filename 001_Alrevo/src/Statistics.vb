' Computes summary statistics for a dive logbook by running aggregate SQL queries against the
' Logbook table through a DBConn, caching each result in a private field that a read-only property
' exposes. Logbook must be set before GenStatistics is called, and until then every statistic
' reads 0. Each statistic is fetched in its own Try block, so a failing query or conversion sets
' only that value to -1 and the later queries still run. The dive count is fetched first because
' every percentage divides by it, and each maximum or minimum is fetched before the query that
' finds the dive holding it. Depths are converted for display when read, while counts, percentages
' and IDs are returned as stored.
Imports System.Data
Imports System.Drawing
Imports VB = Microsoft.VisualBasic

Namespace Alrevo
Public Class Statistics
    ''' <summary>
    ''' UnitFeet is checked on every read of DepthMax, DepthMin and DepthAvg rather than when
    ''' GenStatistics runs, so the cached depths themselves are never converted.
    ''' </summary>
    Dim Units As New ImperialConvert

#Region "Deklaration"
#Region "Enumerator"
    ''' <summary>
    ''' Each member selects slot (value minus one) of m_WaterType: even slots hold counts and odd
    ''' slots hold percentages, for Water codes 1, 2 and 3 in that order.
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
    ''' Each member selects slot (value minus one) of m_EntryType: count and percentage for Entry
    ''' code 1, then for Entry code 2.
    ''' </summary>
    Public Enum EntryReturn
        UferCount = 1
        UferPercent = 2
        BootCount = 3
        BootPercent = 4
    End Enum

    ''' <summary>
    ''' Selects slot 0, the count, or slot 1, the percentage, in the two-element range, Rep and Deco
    ''' arrays; the getters treat any value other than Count as Percent.
    ''' </summary>
    Public Enum RangeReturn
        Count = 1
        Percent = 2
    End Enum

    ''' <summary>
    ''' Selects slot 0, the ID column, or slot 1, the Number column, in the two-element ...At
    ''' arrays; any value other than ID reads Number.
    ''' </summary>
    Public Enum AtReturn
        ID = 1
        NR = 2
    End Enum

#End Region

#Region "Variale"
    ''' <summary>
    ''' If this is Nothing when GenStatistics runs, each LoadData call throws inside its Try and
    ''' every statistic becomes -1.
    ''' </summary>
    Private m_Logbook As DBConn

    Private m_DiveCount As Long
    Private m_DiveTimeAll As Long
    ''' <summary>
    ''' Single because Avg can return a fraction, whereas the Long fields round any fractional Sum,
    ''' Max or Min when assigned.
    ''' </summary>
    Private m_DiveTimeAvg As Single
    Private m_DiveTimeMax As Long
    ''' <summary>
    ''' Index 0 holds ID and index 1 holds Number of the first row whose rounded Divetime equals
    ''' m_DiveTimeMax; both are -1 when no row is found.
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
    ''' Each band array holds a dive count at index 0 and that count as a whole-number percentage of
    ''' m_DiveCount at index 1.
    ''' </summary>
    Private m_DepthRange1(1) As Long
    Private m_DepthRange2(1) As Long
    Private m_DepthRange3(1) As Long
    Private m_DepthRange4(1) As Long
    Private m_DepthRange5(1) As Long
    Private m_DepthRange6(1) As Long

    Private m_WaterType(5) As Long
    Private m_EntryType(3) As Long

    ''' <summary>
    ''' Count and percentage of dives with Rep=1; m_Decodive holds the same pair for Deco=1.
    ''' </summary>
    Private m_Repdive(1) As Long
    Private m_Decodive(1) As Long
#End Region

#Region "Property"
    Public Property Logbook() As DBConn
        Get
            Return m_Logbook
        End Get
        Set(ByVal Value As DBConn)
            m_Logbook = Value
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
    ''' Declared Default, so indexing an instance directly, as stats(AtReturn.ID), reads this
    ''' property.
    ''' </summary>
    Default Public ReadOnly Property DiveTimeMaxAt( ByVal IDNr as AtReturn) As Long
        Get
            If IDNr=AtReturn.ID Then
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

    Public ReadOnly Property DiveTimeMinAt( ByVal IDNr as AtReturn) As Long
        Get
            If IDNr=AtReturn.ID Then
                Return m_DiveTimeMinAt(0)
            Else
                Return m_DiveTimeMinAt(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthMax() As Single
        Get
            if Units.UnitFeet=False Then
                Return m_DepthMax
            Else
                ' The cached value passes through impConv with the MeterToFeet option only while
                ' UnitFeet is set; otherwise the database value is returned unchanged.
                Return Units.impConv(m_DepthMax,ImperialConvert.ImpConvert.MeterToFeet,1,False) 
            End If
        End Get
    End Property

    ''' <summary>
    ''' Record identifiers, so unlike DepthMax they are never unit-converted.
    ''' </summary>
    Public ReadOnly Property DepthMaxAt( ByVal IDNr as AtReturn) As Long
        Get
            If IDNr=AtReturn.ID Then
                Return m_DepthMaxAt(0)
            Else
                Return m_DepthMaxAt(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthMin() As Single
        Get
            if Units.UnitFeet=False Then
                Return m_DepthMin
            Else
                Return Units.impConv(m_DepthMin,ImperialConvert.ImpConvert.MeterToFeet,1,False) 
            End If
        End Get
    End Property

    Public ReadOnly Property DepthMinAt( ByVal IDNr as AtReturn) As Long
        Get
            If IDNr=AtReturn.ID Then
                Return m_DepthMinAt(0)
            Else
                Return m_DepthMinAt(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthAvg() As Single
        Get
            if Units.UnitFeet=False Then
                Return m_DepthAvg
            Else
                Return Units.impConv(m_DepthAvg,ImperialConvert.ImpConvert.MeterToFeet,1,False) 
            End If
        End Get
    End Property

    ''' <summary>
    ''' The band limits are applied to the raw Depth column in GenStatistics, so they stay the same
    ''' whatever UnitFeet is set to.
    ''' </summary>
    Public ReadOnly Property DepthRange1( ByVal CntPer As RangeReturn) As Long
        Get
            If CntPer=RangeReturn.Count Then
                Return m_DepthRange1(0)
            Else
                Return m_DepthRange1(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthRange2( ByVal CntPer As RangeReturn) As Long
        Get
            If CntPer=RangeReturn.Count Then
                Return m_DepthRange2(0)
            Else
                Return m_DepthRange2(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthRange3( ByVal CntPer As RangeReturn) As Long
        Get
            If CntPer=RangeReturn.Count Then
                Return m_DepthRange3(0)
            Else
                Return m_DepthRange3(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthRange4( ByVal CntPer As RangeReturn) As Long
        Get
            If CntPer=RangeReturn.Count Then
                Return m_DepthRange4(0)
            Else
                Return m_DepthRange4(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthRange5( ByVal CntPer As RangeReturn) As Long
        Get
            If CntPer=RangeReturn.Count Then
                Return m_DepthRange5(0)
            Else
                Return m_DepthRange5(1)
            End If
        End Get
    End Property

    Public ReadOnly Property DepthRange6( ByVal CntPer As RangeReturn) As Long
        Get
            If CntPer=RangeReturn.Count Then
                Return m_DepthRange6(0)
            Else
                Return m_DepthRange6(1)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 for a value outside the enum, which cannot be told apart from a code with no
    ''' dives.
    ''' </summary>
    Public ReadOnly Property WaterType( ByVal WType As WaterReturn) As Long
        Get
            If WType=WaterReturn.SaltCount Then
                Return m_WaterType(0)
            ElseIf WType=WaterReturn.SaltPercent Then
                Return m_WaterType(1)
            ElseIf WType=WaterReturn.FreshCount Then
                Return m_WaterType(2)
            ElseIf WType=WaterReturn.FreshPercent Then
                Return m_WaterType(3)
            ElseIf WType=WaterReturn.BrakCount Then
                Return m_WaterType(4)
            ElseIf WType=WaterReturn.BrakPercent Then
                Return m_WaterType(5)
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property EntryType( ByVal EType As EntryReturn) As Long
        Get
            If EType=EntryReturn.UferCount Then
                Return m_EntryType(0)
            ElseIf EType=EntryReturn.UferPercent Then
                Return m_EntryType(1)
            ElseIf EType=EntryReturn.BootCount Then
                Return m_EntryType(2)
            ElseIf EType=EntryReturn.BootPercent Then
                Return m_EntryType(3)
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property Repdive( ByVal CntPer As RangeReturn) As Long
        Get
            If CntPer=RangeReturn.Count Then
                Return m_Repdive(0)
            Else
                Return m_Repdive(1)
            End If
        End Get
    End Property

    Public ReadOnly Property Decodive( ByVal CntPer As RangeReturn) As Long
        Get
            If CntPer=RangeReturn.Count Then
                Return m_Decodive(0)
            Else
                Return m_Decodive(1)
            End If
        End Get
    End Property
#End Region
#End Region

#Region "Methode"
    ''' <summary>
    ''' Rebuilds every cached statistic from the current Logbook contents; each field is overwritten
    ''' on every call, so it may be rerun after the logbook changes.
    ''' </summary>
    Public Sub GenStatistics()
        Dim DataRow As DataRow
        Dim cmd As String

#Region "Diveanzahl"
        Try
            ' Count returns 0, not NULL, on an empty table, so an empty logbook gives 0 here but
            ' -1 for the Sum, Avg, Max and Min values below.
            cmd = "SELECT Count(ID) AS DiveCount FROM Logbook"
            m_Logbook.LoadData(cmd, "Statistics")
            m_DiveCount = m_Logbook.DBTable.Rows(0).Item("DiveCount")
        Catch
            m_DiveCount = -1
        End Try
#End Region

#Region "Divetime Section"
        Try
            ' On an empty table Sum yields NULL, and assigning the resulting DBNull to a Long
            ' throws, so the catch stores -1.
            cmd = "SELECT Sum(Divetime) AS DiveTimeAll FROM Logbook"
            m_Logbook.LoadData(cmd, "Statistics")
            m_DiveTimeAll = m_Logbook.DBTable.Rows(0).Item("DiveTimeAll")
        Catch
            m_DiveTimeAll = -1
        End Try

        Try
            cmd = "SELECT Avg(Divetime) AS DiveTimeAvg FROM Logbook"
            m_Logbook.LoadData(cmd, "Statistics")
            m_DiveTimeAvg = m_Logbook.DBTable.Rows(0).Item("DiveTimeAvg")
        Catch
            m_DiveTimeAvg = -1
        End Try

        Try
            cmd = "SELECT Max(Divetime) AS DiveTimeMax FROM Logbook"
            m_Logbook.LoadData(cmd, "Statistics")
            m_DiveTimeMax = m_Logbook.DBTable.Rows(0).Item("DiveTimeMax")
        Catch
            m_DiveTimeMax = -1
        End Try
        Try
            ' Rounding the whole-number maximum changes nothing, and ToString follows the current
            ' culture, so a comma separator is replaced by a dot to keep the SQL literal valid.
            ' Only Rows(0) is read: when several dives share the maximum, one is reported, and an
            ' empty result throws and stores -1 in both slots.
            cmd = "SELECT ID, Number FROM Logbook WHERE Round(Divetime)=" & Math.Round(m_DiveTimeMax).ToString.Replace(",", ".")
            m_Logbook.LoadData(cmd, "Statistics")
            m_DiveTimeMaxAt(0) = m_Logbook.DBTable.Rows(0).Item("ID")
            m_DiveTimeMaxAt(1) = m_Logbook.DBTable.Rows(0).Item("Number")
        Catch
            m_DiveTimeMaxAt(0) = -1
            m_DiveTimeMaxAt(1) = -1
        End Try

        Try
            cmd = "SELECT Min(Divetime) AS DiveTimeMin FROM Logbook"
            m_Logbook.LoadData(cmd, "Statistics")
            m_DiveTimeMin = m_Logbook.DBTable.Rows(0).Item("DiveTimeMin")
        Catch
            m_DiveTimeMin = -1
        End Try
        Try
            ' If the minimum query failed, this searches for a Divetime of -1 instead.
            cmd = "SELECT ID, Number FROM Logbook WHERE Round(Divetime)=" & Math.Round(m_DiveTimeMin).ToString.Replace(",", ".")
            m_Logbook.LoadData(cmd, "Statistics")
            m_DiveTimeMinAt(0) = m_Logbook.DBTable.Rows(0).Item("ID")
            m_DiveTimeMinAt(1) = m_Logbook.DBTable.Rows(0).Item("Number")
        Catch
            m_DiveTimeMinAt(0) = -1
            m_DiveTimeMinAt(1) = -1
        End Try
#End Region

#Region "Depth Section"
        Try
            cmd = "SELECT Max(Depth) AS DepthMax FROM Logbook"
            m_Logbook.LoadData(cmd, "Statistics")
            m_DepthMax = m_Logbook.DBTable.Rows(0).Item("DepthMax")
        Catch
            m_DepthMax = -1
        End Try
        Try
            ' Both sides are rounded to one decimal so float noise cannot prevent a match: a
            ' maximum of 23.46 rounds to 23.5, prints as "23,5" under a comma culture, becomes
            ' "23.5", and matches every Depth that SQL rounds to 23.5.
            cmd = "SELECT ID, Number FROM Logbook WHERE Round(Depth, 1)=" & Math.Round(m_DepthMax, 1).ToString.Replace(",", ".")
            m_Logbook.LoadData(cmd, "Statistics")
            m_DepthMaxAt(0) = m_Logbook.DBTable.Rows(0).Item("ID")
            m_DepthMaxAt(1) = m_Logbook.DBTable.Rows(0).Item("Number")
        Catch
            m_DepthMaxAt(0) = -1
            m_DepthMaxAt(1) = -1
        End Try

        Try
            cmd = "SELECT Min(Depth) AS DepthMin FROM Logbook"
            m_Logbook.LoadData(cmd, "Statistics")
            m_DepthMin = m_Logbook.DBTable.Rows(0).Item("DepthMin")
        Catch
            m_DepthMin = -1
        End Try
        Try
            ' Same lookup as for the maximum; after a failed minimum query it searches for a depth
            ' of -1.
            cmd = "SELECT ID, Number FROM Logbook WHERE Round(Depth, 1)=" & Math.Round(m_DepthMin, 1).ToString.Replace(",", ".")
            m_Logbook.LoadData(cmd, "Statistics")
            m_DepthMinAt(0) = m_Logbook.DBTable.Rows(0).Item("ID")
            m_DepthMinAt(1) = m_Logbook.DBTable.Rows(0).Item("Number")
        Catch
            m_DepthMinAt(0) = -1
            m_DepthMinAt(1) = -1
        End Try

        Try
            cmd = "SELECT Avg(Depth) AS DepthAvg FROM Logbook"
            m_Logbook.LoadData(cmd, "Statistics")
            m_DepthAvg = m_Logbook.DBTable.Rows(0).Item("DepthAvg")
        Catch
            m_DepthAvg = -1
        End Try
#End Region

#Region "Range Section"
        Try
            ' Band 1 includes both 0 and 10, while each later band excludes its lower limit, so a
            ' depth of 10 lands in band 1 and 10.1 in band 2. Negative or NULL depths fall in no
            ' band, so the six counts need not sum to m_DiveCount.
            cmd = "SELECT Count(Depth) AS Anzahl FROM Logbook WHERE Depth >= 0 AND Depth <=10"
            m_Logbook.LoadData(cmd, "Statistics")
            m_DepthRange1(0) = m_Logbook.DBTable.Rows(0).Item("Anzahl")
            ' The / operator yields a Double, and storing it in the Long slot rounds to the
            ' nearest whole number with halves to even: 1 of 3 dives gives 33.33 and stores 33, 2
            ' of 3 gives 66.67 and stores 67, and 1 of 8 gives 12.5 and stores 12.
            m_DepthRange1(1) = m_DepthRange1(0) / m_DiveCount * 100
        Catch
            m_DepthRange1(0) = -1
            m_DepthRange1(1) = -1
        End Try

        Try
            cmd = "SELECT Count(Depth) AS Anzahl FROM Logbook WHERE Depth > 10 AND Depth <=20"
            m_Logbook.LoadData(cmd, "Statistics")
            m_DepthRange2(0) = m_Logbook.DBTable.Rows(0).Item("Anzahl")
            m_DepthRange2(1) = m_DepthRange2(0) / m_DiveCount * 100
        Catch
            m_DepthRange2(0) = -1
            m_DepthRange2(1) = -1
        End Try

        Try
            cmd = "SELECT Count(Depth) AS Anzahl FROM Logbook WHERE Depth > 20 AND Depth <=30"
            m_Logbook.LoadData(cmd, "Statistics")
            m_DepthRange3(0) = m_Logbook.DBTable.Rows(0).Item("Anzahl")
            m_DepthRange3(1) = m_DepthRange3(0) / m_DiveCount * 100
        Catch
            m_DepthRange3(0) = -1
            m_DepthRange3(1) = -1
        End Try

        Try
            cmd = "SELECT Count(Depth) AS Anzahl FROM Logbook WHERE Depth > 30 AND Depth <=40"
            m_Logbook.LoadData(cmd, "Statistics")
            m_DepthRange4(0) = m_Logbook.DBTable.Rows(0).Item("Anzahl")
            m_DepthRange4(1) = m_DepthRange4(0) / m_DiveCount * 100
        Catch
            m_DepthRange4(0) = -1
            m_DepthRange4(1) = -1
        End Try

        Try
            cmd = "SELECT Count(Depth) AS Anzahl FROM Logbook WHERE Depth > 40 AND Depth <=50"
            m_Logbook.LoadData(cmd, "Statistics")
            m_DepthRange5(0) = m_Logbook.DBTable.Rows(0).Item("Anzahl")
            m_DepthRange5(1) = m_DepthRange5(0) / m_DiveCount * 100
        Catch
            m_DepthRange5(0) = -1
            m_DepthRange5(1) = -1
        End Try

        Try
            ' The last band has no upper limit, so every depth above 50 counts here.
            cmd = "SELECT Count(Depth) AS Anzahl FROM Logbook WHERE Depth > 50"
            m_Logbook.LoadData(cmd, "Statistics")
            m_DepthRange6(0) = m_Logbook.DBTable.Rows(0).Item("Anzahl")
            m_DepthRange6(1) = m_DepthRange6(0) / m_DiveCount * 100
        Catch
            m_DepthRange6(0) = -1
            m_DepthRange6(1) = -1
        End Try
#End Region

#Region "Gruppe Section"
        Try
            ' Returns one row per distinct Water value. A NULL Water group makes CInt throw, which
            ' sets all six slots to -1, and codes other than 1, 2 and 3 are skipped.
            cmd = "SELECT Water, Count(Water) AS Anzahl FROM Logbook GROUP BY Water"
            m_Logbook.LoadData(cmd, "Statistics")
            ' The slots are cleared first, so a water code with no rows reads 0.
            Array.Clear(m_WaterType, 0, m_WaterType.Length)
            For Each DataRow In m_Logbook.DBTable.Rows
                If CInt(DataRow.Item("Water")) = 1 Then
                    m_WaterType(0) = DataRow.Item("Anzahl")
                    m_WaterType(1) = m_WaterType(0) / m_DiveCount * 100
                ElseIf CInt(DataRow.Item("Water")) = 2 Then
                    m_WaterType(2) = DataRow.Item("Anzahl")
                    m_WaterType(3) = m_WaterType(2) / m_DiveCount * 100
                ElseIf CInt(DataRow.Item("Water")) = 3 Then
                    m_WaterType(4) = DataRow.Item("Anzahl")
                    m_WaterType(5) = m_WaterType(4) / m_DiveCount * 100
                End If
            Next
        Catch
            ' Any exception, including one thrown partway through the loop, overwrites all six
            ' slots, so counts already stored from earlier rows are discarded.
            m_WaterType(0) = -1
            m_WaterType(1) = -1
            m_WaterType(2) = -1
            m_WaterType(3) = -1
            m_WaterType(4) = -1
            m_WaterType(5) = -1
        End Try

        Try
            cmd = "SELECT Entry, Count(Entry) AS Anzahl FROM Logbook GROUP BY Entry"
            m_Logbook.LoadData(cmd, "Statistics")
            ' The same rules as for Water apply here: a NULL Entry sets all four values to -1,
            ' codes other than 1 and 2 are ignored, and slots are cleared first.
            Array.Clear(m_EntryType, 0, m_EntryType.Length)
            For Each DataRow In m_Logbook.DBTable.Rows
                If CInt(DataRow.Item("Entry")) = 1 Then
                    m_EntryType(0) = DataRow.Item("Anzahl")
                    m_EntryType(1) = m_EntryType(0) / m_DiveCount * 100
                ElseIf CInt(DataRow.Item("Entry")) = 2 Then
                    m_EntryType(2) = DataRow.Item("Anzahl")
                    m_EntryType(3) = m_EntryType(2) / m_DiveCount * 100
                End If
            Next
        Catch
            ' As with Water, a failure replaces all four slots, including any already filled from
            ' earlier rows.
            m_EntryType(0) = -1
            m_EntryType(1) = -1
            m_EntryType(2) = -1
            m_EntryType(3) = -1
        End Try
#End Region

#Region "Rep/Deco Section"
        Try
            ' Count(Rep) counts only rows flagged Rep=1, and its percentage is rounded into the
            ' Long slot in the same way as the depth bands.
            cmd = "SELECT Count(Rep) AS Anzahl FROM Logbook WHERE Rep=1"
            m_Logbook.LoadData(cmd, "Statistics")
            m_Repdive(0) = m_Logbook.DBTable.Rows(0).Item("Anzahl")
            m_Repdive(1) = m_Repdive(0) / m_DiveCount * 100
        Catch
            m_Repdive(0) = -1
            m_Repdive(1) = -1
        End Try

        Try
            ' Counts only rows flagged Deco=1; like the other percentages, this one depends on
            ' m_DiveCount having been fetched first.
            cmd = "SELECT Count(Deco) AS Anzahl FROM Logbook WHERE Deco=1"
            m_Logbook.LoadData(cmd, "Statistics")
            m_Decodive(0) = m_Logbook.DBTable.Rows(0).Item("Anzahl")
            m_Decodive(1) = m_Decodive(0) / m_DiveCount * 100
        Catch
            m_Decodive(0) = -1
            m_Decodive(1) = -1
        End Try
#End Region
    End Sub
#End Region

End Class
End Namespace
