' Holds the settings and results shared by port-based dive computer downloaders: the port name,
' optional logfile and binary dump paths, and a switch to read a saved binary instead of a device.
' Subclasses supply DiveComputerName and fill m_DiveList and m_SkipComputerInfo during a download.
' Callers then read DiveList, DivesDownloaded and SkipComputerInfo through IDownloader. XmlIgnore
' and Browsable(False) keep the run-time results out of serialized settings and property grids,
' while the file options stay editable.
Imports Alrevo.Logbook

Namespace Alrevo.Download
    <Serializable()>
    Public MustInherit Class DownloadBase
        Implements IDownloader

        ''' <summary>   The msgStatus of a DownloadStatus event, in the order a download goes through them. </summary>
        Public Enum eDownLoadStatus
            ''' <summary>
            ''' Members take the values 0 to 6 in declaration order, so their numeric order matches
            ''' the download sequence.
            ''' </summary>
            DataTransmitInit
            DataReceiveInit
            DataReceiveStart
            DataReceive
            ParsingData
            SaveFile
            OK
        End Enum

        ''' <summary>   The ErrNr of a DownloadError event. </summary>
        Public Enum eDownloadError
            ''' <summary>
            ''' Numbering starts at 1, so an ErrNr of 0 matches none of these members.
            ''' </summary>
            ReceiveDataFailed = 1
            NoMeasureDeviceFound = 2
            SerialPortError = 3
        End Enum

        ''' <summary>
        ''' Protected, so derived downloaders read the options directly; each path field pairs with
        ''' the Boolean flag above it.
        ''' </summary>
        Protected m_PortName As String
        Protected m_WriteToLogfile As Boolean
        Protected m_Logfile As String
        Protected m_WriteToBinary As Boolean
        Protected m_BinaryOutputfile As String
        Protected m_ReadFromBinary As Boolean
        Protected m_BinaryInputfile As String

        ''' <summary>
        ''' Created with the instance, so DiveList is Nothing only if a subclass assigns Nothing;
        ''' DivesDownloaded covers that case.
        ''' </summary>
        Protected m_DiveList As New List(Of Dive)
        ''' <summary>
        ''' No setter is exposed, so it stays False unless a subclass assigns it.
        ''' </summary>
        Protected m_SkipComputerInfo As Boolean

        Public MustOverride ReadOnly Property DiveComputerName As String Implements IDownloader.DiveComputerName

        ''' <summary>
        ''' Browsable(False) hides the port from property grids, but without XmlIgnore it is still
        ''' serialized with the settings.
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public Property PortName As String
            Get
                Return m_PortName
            End Get
            Set(value As String)
                m_PortName = value
            End Set
        End Property

        ''' <summary>
        ''' DefaultValue(False) lets XmlSerializer omit the flag while it is False, and lets a
        ''' property grid show True as a changed value.
        ''' </summary>
        <ComponentModel.DefaultValue(False)>
        Public Property WriteToLogfile As Boolean
            Get
                Return m_WriteToLogfile
            End Get
            Set(value As Boolean)
                m_WriteToLogfile = value
            End Set
        End Property

        Public Property Logfile As String
            Get
                Return m_Logfile
            End Get
            Set(value As String)
                m_Logfile = value
            End Set
        End Property

        <ComponentModel.DefaultValue(False)>
        Public Property WriteToBinary As Boolean
            Get
                Return m_WriteToBinary
            End Get
            Set(value As Boolean)
                m_WriteToBinary = value
            End Set
        End Property

        Public Property BinaryOutputfile As String
            Get
                Return m_BinaryOutputfile
            End Get
            Set(value As String)
                m_BinaryOutputfile = value
            End Set
        End Property

        <ComponentModel.DefaultValue(False)>
        Public Property ReadFromBinary As Boolean
            Get
                Return m_ReadFromBinary
            End Get
            Set(value As Boolean)
                m_ReadFromBinary = value
            End Set
        End Property

        Public Property BinaryInputfile As String
            Get
                Return m_BinaryInputfile
            End Get
            Set(value As String)
                m_BinaryInputfile = value
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the live list, so callers can change it; XmlIgnore keeps downloaded
        ''' dives out of serialized settings.
        ''' </summary>
        <Xml.Serialization.XmlIgnore>
        <ComponentModel.Browsable(False)>
        Public ReadOnly Property DiveList As List(Of Dive) Implements IDownloader.DiveList
            Get
                Return m_DiveList
            End Get
        End Property

        <ComponentModel.Browsable(False)>
        Public ReadOnly Property DivesDownloaded As Integer Implements IDownloader.DivesDownloaded
            Get
                ' For example, three parsed dives give 3, and a list of Nothing gives 0 instead of
                ' throwing.
                Dim result As Integer

                If IsNothing(m_DiveList) Then
                    result = 0
                Else
                    result = m_DiveList.Count
                End If

                Return result
            End Get
        End Property

        <Xml.Serialization.XmlIgnore>
        <ComponentModel.Browsable(False)>
        Public ReadOnly Property SkipComputerInfo As Boolean Implements IDownloader.SkipComputerInfo
            Get
                Return m_SkipComputerInfo
            End Get
        End Property
    End Class
End Namespace
