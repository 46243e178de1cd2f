' Downloads dive logs from Uwatec-family Smart computers through a LibdivecomputerOld instance and
' turns each received data block into a Logbook dive. A DownloadSmart call builds a fresh library
' object, clears the dive list and byte counter, and starts the transfer; the library then raises
' events handled here. The handshake handler sets the clock offset and model, which the data-block
' handler needs to choose the header layout, so the handshake must be processed before any block.
' Status and completion events are re-raised under this class's own event types, with dives
' renumbered on successful completion.
Imports System.IO
Imports System.ComponentModel
Imports Alrevo.Import


Namespace Alrevo.Download

  Public Class Smart
    Inherits DownloadBase

#Region "Events"
    Public Event DownloadComplete()
    ''' <summary>
    ''' Raised instead of DownloadComplete when the library reports any status other than success.
    ''' </summary>
    Public Event DownloadError(ByVal ErrNr As Libdivecomputer.DeviceStatusEnum)
    Public Event StatusUpdate(ByVal Progress As Integer, ByVal Message As Libdivecomputer.StatusMessage)
#End Region

#Region "Private variables"
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below attach to whichever instance SetupLibDC
    ''' assigns.
    ''' </summary>
    Private WithEvents LibDC As LibdivecomputerOld
    ''' <summary>
    ''' Offset from the device clock to the PC clock, set on handshake and passed to every header
    ''' parser.
    ''' </summary>
    Private TimeCorrection As TimeSpan
    Private m_OnlyNewDives As Boolean
    Private m_Brand As SmartShared.eBrand
    Private m_DiveComputer As SmartProperties
    ''' <summary>
    ''' Sum of lengths of data blocks that produced a dive; ignored or unsupported blocks add
    ''' nothing.
    ''' </summary>
    Private m_BytesDownloaded As Long
#End Region

#Region "Properties"
    <DefaultValue(False)> _
    Public Property OnlyNewDives() As Boolean
      Get
        Return Me.m_OnlyNewDives
      End Get
      Set(ByVal value As Boolean)
        Me.m_OnlyNewDives = value
      End Set
    End Property

    Public Property Brand() As SmartShared.eBrand
      Get
        Return Me.m_Brand
      End Get
      Set(ByVal value As SmartShared.eBrand)
        Me.m_Brand = value
      End Set
    End Property

    <Browsable(False)> _
    Public Property DiveComputer() As SmartProperties
      Get
        Return Me.m_DiveComputer
      End Get
      Set(ByVal value As SmartProperties)
        Me.m_DiveComputer = value
      End Set
    End Property

    <Browsable(False)> _
    Public Overrides ReadOnly Property DiveComputerName() As String
      Get
        ' Nothing until a handshake sets ComputerName; throws if DiveComputer has been set to
        ' Nothing.
        Return Me.m_DiveComputer.ComputerName
      End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property BytesDownloaded() As Long
      Get
        Return Me.m_BytesDownloaded
      End Get
    End Property

#End Region

#Region "Constructor"
    Public Sub New()
      ' Created up front so DiveComputerName can be read before any download.
      Me.m_DiveComputer = New SmartProperties
      'Set defaults
      Me.m_Logfile = Common.AppDataPath & "Smart.txt"
      Me.m_WriteToLogfile = False
      Me.m_BinaryOutputfile = Common.AppDataPath & "Smart.bin"
      Me.m_BinaryInputfile = Common.AppDataPath & "Smart.bin"
      Me.m_WriteToBinary = False
      Me.m_ReadFromBinary = False
      ' Brand feeds both the computer name and the header parsers, so it must be set before a
      ' download starts.
      Me.m_Brand = Alrevo.Import.SmartShared.eBrand.Uwatec
    End Sub
#End Region

#Region "Private methods"
    Private Sub SetupLibDC()
      ' A new instance per download; file settings are copied now, so changes made after the
      ' download starts do not reach the library.
      Me.LibDC = New LibdivecomputerOld
      'Pass file parameters
      Me.LibDC.WriteToLogfile = Me.m_WriteToLogfile
      Me.LibDC.Logfile = Me.m_Logfile
      Me.LibDC.WriteToBinary = Me.m_WriteToBinary
      Me.LibDC.ReadFromBinary = Me.m_ReadFromBinary
      Me.LibDC.BinaryOutputfile = Me.m_BinaryOutputfile
      Me.LibDC.BinaryInputfile = Me.m_BinaryInputfile
    End Sub

    Private Sub WriteBinary(ByVal ArrBytes() As Byte, _
                       ByVal m_BinaryOutputfile As String, _
                       Optional ByVal fMode As FileMode = FileMode.Create)
      'Safety check
      If m_BinaryOutputfile = "" Then Exit Sub
      'Setup file streams
      Dim objFStream As New FileStream(m_BinaryOutputfile, fMode, FileAccess.Write)
      Dim objBStream As New BinaryWriter(objFStream)
      'Write to file
      objBStream.Write(ArrBytes)
      'Clean up
      objBStream.Close()
      objFStream.Close()
    End Sub
#End Region

#Region "Download methods"
    Public Sub DownloadSmart()
      Me.SetupLibDC()
      ' Clearing here keeps dives and byte count from an earlier download out of this one.
      Me.m_DiveList.Clear()
      Me.m_BytesDownloaded = 0
      Me.LibDC.DownloadUwatecSmart()
    End Sub

    Public Sub DownloadSmart(ByVal StopDate As Date)
      Me.SetupLibDC()
      Me.m_DiveList.Clear()
      Me.m_BytesDownloaded = 0
      ' Same as the parameterless overload, with StopDate handed to the library.
      Me.LibDC.DownloadUwatecSmart(StopDate)
    End Sub
#End Region

#Region "LibdivecomputerDotNet Event emmitters"
    Private Sub LibDC_HandshakeReceived_Old() Handles LibDC.HandshakeReceived
      Dim DiveComputerClockOld As Date
      Dim ComputerClockOld As Date

      'Time correction
      DiveComputerClockOld = New Date(2000, 1, 1)
      ' Bytes 0-3 hold a count of half-seconds since 2000-01-01; a raw value of 200 gives 100
      ' seconds, 00:01:40 on that day. The / operator yields a Double, so odd counts keep the half
      ' second.
      DiveComputerClockOld = DiveComputerClockOld.AddSeconds(BitConverter.ToUInt32(Me.LibDC.Handshake, 0) / 2)
      ComputerClockOld = Now()
      ' Positive when the PC clock is ahead of the device.
      Me.TimeCorrection = ComputerClockOld.Subtract(DiveComputerClockOld)

      'SmartType
      Me.m_DiveComputer.Serial = CInt(BitConverter.ToUInt32(Me.LibDC.Handshake, 4))
      ' Byte 8 selects the model, which decides header size and parser for every later data block.
      Me.m_DiveComputer.SmartType = CType(Me.LibDC.Handshake(8), SmartShared.eSmartType)
      Me.m_DiveComputer.ComputerName = SmartShared.GetComputername(Me.m_DiveComputer.SmartType, Me.m_Brand)
    End Sub

    Private Sub LibDC_DataBlockReceived(ByVal BinData() As Byte) Handles LibDC.DataBlockReceived
      Dim BinHeader() As Byte
      Dim BinProfile() As Byte
      Dim d As Logbook.Dive
      Dim Profiles As Logbook.ProfileBuilder = New Logbook.ProfileBuilder
      ' Left at its default for non-Galileo models, so the Trimix branch below only runs when
      ' GetGalileoType set it.
      Dim GalileoType As New SmartShared.GalileoType
      ' Each branch copies a model-specific number of leading bytes as the header and the rest as
      ' the profile; with header size H and a block of H+100 bytes the profile gets indexes 0-99.
      ' A block of exactly H bytes yields an empty profile, and a shorter one makes Array.Copy
      ' throw.
      Select Case Me.m_DiveComputer.SmartType
        'Headersizes vary for different smarts
        Case SmartShared.eSmartType.SmartPro
          'Split array into header and profile data
          ReDim BinHeader(SmartShared.HeaderSizeSmartPro - 1)
          Array.Copy(BinData, 0, BinHeader, 0, SmartShared.HeaderSizeSmartPro)
          d = SmartShared.HeaderSmartPro(BinHeader, Me.TimeCorrection, Me.m_Brand)
          'Profiles
          ReDim BinProfile(BinData.Length - SmartShared.HeaderSizeSmartPro - 1)
          Array.Copy(BinData, SmartShared.HeaderSizeSmartPro, BinProfile, 0, BinData.Length - SmartShared.HeaderSizeSmartPro)
          Profiles = SmartShared.ProfileSmartPro(BinProfile)
        Case SmartShared.eSmartType.SmartTRICOM, SmartShared.eSmartType.Galileo, SmartShared.eSmartType.GalileoSol, SmartShared.eSmartType.Genius
          'Split array into header and profile data
          ReDim BinHeader(SmartShared.HeaderSizeGalileo - 1)
          Array.Copy(BinData, 0, BinHeader, 0, SmartShared.HeaderSizeGalileo)
          GalileoType = SmartShared.GetGalileoType(BinHeader)
          ' Sol units keep the name produced at handshake; other Galileo variants are renamed from
          ' the header.
          If GalileoType.GalileoName <> SmartShared.eGalileoName.Sol Then Me.m_DiveComputer.ComputerName = _
            SmartShared.GetComputername(Me.m_DiveComputer.SmartType, Me.m_Brand, GalileoType)
          d = SmartShared.HeaderGalileo(BinHeader, Me.TimeCorrection, Me.m_Brand, GalileoType)
          'Profiles
          ReDim BinProfile(BinData.Length - SmartShared.HeaderSizeGalileo - 1)
          Array.Copy(BinData, SmartShared.HeaderSizeGalileo, BinProfile, 0, BinData.Length - SmartShared.HeaderSizeGalileo)
          Profiles = SmartShared.ProfileGalileo(BinProfile, GalileoType)
        Case SmartShared.eSmartType.Aladin
          'Split array into header and profile data
          ReDim BinHeader(SmartShared.HeaderSizeAladinP12 - 1)
          Array.Copy(BinData, 0, BinHeader, 0, SmartShared.HeaderSizeAladinP12)
          d = SmartShared.HeaderAladinNew12(BinHeader, Me.TimeCorrection, Me.m_Brand)
          'Profiles
          ReDim BinProfile(BinData.Length - SmartShared.HeaderSizeAladinP12 - 1)
          Array.Copy(BinData, SmartShared.HeaderSizeAladinP12, BinProfile, 0, BinData.Length - SmartShared.HeaderSizeAladinP12)
          Profiles = SmartShared.ProfileAladinNew(BinProfile)
        Case SmartShared.eSmartType.AladinMULTIM
          'Split array into header and profile data
          ReDim BinHeader(SmartShared.HeaderSizeAladinP13 - 1)
          Array.Copy(BinData, 0, BinHeader, 0, SmartShared.HeaderSizeAladinP13)
          d = SmartShared.HeaderAladinNew13(BinHeader, Me.TimeCorrection, Me.m_Brand)
          'Profiles
          ReDim BinProfile(BinData.Length - SmartShared.HeaderSizeAladinP13 - 1)
          Array.Copy(BinData, SmartShared.HeaderSizeAladinP13, BinProfile, 0, BinData.Length - SmartShared.HeaderSizeAladinP13)
          Profiles = SmartShared.ProfileAladinNew(BinProfile)
        Case SmartShared.eSmartType.SmartCOM
          'Split array into header and profile data
          ReDim BinHeader(SmartShared.HeaderSizeSmartCom - 1)
          Array.Copy(BinData, 0, BinHeader, 0, SmartShared.HeaderSizeSmartCom)
          d = SmartShared.HeaderSmartCom(BinHeader, Me.TimeCorrection, Me.m_Brand)
          'Profiles
          ReDim BinProfile(BinData.Length - SmartShared.HeaderSizeSmartCom - 1)
          Array.Copy(BinData, SmartShared.HeaderSizeSmartCom, BinProfile, 0, BinData.Length - SmartShared.HeaderSizeSmartCom)
          Profiles = SmartShared.ProfileSmartCom(BinProfile)
        Case SmartShared.eSmartType.SmartTEC, SmartShared.eSmartType.SmartOZ, SmartShared.eSmartType.GnuBooster, SmartShared.eSmartType.GnuCO2
          ' Blocks from these models are dropped: no dive is added and no bytes are counted.
          Exit Sub
        Case SmartShared.eSmartType.SmartTecZ, SmartShared.eSmartType.SmartDIVE
          'Split array into header and profile data
          ReDim BinHeader(SmartShared.HeaderSizeSmartTecZ - 1)
          Array.Copy(BinData, 0, BinHeader, 0, SmartShared.HeaderSizeSmartTecZ)
          d = SmartShared.HeaderSmartTecZ(BinHeader, Me.TimeCorrection, Me.m_Brand)
          'Profiles
          ReDim BinProfile(BinData.Length - SmartShared.HeaderSizeSmartTecZ - 1)
          Array.Copy(BinData, SmartShared.HeaderSizeSmartTecZ, BinProfile, 0, BinData.Length - SmartShared.HeaderSizeSmartTecZ)
          Profiles = SmartShared.ProfileSmartTecZ(BinProfile)
        Case Else
          'Not supported for Smart model
          Exit Sub
      End Select
      ' Provisional number; LibDC_DownloadComplete renumbers the whole list once the transfer
      ' succeeds.
      d.Number = Me.m_DiveList.Count + 1
      d.Profile = Profiles(1)
      d.Profile2 = Profiles(2)
      d.Profile3 = Profiles(3)
      'Store mix
      If GalileoType.Trimix = True Then
        ' Tank ID 0 supplies the dive's own mix and pressures; every other tank is appended to the
        ' dive's tank list.
        For Each t As Logbook.Tank In Profiles.TankList
          If t.ID = 0 Then
            d.O2 = t.O2
            d.He = t.He
            d.PresS = t.PresS
            d.PresE = t.PresE
            d.MaxPPO2 = t.MaxPPO2
            d.MinPPO2 = t.MinPPO2
          Else
            d.TankList.Add(t)
          End If
        Next
      Else 'Remove profiles for cylinder in case there is no data
        ' Index 1 is removed before index 0, because removing 0 first would shift the second tank
        ' into position 0.
        If Profiles.TankIDs.Contains(2) = False AndAlso d.TankList.Count > 1 Then d.TankList.RemoveAt(1)
        If Profiles.TankIDs.Contains(1) = False AndAlso d.TankList.Count > 0 Then d.TankList.RemoveAt(0)
      End If
      'Add dive to divelist
      Me.m_DiveList.Insert(0, d)
      Me.m_BytesDownloaded += BinData.Length
    End Sub

    Private Sub LibDC_StatusUpdate(ByVal Progress As Integer, ByVal Message As LibdivecomputerOld.StatusMessage) Handles LibDC.StatusUpdate
      ' Re-raised with the message converted to the Libdivecomputer type that this class's
      ' StatusUpdate event declares.
      RaiseEvent StatusUpdate(Progress, CType(Message, Libdivecomputer.StatusMessage))
    End Sub

    Private Sub LibDC_DownloadComplete(ByVal Status As LibdivecomputerOld.DeviceStatusEnum) Handles LibDC.DownloadComplete
      If Status = LibdivecomputerOld.DeviceStatusEnum.DEVICE_STATUS_SUCCESS Then
        'Dive number (didn't set it correctly)
        For i As Integer = 0 To Me.m_DiveList.Count - 1
          Me.m_DiveList(i).Number = i + 1
        Next
        RaiseEvent DownloadComplete()
      Else
        ' Dives already in the list are kept; only the error status is reported.
        RaiseEvent DownloadError(CType(Status, Libdivecomputer.DeviceStatusEnum))
      End If
    End Sub
#End Region

  End Class

End Namespace
