' Downloads dive logs from a dive computer over a serial port, or reads a saved header dump, and
' builds Dive objects with profiles. DownloadDiveList sends a start byte, and the DataReceived
' handler answers the replies and gathers 64 header blocks of 1024 bytes into ArrHeader.
' ReadHeader then parses them into m_DiveList in date order. DownloadProfiles fetches one profile
' per dive ID, taking IDs from the end of the list, and ReadLastBytes checks each one before
' ReadProfile decodes it. Three form timers time out the first reply, detect a quiet line that
' ends a transfer, and send a periodic text request; Command, TimerVar and TransferStarted hold
' the state they share.
Imports System.IO
Imports System.IO.Ports
Imports Alrevo.Common.Structures
Imports Alrevo.Logbook


Namespace Alrevo.Download

    Public Class Frog
        Inherits DownloadBase

        ''' <summary>
        ''' Selects how a reply byte and a quiet period are handled: header download, profile
        ''' download, or, once headers are parsed, the periodic text exchange.
        ''' </summary>
        Private Enum eCommand
            DownloadHeaders
            DownloadProfiles
            SendText
        End Enum

        ''' <summary>
        ''' Describes one optional field in profile samples. D0_Count is how many samples apart the
        ''' field appears, D1_Size is how many bytes it takes, D2 counts down to the next sample
        ''' that carries it, and D3 holds its last value, or -1 before any is read. Example: with
        ''' D0_Count 6, D2 starts at 6 and drops by one per sample, so the field is read on samples
        ''' 6, 12, 18 and so on; with D0_Count 0 it is never read.
        ''' </summary>
        Private Structure Divisor
            Public D0_Count As Integer
            Public D1_Size As Integer
            Public D2 As Integer
            Public D3 As Integer
        End Structure

        ''' <summary>
        ''' Per-dive decoding state that ReadHeader stores in Dive.Tag and ReadProfile reuses: the
        ''' three gases, the current gas index, six field divisors and SalFac. ReadProfile changes
        ''' the divisor countdowns and gas flags in place.
        ''' </summary>
        Private Class FrogHeader
            Public GasList As List(Of Alrevo.Logbook.Tank)
            Public CurGas As Integer
            Public DivTemp As Divisor
            Public DivDeco As Divisor
            Public DivGF As Divisor
            Public DivPO2 As Divisor
            Public DivDebug As Divisor
            Public DivCNS As Divisor
            Public SalFac As Single

            Public Sub New()
                GasList = New List(Of Tank)
            End Sub

        End Class

        ''' <summary>
        ''' DownloadComplete follows parsed headers and a written dump, DownloadStatus carries an
        ''' eDownloadStatusMessage value with a percent, DownloadError carries an eDownloadError
        ''' value, and ProfilesComplete follows the last requested profile.
        ''' </summary>
        Public Event DownloadComplete()
        Public Event DownloadStatus(ByVal msgStatus As Integer, ByVal dlPercent As Integer)
        Public Event DownloadError(ByVal ErrNr As Integer, ByVal ErrMsg As String)
        Public Event ProfilesComplete()

        ''' <summary>
        ''' Declared WithEvents so the DataReceived handler follows whichever instance InitComPort
        ''' assigns here.
        ''' </summary>
        Private WithEvents SerialPort1 As New System.IO.Ports.SerialPort

        ''' <summary>
        ''' Timer1 (3000 ms) reports a receive timeout, Timer2 (200 ms) counts TimerVar down to
        ''' detect a quiet line, and Timer3 (30 s) sends the text request while Command is SendText.
        ''' </summary>
        Private WithEvents Timer1 As New Windows.Forms.Timer
        Private WithEvents Timer2 As New Windows.Forms.Timer
        Private WithEvents Timer3 As New Windows.Forms.Timer

        Private Command As eCommand
        ''' <summary>
        ''' Send buffer, normally one byte. The idle-text reply replaces it with the ASCII bytes of
        ''' the text, so several senders ReDim it back to one element first.
        ''' </summary>
        Private Ausgabe(0) As Byte
        ''' <summary>
        ''' ArrHeader holds the raw header area, filled block by block or from the dump file.
        ''' ArrProfile holds one complete profile, including its three-byte terminator.
        ''' </summary>
        Private ArrHeader() As Byte
        Private ArrProfile() As Byte
        ''' <summary>
        ''' DiveblockCounter counts the 1024-byte blocks copied so far; DiveblockCount is the total,
        ''' 65536 / 1024 = 64.
        ''' </summary>
        Private DiveblockCounter As Integer
        Private DiveblockCount As Integer
        ''' <summary>
        ''' Timer2 ticks left before the line counts as quiet. It is reset to 10 whenever enough
        ''' bytes arrive, so about 2 seconds of silence (10 × 200 ms) ends a transfer step.
        ''' </summary>
        Private TimerVar As Integer
        ''' <summary>
        ''' Set once the device has accepted a request; until then Timer2 ignores quiet periods.
        ''' </summary>
        Private TransferStarted As Boolean
        ''' <summary>
        ''' Dives keyed by start-time ticks, so enumeration yields them oldest first.
        ''' </summary>
        Private DiveDict As New SortedDictionary(Of Long, Dive)
        ''' <summary>
        ''' Maps a dive's header slot ID to its index in m_DiveList.
        ''' </summary>
        Private IndexDict As New Dictionary(Of Integer, Integer)
        ''' <summary>
        ''' Dive IDs still to fetch. This is the same list object the caller passed in, and it is
        ''' consumed from its end.
        ''' </summary>
        Private ProfileIDs As List(Of Integer)
        ''' <summary>
        ''' Collects 100-byte profile chunks until the quiet period hands them to ReadLastBytes.
        ''' </summary>
        Private ProfileList As New List(Of Byte)
        ''' <summary>
        ''' Number of IDs originally requested; the base for the profile progress percent.
        ''' </summary>
        Private ProfileCount As Integer
        Private Inbuffersize As Integer = 4096
        Private Headersize As Integer = 65536
        Private Importblocksize As Integer = 1024
        Private ReceiveTimeOut1 As Integer = 3000
        Private ReceiveTimeOut2 As Integer = 200
        ''' <summary>
        ''' Failed terminator checks for the current profile. It is reset after a success or after
        ''' three failures.
        ''' </summary>
        Private RetryCounter As Integer
        Private m_UseExitTime As Boolean = False
        Private m_IdleText As String = "Select dives..."
        Private m_FrogFirmware As System.Version

        ''' <summary>
        ''' The input and output dump paths point at the same file, so a dump written during a
        ''' header download can later be read back with m_ReadFromBinary set.
        ''' </summary>
        Public Sub New()
            m_PortName = ""
            m_BinaryOutputfile = Common.AppDataPath & "Frog.bin"
            m_BinaryInputfile = Common.AppDataPath & "Frog.bin"
            m_WriteToBinary = False
            m_ReadFromBinary = False
            m_SkipComputerInfo = True

            Timer1.Stop()
            Timer1.Interval = ReceiveTimeOut1
            Timer2.Stop()
            Timer2.Interval = ReceiveTimeOut2
            Timer3.Stop()
            Timer3.Interval = 30000
        End Sub

        Public Property UseExitTime() As Boolean
            Get
                Return m_UseExitTime
            End Get
            Set(ByVal value As Boolean)
                m_UseExitTime = value
            End Set
        End Property

        ''' <summary>
        ''' Text sent back when the device replies 110; only its first 15 characters are sent.
        ''' </summary>
        Public Property IdleText() As String
            Get
                Return m_IdleText
            End Get
            Set(ByVal value As String)
                m_IdleText = value
            End Set
        End Property

        ''' <summary>
        ''' Set from every parsed header, so it ends up with the values from the last dive slot
        ''' read.
        ''' </summary>
        Public ReadOnly Property FrogFirmware() As Version
            Get
                Return m_FrogFirmware
            End Get
        End Property

#Region "Override"
        Public Overrides ReadOnly Property DiveComputerName() As String
            Get
                Return "Frog"
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Starts a header download. A fresh port is opened, &amp;HBB is sent with a threshold of 1
        ''' so the single reply byte reaches DataReceived, and all three timers start. With
        ''' m_ReadFromBinary set, no port is used and the dump file is parsed at once. The port
        ''' stays open afterwards, and the private DownloadProfiles writes to it without reopening
        ''' it.
        ''' </summary>
        Public Sub DownloadDiveList()
            ' Headersize is 65536, so ArrHeader gets indices 0 to 65535 for 64 blocks.
            ReDim ArrHeader(Headersize - 1)
            If Not m_ReadFromBinary Then
                InitComPort()
                DiveblockCounter = 0
                DiveblockCount = CInt(Headersize / Importblocksize)
                TimerVar = 10
                TransferStarted = False

                Try
                    Command = eCommand.DownloadHeaders
                    SerialPort1.Open()
                    SerialPort1.DiscardInBuffer()

                    SerialPort1.ReceivedBytesThreshold = 1
                    ReDim Ausgabe(0)

                    Ausgabe(0) = &HBB

                    SerialPort1.Write(Ausgabe, 0, 1)
                    Timer1.Start()
                    Timer2.Start()
                    Timer3.Start()

                    RaiseEvent DownloadStatus(eDownloadStatusMessage.DL_CONNECTED, 0)
                Catch ex As Exception
                    ' Any failure opening or writing the port is reported as the device not being
                    ' on the port, with Err.Description as the text.
                    RaiseEvent DownloadError(eDownloadError.DLE_DEVICE_NOT_ON_PORT, Err.Description)
                End Try
            Else
                ReadBinary()
            End If
        End Sub

        ''' <summary>
        ''' Fetches profiles for DiveIDs, which must be IDs placed in IndexDict by ReadHeader.
        ''' Without m_ReadFromBinary it reuses the open port and sends the profile request directly.
        ''' Otherwise it reopens the port and sends &amp;HBB first, so a reply of 77 in profile mode
        ''' leads on to the profile request.
        ''' </summary>
        Public Sub DownloadProfiles(ByVal DiveIDs As List(Of Integer))
            ProfileIDs = DiveIDs
            ' ProfileCount keeps the original count because ProfileIDs shrinks as profiles finish.
            ProfileCount = DiveIDs.Count
            If Not m_ReadFromBinary Then
                RaiseEvent DownloadStatus(eDownloadStatusMessage.DL_PROFILE, 0)
                DownloadProfiles()
            Else
                ProfileList.Clear()

                TimerVar = 10
                TransferStarted = False

                Command = eCommand.DownloadProfiles
                ReDim Ausgabe(0)
                InitComPort()
                SerialPort1.Open()
                SerialPort1.DiscardInBuffer()

                SerialPort1.ReceivedBytesThreshold = 1
                Ausgabe(0) = &HBB
                SerialPort1.Write(Ausgabe, 0, 1)
                Timer1.Start()
                Timer2.Start()

                RaiseEvent DownloadStatus(eDownloadStatusMessage.DL_PROFILE, 0)
            End If
        End Sub

#Region "Private"
        ''' <summary>
        ''' Requests the profile for the last ID in ProfileIDs. It clears the chunk buffer, rearms
        ''' the quiet countdown, sends 102 and waits for a one-byte reply. Timer3 is stopped here
        ''' and stays off for the rest of the profile sequence.
        ''' </summary>
        Private Sub DownloadProfiles()
            Try
                ProfileList.Clear()

                TimerVar = 10
                TransferStarted = False

                Command = eCommand.DownloadProfiles
                ReDim Ausgabe(0)
                SerialPort1.DiscardInBuffer()

                SerialPort1.ReceivedBytesThreshold = 1
                Ausgabe(0) = 102
                SerialPort1.Write(Ausgabe, 0, 1)
                Timer1.Start()
                Timer2.Start()
                Timer3.Stop()
            Catch ex As Exception
                RaiseEvent DownloadError(eDownloadError.DLE_DEVICE_NOT_ON_PORT, Err.Description)
            End Try
        End Sub

        ''' <summary>
        ''' Closes any open port, ignoring close errors, and replaces it with a new SerialPort. The
        ''' new port uses 115200 baud, 8 data bits, one stop bit, no parity, a 4096-byte read buffer
        ''' and DTR off. Because the field is WithEvents, the handler attaches to the new instance.
        ''' An empty m_PortName keeps the SerialPort default name.
        ''' </summary>
        Private Sub InitComPort()
            If SerialPort1.IsOpen Then
                Try
                    SerialPort1.Close()
                Catch ex As Exception

                End Try
            End If
            SerialPort1 = New System.IO.Ports.SerialPort
            If m_PortName <> "" Then
                SerialPort1.PortName = m_PortName
            End If

            SerialPort1.BaudRate = 115200 'Baud115200
            SerialPort1.DataBits = 8 '8Bit Daten

            SerialPort1.StopBits = StopBits.One '1 Stoppbit
            SerialPort1.Parity = Parity.None 'KeinParity
            SerialPort1.ReadBufferSize = Inbuffersize
            SerialPort1.DtrEnable = False
        End Sub

        ''' <summary>
        ''' Parses ArrHeader as consecutive 256-byte slots. A slot starting with the 16-bit value
        ''' 64250 becomes a Dive whose ID is the number of such slots before it. Any other slot is
        ''' skipped by reading its remaining 254 bytes, so both branches advance 256 bytes and stay
        ''' aligned. Dives are collected in DiveDict by start time, then copied into m_DiveList in
        ''' date order with 1-based numbers, and IndexDict records where each ID landed.
        ''' </summary>
        Private Sub ReadHeader()
            Dim Buffer() As Byte
            Dim msReader As New MemoryStream(ArrHeader)
            Dim bwrDiveheader As New BinaryReader(msReader)
            Dim FrogH As FrogHeader
            Dim counter, tmpInt32 As Integer
            Dim Depth As Double

            m_DiveList.Clear()
            DiveDict.Clear()
            IndexDict.Clear()

            counter = 0

            ' Stops once 256 or fewer bytes remain, so the final slot of the area is never parsed.
            While bwrDiveheader.BaseStream.Position < (bwrDiveheader.BaseStream.Length - 256)
                tmpInt32 = bwrDiveheader.ReadUInt16

                If tmpInt32 = 64250 Then
                    FrogH = New FrogHeader

                    Dim FrogDive As New Dive
                    FrogDive.ID = counter
                    FrogDive.Tag = FrogH

                    counter += 1
                    ' Six bytes after the marker are skipped, then one byte is read and discarded.
                    Buffer = bwrDiveheader.ReadBytes(3)
                    Buffer = bwrDiveheader.ReadBytes(3)
                    tmpInt32 = bwrDiveheader.ReadByte

                    Dim Month As Integer = bwrDiveheader.ReadByte
                    Dim Day As Integer = bwrDiveheader.ReadByte
                    Dim Year As Integer = 2000 + bwrDiveheader.ReadByte
                    Dim Hour As Integer = bwrDiveheader.ReadByte
                    Dim Minute As Integer = bwrDiveheader.ReadByte
                    ' This timestamp is treated as the end of the dive; the start is derived from
                    ' it below.
                    Dim GefundeneZeit As New DateTime(Year, Month, Day, Hour, Minute, 0)

                    Depth = bwrDiveheader.ReadUInt16 / 100.0
                    FrogDive.Depth = Depth
                    ' Divetime is in minutes, and a seconds byte above 30 rounds it up. Example:
                    ' 45 minutes and 31 seconds becomes 46, and an end of 10:50 gives a start of
                    ' 10:04.
                    FrogDive.Divetime = bwrDiveheader.ReadUInt16
                    tmpInt32 = bwrDiveheader.ReadByte
                    If tmpInt32 > 30 Then FrogDive.Divetime += 1

                    GefundeneZeit = GefundeneZeit.AddMinutes(-FrogDive.Divetime)
                    FrogDive.Divedate = GefundeneZeit

                    FrogDive.Entrytime = Converter.Format.ToEntrytime(GefundeneZeit)

                    Dim Watertemp As Double
                    ' Stored in tenths, so a raw 215 becomes 21.5.
                    Watertemp = bwrDiveheader.ReadUInt16
                    Watertemp /= 10.0
                    FrogDive.Watertemp = Watertemp

                    tmpInt32 = bwrDiveheader.ReadUInt16 'Air-Pressure (16)

                    FrogDive.Altitude = Converter.Geo.AirPressureToAltitude(tmpInt32)

                    tmpInt32 = bwrDiveheader.ReadUInt16 'Surface-Interval in Minuten (20)
                    ' m_DiveList is filled only after this loop, so the earlier dive comes from those read so far.
                    Dim PrevDive As Dive = DiveDict.Values.LastOrDefault(Function(d) d.Divedate < GefundeneZeit)
                    ' The gap runs from the end of the previous dive (its start plus its Divetime)
                    ' to this dive's start. Only a gap shorter than the header value marks the
                    ' dive as repetitive. Example: a previous start of 09:00 lasting 40 minutes
                    ' and this start at 10:04 give 24 minutes, which is repetitive if the header
                    ' holds 60.
                    If PrevDive IsNot Nothing Then
                        Dim ts As TimeSpan = GefundeneZeit.Subtract(PrevDive.Divedate)
                        ts = ts.Subtract(TimeSpan.FromMinutes(PrevDive.Divetime))
                        If ts.TotalMinutes < tmpInt32 Then
                            FrogDive.Rep = True
                            FrogDive.Surfint = Converter.Format.ToSurfaceInterval(ts)
                        End If
                    End If
                    ' Three gas entries of two bytes each. The first byte of each becomes the
                    ' Tank's third constructor argument and the second byte is skipped. Tanks
                    ' start with ID -1.
                    FrogH.GasList.Clear()
                    For i As Long = 0 To 2
                        FrogH.GasList.Add(New Tank(-1, "", CSng(bwrDiveheader.ReadByte)))
                        bwrDiveheader.ReadByte()
                    Next
                    ' The stored gas number is 1-based, so 1 selects GasList(0). That tank is
                    ' marked active and given ID 0.
                    FrogH.CurGas = bwrDiveheader.ReadByte - 1
                    FrogDive.O2 = FrogH.GasList(FrogH.CurGas).O2
                    FrogH.GasList(FrogH.CurGas).Active = True
                    FrogH.GasList(FrogH.CurGas).ID = 0

                    m_FrogFirmware = New Version(bwrDiveheader.ReadByte, bwrDiveheader.ReadByte)
                    tmpInt32 = bwrDiveheader.ReadUInt16 'Profilelength
                    FrogDive.ProfileInt = bwrDiveheader.ReadByte 'Current Profileinterval (40)

                    ' Each divisor byte is split through its binary string: the last four digits
                    ' give D0_Count and the leading four give D1_Size. D2 starts at D0_Count, and
                    ' D3 starts at -1 to mean nothing read yet.
                    tmpInt32 = bwrDiveheader.ReadByte 'Divisors (41) ...
                    FrogH.DivTemp.D0_Count = CInt(Converter.Binary.BinToDez(Right(Converter.Binary.DezToBin(tmpInt32), 4), False))
                    FrogH.DivTemp.D1_Size = CInt(Converter.Binary.BinToDez(Left(Converter.Binary.DezToBin(tmpInt32), 4), False))
                    FrogH.DivTemp.D2 = FrogH.DivTemp.D0_Count
                    FrogH.DivTemp.D3 = -1

                    tmpInt32 = bwrDiveheader.ReadByte
                    FrogH.DivDeco.D0_Count = CInt(Converter.Binary.BinToDez(Right(Converter.Binary.DezToBin(tmpInt32), 4), False))
                    FrogH.DivDeco.D1_Size = CInt(Converter.Binary.BinToDez(Left(Converter.Binary.DezToBin(tmpInt32), 4), False))
                    FrogH.DivDeco.D2 = FrogH.DivDeco.D0_Count
                    FrogH.DivDeco.D3 = -1

                    tmpInt32 = bwrDiveheader.ReadByte
                    FrogH.DivGF.D0_Count = CInt(Converter.Binary.BinToDez(Right(Converter.Binary.DezToBin(tmpInt32), 4), False))
                    FrogH.DivGF.D1_Size = CInt(Converter.Binary.BinToDez(Left(Converter.Binary.DezToBin(tmpInt32), 4), False))
                    FrogH.DivGF.D2 = FrogH.DivGF.D0_Count
                    FrogH.DivGF.D3 = -1

                    tmpInt32 = bwrDiveheader.ReadByte
                    FrogH.DivPO2.D0_Count = CInt(Converter.Binary.BinToDez(Right(Converter.Binary.DezToBin(tmpInt32), 4), False))
                    FrogH.DivPO2.D1_Size = CInt(Converter.Binary.BinToDez(Left(Converter.Binary.DezToBin(tmpInt32), 4), False))
                    FrogH.DivPO2.D2 = FrogH.DivPO2.D0_Count
                    FrogH.DivPO2.D3 = -1

                    tmpInt32 = bwrDiveheader.ReadByte
                    FrogH.DivDebug.D0_Count = CInt(Converter.Binary.BinToDez(Right(Converter.Binary.DezToBin(tmpInt32), 4), False))
                    FrogH.DivDebug.D1_Size = CInt(Converter.Binary.BinToDez(Left(Converter.Binary.DezToBin(tmpInt32), 4), False))
                    FrogH.DivDebug.D2 = FrogH.DivDebug.D0_Count
                    FrogH.DivDebug.D3 = -1

                    tmpInt32 = bwrDiveheader.ReadByte
                    FrogH.DivCNS.D0_Count = CInt(Converter.Binary.BinToDez(Right(Converter.Binary.DezToBin(tmpInt32), 4), False))
                    FrogH.DivCNS.D1_Size = CInt(Converter.Binary.BinToDez(Left(Converter.Binary.DezToBin(tmpInt32), 4), False))
                    FrogH.DivCNS.D2 = FrogH.DivCNS.D0_Count
                    FrogH.DivCNS.D3 = -1

                    ' Stored in hundredths; zero is replaced by 1 because ReadProfile divides by
                    ' it.
                    FrogH.SalFac = bwrDiveheader.ReadByte '46
                    FrogH.SalFac /= 100
                    If FrogH.SalFac = 0 Then FrogH.SalFac = 1

                    FrogDive.CNS = CStr(bwrDiveheader.ReadByte) ' 47
                    ' From here to the 199-byte skip, values are read only to move the reader
                    ' forward; none are stored.
                    tmpInt32 = CInt(bwrDiveheader.ReadUInt16 / 100.0) 'O2 Average 48,49
                    tmpInt32 = CInt(bwrDiveheader.ReadUInt16 / 60) 'Time Dive R 50
                    tmpInt32 = bwrDiveheader.ReadByte 'Time Dive h 52
                    tmpInt32 = bwrDiveheader.ReadByte 'Time Dive mm 53
                    tmpInt32 = bwrDiveheader.ReadByte 'Time Dive ss 54

                    tmpInt32 = bwrDiveheader.ReadUInt16 'Maxtemp 55
                    tmpInt32 = bwrDiveheader.ReadByte '57
                    tmpInt32 = bwrDiveheader.ReadUInt16 'ProfileLength 60

                    ' Skipping 199 bytes makes the slot exactly 256 bytes long, counted from its
                    ' marker.
                    bwrDiveheader.ReadBytes(199)   '61 - 259
                    ' A second dive with the same start time gets its ID added to the ticks, so
                    ' both are kept and it sorts just after the first.
                    If Not DiveDict.ContainsKey(FrogDive.Divedate.Ticks) Then
                        DiveDict.Add(FrogDive.Divedate.Ticks, FrogDive)
                    Else
                        ' Dive at the same time
                        DiveDict.Add(FrogDive.Divedate.Ticks + FrogDive.ID, FrogDive)
                    End If
                Else
                    ' A non-dive slot: the 2 marker bytes plus 254 keep the 256-byte stride.
                    bwrDiveheader.ReadBytes(254)
                End If
            End While

            ' DiveDict enumerates in ascending start time, so Number runs 1, 2, 3 from the oldest
            ' dive. IndexDict maps each slot ID to its list position for ReadProfile.
            For Each KeyV As KeyValuePair(Of Long, Dive) In DiveDict
                IndexDict.Add(CInt(KeyV.Value.ID), m_DiveList.Count)
                DiveDict.Item(KeyV.Key).Number = m_DiveList.Count + 1
                m_DiveList.Add(KeyV.Value)
            Next

            bwrDiveheader.Close()
            msReader.Close()
            RaiseEvent DownloadComplete()
        End Sub

        ''' <summary>
        ''' Decodes ArrProfile into the dive whose ID is last in ProfileIDs, found through IndexDict
        ''' and m_DiveList. Samples start at offset 256. Each sample has a 16-bit value and a
        ''' control byte, followed by optional event and gas bytes and then whichever divisor fields
        ''' are due. The values go into a ProfileBuilder, whose series are stored on the dive
        ''' together with its active tanks. Any exception is shown in a message box and closes the
        ''' port.
        ''' </summary>
        Private Sub ReadProfile()
            Try
                Dim Watertemp As Single
                Dim ascent As Integer
                Dim DurBlock As Integer = 256
                Dim strBinProfileBlockName As String
                Dim PresHigh As Boolean = False
                Dim PresLow As Boolean = False
                Dim DecoBlock As Integer
                Dim DecoDuration As Integer
                Dim GasBlock As Boolean = False
                Dim Deco As Boolean = False
                Dim CurrentChamber As Boolean
                Dim blockcounter As Integer
                Dim ProfileBuilder As New Logbook.ProfileBuilder

                ' Must run before ReadLastBytes removes this ID from ProfileIDs.
                Dim lastProfileId As Integer = ProfileIDs.Item(ProfileIDs.Count - 1)
                Dim idx As Integer = IndexDict.Item(lastProfileId)
                Dim Divedata As Dive = m_DiveList.Item(idx)
                ' The FrogHeader from ReadHeader supplies the gas list, divisors and SalFac; its
                ' countdowns and gas flags are changed in place.
                Dim FH As FrogHeader = CType(Divedata.Tag, FrogHeader)

                ' The bound keeps each sample start at least seven bytes before the end, where the
                ' three terminator bytes sit.
                For p As Integer = DurBlock To ArrProfile.Length - 7
                    Dim BlockSize As Integer = 0
                    GasBlock = False

                    ' The first two bytes are divided by 100 and by SalFac, then clamped at 0. A
                    ' raw 1250 with SalFac 1.0 gives 12.5.
                    Watertemp = CSng(BitConverter.ToUInt16(ArrProfile, p) / 100.0)
                    Watertemp /= FH.SalFac
                    If Watertemp < 0 Then Watertemp = 0

                    ' In the control byte, the last seven binary digits count the bytes that
                    ' follow it in this sample. The leading digit flags an event byte at p + 3.
                    strBinProfileBlockName = Converter.Binary.DezToBin(ArrProfile(p + 2))
                    blockcounter = CInt(Converter.Binary.BinToDez(Right(strBinProfileBlockName, 7), False))
                    CurrentChamber = CBool(Left(strBinProfileBlockName, 1))
                    ' In the event byte, the last four binary digits pick a flag: 1 sets PresLow,
                    ' 2 sets PresHigh, and other values change nothing. Neither flag is cleared
                    ' again, so once set it stays on for every later sample. The third character
                    ' of the binary string marks a following gas byte.
                    If CurrentChamber Then
                        strBinProfileBlockName = Converter.Binary.DezToBin(ArrProfile(p + 3))
                        Dim B As Integer = CInt(Converter.Binary.BinToDez(Right(strBinProfileBlockName, 4), False))
                        Select Case B
                            Case 0
                            Case 1
                                PresLow = True
                            Case 2
                                PresHigh = True
                            Case 3

                            Case 4

                            Case 5

                            Case 6

                            Case 7

                        End Select
                        If Mid(strBinProfileBlockName, 3, 1) = "1" Then GasBlock = True
                        BlockSize += 1
                    End If

                    ' The gas byte is 1-based like the header's. Only indices 1 up to
                    ' GasList.Count - 1 are taken; anything else falls back to gas 0. A newly used
                    ' tank gets the next free ID from GetNextTankID.
                    If GasBlock Then
                        FH.CurGas = ArrProfile(p + 3 + BlockSize) - 1
                        If FH.CurGas > 0 AndAlso FH.CurGas < FH.GasList.Count Then
                            FH.GasList(FH.CurGas).Active = True
                            If FH.GasList(FH.CurGas).ID = -1 Then FH.GasList(FH.CurGas).ID = GetNextTankID(FH)
                        Else
                            FH.CurGas = 0
                        End If
                        BlockSize += 1
                    End If

                    ' Divisor fields come in a fixed order (temperature, deco, GF, PO2, debug,
                    ' CNS), each at p + 3 + BlockSize, so the order here must match the data. A
                    ' due field is read and BlockSize grows by its D1_Size; otherwise its
                    ' countdown drops by one. Temperature is a signed 16-bit value in tenths,
                    ' converted to whole units by CInt.
                    If FH.DivTemp.D0_Count > 0 And FH.DivTemp.D2 = 1 Then
                        FH.DivTemp.D3 = CInt(BitConverter.ToInt16(ArrProfile, p + 3 + BlockSize) / 10.0)
                        BlockSize += FH.DivTemp.D1_Size
                        FH.DivTemp.D2 = FH.DivTemp.D0_Count
                    Else
                        FH.DivTemp.D2 -= 1
                    End If

                    If FH.DivDeco.D0_Count > 0 And FH.DivDeco.D2 = 1 Then
                        FH.DivDeco.D3 = BitConverter.ToUInt16(ArrProfile, p + 3 + BlockSize)
                        BlockSize += FH.DivDeco.D1_Size
                        FH.DivDeco.D2 = FH.DivDeco.D0_Count
                    Else
                        FH.DivDeco.D2 -= 1
                    End If

                    ' D3 stays -1 until the first deco value is read, so earlier samples keep the
                    ' previous state. A first byte from GetHexBytes above zero means deco, with
                    ' the second byte as DecoDuration; otherwise the second byte is taken as
                    ' ascent. Divedata.Deco stays true once any sample shows deco.
                    If FH.DivDeco.D3 > -1 Then
                        DecoBlock = Converter.Binary.GetHexBytes(FH.DivDeco.D3, 1, False)
                        If DecoBlock > 0 Then
                            Deco = True
                            Divedata.Deco = True
                            DecoDuration = Converter.Binary.GetHexBytes(FH.DivDeco.D3, 2, False)
                        Else
                            Deco = False
                            ascent = Converter.Binary.GetHexBytes(FH.DivDeco.D3, 2, False)
                        End If
                    End If

                    ' GF, PO2 and debug fields are only stepped over; their bytes are not stored.
                    If FH.DivGF.D0_Count > 0 And FH.DivGF.D2 = 1 Then
                        BlockSize += FH.DivGF.D1_Size
                        FH.DivGF.D2 = FH.DivGF.D0_Count
                    Else
                        FH.DivGF.D2 -= 1
                    End If

                    If FH.DivPO2.D0_Count > 0 And FH.DivPO2.D2 = 1 Then
                        BlockSize += FH.DivPO2.D1_Size
                        FH.DivPO2.D2 = FH.DivPO2.D0_Count
                    Else
                        FH.DivPO2.D2 -= 1
                    End If

                    If FH.DivDebug.D0_Count > 0 And FH.DivDebug.D2 = 1 Then
                        BlockSize += FH.DivDebug.D1_Size
                        FH.DivDebug.D2 = FH.DivDebug.D0_Count
                    Else
                        FH.DivDebug.D2 -= 1
                    End If

                    ' CNS is a single byte kept in D3, so it repeats on every sample until the
                    ' next reading.
                    If FH.DivCNS.D0_Count > 0 And FH.DivCNS.D2 = 1 Then
                        FH.DivCNS.D3 = ArrProfile(p + 3 + BlockSize)
                        BlockSize += FH.DivCNS.D1_Size
                        FH.DivCNS.D2 = FH.DivCNS.D0_Count
                    Else
                        FH.DivCNS.D2 -= 1
                    End If

                    ' Each sample appends to series 1, 2, 4 and 5. Series 2 gets the last
                    ' temperature reading and the current tank's ID.
                    ProfileBuilder.Append1(Watertemp, Deco, False, PresLow, PresHigh, False)
                    ProfileBuilder.Append2(CSng(FH.DivTemp.D3), 0, FH.GasList(FH.CurGas).ID, 0)

                    ProfileBuilder.Append4(DecoDuration, ascent, DecoBlock)
                    ProfileBuilder.Append5(0.0, 0.0, 0.0, 0.0, CSng(FH.DivCNS.D3), 0.0)
                    ' Together with the Next step, the loop advances by 3 plus the control-byte
                    ' count. A count of 5 at p = 256 puts the next sample at 264.
                    p += 2 + blockcounter
                Next
                ' After all samples the builder post-processes its series, and Airtemp is then
                ' taken from MaxTemp(True).
                ProfileBuilder.FixZeroValuesAtStart()
                ProfileBuilder.CalcValues()

                Divedata.Airtemp = ProfileBuilder.MaxTemp(True)
                Divedata.Profile = ProfileBuilder.Item(1)
                Divedata.Profile2 = ProfileBuilder.Item(2)
                Divedata.Profile4 = ProfileBuilder.Item(4)
                Divedata.Profile5 = ProfileBuilder.Item(5)
                ' Only tanks that are active and have an ID above 0 are added.
                For Each t As Tank In FH.GasList
                    If t.Active AndAlso t.ID > 0 Then
                        Divedata.TankList.Add(t)
                    End If
                Next
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Frog Parse Profile", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If SerialPort1.IsOpen Then SerialPort1.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Saves the raw header area to m_BinaryOutputfile, replacing any existing file, so
        ''' ReadBinary can parse it later. It raises DownloadComplete itself, and the caller then
        ''' runs ReadHeader, which raises it again.
        ''' </summary>
        Private Sub WriteBinary()
            If m_BinaryOutputfile = "" Then Return

            RaiseEvent DownloadStatus(eDownloadStatusMessage.DL_WRITE_BINARY, 98)
            Dim fsBinaryData As New FileStream(m_BinaryOutputfile, FileMode.Create, FileAccess.Write)
            Dim bwrBinaryData As New BinaryWriter(fsBinaryData)

            bwrBinaryData.Write(ArrHeader)
            bwrBinaryData.Close()
            fsBinaryData.Close()
            RaiseEvent DownloadStatus(eDownloadStatusMessage.DL_COMPLETE, 100)
            RaiseEvent DownloadComplete()
        End Sub

        ''' <summary>
        ''' Loads the dump written by WriteBinary into ArrHeader and parses it. ArrHeader takes the
        ''' file's length, so the slot loop covers whatever size was saved.
        ''' </summary>
        Private Sub ReadBinary()
            ArrHeader = System.IO.File.ReadAllBytes(m_BinaryInputfile)
            ReadHeader()
        End Sub

#End Region

        ''' <summary>
        ''' ReceivedBytesThreshold doubles as the mode: 1 awaits a single reply byte, 100 means
        ''' profile chunks, and any other value (1024) means header blocks. Nothing happens until a
        ''' threshold's worth of bytes is waiting. Each time that point is reached, Timer1 stops and
        ''' the quiet countdown resets. SerialPort raises this event on a secondary thread, so the
        ''' events raised here run on that thread too.
        ''' </summary>
        Private Sub SerialPort1_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived
            Dim EmpfangByte(SerialPort1.ReceivedBytesThreshold - 1) As Byte
            Dim i As Long

            If SerialPort1.BytesToRead >= SerialPort1.ReceivedBytesThreshold Then
                Timer1.Stop()
                TimerVar = 10

                If SerialPort1.ReceivedBytesThreshold = 1 Then
                    Dim FirstByte As Byte = CByte(SerialPort1.ReadByte)
                    ' Reply 77 moves on according to Command. For headers the threshold becomes
                    ' 1024 and 97 is sent; for profiles 102 is sent and another single reply is
                    ' awaited.
                    If FirstByte = 77 Then
                        Select Case Command
                            Case eCommand.DownloadHeaders
                                TransferStarted = True
                                DiveblockCount = CInt(Headersize / Importblocksize)
                                SerialPort1.ReceivedBytesThreshold = Importblocksize
                                Ausgabe(0) = 97
                                SerialPort1.Write(Ausgabe, 0, 1)
                            Case eCommand.DownloadProfiles
                                SerialPort1.ReceivedBytesThreshold = 1
                                Ausgabe(0) = 102
                                SerialPort1.Write(Ausgabe, 0, 1)
                        End Select
                    ElseIf FirstByte = 102 Then
                        TransferStarted = True
                        SerialPort1.ReceivedBytesThreshold = 100
                        Ausgabe(0) = CByte(ProfileIDs.Item(ProfileIDs.Count - 1))
                        SerialPort1.Write(Ausgabe, 0, 1)
                    ElseIf FirstByte = 110 Then
                        Dim msg As String
                        If m_IdleText.Length > 15 Then
                            msg = m_IdleText.Substring(0, 15)
                        Else
                            msg = m_IdleText
                        End If
                        Ausgabe = System.Text.Encoding.ASCII.GetBytes(msg)
                        SerialPort1.Write(Ausgabe, 0, Ausgabe.Length)
                    Else
                        RaiseEvent DownloadError(eDownloadError.DLE_DEVICE_NOT_ON_PORT, "Wrong response byte: " & FirstByte)
                    End If
                ElseIf SerialPort1.ReceivedBytesThreshold = 100 Then
                    SerialPort1.Read(EmpfangByte, 0, SerialPort1.ReceivedBytesThreshold)
                    For i = 0 To SerialPort1.ReceivedBytesThreshold - 1
                        ProfileList.Add(EmpfangByte(CInt(i)))
                    Next
                Else
                    ' Header mode copies each block to offset DiveblockCounter × 1024, so block 3
                    ' fills ArrHeader(3072) to ArrHeader(4095).
                    SerialPort1.Read(EmpfangByte, 0, SerialPort1.ReceivedBytesThreshold)
                    For i = 0 To Importblocksize - 1
                        ArrHeader(CInt(i + DiveblockCounter * Importblocksize)) = EmpfangByte(CInt(i))
                    Next
                    DiveblockCounter += 1
                    ' Progress is (blocks + 1) × 100 / 66: 3 after the first block and 98 after
                    ' the 64th.
                    RaiseEvent DownloadStatus(eDownloadStatusMessage.DL_RECEIVING_DATA, CInt((DiveblockCounter + 1) * 100 / (DiveblockCount + 2)))

                    ' After the 64th block the timers stop and Command becomes SendText, which
                    ' lets Timer3 send its text request. An optional dump is written and the
                    ' headers are parsed.
                    If DiveblockCounter = DiveblockCount Then
                        RaiseEvent DownloadStatus(eDownloadStatusMessage.DL_DOWNLOADING_DATA, CInt((DiveblockCount - 1) * 100 / DiveblockCount))
                        Timer1.Stop()
                        Timer2.Stop()
                        Command = eCommand.SendText
                        If m_WriteToBinary Then WriteBinary()
                        ReadHeader()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Fires 3 seconds after a request unless DataReceived has stopped it, and stops itself so
        ''' the error is reported once.
        ''' </summary>
        Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
            Timer1.Stop()
            RaiseEvent DownloadError(eDownloadError.DLE_COMMUNICATION_RECEIVE_TIMEOUT, "")
        End Sub

        ''' <summary>
        ''' Every 200 ms TimerVar drops by one, and DataReceived resets it to 10, so reaching 0
        ''' means about 2 seconds without a full threshold of bytes. Before TransferStarted is set,
        ''' this only rearms the count.
        ''' </summary>
        Private Sub Timer2_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer2.Tick
            TimerVar -= 1
            If TimerVar <= 0 Then
                TimerVar = 10
                If TransferStarted Then
                    Timer2.Stop()
                    Select Case Command
                        Case eCommand.DownloadHeaders
                            ' A final header block can sit in the buffer without triggering
                            ' DataReceived. If exactly 1024 bytes are waiting and one block is
                            ' missing, ReceiveHelper takes it; otherwise the headers are reported
                            ' as incorrect.
                            If SerialPort1.BytesToRead = Importblocksize And DiveblockCounter = (DiveblockCount - 1) Then
                                ReceiveHelper()
                            Else
                                RaiseEvent DownloadError(eDownloadError.DLE_COMMUNICATION_INCORRECT_DATA, "")
                            End If
                        Case eCommand.DownloadProfiles
                            ' For profiles, the quiet period marks the end of the data, so the
                            ' tail is collected and checked.
                            TransferStarted = False
                            ReadLastBytes()
                    End Select
                End If
            End If
        End Sub

        ''' <summary>
        ''' Every 30 seconds while Command is SendText, discards pending input and sends &amp;H6E,
        ''' which is 110. The threshold goes back to 1 so a one-byte reply reaches DataReceived.
        ''' </summary>
        Private Sub Timer3_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer3.Tick
            If Command = eCommand.SendText Then
                SerialPort1.DiscardInBuffer()

                SerialPort1.ReceivedBytesThreshold = 1
                ReDim Ausgabe(0)

                Ausgabe(0) = &H6E

                SerialPort1.Write(Ausgabe, 0, 1)
            End If
        End Sub

        ''' <summary>
        ''' Joins the 100-byte chunks with the bytes still in the port into ArrProfile and accepts
        ''' the result only if it ends with 253, 253, 77. A good profile is parsed and its ID
        ''' removed. A bad one is requested again, and after three bad tries its ID is dropped
        ''' unparsed. While IDs remain, the next request is sent; otherwise 255 is sent, the port is
        ''' closed and ProfilesComplete is raised.
        ''' </summary>
        Private Sub ReadLastBytes()
            Dim EndPos As Integer

            ' With 300 bytes in ProfileList and 43 waiting, ArrProfile gets 343 elements.
            ReDim ArrProfile(ProfileList.Count + SerialPort1.BytesToRead - 1)
            Array.Copy(ProfileList.ToArray, ArrProfile, ProfileList.Count)
            SerialPort1.Read(ArrProfile, ProfileList.Count, SerialPort1.BytesToRead)

            EndPos = ArrProfile.Length - 3
            If EndPos >= 0 AndAlso _
               ArrProfile(EndPos) = 253 AndAlso _
               ArrProfile(EndPos + 1) = 253 AndAlso _
               ArrProfile(EndPos + 2) = 77 Then
                RetryCounter = 0
                ReadProfile()
                If ProfileIDs.Count > 0 Then ProfileIDs.RemoveAt(ProfileIDs.Count - 1)
                ' Progress counts finished IDs: with 4 requested and 3 left, (4 - 3) × 100 / 4 =
                ' 25.
                RaiseEvent DownloadStatus(eDownloadStatusMessage.DL_PROFILE, CInt((ProfileCount - ProfileIDs.Count) * 100 / ProfileCount))
            Else
                RetryCounter += 1
                If RetryCounter >= 3 Then
                    RetryCounter = 0
                    If ProfileIDs.Count > 0 Then ProfileIDs.RemoveAt(ProfileIDs.Count - 1)
                    RaiseEvent DownloadStatus(eDownloadStatusMessage.DL_PROFILE, CInt((ProfileCount - ProfileIDs.Count) * 100 / ProfileCount))
                End If
            End If

            If ProfileIDs.Count > 0 Then
                DownloadProfiles()
            Else
                Ausgabe(0) = 255
                If SerialPort1.IsOpen Then
                    SerialPort1.Write(Ausgabe, 0, 1)
                    SerialPort1.Close()
                End If
                RaiseEvent ProfilesComplete()
            End If
        End Sub

        ''' <summary>
        ''' Copies the final header block the same way DataReceived does and, once all 64 blocks are
        ''' in, finishes the header download. Only Timer2 calls it, when exactly one block is
        ''' waiting.
        ''' </summary>
        Private Sub ReceiveHelper()
            Dim EmpfangByte(SerialPort1.ReceivedBytesThreshold - 1) As Byte
            Dim i As Long

            SerialPort1.Read(EmpfangByte, 0, SerialPort1.ReceivedBytesThreshold)
            For i = 0 To Importblocksize - 1
                ArrHeader(CInt(i + DiveblockCounter * Importblocksize)) = EmpfangByte(CInt(i))
            Next
            DiveblockCounter += 1
            RaiseEvent DownloadStatus(eDownloadStatusMessage.DL_RECEIVING_DATA, CInt((DiveblockCounter + 1) * 100 / (DiveblockCount + 2)))

            If DiveblockCounter = DiveblockCount Then
                RaiseEvent DownloadStatus(eDownloadStatusMessage.DL_DOWNLOADING_DATA, CInt((DiveblockCount - 1) * 100 / DiveblockCount))
                Timer1.Stop()
                Timer2.Stop()
                Command = eCommand.SendText
                If m_WriteToBinary Then WriteBinary()
                ReadHeader()
            End If
        End Sub

        ''' <summary>
        ''' Returns one more than the highest tank ID in the list. IDs 0, -1, -1 give 1, and all -1
        ''' gives 0.
        ''' </summary>
        Private Function GetNextTankID(ByVal FrogH As FrogHeader) As Integer
            Dim max As Integer = -1
            For Each t As Tank In FrogH.GasList
                If t.ID > max Then
                    max = t.ID
                End If
            Next
            Return max + 1
        End Function

    End Class

End Namespace
