' Stand-in for the ZeroconfService Bonjour wrapper (not served; the served mDNS package needs a
' library that is not served for .NET Framework). Only the members that Sync.iPhone calls: it
' browses and resolves with one-shot multicast DNS queries (RFC 6762) sent to 224.0.0.251:5353,
' whose answers come back to the sending socket.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace ZeroconfService

    ''' <summary>Finds the instances of one service type, e.g. "_obtavansync._tcp." in "local.".</summary>
    Public Class NetServiceBrowser
        Public Event DidFindService(browser As NetServiceBrowser, service As NetService, moreComing As Boolean)
        Public Event DidRemoveService(browser As NetServiceBrowser, service As NetService, moreComing As Boolean)

        Public Property InvokeableObject As ISynchronizeInvoke
        Private Query As MDnsQuery
        Private Found As New Dictionary(Of String, NetService)

        Public Sub SearchForService(type As String, domain As String)
            [Stop]()
            Dim TypeName As String = type & domain
            Query = New MDnsQuery(AddressOf Answer)
            ' Browsing sends one query, so only instances that answer it are found. Later ones are
            ' missed, and a removal is seen only as a zero-TTL reply on this socket. A Bonjour
            ' browse keeps watching until it is stopped.
            Query.Send(TypeName, MDnsQuery.PTR)
        End Sub

        Public Sub [Stop]()
            If Query IsNot Nothing Then Query.Close()
            Query = Nothing
        End Sub

        Private Sub Answer(Records As List(Of MDnsRecord))
            For Each r In Records.Where(Function(x) x.Type = MDnsQuery.PTR)
                Dim Instance As String = r.Target
                Dim Service As NetService = Nothing
                If r.Ttl = 0 Then
                    If Found.TryGetValue(Instance, Service) Then
                        Found.Remove(Instance)
                        Raise(Sub() RaiseEvent DidRemoveService(Me, Service, False))
                    End If
                ElseIf Not Found.ContainsKey(Instance) Then
                    Service = New NetService(Instance, InvokeableObject)
                    Found.Add(Instance, Service)
                    ' moreComing is always False in this stub. Bonjour sets it when more results
                    ' are already queued.
                    Raise(Sub() RaiseEvent DidFindService(Me, Service, False))
                End If
            Next
        End Sub

        Private Sub Raise(Action As Action)
            If InvokeableObject Is Nothing Then Action() Else InvokeableObject.Invoke(Action, Nothing)
        End Sub
    End Class

    ''' <summary>One service instance: ResolveWithTimeout looks up its host, port and addresses.</summary>
    Public Class NetService
        Public Event DidResolveService(service As NetService)
        Public Event DidUpdateTXT(service As NetService)

        Private ReadOnly FullName As String
        Private ReadOnly Invoker As ISynchronizeInvoke
        Private Query As MDnsQuery
        Private Port As Integer
        Private Timer As Timer

        Public ReadOnly Property Name As String
        Public ReadOnly Property HostName As String = ""
        Public ReadOnly Property Addresses As New List(Of IPEndPoint)

        Friend Sub New(InstanceName As String, InvokeableObject As ISynchronizeInvoke)
            FullName = InstanceName
            Name = InstanceName.Split("."c)(0)
            Invoker = InvokeableObject
        End Sub

        Public Sub ResolveWithTimeout(seconds As Integer)
            [Stop]()
            Addresses.Clear()
            Query = New MDnsQuery(AddressOf Answer)
            Query.Send(FullName, MDnsQuery.SRV)
            Timer = New Timer(Sub() [Stop](), Nothing, seconds * 1000, Timeout.Infinite)
        End Sub

        Public Sub [Stop]()
            If Timer IsNot Nothing Then Timer.Dispose()
            If Query IsNot Nothing Then Query.Close()
            Query = Nothing
        End Sub

        Private Sub Answer(Records As List(Of MDnsRecord))
            Dim Srv = Records.FirstOrDefault(Function(r) r.Type = MDnsQuery.SRV AndAlso r.Name.Equals(FullName, StringComparison.OrdinalIgnoreCase))
            If Srv IsNot Nothing AndAlso _HostName = "" Then
                _HostName = Srv.Target
                Port = Srv.Port
                ' DidUpdateTXT is raised here as soon as the SRV answer gives host and port. No
                ' TXT record is ever asked for or read, whereas Bonjour raises this event for TXT
                ' record data.
                Raise(Sub() RaiseEvent DidUpdateTXT(Me))
                ' The host's addresses may come with the SRV answer; else they are asked for.
                If Not Records.Any(Function(r) r.Address IsNot Nothing) Then Query.Send(_HostName, MDnsQuery.A)
            End If
            If _HostName = "" Then Exit Sub
            For Each r In Records.Where(Function(x) x.Address IsNot Nothing AndAlso x.Name.Equals(_HostName, StringComparison.OrdinalIgnoreCase))
                Addresses.Add(New IPEndPoint(r.Address, Port))
            Next
            If Addresses.Count > 0 Then
                [Stop]()
                Raise(Sub() RaiseEvent DidResolveService(Me))
            End If
        End Sub

        Private Sub Raise(Action As Action)
            If Invoker Is Nothing Then Action() Else Invoker.Invoke(Action, Nothing)
        End Sub
    End Class

    Friend Class MDnsRecord
        Public Name As String
        Public Type As Integer
        Public Ttl As Integer
        Public Target As String
        Public Port As Integer
        Public Address As IPAddress
    End Class

    ''' <summary>Sends queries from one socket and hands each parsed answer to a callback.</summary>
    Friend Class MDnsQuery
        Public Const A As Integer = 1, PTR As Integer = 12, AAAA As Integer = 28, SRV As Integer = 33
        Private ReadOnly Client As New UdpClient(0)
        Private ReadOnly Callback As Action(Of List(Of MDnsRecord))
        Private Closed As Boolean

        Public Sub New(Answer As Action(Of List(Of MDnsRecord)))
            Callback = Answer
            Dim t As New Thread(AddressOf Listen) With {.IsBackground = True}
            t.Start()
        End Sub

        Public Sub Send(Name As String, Type As Integer)
            Dim q As New List(Of Byte) From {0, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0}
            For Each Label In Name.TrimEnd("."c).Split("."c)
                q.Add(CByte(Label.Length))
                q.AddRange(Encoding.UTF8.GetBytes(Label))
            Next
            q.AddRange({0, 0, CByte(Type), 0, 1})
            Client.Send(q.ToArray, q.Count, New IPEndPoint(IPAddress.Parse("224.0.0.251"), 5353))
        End Sub

        Public Sub Close()
            Closed = True
            Client.Close()
        End Sub

        Private Sub Listen()
            Dim From As IPEndPoint = Nothing
            Do Until Closed
                Try
                    Callback(Parse(Client.Receive(From)))
                Catch ex As Exception
                    If Closed Then Exit Do
                End Try
            Loop
        End Sub

        Private Shared Function Parse(d() As Byte) As List(Of MDnsRecord)
            Dim Records As New List(Of MDnsRecord)
            Dim Pos As Integer = 12
            For i = 1 To Word(d, 4)
                ReadName(d, Pos)
                Pos += 4
            Next
            Dim Count As Integer = Word(d, 6) + Word(d, 8) + Word(d, 10)
            For i = 1 To Count
                Dim r As New MDnsRecord With {.Name = ReadName(d, Pos), .Type = Word(d, Pos)}
                r.Ttl = (Word(d, Pos + 4) << 16) Or Word(d, Pos + 6)
                Dim Length As Integer = Word(d, Pos + 8)
                Dim Start As Integer = Pos + 10
                Select Case r.Type
                    Case PTR : r.Target = ReadName(d, Start)
                    Case SRV
                        r.Port = Word(d, Start + 4)
                        Dim p As Integer = Start + 6
                        r.Target = ReadName(d, p)
                    Case A, AAAA : r.Address = New IPAddress(d.Skip(Start).Take(Length).ToArray)
                End Select
                Records.Add(r)
                Pos = Start + Length
            Next
            Return Records
        End Function

        Private Shared Function Word(d() As Byte, Pos As Integer) As Integer
            Return (CInt(d(Pos)) << 8) Or d(Pos + 1)
        End Function

        ''' <summary>Reads a name at Pos (following compression pointers) and moves Pos past it.</summary>
        Private Shared Function ReadName(d() As Byte, ByRef Pos As Integer) As String
            Dim Labels As New List(Of String)
            Dim p As Integer = Pos
            Dim Jumped As Boolean = False
            Do
                Dim Length As Integer = d(p)
                If Length = 0 Then
                    p += 1
                    Exit Do
                ElseIf (Length And &HC0) = &HC0 Then
                    If Not Jumped Then Pos = p + 2
                    Jumped = True
                    p = Word(d, p) And &H3FFF
                Else
                    Labels.Add(Encoding.UTF8.GetString(d, p + 1, Length))
                    p += Length + 1
                End If
            Loop
            If Not Jumped Then Pos = p
            Return String.Join(".", Labels) & "."
        End Function
    End Class

End Namespace
