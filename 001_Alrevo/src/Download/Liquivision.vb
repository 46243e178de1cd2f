' Wraps a native downloader library for Liquivision computers behind the shared DownloadBase
' interface. The native entry point DownloadNewDives takes a progress notifier, an array of LVDive
' records and an array of known dive hashes. All three are passed ByRef, so the library can write
' results back into them. LVXenDive and LVDiveEvent describe what a dive record carries, and
' LVDownloadProgressNotifier shapes the callback object. The constructor sets the library path and
' switches log writing off. Download assembles the arguments and makes the native call.
Imports Alrevo.Import

Namespace Alrevo.Download

Public Class Liquivision
    Inherits DownloadBase

    Enum eDevice
        Xen
        Xeo
    End Enum

    Public Event DownloadComplete()
    ''' <summary>
    ''' The error and status events use the Libdivecomputer status and message enums, so handlers
    ''' can share signatures with the libdivecomputer-based downloaders.
    ''' </summary>
    Public Event DownloadError(ByVal ErrNr As Libdivecomputer.DeviceStatusEnum)
    Public Event StatusUpdate(ByVal Progress As Integer, ByVal Message As Libdivecomputer.StatusMessage)
    ''' <summary>
    ''' Full path of the native library, built in the constructor and exposed through DllFile. The
    ''' DllImport attribute below names the library with a compile-time constant, so changing this
    ''' value does not change which DLL the call loads.
    ''' </summary>
    Private m_DllFile As String
    Private m_DllInfo As String


    ''' <summary>
    ''' One dive as described by the native library: summary values, a sample interval, depth and
    ''' temperature sample arrays, and a list of events. The fields are Protected so that subclasses
    ''' such as LVXenDive can reach them.
    ''' </summary>
    Public Class LVDive
        Protected Hash As UInt32
        Protected DiveID As UInt16
        Protected TotalSec As UInt32
        Protected MaxDepth As UInt16
        Protected AvgDepth As UInt16
        Protected DiveStartTime As UInt32
        Protected DiveEndTime As UInt32
        Protected PrevSurfaceInterval As UInt32
        Protected SurfacePressure As UInt16
        Protected SequenceDiveNumber As UInt16
        Protected MinT As Int16
        Protected MaxT As Int16
        Protected Salinity As Byte
        Protected NumDataPoints As UInt32
        Protected NumSpecDataPoints As UInt32
        Protected LogPeriod As Byte
        Protected Depth() As UInt16
        Protected Temp() As Int16
        Protected Events() As LVDiveEvent


        Public Sub New(ByVal Hash As UInt32,
                       ByVal DiveID As UInt16,
                       ByVal TotalSec As UInt32,
                       ByVal MaxDepth As UInt16,
                       ByVal AvgDepth As UInt16,
                       ByVal DiveStartTime As UInt32,
                       ByVal DiveEndTime As UInt32,
                       ByVal PrevSurfaceInterval As UInt32,
                       ByVal SurfacePressure As UInt16,
                       ByVal SequenceDiveNumber As UInt16,
                       ByVal MinT As Int16,
                       ByVal MaxT As Int16,
                       ByVal Salinity As Byte,
                       ByVal NumDataPoints As UInt32,
                       ByVal NumSpecDataPoints As UInt32,
                       ByVal LogPeriod As Byte,
                       ByVal Depth() As UInt16,
                       ByVal Temp() As Int16,
                       ByVal Events() As LVDiveEvent)

        End Sub

        Public Function GetHash() As UInt32

        End Function

        Public Function GetDiveID() As UInt16

        End Function

        Public Function GetTotalSec() As UInt32

        End Function
    End Class

    ''' <summary>
    ''' Adds no fields of its own and forwards every constructor argument unchanged, in the same
    ''' order, to LVDive.
    ''' </summary>
    Public Class LVXenDive
        Inherits LVDive

        Public Sub New(ByVal Hash As UInt32,
                       ByVal DiveID As UInt16,
                       ByVal TotalSec As UInt32,
                       ByVal MaxDepth As UInt16,
                       ByVal AvgDepth As UInt16,
                       ByVal DiveStartTime As UInt32,
                       ByVal DiveEndTime As UInt32,
                       ByVal PrevSurfaceInterval As UInt32,
                       ByVal SurfacePressure As UInt16,
                       ByVal SequenceDiveNumber As UInt16,
                       ByVal MinT As Int16,
                       ByVal MaxT As Int16,
                       ByVal Salinity As Byte,
                       ByVal NumDataPoints As UInt32,
                       ByVal NumSpecDataPoints As UInt32,
                       ByVal LogPeriod As Byte,
                       ByVal Depth() As UInt16,
                       ByVal Temp() As Int16,
                       ByVal Events() As LVDiveEvent)
            MyBase.New(Hash,
                       DiveID,
                       TotalSec,
                       MaxDepth,
                       AvgDepth,
                       DiveStartTime,
                       DiveEndTime,
                       PrevSurfaceInterval,
                       SurfacePressure,
                       SequenceDiveNumber,
                       MinT,
                       MaxT,
                       Salinity,
                       NumDataPoints,
                       NumSpecDataPoints,
                       LogPeriod,
                       Depth,
                       Temp,
                       Events)
        End Sub
    End Class


    ''' <summary>
    ''' Pairs a numeric event type code with the time at which the event occurred; both values can
    ''' be read and replaced through the two properties.
    ''' </summary>
    Public Class LVDiveEvent

        Private Type As UInt16
        Private Time As UInt32

        Public Sub New(ByVal Type As UInt16, ByVal Time As UInt32)
            Me.Type = Type
            Me.Time = Time
        End Sub

        ''' <summary>
        ''' The brackets are needed because GetType is a reserved word in Visual Basic. This
        ''' property returns the stored event type code, not the runtime type of the object.
        ''' </summary>
        Public Property [GetType]() As UInt16
            Get
                Return Me.Type
            End Get
            Set(ByVal value As UInt16)
                Me.Type = value
            End Set
        End Property

        Public Property GetTime() As UInt32
            Get
                Return Me.Time
            End Get
            Set(ByVal value As UInt32)
                Me.Time = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Callback surface for the native download: percent progress, info, warning and error text,
    ''' and a Break request. An instance is the first argument of DownloadNewDives.
    ''' </summary>
    Public Class LVDownloadProgressNotifier
        Sub NotifyProgress(ByVal percent As Integer)

        End Sub

        Sub NotifyInfo(ByVal info_str As String)

        End Sub

        Sub NotifyWarning(ByVal warning_str As String)

        End Sub

        Sub NotifyError(ByVal error_str As String)

        End Sub

        Sub Break()

        End Sub
    End Class

    ''' <summary>
    ''' Declared as a platform invoke, so the empty body never runs; calls go straight to the
    ''' exported DownloadNewDives function.
    ''' </summary>
    <Runtime.InteropServices.DllImport("LVDownloaderLib.dll", EntryPoint:="DownloadNewDives")>
    Private Shared Function DownloadNewDives(ByRef notifier As LVDownloadProgressNotifier, ByRef dives() As LVDive, ByRef known_hashes() As UInt32) As Boolean

    End Function

    Public Sub New()
        ' Plain string concatenation, so Common.AppPath must already end with a path separator for
        ' the result to be a valid file path.
        m_DllFile = Common.AppPath & "LVDownloaderLib.dll"
        m_WriteToLogfile = False
    End Sub

    Public Sub Download(ByVal Computer As Import.Liquivision.eComputer)
        ' The dive array starts with one element, but because it is passed ByRef the native call
        ' may hand back a different array.
        Dim Dives(0) As LVDive

        Dim Notifier As LVDownloadProgressNotifier = Nothing
        Dim HashArr() As UInt32 = Nothing

        Dim succ As Boolean

        ' Passes no notifier object and no known-hash list, so the library gets no way to report
        ' progress and no hashes to skip already known dives.
        succ = DownloadNewDives(Notifier, Dives, HashArr)
    End Sub

    Public Overrides ReadOnly Property DiveComputerName As String
        Get
            ' Required override of DownloadBase; this downloader reports an empty name.
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Datei in der die Funktionalität vorhanden ist?
    ''' </summary>
    Public Property DllFile() As String
        Get
            Return m_DllFile
        End Get
        Set(ByVal value As String)
            m_DllFile = value
        End Set
    End Property

    ''' <summary>
    ''' Informationen zu der DLL.
    ''' </summary>
    Public Property DllInfo() As String
        Get
            Return m_DllInfo
        End Get
        Set(ByVal value As String)
            m_DllInfo = value
        End Set
    End Property
End Class

End Namespace
