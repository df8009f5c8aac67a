<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the addresses tests/run gives inside its private network namespace, test
''' peers for LWRP and HTTP on a node's address, and advertisements laid out byte by byte.
''' </summary>
Public Module Peers
    Public ReadOnly ProbeIp As String = Environment.GetEnvironmentVariable("PROBE_IP")
    Public ReadOnly NodeIp As String = Environment.GetEnvironmentVariable("NODE_IP")
    Public ReadOnly Node2Ip As String = Environment.GetEnvironmentVariable("NODE2_IP")

    ''' <summary>
    ''' Waits up to ten seconds for the condition, letting the forms run meanwhile.
    ''' </summary>
    Public Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        Dim until = DateTime.Now.AddSeconds(seconds)
        While Not condition()
            If DateTime.Now > until Then Return False
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return True
    End Function

    ''' <summary>
    ''' A TCP peer on one port of an address: each request line gets the reply from answer, until
    ''' Dispose. LWRP takes its reply a line; HTTP, once its headers are read, takes the reply to
    ''' the request line and ends. Received holds every line, HTTP headers included.
    ''' </summary>
    Public Class Peer
        Implements IDisposable
        Private ReadOnly _listener As TcpListener
        Public ReadOnly Received As New List(Of String)

        Public Sub New(ip As String, port As Integer, answer As Func(Of String, String))
            _listener = New TcpListener(IPAddress.Parse(ip), port)
            _listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            _listener.Start()
            Dim t As New Thread(Sub()
                                    Try
                                        While True
                                            Dim client = _listener.AcceptTcpClient()
                                            Dim reader As New StreamReader(client.GetStream)
                                            Dim writer As New StreamWriter(client.GetStream) With {.AutoFlush = True, .NewLine = vbCrLf}
                                            Try
                                                Dim line = reader.ReadLine()
                                                Dim request = line
                                                While line IsNot Nothing
                                                    SyncLock Received
                                                        Received.Add(line)
                                                    End SyncLock
                                                    If port <> 80 OrElse line = "" Then
                                                        Dim reply = answer(If(port = 80, request, line))
                                                        If reply IsNot Nothing Then writer.Write(reply)
                                                        If port = 80 Then Exit While
                                                    End If
                                                    line = reader.ReadLine()
                                                End While
                                            Catch ex As IOException
                                            End Try
                                            client.Close()
                                        End While
                                    Catch ex As Exception
                                        ' Dispose ends the loop: Mono throws one of several exceptions, by when it stops.
                                    End Try
                                End Sub) With {.IsBackground = True}
            t.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _listener.Stop()
        End Sub
    End Class

    ''' <summary>
    ''' An LWRP peer: VER, SET, SRC, DST and IP get the lines of a small node called name.
    ''' </summary>
    Public Function LwrpPeer(ip As String, devn As String) As Peer
        Return New Peer(ip, 93, Function(line)
                                    Select Case line
                                        Case "", "LOGIN user" : Return Nothing
                                        Case "VER" : Return $"VER LWRP:1.4 DEVN:""{devn}"" SYSV:""2.1"" NSRC:1 NDST:1" & vbCrLf
                                        Case "SET" : Return "SET MTU:1500" & vbCrLf
                                        Case "SRC" : Return "SRC 1 PSNM:""Mic 1"" RTPA:""239.192.23.143""" & vbCrLf
                                        Case "DST" : Return "DST 1 NAME:""Out 1"" ADDR:""239.192.0.9""" & vbCrLf
                                        Case "IP" : Return $"IP address:""{ip}"" netmask:""255.255.255.0"" gateway:""0.0.0.0"" hostname:""{devn}""" & vbCrLf
                                    End Select
                                    Return "ERROR 1000 bad command" & vbCrLf
                                End Function)
    End Function

    ''' <summary>
    ''' An HTTP peer that serves a configuration document at path and 404 elsewhere.
    ''' </summary>
    Public Function HttpPeer(ip As String, path As String) As Peer
        Return New Peer(ip, 80, Function(line)
                                    Dim body = $"<configuration><global><served>{path}</served></global></configuration>"
                                    If line.StartsWith("GET " & path & " ") Then
                                        Return "HTTP/1.0 200 OK" & vbCrLf & "Content-Type: text/xml" & vbCrLf & $"Content-Length: {body.Length}" & vbCrLf & vbCrLf & body
                                    End If
                                    Return "HTTP/1.0 404 Not Found" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf
                                End Function)
    End Function

    ' The advertisement wire format, byte by byte. Numbers are big-endian.
    Public Function Be(value As Long, size As Integer) As Byte()
        Return Enumerable.Range(0, size).Select(Function(i) CByte((value >> (8 * (size - 1 - i))) And 255)).ToArray
    End Function

    Public Function Phrase(name As String, type As Byte, ParamArray value() As Byte) As Byte()
        Return Encoding.ASCII.GetBytes(name).Concat({type}).Concat(value).ToArray
    End Function

    ''' <summary>
    ''' A text phrase (type 03), NUL-terminated and padded with a NUL and junk.
    ''' </summary>
    Public Function Text(name As String, value As String) As Byte()
        Dim bytes = Encoding.ASCII.GetBytes(value).Concat({0, 0, 88}).ToArray
        Return Phrase(name, 3, Be(bytes.Length, 2).Concat(bytes).ToArray)
    End Function

    ''' <summary>
    ''' A message: its id with type 00 and the count of the phrases that follow.
    ''' </summary>
    Public Function Message(id As String, ParamArray phrases()() As Byte) As Byte()
        Return Phrase(id, 0, CByte(phrases.Length)).Concat(phrases.SelectMany(Function(p) p)).ToArray
    End Function

    Public Function Nested(name As String, id As String, ParamArray phrases()() As Byte) As Byte()
        Dim body = Message(id, phrases)
        Return Phrase(name, 6, Be(body.Length, 2).Concat(body).ToArray)
    End Function

    Public Function Datagram(sequence As Integer, msg As Byte()) As Byte()
        Return New Byte() {3, 0, 2, 7}.Concat(Be(sequence, 4)).Concat(New Byte(7) {}).Concat(msg).ToArray
    End Function

    Public Function Address(ip As String) As Byte()
        Return IPAddress.Parse(ip).GetAddressBytes
    End Function

    ''' <summary>
    ''' The TERM section of node ip: HWID is the last two octets of its address.
    ''' </summary>
    Public Function Term(ip As String, advv As Integer, nums As Integer, Optional name As String = Nothing) As Byte()
        Dim a = Address(ip)
        Dim phrases As New List(Of Byte()) From {Phrase("ADVV", 1, Be(advv, 4)), Phrase("HWID", 8, a(2), a(3)),
            Phrase("INIP", 1, a), Phrase("UDPC", 8, Be(4000, 2)), Phrase("NUMS", 8, Be(nums, 2))}
        If name IsNot Nothing Then phrases.Add(Text("ATRN", name))
        Return Nested("TERM", "INDI", phrases.ToArray)
    End Function

    ''' <summary>
    ''' Source section Snnn for channel: FSID is the channel's address.
    ''' </summary>
    Public Function Source(n As Integer, channel As Integer, name As String) As Byte()
        Dim fsid As Byte() = {239, 192, CByte(channel >> 8), CByte(channel And 255)}
        Return Nested($"S{n:000}", "INDI", Phrase("PSID", 1, Be(channel, 4)), Phrase("SHAB", 7, 1), Phrase("FSID", 1, fsid),
                      Phrase("FAST", 7, 1), Phrase("FASM", 7, 2), Phrase("BSID", 1, 0, 0, 0, 0), Phrase("BAST", 7, 1),
                      Phrase("BASM", 7, 0), Phrase("LPID", 1, Be(1, 4)), Phrase("STPL", 7, 0), Text("PSNM", name))
    End Function

    ''' <summary>
    ''' A full advertisement (ADVT 1) of node ip with the given sections.
    ''' </summary>
    Public Function FullAd(ParamArray sections()() As Byte) As Byte()
        Return Datagram(1, Message("NEST", {Phrase("PVER", 8, 0, 3), Phrase("ADVT", 7, 1)}.Concat(sections).ToArray))
    End Function

    ''' <summary>
    ''' Multicasts a datagram from ip to the advertisement group, as a node does.
    ''' </summary>
    Public Sub Advertise(ip As String, datagram As Byte())
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Parse(ip), 0))
            udp.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastInterface, Address(ip))
            udp.Send(datagram, datagram.Length, New IPEndPoint(LivewireAdvertismentClient.DefaultMulticastGroup, 4001))
        End Using
    End Sub
End Module
