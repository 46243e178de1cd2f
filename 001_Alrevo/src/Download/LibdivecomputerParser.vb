' Wraps the native libdivecomputer dive parser through P/Invoke and turns one downloaded dive into
' header values and a sample profile. Callers create a parser from a device handle with
' CreateParser, hand it the raw dive with SetData, then read fields with GetHeaderValue and
' samples with GetProfile, and release it with CloseParser; every native call goes through the
' shared Parser handle. GetProfile has the library call ParserCallback once per sample. The
' callback keeps the latest value of each channel in private fields and writes them all into the
' ProfileBuilder whenever a depth sample arrives. Gas-mix indices are renumbered into tank IDs in
' ProfileB.TankIDsDict, which GetHeaderValue also reads for gas mix and tank fields, so calling
' GetProfile first lets those fields use the same IDs.
Imports System.Runtime.InteropServices
Imports Alrevo.Logbook

Namespace Alrevo.Download
Public Class LibdivecomputerParser

#Region "Private Variables"

  ''' <summary>
  ''' Native parser handle written by dc_parser_new in CreateParser and passed to every later native
  ''' call.
  ''' </summary>
  Private Parser As IntPtr
  ''' <summary>
  ''' Replaced on each GetProfile call; its TankIDsDict maps native gas-mix indices to the tank IDs
  ''' used in the profile.
  ''' </summary>
  Private ProfileB As New ProfileBuilder
  Private TempDive As Dive
  ''' <summary>
  ''' Times from DC_SAMPLE_TIME samples in arrival order; GetProfile derives the sample interval
  ''' from the first two.
  ''' </summary>
  Private TimeValues As New List(Of Integer)

  ''' <summary>
  ''' Latest value of each sample channel; ParserCallback overwrites them as samples arrive, copies
  ''' them into the profile on each depth sample, and ClearValues resets them before a new walk.
  ''' </summary>
  Private DepthValue As Double
  Private TempValue As Double
  Private PresValue1 As Single
  Private PresValue2 As Single
  Private PresValue3 As Single
  Private TankID As Integer
  Private O2 As Integer
  Private He As Integer
  Private RBTValue As Integer
  ''' <summary>
  ''' Five-character flag string where the callback sets one position to 1: the first for a deco
  ''' stop, the third for an ascent event, the fourth for a ceiling event.
  ''' </summary>
  Private WarningFlags As String
  Private Heartbeat As Integer
  Private Bearing As Integer
  Private Setpoint As Single
  Private CNS As Single
  Private PPO2 As Single
  ''' <summary>
  ''' DecoTime and StopTime hold the library's deco time divided by 60, e.g. 180 becomes 3.
  ''' </summary>
  Private DecoTime As Single
  Private StopTime As Single
  Private StopDepth As Single
  Private Rebreather As Boolean

#End Region

#Region "Public Properties"

  ''' <summary>
  ''' Default path is built by plain string concatenation, so AppDataPath must end with a path
  ''' separator.
  ''' </summary>
  Private m_Logfile As String
  Property Logfile() As String
    Get
      Return m_Logfile
    End Get
    Set(ByVal Value As String)
      m_Logfile = Value
    End Set
  End Property

  Private m_WriteToLogfile As Boolean = False
  Property WriteToLogfile() As Boolean
    Get
      Return m_WriteToLogfile
    End Get
    Set(ByVal Value As Boolean)
      m_WriteToLogfile = Value
    End Set
  End Property

#End Region

  Public Sub New()
    m_Logfile = Alrevo.Common.AppDataPath & "Libdivecomputer.txt"
  End Sub

#Region "General Functions"

  ''' <summary>
  ''' Must run before SetData, GetHeaderValue and GetProfile, because they all use the handle stored
  ''' in Parser; the status code is only assigned to rc.
  ''' </summary>
  Public Sub CreateParser(Device As IntPtr)
    Dim rc As Libdivecomputer.DeviceStatusEnum
    rc = dc_parser_new(Parser, Device)
  End Sub

  ''' <summary>
  ''' Passes the raw dive bytes to the parser; size is the byte count the library reads from the
  ''' array.
  ''' </summary>
  Public Sub SetData(ByRef data() As Byte, ByRef size As UInt32)
    Dim rc As Libdivecomputer.DeviceStatusEnum
    rc = dc_parser_set_data(Parser, data, size)
  End Sub


  ''' <summary>
  ''' Same as the array overload, but the dive data already lies in unmanaged memory at address.
  ''' </summary>
  Public Sub SetData(ByRef address As IntPtr, ByRef size As UInt32)
    Dim rc As Libdivecomputer.DeviceStatusEnum
    rc = dc_parser_set_data(Parser, address, size)
  End Sub


  ''' <summary>
  ''' Frees the native parser; Parser keeps its old value afterwards, so no further call may use it
  ''' until CreateParser runs again.
  ''' </summary>
  Public Sub CloseParser()
    Dim rc As Libdivecomputer.DeviceStatusEnum
    rc = dc_parser_destroy(Parser)
  End Sub


  ''' <summary>
  ''' Uses flags 0, which for DC_FIELD_GASMIX and DC_FIELD_TANK selects the first gas mix or tank.
  ''' </summary>
  Public Function GetHeaderValue(FieldType As parser_field_type_t) As Object
    Return GetHeaderValue(FieldType, 0UI)
  End Function

  ''' <summary>
  ''' The native call writes into an untyped output, so each Case declares a variable of the
  ''' matching type and calls the matching overload. Flags is the gas mix or tank index for those
  ''' fields. Returns a boxed UInt32, Double, Tank, eWaterType or eSupplyType; Case Else only
  ''' catches values outside the enum.
  ''' </summary>
  Public Function GetHeaderValue(FieldType As parser_field_type_t, Flags As UInt32) As Object

    Select Case FieldType
      ' rc is not checked here, so an unsupported field returns the variable's initial 0.
      Case parser_field_type_t.DC_FIELD_DIVETIME, parser_field_type_t.DC_FIELD_GASMIX_COUNT, parser_field_type_t.DC_FIELD_TANK_COUNT
        Dim value As UInt32
        Dim rc As Libdivecomputer.DeviceStatusEnum
        rc = dc_parser_get_field(Parser, FieldType, Flags, value)
        Return value
      Case parser_field_type_t.DC_FIELD_MAXDEPTH, parser_field_type_t.DC_FIELD_AVGDEPTH, parser_field_type_t.DC_FIELD_ATMOSPHERIC, parser_field_type_t.DC_FIELD_TEMPERATURE_SURFACE, parser_field_type_t.DC_FIELD_TEMPERATURE_MINIMUM, parser_field_type_t.DC_FIELD_TEMPERATURE_MAXIMUM
        Dim value As Double
        Dim rc As Libdivecomputer.DeviceStatusEnum
        rc = dc_parser_get_field(Parser, FieldType, Flags, value)
        Return value
      Case parser_field_type_t.DC_FIELD_GASMIX
        Dim value As gasmix_t
        Dim rc As Libdivecomputer.DeviceStatusEnum
        Dim tank As New Tank
        rc = dc_parser_get_field(Parser, FieldType, Flags, value)
        ' The library gives fractions, converted to percent: oxygen 0.32 becomes 32. The tank ID
        ' is Flags unless GetProfile already mapped that index to a new ID.
        tank = New Tank(CInt(Flags), "", CSng(value.oxygen * 100), CSng(value.helium * 100))
        If ProfileB.TankIDsDict.ContainsKey(CInt(Flags)) Then
          tank.ID = ProfileB.TankIDsDict(CInt(Flags))
        End If
        Return tank
      Case parser_field_type_t.DC_FIELD_SALINITY
        Dim value As New dc_salinity_t
        Dim rc As Libdivecomputer.DeviceStatusEnum
        rc = dc_parser_get_field(Parser, FieldType, Flags, value)
        ' A failed read and an unknown water type both give eWaterType.Unknown.
        If rc = Libdivecomputer.DeviceStatusEnum.DC_STATUS_SUCCESS Then
          If value.type = dc_water_t.DC_WATER_FRESH Then
            Return eWaterType.Fresh
          ElseIf value.type = dc_water_t.DC_WATER_SALT Then
            Return eWaterType.Salt
          Else
            Return eWaterType.Unknown
          End If
        Else
          Return eWaterType.Unknown
        End If
      Case parser_field_type_t.DC_FIELD_TANK
        Dim value As New dc_tank_t
        Dim rc As Libdivecomputer.DeviceStatusEnum
        Dim tank As New Tank
        rc = dc_parser_get_field(Parser, FieldType, Flags, value)
        If rc = Libdivecomputer.DeviceStatusEnum.DC_STATUS_SUCCESS Then
          ' An all-ones gas mix index means the tank has no known mix, marked with ID -1;
          ' otherwise the mapped ID is used, falling back to the raw index.
          If value.gasmix = &HFFFFFFFFUI Then 'DC_GASMIX_UNKNOWN = &hffffffff
            tank.ID = -1
          ElseIf ProfileB.TankIDsDict.ContainsKey(CInt(value.gasmix)) Then
            tank.ID = ProfileB.TankIDsDict(CInt(value.gasmix))
          Else
            tank.ID = CInt(value.gasmix)
          End If
          tank.PresS = value.beginpressure
          tank.PresE = value.endpressure
          ' Imperial tanks set both volume and working pressure, metric ones only volume; for
          ' DC_TANKVOLUME_NONE the Tank keeps its defaults for both.
          If value.type = dc_tankvolume_t.DC_TANKVOLUME_IMPERIAL Then
            tank.Tanksize = value.volume
            tank.PresW = value.workpressure
          ElseIf value.type = dc_tankvolume_t.DC_TANKVOLUME_METRIC Then
            tank.Tanksize = value.volume
          End If
        Else
          tank.ID = -1
        End If
        Return tank
      Case parser_field_type_t.DC_FIELD_DIVEMODE
        Dim value As UInt32
        Dim rc As Libdivecomputer.DeviceStatusEnum
        rc = dc_parser_get_field(Parser, FieldType, Flags, value)
        If rc = Libdivecomputer.DeviceStatusEnum.DC_STATUS_SUCCESS Then
          ' 3 is the position of DC_DIVEMODE_CC in dc_divemode_t (freedive 0, gauge 1, OC 2).
          ' Every other mode, and a failed read, counts as open circuit.
          If value = 3 Then   'DC_DIVEMODE_CC = 3
            Return eSupplyType.CCR
          Else
            Return eSupplyType.OC
          End If
        Else
          Return eSupplyType.OC
        End If
      Case Else
        Return Nothing
    End Select

  End Function

  ''' <summary>
  ''' The delegate is held in a local and kept alive until the end with GC.KeepAlive. This stops the
  ''' garbage collector from reclaiming it while native code still calls it through a function
  ''' pointer during the sample walk.
  ''' </summary>
  Public Function GetProfile(ByRef pDive As Dive) As ProfileBuilder
    Dim Callback As dc_sample_callback_t = New dc_sample_callback_t(AddressOf ParserCallback)
    ' Resets channel state and starts a new builder, so values and tank mappings from an earlier
    ' dive are not carried over.
    ClearValues()
    ProfileB.Clear()
    ProfileB = New ProfileBuilder
    TempDive = pDive

    ' Exceptions from the walk are caught and ignored, so the profile holds whatever samples
    ' arrived before the failure.
    Try
      Dim rc As Libdivecomputer.DeviceStatusEnum
      rc = dc_parser_samples_foreach(Parser, Callback, IntPtr.Zero)
    Catch ex As Exception

    End Try

    ' E.g. times 0 and 10 give an interval of 10; with fewer than two time samples Interval keeps
    ' the builder's default.
    If TimeValues.Count > 1 Then
      ProfileB.Interval = TimeValues(1) - TimeValues(0)
    End If
    ' Post-processing runs only after all samples have been appended.
    ProfileB.EnsureZeroDepthEnd()
    ProfileB.FixZeroValuesAtStart()
    ProfileB.CalcValues()
    GC.KeepAlive(Callback)
    Return ProfileB
  End Function

  ''' <summary>
  ''' Called synchronously by dc_parser_samples_foreach once per sample. Only a depth sample adds a
  ''' profile row; every other type just updates the stored channel values, so each row carries the
  ''' most recent value seen before that depth.
  ''' </summary>
  Private Sub ParserCallback(ByVal type As dc_sample_type_t, ByVal value As parser_sample_value_t, ByVal userdata As IntPtr)
    Select Case type
      Case dc_sample_type_t.DC_SAMPLE_TIME
        TimeValues.Add(CInt(value.time))
      ' Pressures, temperature and deco values persist across rows until a new sample replaces
      ' them, but warning flags reset after each row. Event flags therefore mark a single row,
      ' while a pending stop keeps "10000".
      Case dc_sample_type_t.DC_SAMPLE_DEPTH
        ProfileB.Append1(CSng(value.depth), WarningFlags)
        ProfileB.Append2(CSng(TempValue), PresValue1, TankID, RBTValue)
        ProfileB.Append3(PresValue2, PresValue3, Heartbeat, Bearing)
        ProfileB.Append4(CInt(DecoTime), CInt(StopTime), CInt(StopDepth))
        ProfileB.Append5(PPO2, 0, 0, 0, CNS, Setpoint)

        If StopTime > 0 Then
          WarningFlags = "10000"
        Else
          WarningFlags = "00000"
        End If
      Case dc_sample_type_t.DC_SAMPLE_EVENT
        Select Case value.event_type
          ' The low 16 bits of event_value hold oxygen and, for GASCHANGE2, the high 16 bits hold
          ' helium. On a little-endian machine 0x00230015 gives O2 21 and He 35.
          Case parser_sample_event_t.SAMPLE_EVENT_GASCHANGE
            Dim tmp() As Byte
            tmp = BitConverter.GetBytes(value.event_value)
            O2 = BitConverter.ToUInt16(tmp, 0)
            He = 0
          Case parser_sample_event_t.SAMPLE_EVENT_GASCHANGE2
            Dim tmp() As Byte
            tmp = BitConverter.GetBytes(value.event_value)
            O2 = BitConverter.ToUInt16(tmp, 0)
            He = BitConverter.ToUInt16(tmp, 2)
          Case parser_sample_event_t.SAMPLE_EVENT_ASCENT
            WarningFlags = "00100"
          Case parser_sample_event_t.SAMPLE_EVENT_CEILING
            WarningFlags = "00010"
          Case parser_sample_event_t.SAMPLE_EVENT_DECOSTOP
            WarningFlags = "10000"
          Case parser_sample_event_t.SAMPLE_EVENT_HEADING
            Bearing = CInt(value.event_value)
          Case Else
        End Select
      Case dc_sample_type_t.DC_SAMPLE_GASMIX
        ' A known index reuses its ID. For a new index, if the current TankID is not yet in
        ' ProfileB.TankIDs, the last map entry is dropped first so its ID is given out again.
        ' Otherwise the new ID is the map's count: with {0→0}, index 2 gets ID 1.
        If ProfileB.TankIDsDict.ContainsKey(CInt(value.gasmix)) Then
          TankID = ProfileB.TankIDsDict(CInt(value.gasmix))
        Else

          If ProfileB.TankIDsDict.Count > 0 AndAlso Not ProfileB.TankIDs.Contains(TankID) Then
            ProfileB.TankIDsDict.Remove(ProfileB.TankIDsDict.Last().Key)
          End If
          TankID = ProfileB.TankIDsDict.Count
          ProfileB.TankIDsDict.Add(CInt(value.gasmix), TankID)
        End If
      Case dc_sample_type_t.DC_SAMPLE_TEMPERATURE
        ' Readings at or below zero are ignored and the previous temperature is kept.
        If value.temperature > 0 Then TempValue = value.temperature
      Case dc_sample_type_t.DC_SAMPLE_PRESSURE
        ' A zero pressure is ignored. Tank 1 goes to PresValue2, tank 2 to PresValue3, and tank 0
        ' or any other number to PresValue1.
        If value.pressure_value > 0 Then
          Select Case value.pressure_tank
            Case 1
              PresValue2 = CSng(value.pressure_value)
            Case 2
              PresValue3 = CSng(value.pressure_value)
            Case Else
              PresValue1 = CSng(value.pressure_value)
          End Select
        End If
      Case dc_sample_type_t.DC_SAMPLE_RBT
        RBTValue = CInt(value.rbt)
      Case dc_sample_type_t.DC_SAMPLE_HEARTBEAT
        Heartbeat = CInt(value.heartbeat)
      Case dc_sample_type_t.DC_SAMPLE_BEARING
        Bearing = CInt(value.bearing)
      Case dc_sample_type_t.DC_SAMPLE_SETPOINT
        Setpoint = CSng(value.setpoint)
      Case dc_sample_type_t.DC_SAMPLE_CNS
        ' The library gives a fraction; 0.15 becomes 15.
        CNS = CSng(value.cns * 100)
      Case dc_sample_type_t.DC_SAMPLE_PPO2
        PPO2 = CSng(value.ppo2)
      Case dc_sample_type_t.DC_SAMPLE_DECO
        Select Case value.deco.type
          ' NDL gives remaining no-stop minutes and clears StopTime; a deco or deep stop gives
          ' stop minutes and marks the dive as a deco dive. Safety stops fall to Case Else and
          ' leave earlier values. CInt later rounds half to even, so 150 seconds becomes 2.5 and
          ' then 2.
          Case deco_t.decotype.DC_DECO_NDL
            DecoTime = CSng(value.deco.time / 60)
            StopTime = 0        'NoDeco
            StopDepth = CSng(value.deco.depth)
          Case deco_t.decotype.DC_DECO_DECOSTOP, deco_t.decotype.DC_DECO_DEEPSTOP
            DecoTime = 0
            StopTime = CSng(value.deco.time / 60)
            StopDepth = CSng(value.deco.depth)
            WarningFlags = "10000"
            ProfileB.DecoDive = True
          Case Else
        End Select
      Case dc_sample_type_t.DC_SAMPLE_VENDOR
      Case Else
    End Select
  End Sub

  Private Sub ClearValues()
    TimeValues.Clear()
    DepthValue = 0
    TempValue = 0
    PresValue1 = 0
    PresValue2 = 0
    PresValue3 = 0
    TankID = 0
    RBTValue = 0
    ' Oxygen starts at 21 and helium at 0 until a gas change event arrives.
    O2 = 21
    He = 0
    WarningFlags = "00000"
    Heartbeat = 0
    Bearing = 0
    Setpoint = 0
    CNS = 0
    PPO2 = 0
    DecoTime = 0
    StopTime = 0
    StopDepth = 0
    Rebreather = False
  End Sub

#End Region

#Region "Private Functions"

  Private Sub AddToLog(Message As String)
  End Sub

#End Region

#Region "API function"

  ''' <summary>
  ''' The same all-ones value that GetHeaderValue compares a tank's gasmix against.
  ''' </summary>
  Public Const DC_GASMIX_UNKNOWN As Long = &HFFFFFFFFL
  Public Const DC_TIMEZONE_NONE As Long = &H80000000L
  ''' <summary>
  ''' Field order and sizes mirror the native struct filled by dc_parser_get_datetime.
  ''' </summary>
  Private Structure dc_datetime_t
    Dim year As Int32
    Dim month As Int32
    Dim day As Int32
    Dim hour As Int32
    Dim minute As Int32
    Dim second As Int32
    Dim timezone As Int32
  End Structure

  ''' <summary>
  ''' Ordinals 0 to 3 are the values the library returns, which is where the literal 3 for closed
  ''' circuit comes from.
  ''' </summary>
  Public Enum dc_divemode_t
    DC_DIVEMODE_FREEDIVE
    DC_DIVEMODE_GAUGE
    DC_DIVEMODE_OC
    DC_DIVEMODE_CC
  End Enum

  Public Structure dc_salinity_t
    Dim type As dc_water_t
    Dim density As Double
  End Structure

  Public Enum dc_water_t
    DC_WATER_FRESH
    DC_WATER_SALT
  End Enum

  ''' <summary>
  ''' Cdecl signature matching the native sample callback; the 16-byte union is passed by value.
  ''' </summary>
  <UnmanagedFunctionPointerAttribute(CallingConvention.Cdecl)>
  Private Delegate Sub dc_sample_callback_t(ByVal type As dc_sample_type_t, ByVal value As parser_sample_value_t, ByVal userdata As IntPtr)

  ''' <summary>
  ''' Passed as plain integers, so member order must match the library's numbering.
  ''' </summary>
  Private Enum dc_sample_type_t
    DC_SAMPLE_TIME
    DC_SAMPLE_DEPTH
    DC_SAMPLE_PRESSURE
    DC_SAMPLE_TEMPERATURE
    DC_SAMPLE_EVENT
    DC_SAMPLE_RBT
    DC_SAMPLE_HEARTBEAT
    DC_SAMPLE_BEARING
    DC_SAMPLE_VENDOR
    DC_SAMPLE_SETPOINT
    DC_SAMPLE_PPO2
    DC_SAMPLE_CNS
    DC_SAMPLE_DECO
    DC_SAMPLE_GASMIX
  End Enum


  ''' <summary>
  ''' Mirrors the native tank record; gasmix is an index into the dive's gas mixes or the all-ones
  ''' unknown value.
  ''' </summary>
  Public Structure dc_tank_t
    Dim gasmix As UInt32
    Dim type As dc_tankvolume_t
    Dim volume As Double
    Dim workpressure As Double
    Dim beginpressure As Double
    Dim endpressure As Double
  End Structure

  Public Enum dc_tankvolume_t
    DC_TANKVOLUME_NONE
    DC_TANKVOLUME_METRIC
    DC_TANKVOLUME_IMPERIAL
  End Enum

  ''' <summary>
  ''' Ordinals must match the library's field numbering, because the value is passed straight to
  ''' dc_parser_get_field.
  ''' </summary>
  Public Enum parser_field_type_t
    'Dive stats
    DC_FIELD_DIVETIME
    DC_FIELD_MAXDEPTH
    DC_FIELD_AVGDEPTH

    'Gasmix description
    DC_FIELD_GASMIX_COUNT
    DC_FIELD_GASMIX

    'Salinity
    DC_FIELD_SALINITY

    DC_FIELD_ATMOSPHERIC

    'Temperature stats
    DC_FIELD_TEMPERATURE_SURFACE
    DC_FIELD_TEMPERATURE_MINIMUM
    DC_FIELD_TEMPERATURE_MAXIMUM

    'Tank labels
    DC_FIELD_TANK_COUNT
    DC_FIELD_TANK

    DC_FIELD_DIVEMODE
  End Enum

  ''' <summary>
  ''' Compared with event_type as raw numbers, so the order of members fixes their values.
  ''' </summary>
  Private Enum parser_sample_event_t
    'Universal events
    SAMPLE_EVENT_NONE
    SAMPLE_EVENT_DECOSTOP
    SAMPLE_EVENT_RBT
    SAMPLE_EVENT_ASCENT
    SAMPLE_EVENT_CEILING
    SAMPLE_EVENT_WORKLOAD
    SAMPLE_EVENT_TRANSMITTER
    SAMPLE_EVENT_VIOLATION
    SAMPLE_EVENT_BOOKMARK
    SAMPLE_EVENT_SURFACE
    SAMPLE_EVENT_SAFETYSTOP
    SAMPLE_EVENT_GASCHANGE

    'New safety stop events
    SAMPLE_EVENT_SAFETYSTOP_VOLUNTARY
    SAMPLE_EVENT_SAFETYSTOP_MANDATORY
    SAMPLE_EVENT_DEEPSTOP
    SAMPLE_EVENT_CEILING_SAFETYSTOP

    'Error events
    SAMPLE_EVENT_UNKNOWN

    'Miscellaneous events
    SAMPLE_EVENT_DIVETIME
    SAMPLE_EVENT_MAXDEPTH
    SAMPLE_EVENT_OLF
    SAMPLE_EVENT_PO2
    SAMPLE_EVENT_AIRTIME
    SAMPLE_EVENT_RGBM
    SAMPLE_EVENT_HEADING
    SAMPLE_EVENT_TISSUELEVEL
    SAMPLE_EVENT_GASCHANGE2
    SAMPLE_EVENT_NONSTOPTIME
  End Enum

  Private Enum parser_sample_flags_t
    SAMPLE_FLAGS_NONE
    SAMPLE_FLAGS_BEGIN
    SAMPLE_FLAGS_END
  End Enum

  ''' <summary>
  ''' Emulates the native sample union: members overlap from offset 0, and only the one matching the
  ''' sample type holds meaningful data. Pressure and event samples put more fields at offsets 4, 8
  ''' and 12, and Size fixes the total at 16 bytes.
  ''' </summary>
  <StructLayout(LayoutKind.Explicit, Size:=16)>
  Private Structure parser_sample_value_t
    <FieldOffset(0)>
    Public time As UInt32
    <FieldOffset(0)>
    Public depth As Double
    <FieldOffset(0)>
    Public pressure_tank As UInt32
    <FieldOffset(8)>
    Public pressure_value As Double
    <FieldOffset(0)>
    Public temperature As Double
    <FieldOffset(0)>
    Public event_type As UInt32
    <FieldOffset(4)>
    Public event_time As UInt32
    <FieldOffset(8)>
    Public event_flags As UInt32
    <FieldOffset(12)>
    Public event_value As UInt32
    <FieldOffset(0)>
    Public rbt As UInt32
    <FieldOffset(0)>
    Public heartbeat As UInt32
    <FieldOffset(0)>
    Public bearing As UInt32
    <FieldOffset(0)>
    Public vendor_type As UInt32
    <FieldOffset(4)>
    Public vendor_size As UInt32
    <FieldOffset(8)>
    Public vendor_data As IntPtr
    <FieldOffset(0)>
    Public setpoint As Double
    <FieldOffset(0)>
    Public ppo2 As Double
    <FieldOffset(0)>
    Public cns As Double
    ''' <summary>
    ''' deco_t lays out type and time as two 4-byte fields, then depth at offset 8, filling the 16
    ''' bytes.
    ''' </summary>
    <FieldOffset(0)>
    Public deco As deco_t
    <FieldOffset(0)>
    Public gasmix As UInt32
  End Structure

  Private Enum parser_sample_vendor_t
    SAMPLE_VENDOR_NONE
    SAMPLE_VENDOR_UWATEC_ALADIN
    SAMPLE_VENDOR_UWATEC_SMART
    SAMPLE_VENDOR_OCEANIC_VTPRO
    SAMPLE_VENDOR_OCEANIC_VEO250
    SAMPLE_VENDOR_OCEANIC_ATOM2
  End Enum

  ''' <summary>
  ''' Gas fractions between 0 and 1, in the order the native struct uses.
  ''' </summary>
  Public Structure gasmix_t
    Dim helium As Double
    Dim oxygen As Double
    Dim nitrogen As Double
  End Structure

  Private Structure deco_t
    Dim type As decotype
    Dim time As UInt32
    Dim depth As Double

    Enum decotype
      DC_DECO_NDL
      DC_DECO_SAFETYSTOP
      DC_DECO_DECOSTOP
      DC_DECO_DEEPSTOP
    End Enum
  End Structure

  ''' <summary>
  ''' Same layout as the event members of parser_sample_value_t at offsets 0, 4, 8 and 12.
  ''' </summary>
  Private Structure sample_event_t
    Dim type As UInt32
    Dim time As UInt32
    Dim flags As UInt32
    Dim value As UInt32
  End Structure

  Private Structure sample_pressure_t
    Dim tank As UInt32
    Dim value As Double
  End Structure

  Private Structure sample_vendor_t
    Dim type As UInt32
    Dim size As UInt32
    Dim data As IntPtr
  End Structure

  ''' <summary>
  ''' The library writes the new handle through the ByRef parser argument.
  ''' </summary>
  <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="dc_parser_new")>
  Private Shared Function dc_parser_new(ByRef parser As IntPtr, device As IntPtr) As Libdivecomputer.DeviceStatusEnum
  End Function

  ''' <summary>
  ''' Two entry-point aliases: one marshals a managed byte array as a pointer to its data, the other
  ''' passes an unmanaged address as is.
  ''' </summary>
  <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="dc_parser_set_data")>
  Private Shared Function dc_parser_set_data(parser As IntPtr, data() As Byte, size As UInt32) As Libdivecomputer.DeviceStatusEnum
  End Function

  <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="dc_parser_set_data")>
  Private Shared Function dc_parser_set_data(parser As IntPtr, data As IntPtr, size As UInt32) As Libdivecomputer.DeviceStatusEnum
  End Function

  <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="dc_parser_get_datetime")>
  Private Shared Function dc_parser_get_datetime(parser As IntPtr, ByRef datetime As dc_datetime_t) As Libdivecomputer.DeviceStatusEnum
  End Function

  ''' <summary>
  ''' All overloads reach one native function that writes through a pointer; the caller must pick
  ''' the overload whose type matches the field, or the library writes a record of a different size.
  ''' </summary>
  <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="dc_parser_get_field")>
  Private Shared Function dc_parser_get_field(parser As IntPtr, type As parser_field_type_t, flags As UInt32, ByRef value As UInt32) As Libdivecomputer.DeviceStatusEnum
  End Function

  <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="dc_parser_get_field")>
  Private Shared Function dc_parser_get_field(parser As IntPtr, type As parser_field_type_t, flags As UInt32, ByRef value As Double) As Libdivecomputer.DeviceStatusEnum
  End Function

  <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="dc_parser_get_field")>
  Private Shared Function dc_parser_get_field(parser As IntPtr, type As parser_field_type_t, flags As UInt32, ByRef value As gasmix_t) As Libdivecomputer.DeviceStatusEnum
  End Function

  <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="dc_parser_get_field")>
  Private Shared Function dc_parser_get_field(parser As IntPtr, type As parser_field_type_t, flags As UInt32, ByRef value As dc_salinity_t) As Libdivecomputer.DeviceStatusEnum
  End Function

  <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="dc_parser_get_field")>
  Private Shared Function dc_parser_get_field(parser As IntPtr, type As parser_field_type_t, flags As UInt32, ByRef value As dc_tank_t) As Libdivecomputer.DeviceStatusEnum
  End Function

  ''' <summary>
  ''' Runs the callback for each sample before returning; the delegate must stay reachable until
  ''' then.
  ''' </summary>
  <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="dc_parser_samples_foreach")>
  Private Shared Function dc_parser_samples_foreach(parser As IntPtr, callback As dc_sample_callback_t, userdata As IntPtr) As Libdivecomputer.DeviceStatusEnum
  End Function

  <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="dc_parser_destroy")>
  Private Shared Function dc_parser_destroy(parser As IntPtr) As Libdivecomputer.DeviceStatusEnum
  End Function

#End Region

End Class
End Namespace
