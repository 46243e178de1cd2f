Imports System.IO
Imports System.Drawing
Imports System.Windows
Imports Alrevo.Converter
Imports System.Resources
Imports System.Reflection

Namespace Alrevo.Download
	''' <summary>
	''' Class to download an OSTC dive computer.
	''' </summary>
	Public Class OSTC
		Inherits DownloadBase

		''' <summary>
		''' One command runs at a time: each public command reopens the port, sets exactly one
		''' command flag and sends a single command byte. The replies are handled in DataReceived
		''' according to that flag.
		''' </summary>
		Private WithEvents SerialPort1 As New System.IO.Ports.SerialPort
		Private WithEvents Timer1 As New System.Windows.Forms.Timer
		Private WithEvents Timer2 As New System.Windows.Forms.Timer
		Private WithEvents Timer3 As New System.Windows.Forms.Timer

		Private Const SizeEEPROM1 As Integer = 256
		Private Const SizeEEPROM2 As Integer = 256
		Private Const SizeEEPROM3 As Integer = 256

		Private Ausgabe(0) As Byte
		Private ArrHeader() As Byte
		Private ArrDives() As Byte
		Private DesatAfter As Integer
		Private DiveblockCounter As Integer
		Private DiveblockCount As Integer
		Private WriteDate As Boolean
		Private WriteToEEPROM As Boolean
		Private FingerPrint As Boolean
		Private ResetDeco As Boolean
		Private CalTemp As Boolean
		Private CmdReadEEPROM1 As Boolean
		Private CmdReadEEPROM2 As Boolean
		Private CmdReadEEPROM3 As Boolean
		Private CmdWriteEEPROM2 As Boolean
		Private CmdWriteEEPROM3 As Boolean
		Private CmdSaveTissueData As Boolean
		Private CmdGetScreenshot As Boolean
		Private TimerVar As Integer
		Private TransferStarted As Boolean

		'Variables to save EEPROM2 data
		Private ArrEEPROM2() As Byte

		'Variables to save EEPROM3 data
		Private ArrEEPROM3() As Byte

		Private GasList As New List(Of Logbook.Tank)
		Private CurGas As Integer
		Private SetP As Single
		Private SalFac As Single

		Private minPPO2 As Single
		Private maxPPO2 As Single

		Private ScreenBuffer As MemoryStream

#Region "Events"

		''' <summary>
		''' Triggers after download completes.
		''' </summary>
		Public Event DownloadComplete()

		''' <summary>
		''' Triggers during download.
		''' </summary>
		''' <param name="msgStatus">Download status.</param>
		''' <param name="dlPercent">Download percent.</param>
		Public Event DownloadStatus(ByVal msgStatus As Integer, ByVal dlPercent As Integer)

		''' <summary>
		''' Triggers when the download failed.
		''' </summary>
		''' <param name="ErrNr">Error number.</param>
		''' <param name="ErrMsg">Error description.</param>
		Public Event DownloadError(ByVal ErrNr As Integer, ByVal ErrMsg As String)

		''' <summary>
		''' Triggers during write operations.
		''' </summary>
		''' <param name="ByteCount">Sent byte count.</param>
		Public Event WriteStatus(ByVal ByteCount As Integer)

		''' <summary>
		''' Triggers after write operation completes.
		''' </summary>
		''' <param name="EEPROM">EEPROM number.</param>
		Public Event WriteComplete(ByVal EEPROM As Integer)


		''' <summary>
		''' Triggers when finger print of OSTC is received.
		''' </summary>
		Public Event FingerPrintReceived()

		''' <summary>
		''' Triggers when screenshot has been transferred from OSTC and parsed.
		''' </summary>
		''' <param name="bmp">Screenshot.</param>
		Public Event ScreenshotReceived(ByVal bmp As Bitmap)

#End Region


#Region "Properties"

		''' <summary>
		''' Define the water pressure (kPa).
		''' </summary>
		Public Property PressureWater() As Single
			Get
				Return m_PressureWater
			End Get
			Set(ByVal value As Single)
				m_PressureWater = value
			End Set
		End Property
		Private m_PressureWater As Single

		''' <summary>
		''' Define the air pressure (mbar) for altitude calculation.
		''' </summary>
		Public Property PressureAir() As Single
			Get
				Return m_PressureAir
			End Get
			Set(ByVal value As Single)
				m_PressureAir = value
			End Set
		End Property
		Private m_PressureAir As Single

		''' <summary>
		''' Set to true if data should be analyzed.
		''' </summary>
		Public Property AnalyzeData() As Boolean
			Get
				Return m_AnalyzeData
			End Get
			Set(ByVal value As Boolean)
				m_AnalyzeData = value
			End Set
		End Property
		Private m_AnalyzeData As Boolean = True

		''' <summary>
		''' Define the size of the receive buffer.
		''' </summary>
		Public Property Inbuffersize() As Integer
			Get
				Return m_Inbuffersize
			End Get
			Set(ByVal value As Integer)
				m_Inbuffersize = value
			End Set
		End Property
		Private m_Inbuffersize As Integer = 2048

		''' <summary>
		''' Define the header size (base = 256 + 10 for OSTC2).
		''' </summary>
		Public Property Headersize() As Integer
			Get
				Return m_Headersize
			End Get
			Set(ByVal value As Integer)
				m_Headersize = value
			End Set
		End Property
		Private m_Headersize As Integer = 266

		''' <summary>
		''' Define the logbook size.
		''' </summary>
		Public Property LogbookSize() As Long
			Get
				Return m_LogbookSize
			End Get
			Set(ByVal value As Long)
				m_LogbookSize = value
			End Set
		End Property
		Private m_LogbookSize As Long = 32768

		''' <summary>
		''' Define a package size of a complete dive.
		''' The download is receiving data from OSTC in blocks of the defined size.
		''' Standard block size is 1024.
		''' Set it to 128 if you are using a laptop or device which is limited in data transfer rates.
		''' </summary>
		Public Property Importblocksize() As Integer
			Get
				Return m_Importblocksize
			End Get
			Set(ByVal value As Integer)
				m_Importblocksize = value
			End Set
		End Property
		Private m_Importblocksize As Integer = 1024

		''' <summary>
		''' Define a timeout for operations on EEPROM 1.
		''' </summary>
		Public Property ReceiveTimeOut1() As Integer
			Get
				Return m_ReceiveTimeOut1
			End Get
			Set(ByVal value As Integer)
				m_ReceiveTimeOut1 = value
				Timer1.Interval = m_ReceiveTimeOut1 '3000
			End Set
		End Property
		Private m_ReceiveTimeOut1 As Integer = 3000

		''' <summary>
		''' Define a timeout for operations on EEPROM 2 and 3.
		''' </summary>
		Public Property ReceiveTimeOut2() As Integer
			Get
				Return m_ReceiveTimeOut2
			End Get
			Set(ByVal value As Integer)
				m_ReceiveTimeOut2 = value
				Timer2.Interval = m_ReceiveTimeOut2 '100
			End Set
		End Property
		Private m_ReceiveTimeOut2 As Integer = 100

		''' <summary>
		''' Download EEPROM 2 data automatically.
		''' </summary>
		Public Property AutoReadEEPROM2() As Boolean
			Get
				Return m_AutoReadEEPROM2
			End Get
			Set(ByVal value As Boolean)
				m_AutoReadEEPROM2 = value
			End Set
		End Property
		Private m_AutoReadEEPROM2 As Boolean = True

		''' <summary>
		''' Download EEPROM 3 data automatically.
		''' </summary>
		Public Property AutoReadEEPROM3() As Boolean
			Get
				Return m_AutoReadEEPROM3
			End Get
			Set(ByVal value As Boolean)
				m_AutoReadEEPROM3 = value
			End Set
		End Property
		Private m_AutoReadEEPROM3 As Boolean = True

		''' <summary>
		''' Restore tissue data after reconnect (OSTC2).
		''' </summary>
		Public Property AutoRestoreTissueData() As Boolean
			Get
				Return m_AutoRestoreTissueData
			End Get
			Set(ByVal value As Boolean)
				m_AutoRestoreTissueData = value
			End Set
		End Property
		Private m_AutoRestoreTissueData As Boolean = True

		''' <summary>
		''' If True, the exit time will be used for the dive date,
		''' otherwise the start time calculated by dive time will be used.
		''' Default value is False because older OSTC2 firmware versions don't save the exit time.
		''' </summary>
		Public Property UseExitTime() As Boolean
			Get
				Return m_UseExitTime
			End Get
			Set(ByVal value As Boolean)
				m_UseExitTime = value
			End Set
		End Property
		Private m_UseExitTime As Boolean = False

#Region "OSTC"

		''' <summary>
		''' Returns the serial nr of the OSTC.
		''' </summary>
		Public ReadOnly Property OstcSerial() As Integer
			Get
				Return m_OstcSerial
			End Get
		End Property
		Private m_OstcSerial As Integer

		''' <summary>
		''' Returns the OSTC voltage.
		''' Fully charged &lt; 4.00 V &lt; stop dive &lt; 3.60 V &lt; unsafe &lt; 3.10 V &lt; save zone
		''' </summary>
		Public ReadOnly Property OstcVoltage() As Single
			Get
				Return m_OstcVoltage
			End Get
		End Property
		Private m_OstcVoltage As Single

		''' <summary>
		''' Returns the number of dives.
		''' </summary>
		Public ReadOnly Property OstcDiveCount() As Long
			Get
				Return m_OstcDiveCount
			End Get
		End Property
		Private m_OstcDiveCount As Long

		''' <summary>
		''' Return the OSTC firmware number.
		''' </summary>
		Public ReadOnly Property OstcFirmware As Version
			Get
				Return m_OstcFirmware
			End Get
		End Property
		Private m_OstcFirmware As Version

		''' <summary>
		''' Number of the first gas used by the OSTC.
		''' </summary>
		Public Property OstcFirstGas As Byte
			Get
				Return m_OstcFirstGas
			End Get
			Set(value As Byte)
				m_OstcFirstGas = value
			End Set
		End Property
		Private m_OstcFirstGas As Byte

		''' <summary>
		''' Get or set the deco type of the OSTC.
		''' 0 = ZH-L16 OC
		''' 1 = Gauge
		''' 2 = ZH-L16 CC
		''' 3 = Apnoe
		''' 4 = L16-GF OC
		''' 5 = L16-GF CC
		''' </summary>
		Public Property OstcDecoType() As eDecoType
			Get
				Return m_OstcDecoType
			End Get
			Set(value As eDecoType)
				m_OstcDecoType = value
			End Set
		End Property
		Private m_OstcDecoType As eDecoType

		''' <summary>
		''' Get or set values for an OSTC gas.
		''' </summary>
		''' <param name="GasNumber">Number of the gas.</param>
		''' <param name="SetType">Type of the value.</param>
		''' <returns>Integer value of the gas setting.</returns>
		Default Public Property OstcGas(GasNumber As Integer, SetType As eGas) As Integer
			Get
				Return m_OstcGas(GasNumber, SetType)
			End Get
			Set(value As Integer)
				m_OstcGas(GasNumber, SetType) = value
			End Set
		End Property
		''' <summary>
		''' Six gases (index 5 is gas 6, the travel gas) by the six eGas fields.
		''' </summary>
		Private m_OstcGas(5, 5) As Integer

		''' <summary>
		''' Custom functions 0 - 31.
		''' Value 1: Default value.
		''' Value 2: Set value.
		''' </summary>
		''' <param name="CFNumber">Custom function number.</param>
		''' <param name="CFType">Custom function type.</param>
		''' <returns>Value of the custom function.</returns>
		Public Property OstcCustomFunction(CFNumber As Integer, CFType As eCFType) As Integer
			Get
				Return m_OstcCustomFunction(CFNumber, CFType)
			End Get
			Set(value As Integer)
				m_OstcCustomFunction(CFNumber, CFType) = value
			End Set
		End Property
		''' <summary>
		''' Index 0 to 31 by eCFType: 0 default, 1 set value.
		''' </summary>
		Private m_OstcCustomFunction(31, 1) As Integer

		''' <summary>
		''' Get or set custom functions 128 - 159.
		''' </summary>
		''' <param name="CFNumber">Custom function number.</param>
		''' <param name="CFType">Custom function type.</param>
		''' <returns>Value of the custom function.</returns>
		Public Property OstcCustomFunction2(CFNumber As Integer, CFType As eCFType) As Integer
			Get
				Return m_OstcCustomFunction2(CFNumber, CFType)
			End Get
			Set(value As Integer)
				m_OstcCustomFunction2(CFNumber, CFType) = value
			End Set
		End Property
		Private m_OstcCustomFunction2(31, 1) As Integer

		''' <summary>
		''' Get or set custom functions 256 - 287.
		''' </summary>
		''' <param name="CFNumber">Custom function number.</param>
		''' <param name="CFType">Custom function type.</param>
		''' <returns>Value of the custom function.</returns>
		Public Property OstcCustomFunction3(CFNumber As Integer, CFType As eCFType) As Integer
			Get
				Return m_OstcCustomFunction3(CFNumber, CFType)
			End Get
			Set(value As Integer)
				m_OstcCustomFunction3(CFNumber, CFType) = value
			End Set
		End Property
		Private m_OstcCustomFunction3(31, 1) As Integer

		''' <summary>
		''' Get or set values for an OSTC mix.
		''' </summary>
		''' <param name="MixNumber">Number of the mix.</param>
		''' <param name="SetType">Type of the value.</param>
		''' <returns>Integer value of the mix setting.</returns>
		Public Property OstcMix(MixNumber As Integer, SetType As Integer) As Integer
			Get
				Return m_OstcMix(MixNumber, SetType)
			End Get
			Set(value As Integer)
				m_OstcMix(MixNumber, SetType) = value
			End Set
		End Property
		Private m_OstcMix(2, 0) As Integer

#End Region


		''' <summary>
		''' Returns the name of the dive computer.
		''' </summary>
		''' <returns>String with name of dive computer.</returns>
		Public Overrides ReadOnly Property DiveComputerName() As String
			Get
				Return "OSTC"
			End Get
		End Property


		''' <summary>
		''' Finger print of the OSTC: hw_ser(7-0), fw, fw_hex(1-2), fw_git(3), x, 0, 0,0, hw_ser(15-8), x, 0, 0, 0, 0, dive_cnt(7-0), dive_cnt(15-8)
		''' </summary>
		Public ReadOnly Property OstcFingerPrint() As Byte()
			Get
				Return m_OstcFingerPrint
			End Get
		End Property
		Private m_OstcFingerPrint(17) As Byte

		''' <summary>
		''' Returns the minimum voltage of the OSTC.
		''' </summary>
		Public ReadOnly Property OstcVoltageMin() As Single
			Get
				Return m_OstcVoltageMin
			End Get
		End Property
		Private m_OstcVoltageMin As Single

		''' <summary>
		''' Returns the date of the minimum voltage.
		''' </summary>
		Public ReadOnly Property OstcVoltageMinDate() As Date
			Get
				Return m_OstcVoltageMinDate
			End Get
		End Property
		Private m_OstcVoltageMinDate As Date

		''' <summary>
		''' Returns the temperature at the minimum voltage
		''' </summary>
		Public ReadOnly Property OstcVoltageMinTemp() As Single
			Get
				Return m_OstcVoltageMinTemp
			End Get
		End Property
		Private m_OstcVoltageMinTemp As Single

		''' <summary>
		''' Returns the date of the last charge.
		''' </summary>
		Public ReadOnly Property OstcLastCharge() As Date
			Get
				Return m_OstcLastCharge
			End Get
		End Property
		Private m_OstcLastCharge As Date

		''' <summary>
		''' Returns the number of charge cycles.
		''' </summary>
		Public ReadOnly Property OstcChargeCycles() As Integer
			Get
				Return m_OstcChargeCycles
			End Get
		End Property
		Private m_OstcChargeCycles As Integer

		''' <summary>
		''' Returns the number of complete charge cycles.
		''' </summary>
		Public ReadOnly Property OstcChargeCyclesComplete() As Integer
			Get
				Return m_OstcChargeCyclesComplete
			End Get
		End Property
		Private m_OstcChargeCyclesComplete As Integer

		''' <summary>
		''' Returns the min. temperature.
		''' </summary>
		Public ReadOnly Property OstcTempMin() As Single
			Get
				Return m_OstcTempMin
			End Get
		End Property
		Private m_OstcTempMin As Single

		''' <summary>
		''' Returns the date of the minimum temperature.
		''' </summary>
		Public ReadOnly Property OstcTempMinDate() As Date
			Get
				Return m_OstcTempMinDate
			End Get
		End Property
		Private m_OstcTempMinDate As Date

		''' <summary>
		''' Returns the max. temperature.
		''' </summary>
		Public ReadOnly Property OstcTempMax() As Single
			Get
				Return m_OstcTempMax
			End Get
		End Property
		Private m_OstcTempMax As Single

		''' <summary>
		''' Returns the date of the maximum temperature.
		''' </summary>
		Public ReadOnly Property OstcTempMaxDate() As Date
			Get
				Return m_OstcTempMaxDate
			End Get
		End Property
		Private m_OstcTempMaxDate As Date

		''' <summary>
		''' Returns the screenshot from the OSTC.
		''' </summary>
		Public ReadOnly Property Screenshot() As Bitmap
			Get
				Return m_Screenshot
			End Get
		End Property
		Private m_Screenshot As New Bitmap(320, 240)

		''' <summary>
		''' Get or set enabled state of custom text function:
		''' OSTC screenshots will be different depending on the setting.
		''' </summary>
		Public Property OstcCustomTextEnabled() As Boolean
			Get
				Return m_OstcCustomTextEnabled
			End Get
			Set(value As Boolean)
				m_OstcCustomTextEnabled = value
			End Set
		End Property
		Private m_OstcCustomTextEnabled As Boolean

		''' <summary>
		''' Get or set custom text (OSTC).
		''' Maximum length: 24
		''' </summary>
		Public Property OstcCustomText() As String
			Get
				Return m_OstcCustomText
			End Get
			Set(value As String)
				m_OstcCustomText = value
			End Set
		End Property
		Private m_OstcCustomText As String

		''' <summary>
		''' Get or set the debug mode (DebugMode = True => Serio will read custom functions more frequently).
		''' </summary>
		Public Property OstcDebugMode() As Boolean
			Get
				Return m_OstcDebugMode
			End Get
			Set(value As Boolean)
				m_OstcDebugMode = value
			End Set
		End Property
		Private m_OstcDebugMode As Boolean

		''' <summary>
		''' Get or set if O2 sensor should be used for PPO2 calculation.
		''' </summary>
		Public Property OstcUseO2Sensor() As Boolean
			Get
				Return m_OstcUseO2Sensor
			End Get
			Set(value As Boolean)
				m_OstcUseO2Sensor = value
			End Set
		End Property
		Private m_OstcUseO2Sensor As Boolean

		''' <summary>
		''' If True, the OLED screen of the OSTC will be dimmed after 4 seconds.
		''' </summary>
		Public Property OstcDimOLED() As Boolean
			Get
				Return m_OstcDimOLED
			End Get
			Set(value As Boolean)
				m_OstcDimOLED = value
			End Set
		End Property
		Private m_OstcDimOLED As Boolean

		''' <summary>
		''' Selects the date format of the OSTC.
		''' 0 = MM/DD/YY
		''' 1 = DD.MM.YY
		''' 2 = YY/MM/DD
		''' </summary>
		Public Property OstcDateFormat() As eDateFormat
			Get
				Return m_OstcDateFormat
			End Get
			Set(value As eDateFormat)
				m_OstcDateFormat = value
			End Set
		End Property
		Private m_OstcDateFormat As eDateFormat

		''' <summary>
		''' Get or set the salinity factor (1 = Fresh water, 1.02 = Salt water).
		''' </summary>
		Public Property OstcSalinitySetting() As eSalinitySetting
			Get
				Return m_OstcSalinitySetting
			End Get
			Set(value As eSalinitySetting)
				m_OstcSalinitySetting = value
			End Set
		End Property
		Private m_OstcSalinitySetting As eSalinitySetting

		''' <summary>
		''' Change custom functions 0 - 31.
		''' </summary>
		Public Enum eCFType
			DevaultValue = 0
			SetValue = 1
		End Enum

		''' <summary>
		''' Dive computer gasses.
		''' </summary>
		Public Enum eGas
			O2DefaultValue = 0
			O2SetValue = 1
			HEDefaultValue = 2
			HESetValue = 3
			Active = 4
			ChangeDepth = 5
		End Enum

		''' <summary>
		''' Decompression type of the OSTC.
		''' </summary>
		Public Enum eDecoType
			ZH_L16_OC = 0
			Gauge = 1
			ZH_L16_CC = 2
			Apnoe = 3
			L16_GF_OC = 4
			L16_GF_CC = 5
		End Enum

		''' <summary>
		''' The possible date formats.
		''' </summary>
		Public Enum eDateFormat
			MM_DD_YY = 0
			DD_MM_YY = 1
			YY_MM_DD = 2
		End Enum

		''' <summary>
		''' Salinity setting of the OSTC.
		''' </summary>
		Public Enum eSalinitySetting
			Salinity100 = 100
			Salinity101 = 101
			Salinity102 = 102
			Salinity103 = 103
			Salinity104 = 104
		End Enum

#End Region

		Public Sub New()
			m_PortName = ""
			m_BinaryOutputfile = Common.AppDataPath & "OSTC.bin"
			m_BinaryInputfile = Common.AppDataPath & "OSTC.bin"
			m_WriteToBinary = False
			m_ReadFromBinary = False
			Timer1.Stop()
			Timer1.Interval = m_ReceiveTimeOut1 '3000
			Timer2.Stop()
			Timer2.Interval = m_ReceiveTimeOut2 '100
			Timer3.Stop()
			' Timer3 takes the value of ReceiveTimeOut2 only here; setting that property later
			' changes Timer2 alone.
			Timer3.Interval = m_ReceiveTimeOut2 '100
			m_PressureAir = 1013 'mbar
			m_PressureWater = 101.4988
			m_OstcSalinitySetting = eSalinitySetting.Salinity100
		End Sub

		''' <summary>
		''' Initialize the serial port.
		''' </summary>
		Private Sub InitComPort()
			RaiseEvent DownloadStatus(eDownLoadStatus.DataTransmitInit, 0)
			If SerialPort1.IsOpen Then
				Try
					SerialPort1.Close()
				Catch ex As Exception
				End Try
			End If
			' A fresh port is created for every command. Assigning it to the WithEvents field
			' moves the Handles subscription to the new instance.
			SerialPort1 = New System.IO.Ports.SerialPort
			' With no port name set, the default name of a new SerialPort is kept.
			If Not m_PortName = "" Then
				SerialPort1.PortName = m_PortName
			End If
			SerialPort1.BaudRate = 115200
			SerialPort1.DataBits = 8
			SerialPort1.StopBits = System.IO.Ports.StopBits.One
			SerialPort1.Parity = System.IO.Ports.Parity.None
			SerialPort1.ReadBufferSize = m_Inbuffersize
			SerialPort1.DtrEnable = False
		End Sub

		''' <summary>
		''' Start the import process for OSTC.
		''' </summary>
		Public Sub StartDownload()
			'Set array dimensions according to properties
			ReDim ArrHeader(m_Headersize - 1)
			ReDim ArrDives(m_LogbookSize - 1)

			If Not m_ReadFromBinary Then
				InitComPort()
				DiveblockCounter = 0
				' For example, 32768 / 1024 = 32 blocks, or 256 with 128-byte blocks. Block
				' addressing assumes the division is exact.
				DiveblockCount = CInt(m_LogbookSize / m_Importblocksize)
				DesatAfter = 0
				WriteDate = False
				WriteToEEPROM = False
				FingerPrint = False
				ResetDeco = False
				CalTemp = False
				CmdReadEEPROM1 = False
				CmdReadEEPROM2 = False
				CmdReadEEPROM3 = False
				CmdWriteEEPROM2 = False
				CmdWriteEEPROM3 = False
				CmdSaveTissueData = False
				CmdGetScreenshot = False
				TimerVar = 10
				TransferStarted = False

				Try
					SerialPort1.Open()
					SerialPort1.DiscardInBuffer()
					' The first DataReceived pass waits for the complete header; the threshold
					' switches to the block size once the header is stored.
					SerialPort1.ReceivedBytesThreshold = m_Headersize
					ReDim Ausgabe(0)
					Ausgabe(0) = &H61
					SerialPort1.Write(Ausgabe, 0, 1)
					' Timer1 reports a missing device if nothing arrives. Timer2 watches for
					' stalls once the transfer has started.
					Timer1.Start()
					Timer2.Start()
					RaiseEvent DownloadStatus(eDownLoadStatus.DataReceiveInit, 0)
				Catch
					RaiseEvent DownloadError(eDownloadError.SerialPortError, Err.Description)
				End Try
			Else
				ReadBinary()
			End If
		End Sub

		''' <summary>
		''' Write Date back to OSTC computer.
		''' </summary>
		''' <param name="NewDate">Date to be written.</param>
		Public Sub WriteDateTime(NewDate As DateTime)
			InitComPort()

			WriteDate = True
			WriteToEEPROM = False
			FingerPrint = False
			ResetDeco = False
			CalTemp = False
			CmdReadEEPROM1 = False
			CmdReadEEPROM2 = False
			CmdReadEEPROM3 = False
			CmdWriteEEPROM2 = False
			CmdWriteEEPROM3 = False
			CmdSaveTissueData = False
			CmdGetScreenshot = False

			Try
				SerialPort1.Open()
				SerialPort1.DiscardInBuffer()
				SerialPort1.ReceivedBytesThreshold = 1
				ReDim Ausgabe(6)
				Ausgabe(0) = &H62
				Ausgabe(1) = NewDate.Hour
				Ausgabe(2) = NewDate.Minute
				Ausgabe(3) = NewDate.Second
				Ausgabe(4) = NewDate.Month
				Ausgabe(5) = NewDate.Day
				' Only the last two year digits are sent, e.g. 2024 gives 24.
				Ausgabe(6) = CInt(NewDate.Year.ToString.Substring(2, 2))
				' Only the command byte is sent now. The date bytes follow once the device echoes
				' it.
				SerialPort1.Write(Ausgabe, 0, 1)
			Catch
				MessageBox.Show(Err.Description)
			End Try
		End Sub

		''' <summary>
		''' Write EEPROM 1.
		''' </summary>
		Public Sub WriteEEPROM()
			Dim i As Integer
			Dim Konfigbits As String
			Dim Temp() As Byte

			InitComPort()

			WriteDate = False
			WriteToEEPROM = True
			FingerPrint = False
			ResetDeco = False
			CalTemp = False
			CmdReadEEPROM1 = False
			CmdReadEEPROM2 = False
			CmdReadEEPROM3 = False
			CmdWriteEEPROM2 = False
			CmdWriteEEPROM3 = False
			CmdSaveTissueData = False
			CmdGetScreenshot = False

			Konfigbits = ""
			' ArrHeader must already hold a read EEPROM 1 image; only the fields below are
			' replaced and everything else from index 10 on is sent back unchanged.
			For i = 0 To 4
				'O2Set
				ArrHeader(12 + i * 4) = m_OstcGas(i, eGas.O2SetValue)
				'HESet
				ArrHeader(13 + i * 4) = m_OstcGas(i, eGas.HESetValue)
				' Each Active value has to be 0 or 1 so it adds exactly one character. Gas 1 ends
				' up as the last, least significant bit.
				Konfigbits = m_OstcGas(i, eGas.Active) & Konfigbits
				ArrHeader(34 + i) = m_OstcGas(i, eGas.ChangeDepth)
			Next

			'Gas 6 (travel gas)
			ArrHeader(30) = m_OstcGas(5, eGas.O2SetValue)
			'HE Set
			ArrHeader(31) = m_OstcGas(5, eGas.HESetValue)

			'Salinity
			ArrHeader(32) = m_OstcSalinitySetting
			' Padded to eight bits. For example, gases 1 and 3 active gives "00101", then
			' "00000101" = 5, matching the Mid positions read in ParseEEPROM1.
			Konfigbits = "000" & Konfigbits
			ArrHeader(33) = BinToDez(Konfigbits)

			'FirstGas
			ArrHeader(39) = m_OstcFirstGas

			'Deco Type
			ArrHeader(40) = CInt(m_OstcDecoType)

			'O2 Sensor
			If m_OstcUseO2Sensor Then
				ArrHeader(41) = 1
			Else
				ArrHeader(41) = 0
			End If

			'Mix 1
			ArrHeader(42) = m_OstcMix(0, 0)
			'Mix 2
			ArrHeader(43) = m_OstcMix(1, 0)
			'Mix 3
			ArrHeader(44) = m_OstcMix(2, 0)

			'Debug Mode
			If m_OstcDebugMode Then
				ArrHeader(45) = 1
			Else
				ArrHeader(45) = 0
			End If

			'Custom Text Function
			If m_OstcCustomTextEnabled Then
				ArrHeader(70) = 1
			Else
				ArrHeader(70) = 0
			End If

			'Custom Text
			'ArrHeader(71) to ArrHeader(95), must be 0 terminated (last byte must be 0)
			'Trim text to 24 characters
			If m_OstcCustomText.Length > 24 Then
				' The text is closed with "}" and padded with spaces to 25 bytes (indexes 71 to
				' 95). For example, "ABC" becomes "ABC}" plus 21 spaces. A "}" inside the text
				' ends it early when read back.
				Konfigbits = m_OstcCustomText.Substring(0, 24) & "}"
			Else
				Konfigbits = m_OstcCustomText & "}"
			End If
			Konfigbits = Konfigbits.PadRight(25)
			' ASCII encoding turns characters outside ASCII into "?", keeping one byte per
			' character.
			Temp = System.Text.Encoding.ASCII.GetBytes(Konfigbits)
			Array.Copy(Temp, 0, ArrHeader, 71, Temp.Length)

			'DimOLED
			If m_OstcDimOLED Then
				ArrHeader(96) = 1
			Else
				ArrHeader(96) = 0
			End If

			'Date Format
			ArrHeader(97) = m_OstcDateFormat

			' These are the bytes ParseEEPROM1 reads back as set values: low byte at 136 + 4i,
			' high byte at 137 + 4i.
			For i = 0 To 31
				ArrHeader(136 + i * 4) = GetHexBytes(m_OstcCustomFunction(i, eCFType.SetValue))
				ArrHeader(137 + i * 4) = GetHexBytes(m_OstcCustomFunction(i, eCFType.SetValue), 2)
			Next

			Try
				SerialPort1.Open()
				SerialPort1.DiscardInBuffer()
				SerialPort1.ReceivedBytesThreshold = 1
				' Index of the first byte sent; see the send loop in DataReceived.
				DiveblockCounter = 10
				ReDim Ausgabe(0)
				Ausgabe(0) = &H64
				SerialPort1.Write(Ausgabe, 0, 1)
			Catch
				MessageBox.Show(Err.Description)
			End Try
		End Sub

		''' <summary>
		''' Get OSTC finger print (OSTC).
		''' </summary>
		Public Sub GetFingerPrint()
			InitComPort()

			WriteDate = False
			WriteToEEPROM = False
			FingerPrint = True
			ResetDeco = False
			CalTemp = False
			CmdReadEEPROM1 = False
			CmdReadEEPROM2 = False
			CmdReadEEPROM3 = False
			CmdWriteEEPROM2 = False
			CmdWriteEEPROM3 = False
			CmdSaveTissueData = False
			CmdGetScreenshot = False

			Try
				SerialPort1.Open()
				SerialPort1.DiscardInBuffer()
				SerialPort1.ReceivedBytesThreshold = 18
				ReDim Ausgabe(0)
				Ausgabe(0) = &H65
				SerialPort1.Write(Ausgabe, 0, 1)
				Timer1.Start()
			Catch
				MessageBox.Show(Err.Description)
			End Try
		End Sub

		''' <summary>
		''' Calibrate OLED temperature (OSTC).
		''' </summary>
		''' <param name="NewTemp">New temperatur (Deg C).</param>
		Public Sub CalibrateTemperature(NewTemp As Single)
			InitComPort()

			WriteDate = False
			WriteToEEPROM = False
			FingerPrint = False
			ResetDeco = False
			CalTemp = True
			CmdReadEEPROM1 = False
			CmdReadEEPROM2 = False
			CmdReadEEPROM3 = False
			CmdWriteEEPROM2 = False
			CmdWriteEEPROM3 = False
			CmdSaveTissueData = False
			CmdGetScreenshot = False

			Try
				SerialPort1.Open()
				SerialPort1.DiscardInBuffer()
				SerialPort1.ReceivedBytesThreshold = 1
				ReDim Ausgabe(2)
				' The temperature is sent in tenths, e.g. 21.5 gives 215, as two bytes after the
				' device confirms.
				NewTemp = CLng(NewTemp * 10)
				Ausgabe(0) = &H66
				Ausgabe(1) = GetHexBytes(NewTemp)
				Ausgabe(2) = GetHexBytes(NewTemp, 2)
				SerialPort1.Write(Ausgabe, 0, 1)
			Catch
				MessageBox.Show(Err.Description)
			End Try
		End Sub

		''' <summary>
		''' Read EEPROM 1 (OSTC).
		''' </summary>
		Public Sub ReadEEPROM1()
			InitComPort()

			WriteDate = False
			WriteToEEPROM = False
			FingerPrint = False
			ResetDeco = False
			CalTemp = False
			CmdReadEEPROM1 = True
			CmdReadEEPROM2 = False
			CmdReadEEPROM3 = False
			CmdWriteEEPROM2 = False
			CmdWriteEEPROM3 = False
			CmdSaveTissueData = False
			CmdGetScreenshot = False

			' 262 bytes: the 6 leading bytes of a download header plus 256 EEPROM bytes, matching
			' the offset used on receive.
			ReDim ArrHeader(261)

			Try
				If SerialPort1.IsOpen = False Then SerialPort1.Open()
				SerialPort1.DiscardInBuffer()
				SerialPort1.ReceivedBytesThreshold = SizeEEPROM1
				ReDim Ausgabe(0)
				Ausgabe(0) = &H67
				SerialPort1.Write(Ausgabe, 0, 1)
				Timer1.Start()
			Catch
				MessageBox.Show(Err.Description)
			End Try
		End Sub

		''' <summary>
		''' Read EEPROM 2 (OSTC) and raise progress events if requested.
		''' </summary>
		''' <param name="InitPort">True if the port should be initialised.</param>
		Public Sub ReadEEPROM2(Optional ByVal InitPort As Boolean = True)
			' Pass False to continue on a port already open from a previous step; the port is only
			' opened if it is closed.
			If InitPort Then InitComPort()

			WriteDate = False
			WriteToEEPROM = False
			FingerPrint = False
			ResetDeco = False
			CalTemp = False
			CmdReadEEPROM1 = False
			CmdReadEEPROM2 = True
			CmdWriteEEPROM2 = False
			CmdWriteEEPROM3 = False
			CmdSaveTissueData = False
			CmdGetScreenshot = False

			ReDim ArrEEPROM2(SizeEEPROM2 - 1)

			Try
				If SerialPort1.IsOpen = False Then SerialPort1.Open()
				SerialPort1.DiscardInBuffer()
				SerialPort1.ReceivedBytesThreshold = SizeEEPROM2
				ReDim Ausgabe(0)
				Ausgabe(0) = &H6A
				SerialPort1.Write(Ausgabe, 0, 1)
				Timer1.Start()
			Catch
				MessageBox.Show(Err.Description)
			End Try
		End Sub

		''' <summary>
		''' Read EEPROM 3 (OSTC) and raise progress events if requested.
		''' </summary>
		''' <param name="InitPort">True if the port should be initialised.</param>
		Public Sub ReadEEPROM3(Optional ByVal InitPort As Boolean = True)
			If InitPort Then InitComPort()

			WriteDate = False
			WriteToEEPROM = False
			FingerPrint = False
			ResetDeco = False
			CalTemp = False
			CmdReadEEPROM1 = False
			CmdReadEEPROM2 = False
			CmdReadEEPROM3 = True
			CmdWriteEEPROM2 = False
			CmdWriteEEPROM3 = False
			CmdSaveTissueData = False
			CmdGetScreenshot = False

			ReDim ArrEEPROM3(SizeEEPROM3 - 1)

			Try
				If SerialPort1.IsOpen = False Then SerialPort1.Open()
				SerialPort1.DiscardInBuffer()
				SerialPort1.ReceivedBytesThreshold = SizeEEPROM3 '256
				ReDim Ausgabe(0)
				Ausgabe(0) = &H6D
				SerialPort1.Write(Ausgabe, 0, 1)
				Timer1.Start()
			Catch
				MessageBox.Show(Err.Description)
			End Try
		End Sub

		''' <summary>
		''' Write EEPROM 2 (OSTC).
		''' </summary>
		Public Sub WriteEEPROM2()

			InitComPort()

			WriteDate = False
			WriteToEEPROM = False
			FingerPrint = False
			ResetDeco = False
			CalTemp = False
			CmdReadEEPROM1 = False
			CmdReadEEPROM2 = False
			CmdReadEEPROM3 = False
			CmdWriteEEPROM2 = True
			CmdWriteEEPROM3 = False
			CmdSaveTissueData = False
			CmdGetScreenshot = False

			' Only the set values of the custom functions are replaced. The remaining bytes are
			' written back as read, so ArrEEPROM2 must come from a previous ReadEEPROM2 or binary
			' file.
			For i As Integer = 0 To 31
				ArrEEPROM2(130 + i * 4) = GetHexBytes(m_OstcCustomFunction2(i, eCFType.SetValue))
				ArrEEPROM2(131 + i * 4) = GetHexBytes(m_OstcCustomFunction2(i, eCFType.SetValue), 2)
			Next
			Try
				SerialPort1.Open()
				SerialPort1.DiscardInBuffer()
				SerialPort1.ReceivedBytesThreshold = 1
				' Writing starts at byte 4; see the send loop in DataReceived.
				DiveblockCounter = 4
				ReDim Ausgabe(0)
				Ausgabe(0) = &H69
				SerialPort1.Write(Ausgabe, 0, 1)
			Catch
				MessageBox.Show(Err.Description)
			End Try
		End Sub

		''' <summary>
		''' Write EEPROM 3 (OSTC).
		''' </summary>
		Public Sub WriteEEPROM3()

			InitComPort()

			WriteDate = False
			WriteToEEPROM = False
			FingerPrint = False
			ResetDeco = False
			CalTemp = False
			CmdReadEEPROM1 = False
			CmdReadEEPROM2 = False
			CmdReadEEPROM3 = False
			CmdWriteEEPROM2 = False
			CmdWriteEEPROM3 = True
			CmdSaveTissueData = False
			CmdGetScreenshot = False

			For i As Integer = 0 To 31
				ArrEEPROM3(130 + i * 4) = GetHexBytes(m_OstcCustomFunction3(i, eCFType.SetValue))
				ArrEEPROM3(131 + i * 4) = GetHexBytes(m_OstcCustomFunction3(i, eCFType.SetValue), 2)
			Next
			Try
				SerialPort1.Open()
				SerialPort1.DiscardInBuffer()
				SerialPort1.ReceivedBytesThreshold = 1
				DiveblockCounter = 4
				ReDim Ausgabe(0)
				Ausgabe(0) = &H6E
				SerialPort1.Write(Ausgabe, 0, 1)
			Catch
				MessageBox.Show(Err.Description)
			End Try
		End Sub


		''' <summary>
		''' Triggers when data is available at the serial port.
		''' </summary>
		Private Sub SerialPort1_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived
			' DataReceived runs on a thread of the serial port, not the UI thread, so every event
			' raised from here reaches its handlers on that thread. The Forms timers tick on the
			' UI thread.
			Dim InputByte As Byte
			' The buffer is sized from the threshold current at entry, which is the header size,
			' block size or 1 depending on the stage.
			Dim sps(SerialPort1.ReceivedBytesThreshold - 1) As Byte
			Dim EmptyByte(0) As Byte
			EmptyByte(0) = 255
			Dim i As Long

			' The first flag that is set picks the branch. Each command method clears all other
			' flags, and the download branch at the end runs only when none are set.
			If WriteDate Then
				If SerialPort1.BytesToRead >= SerialPort1.ReceivedBytesThreshold Then
					InputByte = SerialPort1.ReadByte
					' The date is sent in two steps: the command byte alone first, then the six
					' date bytes only after the device echoes the command.
					If InputByte = &H62 Then 'Send date AA-BB-CC-DD-EE-FF back to device
						SerialPort1.Write(Ausgabe, 1, 6)
					End If
					If SerialPort1.IsOpen Then SerialPort1.Close()
				End If
			ElseIf WriteToEEPROM Then
				If SerialPort1.BytesToRead >= SerialPort1.ReceivedBytesThreshold Then
					InputByte = SerialPort1.ReadByte
					' Each byte from the device acknowledges one byte sent. Sending starts at
					' index 10, so ArrHeader 6 to 9 (serial number and dive count as parsed) are
					' never written. 252 bytes go out, up to index 261, and WriteStatus counts
					' them from 1.
					If DiveblockCounter <= 261 Then
						SerialPort1.Write(ArrHeader, DiveblockCounter, 1)
						DiveblockCounter += 1
						RaiseEvent WriteStatus(DiveblockCounter - 10)
					Else
						If SerialPort1.IsOpen Then SerialPort1.Close()
						RaiseEvent WriteComplete(1)
					End If
				End If

			ElseIf FingerPrint Then
				'Receive finger print
				If SerialPort1.BytesToRead >= SerialPort1.ReceivedBytesThreshold Then
					Timer1.Stop()
					SerialPort1.Read(m_OstcFingerPrint, 0, SerialPort1.ReceivedBytesThreshold)
					' The firmware version is taken from the first two fingerprint bytes as major
					' and minor.
					m_OstcFirmware = New Version(CInt(m_OstcFingerPrint(0)), CInt(m_OstcFingerPrint(1)))
					If SerialPort1.IsOpen Then SerialPort1.Close()
					RaiseEvent FingerPrintReceived()
				End If

			ElseIf CalTemp Then
				If SerialPort1.BytesToRead >= SerialPort1.ReceivedBytesThreshold Then
					InputByte = SerialPort1.ReadByte
					If InputByte = &H66 Then 'Command successful
						SerialPort1.Write(Ausgabe, 1, 2)
					End If
					If SerialPort1.IsOpen Then SerialPort1.Close()
				End If
			ElseIf ResetDeco Then
				If SerialPort1.BytesToRead >= SerialPort1.ReceivedBytesThreshold Then
					InputByte = SerialPort1.ReadByte
					If SerialPort1.IsOpen Then SerialPort1.Close()
				End If
			ElseIf CmdReadEEPROM1 Then
				If SerialPort1.BytesToRead >= SerialPort1.ReceivedBytesThreshold Then
					' The EEPROM 1 block is stored from ArrHeader index 6, where it sits in a full
					' download header, so ParseEEPROM1 uses the same offsets for both.
					RaiseEvent DownloadStatus(eDownLoadStatus.DataReceiveStart, 100)
					Timer1.Stop()
					'Daten einlesen
					SerialPort1.Read(ArrHeader, 6, SerialPort1.ReceivedBytesThreshold)
					If SerialPort1.IsOpen Then SerialPort1.Close()
					ParseEEPROM1(True)
				End If
			ElseIf CmdReadEEPROM2 Then
				If SerialPort1.BytesToRead >= SerialPort1.ReceivedBytesThreshold Then
					Timer1.Stop()
					'Daten einlesen
					SerialPort1.Read(ArrEEPROM2, 0, SerialPort1.ReceivedBytesThreshold)
					If SerialPort1.IsOpen Then SerialPort1.Close()
					ParseEEPROM2(True)
				End If
			ElseIf CmdReadEEPROM3 Then
				If SerialPort1.BytesToRead >= SerialPort1.ReceivedBytesThreshold Then
					Timer1.Stop()
					'Daten einlesen
					SerialPort1.Read(ArrEEPROM3, 0, SerialPort1.ReceivedBytesThreshold)
					If SerialPort1.IsOpen Then SerialPort1.Close()
					ParseEEPROM3(True)
				End If
			ElseIf CmdWriteEEPROM2 Then
				If SerialPort1.BytesToRead >= SerialPort1.ReceivedBytesThreshold Then
					InputByte = SerialPort1.ReadByte
					' Same handshake as EEPROM 1, starting at byte 4, so bytes 0 to 3 are never
					' written. 252 bytes are sent up to index 255.
					If DiveblockCounter <= 255 Then
						SerialPort1.Write(ArrEEPROM2, DiveblockCounter, 1)
						DiveblockCounter += 1
						RaiseEvent WriteStatus(DiveblockCounter - 4)
					Else
						If SerialPort1.IsOpen Then SerialPort1.Close()
						RaiseEvent WriteComplete(2)
					End If
				End If
			ElseIf CmdWriteEEPROM3 Then
				If SerialPort1.BytesToRead >= SerialPort1.ReceivedBytesThreshold Then
					InputByte = SerialPort1.ReadByte
					If DiveblockCounter <= 255 Then
						SerialPort1.Write(ArrEEPROM3, DiveblockCounter, 1)
						DiveblockCounter += 1
						RaiseEvent WriteStatus(DiveblockCounter - 4)
					Else
						If SerialPort1.IsOpen Then SerialPort1.Close()
						RaiseEvent WriteComplete(3)
					End If
				End If
			ElseIf CmdSaveTissueData Then
				If SerialPort1.BytesToRead >= SerialPort1.ReceivedBytesThreshold Then
					InputByte = SerialPort1.ReadByte
					If SerialPort1.IsOpen Then SerialPort1.Close()
				End If
			ElseIf CmdGetScreenshot Then
				If SerialPort1.BytesToRead >= SerialPort1.ReceivedBytesThreshold Then
					' Screenshot data arrives in blocks of Importblocksize with no length known in
					' advance. Each full block resets the Timer3 countdown, and the final partial
					' block is collected when the countdown runs out.
					Timer1.Stop()
					TimerVar = 10
					'Read data and write to buffer
					SerialPort1.Read(sps, 0, SerialPort1.ReceivedBytesThreshold)
					ScreenBuffer.Write(sps, 0, sps.Length)
				End If
			Else  'if no command set, then import data
				If SerialPort1.BytesToRead >= SerialPort1.ReceivedBytesThreshold Then
					Timer1.Stop()
					TimerVar = 10
					TransferStarted = True
					SerialPort1.Read(sps, 0, SerialPort1.ReceivedBytesThreshold)
					' Header bytes 264 and 265 hold the firmware version. Up to 1.90 the logbook
					' is 32768 bytes, above that 65536, and the dive buffer and block count are
					' resized before the first block arrives.
					If SerialPort1.ReceivedBytesThreshold = m_Headersize Then
						'Write header to array
						For i = 0 To m_Headersize - 1
							ArrHeader(i) = sps(i)
						Next
						'Check if logbook max size 2^15 or 2^16 = 64Kb for 2-Byte Header
						'2 Bytes HW/FW Info 'W/X = Nr of Logs/ Last Log Number
						If New Version(CInt(ArrHeader(264)), CInt(ArrHeader(265))) <= New Version(1, 90) Then
							m_LogbookSize = 32768
						Else
							m_LogbookSize = 65536
						End If
						'Set the arrays to new size
						ReDim ArrDives(m_LogbookSize - 1)
						DiveblockCount = CInt(m_LogbookSize / m_Importblocksize)

						'Change threshold to blocksize
						SerialPort1.ReceivedBytesThreshold = m_Importblocksize
						' Progress counts the header and the final parse as extra steps, hence
						' DiveblockCount + 2.
						RaiseEvent DownloadStatus(eDownLoadStatus.DataReceiveStart, CInt(100 / (DiveblockCount + 2)))
					ElseIf SerialPort1.ReceivedBytesThreshold = m_Importblocksize Then
						'Write received block to array
						For i = 0 To m_Importblocksize - 1
							' Block n fills bytes n * Importblocksize onward, e.g. block 3 of 1024
							' fills 3072 to 4095.
							ArrDives(i + DiveblockCounter * m_Importblocksize) = sps(i)
						Next
						DiveblockCounter += 1
						' For example, with 32 blocks, the first block reports 2 * 100 / 34,
						' rounded to 6 percent.
						RaiseEvent DownloadStatus(eDownLoadStatus.DataReceive, CInt((DiveblockCounter + 1) * 100 / (DiveblockCount + 2)))
					End If
				End If
				'Analyze the receive array if transfer completed
				If DiveblockCounter = DiveblockCount Then
					' Reached once the last block has been stored here; ReceiveHelper handles the
					' case where the last block is picked up by Timer2 instead.
					Timer1.Stop()
					Timer2.Stop()
					RaiseEvent DownloadStatus(eDownLoadStatus.ParsingData, CInt((DiveblockCount - 1) * 100 / DiveblockCount))
					FinishTransfer()
				End If
			End If
		End Sub

		''' <summary>
		''' Triggers when no data was transferred from OSTC to PC.
		''' </summary>
		Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
			Timer1.Stop()
			RaiseEvent DownloadError(eDownloadError.NoMeasureDeviceFound, "")
		End Sub

		''' <summary>
		''' Triggers when data could not be received from OSTC.
		''' </summary>
		Private Sub Timer2_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer2.Tick
			' With a 100 ms interval and TimerVar 10, this reports a failure after about one
			' second without a full block. Each received block resets TimerVar to 10. Nothing is
			' reported before the first block arrives; Timer1 covers that case.
			TimerVar -= 1
			If TimerVar <= 0 Then
				TimerVar = 10
				If TransferStarted Then
					Timer2.Stop()
					' A stall is recovered only when exactly the last block is waiting unread. Any
					' other stall is reported as a receive failure.
					If SerialPort1.BytesToRead = m_Importblocksize And DiveblockCounter = DiveblockCount - 1 Then
						ReceiveHelper()
					Else
						RaiseEvent DownloadError(eDownloadError.ReceiveDataFailed, "")
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' Screenshot received timeout.
		''' </summary>
		Private Sub Timer3_Tick(sender As Object, e As EventArgs) Handles Timer3.Tick
			TimerVar -= 1
			If TimerVar <= 0 Then
				TimerVar = 10
				Timer3.Stop()
				' BytesToRead may be zero here; the array is then empty and nothing is appended.
				Dim sps(SerialPort1.BytesToRead - 1) As Byte
				Dim n As Integer = SerialPort1.Read(sps, 0, sps.Length)
				ScreenBuffer.Write(sps, 0, n)
				If ScreenBuffer.Length > 0 Then Timer1.Stop()
				If SerialPort1.IsOpen Then SerialPort1.Close()
				ParseScreenshot()
			End If
		End Sub

		''' <summary>
		''' Download timeout of 100ms.
		''' </summary>
		Private Sub ReceiveHelper()
			Dim i As Long
			Dim sps(SerialPort1.ReceivedBytesThreshold - 1) As Byte
			SerialPort1.Read(sps, 0, SerialPort1.ReceivedBytesThreshold)
			'Write received block to array
			For i = 0 To m_Importblocksize - 1
				ArrDives(i + DiveblockCounter * m_Importblocksize) = sps(i)
			Next
			DiveblockCounter += 1
			RaiseEvent DownloadStatus(eDownLoadStatus.DataReceive, CInt((DiveblockCounter + 1) * 100 / (DiveblockCount + 2)))
			If DiveblockCounter = DiveblockCount Then
				Timer1.Stop()
				Timer2.Stop()
				If SerialPort1.IsOpen Then SerialPort1.Close()
				RaiseEvent DownloadStatus(eDownLoadStatus.ParsingData, CInt((DiveblockCount - 1) * 100 / DiveblockCount))
				FinishTransfer()
			End If
		End Sub

		''' <summary>
		''' Parses the received logbook, or, without analysis, closes the port and saves or
		''' reports it.
		''' </summary>
		Private Sub FinishTransfer()
			If m_AnalyzeData Then
				ReadHeader()
			Else
				If SerialPort1.IsOpen Then SerialPort1.Close()
				If m_WriteToBinary AndAlso m_BinaryOutputfile <> "" Then
					WriteBinary()
				Else
					RaiseEvent DownloadStatus(eDownLoadStatus.OK, 100)
					RaiseEvent DownloadComplete()
				End If
			End If
		End Sub

		''' <summary>
		''' Read computer header and determine version.
		''' </summary>
		Private Sub ReadHeader()
			Dim ret As Object
			Dim BinStr As String
			Try
				If m_WriteToBinary Then WriteBinary()
				'ParseEEPROM1 to get serial number and store gas list
				ParseEEPROM1()
				'Read voltage
				BinStr = Hex(ArrHeader(262))
				' Voltage is two bytes, little-endian, in millivolts. The low byte is padded to
				' two hex digits, so 0x0F and 0x05 give "F05" = 3845, i.e. 3.845 V, not "F5".
				If Len(BinStr) = 1 Then BinStr = "0" & BinStr
				BinStr = Hex(ArrHeader(263)) & BinStr
				ret = HexToDez(BinStr) / 1000
				m_OstcVoltage = ret
				'Set firmware
				m_OstcFirmware = New System.Version(CInt(ArrHeader(264)), CInt(ArrHeader(265)))
				ReadDives()
			Catch ex As Exception
				MessageBox.Show(ex.Message, "OSTC ReadHeader", MessageBoxButton.OK, MessageBoxImage.Error)
				If SerialPort1.IsOpen Then SerialPort1.Close()
			End Try
		End Sub

		''' <summary>
		''' Analyze dive data in receive array.
		''' </summary>
		Private Sub ReadDives()
			Dim Check As Long
			Dim searchcase As Integer
			Dim DiveActive As Boolean
			Dim DiveHeaderActive As Boolean
			Dim DiveZ As Long
			Dim Gesamtprofil As New Logbook.ProfileBuilder
			Dim SamplingDev(5, 3) As Single
			Dim CurDive As New Logbook.Dive
			Try
				DiveZ = -1
				m_DiveList.Clear()
				' Scan byte by byte for markers: FA FA starts a dive header, FB FB ends it and
				' starts the profile, FD FD ends the profile. The two-byte lookahead is guarded so
				' the last index never reads past the array.
				For Check = 0 To m_LogbookSize - 1
					'Check for the beginning of a new dive header (0xFA + 0xFA)
					If Check < m_LogbookSize - 1 _
					  AndAlso (Hex(ArrDives(Check)) = "FA" And Hex(ArrDives(Check + 1)) = "FA") Then
						DiveActive = True
						DiveZ += 1
						CurDive = New Logbook.Dive
						' Only header versions 0x20 and 0x21 are parsed. Any other version undoes
						' the dive counter increment so numbering stays continuous, and leaves
						' DiveActive off so its profile is never read.
						Select Case ArrDives(Check + 2)
							Case &H20, &H21 'Header v2
								searchcase = 2
								ParseDiveHeader2(DiveZ, Check, Gesamtprofil, SamplingDev, CurDive, ArrDives(Check + 2))
							Case Else
								searchcase = 1
								DiveActive = False
								DiveZ -= 1
						End Select
					End If
					'Dive header ends if a dive footer starts
					If Check > 1 AndAlso (Hex(ArrDives(Check - 2)) = "FB" And Hex(ArrDives(Check - 1)) = "FB" And DiveActive) Then
						' This fires when Check is the first byte after FB FB, and the parse at
						' the bottom of the same iteration already reads that first sample.
						DiveActive = False
						DiveHeaderActive = True
						Gesamtprofil.Clear()
					End If
					'Check for end of footer/profile data
					If Check < m_LogbookSize - 1 _
					  AndAlso (Hex(ArrDives(Check)) = "FD" And Hex(ArrDives(Check + 1)) = "FD" And DiveHeaderActive) Then
						' Checked before the footer parse, so the FD FD terminator is never parsed
						' as a sample.
						DiveHeaderActive = False
						Gesamtprofil.FixZeroValuesAtStart()
						Gesamtprofil.CalcValues()
						'Import corrected values
						CurDive.Airtemp = Gesamtprofil.MaxTemp(True)
						CurDive.Profile = Gesamtprofil(1)
						CurDive.Profile2 = Gesamtprofil(2)
						CurDive.Profile4 = Gesamtprofil(4)
						CurDive.Profile5 = Gesamtprofil(5)

						' Add the gas used.
						For Each Tank As Logbook.Tank In GasList
							' The start gas (ID 0) and gases never switched to (ID -1) are left
							' out.
							If Tank.Active AndAlso Tank.ID > 0 Then
								CurDive.TankList.Add(Tank)
							End If
						Next
						m_DiveList.Add(CurDive)
					End If
					' ParseDiveFooter2 advances Check by reference, so the For loop jumps from
					' sample to sample inside the profile.
					If DiveHeaderActive AndAlso Not searchcase = 1 Then
						If searchcase = 2 Then
							'Read footer v2
							ParseDiveFooter2(DiveZ, Check, Gesamtprofil, SamplingDev, CurDive)
						End If
					End If
				Next
				'Read EEPROM2 if all data have been transferred
				If m_AutoReadEEPROM2 And m_ReadFromBinary = False And m_OstcFirmware > New Version(1, 18) Then
					' After a live download the port is still open; EEPROM 2 is fetched on it
					' without reinitialising. This only happens for firmware above 1.18.
					ReadEEPROM2(False)
				Else
					RaiseEvent DownloadStatus(eDownLoadStatus.OK, 100)
					RaiseEvent DownloadComplete()
					If SerialPort1.IsOpen Then SerialPort1.Close()
				End If

			Catch ex As Exception
				MessageBox.Show(ex.Message, "OSTC ReadDives", MessageBoxButton.OK, MessageBoxImage.Error)
				If SerialPort1.IsOpen Then SerialPort1.Close()
			End Try
		End Sub

		''' <summary>
		''' Parse the dive header in firmware version &lt; 0.2
		''' </summary>
		''' <param name="DiveZ">Dive counter.</param>
		''' <param name="j">Current postion in receive array.</param>
		''' <param name="Gesamtprofil">Combined profile data of one dive.</param>
		''' <param name="CurDive">Current dive.</param>
		Private Sub ParseDiveHeader1(ByVal DiveZ As Long, ByVal j As Long, ByRef Gesamtprofil As Logbook.ProfileBuilder, ByRef CurDive As Logbook.Dive)
			Dim ret As DateTime
			Try
				CurDive.Number = DiveZ + 1
				CurDive.Profile = ""
				CurDive.Profile2 = ""
				'Datum und Zeit
				ret = New DateTime(2000 + ArrDives(j + 4), ArrDives(j + 2), ArrDives(j + 3), ArrDives(j + 5), ArrDives(j + 6), 0)
				CurDive.Divedate = ret
				CurDive.Entrytime = Converter.Format.ToEntrytime(ret)
				'Profiltiefe (1/100m)
				CurDive.Depth = BitConverter.ToUInt16(ArrDives, j + 7) / 100
				'Tauchzeit (Min)
				CurDive.Divetime = BitConverter.ToUInt16(ArrDives, j + 9)
				If ArrDives(j + 11) > 30 Then CurDive.Divetime = CurDive.Divetime + 1

				If Not m_UseExitTime Then
					ret = CurDive.Divedate.AddMinutes(-CurDive.Divetime)
					CurDive.Divedate = ret
					CurDive.Entrytime = Converter.Format.ToEntrytime(ret)
				End If

				'Water temperature
				CurDive.Watertemp = BitConverter.ToUInt16(ArrDives, j + 12) / 10
				'Sampling rate
				CurDive.ProfileInt = 10
				Gesamtprofil.Interval = 10
				CurDive.Deco = False
			Catch ex As Exception
				MessageBox.Show(ex.Message, "OSTC ParseHeader1", MessageBoxButton.OK, MessageBoxImage.Error)
				If SerialPort1.IsOpen Then SerialPort1.Close()
			End Try
		End Sub

		''' <summary>
		''' Parse the dive header in firmware version >= 0.2
		''' </summary>
		''' <param name="DiveZ">Dive counter.</param>
		''' <param name="j">Current postion in receive array.</param>
		''' <param name="Gesamtprofil">Combined profile data of one dive.</param>
		''' <param name="SamplingDev">Interval array.</param>
		''' <param name="CurDive">Current dive.</param>
		Private Sub ParseDiveHeader2(ByVal DiveZ As Long, ByVal j As Long, ByRef Gesamtprofil As Logbook.ProfileBuilder, ByRef SamplingDev(,) As Single, ByRef CurDive As Logbook.Dive, ByVal LogVersion As Integer)
			' Header bytes after the two FA markers and the version byte: month, day, year-2000,
			' hour, minute; depth (cm, 2 bytes); dive time (min, 2 bytes) and seconds; water
			' temperature (signed tenths); air pressure; desaturation time; six O2/He gas pairs
			' from j+19; start gas; sampling rate at j+36; six interval bytes at j+37; salinity at
			' j+43; CNS at j+44.
			Try
				CurDive.Number = DiveZ + 1
				CurDive.Profile = ""
				CurDive.Profile2 = ""
				SetP = 0
				'Datum und Zeit
				Dim dtTimeStamp As DateTime
				Try
					' An invalid stored date does not stop the import; the dive gets the current
					' time instead.
					dtTimeStamp = New DateTime(2000 + ArrDives(j + 5), ArrDives(j + 3), ArrDives(j + 4), ArrDives(j + 6), ArrDives(j + 7), 0)
				Catch ex As Exception
					dtTimeStamp = DateTime.Now
				End Try
				CurDive.Divedate = dtTimeStamp
				CurDive.Entrytime = Converter.Format.ToEntrytime(dtTimeStamp)
				'Profiltiefe (1/100m)
				CurDive.Depth = BitConverter.ToUInt16(ArrDives, j + 8) / 100
				'Tauchzeit (Min)
				CurDive.Divetime = BitConverter.ToUInt16(ArrDives, j + 10)
				' Seconds above 30 round the dive time up to the next minute, e.g. 44 min 31 s
				' gives 45.
				If ArrDives(j + 12) > 30 Then CurDive.Divetime = CurDive.Divetime + 1

				' Version 0x20 logs store the exit time, so the start time is derived by
				' subtracting the dive time. Version 0x21 is handled below from its own dive-end
				' field.
				If Not m_UseExitTime AndAlso LogVersion < 33 Then
					dtTimeStamp = CurDive.Divedate.AddMinutes(-CurDive.Divetime)
					CurDive.Divedate = dtTimeStamp
					CurDive.Entrytime = Converter.Format.ToEntrytime(dtTimeStamp)
				End If

				'Water temperature
				CurDive.Watertemp = BitConverter.ToInt16(ArrDives, j + 13) / 10
				'Pressure
				Dim tmpPressure As Integer = BitConverter.ToUInt16(ArrDives, j + 15)
				CurDive.Altitude = Converter.Geo.AirPressureToAltitude(tmpPressure)
				'Desat time
				If m_DiveList.Count > 0 Then
					' Get the interval between dives
					Dim TimeDiff = dtTimeStamp.Subtract(m_DiveList(m_DiveList.Count - 1).Divedate)
					If LogVersion = &H21 AndAlso Not m_UseExitTime Then
						TimeDiff = TimeDiff.Subtract(TimeSpan.FromMinutes(System.Math.Floor(BitConverter.ToUInt16(ArrDives, j + 47) / 60)))
					End If
					' The surface interval runs from the previous dive's end (its start plus its
					' dive time) to this dive's start. For example, a previous dive at 10:00
					' lasting 50 min followed by this one at 12:00 gives 70 min.
					TimeDiff = TimeDiff.Subtract(TimeSpan.FromMinutes(m_DiveList(m_DiveList.Count - 1).Divetime))
					' If the defined desat time is less than the interval, it's a repetitive dive.
					If TimeDiff.TotalMinutes < DesatAfter Then
						' The comparison uses DesatAfter still holding the previous dive's
						' desaturation time, because this dive's own value is read only after it.
						' It is 0 before the first dive, and the first dive skips this block.
						CurDive.Rep = True
						CurDive.Surfint = Converter.Format.ToSurfaceInterval(TimeDiff)
					End If
				End If
				'DesatAfter
				DesatAfter = BitConverter.ToUInt16(ArrDives, j + 17)
				'Gaswechsel
				GasList.Clear()
				'Gas 1
				GasList.Add(New Logbook.Tank(-1, "", ArrDives(j + 19), ArrDives(j + 20)))
				'Gas 2
				GasList.Add(New Logbook.Tank(-1, "", ArrDives(j + 21), ArrDives(j + 22)))
				'Gas 3
				GasList.Add(New Logbook.Tank(-1, "", ArrDives(j + 23), ArrDives(j + 24)))
				'Gas 4
				GasList.Add(New Logbook.Tank(-1, "", ArrDives(j + 25), ArrDives(j + 26)))
				'Gas 5
				GasList.Add(New Logbook.Tank(-1, "", ArrDives(j + 27), ArrDives(j + 28)))
				'Gas 6 (travel gas)
				GasList.Add(New Logbook.Tank(-1, "", ArrDives(j + 29), ArrDives(j + 30)))

				' Add min. and max. ppo2.
				For Each tnk In GasList
					tnk.MinPPO2 = minPPO2
					tnk.MaxPPO2 = maxPPO2
				Next

				'Aktuelles Gas
				CurGas = ArrDives(j + 31) - 1
				' Set to gas 1 if given gas is invalid.
				If CurGas > 5 OrElse CurGas < 0 Then
					' The stored start gas is one-based; 0 or anything above 6 falls back to gas
					' 1.
					CurGas = 0
				End If
				CurDive.O2 = GasList(CurGas).O2
				CurDive.He = GasList(CurGas).He
				CurDive.MinPPO2 = minPPO2
				CurDive.MaxPPO2 = maxPPO2
				GasList(CurGas).Active = True
				' The start gas gets ID 0. ReadDives only adds tanks with ID above 0 to the tank
				' list, so the start gas is carried by the dive's O2 and He values instead.
				GasList(CurGas).ID = 0
				'Sampling rate
				CurDive.ProfileInt = ArrDives(j + 36)
				Gesamtprofil.Interval = ArrDives(j + 36)
				CurDive.Deco = False
				'Interval
				SamplingDev(0, 0) = BinToDez(Right(DezToBin(ArrDives(j + 37)), 4))
				SamplingDev(1, 0) = BinToDez(Right(DezToBin(ArrDives(j + 38)), 4))
				SamplingDev(2, 0) = BinToDez(Right(DezToBin(ArrDives(j + 39)), 4))
				SamplingDev(3, 0) = BinToDez(Right(DezToBin(ArrDives(j + 40)), 4))
				SamplingDev(4, 0) = BinToDez(Right(DezToBin(ArrDives(j + 41)), 4))
				SamplingDev(5, 0) = BinToDez(Right(DezToBin(ArrDives(j + 42)), 4))

				SamplingDev(0, 1) = BinToDez(Left(DezToBin(ArrDives(j + 37)), 4))
				SamplingDev(1, 1) = BinToDez(Left(DezToBin(ArrDives(j + 38)), 4))
				SamplingDev(2, 1) = BinToDez(Left(DezToBin(ArrDives(j + 39)), 4))
				SamplingDev(3, 1) = BinToDez(Left(DezToBin(ArrDives(j + 40)), 4))
				SamplingDev(4, 1) = BinToDez(Left(DezToBin(ArrDives(j + 41)), 4))
				SamplingDev(5, 1) = BinToDez(Left(DezToBin(ArrDives(j + 42)), 4))

				'Zähler auf Anfangswert
				SamplingDev(0, 2) = SamplingDev(0, 0)
				' Column 2 is the countdown and starts at the interval, so the first reading falls
				' on sample number "interval".
				SamplingDev(1, 2) = SamplingDev(1, 0)
				SamplingDev(2, 2) = SamplingDev(2, 0)
				SamplingDev(3, 2) = SamplingDev(3, 0)
				SamplingDev(4, 2) = SamplingDev(4, 0)
				SamplingDev(5, 2) = SamplingDev(5, 0)
				'Rückgabewert
				SamplingDev(0, 3) = -1
				' Column 3 holds the last value read; -1 means nothing read yet.
				SamplingDev(1, 3) = -1
				SamplingDev(2, 3) = -1
				SamplingDev(3, 3) = -1
				SamplingDev(4, 3) = -1
				SamplingDev(5, 3) = -1

				'Salzfaktor
				SalFac = CInt(ArrDives(j + 43)) / 100
				' Salinity is stored in percent, e.g. 102 gives 1.02. A zero byte is treated as
				' fresh water so the depth division never divides by zero.
				If SalFac = 0 Then SalFac = 1.0
				'CNS
				CurDive.CNS = ArrDives(j + 44)

				If LogVersion = &H21 Then   'Oct 23 2013 - LOGVERSION 0x21
					'DiveEndTime
					Dim lDiveEndTime As Integer = BitConverter.ToUInt16(ArrDives, j + 47)
					' Only change the divedate if the option "use exit time" is False.
					If Not m_UseExitTime Then
						' The dive-end field is in seconds and only whole minutes are subtracted,
						' e.g. 2730 s moves the start back by 45 min.
						dtTimeStamp = CurDive.Divedate.AddMinutes(-System.Math.Floor(lDiveEndTime / 60))
						CurDive.Divedate = dtTimeStamp
						CurDive.Entrytime = Converter.Format.ToEntrytime(dtTimeStamp)
					End If

					' Supply type        0 :'V rel-tank 1,    1 :'V rel-tank 2,    2 :'CCR supply,     3 : (Rel .. Buddy)
					'                    4 :'Public (Void), 5 : CC-Rel,          6 : Backup-bailout
					Select Case ArrDives(j + 51) ' returns SCR_bits[1]
						' Codes 0 and 4 are recorded as open circuit and 2 and 5 as rebreather.
						' Other codes leave the supply type and tank unchanged.
						Case 0, 4     ' V Releases 1/2
							CurDive.SupplyType = Logbook.eSupplyType.OC
							GasList(CurGas).Rebreather = False
						Case 2, 5     ' CCR or CCRel
							CurDive.SupplyType = Logbook.eSupplyType.CCR
							GasList(CurGas).Rebreather = True
						Case Else    ' Undefined (Future use)
					End Select
				End If
			Catch ex As Exception
				MessageBox.Show(ex.Message, "OSTC ParseHeader2", MessageBoxButton.OK, MessageBoxImage.Error)
				If SerialPort1.IsOpen Then SerialPort1.Close()
			End Try
		End Sub

		''' <summary>
		''' Parse the dive footer in firmware version &lt; 0.2
		''' </summary>
		''' <param name="DiveZ">Dive counter.</param>
		''' <param name="j">Current postion in receive array.</param>
		''' <param name="Schritt">Step.</param>
		''' <param name="Gesamtprofil">Combined profile data of one dive.</param>
		''' <param name="Temperatur">Temperature.</param>
		Private Sub ParseDiveFooter1(ByVal DiveZ As Long, ByRef j As Long, ByRef Schritt As Integer, ByRef Gesamtprofil As Logbook.ProfileBuilder, ByRef Temperatur As Single)
			Dim Tiefe As Single
			Try
				If Schritt < 6 Then
					Tiefe = BitConverter.ToUInt16(ArrDives, j) / 100
					If Tiefe < 0 Then Tiefe = 0
					Gesamtprofil.Append1(Tiefe)
					If Not Temperatur = -1 Then
						Gesamtprofil.Append2(Temperatur)
					End If
					Schritt += 1
					j += 1
				ElseIf Schritt = 6 Then
					Tiefe = BitConverter.ToUInt16(ArrDives, j) / 100
					If Tiefe < 0 Then Tiefe = 0
					Gesamtprofil.Append1(Tiefe)
					Temperatur = BitConverter.ToUInt16(ArrDives, j + 2) / 10
					Gesamtprofil.Append2(Temperatur)
					Schritt = 1
					If j < 32763 Then
						If (Hex(ArrDives(j + 2)) = "FD" And Hex(ArrDives(j + 3)) = "FD") _
						  Or (Hex(ArrDives(j + 4)) = "FD" And Hex(ArrDives(j + 5)) = "FD") Then
							j += 1
						Else
							j += 5
						End If
					End If
				End If
			Catch ex As Exception
				MessageBox.Show(ex.Message, "OSTC ParseFooter1", MessageBoxButton.OK, MessageBoxImage.Error)
				If SerialPort1.IsOpen Then SerialPort1.Close()
			End Try
		End Sub

		''' <summary>
		''' Parse the dive footer in firmware version >= 0.2
		''' </summary>
		''' <param name="DiveZ">Dive counter.</param>
		''' <param name="j">Current postion in receive array.</param>
		''' <param name="Gesamtprofil">Combined profile data of one dive.</param>
		''' <param name="SamplingDev">Interval array.</param>
		''' <param name="CurDive">Current dive.</param>
		Private Sub ParseDiveFooter2(ByVal DiveZ As Long, ByRef j As Long, ByRef Gesamtprofil As Logbook.ProfileBuilder, ByRef SamplingDev(,) As Single, ByRef CurDive As Logbook.Dive)
			' Each profile sample is two depth bytes in centimetres, one flag byte, then DLen
			' extra bytes. The extra bytes are consumed in a fixed order: event byte, manual gas
			' (O2, He), gas number, the six sampled items 0 to 5, setpoint, then new gas (O2, He).
			' bFreeDataFollow is the running offset into them, so reordering any block below
			' misreads every later field of the sample.
			Try
				Dim Depth As Single
				Dim BinStr As String
				Dim DLen As Integer

				'Divemode, Scrubber, SetPoint change
				Dim FreeData As Object
				Dim O2SensorReplace As Boolean = False
				Dim ScrubberReplace As Boolean = False
				Dim ManualGasSet As Boolean = False
				Dim CircuitChange As Boolean = False
				Dim SetPointChange As Boolean = False
				Dim DecoStop As Boolean = False
				Dim NewGasFollows As Boolean = False
				Dim NoDecoTime As Integer
				Dim FirstNDTime As Integer
				Dim TTSNullDecoRule As Integer

				Dim bFreeDataFollow = 0

				'Tiefe in m
				Depth = BitConverter.ToUInt16(ArrDives, j) / 100
				' Raw depth is divided by the salinity factor from the dive header, e.g. 1020 cm
				' at factor 1.02 gives 10.0 m.
				Depth /= SalFac
				If Depth < 0 Then Depth = 0

				'Divemode
				BinStr = DezToBin(ArrDives(j + 2))
				' The low seven bits of the flag byte are the count of extra bytes in this sample.
				' The top bit says whether an event byte comes first. The Left/Right/Mid positions
				' assume DezToBin gives eight characters, most significant bit first.
				DLen = BinToDez(Right(BinStr, 7))
				If CBool(Left(BinStr, 1)) Then ' FreeData - Check availability

					'FreeData - Descriptor/Assign
					BinStr = DezToBin(ArrDives(j + 3))
					FreeData = BinToDez(Right(BinStr, 4))


					Select Case FreeData
						Case 0

						Case 1 ' 0x01 = O2 Sensor Replaced
							O2SensorReplace = True
						Case 2 ' 0x02 = Scrubber Replaced
							ScrubberReplace = True
						Case 3 ' 0x10000000 = Setpoint Change
						Case 4 ' 0x20000000 = ppO2 min     'Diluent first
						Case 5 ' 0x30000000 = ppO2 max     'Reserved for future use
						Case 6 ' 0x40000000 = Action Button Reached  'TTS where button was pressed / AC (Ascent Controller speed)
						Case 7 ' 0x50000000 = Counter Lung
					End Select

					' Mid positions 4, 3, 2 and 1 are bits 4 to 7 of the event byte: manual gas 6,
					' circuit change, setpoint change and new gas follows. The low nibble read
					' above is the event code.
					If Mid(BinStr, 4, 1) = "1" Then
						ManualGasSet = True
					End If
					If Mid(BinStr, 3, 1) = "1" Then
						CircuitChange = True
					End If
					If Mid(BinStr, 2, 1) = "1" Then
						SetPointChange = True
					End If
					If Mid(BinStr, 1, 1) = "1" Then
						NewGasFollows = True
					End If

					bFreeDataFollow += 1
				End If

				'Gas 6 changed
				If ManualGasSet Then
					GasList(5).O2 = ArrDives(j + 3 + bFreeDataFollow)
					GasList(5).He = ArrDives(j + 3 + bFreeDataFollow + 1)
					bFreeDataFollow += 2
				End If
				If CircuitChange Then
					If Not NewGasFollows Then
						' The stored gas number is one-based. A gas used for the first time gets
						' the next free tank ID, so only gases actually switched to end up with an
						' ID above zero.
						CurGas = ArrDives(j + 3 + bFreeDataFollow) - 1
						If CurGas < 0 OrElse CurGas >= GasList.Count Then
							CurGas = 0
						End If
						GasList(CurGas).Active = True
						If GasList(CurGas).ID = -1 Then GasList(CurGas).ID = GetNextTankID()
					End If
					' The gas-number byte is skipped even when a new gas follows and CurGas is
					' left unchanged here.
					bFreeDataFollow += 1
				End If

				'Motion Triggered Interval code = Ndtime ->
				If SamplingDev(0, 0) > 0 And SamplingDev(0, 2) = 1 Then
					' Each sampled item is read only when its countdown reaches 1, then the
					' countdown is reset to the interval. An interval of 3 starts the countdown at
					' 3, so the item appears on samples 3, 6, 9. An interval of 0 never reads it.
					SamplingDev(0, 3) = BitConverter.ToInt16(ArrDives, j + 3 + bFreeDataFollow) / 10
					' The byte count from the header's high nibble is added even when fewer bytes
					' were read, so the offset stays aligned with the stored layout.
					bFreeDataFollow += SamplingDev(0, 1)
					'Zähler wieder auf Anfangswert
					SamplingDev(0, 2) = SamplingDev(0, 0)
				Else
					SamplingDev(0, 2) = SamplingDev(0, 2) - 1
				End If

				'Zeit bis Dekostufe
				If SamplingDev(1, 0) > 0 And SamplingDev(1, 2) = 1 Then
					SamplingDev(1, 3) = BitConverter.ToUInt16(ArrDives, j + 3 + bFreeDataFollow)
					bFreeDataFollow += SamplingDev(1, 1)
					'Zähler wieder auf Anfangswert
					SamplingDev(1, 2) = SamplingDev(1, 0)
				Else
					SamplingDev(1, 2) = SamplingDev(1, 2) - 1
				End If

				' SamplingDev(1, 3) keeps the last value read, so every sample between two
				' readings reuses it. It is -1 until the first reading.
				If SamplingDev(1, 3) > -1 Then
					TTSNullDecoRule = GetHexBytes(SamplingDev(1, 3))
					If TTSNullDecoRule > 0 Then
						DecoStop = True
						CurDive.Deco = True
						FirstNDTime = GetHexBytes(SamplingDev(1, 3), 2)
					Else
						DecoStop = False
						NoDecoTime = GetHexBytes(SamplingDev(1, 3), 2)
					End If
				End If

				' Items 2, 3 and 4 are not decoded; only their bytes are skipped so later fields
				' stay at the right offset.
				If SamplingDev(2, 0) > 0 And SamplingDev(2, 2) = 1 Then
					'Umlaufdruck
					bFreeDataFollow += SamplingDev(2, 1)
					'Zähler wieder auf Anfangswert
					SamplingDev(2, 2) = SamplingDev(2, 0)
				Else
					SamplingDev(2, 2) = SamplingDev(2, 2) - 1
				End If

				If SamplingDev(3, 0) > 0 And SamplingDev(3, 2) = 1 Then
					'Gaswechsel erkennen
					bFreeDataFollow += SamplingDev(3, 1)
					'Zähler wieder auf Anfangswert
					SamplingDev(3, 2) = SamplingDev(3, 0)
				Else
					SamplingDev(3, 2) = SamplingDev(3, 2) - 1
				End If

				If SamplingDev(4, 0) > 0 And SamplingDev(4, 2) = 1 Then
					'PPO2
					bFreeDataFollow += SamplingDev(4, 1)
					'Zähler wieder auf Anfangswert
					SamplingDev(4, 2) = SamplingDev(4, 0)
				Else
					SamplingDev(4, 2) = SamplingDev(4, 2) - 1
				End If

				If SamplingDev(5, 0) > 0 And SamplingDev(5, 2) = 1 Then
					SamplingDev(5, 3) = ArrDives(j + 3 + bFreeDataFollow)
					bFreeDataFollow += SamplingDev(5, 1)
					'Zähler wieder auf Anfangswert
					SamplingDev(5, 2) = SamplingDev(5, 0)
				Else
					SamplingDev(5, 2) = SamplingDev(5, 2) - 1
				End If

				If SetPointChange Then
					' The setpoint is stored in hundredths, e.g. 130 gives 1.3. SetP is a field,
					' so it carries over to later samples until the next change. Each dive header
					' resets it to 0.
					SetP = ArrDives(j + 3 + bFreeDataFollow) / 100
					bFreeDataFollow += 1
				End If

				If NewGasFollows Then
					' A gas announced inside the profile becomes a new tank with the next ID and
					' is made current at once.
					Dim nt As New Logbook.Tank(GetNextTankID(), "", ArrDives(j + 3 + bFreeDataFollow), ArrDives(j + 3 + bFreeDataFollow + 1))
					nt.MinPPO2 = minPPO2
					nt.MaxPPO2 = maxPPO2
					nt.Rebreather = False
					nt.Active = True
					GasList.Add(nt)
					CurGas = GasList.Count - 1
					bFreeDataFollow += 2
				End If
				' j ends at j + 2 + DLen and the caller's For loop adds one more, so the next
				' sample starts 3 + DLen bytes later. With DLen = 0 that is three bytes, just
				' depth and flag.
				Gesamtprofil.Append1(Depth, DecoStop, False, O2SensorReplace, ScrubberReplace, False)

				' Appended every sample, using the last values read, so all profile series keep
				' one entry per depth sample.
				Gesamtprofil.Append2(SamplingDev(0, 3), 0, GasList(CurGas).ID, 0)
				Gesamtprofil.Append4(NoDecoTime, FirstNDTime, TTSNullDecoRule)
				Gesamtprofil.Append5(0, 0, 0, 0, SamplingDev(5, 3), SetP)

				'Den Zähler um die Zahl der Folgezeichen und 2 für den Header erhöhen
				j = j + 2 + DLen
			Catch ex As Exception
				MessageBox.Show(ex.Message, "OSTC ParseFooter2", MessageBoxButton.OK, MessageBoxImage.Error)
				If SerialPort1.IsOpen Then SerialPort1.Close()
			End Try
		End Sub

		''' <summary>
		''' Parse EEPROM 1 (OSTC).
		''' </summary>
		Private Sub ParseEEPROM1(Optional ByVal RaiseEvents As Boolean = False)
			Dim ret As Object
			Dim BinStr As String
			Dim BinStrCF As String
			Dim Check As Long
			Dim k As Integer

			If RaiseEvents Then
				RaiseEvent DownloadStatus(eDownLoadStatus.ParsingData, 100)
			End If

			'Serial nr 0,1
			BinStr = Hex(ArrHeader(6))
			If Len(BinStr) = 1 Then BinStr = "0" & BinStr
			BinStr = Hex(ArrHeader(7)) & BinStr
			ret = HexToDez(BinStr)
			m_OstcSerial = CInt(ret)
			'NrDives
			BinStr = Hex(ArrHeader(8))
			If Len(BinStr) = 1 Then BinStr = "0" & BinStr
			BinStr = Hex(ArrHeader(9)) & BinStr
			ret = HexToDez(BinStr)
			m_OstcDiveCount = ret
			'Daten Gas 1 - 5 (2 - 29)
			k = 0
			' Five gases of four bytes from index 10: default O2, default He, set O2, set He. The
			' loop ends after the gas at 26, so k runs 0 to 4.
			Check = 10
			Do
				m_OstcGas(k, eGas.O2DefaultValue) = ArrHeader(Check)      'Default O2
				m_OstcGas(k, eGas.HEDefaultValue) = ArrHeader(Check + 1)  'Default HE
				m_OstcGas(k, eGas.O2SetValue) = ArrHeader(Check + 2)      'Set O2
				m_OstcGas(k, eGas.HESetValue) = ArrHeader(Check + 3)      'Set HE
				Check += 3
				k += 1
				Check += 1
			Loop Until Check > 29
			'Gas 6 (travel gas)
			m_OstcGas(5, eGas.O2DefaultValue) = 21   'Not present in EEPROM 1, but the parser needs it, so we'll give it an invalid value.
			m_OstcGas(5, eGas.O2SetValue) = ArrHeader(30)
			m_OstcGas(5, eGas.HEDefaultValue) = 0
			m_OstcGas(5, eGas.HESetValue) = ArrHeader(31)
			'Salinity
			m_OstcSalinitySetting = ArrHeader(32)
			'ConfigBits
			BinStrCF = DezToBin(ArrHeader(33))
			' Mid position 8 is the least significant bit (gas 1), position 4 is bit 4 (gas 5),
			' matching the string built in WriteEEPROM.
			m_OstcGas(0, eGas.Active) = Mid(BinStrCF, 8, 1)
			m_OstcGas(1, eGas.Active) = Mid(BinStrCF, 7, 1)
			m_OstcGas(2, eGas.Active) = Mid(BinStrCF, 6, 1)
			m_OstcGas(3, eGas.Active) = Mid(BinStrCF, 5, 1)
			m_OstcGas(4, eGas.Active) = Mid(BinStrCF, 4, 1)
			'EndGas 1 - 5 (34 - 38)
			m_OstcGas(0, eGas.ChangeDepth) = ArrHeader(34)
			m_OstcGas(1, eGas.ChangeDepth) = ArrHeader(35)
			m_OstcGas(2, eGas.ChangeDepth) = ArrHeader(36)
			m_OstcGas(3, eGas.ChangeDepth) = ArrHeader(37)
			m_OstcGas(4, eGas.ChangeDepth) = ArrHeader(38)
			'FirstGas
			m_OstcFirstGas = ArrHeader(39)
			'Deco Type
			m_OstcDecoType = ArrHeader(40)
			'O2 Sensor
			m_OstcUseO2Sensor = BitConverter.ToBoolean(ArrHeader, 41)
			'Mix 1 - 3 (42 - 44)
			m_OstcMix(0, 0) = ArrHeader(42)
			m_OstcMix(1, 0) = ArrHeader(43)
			m_OstcMix(2, 0) = ArrHeader(44)
			'Debug Mode
			m_OstcDebugMode = BitConverter.ToBoolean(ArrHeader, 45)
			'VoltageMin
			m_OstcVoltageMin = BitConverter.ToUInt16(ArrHeader, 46) / 1000
			'VoltageMinDate
			m_OstcVoltageMinDate = DateSerial(CInt(ArrHeader(50)), CInt(ArrHeader(48)), CInt(ArrHeader(49)))
			'VoltageMinTemp
			m_OstcVoltageMinTemp = BitConverter.ToUInt16(ArrHeader, 51) / 10
			'LastCharge
			m_OstcLastCharge = DateSerial(CInt(ArrHeader(55)), CInt(ArrHeader(53)), CInt(ArrHeader(54)))
			'ChargeCycles
			m_OstcChargeCycles = BitConverter.ToUInt16(ArrHeader, 56)
			'ChargeCyclesCompl
			m_OstcChargeCyclesComplete = BitConverter.ToUInt16(ArrHeader, 58)
			'TempMin
			m_OstcTempMin = BitConverter.ToInt16(ArrHeader, 60) / 10
			'TempMinDate
			m_OstcTempMinDate = DateSerial(CInt(ArrHeader(64)), CInt(ArrHeader(62)), CInt(ArrHeader(63)))
			'TempMax
			m_OstcTempMax = BitConverter.ToUInt16(ArrHeader, 65) / 10
			'TempMaxDate
			m_OstcTempMaxDate = DateSerial(CInt(ArrHeader(69)), CInt(ArrHeader(67)), CInt(ArrHeader(68)))
			'Custom Text Enabled
			m_OstcCustomTextEnabled = BitConverter.ToBoolean(ArrHeader, 70)
			'Custom Text
			m_OstcCustomText = System.Text.Encoding.ASCII.GetString(ArrHeader, 71, 25)
			'Remove trailing '}'
			If m_OstcCustomText.Contains("}") Then
				m_OstcCustomText = m_OstcCustomText.Substring(0, m_OstcCustomText.IndexOf("}"))
			Else
				m_OstcCustomText = ""
			End If
			'DimOLED
			If ArrHeader(96) = 0 Then
				m_OstcDimOLED = False
			Else
				m_OstcDimOLED = True
			End If
			'Date Format
			m_OstcDateFormat = CInt(ArrHeader(97))

			'CustomFunctions (134-261)
			k = 0
			' 32 custom functions of four bytes from index 134: default value (134 + 4k, two
			' bytes) and set value (136 + 4k, little-endian).
			Check = 134
			Do
				BinStrCF = DezToBin(ArrHeader(Check))      'B0
				BinStr = DezToBin(ArrHeader(Check + 1))    'B1
				' On Mk2, or when the high bit of B1 is set, the default is 15 bits with that top
				' bit dropped; otherwise only B0 counts. For example, B1 = 0x81 and B0 = 0x02 give
				' 258.
				If IsMk2() OrElse Mid(BinStr, 1, 1) = "1" Then
					ret = BinToDez(Mid(BinStr & BinStrCF, 2, 15))
				Else
					ret = BinToDez(BinStrCF)   'Gas num
				End If
				m_OstcCustomFunction(k, 0) = CInt(ret)
				BinStr = Hex(ArrHeader(Check + 2))
				If Len(BinStr) = 1 Then BinStr = "0" & BinStr
				BinStr = Hex(ArrHeader(Check + 3)) & BinStr
				ret = HexToDez(BinStr)
				m_OstcCustomFunction(k, 1) = CInt(ret)
				Check += 3
				k += 1
				Check += 1
			Loop Until Check > 261

			' Custom functions 17 and 18 hold the ppO2 limits in hundredths, e.g. 160 gives 1.6.
			' Every gas created afterwards copies them.
			minPPO2 = m_OstcCustomFunction(17, 1) / 100
			maxPPO2 = m_OstcCustomFunction(18, 1) / 100

			If RaiseEvents Then
				If m_AutoReadEEPROM2 And m_ReadFromBinary = False And m_OstcFirmware > New Version(1, 18) Then
					ReadEEPROM2(False)
				Else
					RaiseEvent DownloadStatus(eDownLoadStatus.OK, 100)
					RaiseEvent DownloadComplete()
					If SerialPort1.IsOpen Then SerialPort1.Close()
				End If
			End If
		End Sub

		''' <summary>
		''' Parse EEPROM 2 (OSTC) and raise complete event.
		''' </summary>
		Private Sub ParseEEPROM2(Optional ByVal RaiseEvents As Boolean = True)
			Dim ret As Object
			Dim BinStr As String
			Dim BinStrCF As String
			Dim Check As Long
			Dim k As Integer

			'Parse data
			RaiseEvent DownloadStatus(eDownLoadStatus.ParsingData, 100)

			'Write to binary if wished
			If m_WriteToBinary And System.IO.File.Exists(m_BinaryOutputfile) Then
				' Appended only to a file WriteBinary already created, so the file keeps the order
				' header, dives, EEPROM 2, EEPROM 3 that ReadBinary expects.
				Dim binfile As New FileStream(m_BinaryOutputfile, FileMode.Append, FileAccess.Write)
				Dim mywriter1 As New BinaryWriter(binfile)
				mywriter1.Write(ArrEEPROM2)
				mywriter1.Close()
				binfile.Close()
			End If

			'CustomFunctions (128-255)
			k = 0
			' Same four-byte layout as EEPROM 1, starting at 128; the last entry starts at 252,
			' giving 32 entries.
			Check = 128
			Do
				BinStrCF = DezToBin(ArrEEPROM2(Check))      'B0
				BinStr = DezToBin(ArrEEPROM2(Check + 1))    'B1
				If IsMk2() OrElse Mid(BinStr, 1, 1) = "1" Then
					ret = BinToDez(Mid(BinStr & BinStrCF, 2, 15))     'Gas num + 16th Bit
				Else
					ret = BinToDez(BinStrCF)   'Gas num
				End If
				m_OstcCustomFunction2(k, 0) = CInt(ret)
				BinStr = Hex(ArrEEPROM2(Check + 2))
				If Len(BinStr) = 1 Then BinStr = "0" & BinStr
				BinStr = Hex(ArrEEPROM2(Check + 3)) & BinStr
				ret = HexToDez(BinStr)
				m_OstcCustomFunction2(k, 1) = CInt(ret)
				Check += 3
				k += 1
				Check += 1
			Loop Until Check > 254

			If RaiseEvents Then
				If m_AutoReadEEPROM3 And m_ReadFromBinary = False And m_OstcFirmware > New Version(1, 18) Then
					ReadEEPROM3(False)
				Else
					RaiseEvent DownloadStatus(eDownLoadStatus.OK, 100)
					RaiseEvent DownloadComplete()
					If SerialPort1.IsOpen Then SerialPort1.Close()
				End If
			End If
		End Sub


		''' <summary>
		''' Parse EEPROM 3 (OSTC).
		''' </summary>
		Private Sub ParseEEPROM3(Optional ByVal RaiseEvents As Boolean = True)
			Dim ret As Object
			Dim BinStr As String
			Dim BinStrCF As String
			Dim Check As Long
			Dim k As Integer

			'Parse data
			RaiseEvent DownloadStatus(eDownLoadStatus.ParsingData, 100)

			'Write to binary if wished
			If m_WriteToBinary And System.IO.File.Exists(m_BinaryOutputfile) Then
				Dim binfile As New FileStream(m_BinaryOutputfile, FileMode.Append, FileAccess.Write)
				Dim mywriter1 As New BinaryWriter(binfile)
				mywriter1.Write(ArrEEPROM3)
				mywriter1.Close()
				binfile.Close()
			End If

			'CustomFunctions (128-255)
			k = 0
			Check = 128
			Do
				BinStrCF = DezToBin(ArrEEPROM3(Check))      'B0
				BinStr = DezToBin(ArrEEPROM3(Check + 1))    'B1
				If IsMk2() OrElse Mid(BinStr, 1, 1) = "1" Then
					ret = BinToDez(Mid(BinStr & BinStrCF, 2, 15))     'Gas num + 16th Bit
				Else
					ret = BinToDez(BinStrCF)   'Gas num
				End If
				m_OstcCustomFunction3(k, 0) = CInt(ret)
				BinStr = Hex(ArrEEPROM3(Check + 2))
				If Len(BinStr) = 1 Then BinStr = "0" & BinStr
				BinStr = Hex(ArrEEPROM3(Check + 3)) & BinStr
				ret = HexToDez(BinStr)
				m_OstcCustomFunction3(k, 1) = CInt(ret)
				Check += 3
				k += 1
				Check += 1
			Loop Until Check > 254

			If RaiseEvents Then
				RaiseEvent DownloadStatus(eDownLoadStatus.OK, 100)
				RaiseEvent DownloadComplete()
			End If
			If SerialPort1.IsOpen Then SerialPort1.Close()
		End Sub

		''' <summary>
		''' Parse screenshot data.
		''' </summary>
		Private Sub ParseScreenshot()
			Dim i As Integer
			Dim j As Integer
			Dim CycleNr As Integer
			Dim ActCol As System.Drawing.Color
			Dim BytesRead As Integer = 0

			' Position 1 skips the leading screen number byte.
			m_Screenshot = New Bitmap(320, 240)

			'Ignore first Byte (Screen number)
			ScreenBuffer.Position = 1

			' The image is stored column by column, 320 columns of 240 pixels. The run count is
			' reset per column, so a run never crosses into the next column.
			For i = 0 To 319
				ActCol = Color.Black
				CycleNr = 0
				For j = 0 To 239
					If CycleNr <= 0 Then
						'Lese Byte aus dem Puffer und lösche es und prüfe ob das Most Common Color Flag gesetzt ist
						CycleNr = ScreenBuffer.ReadByte
						' Once the buffer is exhausted, ReadByte returns -1, which matches the
						' white-run pattern, so the rest is painted white in runs of 64.
						BytesRead += 1
						' Run byte with top bit 0: black run of value + 1 pixels, e.g. 0x05 gives
						' 6. Top bits 11: white run of the low six bits + 1, e.g. 0xC3 gives 4.
						' Top bits 10: the next two bytes are an RGB565 colour and the run length
						' is the low six bits + 1.
						If (CycleNr And &H80) = 0 Then
							'Schwarz
							ActCol = Color.Black
						ElseIf (CycleNr And &HC0) = &HC0 Then
							'Weiß, mehrfach
							ActCol = Color.White
							CycleNr = CycleNr And &H3F
						Else
							ActCol = ByteToArgbColor(DezToBin(ScreenBuffer.ReadByte) & DezToBin(ScreenBuffer.ReadByte), 5, 6, 5)
							CycleNr = CycleNr And &H3F
							BytesRead += 2
						End If
						CycleNr += 1
					End If

					'Trage Farbindex an der Stelle i,j in die Tabelle ein.
					m_Screenshot.SetPixel(i, j, ActCol)
					CycleNr -= 1
				Next
			Next
			RaiseEvent ScreenshotReceived(m_Screenshot)
		End Sub


		''' <summary>
		''' Save receive string to binary file.
		''' </summary>
		Private Sub WriteBinary()
			' FileMode.Create truncates any earlier file; the EEPROM blocks are appended after
			' this.
			If m_BinaryOutputfile <> "" Then
				RaiseEvent DownloadStatus(eDownLoadStatus.SaveFile, 98)
				'Header
				Dim binfile As New FileStream(m_BinaryOutputfile, FileMode.Create, FileAccess.Write)
				Dim mywriter1 As New BinaryWriter(binfile)
				mywriter1.Write(ArrHeader)
				'Dives
				mywriter1.Write(ArrDives)
				mywriter1.Close()
				binfile.Close()
				If m_AnalyzeData = False Then
					RaiseEvent DownloadStatus(eDownLoadStatus.OK, 100)
					RaiseEvent DownloadComplete()
				End If
			End If
		End Sub

		''' <summary>
		''' Read data from binary into receive array.
		''' </summary>
		Private Sub ReadBinary()
			Dim binfile As FileStream
			Dim binreader As BinaryReader

			If m_BinaryInputfile <> "" AndAlso File.Exists(m_BinaryInputfile) Then
				RaiseEvent DownloadStatus(eDownLoadStatus.DataReceiveInit, 0)
				Dim fi As New System.IO.FileInfo(m_BinaryInputfile)
				binfile = New FileStream(m_BinaryInputfile, FileMode.Open, FileAccess.Read)
				binreader = New BinaryReader(binfile)
				' File layout: header, logbook, then optionally 256 bytes of EEPROM 2 and 256 of
				' EEPROM 3. A 32 KB dump is 266 + 32768 = 33034 bytes, or 33546 with both EEPROM
				' blocks, all below 65536. A 64 KB dump is at least 65802.
				If fi.Length < 65536 Then
					m_LogbookSize = 32768
				Else
					m_LogbookSize = 65536
				End If
				ReDim ArrDives(m_LogbookSize - 1)
				DiveblockCount = CInt(m_LogbookSize / m_Importblocksize)


				'Read header
				If fi.Length >= m_Headersize + m_LogbookSize Then
					' A file shorter than header plus logbook leaves the freshly allocated,
					' zero-filled dive buffer, which contains no dive markers.
					ArrHeader = binreader.ReadBytes(m_Headersize)
					'Read dives
					ArrDives = binreader.ReadBytes(m_LogbookSize)
				End If

				'Read EEPROM2
				If fi.Length >= m_Headersize + m_LogbookSize + SizeEEPROM2 Then
					' EEPROM blocks are parsed without events, so ReadHeader below alone reports
					' completion.
					ArrEEPROM2 = binreader.ReadBytes(SizeEEPROM2)
					ParseEEPROM2(False)
				End If

				'Read EEPROM3
				If fi.Length >= m_Headersize + m_LogbookSize + SizeEEPROM2 + SizeEEPROM3 Then
					ArrEEPROM3 = binreader.ReadBytes(SizeEEPROM3)
					ParseEEPROM3(False)
				End If

				binreader.Close()
				binfile.Close()
				RaiseEvent DownloadStatus(eDownLoadStatus.ParsingData, 90)
				If m_AnalyzeData Then
					ReadHeader()
				End If
			End If
		End Sub

		''' <summary>
		''' Calculate the next free tank id.
		''' </summary>
		''' <returns>Next tank id</returns>
		Private Function GetNextTankID() As Integer
			' With no tanks, or only unused ones with ID -1, the first ID handed out is 0.
			' Otherwise it is one above the highest ID in GasList.
			Dim nID As Integer = -1
			For Each tnk In GasList
				If (tnk.ID > nID) Then nID = tnk.ID
			Next
			Return nID + 1
		End Function

		'simulation for testing purpose
		Public Sub SimulateStart()
			If Not SerialPort1.IsOpen Then
				InitComPort()
				Try
					SerialPort1.Open()
					ReDim Ausgabe(0)
					Ausgabe(0) = &H63
					SerialPort1.Write(Ausgabe, 0, 1)
				Catch
					MessageBox.Show(Err.Description)
				End Try
			End If
		End Sub
		Public Sub SimulateStop()
			If SerialPort1.IsOpen Then
				ReDim Ausgabe(0)
				Ausgabe(0) = &HA
				SerialPort1.Write(Ausgabe, 0, 1)
				SerialPort1.Close()
			End If
		End Sub
		Public Sub Simulate(Depth As Integer)
			If SerialPort1.IsOpen Then
				ReDim Ausgabe(0)
				Ausgabe(0) = Depth + 10
				SerialPort1.Write(Ausgabe, 0, 1)
			End If
		End Sub

		''' <summary>
		''' Reset decompression data.
		''' </summary>
		Public Sub ResetDecoData()
			InitComPort()

			WriteDate = False
			WriteToEEPROM = False
			FingerPrint = False
			ResetDeco = True
			CalTemp = False
			CmdReadEEPROM1 = False
			CmdReadEEPROM2 = False
			CmdReadEEPROM3 = False
			CmdWriteEEPROM2 = False
			CmdWriteEEPROM3 = False
			CmdSaveTissueData = False
			CmdGetScreenshot = False

			Try
				SerialPort1.Open()
				SerialPort1.DiscardInBuffer()
				SerialPort1.ReceivedBytesThreshold = 1
				ReDim Ausgabe(0)
				Ausgabe(0) = &H68
				SerialPort1.Write(Ausgabe, 0, 1)
			Catch
				MessageBox.Show(Err.Description)
			End Try
		End Sub

		''' <summary>
		''' Sends a save tissue data command to the OSTC.
		''' </summary>
		Public Sub SaveTissueData()
			InitComPort()

			WriteDate = False
			WriteToEEPROM = False
			FingerPrint = False
			' ResetDeco is also set and its branch is checked first in DataReceived, so that
			' branch consumes the reply: it reads one byte and closes the port.
			ResetDeco = True
			CalTemp = False
			CmdReadEEPROM1 = False
			CmdReadEEPROM2 = False
			CmdReadEEPROM3 = False
			CmdWriteEEPROM2 = False
			CmdWriteEEPROM3 = False
			CmdSaveTissueData = True
			CmdGetScreenshot = False

			Try
				SerialPort1.Open()
				SerialPort1.DiscardInBuffer()
				SerialPort1.ReceivedBytesThreshold = 1
				ReDim Ausgabe(0)
				Ausgabe(0) = &H6B
				SerialPort1.Write(Ausgabe, 0, 1)
			Catch
				MessageBox.Show(Err.Description)
			End Try
		End Sub

		''' <summary>
		''' Get the screenshot from the OSTC.
		''' </summary>
		Public Sub GetScreenshot()
			InitComPort()

			WriteDate = False
			WriteToEEPROM = False
			FingerPrint = False
			ResetDeco = False
			CalTemp = False
			CmdReadEEPROM1 = False
			CmdReadEEPROM2 = False
			CmdReadEEPROM3 = False
			CmdWriteEEPROM2 = False
			CmdWriteEEPROM3 = False
			CmdSaveTissueData = False
			CmdGetScreenshot = True

			' A new buffer per request; ParseScreenshot reads it from position 1.
			ScreenBuffer = New MemoryStream
			TimerVar = 10

			Try
				SerialPort1.Open()
				SerialPort1.DiscardInBuffer()
				' Blocks of Importblocksize trigger DataReceived. Timer3 collects the trailing
				' partial block, and Timer1 reports a missing device.
				SerialPort1.ReceivedBytesThreshold = m_Importblocksize
				ReDim Ausgabe(0)
				Ausgabe(0) = &H6C
				SerialPort1.Write(Ausgabe, 0, 1)
				Timer1.Start()
				Timer3.Start()
			Catch
				MessageBox.Show(Err.Description)
			End Try
		End Sub

		''' <summary>
		''' Create a new bitmap depending on the screenshot.
		''' Change black ares to white and add a border.
		''' </summary>
		''' <returns>Modified bitmap.</returns>
		Public Function GetScreenshotPrint() As System.Drawing.Bitmap
			' 6 pixels larger than the 320 x 240 screen to leave a 3-pixel margin on each side for
			' the frame.
			Dim prtImage As New Bitmap(326, 246)
			Dim i, j As Integer
			Dim actColor As Color

			For i = 0 To 319
				For j = 0 To 239
					actColor = m_Screenshot.GetPixel(i, j)
					' Pure black and pure white are swapped; every other colour is copied
					' unchanged.
					If actColor.Equals(Color.FromArgb(255, 0, 0, 0)) Then
						actColor = Color.White
					ElseIf actColor.Equals(Color.FromArgb(255, 255, 255, 255)) Then
						actColor = Color.Black
					End If
					prtImage.SetPixel(i + 3, j + 3, actColor)
				Next
			Next
			Dim g As Graphics = Graphics.FromImage(prtImage)
			g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
			g.DrawRectangle(System.Drawing.Pens.Black, 1, 1, prtImage.Width - 2, prtImage.Height - 2)
			g.Dispose()

			Return prtImage
		End Function

		Public Function GetCFDescription(ByVal CFNumber As Integer, ByVal Lang As Language.eLanguages) As String
			Dim resmngr As ResourceManager, LangStr As String, ret As String, Model As String
			resmngr = New ResourceManager("Alrevo.OSTCRes", Assembly.GetExecutingAssembly)
			Select Case Lang
				Case Language.eLanguages.German
					LangStr = "DE"
				Case Language.eLanguages.French
					LangStr = "FR"
				Case Language.eLanguages.Spanish
					LangStr = "ES"
				Case Else
					'Default = English
					LangStr = "EN"
			End Select
			If IsMk2() Then
				Model = "Mk2"
			Else
				Model = ""
			End If
			Try
				' Resource keys are language code, "CF", number and an optional "Mk2", e.g.
				' "DECF17Mk2". A missing key returns Nothing and the next, more general key is
				' tried.
				ret = resmngr.GetString(LangStr & "CF" & CFNumber.ToString & Model)
			Catch ex As Exception
				ret = "Unknown/Unused"
			End Try
			If IsNothing(ret) Then
				'Fallback to general CFXXX string (even if OEM deco model differs, the CFs are the same for their codes or have no description, 11 or 24 for example)
				Try
					ret = resmngr.GetString(LangStr & "CF" & CFNumber.ToString)
				Catch ex As Exception
					ret = "Unknown/Unused"
				End Try
			End If
			' Last fallback is the bare language key.
			If IsNothing(ret) Then
				'Fallback to default (should not happen in release version...)
				ret = resmngr.GetString(LangStr)
			End If
			Return ret
		End Function

		''' <summary>
		''' Mk2 is decided only by serial number, 300 and up. This changes custom function decoding
		''' and description keys, so it depends on EEPROM 1 having been parsed first.
		''' </summary>
		Public Function IsMk2() As Boolean
			If m_OstcSerial >= 300 Then
				Return True
			Else
				Return False
			End If
		End Function


	End Class
End Namespace
