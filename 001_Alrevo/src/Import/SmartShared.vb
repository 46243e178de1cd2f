' Converts raw byte buffers from several dive-computer families into Logbook.Dive headers and
' Logbook.ProfileBuilder sample series. Each Header* function reads fixed offsets with
' BitConverter, scales the values and fills in the date, depth, temperatures, gas, pressures,
' altitude text and computer name. Each Profile* function walks a variable-length stream in which
' the leading binary digits of a byte pick a record kind and how many following bytes it uses. For
' Galileo buffers, GetGalileoType must run first, because its Trimix flag selects offsets in
' HeaderGalileo and the Tank1 layout in ProfileGalileo. The altitude text follows the shared
' Common.UnitFeet setting at call time, and the computer name follows the eBrand passed in.
Namespace Alrevo.Import
Public Class SmartShared
    ''' <summary>
    ''' Result of GetGalileoType, holding a model name taken from header byte 43 (or from an
    ''' override signature) and a Trimix flag; a default instance has GalileoName = Sol (the first
    ''' member, 0) and Trimix = False.
    ''' </summary>
    Public Structure GalileoType
        Dim GalileoName As eGalileoName
        Dim Trimix As Boolean
    End Structure
    ''' <summary>
    ''' Explicit numeric values let a raw model code be cast straight to the enum; a code not listed
    ''' here has no name, and GetComputername returns an empty string for it.
    ''' </summary>
    Public Enum eSmartType
        Unknown = 0
        SmartPro = 16
        GalileoSol = 17
        AladinNew12 = 18
        AladinNew13 = 19
        SmartCom = 20
        Aladin2G = 21
        SmartTec = 24
        GalileoTrimix = 25
        SmartZ = 28
        Meridian = 32
    End Enum
    ''' <summary>
    ''' Only Subgear changes an outcome: GetComputername swaps in other names for the two Aladin
    ''' codes, Aladin2G and SmartZ, while Uwatec keeps the default names.
    ''' </summary>
    Public Enum eBrand
        Uwatec
        Subgear
    End Enum
    ''' <summary>
    ''' Members count up from 0 (Sol) to 5 (XPH) in declaration order, and GetGalileoType assigns a
    ''' six-digit binary number straight into this enum, so reordering the members changes which
    ''' name each header byte yields.
    ''' </summary>
    Public Enum eGalileoName
        Sol
        Luna
        Terra
        Aladin2G
        Meridian
        XPH
    End Enum

    ''' <summary>
    ''' Altitude class labels indexed 0 to 4; GetAltitude picks from this array or AltitudeImperial
    ''' by index, and the Header* functions spell out the same strings in their own Select Case
    ''' blocks, so wording changes must be made in both places to stay consistent.
    ''' </summary>
    Public Shared ReadOnly AltitudeMetric() As String = {"0m ... 850m", "850m ... 1650m", "1650m ... 2650m", "2650m ... 4000m", ">4000m"}
    Public Shared ReadOnly AltitudeImperial() As String = {"0ft ... 2800ft", "2800ft ... 5400ft", "5400ft ... 8700ft", "8700ft ... 13100ft", ">13100ft"}
    ''' <summary>
    ''' Header lengths in bytes for each model family; the Header* functions read fixed offsets
    ''' inside these sizes, and HeaderGalileo together with GetGalileoType reads no further than
    ''' byte 103 of 152.
    ''' </summary>
    Public Shared ReadOnly HeaderSizeSmartPro As Integer = 92
    Public Shared ReadOnly HeaderSizeSmartCom As Integer = 100
    Public Shared ReadOnly HeaderSizeSmartTecZ As Integer = 132
    Public Shared ReadOnly HeaderSizeAladin12 As Integer = 60
    Public Shared ReadOnly HeaderSizeAladinP12 As Integer = 108
    Public Shared ReadOnly HeaderSizeAladin13 As Integer = 68
    Public Shared ReadOnly HeaderSizeAladinP13 As Integer = 116
    Public Shared ReadOnly HeaderSizeGalileo As Integer = 152
    ''' <summary>
    ''' Copied into Dive.ProfileInt by every Header* function in this class.
    ''' </summary>
    Public Shared ReadOnly SmartProfileInt As Integer = 4

    ''' <summary>
    ''' Maps a model code to a display name with a Select Case; Subgear branding changes only the
    ''' Aladin 12 and 13, Aladin2G and SmartZ codes, both Galileo codes collapse to "Galileo SOL",
    ''' and unknown or unlisted codes return "" instead of throwing.
    ''' </summary>
    Public Shared Function GetComputername(ByVal CompType As eSmartType, ByVal Brand As eBrand) As String
        Select Case CompType
            Case eSmartType.SmartPro
                Return "Smart PRO"
            Case eSmartType.GalileoSol, eSmartType.GalileoTrimix
                Return "Galileo SOL"
            Case eSmartType.AladinNew12
                If Brand = eBrand.Subgear Then
                    Return "XP10"
                End If
                Return "Aladin"
            Case eSmartType.AladinNew13
                If Brand = eBrand.Subgear Then
                    Return "XP10"
                End If
                Return "Aladin"
            Case eSmartType.SmartCom
                Return "Smart COM"
            Case eSmartType.Aladin2G
                If Brand = eBrand.Subgear Then
                    Return "XP-H"
                End If
                Return "Aladin 2G"
            Case eSmartType.SmartTec
                Return "Smart TEC"
            Case eSmartType.SmartZ
                If Brand = eBrand.Subgear Then
                    Return "XP Air"
                End If
                Return "Smart Z"
            Case eSmartType.Meridian
                Return "Meridian"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' For GalileoSol, GalileoTrimix and Aladin2G, the name comes from GType.GalileoName and not
    ''' from the brand, so a Subgear Aladin2G is named by its Galileo name; any other code falls
    ''' through to the two-argument overload and GType is ignored.
    ''' </summary>
    Public Shared Function GetComputername(ByVal CompType As eSmartType, ByVal Brand As eBrand, ByVal GType As GalileoType) As String
        Select Case CompType
            Case eSmartType.GalileoSol, eSmartType.GalileoTrimix, eSmartType.Aladin2G
                Select Case GType.GalileoName
                    Case eGalileoName.Sol
                        Return "Galileo SOL"
                    Case eGalileoName.Luna
                        Return "Galileo Luna"
                    Case eGalileoName.Terra
                        Return "Galileo Terra"
                    Case eGalileoName.Aladin2G
                        Return "Aladin 2G"
                    Case eGalileoName.Meridian
                        Return "Meridian"
                    Case eGalileoName.XPH
                        Return "XP-H"
                    Case Else
                        ' Reached for the values 6 to 63, which GetGalileoType can store from six
                        ' digits but which have no enum member.
                        Return "Galileo"
                End Select
            Case Else
                Return GetComputername(CompType, Brand)
        End Select
    End Function
    ''' <summary>
    ''' Bounds-checked lookup: a negative or out-of-range ID returns "" instead of raising, so ID 5
    ''' or -1 gives an empty string, while ID 2 gives "1650m ... 2650m" or "5400ft ... 8700ft"
    ''' depending on UnitFeet.
    ''' </summary>
    Public Shared Function GetAltitude(ByVal ID As Integer, ByVal UnitFeet As Boolean) As String
        If Not UnitFeet Then
            If ID >= 0 AndAlso ID < AltitudeMetric.Length Then
                Return AltitudeMetric(ID)
            End If
        Else
            If ID >= 0 AndAlso ID < AltitudeImperial.Length Then
                Return AltitudeImperial(ID)
            End If
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Reads model and gas mode from header byte 43, whose binary digit string is split so that the
    ''' six rightmost digits give the name index and the two leftmost give the mode. For example,
    ''' leftmost "10" gives 2 and sets Trimix, and rightmost "000011" gives 3, which is Aladin2G.
    ''' The buffer must hold at least 44 bytes, or indexing byte 43 throws.
    ''' </summary>
    Public Shared Function GetGalileoType(ByVal BinData() As Byte) As GalileoType
        Dim R As New GalileoType
        Dim _Bin As String = Alrevo.Converter.Binary.DezToBin(BinData(43))
        R.GalileoName = Alrevo.Converter.Binary.BinToDez(Right(_Bin, 6))

        ' When present, a four-byte signed value at offset 100 overrides the name from byte 43 for
        ' the four listed signatures, and any other value leaves the name unchanged; the Length >
        ' 104 test keeps the read of bytes 100 to 103 inside the buffer.
        If BinData.Length > 104 Then
            Select Case System.BitConverter.ToInt32(BinData, 100)
                Case -1133543426
                    R.GalileoName = eGalileoName.XPH
                Case -1107329025
                    R.GalileoName = eGalileoName.Sol
                Case 1030717438
                    R.GalileoName = eGalileoName.Aladin2G
                Case 1040154623
                    R.GalileoName = eGalileoName.Terra
            End Select
        End If

        ' Only the value 2 sets Trimix; the two-digit values 0, 1 and 3 all leave it False.
        If Alrevo.Converter.Binary.BinToDez(Left(_Bin, 2)) = 2 Then
            R.Trimix = True
        Else
            R.Trimix = False
        End If
        Return R
    End Function
    ''' <summary>
    ''' Builds a Dive from a Smart TEC / Smart Z header by reading fixed offsets: a half-second
    ''' counter at 8 counted from 2000-01-01, depth at 18 in hundredths, water temperature at 22 in
    ''' signed tenths, surface interval at 24 in minutes, and gas and pressure triples from 28 to 62
    ''' for the main gas and two extra tanks. Only TimeCorrection shifts the date, with no zone
    ''' byte. The name is always looked up for the SmartZ code, so this function never yields "Smart
    ''' TEC".
    ''' </summary>
    Public Shared Function HeaderSmartTecZ(ByVal BinData() As Byte, ByVal TimeCorrection As TimeSpan, ByVal Brand As eBrand) As Logbook.Dive
        Dim R As New Logbook.Dive
        Dim DefaultDate As New DateTime(Year:=2000, Month:=1, Day:=1)

        Dim Tank1 As New Alrevo.Logbook.Tank(1)
        Dim Tank2 As New Alrevo.Logbook.Tank(2)


        ' Worked value: a counter of 172800 / 2 = 86400 s is one day, so Divedate is 2000-01-02
        ' 00:00 plus TimeCorrection; the `/` produces a Double, so an odd counter adds half a
        ' second.
        R.Divedate = DefaultDate.AddSeconds(BitConverter.ToUInt32(BinData, 8) / 2).Add(TimeCorrection)
        R.Entrytime = R.Divedate
        ' A raw depth of 1234 becomes 12.34; the temperature is a signed Int16, so a raw 0xFF38
        ' (-200) becomes -20.0.
        R.Depth = BitConverter.ToUInt16(BinData, 18) / 100
        R.Divetime = BitConverter.ToUInt16(BinData, 20)
        R.Watertemp = BitConverter.ToInt16(BinData, 22) / 10

        Dim Intervall As TimeSpan
        ' The interval is stored in whole minutes, and any non-zero value marks the dive as
        ' repetitive, while 0 leaves Rep at its default.
        Intervall = TimeSpan.FromMinutes(BitConverter.ToUInt16(BinData, 24))
        R.Surfint = Alrevo.Converter.Format.ToSurfaceInterval(Intervall)
        If Intervall.Ticks > 0 Then
            R.Rep = True
        End If

        ' O2 values are stored as raw 16-bit integers without scaling, unlike the pressures that
        ' follow.
        R.O2 = BitConverter.ToUInt16(BinData, 28)
        Tank1.O2 = BitConverter.ToUInt16(BinData, 30)
        Tank2.O2 = BitConverter.ToUInt16(BinData, 32)
        ' Pressures are fixed point with 7 fraction bits, so a raw 25600 / 128 = 200; the MaxPPO2
        ' fields below are in thousandths, so 1400 becomes 1.4.
        R.PresS = BitConverter.ToUInt16(BinData, 34) / 128
        R.PresE = BitConverter.ToUInt16(BinData, 36) / 128
        Tank1.PresS = BitConverter.ToUInt16(BinData, 38) / 128
        Tank1.PresE = BitConverter.ToUInt16(BinData, 40) / 128
        Tank2.PresS = BitConverter.ToUInt16(BinData, 42) / 128
        Tank2.PresE = BitConverter.ToUInt16(BinData, 44) / 128

        R.MaxPPO2 = BitConverter.ToUInt16(BinData, 58) / 1000
        Tank1.MaxPPO2 = BitConverter.ToUInt16(BinData, 60) / 1000
        Tank2.MaxPPO2 = BitConverter.ToUInt16(BinData, 62) / 1000

        ' Both extra tanks are always added, even when all their raw fields are zero.
        R.TankList.Add(Tank1)
        R.TankList.Add(Tank2)

        Dim i As Integer
        ' Here the altitude class is a 16-bit value, and anything outside 0 to 4 gives an empty
        ' string; the label set is chosen by Common.UnitFeet at import time, so the stored text
        ' does not follow a later change of units.
        i = BitConverter.ToUInt16(BinData, 56)
        If Not Common.UnitFeet Then
            Select Case i
                Case 0
                    R.Altitude = "0m ... 850m"
                Case 1
                    R.Altitude = "850m ... 1650m"
                Case 2
                    R.Altitude = "1650m ... 2650m"
                Case 3
                    R.Altitude = "2650m ... 4000m"
                Case 4
                    R.Altitude = ">4000m"
                Case Else
                    R.Altitude = ""
            End Select
        Else
            Select Case i
                Case 0
                    R.Altitude = "0ft ... 2800ft"
                Case 1
                    R.Altitude = "2800ft ... 5400ft"
                Case 2
                    R.Altitude = "5400ft ... 8700ft"
                Case 3
                    R.Altitude = "8700ft ... 13100ft"
                Case 4
                    R.Altitude = ">13100ft"
                Case Else
                    R.Altitude = ""
            End Select
        End If
        R.ProfileInt = SmartProfileInt
        R.Computer = GetComputername(eSmartType.SmartZ, Brand)
        Return R
    End Function
    ''' <summary>
    ''' Same date, depth, time and temperature offsets as HeaderSmartTecZ, but O2 sits at 24, the
    ''' surface interval at 26, the altitude class at 30 and MaxPPO2 at 32; no tank pressures and no
    ''' extra tanks are read.
    ''' </summary>
    Public Shared Function HeaderSmartPro(ByVal BinData() As Byte, ByVal TimeCorrection As TimeSpan, ByVal Brand As eBrand) As Logbook.Dive
        ' Function for Smart PRO
        Dim R As New Logbook.Dive
        Dim DefaultDate As New DateTime(Year:=2000, Month:=1, Day:=1)
        R.Divedate = DefaultDate.AddSeconds(BitConverter.ToUInt32(BinData, 8) / 2).Add(TimeCorrection)
        R.Entrytime = R.Divedate
        R.Depth = BitConverter.ToUInt16(BinData, 18) / 100
        R.Divetime = BitConverter.ToUInt16(BinData, 20)
        R.Watertemp = BitConverter.ToInt16(BinData, 22) / 10

        R.O2 = BitConverter.ToUInt16(BinData, 24)
        R.MaxPPO2 = BitConverter.ToUInt16(BinData, 32) / 1000

        Dim Intervall As TimeSpan
        Intervall = TimeSpan.FromMinutes(BitConverter.ToUInt16(BinData, 26))
        R.Surfint = Alrevo.Converter.Format.ToSurfaceInterval(Intervall)
        If Intervall.Ticks > 0 Then
            R.Rep = True
        End If

        Dim i As Integer
        ' The altitude class is a 16-bit field at offset 30, between the interval and MaxPPO2
        ' fields.
        i = BitConverter.ToUInt16(BinData, 30)
        If Not Common.UnitFeet Then
            Select Case i
                Case 0
                    R.Altitude = "0m ... 850m"
                Case 1
                    R.Altitude = "850m ... 1650m"
                Case 2
                    R.Altitude = "1650m ... 2650m"
                Case 3
                    R.Altitude = "2650m ... 4000m"
                Case 4
                    R.Altitude = ">4000m"
                Case Else
                    R.Altitude = ""
            End Select
        Else
            Select Case i
                Case 0
                    R.Altitude = "0ft ... 2800ft"
                Case 1
                    R.Altitude = "2800ft ... 5400ft"
                Case 2
                    R.Altitude = "5400ft ... 8700ft"
                Case 3
                    R.Altitude = "8700ft ... 13100ft"
                Case 4
                    R.Altitude = ">13100ft"
                Case Else
                    R.Altitude = ""
            End Select
        End If

        R.ProfileInt = SmartProfileInt
        R.Computer = GetComputername(eSmartType.SmartPro, Brand)
        Return R
    End Function
    ''' <summary>
    ''' Shares its first fields with HeaderSmartPro but adds start and end pressure at 30 and 32,
    ''' moves the altitude class to 42 and MaxPPO2 to 44, and adds nothing to TankList.
    ''' </summary>
    Public Shared Function HeaderSmartCom(ByVal BinData() As Byte, ByVal TimeCorrection As TimeSpan, ByVal Brand As eBrand) As Logbook.Dive
        Dim R As New Logbook.Dive
        Dim DefaultDate As New DateTime(Year:=2000, Month:=1, Day:=1)
        R.Divedate = DefaultDate.AddSeconds(BitConverter.ToUInt32(BinData, 8) / 2).Add(TimeCorrection)
        R.Entrytime = R.Divedate
        R.Depth = BitConverter.ToUInt16(BinData, 18) / 100
        R.Divetime = BitConverter.ToUInt16(BinData, 20)
        R.Watertemp = BitConverter.ToInt16(BinData, 22) / 10

        R.O2 = BitConverter.ToUInt16(BinData, 24)
        R.MaxPPO2 = BitConverter.ToUInt16(BinData, 44) / 1000

        Dim Intervall As TimeSpan
        Intervall = TimeSpan.FromMinutes(BitConverter.ToUInt16(BinData, 26))
        R.Surfint = Alrevo.Converter.Format.ToSurfaceInterval(Intervall)
        If Intervall.Ticks > 0 Then
            R.Rep = True
        End If
        ' Pressures are in 1/128 units, as in HeaderSmartTecZ, so a raw 25600 gives 200.
        R.PresS = BitConverter.ToUInt16(BinData, 30) / 128
        R.PresE = BitConverter.ToUInt16(BinData, 32) / 128
        Dim i As Integer
        i = BitConverter.ToUInt16(BinData, 42)
        If Not Common.UnitFeet Then
            Select Case i
                Case 0
                    R.Altitude = "0m ... 850m"
                Case 1
                    R.Altitude = "850m ... 1650m"
                Case 2
                    R.Altitude = "1650m ... 2650m"
                Case 3
                    R.Altitude = "2650m ... 4000m"
                Case 4
                    R.Altitude = ">4000m"
                Case Else
                    R.Altitude = ""
            End Select
        Else
            Select Case i
                Case 0
                    R.Altitude = "0ft ... 2800ft"
                Case 1
                    R.Altitude = "2800ft ... 5400ft"
                Case 2
                    R.Altitude = "5400ft ... 8700ft"
                Case 3
                    R.Altitude = "8700ft ... 13100ft"
                Case 4
                    R.Altitude = ">13100ft"
                Case Else
                    R.Altitude = ""
            End Select
        End If
        R.ProfileInt = SmartProfileInt
        R.Computer = GetComputername(eSmartType.SmartCom, Brand)
        Return R
    End Function
    ''' <summary>
    ''' Unlike the Smart headers, the date is shifted by a time-zone byte and by the importing
    ''' machine's current UTC offset, and depth, time, temperatures and interval sit at 22, 26,
    ''' 30/32 and 38. The g argument decides the gas layout: trimix headers take the water flag from
    ''' byte 70 and read no gas or tank fields, while others take it from byte 94 and read the main
    ''' gas and two tanks from offsets 44 to 71. The name is derived again from BinData through
    ''' GetGalileoType, independent of g.
    ''' </summary>
    Public Shared Function HeaderGalileo(ByVal BinData() As Byte, ByVal TimeCorrection As TimeSpan, ByVal Brand As eBrand, g As GalileoType) As Logbook.Dive
        ' Function for Galileo Sol
        Dim R As New Logbook.Dive
        Dim DefaultDate As New DateTime(Year:=2000, Month:=1, Day:=1)
        Dim _intZone As Integer
        Dim _WaterType As String
        Dim _intervall As TimeSpan
        Dim Tank1 As New Alrevo.Logbook.Tank(1)
        Dim Tank2 As New Alrevo.Logbook.Tank(2)
        ' Byte 16 is a signed count of quarter hours, so a value of 4 gives 60 minutes.
        _intZone = Alrevo.Converter.Binary.ByteToSByte(BinData(16)) * 15
        ' The daylight test and its delta use the clock at import time, not the dive date, so the
        ' same buffer can get a different Divedate depending on the season in which it is
        ' imported.
        If TimeZone.CurrentTimeZone.IsDaylightSavingTime(DateTime.Now) Then
            'winter time to summer time +1h 
            _intZone = _intZone + TimeZone.CurrentTimeZone.GetDaylightChanges(DateTime.Now.Year).Delta.TotalMinutes
        End If
        ' Worked value on a UTC+1 machine outside daylight time, with byte 16 = 4: the zone byte
        ' adds 60 minutes and UtcNow - Now adds -60 minutes, so the two cancel and Divedate equals
        ' the counter date plus TimeCorrection.
        R.Divedate = DefaultDate.AddSeconds(BitConverter.ToUInt32(BinData, 8) / 2).Add(TimeCorrection).AddMinutes(_intZone).Add(DateTime.UtcNow.Subtract(DateTime.Now))
        R.Entrytime = R.Divedate
        R.Depth = BitConverter.ToUInt16(BinData, 22) / 100
        R.Divetime = BitConverter.ToUInt16(BinData, 26)
        R.Watertemp = BitConverter.ToInt16(BinData, 30) / 10
        R.Airtemp = BitConverter.ToInt16(BinData, 32) / 10

        _intervall = TimeSpan.FromMinutes(BitConverter.ToUInt16(BinData, 38))
        R.Surfint = Alrevo.Converter.Format.ToSurfaceInterval(_intervall)
        If _intervall.Ticks > 0 Then
            R.Rep = True
        End If

        Dim i As Integer
        ' Here the altitude class is a single byte at 42, not a 16-bit field.
        i = BinData(42)
        If Not Common.UnitFeet Then
            Select Case i
                Case 0
                    R.Altitude = "0m ... 850m"
                Case 1
                    R.Altitude = "850m ... 1650m"
                Case 2
                    R.Altitude = "1650m ... 2650m"
                Case 3
                    R.Altitude = "2650m ... 4000m"
                Case 4
                    R.Altitude = ">4000m"
                Case Else
                    R.Altitude = ""
            End Select
        Else
            Select Case i
                Case 0
                    R.Altitude = "0ft ... 2800ft"
                Case 1
                    R.Altitude = "2800ft ... 5400ft"
                Case 2
                    R.Altitude = "5400ft ... 8700ft"
                Case 3
                    R.Altitude = "8700ft ... 13100ft"
                Case 4
                    R.Altitude = ">13100ft"
                Case Else
                    R.Altitude = ""
            End Select
        End If
        R.ProfileInt = SmartProfileInt

        ' The name comes from a fresh GetGalileoType call on this buffer, not from the g
        ' parameter.
        R.Computer = GetComputername(eSmartType.GalileoSol, Brand, GetGalileoType(BinData))

        ' Trimix headers keep the water flag byte at 70 and the others at 94.
        If g.Trimix = True Then
            _WaterType = Alrevo.Converter.Binary.DezToBin(BinData(70))
        Else
            _WaterType = Alrevo.Converter.Binary.DezToBin(BinData(94))
        End If

        ' The fourth character of the digit string is the flag: when it reads true, Water is 1 and
        ' the stored depth is divided by 1.025, so 20.5 becomes 20.0; otherwise Water is 2 and the
        ' depth stays as read.
        If Alrevo.Converter.Format.ToBoolean(_WaterType.Substring(3, 1)) Then
            R.Water = 1
            R.Depth = R.Depth / 1.025
        Else
            R.Water = 2
        End If

        ' Non-trimix headers store the main gas and two tanks as consecutive groups: O2 at 44-48,
        ' end pressure at 50-54 before start pressure at 56-60, and MaxPPO2 at 66-70. Trimix
        ' headers add no tanks here; in this file, their tank entries come only from the 11111011
        ' blocks parsed by ProfileGalileo.
        If g.Trimix = False Then
            R.O2 = BitConverter.ToUInt16(BinData, 44)
            Tank1.O2 = BitConverter.ToUInt16(BinData, 46)
            Tank2.O2 = BitConverter.ToUInt16(BinData, 48)
            R.PresE = BitConverter.ToUInt16(BinData, 50) / 128
            Tank1.PresE = BitConverter.ToUInt16(BinData, 52) / 128
            Tank2.PresE = BitConverter.ToUInt16(BinData, 54) / 128
            R.PresS = BitConverter.ToUInt16(BinData, 56) / 128
            Tank1.PresS = BitConverter.ToUInt16(BinData, 58) / 128
            Tank2.PresS = BitConverter.ToUInt16(BinData, 60) / 128
            R.MaxPPO2 = BitConverter.ToUInt16(BinData, 66) / 1000
            Tank1.MaxPPO2 = BitConverter.ToUInt16(BinData, 68) / 1000
            Tank2.MaxPPO2 = BitConverter.ToUInt16(BinData, 70) / 1000
            R.TankList.Add(Tank1)
            R.TankList.Add(Tank2)
        End If

        Return R
    End Function
    ''' <summary>
    ''' Uses the same zone and daylight handling as HeaderGalileo, then reads depth at 22, time at
    ''' 24, water and air temperature at 26 and 28, O2 at 30, interval at 34, the altitude class at
    ''' 38 and MaxPPO2 at 40; no pressures, tanks or water flag are read.
    ''' </summary>
    Public Shared Function HeaderAladinNew12(ByVal BinData() As Byte, ByVal TimeCorrection As TimeSpan, ByVal Brand As eBrand) As Logbook.Dive
        Dim R As New Logbook.Dive
        Dim DefaultDate As New DateTime(Year:=2000, Month:=1, Day:=1)
        Dim intZone As Integer

        intZone = Alrevo.Converter.Binary.ByteToSByte(BinData(16)) * 15
        If TimeZone.CurrentTimeZone.IsDaylightSavingTime(DateTime.Now) Then
            'winter time to summer time +1h 
            intZone = intZone + TimeZone.CurrentTimeZone.GetDaylightChanges(DateTime.Now.Year).Delta.TotalMinutes
        End If
        ' Same composition as in HeaderGalileo: the counter date, then TimeCorrection, then the
        ' zone minutes, then the machine's current local-to-UTC shift.
        R.Divedate = DefaultDate.AddSeconds(BitConverter.ToUInt32(BinData, 8) / 2).Add(TimeCorrection).AddMinutes(intZone).Add(DateTime.UtcNow.Subtract(DateTime.Now))
        R.Entrytime = R.Divedate
        R.Depth = BitConverter.ToUInt16(BinData, 22) / 100
        R.Divetime = BitConverter.ToUInt16(BinData, 24)
        R.Watertemp = BitConverter.ToInt16(BinData, 26) / 10
        R.Airtemp = BitConverter.ToInt16(BinData, 28) / 10
        R.O2 = BitConverter.ToUInt16(BinData, 30)
        R.MaxPPO2 = BitConverter.ToUInt16(BinData, 40) / 1000

        Dim Intervall As TimeSpan
        Intervall = TimeSpan.FromMinutes(BitConverter.ToUInt16(BinData, 34))
        R.Surfint = Alrevo.Converter.Format.ToSurfaceInterval(Intervall)
        If Intervall.Ticks > 0 Then
            R.Rep = True
        End If

        Dim i As Integer
        i = BitConverter.ToUInt16(BinData, 38)
        If Not Common.UnitFeet Then
            Select Case i
                Case 0
                    R.Altitude = "0m ... 850m"
                Case 1
                    R.Altitude = "850m ... 1650m"
                Case 2
                    R.Altitude = "1650m ... 2650m"
                Case 3
                    R.Altitude = "2650m ... 4000m"
                Case 4
                    R.Altitude = ">4000m"
                Case Else
                    R.Altitude = ""
            End Select
        Else
            Select Case i
                Case 0
                    R.Altitude = "0ft ... 2800ft"
                Case 1
                    R.Altitude = "2800ft ... 5400ft"
                Case 2
                    R.Altitude = "5400ft ... 8700ft"
                Case 3
                    R.Altitude = "8700ft ... 13100ft"
                Case 4
                    R.Altitude = ">13100ft"
                Case Else
                    R.Altitude = ""
            End Select
        End If
        R.ProfileInt = SmartProfileInt
        R.Computer = GetComputername(eSmartType.AladinNew12, Brand)
        Return R
    End Function
    ''' <summary>
    ''' Compared with HeaderAladinNew12, most fields move by a few bytes, the O2 values become
    ''' single bytes, two extra tanks are always added, and a flag in byte 62 can rescale the depth.
    ''' </summary>
    Public Shared Function HeaderAladinNew13(ByVal BinData() As Byte, ByVal TimeCorrection As TimeSpan, ByVal Brand As eBrand) As Logbook.Dive
        Dim R As New Logbook.Dive
        Dim DefaultDate As New DateTime(Year:=2000, Month:=1, Day:=1)
        Dim i As Integer
        Dim _Intervall As TimeSpan
        Dim Tank1 As New Alrevo.Logbook.Tank(1)
        Dim Tank2 As New Alrevo.Logbook.Tank(2)
        Dim intZone As Integer
        intZone = Alrevo.Converter.Binary.ByteToSByte(BinData(16)) * 15
        If TimeZone.CurrentTimeZone.IsDaylightSavingTime(DateTime.Now) Then
            'winter time to summer time +1h 
            intZone = intZone + TimeZone.CurrentTimeZone.GetDaylightChanges(DateTime.Now.Year).Delta.TotalMinutes
        End If
        R.Divedate = DefaultDate.AddSeconds(BitConverter.ToUInt32(BinData, 8) / 2).Add(TimeCorrection).AddMinutes(intZone).Add(DateTime.UtcNow.Subtract(DateTime.Now))

        R.Entrytime = R.Divedate
        R.Depth = BitConverter.ToUInt16(BinData, 22) / 100
        ' Same flag test as in HeaderGalileo, but on byte 62; it only divides the depth by 1.025
        ' and never sets Water.
        If Alrevo.Converter.Format.ToBoolean(Alrevo.Converter.Binary.DezToBin(BinData(62)).Substring(3, 1)) Then
            R.Depth = R.Depth / 1.025
        End If
        R.Divetime = BitConverter.ToUInt16(BinData, 26)
        R.Watertemp = BitConverter.ToInt16(BinData, 30) / 10
        R.Airtemp = BitConverter.ToInt16(BinData, 32) / 10

        ' The O2 values are single bytes at 34, 36 and 38, and the bytes between them are not
        ' read.
        R.O2 = BinData(34)
        Tank1.O2 = BinData(36)
        Tank2.O2 = BinData(38)
        R.MaxPPO2 = BitConverter.ToUInt16(BinData, 46) / 1000
        Tank1.MaxPPO2 = BitConverter.ToUInt16(BinData, 48) / 1000
        Tank2.MaxPPO2 = BitConverter.ToUInt16(BinData, 50) / 1000
        ' The extra tanks get only O2 and MaxPPO2 here; their pressures are left unset.
        R.TankList.Add(Tank1)
        R.TankList.Add(Tank2)

        _Intervall = TimeSpan.FromMinutes(BitConverter.ToUInt16(BinData, 40))
        R.Surfint = Alrevo.Converter.Format.ToSurfaceInterval(_Intervall)
        If _Intervall.Ticks > 0 Then
            R.Rep = True
        End If

        ' The altitude class is a 16-bit field at 44, and the MaxPPO2 fields follow it at 46 to
        ' 50.
        i = BitConverter.ToUInt16(BinData, 44)
        If Not Common.UnitFeet Then
            Select Case i
                Case 0
                    R.Altitude = "0m ... 850m"
                Case 1
                    R.Altitude = "850m ... 1650m"
                Case 2
                    R.Altitude = "1650m ... 2650m"
                Case 3
                    R.Altitude = "2650m ... 4000m"
                Case 4
                    R.Altitude = ">4000m"
                Case Else
                    R.Altitude = ""
            End Select
        Else
            Select Case i
                Case 0
                    R.Altitude = "0ft ... 2800ft"
                Case 1
                    R.Altitude = "2800ft ... 5400ft"
                Case 2
                    R.Altitude = "5400ft ... 8700ft"
                Case 3
                    R.Altitude = "8700ft ... 13100ft"
                Case 4
                    R.Altitude = ">13100ft"
                Case Else
                    R.Altitude = ""
            End Select
        End If
        R.ProfileInt = SmartProfileInt
        R.Computer = GetComputername(eSmartType.AladinNew13, Brand)
        Return R
    End Function
    ''' <summary>
    ''' Each pass reads the byte at _streamPos, plus up to three lookahead bytes, as digit strings.
    ''' The leading digits form a prefix code (0, 10, 110, up to 11111110, and 11111111 followed by
    ''' a second prefix in the next byte), so at most one branch matches, and that branch adds the
    ''' extra bytes it used before the common +1. Depth branches set _Depthstep, which adds the step
    ''' to the running value _sTankPress and emits one sample; the other branches only update the
    ''' state that later samples carry.
    ''' </summary>
    Public Shared Function ProfileSmartTecZ(ByVal BinData() As Byte) As Logbook.ProfileBuilder
        Dim R As New Logbook.ProfileBuilder
        Dim _Count As Long
        Dim _NewSet As Boolean = True
        Dim _Event As String = "0000000"
        ' Bytes
        Dim _bin1, _bin2, _bin3, _bin4 As String
        Dim _streamPos As Long
        Dim _Depth As Single
        Dim _sTankPress As Single, _retTankPress As Single
        ' Dive time starts at 99 and moves by relative steps until an absolute dive-time record
        ' overwrites it.
        Dim _sDiveTime As Long = 99
        Dim _sAirTemp As Single = 0
        Dim _sTank1Press As Single = 0
        Dim _sTank2Press As Single = 0
        Dim _sTank3Press As Single = 0
        ' _sTankNumber (1 to 3) routes pressure deltas, and _sTank (0 to 2) is the same choice as
        ' passed to Append2; both start on the first tank.
        Dim _sTankNumber As Integer = 1
        Dim _sTank As Integer = 0

        _Bin1 = ""
        _Bin2 = ""
        _Bin3 = ""
        _Bin4 = ""
        _streamPos = 0
        _Depth = 0
        _Count = BinData.Length
        If _Count > 0 Then
            Do While _streamPos < _Count
                _Depth = 0
                Dim _Depthstep As Boolean = False
                _bin1 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos))
                ' Lookahead strings are refreshed only while their bytes exist, so near the end of
                ' the buffer they keep the text from an earlier pass, and they stay empty only if
                ' the buffer is that short from the start.
                If _streamPos + 1 < _Count Then
                    _bin2 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos + 1))
                End If
                If _streamPos + 2 < _Count Then
                    _bin3 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos + 2))
                End If
                If _streamPos + 3 < _Count Then
                    _bin4 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos + 3))
                End If

                ' Two-byte record: the seven low digits of this byte are a tank-pressure delta in
                ' quarter units, and the whole next byte is a depth step in 0.02 units (25 gives
                ' 0.5); the extra byte is counted at the end of the branch.
                If Left(_bin1, 1) = "0" Then
                    ' 0 + 7
                    _Depthstep = True
                    _Depth = Alrevo.Converter.Binary.BinToDez(_bin2) * 0.02
                    Dim _dTankPress As Single = Alrevo.Converter.Binary.BinToDez(Right(_bin1, 7)) / 4

                    ' The delta goes to the currently selected tank, is rounded to one decimal and
                    ' is clamped at 0; _sTankNumber is only ever set to 1, 2 or 3, so one case
                    ' always matches.
                    Select Case _sTankNumber
                        Case 1
                            _sTank1Press = Math.Round(_sTank1Press + _dTankPress, 1)
                            If _sTank1Press < 0 Then _sTank1Press = 0
                        Case 2
                            _sTank2Press = Math.Round(_sTank2Press + _dTankPress, 1)
                            If _sTank2Press < 0 Then _sTank2Press = 0
                        Case 3
                            _sTank3Press = Math.Round(_sTank3Press + _dTankPress, 1)
                            If _sTank3Press < 0 Then _sTank3Press = 0
                    End Select

                    _streamPos = _streamPos + 1
                End If
                ' A one-byte dive-time step from the six low digits, rounded to whole units and
                ' clamped at 0; adding 0 to _streamPos marks a record with no extra bytes.
                If Left(_bin1, 2) = "10" Then
                    'Divetime 01+6
                    Dim TimeStep As Single = Alrevo.Converter.Binary.BinToDez(Right(_bin1, 6), True)
                    _sDiveTime = Math.Round(_sDiveTime + TimeStep, 0)
                    If _sDiveTime < 0 Then _sDiveTime = 0

                    _streamPos = _streamPos + 0
                End If
                ' Air temperature delta from five digits divided by 2.5, so a raw 5 gives 2.0.
                If Left(_bin1, 3) = "110" Then
                    'Airtemp + Air temperature 0 + 5
                    Dim TempStep As Single = Alrevo.Converter.Binary.BinToDez(Right(_bin1, 5)) / 2.5
                    _sAirTemp = Math.Round(_sAirTemp + TempStep, 1)
                    If _sAirTemp < 0 Then _sAirTemp = 0
                    _streamPos = _streamPos + 0
                End If
                ' 12-bit tank delta made from the last four digits of this byte and all eight of
                ' the next, so a value of 400 gives 100.
                If Left(_bin1, 4) = "1110" Then
                    'Tank1 (one Byte added)
                    Dim dTankPress As Single = (Alrevo.Converter.Binary.BinToDez(Right(_bin1 & _bin2, 12))) / 4
                    Select Case _sTankNumber
                        Case 1
                            _sTank1Press = Math.Round(_sTank1Press + dTankPress, 1)
                            If _sTank1Press < 0 Then _sTank1Press = 0
                        Case 2
                            _sTank2Press = Math.Round(_sTank2Press + dTankPress, 1)
                            If _sTank2Press < 0 Then _sTank2Press = 0
                        Case 3
                            _sTank3Press = Math.Round(_sTank3Press + dTankPress, 1)
                            If _sTank3Press < 0 Then _sTank3Press = 0
                    End Select
                    _streamPos = _streamPos + 1
                End If
                ' 11-bit depth step from the last three digits of this byte and the next byte, so
                ' 1000 * 0.02 = 20.
                If Left(_bin1, 5) = "11110" Then
                    'Depth change (one Byte added)
                    _Depthstep = True
                    _Depth = Alrevo.Converter.Binary.BinToDez(Right(_bin1 & _bin2, 11)) * 0.02
                    _streamPos = _streamPos + 1
                End If
                If Left(_bin1, 6) = "111110" Then
                    'Airtemp + Air temperature (one Byte added)
                    Dim TempStep As Single = (Alrevo.Converter.Binary.BinToDez(Right(_bin1 & _bin2, 10))) / 2.5
                    _sAirTemp = Math.Round(_sAirTemp + TempStep, 1)
                    If _sAirTemp < 0 Then _sAirTemp = 0
                    _streamPos = _streamPos + 1
                End If
                ' The seven-character event string is built from digits 7 and 6 of the next byte,
                ' so "00000110" gives "0010100"; it stays attached to every later sample until
                ' another event record replaces it.
                If Left(_bin1, 7) = "1111110" Then
                    _Event = "00" & Mid(_bin2, 7, 1) & "0" & Mid(_bin2, 6, 1) & "00"
                    _streamPos = _streamPos + 1
                End If
                ' Repeat record: the next byte is a count, and the current state is appended that
                ' many times with no depth change, so 3 appends three identical samples and 0
                ' appends nothing.
                If Left(_bin1, 8) = "11111110" Then
                    Dim _rep As Integer = Alrevo.Converter.Binary.BinToDez(_bin2)
                    For i As Integer = 1 To _rep
                        R.Append1(_sTankPress, _Event)
                        R.Append2(_sAirTemp, _sTank1Press, _sTank, CInt(_sDiveTime))
                        R.Append3(_sTank2Press, _sTank3Press, 0, 0)
                    Next
                    _streamPos = _streamPos + 1
                End If
                ' Four-byte absolute depth: the first one only sets _retTankPress as a baseline
                ' and emits nothing, and later ones add (value * 0.02 - baseline) to the running
                ' value, so a baseline of 1.0 and a value of 300 add 5.0.
                If _bin1 = "11111111" And Left(_bin2, 1) = "0" Then
                    ' Diveprofil 16 bit - data
                    If Not _NewSet Then
                        _Depthstep = True
                        _Depth = (Alrevo.Converter.Binary.BinToDez(_bin3 & _bin4) * 0.02) - _retTankPress
                    Else
                        _retTankPress = Alrevo.Converter.Binary.BinToDez(_bin3 & _bin4) * 0.02
                        _NewSet = False
                    End If

                    _streamPos = _streamPos + 3
                End If
                ' Absolute air temperature replaces the running value instead of adding to it.
                If _bin1 = "11111111" And Left(_bin2, 2) = "10" Then
                    'Airtemp + 2 Byte
                    Dim TempStep As Single = Alrevo.Converter.Binary.BinToDez(_bin3 & _bin4) / 2.5
                    _sAirTemp = Math.Round(TempStep, 1)
                    If _sAirTemp < 0 Then _sAirTemp = 0
                    _streamPos = _streamPos + 3
                End If
                ' Absolute Tank1 pressure that also selects tank 1 for later deltas; a raw 0 keeps
                ' the previous pressure but still switches the tank, and the Tank2 and Tank3
                ' records below work the same way.
                If _bin1 = "11111111" And Left(_bin2, 3) = "110" Then
                    'Tank1 + 2 Byte
                    Dim dTankPress As Single = (Alrevo.Converter.Binary.BinToDez(_bin3 & _bin4)) / 4
                    If dTankPress > 0 Then _sTank1Press = Math.Round(dTankPress, 1)
                    If _sTank1Press < 0 Then _sTank1Press = 0
                    _streamPos = _streamPos + 3
                    _sTankNumber = 1
                    _sTank = 0
                End If
                If _bin1 = "11111111" And Left(_bin2, 4) = "1110" Then
                    'Tank2 + 2 Byte
                    Dim dTankPress As Single = (Alrevo.Converter.Binary.BinToDez(_bin3 & _bin4)) / 4
                    If dTankPress > 0 Then _sTank2Press = Math.Round(dTankPress, 1)
                    If _sTank2Press < 0 Then _sTank2Press = 0
                    _streamPos = _streamPos + 3
                    _sTankNumber = 2
                    _sTank = 1
                End If
                If _bin1 = "11111111" And Left(_bin2, 5) = "11110" Then
                    'Tank3 + 2 Byte
                    Dim dTankPress As Single = (Alrevo.Converter.Binary.BinToDez(_bin3 & _bin4)) / 4
                    If dTankPress > 0 Then _sTank3Press = Math.Round(dTankPress, 1)
                    If _sTank3Press < 0 Then _sTank3Press = 0
                    _streamPos = _streamPos + 3
                    _sTankNumber = 3
                    _sTank = 2
                End If
                ' Uses only the third byte and spans three bytes in total (+2 here and +1 below),
                ' unlike the four-byte records above it.
                If _bin1 = "11111111" And Left(_bin2, 6) = "111110" Then
                    'Divetime in 2 Byte
                    Dim TimeStep As Single = (Alrevo.Converter.Binary.BinToDez(_bin3)) 'Bin To Dez Direct
                    _sDiveTime = Math.Round(TimeStep, 0)
                    If _sDiveTime < 0 Then _sDiveTime = 0
                    _streamPos = _streamPos + 2
                End If
                ' Common advance for the leading byte; the branch additions above cover the rest
                ' of each record.
                _streamPos = _streamPos + 1

                ' Only depth records emit a sample here: the step is added to the running value,
                ' rounded to two decimals and clamped at 0, and then the three Append calls follow
                ' in the same order as in the repeat record.
                If _Depthstep Then
                    ' first value for start with correct pressure
                    _sTankPress = Math.Round(_sTankPress + _Depth, 2)
                    If _sTankPress < 0 Then _sTankPress = 0
                    R.Append1(_sTankPress, _Event)
                    R.Append2(_sAirTemp, _sTank1Press, _sTank, CInt(_sDiveTime))
                    R.Append3(_sTank2Press, _sTank3Press, 0, 0)
                End If
            Loop
        End If
        R.FixZeroValuesAtStart()
        Return R
    End Function
    ''' <summary>
    ''' A one-byte-led prefix code with no tank or dive-time records, and only Append1 and Append2
    ''' per sample. Depth comes from a 7-bit step, an 11-bit step or a three-byte absolute record,
    ''' and air temperature from relative or absolute records. 110 records repeat the current depth
    ''' a given number of times.
    ''' </summary>
    Public Shared Function ProfileSmartPro(ByVal BinData() As Byte) As Logbook.ProfileBuilder
        Dim R As New Logbook.ProfileBuilder
        Dim _Count As Long
        Dim _NewSet As Boolean = True
        Dim _Event As String = "0000000"
        ' Bytes
        Dim _bin1, _bin2, _bin3 As String
        Dim _streamPos As Long
        Dim _Depth As Single
        Dim _sTankPress As Single, _retTankPress As Single
        Dim _sAirTemp As Single = 0
        _Bin1 = ""
        _Bin2 = ""
        _Bin3 = ""
        _streamPos = 0
        _Depth = 0
        _Count = BinData.Length
        If _Count > 0 Then
            Do While _streamPos < _Count
                _Depth = 0
                Dim _Depthstep As Boolean = False
                _bin1 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos))
                If _streamPos + 1 < _Count Then
                    _bin2 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos + 1))
                End If
                If _streamPos + 2 < _Count Then
                    _bin3 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos + 2))
                End If

                ' Single-byte depth step from the seven low digits; unlike ProfileSmartTecZ, no
                ' second byte is used.
                If Left(_bin1, 1) = "0" Then
                    ' 0 + 7
                    _Depthstep = True
                    _Depth = Alrevo.Converter.Binary.BinToDez(Right(_bin1, 7)) * 0.02
                    _streamPos = _streamPos + 0
                End If
                If Left(_bin1, 2) = "10" Then
                    'Airtemp + Air temperature 0 + 6
                    Dim TempStep As Single = Alrevo.Converter.Binary.BinToDez(Right(_bin1, 6)) / 2.5
                    _sAirTemp = Math.Round(_sAirTemp + TempStep, 1)
                    If _sAirTemp < 0 Then _sAirTemp = 0
                    _streamPos = _streamPos + 0
                End If
                ' The five low digits give a count of 0 to 31 repeated samples, each carrying the
                ' current depth, event and air temperature.
                If Left(_bin1, 3) = "110" Then
                    'Nullbytes 0 + 5 
                    Dim _NullBytes As Integer = Alrevo.Converter.Binary.BinToDez(Right(_bin1, 5))
                    For i As Integer = 1 To _NullBytes
                        R.Append1(_sTankPress, _Event)
                        R.Append2(_sAirTemp, 0, 0, 0)
                    Next
                    _streamPos = _streamPos + 0
                End If
                ' The event uses digit 7 of this same byte, and the other six characters of the
                ' string are fixed zeros.
                If Left(_bin1, 4) = "1110" Then
                    ' Controll Event PPO2
                    _Event = "00" & Mid(_bin1, 7, 1) & "0000"
                    _streamPos = _streamPos + 0
                End If
                ' 11-bit depth step from the last three digits of this byte and the whole next
                ' byte.
                If Left(_bin1, 5) = "11110" Then
                    _Depthstep = True
                    _Depth = Alrevo.Converter.Binary.BinToDez(Right(_bin1 & _bin2, 11)) * 0.02
                    _streamPos = _streamPos + 1
                End If
                If Left(_bin1, 6) = "111110" Then
                    'Airtemp + Air temperature (one Byte added)
                    Dim TempStep As Single = (Alrevo.Converter.Binary.BinToDez(Right(_bin1 & _bin2, 10))) / 2.5
                    _sAirTemp = Math.Round(_sAirTemp + TempStep, 1)
                    If _sAirTemp < 0 Then _sAirTemp = 0
                    _streamPos = _streamPos + 1
                End If
                ' Matches only 11111100 and 11111101, because 11111110 differs in the seventh
                ' digit; the next two bytes form a 16-bit absolute depth, and the first such
                ' record only sets the baseline.
                If Left(_bin1, 7) = "1111110" Then
                    If Not _NewSet Then
                        _Depthstep = True
                        _Depth = (Alrevo.Converter.Binary.BinToDez(_bin2 & _bin3) * 0.02) - _retTankPress
                    Else
                        _retTankPress = Alrevo.Converter.Binary.BinToDez(_bin2 & _bin3) * 0.02
                        _NewSet = False
                    End If


                    _streamPos = _streamPos + 2
                End If

                ' Exact match for the absolute air-temperature record; 11111111 matches no branch
                ' and is skipped as a single byte.
                If _bin1 = "11111110" Then
                    'Airtemp + 2 Byte
                    Dim TempStep As Single = Alrevo.Converter.Binary.BinToDez(_bin2 & _bin3) / 2.5
                    _sAirTemp = Math.Round(TempStep, 1)
                    If _sAirTemp < 0 Then _sAirTemp = 0
                    _streamPos = _streamPos + 2
                End If

                _streamPos = _streamPos + 1

                ' Samples pass zeros for the last three Append2 values, because this stream has no
                ' tank or time records.
                If _Depthstep Then
                    ' first value for start with correct pressure
                    _sTankPress = Math.Round(_sTankPress + _Depth, 2)
                    If _sTankPress < 0 Then _sTankPress = 0
                    R.Append1(_sTankPress, _Event)
                    R.Append2(_sAirTemp, 0, 0, 0)
                End If
            Loop
        End If
        R.FixZeroValuesAtStart()
        Return R
    End Function
    ''' <summary>
    ''' Same record layout as ProfileSmartTecZ but for one tank only, so pressure records always
    ''' update _sTank1Press, and samples pass 0 as the tank index and skip Append3. The 11111111
    ''' sub-records come in a different order: 0 is absolute depth, 10 is Tank1, 110 is air
    ''' temperature and 1110 is dive time.
    ''' </summary>
    Public Shared Function ProfileSmartCom(ByVal BinData() As Byte) As Logbook.ProfileBuilder
        Dim R As New Logbook.ProfileBuilder
        Dim _Count As Long
        Dim _NewSet As Boolean = True
        Dim _Event As String = "0000000"
        ' Bytes
        Dim _bin1, _bin2, _bin3, _bin4 As String
        Dim _streamPos As Long
        Dim _Depth As Single
        Dim _sTankPress As Single, _retTankPress As Single
        Dim _sDiveTime As Long = 99
        Dim _sAirTemp As Single = 0
        Dim _sTank1Press As Single = 0
        _Bin1 = ""
        _Bin2 = ""
        _Bin3 = ""
        _Bin4 = ""
        _streamPos = 0
        _Depth = 0
        _Count = BinData.Length
        If _Count > 0 Then
            Do While _streamPos < _Count
                _Depth = 0
                Dim _Depthstep As Boolean = False
                _bin1 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos))
                If _streamPos + 1 < _Count Then
                    _bin2 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos + 1))
                End If
                If _streamPos + 2 < _Count Then
                    _bin3 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos + 2))
                End If
                If _streamPos + 3 < _Count Then
                    _bin4 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos + 3))
                End If

                ' Two-byte record with a seven-digit tank delta in quarter units and a full-byte
                ' depth step, as in ProfileSmartTecZ.
                If Left(_bin1, 1) = "0" Then
                    ' 0 + 7
                    _Depthstep = True
                    _Depth = Alrevo.Converter.Binary.BinToDez(_bin2) * 0.02
                    Dim _dTankPress As Single = (Alrevo.Converter.Binary.BinToDez(Right(_bin1, 7))) / 4
                    _sTank1Press = Math.Round(_sTank1Press + _dTankPress, 1)
                    If _sTank1Press < 0 Then _sTank1Press = 0
                    _streamPos = _streamPos + 1
                End If
                If Left(_bin1, 2) = "10" Then
                    'Divetime 01+6
                    Dim TimeStep As Single = Alrevo.Converter.Binary.BinToDez(Right(_bin1, 6), True)
                    _sDiveTime = Math.Round(_sDiveTime + TimeStep, 0)
                    If _sDiveTime < 0 Then _sDiveTime = 0

                    _streamPos = _streamPos + 0
                End If
                If Left(_bin1, 3) = "110" Then
                    'Airtemp + Air temperature 0 + 5
                    Dim TempStep As Single = Alrevo.Converter.Binary.BinToDez(Right(_bin1, 5)) / 2.5
                    _sAirTemp = Math.Round(_sAirTemp + TempStep, 1)
                    If _sAirTemp < 0 Then _sAirTemp = 0
                    _streamPos = _streamPos + 0
                End If
                If Left(_bin1, 4) = "1110" Then
                    'Tank1 (one Byte added)
                    Dim dTankPress As Single = (Alrevo.Converter.Binary.BinToDez(Right(_bin1 & _bin2, 12))) / 4
                    _sTank1Press = Math.Round(_sTank1Press + dTankPress, 1)
                    If _sTank1Press < 0 Then _sTank1Press = 0
                    _streamPos = _streamPos + 1
                End If
                If Left(_bin1, 5) = "11110" Then
                    'Depth change (one Byte added)
                    _Depthstep = True
                    _Depth = Alrevo.Converter.Binary.BinToDez(Right(_bin1 & _bin2, 11)) * 0.02
                    _streamPos = _streamPos + 1
                End If
                If Left(_bin1, 6) = "111110" Then
                    'Airtemp + Air temperature (one Byte added)
                    Dim TempStep As Single = (Alrevo.Converter.Binary.BinToDez(Right(_bin1 & _bin2, 10))) / 2.5
                    _sAirTemp = Math.Round(_sAirTemp + TempStep, 1)
                    If _sAirTemp < 0 Then _sAirTemp = 0
                    _streamPos = _streamPos + 1
                End If
                If Left(_bin1, 7) = "1111110" Then
                    _Event = "00" & Mid(_bin2, 7, 1) & "0" & Mid(_bin2, 6, 1) & "00"
                    _streamPos = _streamPos + 1
                End If
                If Left(_bin1, 8) = "11111110" Then
                    ' Same repeat record as in ProfileSmartTecZ, but without Append3.
                    Dim _rep As Integer = Alrevo.Converter.Binary.BinToDez(_bin2)
                    For i As Integer = 1 To _rep
                        R.Append1(_sTankPress, _Event)
                        R.Append2(_sAirTemp, _sTank1Press, 0, CInt(_sDiveTime))
                    Next
                    _streamPos = _streamPos + 1
                End If
                If _bin1 = "11111111" And Left(_bin2, 1) = "0" Then
                    ' Diveprofil 16 bit - data
                    If Not _NewSet Then
                        _Depthstep = True
                        _Depth = (Alrevo.Converter.Binary.BinToDez(_bin3 & _bin4) * 0.02) - _retTankPress
                    Else
                        _retTankPress = Alrevo.Converter.Binary.BinToDez(_bin3 & _bin4) * 0.02
                        _NewSet = False
                    End If
                    _streamPos = _streamPos + 3
                End If
                ' Absolute Tank1 pressure; a raw value of zero keeps the previous value.
                If _bin1 = "11111111" And Left(_bin2, 2) = "10" Then
                    'Tank1 + 2 Byte
                    Dim dTankpress As Single
                    dTankpress = Alrevo.Converter.Binary.BinToDez(_bin3 & _bin4) / 4
                    If dTankpress > 0 Then _sTank1Press = Math.Round(dTankpress, 1)
                    If _sTank1Press < 0 Then _sTank1Press = 0
                    _streamPos = _streamPos + 3
                End If
                If _bin1 = "11111111" And Left(_bin2, 3) = "110" Then
                    'Airtemp + 2 Byte
                    Dim TempStep As Single = Alrevo.Converter.Binary.BinToDez(_bin3 & _bin4) / 2.5
                    _sAirTemp = Math.Round(TempStep, 1)
                    If _sAirTemp < 0 Then _sAirTemp = 0
                    _streamPos = _streamPos + 3
                End If
                ' Three-byte dive-time record that reads only the third byte, as in
                ' ProfileSmartTecZ.
                If _bin1 = "11111111" And Left(_bin2, 4) = "1110" Then
                    'Divetime in 2 Byte
                    Dim TimeStep As Single = (Alrevo.Converter.Binary.BinToDez(_bin3)) 'Bin To Dez Direct
                    _sDiveTime = Math.Round(TimeStep, 0)
                    If _sDiveTime < 0 Then _sDiveTime = 0
                    _streamPos = _streamPos + 2
                End If
                _streamPos = _streamPos + 1

                If _Depthstep Then
                    ' first value for start with correct pressure
                    _sTankPress = Math.Round(_sTankPress + _Depth, 2)
                    If _sTankPress < 0 Then _sTankPress = 0
                    R.Append1(_sTankPress, _Event)
                    R.Append2(_sAirTemp, _sTank1Press, 0, CInt(_sDiveTime))
                End If
            Loop
        End If
        R.FixZeroValuesAtStart()
        Return R
    End Function
    ''' <summary>
    ''' Short records are one byte led by 0, 100, 1010, 1011, 1100, 1101 or 1110, and longer ones
    ''' start with an exact byte from 11110000 to 11111011 and have fixed or self-described lengths.
    ''' Along with depth, air temperature, dive time and three tank pressures, the function tracks
    ''' _SetPPO2, _Eventrate and _Eventtime, which are passed on in Append2 and Append3. g.Trimix
    ''' changes how the Tank1 record splits its bytes and whether 11111001 sets _SetPPO2.
    ''' </summary>
    Public Shared Function ProfileGalileo(ByVal BinData() As Byte, ByVal g As GalileoType) As Logbook.ProfileBuilder
        Dim R As New Logbook.ProfileBuilder
        Dim _Count As Long
        Dim _NewSet As Boolean = True
        Dim _Event As String = "0000000"
        ' Bytes
        Dim _bin1, _bin2, _bin3, _bin4 As String
        Dim _streamPos As Long
        Dim _Depth As Single
        Dim _sTankPress As Single, _retTankPress As Single
        ' Dive time starts at 0 here, unlike the 99 used by the Smart TEC/Z and COM decoders.
        Dim _sDiveTime As Long = 0
        Dim _sAirTemp As Single = 0
        Dim _sTank1Press As Single = 0
        Dim _sTank2Press As Single = 0
        Dim _sTank3Press As Single = 0
        Dim _sTankNumber As Integer = 1
        Dim _SetPPO2 As Integer = 0
        Dim _Eventrate As Integer = 0
        Dim _Eventtime As Integer = 0

        _Bin1 = ""
        _Bin2 = ""
        _Bin3 = ""
        _Bin4 = ""
        _streamPos = 0
        _Depth = 0
        _Count = BinData.Length
        If _Count > 0 Then
            Do While _streamPos < _Count
                _Depth = 0
                Dim _Depthstep As Boolean = False
                _bin1 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos))
                If _streamPos + 1 < _Count Then
                    _bin2 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos + 1))
                End If
                If _streamPos + 2 < _Count Then
                    _bin3 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos + 2))
                End If
                If _streamPos + 3 < _Count Then
                    _bin4 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos + 3))
                End If

                If Left(_bin1, 1) = "0" Then
                    ' 0 + 7
                    _Depthstep = True
                    _Depth = Alrevo.Converter.Binary.BinToDez(Right(_bin1, 7)) * 0.02
                    _streamPos = _streamPos + 0
                End If

                ' Here the 10 prefix is split three ways: 100 is a five-digit time step, 1010 a
                ' tank delta and 1011 an air-temperature delta.
                If Left(_bin1, 3) = "100" Then
                    'Divetime 100 + 5
                    Dim TimeStep As Single = Alrevo.Converter.Binary.BinToDez(Right(_bin1, 5), True)
                    _sDiveTime = Math.Round(_sDiveTime + TimeStep, 0)
                    If _sDiveTime < 0 Then _sDiveTime = 0
                    _streamPos = _streamPos + 0
                End If
                ' Four-digit tank delta in quarter units, at most 15 / 4 = 3.75, applied to the
                ' tank chosen by the last absolute tank record.
                If Left(_bin1, 4) = "1010" Then
                    'Tank1 + 0 + 4 Byte
                    Dim dTankPress As Single = (Alrevo.Converter.Binary.BinToDez(Right(_bin1, 4))) / 4
                    Select Case _sTankNumber
                        Case 1
                            _sTank1Press = Math.Round(_sTank1Press + dTankPress, 1)
                            If _sTank1Press < 0 Then _sTank1Press = 0
                        Case 2
                            _sTank2Press = Math.Round(_sTank2Press + dTankPress, 1)
                            If _sTank2Press < 0 Then _sTank2Press = 0
                        Case 3
                            _sTank3Press = Math.Round(_sTank3Press + dTankPress, 1)
                            If _sTank3Press < 0 Then _sTank3Press = 0
                    End Select

                    _streamPos = _streamPos + 0
                End If
                ' Four-digit air-temperature delta, at most 15 / 2.5 = 6.0, held in a local named
                ' dTankPress.
                If Left(_bin1, 4) = "1011" Then
                    'Airtemp 1011 + 4
                    Dim dTankPress As Single = (Alrevo.Converter.Binary.BinToDez(Right(_bin1, 4))) / 2.5
                    _sAirTemp = Math.Round(_sAirTemp + dTankPress, 1)
                    If _sAirTemp < 0 Then _sAirTemp = 0
                    _streamPos = _streamPos + 0
                End If

                ' Repeat record: the low four digits give 0 to 15 copies of the current state,
                ' with no depth change.
                If Left(_bin1, 4) = "1100" Then
                    'SPEED + Rep.
                    For i As Integer = 1 To Alrevo.Converter.Binary.BinToDez(Right(_bin1, 4))
                        R.Append1(_sTankPress, _Event)
                        R.Append2(_sAirTemp, _sTank1Press, _SetPPO2, CInt(_sDiveTime))
                        R.Append3(_sTank2Press, _sTank3Press, _Eventrate, _Eventtime)
                    Next
                    _streamPos = _streamPos + 0
                End If
                ' Relative event-rate step from the low four digits, rounded and clamped at 0.
                If Left(_bin1, 4) = "1101" Then
                    Dim dSpeed As Single = Alrevo.Converter.Binary.BinToDez(Right(_bin1, 4))
                    _Eventrate = Math.Round(_Eventrate + dSpeed, 0)
                    If _Eventrate < 0 Then _Eventrate = 0
                    _streamPos = _streamPos + 0
                End If
                ' Unlike Smart PRO and Aladin, the event takes digits 7 and 6 of this same byte,
                ' so 11100110 gives "0010100".
                If Left(_bin1, 4) = "1110" Then
                    ' Controll Event PPO2
                    _Event = "00" & Mid(_bin1, 7, 1) & "0" & Mid(_bin1, 6, 1) & "00"
                    _streamPos = _streamPos + 0
                End If
                ' Two-byte record in which digits 2 and 3 of the next byte set _SetPPO2 to a value
                ' from 0 to 3.
                If _bin1 = "11110000" Then
                    ' Control Start Pressure 
                    _SetPPO2 = Alrevo.Converter.Binary.BinToDez(Mid$(_bin2, 2, 2))
                    _streamPos = _streamPos + 1
                End If
                ' Three-byte absolute depth. The first occurrence sets the baseline, calls R.Clear
                ' and emits nothing; later ones subtract both the baseline and the running value,
                ' so the running value becomes value * 0.02 - baseline. For example, a baseline of
                ' 2.0, a running value of 5.0 and a raw 400 give a step of 8.0 - 2.0 - 5.0 = 1.0
                ' and a new running value of 6.0.
                If _bin1 = "11110001" Then
                    ' Diveprofil 16 bit - data
                    If Not _NewSet Then
                        _Depthstep = True
                        _Depth = (Alrevo.Converter.Binary.BinToDez(_bin2 & _bin3) * 0.02) - _retTankPress - _sTankPress
                    Else
                        _retTankPress = Alrevo.Converter.Binary.BinToDez(_bin2 & _bin3) * 0.02
                        _NewSet = False
                        R.Clear()
                    End If


                    _streamPos = _streamPos + 2
                End If
                ' Absolute dive time taken from the whole next byte, so the value is 0 to 255.
                If _bin1 = "11110010" Then
                    'Divetime + 1 Byte
                    Dim TimeStep As Single = (Alrevo.Converter.Binary.BinToDez(_bin2)) 'BinToDezDirekt
                    _sDiveTime = Math.Round(TimeStep, 0)
                    If _sDiveTime < 0 Then _sDiveTime = 0
                    _streamPos = _streamPos + 1
                End If
                If _bin1 = "11110011" Then
                    ' Airtemp + 2 Byte
                    Dim TempStep As Single = (Alrevo.Converter.Binary.BinToDez(_bin2 & _bin3)) / 2.5
                    _sAirTemp = Math.Round(TempStep, 1)
                    If _sAirTemp < 0 Then _sAirTemp = 0
                    _streamPos = _streamPos + 2
                End If
                ' Absolute Tank1 pressure over two bytes. In trimix streams, the upper four digits
                ' of the first byte go to _SetPPO2 and only the remaining 12 digits are pressure,
                ' so low digits 0001 and a next byte 10010000 give 400 / 4 = 100; otherwise all 16
                ' digits are pressure.
                If _bin1 = "11110100" Then
                    ' Tank1 +2 Byte
                    Dim dTankPress As Single
                    If g.Trimix Then
                        dTankPress = Alrevo.Converter.Binary.BinToDez(Right(_bin2, 4) & _bin3) / 4
                        _SetPPO2 = Alrevo.Converter.Binary.BinToDez(Left(_bin2, 4))
                    Else
                        dTankPress = Alrevo.Converter.Binary.BinToDez(_bin2 & _bin3) / 4
                    End If
                    If dTankPress > 0 Then _sTank1Press = Math.Round(dTankPress, 1)
                    If _sTank1Press < 0 Then _sTank1Press = 0
                    _streamPos = _streamPos + 2
                    _sTankNumber = 1
                End If
                ' Absolute Tank2 pressure that selects tank 2 for later 1010 deltas; the Tank3
                ' record below does the same for tank 3.
                If _bin1 = "11110101" Then
                    ' Tank2 + 2 Byte
                    Dim dTankPress As Single
                    dTankPress = (Alrevo.Converter.Binary.BinToDez(_bin2 & _bin3)) / 4
                    If dTankPress > 0 Then _sTank2Press = Math.Round(dTankPress, 1)
                    If _sTank2Press < 0 Then _sTank2Press = 0
                    _streamPos = _streamPos + 2
                    _sTankNumber = 2
                End If
                If _bin1 = "11110110" Then
                    ' Tank3 + 2 Byte
                    Dim dTankPress As Single
                    dTankPress = (Alrevo.Converter.Binary.BinToDez(_bin2 & _bin3)) / 4
                    If dTankPress > 0 Then _sTank3Press = Math.Round(dTankPress, 1)
                    If _sTank3Press < 0 Then _sTank3Press = 0
                    _streamPos = _streamPos + 2
                    _sTankNumber = 3
                End If
                ' Absolute event rate that replaces the value built up by 1101 steps.
                If _bin1 = "11110111" Then
                    ' Ascent speed + 1 Byte
                    Dim dSpeed As Single = Alrevo.Converter.Binary.BinToDez(_bin2)
                    _Eventrate = Math.Round(dSpeed, 0)
                    If _Eventrate < 0 Then _Eventrate = 0
                    _streamPos = _streamPos + 1
                End If
                ' Event time joins the last digit of the next byte with the whole byte after it, a
                ' 9-bit value from 0 to 511.
                If _bin1 = "11111000" Then
                    ' Event time + 2 Byte
                    Dim dSpeed As Single = Alrevo.Converter.Binary.BinToDez(Right(_bin2, 1) & _bin3)
                    _Eventtime = Math.Round(dSpeed, 0)
                    If _Eventtime < 0 Then _Eventtime = 0
                    _streamPos = _streamPos + 2
                End If
                ' Two-byte record; only trimix streams take _SetPPO2 from its upper four digits,
                ' and others just skip it.
                If _bin1 = "11111001" Then
                    ' subtance nitrox with EAD
                    If g.Trimix Then
                        _SetPPO2 = Alrevo.Converter.Binary.BinToDez(Left(_bin2, 4))
                    End If
                    _streamPos = _streamPos + 1
                End If

                ' Nine-byte record (this byte plus eight) whose contents are not read.
                If _bin1 = "11111010" Then
                    _streamPos = _streamPos + 8
                End If
                ' Variable-length block: the next byte is its length and the one after it a type
                ' id. Ids 32 to 41 become tanks numbered 0 to 9, built from two 16-bit values at
                ' +3 and +5, with pressures in 1/128 and PPO2 limits in 1/1000 at +7 to +13. The
                ' cursor then moves by the length plus the common 1, so a length of 15 moves it 16
                ' bytes.
                If _bin1 = "11111011" Then
                    ' Tank Info into BIT 8-10
                    Dim _BlockLength As Byte
                    Dim _TypeID As Byte
                    _BlockLength = BinData(_streamPos + 1)
                    _TypeID = BinData(_streamPos + 2)
                    If Not (_TypeID = 18) AndAlso (_TypeID >= 32) AndAlso (_TypeID <= 41) Then
                        Dim x1 As Alrevo.Logbook.Tank
                        x1 = New Alrevo.Logbook.Tank(_TypeID - 32, "", BitConverter.ToUInt16(BinData, _streamPos + 3), BitConverter.ToUInt16(BinData, _streamPos + 5))
                        x1.PresS = BitConverter.ToUInt16(BinData, _streamPos + 7) / 128
                        x1.PresE = BitConverter.ToUInt16(BinData, _streamPos + 9) / 128
                        x1.MaxPPO2 = BitConverter.ToUInt16(BinData, _streamPos + 11) / 1000
                        x1.MinPPO2 = BitConverter.ToUInt16(BinData, _streamPos + 13) / 1000
                        R.TankList.Add(x1)
                    End If
                    _streamPos = _streamPos + _BlockLength
                End If
                _streamPos = _streamPos + 1

                ' Samples carry _SetPPO2 in the Append2 slot that ProfileSmartTecZ uses for the
                ' tank index, and event rate and event time in Append3.
                If _Depthstep Then
                    ' first value for start with correct pressure
                    _sTankPress = Math.Round(_sTankPress + _Depth, 2)
                    If _sTankPress < 0 Then _sTankPress = 0
                    R.Append1(_sTankPress, _Event)
                    R.Append2(_sAirTemp, _sTank1Press, _SetPPO2, CInt(_sDiveTime))
                    R.Append3(_sTank2Press, _sTank3Press, _Eventrate, _Eventtime)
                End If
            Loop
        End If
        R.FixZeroValuesAtStart()
        Return R
    End Function
    ''' <summary>
    ''' Same record set as ProfileSmartPro, plus an 11111111 record whose next byte's digits 4 and 5
    ''' set _EventLeakageRate, which is passed as the third Append2 value on every sample from then
    ''' on.
    ''' </summary>
    Public Shared Function ProfileAladinNew(ByVal BinData() As Byte) As Logbook.ProfileBuilder
        Dim R As New Logbook.ProfileBuilder
        Dim _Count As Long
        Dim _NewSet As Boolean = True
        Dim _Event As String = "0000000"
        ' Bytes
        Dim _bin1, _bin2, _bin3 As String
        Dim _streamPos As Long
        Dim _Depth As Single
        Dim _sTankPress As Single, _retTankPress As Single
        Dim _sAirTemp As Single = 0
        Dim _EventLeakageRate As Integer = 0
        _Bin1 = ""
        _Bin2 = ""
        _Bin3 = ""
        _streamPos = 0
        _Depth = 0
        _Count = BinData.Length
        If _Count > 0 Then
            Do While _streamPos < _Count
                _Depth = 0
                Dim _Depthstep As Boolean = False
                _bin1 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos))
                If _streamPos + 1 < _Count Then
                    _bin2 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos + 1))
                End If
                If _streamPos + 2 < _Count Then
                    _bin3 = Alrevo.Converter.Binary.DezToBin(BinData(_streamPos + 2))
                End If

                If Left(_bin1, 1) = "0" Then
                    ' 0 + 7
                    _Depthstep = True
                    _Depth = Alrevo.Converter.Binary.BinToDez(Right(_bin1, 7)) * 0.02
                    _streamPos = _streamPos + 0
                End If
                If Left(_bin1, 2) = "10" Then
                    'Airtemp + Air temperature 0 + 6
                    Dim TempStep As Single = Alrevo.Converter.Binary.BinToDez(Right(_bin1, 6)) / 2.5
                    _sAirTemp = Math.Round(_sAirTemp + TempStep, 1)
                    If _sAirTemp < 0 Then _sAirTemp = 0
                    _streamPos = _streamPos + 0
                End If
                ' Repeat count of up to 31 samples, each carrying the current leakage value.
                If Left(_bin1, 3) = "110" Then
                    Dim _NullBytes As Integer = Alrevo.Converter.Binary.BinToDez(Right(_bin1, 5))
                    For i As Integer = 1 To _NullBytes
                        R.Append1(_sTankPress, _Event)
                        R.Append2(_sAirTemp, 0, _EventLeakageRate, 0)
                    Next
                    _streamPos = _streamPos + 0
                End If
                If Left(_bin1, 4) = "1110" Then
                    ' Controll Event PPO2
                    _Event = "00" & Mid(_bin1, 7, 1) & "0000"
                    _streamPos = _streamPos + 0
                End If
                If Left(_bin1, 5) = "11110" Then
                    _Depthstep = True
                    _Depth = Alrevo.Converter.Binary.BinToDez(Right(_bin1 & _bin2, 11)) * 0.02
                    _streamPos = _streamPos + 1
                End If
                If Left(_bin1, 6) = "111110" Then
                    'Airtemp + Air temperature (one Byte added)
                    Dim TempStep As Single = (Alrevo.Converter.Binary.BinToDez(Right(_bin1 & _bin2, 10))) / 2.5
                    _sAirTemp = Math.Round(_sAirTemp + TempStep, 1)
                    If _sAirTemp < 0 Then _sAirTemp = 0
                    _streamPos = _streamPos + 1
                End If
                If Left(_bin1, 7) = "1111110" Then
                    If Not _NewSet Then
                        _Depthstep = True
                        _Depth = (Alrevo.Converter.Binary.BinToDez(_bin2 & _bin3) * 0.02) - _retTankPress
                    Else
                        _retTankPress = Alrevo.Converter.Binary.BinToDez(_bin2 & _bin3) * 0.02
                        _NewSet = False
                    End If


                    _streamPos = _streamPos + 2
                End If

                If _bin1 = "11111110" Then
                    'Airtemp + 2 Byte
                    Dim TempStep As Single = Alrevo.Converter.Binary.BinToDez(_bin2 & _bin3) / 2.5
                    _sAirTemp = Math.Round(TempStep, 1)
                    If _sAirTemp < 0 Then _sAirTemp = 0
                    _streamPos = _streamPos + 2
                End If
                ' Two-byte record in which digits 4 and 5 of the next byte give a value from 0 to
                ' 3; it holds until the next such record.
                If _bin1 = "11111111" Then
                    _EventLeakageRate = Alrevo.Converter.Binary.BinToDez(Mid$(_bin2, 4, 2))
                    _streamPos = _streamPos + 1
                End If


                ' Common advance for the leading byte, so 11111111 records span two bytes in
                ' total.
                _streamPos = _streamPos + 1

                ' Samples pass 0 in the tank-pressure and last Append2 slots, because this stream
                ' has no tank or dive-time records.
                If _Depthstep Then
                    ' first value for start with correct pressure
                    _sTankPress = Math.Round(_sTankPress + _Depth, 2)
                    If _sTankPress < 0 Then _sTankPress = 0
                    R.Append1(_sTankPress, _Event)
                    R.Append2(_sAirTemp, 0, _EventLeakageRate, 0)
                End If
            Loop
        End If
        R.FixZeroValuesAtStart()
        Return R
    End Function
End Class
End Namespace
