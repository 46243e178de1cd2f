Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports Alrevo.Sync

' Job: sync the logbook with the phone app over TCP (Sync.iPhone). The peer below answers as the
' app does: 'v' version, 'k' device kind, 'm'+code pairing, 'g' get and 'p'/'d' put of the file.
Public Class SyncPhoneTests

    ''' <summary>
    ''' NetworkStream.Read can return fewer bytes than asked, so it loops until Count bytes arrive;
    ''' 0 means the other side closed, and the exception ends the peer instead of looping forever.
    ''' </summary>
    Private Shared Function ReadBytes(s As NetworkStream, Count As Integer) As Byte()
        Dim Data(Count - 1) As Byte
        Dim Done As Integer = 0
        While Done < Count
            Dim n = s.Read(Data, Done, Count - Done)
            If n <= 0 Then Throw New EndOfStreamException
            Done += n
        End While
        Return Data
    End Function

    ''' <summary>Serves one connection: hands out Served on 'g', keeps what comes with 'p'/'d'.</summary>
    Private Shared Function Peer(Listener As TcpListener, PairAnswer As Char, Served As Byte(), Log As List(Of String), Received As MemoryStream) As Task
        ' The peer serves one accepted connection and reads one-byte commands until the client
        ' closes it.
        Return Task.Run(Sub()
                            Using c = Listener.AcceptTcpClient(), s = c.GetStream()
                                Do
                                    Dim b = s.ReadByte()
                                    If b < 0 Then Exit Do
                                    Select Case ChrW(b)
                                        ' Each of these replies is 17 bytes: the command letter
                                        ' upper-cased, then text padded with spaces; the test
                                        ' expects version 1.20 and the iPhone_iPod kind to be read
                                        ' from them.
                                        Case "v"c : s.Write(Encoding.ASCII.GetBytes("Vobtavan-app 1.20"), 0, 17)
                                        Case "k"c : s.Write(Encoding.ASCII.GetBytes("Kios phone       "), 0, 17)
                                        Case "m"c
                                            ' 'm' is followed by the 4-byte pair code, which is
                                            ' logged so the test can check what was sent; the
                                            ' reply is 'M' here for acceptance and 'C' in the
                                            ' rejection test.
                                            Log.Add("m" & Encoding.ASCII.GetString(ReadBytes(s, 4)))
                                            s.WriteByte(AscW(PairAnswer))
                                        Case "g"c
                                            ' The reply is 'G', then the length as a big-endian
                                            ' Int32, then the data; for 3001 bytes the length
                                            ' bytes are 00 00 0B B9.
                                            Dim Answer = {AscW("G"c)}.Select(Function(x) CByte(x)).Concat(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(Served.Length))).Concat(Served).ToArray
                                            s.Write(Answer, 0, Answer.Length)
                                        Case "p"c
                                            ' 'p' brings a big-endian length; the peer answers
                                            ' 'P', logs the next byte, reads that many bytes of
                                            ' data and ends with 'D'.
                                            Dim Length = IPAddress.NetworkToHostOrder(BitConverter.ToInt32(ReadBytes(s, 4), 0))
                                            s.WriteByte(AscW("P"c))
                                            Log.Add(ChrW(ReadBytes(s, 1)(0)))
                                            Received.Write(ReadBytes(s, Length), 0, Length)
                                            s.WriteByte(AscW("D"c))
                                    End Select
                                Loop
                            End Using
                        End Sub)
    End Function

    Private Shared Function NewPhone(Listener As TcpListener, File As String) As iPhone
        ' The pair code matches the "m4711" entries the peer logs; with DeleteSQLiteDB False, the
        ' test reads the file after receiving and sends it back.
        Return New iPhone With {.Address = IPAddress.Loopback, .Port = CType(Listener.LocalEndpoint, IPEndPoint).Port, .PairCode = "4711", .SQLiteDB = File, .DeleteSQLiteDB = False}
    End Function

    <Fact>
    Public Sub GetsAndPutsTheLogbookFile()
        ' Port 0 gives a free port, and the same listener accepts both connections in turn.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim File = Path.Combine(Path.GetTempPath(), "phone" & Guid.NewGuid.ToString("N") & ".sql")
        ' Served(3000) holds 3001 bytes, and the fixed seed makes the data the same on each run.
        Dim Served(3000) As Byte
        Call New Random(7).NextBytes(Served)
        Dim Log As New List(Of String)
        Dim Received As New MemoryStream
        Try
            ' Receive: the file the phone holds is written to SQLiteDB.
            Dim Server = Peer(Listener, "M"c, Served, Log, Received)
            Dim Phone = NewPhone(Listener, File)
            Dim Done As New ManualResetEventSlim
            AddHandler Phone.TransferComplete, Sub() Done.Set()
            ' The transfer runs apart from the test and signals through TransferComplete, so the
            ' test waits with a timeout and shows StatusLog when it fails.
            Phone.DebugReceiveFromDevice()
            Assert.True(Done.Wait(20000), Phone.StatusLog)
            ' The peer ends only when the client closes, so this checks the connection was closed.
            Assert.True(Server.Wait(5000))
            Assert.Equal(Served, IO.File.ReadAllBytes(File))
            Assert.Equal(New Version(1, 20), Phone.SyncVersion)
            Assert.Equal(iPhone.eDeviceType.iPhone_iPod, Phone.DeviceType)

            ' Send: the same file goes back with 'p' and 'd'.
            Server = Peer(Listener, "M"c, Served, Log, Received)
            ' A new peer and a new iPhone serve the second connection; Done is reset so the wait
            ' below waits for the send.
            Phone = NewPhone(Listener, File)
            Done.Reset()
            AddHandler Phone.TransferComplete, Sub() Done.Set()
            Phone.DebugSendToDevice()
            Assert.True(Done.Wait(20000), Phone.StatusLog)
            Assert.True(Server.Wait(5000))
            Assert.Equal(Served, Received.ToArray)
            ' One pair code is logged for each connection, then the byte that followed 'p', which
            ' is expected to be 'd'.
            Assert.Equal({"m4711", "m4711", "d"}, Log)
        Finally
            ' Stopping the listener in Finally frees the port even when an assertion fails.
            Listener.Stop()
            IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub ARejectedPairCodeAsksForPairing()
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim File = Path.Combine(Path.GetTempPath(), "phone" & Guid.NewGuid.ToString("N") & ".sql")
        Try
            ' The peer answers 'C' to the pair code, and no data is served.
            Dim Server = Peer(Listener, "C"c, {}, New List(Of String), New MemoryStream)
            Dim Phone = NewPhone(Listener, File)
            Dim Pairing As New ManualResetEventSlim
            AddHandler Phone.PairingRequired, Sub() Pairing.Set()
            Phone.DebugReceiveFromDevice()
            ' PairingRequired is expected instead of a transfer, and no file may be written.
            Assert.True(Pairing.Wait(20000), Phone.StatusLog)
            Assert.False(IO.File.Exists(File))
        Finally
            Listener.Stop()
            If IO.File.Exists(File) Then IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub AFailingWorkerIsReportedAsAnError()
        ' The file to send is missing: the worker throws, and that ends the transfer with an error.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        ' The peer still answers, so the failure comes from the missing file and not from the
        ' connection.
        Listener.Start()
        Try
            ' The peer gets no data to serve and keeps nothing it receives.
            Dim Server = Peer(Listener, "M"c, {}, New List(Of String), New MemoryStream)
            ' The random name in the temp folder makes sure the file to send does not exist.
            Dim Phone = NewPhone(Listener, Path.Combine(Path.GetTempPath(), "phone" & Guid.NewGuid.ToString("N") & ".sql"))
            Dim Failed As New ManualResetEventSlim, Done As New ManualResetEventSlim
            AddHandler Phone.ConnectionError, Sub(Message) Failed.Set()
            AddHandler Phone.TransferComplete, Sub() Done.Set()
            Phone.DebugSendToDevice()
            ' TransferComplete is still expected after the failure, and ConnectionError must have
            ' been raised by then.
            Assert.True(Done.Wait(20000), Phone.StatusLog)
            Assert.True(Failed.IsSet)
            ' The peer ends because the client closes the connection even when the worker fails.
            Assert.True(Server.Wait(5000))
        Finally
            Listener.Stop()
        End Try
    End Sub

End Class
