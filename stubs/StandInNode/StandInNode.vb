''' <summary>
''' A stand-in audio-over-IP node, for running the program where no real node can be had. It is
''' not a device: it does what the program asks of one, from the settings on its command line.
''' It multicasts full and short advertisements, answers a READ for its full advertisement, keeps
''' the BUSY written to a source and multicasts it (ADVT 3), answers LWRP on TCP 93 and serves
''' its configuration over HTTP on port 80 at one endpoint.
'''
''' StandInNode ip=10.93.0.11 name="Studio A" devn=node-a http=cgi_amcconf src=6011:"Mic 1" dst=6011:"Out 1"
''' http is cgi_amcconf, tst_amc_config.cgi, AMCConfig or none; src and dst repeat (channel:name).
''' </summary>
Module StandInNode
    Private ReadOnly Group As New IPEndPoint(LivewireAdvertismentClient.DefaultMulticastGroup, 4001)
    Private ReadOnly Paths As New Dictionary(Of String, String) From {
        {"cgi_amcconf", "/cgi-bin/cgi_amcconf"}, {"tst_amc_config.cgi", "/cgi-prg/tst_amc_config.cgi"}, {"AMCConfig", "/AMCConfig"}}
    Private ip As IPAddress
    Private name, devn, httpPath As String
    Private ReadOnly sources As New List(Of KeyValuePair(Of Integer, String))
    Private ReadOnly destinations As New List(Of KeyValuePair(Of Integer, String))
    Private ReadOnly busy As New Dictionary(Of Integer, Long)
    Private udp As UdpClient
    Private tid As UInteger

    Sub Main(args As String())
        For Each arg In args
            Dim key = arg.Substring(0, arg.IndexOf("="c)), value = arg.Substring(arg.IndexOf("="c) + 1)
            Select Case key
                Case "ip" : ip = IPAddress.Parse(value)
                Case "name" : name = value
                Case "devn" : devn = value
                Case "http" : Paths.TryGetValue(value, httpPath)
                Case "src", "dst"
                    Dim channel = New KeyValuePair(Of Integer, String)(CInt(value.Split(":"c)(0)), value.Substring(value.IndexOf(":"c) + 1))
                    If key = "src" Then sources.Add(channel) Else destinations.Add(channel)
            End Select
        Next
        udp = New UdpClient(New IPEndPoint(ip, 4000))
        udp.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastInterface, ip.GetAddressBytes)
        Serve(93, AddressOf Lwrp)
        If httpPath IsNot Nothing Then Serve(80, AddressOf Http)
        Dim listener As New Thread(AddressOf ReceiveRequests) With {.IsBackground = True}
        listener.Start()
        Console.WriteLine($"{name} ({ip}): advertising {sources.Count} sources; LWRP on 93; HTTP {If(httpPath, "none")}")
        For round = 0 To Integer.MaxValue
            Send(If(round Mod 5 = 0, FullAdvertisement(), ShortAdvertisement()), Group)
            Thread.Sleep(2000)
        Next
    End Sub

    Private Sub Send(msg As CMsgPacket, destination As IPEndPoint)
        ' The advertising loop and the request listener both send, so each TID is taken under the lock.
        SyncLock udp
            tid += 1UI
            Dim bytes = New RUDPPacket(3, 0, 2, 7, tid, 0, 0, 0, msg.ToBytes).ToBytes
            udp.Send(bytes, bytes.Length, destination)
        End SyncLock
    End Sub

    Private Function Nest(advt As Byte, term As CMsgPacket) As CMsgPacket
        Dim msg As New CMsgPacket("NEST")
        msg.Values.Add("PVER", CUShort(3))
        msg.Values.Add("ADVT", advt)
        msg.Values.Add("TERM", term)
        Return msg
    End Function

    Private Function Term(full As Boolean) As CMsgPacket
        Dim a = ip.GetAddressBytes
        Dim t As New CMsgPacket("INDI")
        t.Values.Add("ADVV", 1)
        t.Values.Add("HWID", CUShort(a(2) * 256 + a(3)))
        t.Values.Add("INIP", AddressValue(ip))
        t.Values.Add("UDPC", CUShort(4000))
        t.Values.Add("NUMS", CUShort(sources.Count))
        If full Then t.Values.Add("ATRN", Text(name))
        Return t
    End Function

    Private Function Text(value As String) As Byte()
        Return Encoding.UTF8.GetBytes(value & vbNullChar)
    End Function

    ''' <summary>
    ''' An address as the 32-bit field value that Common.GetIp reads back.
    ''' </summary>
    Private Function AddressValue(address As IPAddress) As Integer
        Return BitConverter.ToInt32(Common.BigEndian(address.GetAddressBytes), 0)
    End Function

    Private Function ShortAdvertisement() As CMsgPacket
        Return Nest(2, Term(False))
    End Function

    Private Function FullAdvertisement() As CMsgPacket
        Dim msg = Nest(1, Term(True))
        For i = 0 To sources.Count - 1
            Dim s As New CMsgPacket("INDI")
            s.Values.Add("PSID", sources(i).Key)
            s.Values.Add("SHAB", CByte(1))
            s.Values.Add("FSID", AddressValue(Common.ToLivewireAddress(sources(i).Key)))
            s.Values.Add("FAST", CByte(1))
            s.Values.Add("FASM", CByte(2))
            s.Values.Add("BSID", 0)
            s.Values.Add("BAST", CByte(1))
            s.Values.Add("BASM", CByte(0))
            s.Values.Add("LPID", 1)
            s.Values.Add("STPL", CByte(0))
            s.Values.Add("PSNM", Text(sources(i).Value))
            msg.Values.Add($"S{i + 1:000}", s)
        Next
        Return msg
    End Function

    ''' <summary>
    ''' UDP 4000: a READ with ADVD 1 gets the full advertisement; a NEST with a WRIN section sets
    ''' that source's BUSY, which is then multicast in an allocation advertisement (ADVT 3).
    ''' </summary>
    Private Sub ReceiveRequests()
        While True
            Dim asker As IPEndPoint = Nothing
            Dim msg = CMsgPacket.GetCMsg(New RUDPPacket(udp.Receive(asker)).Data)
            Dim advd As Object = Nothing, section As Object = Nothing
            If msg.Id = "READ" AndAlso msg.Values.TryGetValue("bADVD", advd) AndAlso CByte(advd) = 1 Then
                Console.WriteLine($"{name}: READ from {asker}, full advertisement sent")
                Send(FullAdvertisement(), asker)
            ElseIf msg.Id = "NEST" AndAlso msg.Values.TryGetValue("mS001", section) AndAlso section.Id = "WRIN" Then
                Dim psid As Integer = section.Values("dPSID")
                busy(psid) = section.Values("qBUSY")
                Console.WriteLine($"{name}: source {psid} BUSY {busy(psid):X}")
                Dim allocation = Nest(3, New CMsgPacket("INDI"))
                allocation.Values("TERM").Values.Add("HWID", Term(False).Values("HWID"))
                Dim s As New CMsgPacket("INDI")
                s.Values.Add("PSID", psid)
                s.Values.Add("BUSY", busy(psid))
                allocation.Values.Add("S001", s)
                Send(allocation, Group)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Accepts connections on this node's port and hands each to serve on its own thread.
    ''' </summary>
    Private Sub Serve(port As Integer, serve As Action(Of StreamReader, StreamWriter))
        Dim listener As New TcpListener(ip, port)
        listener.Start()
        Dim accept As New Thread(Sub()
                                     While True
                                         Dim client = listener.AcceptTcpClient()
                                         Dim worker As New Thread(Sub()
                                                                      Using client
                                                                          Try
                                                                              serve(New StreamReader(client.GetStream), New StreamWriter(client.GetStream) With {.AutoFlush = True, .NewLine = vbCrLf})
                                                                          Catch ex As IOException
                                                                          End Try
                                                                      End Using
                                                                  End Sub) With {.IsBackground = True}
                                         worker.Start()
                                     End While
                                 End Sub) With {.IsBackground = True}
        accept.Start()
    End Sub

    Private Sub Lwrp(reader As StreamReader, writer As StreamWriter)
        Dim line = reader.ReadLine()
        While line IsNot Nothing
            Dim command = line.Split(" "c)(0)
            Select Case command
                Case "", "LOGIN"
                Case "VER"
                    ' SYSV and the LWRP version are fixed strings here, whereas a real node
                    ' reports its own; NSRC and NDST follow the src and dst arguments.
                    writer.WriteLine($"VER LWRP:1.4 DEVN:""{devn}"" SYSV:""1.0"" NSRC:{sources.Count} NDST:{destinations.Count}")
                Case "SRC"
                    For i = 0 To sources.Count - 1
                        writer.WriteLine($"SRC {i + 1} PSNM:""{sources(i).Value}"" RTPA:""{Common.ToLivewireAddress(sources(i).Key)}""")
                    Next
                Case "DST"
                    For i = 0 To destinations.Count - 1
                        writer.WriteLine($"DST {i + 1} NAME:""{destinations(i).Value}"" ADDR:""{Common.ToLivewireAddress(destinations(i).Key)}""")
                    Next
                Case "IP"
                    ' Netmask and gateway are fixed text here rather than read from the machine,
                    ' whereas a real node reports its configured settings; hostname is the name
                    ' argument.
                    writer.WriteLine($"IP address:""{ip}"" netmask:""255.255.255.0"" gateway:""0.0.0.0"" hostname:""{name}""")
                Case Else
                    writer.WriteLine("ERROR 1000 bad command")
            End Select
            If command <> "" Then Console.WriteLine($"{name}: LWRP {line}")
            line = reader.ReadLine()
        End While
    End Sub

    ''' <summary>
    ''' HTTP: the endpoint's path gets the configuration document; anything else gets 404.
    ''' </summary>
    Private Sub Http(reader As StreamReader, writer As StreamWriter)
        Dim request = reader.ReadLine()
        While reader.ReadLine() <> ""
        End While
        Console.WriteLine($"{name}: HTTP {request}")
        If request.Split(" "c)(1) <> httpPath Then
            writer.Write("HTTP/1.0 404 Not Found" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
            Return
        End If
        Dim body = Encoding.UTF8.GetBytes(New XElement("configuration",
            New XElement("global", New XElement("name", name), New XElement("devn", devn), New XElement("ip", ip.ToString)),
            New XElement("audioSources", sources.Select(Function(s, i) New XElement("source", New XAttribute("id", i + 1),
                New XAttribute("name", s.Value), New XAttribute("address", Common.ToLivewireAddress(s.Key).ToString)))),
            New XElement("audioDestinations", destinations.Select(Function(d, i) New XElement("destination", New XAttribute("id", i + 1),
                New XAttribute("name", d.Value), New XAttribute("address", Common.ToLivewireAddress(d.Key).ToString))))).ToString)
        writer.Write($"HTTP/1.0 200 OK{vbCrLf}Content-Type: text/xml{vbCrLf}Content-Length: {body.Length}{vbCrLf}{vbCrLf}")
        writer.BaseStream.Write(body, 0, body.Length)
    End Sub
End Module
