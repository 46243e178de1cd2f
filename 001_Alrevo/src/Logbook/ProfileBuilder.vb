' Holds a dive log's sampled profile as five fixed-width digit strings, one per data channel, and
' decodes, edits, summarises and copies them. Each string is a run of equal-length blocks with one
' block per sampling interval. Channel 1 holds depth and warning flags; channel 2 holds
' temperature, first pressure, a tank digit and RBT; channel 3 holds two more pressures, heart
' rate and compass; channel 4 holds deco and stop data; channel 5 holds ppO2, OTU, CNS and
' setpoint. Getters and setters find a block as index times block width, clamp the index into
' range, and convert units according to Common's unit flags, while the stored values stay metric.
' CalcValues must run after the strings change, and CalcTankProfile and CalcSACProfile then derive
' per-sample lists from channel 1 depths, channel 2 tank digits and m_TankList.
Imports Alrevo.calculations.SAC
Imports System.Text

Namespace Alrevo.Logbook
Public Class ProfileBuilder
    Implements ICloneable

    ''' <summary>
    ''' Each member's value is the 1-based character position of one flag inside a channel 1 block,
    ''' right after the five depth digits; IsWarning and SetWarning add it to a block's start
    ''' offset. Deco reads position 6 and Work position 10, while DecoIgnored reads position 9, the
    ''' fourth flag, which the Append1 overloads fill from their descent argument.
    ''' </summary>
    Public Enum eWarningType
        Deco = 6
        RBT = 7
        Ascent = 8
        DecoIgnored = 9
        Work = 10
    End Enum

    ''' <summary>
    ''' Five booleans in the same order as the flag characters of a channel 1 block, so that
    ''' ToString output can be appended directly after the depth digits by Append1.
    ''' </summary>
    Public Class WarningFlags
        Public Deco As Boolean
        Public RBT As Boolean
        Public Ascent As Boolean
        Public Descent As Boolean
        Public Work As Boolean

        Public Sub New()
            Me.Deco = False
            Me.RBT = False
            Me.Ascent = False
            Me.Descent = False
            Me.Work = False
        End Sub

        Public Sub New(pDeco As Boolean, pRBT As Boolean, pAscent As Boolean,
                       pDescent As Boolean, pWork As Boolean)
            Me.Deco = pDeco
            Me.RBT = pRBT
            Me.Ascent = pAscent
            Me.Descent = pDescent
            Me.Work = pWork
        End Sub

        ''' <summary>
        ''' Each of the first five characters goes through Visual Basic's implicit string-to-Boolean
        ''' conversion, so "0" gives False and "1" gives True; a string shorter than five characters
        ''' makes Substring throw.
        ''' </summary>
        Public Sub New(WarningFlags As String)
            Me.Deco = WarningFlags.Substring(0, 1)
            Me.RBT = WarningFlags.Substring(1, 1)
            Me.Ascent = WarningFlags.Substring(2, 1)
            Me.Descent = WarningFlags.Substring(3, 1)
            Me.Work = WarningFlags.Substring(4, 1)
        End Sub

        ''' <summary>
        ''' Builds the five flag characters in the fixed Deco, RBT, Ascent, Descent, Work order that
        ''' the string constructor reads back.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim buffer As New StringBuilder()
            buffer.Append(Converter.Binary.Bool2Bin(Me.Deco))
            buffer.Append(Converter.Binary.Bool2Bin(Me.RBT))
            buffer.Append(Converter.Binary.Bool2Bin(Me.Ascent))
            buffer.Append(Converter.Binary.Bool2Bin(Me.Descent))
            buffer.Append(Converter.Binary.Bool2Bin(Me.Work))
            Return buffer.ToString()
        End Function
    End Class

    Public Enum TimeUnit
        Seconds
        Minutes
    End Enum

    ''' <summary>
    ''' Chooses where PasteFromClipboard puts pasted profile text: in front of, after, or in place
    ''' of the current channel strings.
    ''' </summary>
    Public Enum ePastePosition
        InsertBefore
        Append
        Overwrite
    End Enum

    ''' <summary>
    ''' Raw channel strings for channel IDs 1 to 5; each is a run of fixed-width digit blocks whose
    ''' width is the matching m_BlockLength field.
    ''' </summary>
    Private m_ProfileString1 As String
    Private m_ProfileString2 As String
    Private m_ProfileString3 As String
    Private m_ProfileString4 As String
    Private m_ProfileString5 As String

    ''' <summary>
    ''' Decoded sample arrays sized block width by sample count; CalcValues writes depth into row 0
    ''' of the first array and temperature into row 0 of the second.
    ''' </summary>
    Private m_ProfileArr1(,) As Single = New Single(0, 0) {}
    Private m_ProfileArr2(,) As Single = New Single(0, 0) {}
    Private m_ProfileArr3(,) As Single = New Single(0, 0) {}
    Private m_ProfileArr4(,) As Single = New Single(0, 0) {}
    Private m_ProfileArr5(,) As Single = New Single(0, 0) {}

    ''' <summary>
    ''' Seconds between samples; every time value in the class is a block count multiplied by this.
    ''' </summary>
    Private m_Interval As Integer
    Private m_DecoDive As Boolean

    ''' <summary>
    ''' Characters per sample block for each channel, set once in the constructor to 12, 11, 14, 9
    ''' and 19 and used for all offset arithmetic.
    ''' </summary>
    Private m_BlockLength1 As Integer
    Private m_BlockLength2 As Integer
    Private m_BlockLength3 As Integer
    Private m_BlockLength4 As Integer
    Private m_BlockLength5 As Integer

    ''' <summary>
    ''' Cached sample counts per channel. Most getters and setters recompute the one they use from
    ''' the string length, but GetSeconds, SetTankID(TankID), GetGasSwitchNear, CreateEmptyProfile
    ''' and the GetProfileString overloads read the cached value as it stands.
    ''' </summary>
    Private m_ProfilePoints1 As Long
    Private m_ProfilePoints2 As Long
    Private m_ProfilePoints3 As Long
    Private m_ProfilePoints4 As Long
    Private m_ProfilePoints5 As Long

    ''' <summary>
    ''' Summary values filled by CalcValues and stored metric; the public properties convert them on
    ''' read.
    ''' </summary>
    Private m_MaxDepth As Single
    Private m_AvgDepth As Single
    Private m_DiveTime As Single
    Private m_DiveTimeSAC As Single

    Private m_MinTemp As Single
    Private m_MaxTemp As Single
    Private m_AvgTemp As Single

    Private m_MinPress1 As Single
    Private m_MaxPress1 As Single
    Private m_MinPress2 As Single
    Private m_MaxPress2 As Single
    Private m_MinPress3 As Single
    Private m_MaxPress3 As Single

    ''' <summary>
    ''' Range of the simulated tank pressure, filled by CalcTankProfile.
    ''' </summary>
    Private m_MinPressCalc As Single
    Private m_MaxPressCalc As Single

    ''' <summary>
    ''' SAC statistics filled by CalcSACProfile.
    ''' </summary>
    Private m_MinSAC As Single
    Private m_MaxSAC As Single
    Private m_AvgSAC As Single

    Private m_MinRBT As Single
    Private m_MaxRBT As Single

    Private m_MinHeartRate As Single
    Private m_MaxHeartRate As Single
    Private m_AvgHeartRate As Single

    Private m_MinDecoTime As Single
    Private m_MaxDecoTime As Single
    Private m_MinStopTime As Single
    Private m_MaxStopTime As Single

    Private m_MinOTU As Single
    Private m_MaxOTU As Single
    Private m_MinCNS As Single
    Private m_MaxCNS As Single

    ''' <summary>
    ''' Tank digits seen by the Append2 overloads, each recorded once; since the digit is clamped to
    ''' one place there, it only ever holds 0 to 9.
    ''' </summary>
    Private m_TankIDs As New List(Of Integer)
    ''' <summary>
    ''' Tanks used by CalcTankProfile and CalcSACProfile; a sample's tank digit is matched against
    ''' each tank's ID.
    ''' </summary>
    Private m_TankList As New List(Of Tank)
    ''' <summary>
    ''' Maps a tank ID to its index in m_TankList; CalcTankProfile and CalcSACProfile each clear and
    ''' rebuild it, so its content reflects whichever ran last.
    ''' </summary>
    Private m_TankIDsDict As New Dictionary(Of Integer, Integer)
    Private m_BookmarkList As New List(Of Bookmark)


    ''' <summary>
    ''' One simulated pressure per channel 1 sample, built by CalcTankProfile and read by
    ''' GetPressCalc.
    ''' </summary>
    Private m_PresCalcProfile As New List(Of Double)
    ''' <summary>
    ''' One SAC value per sample of each closed block, built by CalcSACProfile and read by GetSAC.
    ''' </summary>
    Private m_SACProfile As New List(Of Double)

    ''' <summary>
    ''' Default indexer exposing a raw channel string by ID. Reading an ID outside 1 to 5 gives an
    ''' empty string, but writing such an ID replaces channel 1. Setting a string does not refresh
    ''' cached counts or statistics, so call CalcValues afterwards.
    ''' </summary>
    Default Public Property Profile(ProfileID As Integer) As String
        Get
            Select Case ProfileID
                Case 1 : Return m_ProfileString1
                Case 2 : Return m_ProfileString2
                Case 3 : Return m_ProfileString3
                Case 4 : Return m_ProfileString4
                Case 5 : Return m_ProfileString5
                Case Else : Return ""
            End Select
        End Get
        Set(value As String)
            Select Case ProfileID
                Case 1 : m_ProfileString1 = value
                Case 2 : m_ProfileString2 = value
                Case 3 : m_ProfileString3 = value
                Case 4 : m_ProfileString4 = value
                Case 5 : m_ProfileString5 = value
                Case Else : m_ProfileString1 = value
            End Select
        End Set
    End Property

    Public Property Interval As Integer
        Get
            Return m_Interval
        End Get
        Set(value As Integer)
            ' Values below 1 are stored as 1, so divisions by the interval never see zero through
            ' this setter; the constructors assign the field directly and skip this clamp.
            If value >= 1 Then
                m_Interval = value
            Else
                m_Interval = 1
            End If
        End Set
    End Property

    Public Property DecoDive As Boolean
        Get
            Return m_DecoDive
        End Get
        Set(value As Boolean)
            m_DecoDive = value
        End Set
    End Property

    Public ReadOnly Property ProfileAvailable As Boolean
        Get
            ' Checks channel 1 only; the indexed overload covers the other channels.
            Return (m_ProfileString1.Length > 0)
        End Get
    End Property

    ''' <summary>
    ''' An ID outside 1 to 5 reports False.
    ''' </summary>
    Public ReadOnly Property ProfileAvailable(ProfileID As Integer) As Boolean
        Get
            Select Case ProfileID
                Case 1 : Return (m_ProfileString1.Length > 0)
                Case 2 : Return (m_ProfileString2.Length > 0)
                Case 3 : Return (m_ProfileString3.Length > 0)
                Case 4 : Return (m_ProfileString4.Length > 0)
                Case 5 : Return (m_ProfileString5.Length > 0)
                Case Else : Return False
            End Select
        End Get
    End Property

    Public ReadOnly Property ProfilePoints(ProfileID As Integer) As Long
        Get
            ' Returns the cached count, which is only current after CalcValues, CalcProfilePoints,
            ' or a getter or setter on that channel has recomputed it.
            Select Case ProfileID
                Case 1 : Return m_ProfilePoints1
                Case 2 : Return m_ProfilePoints2
                Case 3 : Return m_ProfilePoints3
                Case 4 : Return m_ProfilePoints4
                Case 5 : Return m_ProfilePoints5
                Case Else : Return 0
            End Select
        End Get
    End Property

    Public ReadOnly Property BlockLength(ProfileID As Integer) As Integer
        Get
            Select Case ProfileID
                Case 1 : Return m_BlockLength1
                Case 2 : Return m_BlockLength2
                Case 3 : Return m_BlockLength3
                Case 4 : Return m_BlockLength4
                Case 5 : Return m_BlockLength5
                Case Else : Return 0
            End Select
        End Get
    End Property

    Public ReadOnly Property MaxDepth As Single

        Get
            ' Stored in metres and converted to feet when Common.UnitFeet is set; the overloads
            ' taking Metric return the stored value when Metric is True, whatever the setting.
            If Common.UnitFeet Then Return calculations.Units.ToFeet(m_MaxDepth)
            Return m_MaxDepth
        End Get
    End Property

    Public ReadOnly Property MaxDepth(Metric As Boolean) As Single

        Get
            If Common.UnitFeet AndAlso Not Metric Then
                Return calculations.Units.ToFeet(m_MaxDepth)
            End If
            Return m_MaxDepth
        End Get
    End Property

    Public ReadOnly Property AvgDepth As Single

        Get
            If Common.UnitFeet Then Return calculations.Units.ToFeet(m_AvgDepth)
            Return m_AvgDepth
        End Get
    End Property

    Public ReadOnly Property AvgDepth(Metric As Boolean) As Single

        Get
            If Common.UnitFeet AndAlso Not Metric Then
                Return calculations.Units.ToFeet(m_AvgDepth)
            End If
            Return m_AvgDepth
        End Get
    End Property

    Public ReadOnly Property DiveTime As Single

        Get
            Return m_DiveTime
        End Get
    End Property

    Public ReadOnly Property DiveTimeSAC As Single

        Get
            Return m_DiveTimeSAC
        End Get
    End Property

    Public ReadOnly Property MinTemp As Single

        Get
            ' Stored in degrees Celsius and converted when Common.UnitFahrenh is set.
            If Common.UnitFahrenh Then Return calculations.Units.ToFahrenheit(m_MinTemp)
            Return m_MinTemp
        End Get
    End Property

    Public ReadOnly Property MinTemp(Metric As Boolean) As Single

        Get
            If Common.UnitFahrenh AndAlso Not Metric Then
                Return calculations.Units.ToFahrenheit(m_MinTemp)
            End If
            Return m_MinTemp
        End Get
    End Property

    Public ReadOnly Property MaxTemp As Single

        Get
            If Common.UnitFahrenh Then Return calculations.Units.ToFahrenheit(m_MaxTemp)
            Return m_MaxTemp
        End Get
    End Property

    Public ReadOnly Property MaxTemp(Metric As Boolean) As Single

        Get
            If Common.UnitFahrenh AndAlso Not Metric Then
                Return calculations.Units.ToFahrenheit(m_MaxTemp)
            End If
            Return m_MaxTemp
        End Get
    End Property

    Public ReadOnly Property AvgTemp As Single

        Get
            If Common.UnitFahrenh Then Return calculations.Units.ToFahrenheit(m_AvgTemp)
            Return m_AvgTemp
        End Get
    End Property

    Public ReadOnly Property AvgTemp(Metric As Boolean) As Single

        Get
            If Common.UnitFahrenh AndAlso Not Metric Then
                Return calculations.Units.ToFahrenheit(m_AvgTemp)
            End If
            Return m_AvgTemp
        End Get
    End Property

    Public ReadOnly Property MinPress1 As Single

        Get
            ' Stored in bar as decoded from the channel string and converted to PSI when
            ' Common.UnitPsi is set.
            If Common.UnitPsi Then Return calculations.Units.ToPSI(m_MinPress1)
            Return m_MinPress1
        End Get
    End Property

    Public ReadOnly Property MinPress1(Metric As Boolean) As Single

        Get
            If Common.UnitPsi AndAlso Not Metric Then
                Return calculations.Units.ToPSI(m_MinPress1)
            End If
            Return m_MinPress1
        End Get
    End Property

    Public ReadOnly Property MaxPress1 As Single

        Get
            If Common.UnitPsi Then Return calculations.Units.ToPSI(m_MaxPress1)
            Return m_MaxPress1
        End Get
    End Property

    Public ReadOnly Property MaxPress1(Metric As Boolean) As Single

        Get
            If Common.UnitPsi AndAlso Not Metric Then
                Return calculations.Units.ToPSI(m_MaxPress1)
            End If
            Return m_MaxPress1
        End Get
    End Property

    Public ReadOnly Property MinPress2 As Single

        Get
            If Common.UnitPsi Then Return calculations.Units.ToPSI(m_MinPress2)
            Return m_MinPress2
        End Get
    End Property

    Public ReadOnly Property MinPress2(Metric As Boolean) As Single

        Get
            If Common.UnitPsi AndAlso Not Metric Then
                Return calculations.Units.ToPSI(m_MinPress2)
            End If
            Return m_MinPress2
        End Get
    End Property

    Public ReadOnly Property MaxPress2 As Single

        Get
            If Common.UnitPsi Then Return calculations.Units.ToPSI(m_MaxPress2)
            Return m_MaxPress2
        End Get
    End Property

    Public ReadOnly Property MaxPress2(Metric As Boolean) As Single

        Get
            If Common.UnitPsi AndAlso Not Metric Then
                Return calculations.Units.ToPSI(m_MaxPress2)
            End If
            Return m_MaxPress2
        End Get
    End Property

    Public ReadOnly Property MinPress3 As Single

        Get
            If Common.UnitPsi Then Return calculations.Units.ToPSI(m_MinPress3)
            Return m_MinPress3
        End Get
    End Property

    Public ReadOnly Property MinPress3(Metric As Boolean) As Single

        Get
            If Common.UnitPsi AndAlso Not Metric Then
                Return calculations.Units.ToPSI(m_MinPress3)
            End If
            Return m_MinPress3
        End Get
    End Property

    Public ReadOnly Property MaxPress3 As Single

        Get
            If Common.UnitPsi Then Return calculations.Units.ToPSI(m_MaxPress3)
            Return m_MaxPress3
        End Get
    End Property

    Public ReadOnly Property MaxPress3(Metric As Boolean) As Single

        Get
            If Common.UnitPsi AndAlso Not Metric Then
                Return calculations.Units.ToPSI(m_MaxPress3)
            End If
            Return m_MaxPress3
        End Get
    End Property

    Public ReadOnly Property MinPressCalc As Single

        Get
            ' Range over m_PresCalcProfile, so it is only meaningful after CalcTankProfile.
            If Common.UnitPsi Then Return calculations.Units.ToPSI(m_MinPressCalc)
            Return m_MinPressCalc
        End Get
    End Property

    Public ReadOnly Property MinPressCalc(Metric As Boolean) As Single

        Get
            If Common.UnitPsi AndAlso Not Metric Then
                Return calculations.Units.ToPSI(m_MinPressCalc)
            End If
            Return m_MinPressCalc
        End Get
    End Property

    Public ReadOnly Property MaxPressCalc As Single

        Get
            If Common.UnitPsi Then Return calculations.Units.ToPSI(m_MaxPressCalc)
            Return m_MaxPressCalc
        End Get
    End Property

    Public ReadOnly Property MaxPressCalc(Metric As Boolean) As Single

        Get
            If Common.UnitPsi AndAlso Not Metric Then
                Return calculations.Units.ToPSI(m_MaxPressCalc)
            End If
            Return m_MaxPressCalc
        End Get
    End Property

    Public ReadOnly Property MinSAC As Single

        Get
            ' Returned as calculated, in the unit CalcSACProfile chose from Common.UnitCuft, with
            ' no conversion here.
            Return m_MinSAC
        End Get
    End Property

    Public ReadOnly Property MaxSAC As Single

        Get
            Return m_MaxSAC
        End Get
    End Property

    Public ReadOnly Property AvgSAC As Single

        Get
            Return m_AvgSAC
        End Get
    End Property

    Public ReadOnly Property MinRBT As Single

        Get
            Return m_MinRBT
        End Get
    End Property

    Public ReadOnly Property MaxRBT As Single

        Get
            Return m_MaxRBT
        End Get
    End Property

    Public ReadOnly Property MinHeartRate As Single

        Get
            Return m_MinHeartRate
        End Get
    End Property

    Public ReadOnly Property MaxHeartRate As Single

        Get
            Return m_MaxHeartRate
        End Get
    End Property

    Public ReadOnly Property AvgHeartRate As Single

        Get
            Return m_AvgHeartRate
        End Get
    End Property

    Public ReadOnly Property MinDecoTime As Single

        Get
            Return m_MinDecoTime
        End Get
    End Property

    Public ReadOnly Property MaxDecoTime As Single

        Get
            Return m_MaxDecoTime
        End Get
    End Property

    Public ReadOnly Property MinStopTime As Single

        Get
            Return m_MinStopTime
        End Get
    End Property

    Public ReadOnly Property MaxStopTime As Single

        Get
            Return m_MaxStopTime
        End Get
    End Property

    Public ReadOnly Property MinOTU As Single

        Get
            Return m_MinOTU
        End Get
    End Property

    Public ReadOnly Property MaxOTU As Single

        Get
            Return m_MaxOTU
        End Get
    End Property

    Public ReadOnly Property MinCNS As Single

        Get
            Return m_MinCNS
        End Get
    End Property

    Public ReadOnly Property MaxCNS As Single

        Get
            Return m_MaxCNS
        End Get
    End Property

    Public ReadOnly Property TankIDs As List(Of Integer)

        Get
            ' Returns the live list, so callers that change it change this profile's state.
            Return m_TankIDs

        End Get
    End Property

    Public ReadOnly Property TankList As List(Of Tank)

        Get
            ' The live tank list; fill it before calling CalcTankProfile or CalcSACProfile.
            Return m_TankList

        End Get
    End Property

    Public Property TankIDsDict As Dictionary(Of Integer, Integer)

        Get
            Return m_TankIDsDict

        End Get
        Set(value As Dictionary(Of Integer, Integer))
            m_TankIDsDict = value
        End Set
    End Property

    Public Property BookmarkList As List(Of Bookmark)

        Get
            Return m_BookmarkList

        End Get
        Set(value As List(Of Bookmark))
            m_BookmarkList = value
        End Set
    End Property

    Public ReadOnly Property PresCalcProfile As List(Of Double)

        Get
            Return m_PresCalcProfile
        End Get
    End Property

    Public ReadOnly Property SACProfile As List(Of Double)

        Get
            Return m_SACProfile
        End Get
    End Property


    Public Sub New()
        ' Sets each channel's block width and an empty string, and sizes every array to a single
        ' column. m_Interval stays 0 until a constructor, Clear, the Interval setter, paste or
        ' import sets it.
        m_BlockLength1 = 12
        m_ProfileString1 = ""
        ReDim m_ProfileArr1(m_BlockLength1 - 1, 0)

        m_BlockLength2 = 11
        m_ProfileString2 = ""
        ReDim m_ProfileArr2(m_BlockLength2 - 1, 0)

        m_BlockLength3 = 14
        m_ProfileString3 = ""
        ReDim m_ProfileArr3(m_BlockLength3 - 1, 0)

        m_BlockLength4 = 9
        m_ProfileString4 = ""
        ReDim m_ProfileArr4(m_BlockLength4 - 1, 0)

        m_BlockLength5 = 19
        m_ProfileString5 = ""
        ReDim m_ProfileArr5(m_BlockLength5 - 1, 0)


    End Sub

    Public Sub New(ProfileInt As Integer, Profile1 As String)
        ' Chains to the parameterless constructor first so the block widths exist, then stores the
        ' interval and strings unchanged; no counts or statistics exist until CalcValues is
        ' called.
        Me.New()
        m_Interval = ProfileInt
        m_ProfileString1 = Profile1
    End Sub

    Public Sub New(ProfileInt As Integer, Profile1 As String, Profile2 As String)
        Me.New()
        m_Interval = ProfileInt
        m_ProfileString1 = Profile1
        m_ProfileString2 = Profile2
    End Sub

    Public Sub New(ProfileInt As Integer, Profile1 As String, Profile2 As String, Profile3 As String)
        Me.New()
        m_Interval = ProfileInt
        m_ProfileString1 = Profile1
        m_ProfileString2 = Profile2
        m_ProfileString3 = Profile3
    End Sub

    Public Sub New(ProfileInt As Integer, Profile1 As String, Profile2 As String, Profile3 As String, Profile4 As String)
        Me.New()
        m_Interval = ProfileInt
        m_ProfileString1 = Profile1
        m_ProfileString2 = Profile2
        m_ProfileString3 = Profile3
        m_ProfileString4 = Profile4
    End Sub

    Public Sub New(ProfileInt As Integer, Profile1 As String, Profile2 As String, Profile3 As String, Profile4 As String, Profile5 As String)
        Me.New()
        m_Interval = ProfileInt
        m_ProfileString1 = Profile1
        m_ProfileString2 = Profile2
        m_ProfileString3 = Profile3
        m_ProfileString4 = Profile4
        m_ProfileString5 = Profile5
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        ' MemberwiseClone gives a shallow copy. Channel edits produce new strings and stay
        ' separate, but the tank, bookmark, dictionary and calculated lists and the arrays are
        ' shared with the original, so Clear on either object empties those lists for both.
        Return Me.MemberwiseClone()

    End Function


    ''' <summary>
    ''' Rebuilds everything derived from the five strings, with one pass per channel: sample counts,
    ''' dive time, decoded arrays and the min, max and average fields. Run it after any edit to the
    ''' strings and before CalcSACProfile, which tests MaxPress1 to MaxPress3.
    ''' </summary>
    Public Sub CalcValues()
        Dim i As Long, j As Long
        Dim SubString As String

        Dim TempSingle As Single

        Dim DecoSingle As Single

        ' ermittle Anzahl an Profilzeiteinträgen
        m_ProfilePoints1 = Len(m_ProfileString1) / m_BlockLength1
        ' Each count is string length divided by block width, a Double rounded to the nearest Long
        ' on assignment; a 4320-character channel 1 string gives 4320 / 12 = 360 samples.
        m_ProfilePoints2 = Len(m_ProfileString2) / m_BlockLength2
        m_ProfilePoints3 = Len(m_ProfileString3) / m_BlockLength3
        m_ProfilePoints4 = Len(m_ProfileString4) / m_BlockLength4
        m_ProfilePoints5 = Len(m_ProfileString5) / m_BlockLength5

        ' Gesamt Divetime ermitteln
        If m_ProfilePoints1 > 0 Then
            ' Dive time in minutes comes from the first non-empty channel in ID order: 360 samples
            ' at a 10 second interval give 3600 / 60 = 60 minutes. If every channel is empty, the
            ' previous value is kept.
            m_DiveTime = (m_ProfilePoints1 * m_Interval) / 60.0#
        ElseIf m_ProfilePoints2 > 0 Then
            m_DiveTime = (m_ProfilePoints2 * m_Interval) / 60.0#
        ElseIf m_ProfilePoints3 > 0 Then
            m_DiveTime = (m_ProfilePoints3 * m_Interval) / 60.0#
        ElseIf m_ProfilePoints4 > 0 Then
            m_DiveTime = (m_ProfilePoints4 * m_Interval) / 60.0#
        ElseIf m_ProfilePoints5 > 0 Then
            m_DiveTime = (m_ProfilePoints5 * m_Interval) / 60.0#
        End If

        ' ProfileArrs ReDim
        ReDim m_ProfileArr1(m_BlockLength1 - 1, m_ProfilePoints1 - 1)
        ' A channel with no samples gets an upper bound of -1 in the second dimension, meaning no
        ' columns.
        ReDim m_ProfileArr2(m_BlockLength2 - 1, m_ProfilePoints2 - 1)
        ReDim m_ProfileArr3(m_BlockLength3 - 1, m_ProfilePoints3 - 1)
        ReDim m_ProfileArr4(m_BlockLength4 - 1, m_ProfilePoints4 - 1)
        ReDim m_ProfileArr5(m_BlockLength5 - 1, m_ProfilePoints5 - 1)


        'Deepest Point und Tiefen_Durchschnitt
        j = 1
        ' Depth digits 1 to 5 of a block are hundredths of a metre, so "01250" reads as 1250 / 100
        ' = 12.5 m. The maximum uses every sample, while the average and m_DiveTimeSAC only use
        ' samples at or above DepthThreshold.
        m_MaxDepth = 0
        m_AvgDepth = 0
        Dim NoDecoDepths As Integer = 0
        For i = 1 To m_ProfilePoints1
            ' j is the 1-based start of the current block; after each sample it moves to i times
            ' the block width plus one, so block 1 starts at 1 and block 2 at 13.
            TempSingle = Math.Round(CDbl(Mid(Mid(m_ProfileString1, j, m_BlockLength1), 1, 5)) / 100.0#, 2)

            ' Store Deepest Point
            If TempSingle > m_MaxDepth Then m_MaxDepth = TempSingle

            ' Calculate Avg Depth , Deco Ignore
            If (TempSingle >= DepthThreshold) Then
                m_AvgDepth = m_AvgDepth + TempSingle
                NoDecoDepths = NoDecoDepths + 1
            End If

            ' Fülle ProfileArr1(i-1, Point-1)
            m_ProfileArr1(0, i - 1) = TempSingle
            j = (i * m_BlockLength1) + 1
        Next
        ' Dividing only when a sample qualified leaves the average at 0 for a dive that never
        ' reaches DepthThreshold.
        If NoDecoDepths > 0 Then m_AvgDepth = m_AvgDepth / NoDecoDepths
        ' Minutes spent at or above DepthThreshold: 300 such samples at 10 seconds give 50
        ' minutes.
        m_DiveTimeSAC = (NoDecoDepths * m_Interval) / 60.0#

        ' Profile 2 Max Min ermitteln
        j = 1
        ' Minimums start at or above the largest value each field width can hold (temperature 99.9
        ' below 100, pressure 999.9 below 9999, RBT 999), so the first sample replaces them. With
        ' no samples, both bounds are set to 0 instead of leaving the sentinels.
        If m_ProfilePoints2 > 0 Then
            m_MaxTemp = 0
            m_MinTemp = 100
            m_AvgTemp = 0

            m_MaxPress1 = 0
            m_MinPress1 = 9999

            m_MaxRBT = 0
            m_MinRBT = 999
        Else
            m_MaxTemp = 0
            m_MinTemp = 0
            m_AvgTemp = 0

            m_MaxPress1 = 0
            m_MinPress1 = 0

            m_MaxRBT = 0
            m_MinRBT = 0
        End If
        For i = 1 To m_ProfilePoints2
            SubString = Mid(m_ProfileString2, j, m_BlockLength2)
            ' Characters 1 to 3 hold tenths of a degree, so "215" gives 21.5.
            TempSingle = Math.Round(CDbl(Mid(SubString, 1, 3)) / 10.0#, 2)
            If TempSingle > m_MaxTemp Then m_MaxTemp = TempSingle
            If TempSingle < m_MinTemp Then m_MinTemp = TempSingle
            m_AvgTemp = m_AvgTemp + TempSingle
            m_ProfileArr2(0, i - 1) = TempSingle

            ' Characters 4 to 7 hold tenths of a bar for the first pressure, so "2000" gives
            ' 200.0; character 8, the tank digit, is skipped here.
            TempSingle = Math.Round(CDbl(Mid(SubString, 4, 4)) / 10.0#, 2)
            If TempSingle > m_MaxPress1 Then m_MaxPress1 = TempSingle
            If TempSingle < m_MinPress1 Then m_MinPress1 = TempSingle

            ' Characters 9 to 11 are the RBT value, taken as a whole number.
            TempSingle = CSng(Mid(SubString, 9, 3))
            If TempSingle > m_MaxRBT Then m_MaxRBT = TempSingle
            If TempSingle < m_MinRBT Then m_MinRBT = TempSingle

            j = (i * m_BlockLength2) + 1
        Next
        If m_ProfilePoints2 > 0 Then m_AvgTemp = m_AvgTemp / m_ProfilePoints2

        ' Profile 3 Max Min ermitteln
        j = 1
        ' Same sentinel scheme for channel 3: both pressures start at 9999 and heart rate at 999
        ' as minimums, or all become 0 when the channel is empty.
        If m_ProfilePoints3 > 0 Then
            m_MaxPress2 = 0
            m_MinPress2 = 9999

            m_MaxPress3 = 0
            m_MinPress3 = 9999

            m_MaxHeartRate = 0
            m_MinHeartRate = 999
            m_AvgHeartRate = 0
        Else
            m_MaxPress2 = 0
            m_MinPress2 = 0

            m_MaxPress3 = 0
            m_MinPress3 = 0

            m_MaxHeartRate = 0
            m_MinHeartRate = 0
            m_AvgHeartRate = 0
        End If
        For i = 1 To m_ProfilePoints3
            SubString = Mid(m_ProfileString3, j, m_BlockLength3)
            ' Channel 3 layout: characters 1 to 4 and 5 to 8 are tenths of a bar for the second
            ' and third pressure, 9 to 11 are heart rate, and 12 to 14 are compass, which is not
            ' summarised here.
            TempSingle = Math.Round(CDbl(Mid(SubString, 1, 4)) / 10.0#, 2)

            If TempSingle > m_MaxPress2 Then m_MaxPress2 = TempSingle
            If TempSingle < m_MinPress2 Then m_MinPress2 = TempSingle

            TempSingle = Math.Round(CDbl(Mid(SubString, 5, 4)) / 10.0#, 2)

            If TempSingle > m_MaxPress3 Then m_MaxPress3 = TempSingle
            If TempSingle < m_MinPress3 Then m_MinPress3 = TempSingle

            TempSingle = CSng(Mid(SubString, 9, 3))
            If TempSingle > m_MaxHeartRate Then m_MaxHeartRate = TempSingle
            If TempSingle < m_MinHeartRate Then m_MinHeartRate = TempSingle
            m_AvgHeartRate = m_AvgHeartRate + TempSingle
            j = (i * m_BlockLength3) + 1
        Next
        If m_ProfilePoints3 > 0 Then m_AvgHeartRate = m_AvgHeartRate / m_ProfilePoints3


        ' Profile 4 Max Min ermitteln
        j = 1
        ' Deco and stop times are 3-digit whole numbers, so 999 is a valid starting minimum.
        If m_ProfilePoints4 > 0 Then
            m_MaxDecoTime = 0
            m_MinDecoTime = 999

            m_MaxStopTime = 0
            m_MinStopTime = 999
        Else
            m_MaxDecoTime = 0
            m_MinDecoTime = 0

            m_MaxStopTime = 0
            m_MinStopTime = 0
        End If

        For i = 1 To m_ProfilePoints4
            SubString = Mid(m_ProfileString4, j, m_BlockLength4)
            ' Channel 4 layout: characters 1 to 3 are deco time, 4 to 6 stop time, and 7 to 9 stop
            ' depth.
            DecoSingle = CSng(Mid(SubString, 1, 3))
            If DecoSingle > m_MaxDecoTime Then m_MaxDecoTime = DecoSingle
            If DecoSingle < m_MinDecoTime Then m_MinDecoTime = DecoSingle

            DecoSingle = CSng(Mid(SubString, 4, 3))
            If DecoSingle > m_MaxStopTime Then m_MaxStopTime = DecoSingle
            If DecoSingle < m_MinStopTime Then m_MinStopTime = DecoSingle
            DecoSingle = CSng(Mid(SubString, 7, 3))
            ' Any sample with a stop depth above zero marks the dive as a deco dive. This pass
            ' only ever sets the flag to True; only Clear or the DecoDive setter turns it off.
            If DecoSingle > 0 Then m_DecoDive = True

            j = (i * m_BlockLength4) + 1
        Next

        ' Profile 5 Max Min ermitteln
        j = 1
        ' OTU and CNS are 4-digit tenths with a maximum of 999.9, so 9999 as a starting minimum
        ' lies above any stored value.
        If m_ProfilePoints5 > 0 Then
            m_MaxOTU = 0
            m_MinOTU = 9999

            m_MaxCNS = 0
            m_MinCNS = 9999

        Else
            m_MaxOTU = 0
            m_MinOTU = 0

            m_MaxCNS = 0
            m_MinCNS = 0
        End If
        For i = 1 To m_ProfilePoints5
            SubString = Mid(m_ProfileString5, j, m_BlockLength5)
            ' Channel 5 characters 10 to 13 hold OTU and 14 to 17 hold CNS, both in tenths, so
            ' "0125" gives 12.5.
            TempSingle = Math.Round(CDbl(Mid(SubString, 10, 4)) / 10.0#, 1)

            If TempSingle > m_MaxOTU Then m_MaxOTU = TempSingle
            If TempSingle < m_MinOTU Then m_MinOTU = TempSingle

            TempSingle = Math.Round(CDbl(Mid(SubString, 14, 4)) / 10.0#, 1)

            If TempSingle > m_MaxCNS Then m_MaxCNS = TempSingle
            If TempSingle < m_MinCNS Then m_MinCNS = TempSingle
            j = (i * m_BlockLength5) + 1
        Next

    End Sub

    ''' <summary>
    ''' Refreshes only the cached counts, with the same rounding as CalcValues, and leaves
    ''' statistics alone; CreateEmptyProfile calls it after appending blocks.
    ''' </summary>
    Public Sub CalcProfilePoints()
        m_ProfilePoints1 = Len(m_ProfileString1) / m_BlockLength1
        m_ProfilePoints2 = Len(m_ProfileString2) / m_BlockLength2
        m_ProfilePoints3 = Len(m_ProfileString3) / m_BlockLength3
        m_ProfilePoints4 = Len(m_ProfileString4) / m_BlockLength4
        m_ProfilePoints5 = Len(m_ProfileString5) / m_BlockLength5
    End Sub

    ''' <summary>
    ''' Simulates tank pressure per channel 1 sample from depth and each tank's SAC, producing the
    ''' calculated pressure list and its range. It needs m_ProfilePoints1 to be current and
    ''' m_TankList filled. A sample whose tank digit matches no ID is charged to the first tank, so
    ''' the list must hold at least one tank whenever there are samples.
    ''' </summary>
    Public Sub CalcTankProfile()
        Dim i As Long
        Dim Depth As Double
        Dim Tanksize As Double

        Dim PresList As New List(Of Double)
        ' The interval is converted to minutes because the SAC rate is per minute; 10 seconds
        ' become 1/6 minute.
        Dim Interval As Double = m_Interval / 60.0#
        Dim PressureUnit As Double
        Dim TankIndex As Integer

        m_TankIDsDict.Clear()
        m_PresCalcProfile.Clear()

        ' With cubic feet selected, the SAC is multiplied by 28.3 before the volume is divided by
        ' the tank size.
        If Common.UnitCuft = True Then
            PressureUnit = 28.3
        Else
            PressureUnit = 1.0#
        End If

        If m_ProfilePoints1 > 0 Then
            m_MaxPressCalc = 0
            m_MinPressCalc = 9999

        Else
            m_MaxPressCalc = 0
            m_MinPressCalc = 0

        End If

        ' Each tank's start pressure goes into PresList at the same index the tank has in
        ' m_TankList, and the dictionary records that index by tank ID; duplicate tank IDs make
        ' Dictionary.Add throw.
        For Each aTank In m_TankList

            m_TankIDsDict.Add(aTank.ID, PresList.Count)
            PresList.Add(Converter.Format.ToNumericDbl(aTank.PresS))
        Next

        For i = 0 To m_ProfilePoints1 - 1
            Depth = GetDepth(i, True)

            ' GetTankID is called twice per sample; both calls decode the same channel 2 digit.
            If m_TankIDsDict.ContainsKey(GetTankID(i)) Then
                TankIndex = m_TankIDsDict(GetTankID(i))
            Else
                TankIndex = 0
            End If

            Tanksize = m_TankList(TankIndex).GetTanksize()

            ' Gas is only drawn at depths of at least DepthThreshold and from tanks with a
            ' positive size; otherwise the tank's pressure carries forward unchanged.
            If Depth >= DepthThreshold AndAlso Tanksize > 0.0 Then

                ' The pressure drop is gas used divided by tank size, where gas used is SAC times
                ' interval minutes times ambient pressure depth / 10 + 1 in bar. For SAC 20, a 10
                ' second interval and 20 m depth, 20 * (1/6) * 3 = 10 litres, which lowers a 10
                ' litre tank by 1 bar.
                PresList(TankIndex) = PresList(TankIndex) - (m_TankList.Item(TankIndex).SAC * PressureUnit * Interval * ((Depth / 10.0#) + 1)) / Tanksize

                ' Clamped so that heavy use on a small tank cannot report negative pressure.
                If PresList(TankIndex) < 0.0 Then PresList(TankIndex) = 0.0
            End If

            If PresList(TankIndex) > m_MaxPressCalc Then m_MaxPressCalc = PresList(TankIndex)
            If PresList(TankIndex) < m_MinPressCalc Then m_MinPressCalc = PresList(TankIndex)

            ' Adds exactly one value per sample, the pressure of the tank in use at that sample,
            ' so indices line up with channel 1.
            m_PresCalcProfile.Add(PresList(TankIndex))
        Next
    End Sub


    ''' <summary>
    ''' Splits the dive into blocks of up to BlockSize samples, ending a block early whenever the
    ''' tank digit changes. Every sample in a block gets the same SAC, computed from the block's
    ''' pressure drop, mean depth and duration. It only runs when channel 1 has samples and
    ''' CalcValues has found some pressure above zero, so CalcValues must come first.
    ''' </summary>
    Public Sub CalcSACProfile(Optional BlockSize As Integer = 30)
        Dim TempSingle As Single
        Dim TempCounter As Integer
        Dim j As Integer
        Dim i As Long
        Dim Tanksize As Double
        Dim Depth As Single
        Dim BlockTimeSpan As Single
        Dim Pressure As Single
        Dim Blockstart As Long
        Dim StartPressures(2) As Single
        Dim NextTankID As Integer
        Dim TankID As Integer
        Dim isRebreather As Boolean
        Dim Rebr_Start As Integer

        Dim SACUnit As SACUnit

        ' Both the SAC list and the tank dictionary are rebuilt from scratch, so repeated calls do
        ' not duplicate entries.
        m_SACProfile.Clear()
        m_TankIDsDict.Clear()
        If m_ProfilePoints1 > 0 Then
            m_MaxSAC = 0
            m_MinSAC = 9999
            m_AvgSAC = 0

        Else
            m_MaxSAC = 0
            m_MinSAC = 0
            m_AvgSAC = 0
        End If

        ' The unit passed to calculations.SAC.GetSAC follows Common.UnitCuft.
        If Common.UnitCuft = True Then

            SACUnit = SACUnit.CuFtPerMin
        Else

            SACUnit = SACUnit.LiterPerMin
        End If


        If m_ProfilePoints1 > 0 Then
            If MaxPress1 > 0 OrElse MaxPress2 > 0 OrElse MaxPress3 > 0 Then

                ' Maps tank ID to its index in m_TankList; duplicate IDs make Dictionary.Add
                ' throw.
                For i = 0 To m_TankList.Count - 1
                    m_TankIDsDict.Add(m_TankList(i).ID, i)
                Next

                Blockstart = 0
                TempCounter = 0
                Pressure = 0
                ' Start pressures of all three sensors are taken at sample 0 and reset at each
                ' block end; a block's drop is summed over the sensors whose reading fell.
                StartPressures(0) = GetPress1(0, True)
                StartPressures(1) = GetPress2(0, True)
                StartPressures(2) = GetPress3(0, True)


                ' Rebr_Start holds the previous sample's tank digit so a change between
                ' consecutive samples can be detected. Unknown tank IDs give size 0 and are
                ' treated as open circuit.
                TankID = GetTankID(0)
                Rebr_Start = TankID
                If m_TankIDsDict.ContainsKey(TankID) Then
                    Tanksize = m_TankList.Item(m_TankIDsDict(TankID)).GetTanksize()
                    isRebreather = m_TankList(m_TankIDsDict(TankID)).Rebreather
                Else
                    Tanksize = 0.0#
                    isRebreather = False
                End If

                For i = 0 To m_ProfilePoints1 - 1
                    TempCounter += 1

                    ' Pressure accumulates depth in metres for the current block here and becomes
                    ' the mean depth when the block closes.
                    Pressure += GetDepth(i, True)
                    NextTankID = GetTankID(i)

                    ' On a tank change, the new tank's size and rebreather flag are loaded before
                    ' the block closes below, so the closing block is evaluated with the tank of
                    ' its last sample.
                    If NextTankID <> Rebr_Start Then
                        ' Testing 
                        Pressure = Math.Round(Pressure, 2)
                        If m_TankIDsDict.ContainsKey(NextTankID) Then
                            Tanksize = m_TankList.Item(m_TankIDsDict(NextTankID)).GetTanksize()
                            isRebreather = m_TankList(m_TankIDsDict(NextTankID)).Rebreather
                        Else
                            Tanksize = 0.0#
                            isRebreather = False
                        End If
                    End If

                    ' A block closes after BlockSize samples or at a tank change; with the default
                    ' 30 and a 2 second interval, a block spans 30 * 2 / 60 = 1 minute.
                    If TempCounter >= BlockSize OrElse NextTankID <> Rebr_Start Then

                        ' The depth sum divided by the sample count gives the mean depth, so 30
                        ' samples summing to 450 m give 15 m.
                        Pressure = Pressure / TempCounter
                        ' Testing 
                        Pressure = Math.Round(Pressure, 2)
                        BlockTimeSpan = (TempCounter * m_Interval) / 60.0#
                        TempSingle = 0

                        ' Only falling pressures count; a sensor whose reading rose or stayed
                        ' level adds nothing.
                        If StartPressures(0) > GetPress1(i, True) Then TempSingle += (StartPressures(0) - GetPress1(i, True))
                        If StartPressures(1) > GetPress2(i, True) Then TempSingle += (StartPressures(1) - GetPress2(i, True))
                        If StartPressures(2) > GetPress3(i, True) Then TempSingle += (StartPressures(2) - GetPress3(i, True))

                        ' Rebreather tanks always get 0, which still counts toward the minimum and
                        ' the average.
                        If isRebreather = False Then
                            TempSingle = calculations.SAC.GetSAC(TempSingle, Tanksize, BlockTimeSpan, Pressure, SACUnit)
                        Else
                            TempSingle = 0.0#
                        End If

                        ' The block's value is written once per sample so that GetSAC can be
                        ' indexed like channel 1. Samples after the last closed block get no
                        ' entry, so the list can be shorter than the profile.
                        For j = 0 To TempCounter - 1
                            ' Store Saves for every interval a SAC point
                            m_SACProfile.Add(TempSingle)
                            m_AvgSAC += TempSingle
                        Next

                        ' Min and max are taken per block, while the average below is per sample,
                        ' so longer blocks weigh more in it.
                        If TempSingle > m_MaxSAC Then m_MaxSAC = TempSingle
                        If TempSingle < m_MinSAC Then m_MinSAC = TempSingle

                        TempCounter = 0
                        BlockTimeSpan = 0
                        Pressure = 0

                        ' This block's end pressures become the next block's start pressures, so
                        ' consecutive blocks share their boundary sample.
                        StartPressures(0) = GetPress1(i, True)
                        StartPressures(1) = GetPress2(i, True)
                        StartPressures(2) = GetPress3(i, True)
                    End If

                    ' Remembers this sample's tank digit for the change test on the next sample.
                    Rebr_Start = NextTankID
                    BlockTimeSpan = BlockTimeSpan + m_Interval
                Next

                ' Averages over the per-sample entries, guarded against an empty list when no
                ' block closed.
                If m_SACProfile.Count > 0 Then
                    m_AvgSAC = m_AvgSAC / m_SACProfile.Count
                End If

            End If
        End If

    End Sub


    ''' <summary>
    ''' Empties all channel strings, arrays, tank, bookmark and calculated lists, resets the deco
    ''' flag and sets the interval to 1. Block widths and the summary statistics keep their values
    ''' until CalcValues runs again.
    ''' </summary>
    Public Sub Clear()
        ' Profile 1
        m_ProfileString1 = ""
        ReDim m_ProfileArr1(m_BlockLength1 - 1, 0)
        ' Profile 2
        m_ProfileString2 = ""
        ReDim m_ProfileArr2(m_BlockLength2 - 1, 0)
        ' Profile 3
        m_ProfileString3 = ""
        ReDim m_ProfileArr3(m_BlockLength3 - 1, 0)
        ' Profile 4
        m_ProfileString4 = ""
        ReDim m_ProfileArr4(m_BlockLength4 - 1, 0)
        ' Profile 5
        m_ProfileString5 = ""
        ReDim m_ProfileArr5(m_BlockLength5 - 1, 0)

        m_DecoDive = False
        m_Interval = 1

        m_TankIDs.Clear()
        m_TankList.Clear()
        m_TankIDsDict.Clear()
        m_BookmarkList.Clear()

        m_PresCalcProfile.Clear()
        m_SACProfile.Clear()
    End Sub

    Public Sub EnsureZeroDepthEnd()
        Dim BlockIndex As Integer
        ' The point count is one past the last index and GetDepth clamps it to the last sample, so
        ' the test reads the final depth. A non-zero final depth gets one all-zero block appended
        ' to channel 1 only; an empty channel 1 reads as 0 and nothing is added.
        BlockIndex = m_ProfileString1.Length / m_BlockLength1

        If GetDepth(BlockIndex, True) <> 0 Then
            Me.Append1()
        End If

    End Sub

    ''' <summary>
    ''' Fills zero-valued fields from neighbouring samples. For channels 2 and 3 it walks blocks
    ''' from last to first and replaces each all-zero field with the nearest later non-zero value;
    ''' for channel 4 it copies the first non-zero deco time back over the leading zero blocks.
    ''' </summary>
    Public Sub FixZeroValuesAtStart()
        Dim i As Long, j As Long
        Dim LastNonZeroWarn As String = ""
        Dim WarnString As String = ""
        Dim LastNonZeroRBT As String = ""
        Dim RBTString As String = ""
        Dim LastNonZeroMHR As String = ""
        Dim MHRString As String = ""
        Dim LastNonZeroAHR As String = ""
        Dim AHRString As String = ""
        Dim LastNonZeroMRR As String = ""
        Dim MRRString As String = ""

        Dim StartTime As Integer = 0
        Dim BlockLengh As Integer
        Dim ProfilePoints As Long
        ' Walks channel 2 backwards one block at a time from the last block's offset, which lands
        ' on offset 0 only when the length is a whole multiple of 11. For temperatures "000",
        ' "215", "000", "220" in time order: 220 is kept, the zero becomes 220, 215 is kept, and
        ' the first zero becomes 215. Zeros after the last non-zero value stay zero.
        If m_ProfileString2.Length > 0 Then
            ' Profile 2 change zero RBT to last value
            StartTime = m_ProfileString2.Length - m_BlockLength2
            For i = StartTime To 0 Step -m_BlockLength2
                ' The first three characters are the temperature field. The remembered value only
                ' changes when a non-zero field is met, so one value fills a whole run of zeros.
                WarnString = m_ProfileString2.Substring(i, 3)
                If Not LastNonZeroWarn = "" AndAlso
                Not LastNonZeroWarn = "000" AndAlso
                WarnString = "000" Then

                    Mid(m_ProfileString2, i + 1, 3) = LastNonZeroWarn
                Else
                    LastNonZeroWarn = WarnString
                End If

                ' Characters 4 to 7 are the first pressure field; Mid with the 1-based start i + 4
                ' overwrites the same four characters that Substring read from 0-based offset i +
                ' 3.
                RBTString = m_ProfileString2.Substring(i + 3, 4)
                If Not LastNonZeroRBT = "" AndAlso
                Not LastNonZeroRBT = "0000" AndAlso
                RBTString = "0000" Then

                    Mid(m_ProfileString2, i + 4, 4) = LastNonZeroRBT
                Else
                    LastNonZeroRBT = RBTString
                End If
            Next

        End If
        ' Applies the same backward fill to channel 3: second pressure (characters 1 to 4), third
        ' pressure (5 to 8) and heart rate (9 to 11). The compass field is left unchanged.
        If m_ProfileString3.Length > 0 Then
            ' Profile 3 change zero values to last value
            StartTime = m_ProfileString3.Length - m_BlockLength3
            For i = StartTime To 0 Step -m_BlockLength3
                MHRString = m_ProfileString3.Substring(i, 4)
                If Not LastNonZeroMHR = "" AndAlso
                Not LastNonZeroMHR = "0000" AndAlso
                MHRString = "0000" Then

                    Mid(m_ProfileString3, i + 1, 4) = LastNonZeroMHR
                Else
                    LastNonZeroMHR = MHRString
                End If

                AHRString = m_ProfileString3.Substring(i + 4, 4)
                If Not LastNonZeroAHR = "" AndAlso
                Not LastNonZeroAHR = "0000" AndAlso
                AHRString = "0000" Then

                    Mid(m_ProfileString3, i + 5, 4) = LastNonZeroAHR
                Else
                    LastNonZeroAHR = AHRString
                End If

                MRRString = m_ProfileString3.Substring(i + 8, 3)
                If Not LastNonZeroMRR = "" AndAlso
                Not LastNonZeroMRR = "000" AndAlso
                MRRString = "000" Then

                    Mid(m_ProfileString3, i + 9, 3) = LastNonZeroMRR
                Else
                    LastNonZeroMRR = MRRString
                End If

            Next
        End If

        ' Channel 4 is handled forwards instead; ProfilePoints here holds the character offset of
        ' the last block, not a count.
        If m_ProfileString4.Length > 0 Then
            ProfilePoints = m_ProfileString4.Length - m_BlockLength4
            BlockLengh = m_BlockLength4

            ' Check start zeros
            For i = 0 To ProfilePoints Step BlockLengh
                ' The first block with a non-zero deco time copies its value into itself and every
                ' earlier block, and then the scan stops. Later zero deco times are not changed,
                ' and if all are zero nothing is written.
                WarnString = m_ProfileString4.Substring(i, 3)
                If Not WarnString = "000" Then
                    ' Set all zeros afterwards to first value
                    For j = i To 0 Step -BlockLengh
                        Mid(m_ProfileString4, j + 1, 3) = WarnString
                    Next

                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reports whether a channel holds no data: True for an empty string or one made only of '0'
    ''' characters, and it refreshes that channel's cached count as a side effect. A length that is
    ''' not a whole multiple of the block width makes the zero string a different length, so the
    ''' result is False; an ID outside 1 to 5 returns False.
    ''' </summary>
    Public Function IsEmptyProfile(ProfileID As Integer) As Boolean
        Dim EmptyChar As Char = "0"
        Dim EmptyProfString As New StringBuilder

        Select Case ProfileID
            Case 1
                If m_ProfileString1.Length = 0 Then
                    Return True
                Else
                    m_ProfilePoints1 = Len(m_ProfileString1) / m_BlockLength1
                    EmptyProfString.Append(EmptyChar, m_BlockLength1 * m_ProfilePoints1)
                    Return (m_ProfileString1 = EmptyProfString.ToString())
                End If
            Case 2
                If m_ProfileString2.Length = 0 Then
                    Return True
                Else
                    m_ProfilePoints2 = Len(m_ProfileString2) / m_BlockLength2
                    EmptyProfString.Append(EmptyChar, m_BlockLength2 * m_ProfilePoints2)
                    Return (m_ProfileString2 = EmptyProfString.ToString())
                End If
            Case 3
                If m_ProfileString3.Length = 0 Then
                    Return True
                Else
                    m_ProfilePoints3 = Len(m_ProfileString3) / m_BlockLength3
                    EmptyProfString.Append(EmptyChar, m_BlockLength3 * m_ProfilePoints3)
                    Return (m_ProfileString3 = EmptyProfString.ToString())
                End If
            Case 4
                If m_ProfileString4.Length = 0 Then
                    Return True
                Else
                    m_ProfilePoints4 = Len(m_ProfileString4) / m_BlockLength4
                    EmptyProfString.Append(EmptyChar, m_BlockLength4 * m_ProfilePoints4)
                    Return (m_ProfileString4 = EmptyProfString.ToString())
                End If
            Case 5
                If m_ProfileString5.Length = 0 Then
                    Return True
                Else
                    m_ProfilePoints5 = Len(m_ProfileString5) / m_BlockLength5
                    EmptyProfString.Append(EmptyChar, m_BlockLength5 * m_ProfilePoints5)
                    Return (m_ProfileString5 = EmptyProfString.ToString())
                End If

        End Select
    End Function

    'Private
    Private Sub AppendProfile(NewEntry As String, Optional ProfileID As Integer = 1)
        ' Concatenates a ready-made block; callers must supply the exact width because nothing
        ' here checks it. Unknown IDs go to channel 1.
        Select Case ProfileID
            Case 1 : m_ProfileString1 &= NewEntry
            Case 2 : m_ProfileString2 &= NewEntry
            Case 3 : m_ProfileString3 &= NewEntry
            Case 4 : m_ProfileString4 &= NewEntry
            Case 5 : m_ProfileString5 &= NewEntry
            Case Else : m_ProfileString1 &= NewEntry
        End Select
    End Sub

    Public Sub Append1()

        Dim EmptyChar As Char = "0"
        Dim NewEntry As New StringBuilder
        ' An all-zero block means depth 0 with all five flags off.
        NewEntry.Append(EmptyChar, m_BlockLength1)

        AppendProfile(NewEntry.ToString(), 1)
    End Sub
    Public Sub Append1(ByVal Depth As Single)

        Dim EmptyChar As Char = "0"
        Dim NewEntry As New StringBuilder

        ' Negative depth is stored as 0. Depth is written in hundredths with five digits, so 12.34
        ' m becomes "01234", and the other seven characters are zero-filled. No upper limit is
        ' applied, so a depth needing six digits would widen the block.
        If Depth < 0 Then Depth = 0
        NewEntry.Append((Depth * 100).ToString("00000"))
        NewEntry.Append(EmptyChar, m_BlockLength1 - 5)

        AppendProfile(NewEntry.ToString(), 1)
    End Sub
    Public Sub Append1(ByVal Depth As Single, ByVal Deko As Boolean,
                       ByVal RBT As Boolean, ByVal Aufstieg As Boolean,
                       ByVal Abstieg As Boolean, ByVal Arbeit As Boolean)

        Dim EmptyChar As Char = "0"
        Dim NewEntry As New StringBuilder

        If Depth < 0 Then Depth = 0
        NewEntry.Append((Depth * 100).ToString("00000"))
        ' Flags follow the depth in deco, RBT, ascent, descent, work order, matching
        ' WarningFlags.ToString; two zero characters then complete the 12-character block.
        NewEntry.Append(Converter.Binary.Bool2Bin(Deko))
        NewEntry.Append(Converter.Binary.Bool2Bin(RBT))
        NewEntry.Append(Converter.Binary.Bool2Bin(Aufstieg))
        NewEntry.Append(Converter.Binary.Bool2Bin(Abstieg))
        NewEntry.Append(Converter.Binary.Bool2Bin(Arbeit))
        NewEntry.Append(EmptyChar, m_BlockLength1 - 10)

        AppendProfile(NewEntry.ToString(), 1)
    End Sub

    Public Sub Append1(ByVal Depth As Single, ByVal WarningFlags As String)

        Dim EmptyChar As Char = "0"
        Dim NewEntry As New StringBuilder

        If Depth < 0 Then Depth = 0
        NewEntry.Append((Depth * 100).ToString("00000"))
        ' Takes exactly the first five characters of WarningFlags, so a shorter string throws; the
        ' padding fills up to the block width from whatever length has been built.
        NewEntry.Append(WarningFlags.Substring(0, 5))
        NewEntry.Append(EmptyChar, m_BlockLength1 - NewEntry.Length)

        AppendProfile(NewEntry.ToString(), 1)
    End Sub

    Public Sub Append1(ByVal Depth As Single, ByVal WarningFlags As WarningFlags)

        Dim EmptyChar As Char = "0"
        Dim NewEntry As New StringBuilder

        If Depth < 0 Then Depth = 0
        NewEntry.Append((Depth * 100).ToString("00000"))
        NewEntry.Append(WarningFlags.ToString())
        NewEntry.Append(EmptyChar, m_BlockLength1 - NewEntry.Length)

        AppendProfile(NewEntry.ToString(), 1)
    End Sub

    ''' <summary>
    ''' Each channel 2 append records its tank digit in m_TankIDs once; the zero-filled forms record
    ''' tank 0.
    ''' </summary>
    Public Sub Append2()

        Dim EmptyChar As Char = "0"
        Dim NewEntry As New StringBuilder
        NewEntry.Append(EmptyChar, m_BlockLength2)

        AppendProfile(NewEntry.ToString(), 2)
        If Not m_TankIDs.Contains(0) Then m_TankIDs.Add(0)
    End Sub

    Public Sub Append2(ByVal Temp As Single)

        Dim EmptyChar As Char = "0"
        Dim NewEntry As New StringBuilder

        If Temp < 0 Then Temp = 0
        NewEntry.Append((Temp * 10).ToString("000"))
        NewEntry.Append(EmptyChar, m_BlockLength2 - 3)

        AppendProfile(NewEntry.ToString(), 2)
        If Not m_TankIDs.Contains(0) Then m_TankIDs.Add(0)
    End Sub

    Public Sub Append2(ByVal Temp As Single, ByVal Pres As Single, Optional ByVal Tank As Integer = 0, Optional ByVal RBT As Integer = 0)

        ' Negative values become 0, and the tank is clamped to the single digits 0 to 9.
        If Temp < 0 Then Temp = 0
        If Pres < 0 Then Pres = 0
        If RBT < 0 Then RBT = 0
        If Tank < 0 Then Tank = 0
        If Tank > 9 Then Tank = 9
        ' Values are rounded to one decimal, scaled to tenths and left-padded, with Right keeping
        ' only the last digits. Temperature 21.46 rounds to 21.5 and gives "215", and pressure 200
        ' gives "2000"; a wider value keeps only its low digits, so RBT 1234 is stored as "234".
        Dim NewEntry As String = Right("000" & CInt(Math.Round(Temp, 1) * 10), 3)
        NewEntry &= Right("0000" & CInt(Math.Round(Pres, 1) * 10), 4)
        NewEntry &= Right("0" & Tank, 1)
        NewEntry &= Right("000" & RBT, 3)

        AppendProfile(NewEntry, 2)
        If Not m_TankIDs.Contains(Tank) Then m_TankIDs.Add(Tank)
    End Sub

    Public Sub Append3()

        Dim EmptyChar As Char = "0"
        Dim NewEntry As New StringBuilder
        NewEntry.Append(EmptyChar, m_BlockLength3)

        AppendProfile(NewEntry.ToString(), 3)
    End Sub

    Public Sub Append3(ByVal Pres2 As Single, ByVal Pres3 As Single,
                       ByVal HeartR As Integer, ByVal Comp As Integer)

        ' Builds the 14-character channel 3 block: two pressures in tenths of a bar, four digits
        ' each, then heart rate and compass, three digits each. Nothing is clamped, so values must
        ' be non-negative and already fit their widths.
        Dim NewEntry As String = Right("0000" & CInt(Math.Round(Pres2, 1) * 10), 4)
        NewEntry &= Right("0000" & CInt(Math.Round(Pres3, 1) * 10), 4)
        NewEntry &= Right("000" & HeartR, 3)
        NewEntry &= Right("000" & Comp, 3)

        AppendProfile(NewEntry, 3)
    End Sub

    Public Sub Append4()

        Dim EmptyChar As Char = "0"
        Dim NewEntry As New StringBuilder
        NewEntry.Append(EmptyChar, m_BlockLength4)

        AppendProfile(NewEntry.ToString(), 4)
    End Sub

    Public Sub Append4(ByVal DecoTime As Integer)

        Dim EmptyChar As Char = "0"
        Dim NewEntry As New StringBuilder
        If DecoTime < 0 Then DecoTime = 0
        ' Only deco time is set; stop time and stop depth stay zero.
        NewEntry.Append(Right("000" & DecoTime, 3))
        NewEntry.Append(EmptyChar, m_BlockLength4 - 3)

        AppendProfile(NewEntry.ToString(), 4)
    End Sub
    Public Sub Append4(ByVal DecoTime As Integer, ByVal StopTime As Integer, ByVal StopDepth As Integer)
        If DecoTime < 0 Then DecoTime = 0
        If StopTime < 0 Then StopTime = 0
        If StopDepth < 0 Then StopDepth = 0
        ' Clamping to 0 through 999 keeps each field at exactly three digits, so the block is
        ' always 9 characters.
        If DecoTime > 999 Then DecoTime = 999
        If StopTime > 999 Then StopTime = 999
        If StopDepth > 999 Then StopDepth = 999
        Dim NewEntry As String = Right("000" & DecoTime, 3)
        NewEntry &= Right("000" & StopTime, 3)
        NewEntry &= Right("000" & StopDepth, 3)
        AppendProfile(NewEntry, 4)
    End Sub
    Public Sub Append5()

        Dim EmptyChar As Char = "0"
        Dim NewEntry As New StringBuilder
        NewEntry.Append(EmptyChar, m_BlockLength5)

        AppendProfile(NewEntry.ToString(), 5)
    End Sub

    Public Sub Append5(ByVal ppO2 As Single)

        Dim EmptyChar As Char = "0"
        Dim NewEntry As New StringBuilder
        If ppO2 < 0 Then ppO2 = 0
        ' ppO2 is stored in hundredths with three digits, so 1.30 becomes "130".
        NewEntry.Append((ppO2 * 100).ToString("000"))
        NewEntry.Append(EmptyChar, m_BlockLength5 - 3)

        AppendProfile(NewEntry.ToString(), 5)
    End Sub
    Public Sub Append5(ByVal ppO21 As Single, ByVal ppO22 As Single, ByVal ppO23 As Single)

        Dim EmptyChar As Char = "0"
        Dim NewEntry As New StringBuilder
        If ppO21 < 0 Then ppO21 = 0
        If ppO22 < 0 Then ppO22 = 0
        If ppO23 < 0 Then ppO23 = 0
        NewEntry.Append((ppO21 * 100).ToString("000"))
        NewEntry.Append((ppO22 * 100).ToString("000"))
        NewEntry.Append((ppO23 * 100).ToString("000"))
        ' The three sensors take 9 characters, and the other 10 are zero-filled.
        NewEntry.Append(EmptyChar, m_BlockLength5 - 9)

        AppendProfile(NewEntry.ToString(), 5)
    End Sub
    Public Sub Append5(ByVal ppO21 As Single, ByVal ppO22 As Single, ByVal ppO23 As Single,
                       ByVal OTU As Single, ByVal CNS As Single, ByVal Setpoint As Single)

        Dim NewEntry As New StringBuilder
        If ppO21 < 0 Then ppO21 = 0
        If ppO22 < 0 Then ppO22 = 0
        If ppO23 < 0 Then ppO23 = 0
        ' OTU and CNS are clamped to 999 so that, in tenths, they fit four digits (999 becomes
        ' "9990"). Setpoint is only floored at 0 and written in tenths with two digits, so 1.3
        ' becomes "13". The fields total 3+3+3+4+4+2 = 19 characters.
        If OTU < 0 Then OTU = 0
        If OTU > 999 Then OTU = 999
        If CNS < 0 Then CNS = 0
        If CNS > 999 Then CNS = 999
        If Setpoint < 0 Then Setpoint = 0
        NewEntry.Append((ppO21 * 100).ToString("000"))
        NewEntry.Append((ppO22 * 100).ToString("000"))
        NewEntry.Append((ppO23 * 100).ToString("000"))
        NewEntry.Append((OTU * 10).ToString("0000"))
        NewEntry.Append((CNS * 10).ToString("0000"))
        NewEntry.Append((Setpoint * 10).ToString("00"))

        AppendProfile(NewEntry.ToString(), 5)
    End Sub

    Public Sub InsertProfile(Index As Integer, Length As TimeSpan)
        Dim Count As Integer
        ' Converts the span to a sample count rounded by CInt, so 60 seconds at a 10 second
        ' interval insert 6 blocks into every non-empty channel.
        Count = CInt(Length.TotalSeconds / m_Interval)
        If m_ProfileString1.Length > 0 Then
            InsertProfile(Index, Count, 1)
        End If
        If m_ProfileString2.Length > 0 Then
            InsertProfile(Index, Count, 2)
        End If
        If m_ProfileString3.Length > 0 Then
            InsertProfile(Index, Count, 3)
        End If
        If m_ProfileString4.Length > 0 Then
            InsertProfile(Index, Count, 4)
        End If
        If m_ProfileString5.Length > 0 Then
            InsertProfile(Index, Count, 5)
        End If
    End Sub

    Public Sub InsertProfile(Index As Integer, Count As Integer)

        ' Inserts Count zero blocks before sample Index in each non-empty channel so the channels
        ' stay aligned; empty channels stay empty.
        If m_ProfileString1.Length > 0 Then
            InsertProfile(Index, Count, 1)
        End If
        If m_ProfileString2.Length > 0 Then
            InsertProfile(Index, Count, 2)
        End If
        If m_ProfileString3.Length > 0 Then
            InsertProfile(Index, Count, 3)
        End If
        If m_ProfileString4.Length > 0 Then
            InsertProfile(Index, Count, 4)
        End If
        If m_ProfileString5.Length > 0 Then
            InsertProfile(Index, Count, 5)
        End If
    End Sub

    Public Sub InsertProfile(Index As Integer, Count As Integer, ProfileID As Integer)
        Dim EmptyChar As Char = "0"
        Dim NewEntry As New StringBuilder
        Dim ProfilePos As Integer

        ' Negative inputs become 0. An Index equal to the sample count inserts at the end, while a
        ' larger one is pulled back to the last sample and inserts before it.
        If Index < 0 Then Index = 0
        If Count < 0 Then Count = 0

        Select Case ProfileID
            Case 1 :
                m_ProfilePoints1 = Len(m_ProfileString1) / m_BlockLength1
                If Index > m_ProfilePoints1 Then Index = m_ProfilePoints1 - 1

                ProfilePos = Index * m_BlockLength1
                ' Zero blocks mean depth 0, no flags and zero readings; Count 3 on channel 1
                ' inserts 36 '0' characters at offset Index * 12.
                NewEntry.Append(EmptyChar, m_BlockLength1 * Count)
                m_ProfileString1 = m_ProfileString1.Insert(ProfilePos, NewEntry.ToString())
            Case 2 :
                m_ProfilePoints2 = Len(m_ProfileString2) / m_BlockLength2
                If Index > m_ProfilePoints2 Then Index = m_ProfilePoints2 - 1

                ProfilePos = Index * m_BlockLength2
                NewEntry.Append(EmptyChar, m_BlockLength2 * Count)
                m_ProfileString2 = m_ProfileString2.Insert(ProfilePos, NewEntry.ToString())
            Case 3 :
                m_ProfilePoints3 = Len(m_ProfileString3) / m_BlockLength3
                If Index > m_ProfilePoints3 Then Index = m_ProfilePoints3 - 1

                ProfilePos = Index * m_BlockLength3
                NewEntry.Append(EmptyChar, m_BlockLength3 * Count)
                m_ProfileString3 = m_ProfileString3.Insert(ProfilePos, NewEntry.ToString())
            Case 4 :
                m_ProfilePoints4 = Len(m_ProfileString4) / m_BlockLength4
                If Index > m_ProfilePoints4 Then Index = m_ProfilePoints4 - 1

                ProfilePos = Index * m_BlockLength4
                NewEntry.Append(EmptyChar, m_BlockLength4 * Count)
                m_ProfileString4 = m_ProfileString4.Insert(ProfilePos, NewEntry.ToString())
            Case 5 :
                m_ProfilePoints5 = Len(m_ProfileString5) / m_BlockLength5
                If Index > m_ProfilePoints5 Then Index = m_ProfilePoints5 - 1

                ProfilePos = Index * m_BlockLength5
                NewEntry.Append(EmptyChar, m_BlockLength5 * Count)
                m_ProfileString5 = m_ProfileString5.Insert(ProfilePos, NewEntry.ToString())
        End Select
    End Sub

    Public Sub DeleteProfile(Index As Integer, Count As Integer)
        ' Removes the same sample range from every non-empty channel.
        If m_ProfileString1.Length > 0 Then
            DeleteProfile(Index, Count, 1)
        End If
        If m_ProfileString2.Length > 0 Then
            DeleteProfile(Index, Count, 2)
        End If
        If m_ProfileString3.Length > 0 Then
            DeleteProfile(Index, Count, 3)
        End If
        If m_ProfileString4.Length > 0 Then
            DeleteProfile(Index, Count, 4)
        End If
        If m_ProfileString5.Length > 0 Then
            DeleteProfile(Index, Count, 5)
        End If
    End Sub

    Public Sub DeleteProfile(Index As Integer, Count As Integer, ProfileID As Integer)
        Dim ProfilePos As Integer

        If Index < 0 Then Index = 0
        If Count < 0 Then Count = 0

        Select Case ProfileID
            Case 1 :
                m_ProfilePoints1 = Len(m_ProfileString1) / m_BlockLength1
                ' A range that runs past the end is ignored entirely rather than trimmed. With 100
                ' samples, Index 95 and Count 10 remove nothing, while Index 90 and Count 10
                ' remove the last ten.
                If Index <= m_ProfilePoints1 - Count Then
                    ProfilePos = Index * m_BlockLength1
                    m_ProfileString1 = m_ProfileString1.Remove(ProfilePos, m_BlockLength1 * Count)
                End If
            Case 2 :
                m_ProfilePoints2 = Len(m_ProfileString2) / m_BlockLength2
                If Index <= m_ProfilePoints2 - Count Then
                    ProfilePos = Index * m_BlockLength2
                    m_ProfileString2 = m_ProfileString2.Remove(ProfilePos, m_BlockLength2 * Count)
                End If
            Case 3 :
                m_ProfilePoints3 = Len(m_ProfileString3) / m_BlockLength3
                If Index <= m_ProfilePoints3 - Count Then
                    ProfilePos = Index * m_BlockLength3
                    m_ProfileString3 = m_ProfileString3.Remove(ProfilePos, m_BlockLength3 * Count)
                End If
            Case 4 :
                m_ProfilePoints4 = Len(m_ProfileString4) / m_BlockLength4
                If Index <= m_ProfilePoints4 - Count Then
                    ProfilePos = Index * m_BlockLength4
                    m_ProfileString4 = m_ProfileString4.Remove(ProfilePos, m_BlockLength4 * Count)
                End If
            Case 5 :
                m_ProfilePoints5 = Len(m_ProfileString5) / m_BlockLength5
                If Index <= m_ProfilePoints5 - Count Then
                    ProfilePos = Index * m_BlockLength5
                    m_ProfileString5 = m_ProfileString5.Remove(ProfilePos, m_BlockLength5 * Count)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Pads every non-empty channel with copies of its final block, one per interval of the span,
    ''' so the last readings repeat. A 5 minute span at 10 seconds adds 300 / 10 = 30 blocks, with
    ''' the count rounded on assignment to Integer.
    ''' </summary>
    Public Sub ExtendProfile(SurfaceInterval As TimeSpan)
        Dim i As Integer
        Dim ExtIndex As Integer

        Dim Profile1 As String = ""
        Dim Profile2 As String = ""
        Dim Profile3 As String = ""
        Dim Profile4 As String = ""
        Dim Profile5 As String = ""

        ExtIndex = SurfaceInterval.TotalSeconds / m_Interval

        If m_ProfileString1.Length > 0 Then
            Profile1 = m_ProfileString1.Substring(m_ProfileString1.Length - m_BlockLength1)
        End If
        If m_ProfileString2.Length > 0 Then
            Profile2 = m_ProfileString2.Substring(m_ProfileString2.Length - m_BlockLength2)
        End If
        If m_ProfileString3.Length > 0 Then
            Profile3 = m_ProfileString3.Substring(m_ProfileString3.Length - m_BlockLength3)
        End If
        If m_ProfileString4.Length > 0 Then
            Profile4 = m_ProfileString4.Substring(m_ProfileString4.Length - m_BlockLength4)
        End If
        If m_ProfileString5.Length > 0 Then
            Profile5 = m_ProfileString5.Substring(m_ProfileString5.Length - m_BlockLength5)
        End If

        ' The copies are taken before the loop, so every pass adds the same original last block.
        For i = 1 To ExtIndex
            If m_ProfileString1.Length > 0 Then
                m_ProfileString1 &= Profile1
            End If
            If m_ProfileString2.Length > 0 Then
                m_ProfileString2 &= Profile2
            End If
            If m_ProfileString3.Length > 0 Then
                m_ProfileString3 &= Profile3
            End If
            If m_ProfileString4.Length > 0 Then
                m_ProfileString4 &= Profile4
            End If
            If m_ProfileString5.Length > 0 Then
                m_ProfileString5 &= Profile5
            End If
        Next

    End Sub
    ' Any
    Public Function GetDiveTime() As Double
        ' Works directly from the string length, independent of the cached counts: 4320 characters
        ' / 12 * 10 / 60 = 60 minutes. A partial block yields a fractional result.
        Return (m_ProfileString1.Length / m_BlockLength1 * m_Interval / 60.0#)
    End Function

    Public Function GetSeconds(Index As Long) As Long
        ' Returns the elapsed seconds at the end of sample Index, so sample 0 ends at one
        ' interval. The clamp uses the cached count; with none cached, the index ends as 0 and the
        ' result is one interval.
        If Index >= m_ProfilePoints1 Then Index = m_ProfilePoints1 - 1
        If Index < 0 Then Index = 0
        Return (Index + 1) * m_Interval
    End Function

    ' Profile 1
    Public Function GetDepth(Index As Long) As Single
        ' Passes Metric as False so the result follows the user's depth unit.
        Return GetDepth(Index, False)
    End Function

    Public Function GetDepth(Index As Long, Metric As Boolean) As Single
        ' Block Index starts at 1-based position Index * 12 + 1. The index is clamped to the
        ' existing samples, so out-of-range indices return the first or last depth, and an empty
        ' channel returns 0.
        If m_ProfileString1 = "" Then Return 0
        m_ProfilePoints1 = Len(m_ProfileString1) / m_BlockLength1
        If Index >= m_ProfilePoints1 Then Index = m_ProfilePoints1 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength1) + 1
        Dim SubString As String = Mid(m_ProfileString1, Pos, m_BlockLength1)
        Dim TempSingle As Single
        If Not SubString.Length = 0 Then
            TempSingle = Math.Round(CDbl(Mid(SubString, 1, 5)) / 100.0#, 2)
        End If

        If Common.UnitFeet AndAlso Not Metric Then Return calculations.Units.ToFeet(TempSingle)
        Return TempSingle
    End Function

    Public Function GetDepth(Divetime As TimeSpan) As Single
        Return GetDepth(Divetime, False)
    End Function

    Public Function GetDepth(Divetime As TimeSpan, Metric As Boolean) As Single

        If m_ProfileString1 = "" Then Return 0
        If m_Interval = 0 Then Return 0

        ' Converts elapsed time to a fractional sample index and interpolates between the two
        ' neighbouring samples with calculations.Interpolate.SixValues. For example, 25 seconds at
        ' a 10 second interval give index 2.5, using samples 2 and 3; on an exact index both
        ' neighbours are the same sample. Both samples are already read in the requested unit.
        Dim IndexExact As Single = Divetime.TotalSeconds / m_Interval
        Dim IndexFloor As Integer = Math.Floor(IndexExact)
        Dim IndexCeiling As Integer = Math.Ceiling(IndexExact)

        Dim FloorValue As Single = GetDepth(IndexFloor, Metric)
        Dim CeilingValue As Single = GetDepth(IndexCeiling, Metric)

        Return calculations.Interpolate.SixValues(IndexFloor, IndexExact, IndexCeiling, FloorValue, CeilingValue)

    End Function

    ''' <summary>
    ''' Scans samples 0 through Index inclusive for the deepest value, in metres, and applies a
    ''' single unit conversion at the end.
    ''' </summary>
    Public Function GetMaxDepthUntil(Index As Long, Metric As Boolean) As Single
        If m_ProfileString1 = "" Then Return 0
        If m_Interval = 0 Then Return 0

        m_ProfilePoints1 = Len(m_ProfileString1) / m_BlockLength1
        If Index >= m_ProfilePoints1 Then Index = m_ProfilePoints1 - 1
        If Index < 0 Then Index = 0

        Dim TempSingle As Single
        Dim TempMax As Single = 0
        Dim j As Long
        For i As Integer = 0 To Index
            j = (i * m_BlockLength1) + 1
            TempSingle = Math.Round(CDbl(Mid(Mid(m_ProfileString1, j, m_BlockLength1), 1, 5)) / 100.0#, 2)
            If TempSingle > TempMax Then TempMax = TempSingle
        Next

        If Common.UnitFeet AndAlso Not Metric Then
            Return calculations.Units.ToFeet(TempMax)
        Else
            Return TempMax
        End If
    End Function

    ' Profile 1
    Public Function GetWarningString(Index As Long) As String
        ' Returns the five flag characters, positions 6 to 10 of the block, in deco, RBT, ascent,
        ' descent, work order as written by Append1.
        If m_ProfileString1 = "" Then Return ""
        m_ProfilePoints1 = Len(m_ProfileString1) / m_BlockLength1
        If Index >= m_ProfilePoints1 Then Index = m_ProfilePoints1 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength1) + 1

        Return Mid(Mid(m_ProfileString1, Pos, m_BlockLength1), 6, 5)
    End Function

    Public Function IsWarning(Index As Long) As Boolean
        ' Combines four flags; the deco flag at position 6 is not part of this test.
        Return IsWarning(Index, eWarningType.RBT) OrElse
               IsWarning(Index, eWarningType.Ascent) OrElse
               IsWarning(Index, eWarningType.DecoIgnored) OrElse
               IsWarning(Index, eWarningType.Work)
    End Function

    Public Function IsWarning(Index As Long, WarningType As eWarningType) As Boolean
        If m_ProfileString1 = "" Then Return False
        m_ProfilePoints1 = Len(m_ProfileString1) / m_BlockLength1
        If Index >= m_ProfilePoints1 Then Index = m_ProfilePoints1 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength1) + 1
        Dim SubString As String = Mid(m_ProfileString1, Pos, m_BlockLength1)
        Dim TempString As String
        If Not SubString.Length = 0 Then
            ' The enum value is used directly as the 1-based character position. The character is
            ' parsed as a number, so a non-digit there throws, and only "1" counts as set.
            TempString = Mid(SubString, WarningType, 1)
            If CDbl(TempString) = 1 Then Return True
        End If
        Return False
    End Function

    ' Profile 2
    Public Function GetTemperature(Index As Long) As Single
        Return GetTemperature(Index, False)
    End Function

    Public Function GetTemperature(Index As Long, Metric As Boolean) As Single
        ' Reads tenths of a degree from the first three characters of the channel 2 block and
        ' converts to Fahrenheit when Common.UnitFahrenh is set and Metric is False.
        If m_ProfileString2 = "" Then Return 0
        m_ProfilePoints2 = Len(m_ProfileString2) / m_BlockLength2
        If Index >= m_ProfilePoints2 Then Index = m_ProfilePoints2 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength2) + 1
        Dim SubString As String = Mid(m_ProfileString2, Pos, m_BlockLength2)
        Dim TempSingle As Single
        If Not SubString.Length = 0 Then
            TempSingle = Math.Round(CDbl(Mid(SubString, 1, 3)) / 10.0#, 2)
        End If

        If Common.UnitFahrenh AndAlso Not Metric Then Return calculations.Units.ToFahrenheit(TempSingle)
        Return TempSingle
    End Function

    Public Function GetTemperature(Divetime As TimeSpan) As Single
        Return GetTemperature(Divetime, False)
    End Function

    Public Function GetTemperature(Divetime As TimeSpan, Metric As Boolean) As Single

        If m_ProfileString2 = "" Then Return 0

        ' Uses the same time-to-index interpolation as the depth overload but without the
        ' zero-interval guard, so m_Interval must be non-zero.
        Dim IndexExact As Single = Divetime.TotalSeconds / m_Interval
        Dim IndexFloor As Integer = Math.Floor(IndexExact)
        Dim IndexCeiling As Integer = Math.Ceiling(IndexExact)

        Dim FloorValue As Single = GetTemperature(IndexFloor, Metric)
        Dim CeilingValue As Single = GetTemperature(IndexCeiling, Metric)

        Return calculations.Interpolate.SixValues(IndexFloor, IndexExact, IndexCeiling, FloorValue, CeilingValue)

    End Function

    Public Function GetPress1(Index As Long) As Single
        Return GetPress1(Index, False)
    End Function

    Public Function GetPress1(Index As Long, Metric As Boolean) As Single
        ' Characters 4 to 7 of the channel 2 block give the first pressure in tenths of a bar.
        If m_ProfileString2 = "" Then Return 0
        m_ProfilePoints2 = Len(m_ProfileString2) / m_BlockLength2
        If Index >= m_ProfilePoints2 Then Index = m_ProfilePoints2 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength2) + 1
        Dim SubString As String = Mid(m_ProfileString2, Pos, m_BlockLength2)

        Dim TempSingle As Single
        If Not SubString.Length = 0 Then
            TempSingle = Math.Round(CDbl(Mid(SubString, 4, 4)) / 10.0#, 2)
        End If
        If Common.UnitPsi AndAlso Not Metric Then Return calculations.Units.ToPSI(TempSingle)
        Return TempSingle
    End Function

    Public Function GetPress2(Index As Long) As Single
        Return GetPress2(Index, False)
    End Function


    Public Function GetPress2(Index As Long, Metric As Boolean) As Single

        ' The second and third pressures come from channel 3, characters 1 to 4 and 5 to 8, in
        ' tenths of a bar.
        If m_ProfileString3 = "" Then Return 0
        m_ProfilePoints3 = Len(m_ProfileString3) / m_BlockLength3
        If Index >= m_ProfilePoints3 Then Index = m_ProfilePoints3 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength3) + 1
        Dim SubString As String = Mid(m_ProfileString3, Pos, m_BlockLength3)

        Dim TempSingle As Single
        If Not SubString.Length = 0 Then
            TempSingle = Math.Round(CDbl(Mid(SubString, 1, 4)) / 10.0#, 2)
        End If
        If Common.UnitPsi AndAlso Not Metric Then Return calculations.Units.ToPSI(TempSingle)
        Return TempSingle
    End Function


    Public Function GetPress3(Index As Long) As Single
        Return GetPress3(Index, False)
    End Function

    Public Function GetPress3(Index As Long, Metric As Boolean) As Single
        If m_ProfileString3 = "" Then Return 0
        m_ProfilePoints3 = Len(m_ProfileString3) / m_BlockLength3
        If Index >= m_ProfilePoints3 Then Index = m_ProfilePoints3 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength3) + 1
        Dim SubString As String = Mid(m_ProfileString3, Pos, m_BlockLength3)

        Dim TempSingle As Single
        If Not SubString.Length = 0 Then
            TempSingle = Math.Round(CDbl(Mid(SubString, 5, 4)) / 10.0#, 2)
        End If
        If Common.UnitPsi AndAlso Not Metric Then Return calculations.Units.ToPSI(TempSingle)
        Return TempSingle
    End Function

    Public Function GetPressCalc(Index As Long) As Double
        ' Reads the list CalcTankProfile built and returns 0 before that. It converts to PSI
        ' whenever Common.UnitPsi is set, with no metric override.
        If m_PresCalcProfile.Count = 0 Then Return 0

        If Index >= m_PresCalcProfile.Count Then Index = m_PresCalcProfile.Count - 1
        If Index < 0 Then Index = 0

        If Common.UnitPsi Then
            Return calculations.Units.ToPSI(m_PresCalcProfile.Item(Index))
        Else
            Return m_PresCalcProfile.Item(Index)
        End If
    End Function

    Public Function GetSAC(Index As Long) As Double
        ' Reads the per-sample list CalcSACProfile built; indices past its end return the last
        ' entry.
        If m_SACProfile.Count = 0 Then Return 0

        If Index >= m_SACProfile.Count Then Index = m_SACProfile.Count - 1
        If Index < 0 Then Index = 0

        Return m_SACProfile.Item(Index)

    End Function

    Public Function GetRBT(Index As Long) As Single
        ' Reads characters 9 to 11 of the channel 2 block as a whole number.
        If m_ProfileString2 = "" Then Return 0
        Dim SubString As String
        Dim NumOfBytes As Integer = Len(m_ProfileString2)
        m_ProfilePoints2 = Len(m_ProfileString2) / m_BlockLength2
        If Index >= m_ProfilePoints2 Then Index = m_ProfilePoints2 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength2) + 1
        SubString = Mid(m_ProfileString2, Pos, m_BlockLength2)
        Dim TempSingle As Single
        If Not SubString.Length = 0 Then TempSingle = CSng(Mid(SubString, 9, 3))

        Return TempSingle
    End Function

    Public Function GetHeartrate(Index As Long) As Single

        If m_ProfileString3 = "" Then Return 0
        m_ProfilePoints3 = Len(m_ProfileString3) / m_BlockLength3
        If Index >= m_ProfilePoints3 Then Index = m_ProfilePoints3 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength3) + 1
        Dim SubString As String = Mid(m_ProfileString3, Pos, m_BlockLength3)
        Dim TempSingle As Single

        If Not SubString.Length = 0 Then TempSingle = CSng(Mid(SubString, 9, 3))

        Return TempSingle
    End Function

    Public Function GetTankID(Index As Long) As Integer

        ' Returns the single tank digit at character 8 of the channel 2 block, or 0 when channel 2
        ' is empty; it also refreshes the cached channel 1 and channel 2 counts.
        If m_ProfileString2 = "" Then Return 0
        m_ProfilePoints1 = Len(m_ProfileString1) / m_BlockLength1
        Dim SubString As String
        m_ProfilePoints2 = Len(m_ProfileString2) / m_BlockLength2
        If Index >= m_ProfilePoints2 Then Index = m_ProfilePoints2 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength2) + 1
        SubString = Mid(m_ProfileString2, Pos, m_BlockLength2)
        Dim TempInt As Integer
        If Not SubString.Length = 0 Then TempInt = CInt(Mid(SubString, 8, 1))

        Return TempInt
    End Function

    ''' <summary>
    ''' Finds the sample nearest AtIndex whose tank digit differs from the one at AtIndex, searching
    ''' backward and then forward, and returns the nearer result; on a tie the forward one wins.
    ''' With no difference backward the backward result is 0, and with none forward it is the cached
    ''' last index. For digits 1,2,2,2,3 and AtIndex 2, the search finds 0 backward and 4 forward,
    ''' both 2 away, so it returns 4.
    ''' </summary>
    Public Function GetGasSwitchNear(AtIndex As Long) As Long

        Dim ComparedID As String
        Dim IndexSting As String
        Dim StringPos As Integer
        Dim FirstLastIndex As Long
        Dim SecondLastIndex As Long


        If m_ProfileString2 <> "" Then
            SecondLastIndex = m_ProfilePoints2 - 1
            ComparedID = GetTankID(AtIndex)

            For i As Long = AtIndex To 0 Step -1
                StringPos = i * m_BlockLength2
                ' Substring offset 7 is the 0-based position of the tank digit; the comparison is
                ' between one-character strings because ComparedID holds the integer as text.
                IndexSting = m_ProfileString2.Substring(StringPos + 7, 1)
                If ComparedID <> IndexSting Then
                    FirstLastIndex = i
                    Exit For
                End If
            Next

            For i As Long = AtIndex + 1 To m_ProfilePoints2 - 1
                StringPos = i * m_BlockLength2
                IndexSting = m_ProfileString2.Substring(StringPos + 7, 1)
                If ComparedID <> IndexSting Then
                    SecondLastIndex = i
                    Exit For
                End If
            Next

            If (AtIndex - FirstLastIndex) < (SecondLastIndex - AtIndex) Then
                Return FirstLastIndex
            Else
                Return SecondLastIndex
            End If

        End If
    End Function

    Public Function GetCompass(Index As Long) As Single

        ' Reads characters 12 to 14 of the channel 3 block as a whole number.
        If m_ProfileString3 = "" Then Return 0
        m_ProfilePoints3 = Len(m_ProfileString3) / m_BlockLength3
        If Index >= m_ProfilePoints3 Then Index = m_ProfilePoints3 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength3) + 1
        Dim SubString As String = Mid(m_ProfileString3, Pos, m_BlockLength3)
        Dim TempSingle As Single

        If Not SubString.Length = 0 Then TempSingle = CSng(Mid(SubString, 12, 3))

        Return TempSingle
    End Function

    ' Profile 4
    Public Function GetDecoTime(Index As Long) As Integer

        ' Reads characters 1 to 3 of the channel 4 block as a whole number.
        If m_ProfileString4 = "" Then Return 0
        m_ProfilePoints4 = Len(m_ProfileString4) / m_BlockLength4
        If Index >= m_ProfilePoints4 Then Index = m_ProfilePoints4 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength4) + 1
        Dim SubString As String = Mid(m_ProfileString4, Pos, m_BlockLength4)
        Dim TempInt As Integer
        If Not SubString.Length = 0 Then TempInt = CInt(Mid(SubString, 1, 3))

        Return TempInt
    End Function

    Public Function GetStopTime(Index As Long) As Integer

        ' Reads characters 4 to 6 of the channel 4 block as a whole number.
        If m_ProfileString4 = "" Then Return 0
        m_ProfilePoints4 = Len(m_ProfileString4) / m_BlockLength4
        If Index >= m_ProfilePoints4 Then Index = m_ProfilePoints4 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength4) + 1
        Dim SubString As String = Mid(m_ProfileString4, Pos, m_BlockLength4)
        Dim TempInt As Integer
        If Not SubString.Length = 0 Then TempInt = CInt(Mid(SubString, 4, 3))

        Return TempInt
    End Function


    Public Function GetStopDepth(Index As Long) As Integer
        Return GetStopDepth(Index, False)
    End Function

    Public Function GetStopDepth(Index As Long, Metric As Boolean) As Integer

        ' Stop depth comes from characters 7 to 9 as whole metres and is converted to feet only
        ' when Common.UnitFeet is set and Metric is False.
        If m_ProfileString4 = "" Then Return 0
        m_ProfilePoints4 = Len(m_ProfileString4) / m_BlockLength4
        If Index >= m_ProfilePoints4 Then Index = m_ProfilePoints4 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength4) + 1
        Dim SubString As String = Mid(m_ProfileString4, Pos, m_BlockLength4)
        Dim TempInt As Integer
        If Not SubString.Length = 0 Then TempInt = CInt(Mid(SubString, 7, 3))

        If Common.UnitFeet AndAlso Not Metric Then Return calculations.Units.ToFeet(TempInt)

        Return TempInt
    End Function

    ' Profile 5
    Public Function GetPPO2(Index As Long, Sensor As Integer) As Single
        ' Sensor 1, 2 or 3 selects characters 1 to 3, 4 to 6 or 7 to 9 in hundredths, so "130"
        ' gives 1.30; any other sensor number returns 0.
        If m_ProfileString5 = "" Then Return 0
        m_ProfilePoints5 = Len(m_ProfileString5) / m_BlockLength5
        If Index >= m_ProfilePoints5 Then Index = m_ProfilePoints5 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength5) + 1
        Dim SubString As String = Mid(m_ProfileString5, Pos, m_BlockLength5)
        Dim TempSingle As Single

        Select Case Sensor
            Case 1
                If Not SubString.Length = 0 Then
                    TempSingle = Math.Round(CDbl(Mid(SubString, 1, 3)) / 100.0#, 2)
                End If
            Case 2
                If Not SubString.Length = 0 Then
                    TempSingle = Math.Round(CDbl(Mid(SubString, 4, 3)) / 100.0#, 2)
                End If
            Case 3
                If Not SubString.Length = 0 Then
                    TempSingle = Math.Round(CDbl(Mid(SubString, 7, 3)) / 100.0#, 2)
                End If
        End Select

        Return TempSingle
    End Function

    Public Function GetOTU(Index As Long) As Single
        ' Reads characters 10 to 13 of the channel 5 block, in tenths.
        If m_ProfileString5 = "" Then Return 0
        m_ProfilePoints5 = Len(m_ProfileString5) / m_BlockLength5
        If Index >= m_ProfilePoints5 Then Index = m_ProfilePoints5 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength5) + 1
        Dim SubString As String = Mid(m_ProfileString5, Pos, m_BlockLength5)
        Dim TempSingle As Single
        If Not SubString.Length = 0 Then
            TempSingle = Math.Round(CDbl(Mid(SubString, 10, 4)) / 10.0#, 1)
        End If
        Return TempSingle
    End Function

    Public Function GetCNS(Index As Long) As Single
        ' Reads characters 14 to 17 of the channel 5 block, in tenths.
        If m_ProfileString5 = "" Then Return 0
        m_ProfilePoints5 = Len(m_ProfileString5) / m_BlockLength5
        If Index >= m_ProfilePoints5 Then Index = m_ProfilePoints5 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength5) + 1
        Dim SubString As String = Mid(m_ProfileString5, Pos, m_BlockLength5)
        Dim TempSingle As Single
        If Not SubString.Length = 0 Then
            TempSingle = Math.Round(CDbl(Mid(SubString, 14, 4)) / 10.0#, 1)
        End If
        Return TempSingle
    End Function

    Public Function GetSetpoint(Index As Long) As Single
        ' Reads characters 18 and 19 in tenths, so the largest storable setpoint is 9.9.
        If m_ProfileString5 = "" Then Return 0
        m_ProfilePoints5 = Len(m_ProfileString5) / m_BlockLength5
        If Index >= m_ProfilePoints5 Then Index = m_ProfilePoints5 - 1
        If Index < 0 Then Index = 0
        Dim Pos As Long = (Index * m_BlockLength5) + 1
        Dim SubString As String = Mid(m_ProfileString5, Pos, m_BlockLength5)
        Dim TempSingle As Single
        If Not SubString.Length = 0 Then
            TempSingle = Math.Round(CDbl(Mid(SubString, 18, 2)) / 10.0#, 1)
        End If
        Return TempSingle
    End Function


    Public Sub SetDepth(Index As Integer, ByVal Value As Single)
        ' Setters share one pattern: create the channel with zero blocks if it is empty, convert
        ' from the user's unit to the stored one, clamp the index, and overwrite the field with
        ' the Mid statement, which never changes the string length and drops characters beyond the
        ' field width. Here feet become metres stored in hundredths, so 12.5 m is written as
        ' "01250".
        If m_ProfileString1 = "" Then CreateEmptyProfile(1)
        If Common.UnitFeet Then Value = calculations.Units.ToMeter(Value)

        m_ProfilePoints1 = Len(m_ProfileString1) / m_BlockLength1
        If Index >= m_ProfilePoints1 Then Index = m_ProfilePoints1 - 1
        If Index < 0 Then Index = 0
        Dim BlockIndex As Integer = (Index * m_BlockLength1) + 1
        Mid(m_ProfileString1, BlockIndex, 5) = (Value * 100).ToString("00000")
    End Sub

    Public Sub SetWarning(Index As Integer, ByVal Value As Boolean, ByVal WarningType As eWarningType)
        If m_ProfileString1 = "" Then CreateEmptyProfile(1)

        m_ProfilePoints1 = Len(m_ProfileString1) / m_BlockLength1
        If Index >= m_ProfilePoints1 Then Index = m_ProfilePoints1 - 1
        If Index < 0 Then Index = 0
        ' The warning value is added to the block's 0-based start, so Index 2 with Ascent (8)
        ' writes 1-based position 2 * 12 + 8 = 32, the third flag of the third block.
        Dim BlockIndex As Integer = (Index * m_BlockLength1) + WarningType
        Mid(m_ProfileString1, BlockIndex, 1) = Converter.Format.ToBooleanString(Value, "1", "0")
    End Sub

    Public Sub SetTemperature(Index As Integer, ByVal Value As Single)
        If m_ProfileString2 = "" Then CreateEmptyProfile(2)
        ' Input is converted from Fahrenheit to Celsius whenever Common.UnitFahrenh is set; this
        ' setter has no metric override.
        If Common.UnitFahrenh Then Value = calculations.Units.ToCelsius(Value)

        m_ProfilePoints2 = Len(m_ProfileString2) / m_BlockLength2
        If Index >= m_ProfilePoints2 Then Index = m_ProfilePoints2 - 1
        If Index < 0 Then Index = 0
        Dim BlockIndex As Integer = (Index * m_BlockLength2) + 1
        Mid(m_ProfileString2, BlockIndex, 3) = (Value * 10).ToString("000")
    End Sub

    Public Sub SetPress1(Index As Integer, ByVal Value As Single)
        SetPress1(Index, Value, False)
    End Sub

    Public Sub SetPress1(Index As Integer, ByVal Value As Single, Metric As Boolean)
        If m_ProfileString2 = "" Then CreateEmptyProfile(2)
        ' PSI input becomes bar unless Metric is True, and is stored in tenths at characters 4 to
        ' 7.
        If Common.UnitPsi AndAlso Not Metric Then Value = calculations.Units.ToBar(Value)

        m_ProfilePoints2 = Len(m_ProfileString2) / m_BlockLength2
        If Index >= m_ProfilePoints2 Then Index = m_ProfilePoints2 - 1
        If Index < 0 Then Index = 0
        Dim BlockIndex As Integer = (Index * m_BlockLength2) + 4
        Mid(m_ProfileString2, BlockIndex, 4) = (Value * 10).ToString("0000")
    End Sub

    Public Sub SetTankID(TankID As Integer)
        If m_ProfileString2 = "" Then CreateEmptyProfile(2)

        Dim BlockIndex As Integer

        ' Writes the same tank digit into every channel 2 block, looping over the cached count;
        ' for a multi-digit ID only the first character is written.
        For i = 0 To m_ProfilePoints2 - 1
            BlockIndex = i * m_BlockLength2
            Mid(m_ProfileString2, BlockIndex + 8, 1) = TankID.ToString
        Next

    End Sub

    Public Sub SetTankID(Index As Integer, Value As Integer)
        If m_ProfileString2 = "" Then CreateEmptyProfile(2)

        m_ProfilePoints2 = Len(m_ProfileString2) / m_BlockLength2
        If Index >= m_ProfilePoints2 Then Index = m_ProfilePoints2 - 1
        If Index < 0 Then Index = 0
        ' Offset + 8 is the 1-based position of the tank digit.
        Dim BlockIndex As Integer = (Index * m_BlockLength2) + 8
        Mid(m_ProfileString2, BlockIndex, 1) = Value.ToString("0")
    End Sub

    Public Sub SetTankID(Index As Long, FromTankID As Integer, ToTankID As Integer)
        If m_ProfileString2 = "" Then CreateEmptyProfile(2)

        Dim ComparedID As String
        Dim IndexSting As String
        Dim StringPos As Integer


        ' Relabels two tank runs. The run containing Index, scanned backward until the digit
        ' changes, gets FromTankID; the run starting at Index + 1, scanned forward, gets ToTankID.
        ' With digits 1,1,2,2, Index 1, FromTankID 3 and ToTankID 4, the result is 3,3,4,4.
        ComparedID = GetTankID(Index)

        For i As Long = Index To 0 Step -1
            StringPos = i * m_BlockLength2
            IndexSting = m_ProfileString2.Substring(StringPos + 7, 1)
            If ComparedID = IndexSting Then
                Mid(m_ProfileString2, StringPos + 8, 1) = FromTankID.ToString
            Else
                Exit For
            End If
        Next

        ' The forward run's digit is read from the sample after Index, so if that sample still
        ' shares Index's tank, the rest of the same run gets ToTankID.
        ComparedID = GetTankID(Index + 1)

        For i As Long = Index + 1 To m_ProfilePoints2 - 1
            StringPos = i * m_BlockLength2
            IndexSting = m_ProfileString2.Substring(StringPos + 7, 1)
            If ComparedID = IndexSting Then
                Mid(m_ProfileString2, StringPos + 8, 1) = ToTankID.ToString
            Else
                Exit For
            End If
        Next

    End Sub

    Public Sub SetRBT(Index As Integer, Value As Integer)
        If m_ProfileString2 = "" Then CreateEmptyProfile(2)

        m_ProfilePoints2 = Len(m_ProfileString2) / m_BlockLength2
        If Index >= m_ProfilePoints2 Then Index = m_ProfilePoints2 - 1
        If Index < 0 Then Index = 0
        Dim BlockIndex As Integer = (Index * m_BlockLength2) + 9
        ' Stored as a 3-digit whole number at characters 9 to 11.
        Mid(m_ProfileString2, BlockIndex, 3) = Value.ToString("000")
    End Sub

    Public Sub SetPress2(Index As Integer, ByVal Value As Single)
        SetPress2(Index, Value, False)
    End Sub

    Public Sub SetPress2(Index As Integer, ByVal Value As Single, Metric As Boolean)
        If m_ProfileString3 = "" Then CreateEmptyProfile(3)
        ' PSI input becomes bar unless Metric is True, and is stored in tenths at characters 1 to
        ' 4 of the channel 3 block.
        If Common.UnitPsi AndAlso Not Metric Then Value = calculations.Units.ToBar(Value)

        m_ProfilePoints3 = Len(m_ProfileString3) / m_BlockLength3
        If Index >= m_ProfilePoints3 Then Index = m_ProfilePoints3 - 1
        If Index < 0 Then Index = 0
        Dim BlockIndex As Integer = (Index * m_BlockLength3) + 1
        Mid(m_ProfileString3, BlockIndex, 4) = (Value * 10).ToString("0000")
    End Sub

    Public Sub SetPress3(Index As Integer, ByVal Value As Single)
        SetPress3(Index, Value, False)
    End Sub

    Public Sub SetPress3(Index As Integer, ByVal Value As Single, Metric As Boolean)
        If m_ProfileString3 = "" Then CreateEmptyProfile(3)
        ' Same conversion as the second pressure, written at characters 5 to 8.
        If Common.UnitPsi AndAlso Not Metric Then Value = calculations.Units.ToBar(Value)

        m_ProfilePoints3 = Len(m_ProfileString3) / m_BlockLength3
        If Index >= m_ProfilePoints3 Then Index = m_ProfilePoints3 - 1
        If Index < 0 Then Index = 0
        Dim BlockIndex As Integer = (Index * m_BlockLength3) + 5
        Mid(m_ProfileString3, BlockIndex, 4) = (Value * 10).ToString("0000")
    End Sub

    Public Sub SetHeartrate(Index As Integer, Value As Integer)
        If m_ProfileString3 = "" Then CreateEmptyProfile(3)

        m_ProfilePoints3 = Len(m_ProfileString3) / m_BlockLength3
        If Index >= m_ProfilePoints3 Then Index = m_ProfilePoints3 - 1
        If Index < 0 Then Index = 0
        Dim BlockIndex As Integer = (Index * m_BlockLength3) + 9
        ' Heart rate goes to characters 9 to 11 of the channel 3 block as three digits.
        Mid(m_ProfileString3, BlockIndex, 3) = Value.ToString("000")
    End Sub

    Public Sub SetCompass(Index As Integer, Value As Integer)
        If m_ProfileString3 = "" Then CreateEmptyProfile(3)

        m_ProfilePoints3 = Len(m_ProfileString3) / m_BlockLength3
        If Index >= m_ProfilePoints3 Then Index = m_ProfilePoints3 - 1
        If Index < 0 Then Index = 0
        Dim BlockIndex As Integer = (Index * m_BlockLength3) + 12
        ' Compass goes to characters 12 to 14 of the channel 3 block as three digits.
        Mid(m_ProfileString3, BlockIndex, 3) = Value.ToString("000")
    End Sub

    Public Sub SetDecoTime(Index As Integer, Value As Integer)
        If m_ProfileString4 = "" Then CreateEmptyProfile(4)

        m_ProfilePoints4 = Len(m_ProfileString4) / m_BlockLength4
        If Index >= m_ProfilePoints4 Then Index = m_ProfilePoints4 - 1
        If Index < 0 Then Index = 0
        Dim BlockIndex As Integer = (Index * m_BlockLength4) + 1
        Mid(m_ProfileString4, BlockIndex, 3) = Value.ToString("000")
    End Sub

    Public Sub SetStopTime(Index As Integer, Value As Integer)
        If m_ProfileString4 = "" Then CreateEmptyProfile(4)

        m_ProfilePoints4 = Len(m_ProfileString4) / m_BlockLength4
        If Index >= m_ProfilePoints4 Then Index = m_ProfilePoints4 - 1
        If Index < 0 Then Index = 0
        Dim BlockIndex As Integer = (Index * m_BlockLength4) + 4
        Mid(m_ProfileString4, BlockIndex, 3) = Value.ToString("000")
    End Sub

    Public Sub SetStopDepth(Index As Integer, Value As Integer)
        If m_ProfileString4 = "" Then CreateEmptyProfile(4)
        ' Stop depth input in feet is converted to metres before the 3-digit write at characters 7
        ' to 9.
        If Common.UnitFeet Then Value = calculations.Units.ToMeter(Value)

        m_ProfilePoints4 = Len(m_ProfileString4) / m_BlockLength4
        If Index >= m_ProfilePoints4 Then Index = m_ProfilePoints4 - 1
        If Index < 0 Then Index = 0
        Dim BlockIndex As Integer = (Index * m_BlockLength4) + 7
        Mid(m_ProfileString4, BlockIndex, 3) = Value.ToString("000")
    End Sub

    'Profile 5

    Public Sub SetPPO2(Index As Integer, ByVal Value As Single, Sensor As Integer)
        ' Sensor must be 1, 2 or 3; any other value leaves the start position at 0, which the Mid
        ' statement rejects with an exception.
        If m_ProfileString5 = "" Then CreateEmptyProfile(5)

        m_ProfilePoints5 = Len(m_ProfileString5) / m_BlockLength5
        If Index >= m_ProfilePoints5 Then Index = m_ProfilePoints5 - 1
        If Index < 0 Then Index = 0
        Dim BlockIndex As Integer

        Select Case Sensor
            Case 1 :
                BlockIndex = (Index * m_BlockLength5) + 1
            Case 2 :
                BlockIndex = (Index * m_BlockLength5) + 4
            Case 3 :
                BlockIndex = (Index * m_BlockLength5) + 7
        End Select

        Mid(m_ProfileString5, BlockIndex, 3) = (Value * 100).ToString("000")
    End Sub

    Public Sub SetOTU(Index As Integer, ByVal Value As Single)
        If m_ProfileString5 = "" Then CreateEmptyProfile(5)

        m_ProfilePoints5 = Len(m_ProfileString5) / m_BlockLength5
        If Index >= m_ProfilePoints5 Then Index = m_ProfilePoints5 - 1
        If Index < 0 Then Index = 0
        Dim BlockIndex As Integer = (Index * m_BlockLength5) + 10
        ' Stores OTU in tenths at characters 10 to 13.
        Mid(m_ProfileString5, BlockIndex, 4) = (Value * 10).ToString("0000")
    End Sub

    Public Sub SetCNS(Index As Integer, ByVal Value As Single)
        If m_ProfileString5 = "" Then CreateEmptyProfile(5)

        m_ProfilePoints5 = Len(m_ProfileString5) / m_BlockLength5
        If Index >= m_ProfilePoints5 Then Index = m_ProfilePoints5 - 1
        If Index < 0 Then Index = 0
        Dim BlockIndex As Integer = (Index * m_BlockLength5) + 14
        ' Stores CNS in tenths at characters 14 to 17.
        Mid(m_ProfileString5, BlockIndex, 4) = (Value * 10).ToString("0000")
    End Sub

    Public Sub SetSetpoint(Index As Integer, ByVal Value As Single)
        If m_ProfileString5 = "" Then CreateEmptyProfile(5)

        m_ProfilePoints5 = Len(m_ProfileString5) / m_BlockLength5
        If Index >= m_ProfilePoints5 Then Index = m_ProfilePoints5 - 1
        If Index < 0 Then Index = 0
        Dim BlockIndex As Integer = (Index * m_BlockLength5) + 18
        ' Stores setpoint in tenths at characters 18 and 19, so 1.3 becomes "13".
        Mid(m_ProfileString5, BlockIndex, 2) = (Value * 10).ToString("00")
    End Sub


    Public Function GetProfileString(ProfileID As Integer) As String
        Return Me(ProfileID)
    End Function

    Public Function GetProfileString(ProfileID As Integer, FromIndex As Integer) As String
        ' FromIndex is clamped to the range 0 through the cached count, so a FromIndex equal to
        ' the count returns an empty string; the cached count must be current for the clamp to
        ' match the string.
        If FromIndex > Me.ProfilePoints(ProfileID) Then FromIndex = Me.ProfilePoints(ProfileID)
        If FromIndex < 0 Then FromIndex = 0
        Return Me(ProfileID).Substring(Me.BlockLength(ProfileID) * FromIndex)
    End Function

    Public Function GetProfileString(ProfileID As Integer, FromIndex As Integer, ToIndex As Integer) As String
        ' Returns samples from FromIndex up to but excluding ToIndex, with both clamped the same
        ' way; ToIndex below FromIndex gives a negative length and Substring throws. For channel
        ' 2, FromIndex 3 and ToIndex 5 return the 22 characters at 0-based offsets 33 to 54.
        If FromIndex > Me.ProfilePoints(ProfileID) Then FromIndex = Me.ProfilePoints(ProfileID)
        If FromIndex < 0 Then FromIndex = 0
        If ToIndex > Me.ProfilePoints(ProfileID) Then ToIndex = Me.ProfilePoints(ProfileID)
        If ToIndex < 0 Then ToIndex = 0
        Return Me(ProfileID).Substring(Me.BlockLength(ProfileID) * FromIndex, (ToIndex - FromIndex) * Me.BlockLength(ProfileID))
    End Function

    ''' <summary>
    ''' Appends one zero block per cached channel 1 sample to the given channel, so a newly created
    ''' channel matches channel 1's length; the blocks are added to whatever the string already
    ''' holds. All cached counts are refreshed afterwards.
    ''' </summary>
    Public Sub CreateEmptyProfile(ProfileID As Integer)
        Dim i As Integer
        Select Case ProfileID
            Case 1
                For i = 1 To m_ProfilePoints1
                    Me.Append1()
                Next
            Case 2
                For i = 1 To m_ProfilePoints1
                    Me.Append2()
                Next
            Case 3
                For i = 1 To m_ProfilePoints1
                    Me.Append3()
                Next
            Case 4
                For i = 1 To m_ProfilePoints1
                    Me.Append4()
                Next
            Case 5
                For i = 1 To m_ProfilePoints1
                    Me.Append5()
                Next
        End Select
        CalcProfilePoints()
    End Sub

    Public Sub CreateEmptyProfile1(Divetime As Integer)
        ' Divetime is in minutes, so 45 minutes at a 10 second interval give 45 * 60 / 10 = 270
        ' blocks; the interval must be set first.
        m_ProfilePoints1 = CInt(Divetime * 60 / m_Interval)
        CreateEmptyProfile(1)
    End Sub

    Public Sub CopyToClipboard()
        ' Writes a single line made of a fixed prefix, the interval and the five channel strings,
        ' colon-separated into seven fields; strings built by the append methods contain no
        ' colons, so the line splits back cleanly.
        System.Windows.Clipboard.SetText("AlrevoProfile:" & m_Interval & ":" & m_ProfileString1 & ":" & m_ProfileString2 & ":" & m_ProfileString3 & ":" & m_ProfileString4 & ":" & m_ProfileString5)
    End Sub

    Public Sub PasteFromClipboard()
        PasteFromClipboard(ePastePosition.Append, True, True, True, True, True)
    End Sub

    Public Sub PasteFromClipboard(Position As ePastePosition)
        PasteFromClipboard(Position, True, True, True, True, True)
    End Sub

    Public Sub PasteFromClipboard(Position As ePastePosition,
                                  Profile1 As Boolean, Profile2 As Boolean,
                                  Profile3 As Boolean, Profile4 As Boolean,
                                  Profile5 As Boolean)
        Dim ClipbrdText As String = System.Windows.Clipboard.GetText

        ' Only text with the expected prefix and exactly seven fields is accepted; anything else
        ' leaves the profile unchanged. The pasted interval replaces the current one even for
        ' channels not pasted, and CalcValues runs afterwards.
        If ClipbrdText.StartsWith("AlrevoProfile:") Then
            Dim FieldArr() As String = ClipbrdText.Split(":")
            If FieldArr.Length = 7 Then
                m_Interval = CInt(FieldArr(1))
                Select Case Position
                    ' Channels whose flag is False stay as they are, so pasting only some channels
                    ' can leave channels with different sample counts.
                    Case ePastePosition.Append
                        If Profile1 Then m_ProfileString1 &= FieldArr(2)
                        If Profile2 Then m_ProfileString2 &= FieldArr(3)
                        If Profile3 Then m_ProfileString3 &= FieldArr(4)
                        If Profile4 Then m_ProfileString4 &= FieldArr(5)
                        If Profile5 Then m_ProfileString5 &= FieldArr(6)
                    Case ePastePosition.InsertBefore
                        If Profile1 Then m_ProfileString1 = FieldArr(2) & m_ProfileString1
                        If Profile2 Then m_ProfileString2 = FieldArr(3) & m_ProfileString2
                        If Profile3 Then m_ProfileString3 = FieldArr(4) & m_ProfileString3
                        If Profile4 Then m_ProfileString4 = FieldArr(5) & m_ProfileString4
                        If Profile5 Then m_ProfileString5 = FieldArr(6) & m_ProfileString5
                    Case ePastePosition.Overwrite
                        If Profile1 Then m_ProfileString1 = FieldArr(2)
                        If Profile2 Then m_ProfileString2 = FieldArr(3)
                        If Profile3 Then m_ProfileString3 = FieldArr(4)
                        If Profile4 Then m_ProfileString4 = FieldArr(5)
                        If Profile5 Then m_ProfileString5 = FieldArr(6)
                End Select
                CalcValues()
            End If
        End If
    End Sub

    ''' <summary>
    ''' True when the clipboard carries the expected prefix and a non-empty field for the channel;
    ''' field 2 holds channel 1, so channel N is field N + 1. Every other case falls through to the
    ''' default False.
    ''' </summary>
    Public Function ClipboardContains(ProfileID As Integer) As Boolean
        Dim ClipbrdText As String = System.Windows.Clipboard.GetText

        If ClipbrdText.StartsWith("AlrevoProfile:") Then
            Dim FieldArr() As String = ClipbrdText.Split(":")
            Select Case ProfileID
                Case 1
                    If FieldArr.Length >= 3 AndAlso Not FieldArr(2) = "" Then Return True
                Case 2
                    If FieldArr.Length >= 4 AndAlso Not FieldArr(3) = "" Then Return True
                Case 3
                    If FieldArr.Length >= 5 AndAlso Not FieldArr(4) = "" Then Return True
                Case 4
                    If FieldArr.Length >= 6 AndAlso Not FieldArr(5) = "" Then Return True
                Case 5
                    If FieldArr.Length >= 7 AndAlso Not FieldArr(6) = "" Then Return True
            End Select
        End If
    End Function

    Public Sub ImportFromCSV(File As String)
        ' Reads a semicolon-separated file into a table indexed by column first and row second,
        ' and rows from 1 onwards become samples. Channel 1 is cleared before parsing, and any
        ' exception is shown in a message box, so rows appended before a failure remain.
        Dim CSV As New Alrevo.Import.CSV(File)
        Try
            Dim Output(,) As String = CSV.CSVQuickParse(";")
            Dim i As Integer
            Dim TempString As String

            ' Profile1 Clear
            Me.m_ProfileString1 = ""
            ReDim Me.m_ProfileArr1(Me.m_BlockLength1 - 1, 0)

            ' Calc Interval
            TempString = Output(0, 1)
            ' The first data row's time column gives the interval; a two-part time such as "00:10"
            ' gets an hours field prefixed to become "00:00:10", which TimeSpan.Parse reads as 10
            ' seconds.
            If TempString.Split(":").Length = 2 Then TempString = "00:" & TempString
            Me.m_Interval = TimeSpan.Parse(TempString).TotalSeconds

            ' Profile 1
            For i = 1 To Output.GetLength(1) - 1
                ' Columns 2 to 6 are joined into the five flag characters, and anything other than
                ' exactly five characters becomes "00000". Column 1 is the depth, passed through
                ' Converter.Format.ToComma before Append1 stores it in hundredths.
                TempString = Output(2, i) & Output(3, i) & Output(4, i) & Output(5, i) & Output(6, i)
                If TempString.Length <> 5 Then TempString = "00000"
                Me.Append1(Converter.Format.ToComma(Output(1, i)), TempString)
            Next
            ' Refreshes counts and statistics for the imported samples.
            Me.CalcValues()
        Catch ex As Exception
            System.Windows.MessageBox.Show(ex.Message, "Import CSV", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)

        End Try

    End Sub

    Public Function CalculateInterval(Divetime As Integer) As Integer
        ' Infers the interval from channel 1's length and a dive time in minutes.
        Return CalculateInterval(m_ProfileString1, Divetime)
    End Function

    Public Shared Function CalculateInterval(Profilestring1 As String, Divetime As Integer) As Integer
        Dim Points As Double

        ' The 12 used below is channel 1's block width, and the interval is rounded up. For
        ' example, 360 blocks over 60 minutes give 3600 / 360 = 10 seconds, while 350 blocks give
        ' 10.29, returned as 11. An empty string returns 0.
        If Profilestring1.Length = 0 Then Return 0
        Points = Profilestring1.Length / 12.0#
        Points = (Divetime * 60) / Points
        Return CInt(Math.Ceiling(Points))
    End Function

End Class
End Namespace
