' Stand-in for the Windows Runtime (the Windows host): buffers, streams and storage files, only the
' members the program calls.
Imports System.Runtime.CompilerServices
Imports Windows.Foundation

Namespace Windows.Storage.Streams
    Public Interface IBuffer
        ReadOnly Property Length As UInteger
    End Interface

    Friend Class ByteBuffer
        Implements IBuffer
        Friend ReadOnly Data As Byte()

        Friend Sub New(Data As Byte())
            Me.Data = Data
        End Sub

        Public ReadOnly Property Length As UInteger Implements IBuffer.Length
            Get
                Return CUInt(Data.Length)
            End Get
        End Property
    End Class

    Public Interface IRandomAccessStream
    End Interface

    Friend Class StreamWrapper
        Implements IRandomAccessStream
        Friend ReadOnly Stream As IO.Stream

        Friend Sub New(Stream As IO.Stream)
            Me.Stream = Stream
        End Sub
    End Class

    Public Class RandomAccessStreamReference
        Friend ReadOnly Source As Object

        Private Sub New(Source As Object)
            Me.Source = Source
        End Sub

        Public Shared Function CreateFromFile(File As StorageFile) As RandomAccessStreamReference
            Return New RandomAccessStreamReference(File)
        End Function

        Public Shared Function CreateFromUri(Uri As Uri) As RandomAccessStreamReference
            Return New RandomAccessStreamReference(Uri)
        End Function

        Public Shared Function CreateFromStream(Stream As IRandomAccessStream) As RandomAccessStreamReference
            Return New RandomAccessStreamReference(Stream)
        End Function
    End Class
End Namespace

Namespace Windows.Storage
    Public Interface IStorageItem
        ReadOnly Property Path As String
    End Interface

    Public Class StorageFile
        Implements IStorageItem

        Private ReadOnly FilePath As String

        Private Sub New(Path As String)
            FilePath = Path
        End Sub

        Public ReadOnly Property Path As String Implements IStorageItem.Path
            Get
                Return FilePath
            End Get
        End Property

        ''' <summary>Throws FileNotFoundException for a missing file.</summary>
        Public Shared Function GetFileFromPathAsync(Path As String) As IAsyncOperation(Of StorageFile)
            ' A missing file throws here at once, before any operation exists, while Windows
            ' reports it only when the operation is awaited.
            If Not IO.File.Exists(Path) Then Throw New IO.FileNotFoundException("File not found", Path)
            Return New AsyncOperation(Of StorageFile)(New StorageFile(IO.Path.GetFullPath(Path)))
        End Function
    End Class
End Namespace

Namespace Global.System.Runtime.InteropServices.WindowsRuntime
    Public Module WindowsRuntimeBufferExtensions
        <Extension>
        Public Function AsBuffer(Source As Byte()) As Global.Windows.Storage.Streams.IBuffer
            Return New Global.Windows.Storage.Streams.ByteBuffer(Source)
        End Function

        <Extension>
        Public Function ToArray(Source As Global.Windows.Storage.Streams.IBuffer) As Byte()
            ' Only a buffer made by AsBuffer converts here, and any other IBuffer throws
            ' InvalidCastException, while the real extension copies from any buffer.
            Return DirectCast(DirectCast(Source, Global.Windows.Storage.Streams.ByteBuffer).Data.Clone(), Byte())
        End Function
    End Module
End Namespace

Namespace Global.System.IO
    Public Module WindowsRuntimeStreamExtensions
        <Extension>
        Public Function AsRandomAccessStream(Stream As Stream) As Global.Windows.Storage.Streams.IRandomAccessStream
            Return New Global.Windows.Storage.Streams.StreamWrapper(Stream)
        End Function
    End Module
End Namespace
