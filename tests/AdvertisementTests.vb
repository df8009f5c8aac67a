''' <summary>
''' LivewireAdvertismentClient as the program makes it on SCAN, fed advertisements laid out byte by
''' byte and sent as a node sends them.
''' </summary>
Public Class AdvertisementTests
    Implements IDisposable
    ''' <summary>
    ''' The client is handed this list, and Dispose aborts whatever threads it holds by then, so
    ''' nothing started for one test keeps running into the next.
    ''' </summary>
    Private ReadOnly _threads As New List(Of Thread)
    Private ReadOnly _client As New LivewireAdvertismentClient(LivewireAdvertismentClient.DefaultMulticastGroup, IPAddress.Parse(ProbeIp), _threads)
    Private ReadOnly _events As New List(Of String)

    ''' <summary>
    ''' TerminalNew and TerminalChange are Shared events, so these handlers hear every client's
    ''' raises; Dispose removes them so a finished test's handlers stop collecting.
    ''' </summary>
    Public Sub New()
        AddHandler LivewireAdvertismentClient.TerminalNew, AddressOf OnNew
        AddHandler LivewireAdvertismentClient.TerminalChange, AddressOf OnChange
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler LivewireAdvertismentClient.TerminalNew, AddressOf OnNew
        RemoveHandler LivewireAdvertismentClient.TerminalChange, AddressOf OnChange
        _client.Dispose()
        _threads.ForEach(Sub(t) t.Abort())
    End Sub

    Private Sub OnNew(term As LivewireTerminal)
        ' Handlers run on the client's threads while the test thread reads through Events, so both
        ' sides lock the list.
        SyncLock _events
            _events.Add($"new {term.IpAddress} {term.TerminalName} {term.HardwareId} {term.SourceCount}")
        End SyncLock
    End Sub

    Private Sub OnChange(term As LivewireTerminal)
        SyncLock _events
            _events.Add("change " & String.Join(",", term.Sources.Values.Select(Function(s) $"{s.PrimarySourceId}={s.SourceName}")))
        End SyncLock
    End Sub

    Private Function Events() As String()
        SyncLock _events
            Return _events.ToArray
        End SyncLock
    End Function

    Private Function Heard(ip As String) As LivewireTerminal
        ' Waiting for a source means the full advertisement has been processed, not just heard;
        ' Single then fails if two terminals share the address.
        WaitFor(Function() _client.Terminals.Values.Any(Function(t) t.IpAddress.ToString = ip AndAlso t.Sources.Count > 0))
        Return _client.Terminals.Values.Single(Function(t) t.IpAddress.ToString = ip)
    End Function

    ''' <summary>
    ''' Studio A (6031 Mic 1) on NodeIp and Studio B (7000 Phone) on Node2Ip, each heard with its source.
    ''' </summary>
    Private Sub HearTwoNodes()
        Advertise(NodeIp, FullAd(Term(NodeIp, 1, 1, "Studio A"), Source(1, 6031, "Mic 1")))
        Advertise(Node2Ip, FullAd(Term(Node2Ip, 1, 1, "Studio B"), Source(1, 7000, "Phone")))
        Heard(NodeIp)
        Heard(Node2Ip)
    End Sub

    ''' <summary>
    ''' A UDP socket on a node's port 4000 that returns the first message it receives.
    ''' </summary>
    Private Function ReceiveAt(ip As String, send As Action) As CMsgPacket
        ' The socket is bound before send runs, so a reply sent at once is caught; if nothing
        ' arrives within 5000 ms, Receive throws and the test fails.
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Parse(ip), 4000))
            udp.Client.ReceiveTimeout = 5000
            send()
            Return CMsgPacket.GetCMsg(New RUDPPacket(udp.Receive(Nothing)).Data)
        End Using
    End Function

    <Fact>
    Public Sub AFullAdvertisementRaisesTerminalNewThenTerminalChangeWithItsSources()
        Advertise(NodeIp, FullAd(Term(NodeIp, 1, 2, "Studio A"), Source(1, 6031, "Mic 1"), Source(2, 6032, "Mic 2")))
        Assert.True(WaitFor(Function() Events.Length = 2))
        ' TerminalNew comes first, when the node is first heard, and TerminalChange then lists
        ' both advertised sources as channel=name.
        Assert.Equal({"new 10.93.0.2 Studio A 2 2", "change 6031=Mic 1,6032=Mic 2"}, Events)
    End Sub

    <Fact>
    Public Sub AShortAdvertisementFromAnUnknownNodeAsksItForTheFullOne()
        ' A short advertisement (ADVT 2) from a node the client has not heard must make the client
        ' send a READ with ADVD 1 to the node's port 4000.
        Dim request = ReceiveAt(NodeIp, Sub() Advertise(NodeIp, Datagram(2, Message("NEST", Phrase("PVER", 8, 0, 3), Phrase("ADVT", 7, 2), Term(NodeIp, 1, 1)))))
        Assert.Equal("READ", request.Id)
        Assert.Equal(CByte(1), request.Values("bADVD"))
    End Sub

    <Fact>
    Public Sub SourcesSourceListAndTerminalsCoverEveryLiveNode()
        HearTwoNodes()
        Assert.Equal(2, _client.Terminals.Count)
        Assert.Equal({"Mic 1", "Phone"}, _client.Sources.Select(Function(s) s.SourceName).OrderBy(Function(n) n))
        Assert.Equal(Environment.NewLine & "6031 - Mic 1@Studio A - Address: 239.192.23.143 - Allocated: None" &
                     Environment.NewLine & "7000 - Phone@Studio B - Address: 239.192.27.88 - Allocated: None", _client.SourceList)
    End Sub

    <Fact>
    Public Sub AllocationAdvertisementsRaiseSAChangedOnTheFirstAndOnEachChangedBusy()
        Dim changes As New List(Of String)
        AddHandler _client.SAChanged, Sub(s, e) changes.Add($"{e.Source.SourceName} {e.Source.BusyFaderAddress} {e.Source.AllocatedTerminal}")
        HearTwoNodes()
        ' BUSY packs an endpoint as SendSourceAllocated does: address bytes 1, 0, the port, then 3, 2.
        Dim busyBy = Function(ip As String, type As Byte)
                         Dim a = Address(ip)
                         ' Read back by BusyFaderAddress, bytes 1, 0, 5, 4 give a(0), a(1), a(2),
                         ' a(3), and bytes 2 and 3 (&HA0 and &HF, little-endian) give port &HFA0 =
                         ' 4000; the trailing 2 and 0 are not read.
                         Dim busy = BitConverter.ToInt64({a(1), a(0), &HA0, &HF, a(3), a(2), 2, 0}, 0)
                         Dim hwid = Address(NodeIp)
                         Return Datagram(3, Message("NEST", Phrase("PVER", 8, 0, 3), Phrase("ADVT", 7, type),
                                                    Nested("TERM", "INDI", Phrase("HWID", 8, hwid(2), hwid(3))),
                                                    Nested("S001", "INDI", Phrase("PSID", 1, Be(6031, 4)), Phrase("BUSY", 9, Be(busy, 8)))))
                     End Function
        ' The first allocation (ADVT 3) must raise SAChanged; the same BUSY again as ADVT 4 must
        ' not; a BUSY naming an unknown address must, with the bare address as the allocated
        ' terminal.
        Advertise(NodeIp, busyBy(Node2Ip, 3))
        Advertise(NodeIp, busyBy(Node2Ip, 4))
        Advertise(NodeIp, busyBy("10.93.9.9", 4))
        Assert.True(WaitFor(Function() changes.Count = 2))
        ' The pause lets any extra event arrive before the comparison, which demands exactly two.
        Thread.Sleep(300)
        Assert.Equal({$"Mic 1 {Node2Ip}:4000 Studio B", "Mic 1 10.93.9.9:4000 10.93.9.9"}, changes)
    End Sub

    <Fact>
    Public Sub SendSourceAllocatedAndReleasedWriteBusyToTheNodesPort4000()
        Dim allocated = ReceiveAt(NodeIp, Sub() _client.SendSourceAllocated(6031, IPAddress.Parse(NodeIp), New IPEndPoint(IPAddress.Parse(Node2Ip), 4000)))
        Dim section = DirectCast(allocated.Values("mS001"), CMsgPacket)
        Assert.Equal({"NEST", "WRIN"}, {allocated.Id, section.Id})
        Assert.Equal(6031, section.Values("dPSID"))
        ' Decoding the sent BUSY through LivewireSource checks that packing and unpacking agree;
        ' Busy needs no terminal, so Nothing is enough.
        Dim source As New LivewireSource(Nothing) With {.Busy = section.Values("qBUSY")}
        Assert.Equal(New IPEndPoint(IPAddress.Parse(Node2Ip), 4000), source.BusyFaderAddress)
        Dim released = ReceiveAt(NodeIp, Sub() _client.SendSourceReleased(6031, IPAddress.Parse(NodeIp), New IPEndPoint(IPAddress.Parse(Node2Ip), 4000)))
        ' Release writes BUSY 0, which BusyFaderAddress reads as no endpoint.
        Assert.Equal(0L, DirectCast(released.Values("mS001"), CMsgPacket).Values("qBUSY"))
    End Sub

    <Fact>
    Public Sub AReadRequestForTheAdvertisementRaisesFullAdvertismentRequestReceived()
        Dim requested As Boolean
        AddHandler _client.FullAdvertismentRequestReceived, Sub(s, e) requested = True
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Parse(NodeIp), 4000))
            Dim read = Datagram(5, Message("READ", Phrase("ADVD", 7, 1), Phrase("PVER", 8, 0, 3)))
            ' Sent from the node's address to the probe's port 4000, as a node asking for the full
            ' advertisement would send it.
            udp.Send(read, read.Length, New IPEndPoint(IPAddress.Parse(ProbeIp), 4000))
        End Using
        Assert.True(WaitFor(Function() requested))
    End Sub

    <Fact>
    Public Sub NodesNotHeardForAWhileAreDroppedAndLockedSourcesCountAsLocked()
        _client.locklist.Add(IPAddress.Parse("239.192.23.143"), "held")
        Dim removed As LivewireTerminal = Nothing
        AddHandler _client.TerminalChanged, Sub(s, e) If e.Removed Then removed = e.Terminal
        Advertise(NodeIp, FullAd(Term(NodeIp, 1, 2, "Studio A"), Source(1, 6031, "Mic 1"), Source(2, 6032, "Mic 2")))
        Dim node = Heard(NodeIp)
        Assert.Equal({True, False}, node.Sources.Values.Select(Function(s) s.Locked))
        ' 20 seconds is inside the 30-second LapseTime, so both sources still count; the wait that
        ' follows covers the rest of the time until the node is dropped.
        Thread.Sleep(20000)
        Assert.Equal(2, _client.Sources.Count)
        Assert.True(WaitFor(Function() removed Is node, 30))
        Assert.Empty(_client.Terminals)
    End Sub

    <Fact>
    Public Sub EachValueTypeAndNestedSectionIsReadByTypeLetterAndName()
        Dim bytes = Message("NEST", Phrase("ADVT", 7, 9), Phrase("PVER", 8, 1, 2), Phrase("INIP", 1, 239, 192, 255, 3),
                            Phrase("BUSY", 9, 1, 2, 3, 4, 5, 6, 7, 8), Text("ATRN", "Desk"), Nested("TERM", "INDI", Phrase("HWID", 8, 0, 7)))
        ' The 100 zero bytes behind the message must be ignored, since reading stops after the
        ' counted phrases.
        Dim msg = CMsgPacket.GetCMsg(bytes.Concat(New Byte(99) {}).ToArray)
        ' Read big-endian, 1, 2 is 258; 239, 192, 255, 3 is &HEFC0FF03, which as Int32 is
        ' -272564477; and 1 to 8 is &H102030405060708.
        Assert.Equal(New Object() {CByte(9), CUShort(258), -272564477, &H102030405060708L}, {msg.Values("bADVT"), msg.Values("wPVER"), msg.Values("dINIP"), msg.Values("qBUSY")})
        Assert.Equal("239.192.255.3", Common.GetIp(msg.Values("dINIP")).ToString)
        Assert.Equal("Desk", Common.GetString(msg.Values("bvATRN")))
        Assert.Equal(CUShort(7), DirectCast(msg.Values("mTERM"), CMsgPacket).Values("wHWID"))
        Assert.Equal(6, msg.Values.Count)
        ' A built message writes each value with the type that reads back the same.
        Dim built As New CMsgPacket("NEST")
        built.Values.Add("ADVT", CByte(9))
        built.Values.Add("PVER", CUShort(258))
        built.Values.Add("INIP", -272564477)
        built.Values.Add("BUSY", &H102030405060708L)
        ' The bytes after the first NUL are written as given; Common.GetString would still read
        ' only Desk.
        built.Values.Add("ATRN", Encoding.ASCII.GetBytes("Desk").Concat({0, 0, 88}).ToArray)
        Dim term As New CMsgPacket("INDI")
        term.Values.Add("HWID", CUShort(7))
        built.Values.Add("TERM", term)
        ' A byte-for-byte match needs ToBytes to enumerate Values in the order they were added and
        ' to pick types 7, 8, 1, 9, 3 and 6 from each value's .NET type.
        Assert.Equal(bytes, built.ToBytes)
    End Sub

    <Fact>
    Public Sub AFullAdvertisementSpreadOverTwoDatagramsCountsEachSectionOnceUntilAllArrive()
        Dim firstPart = FullAd(Term(NodeIp, 1, 2, "Studio A"), Source(1, 6031, "Mic 1"))
        Advertise(NodeIp, firstPart)
        Assert.True(WaitFor(Function() Events.Length = 1))
        ' Resending the same partial section must not count it twice: with two sources promised
        ' and only one held, the terminal still has none.
        Advertise(NodeIp, firstPart)
        Thread.Sleep(300)
        Assert.Empty(_client.Terminals.Values.Single.Sources)
        Advertise(NodeIp, FullAd(Term(NodeIp, 1, 2, "Studio A"), Source(2, 6032, "Mic 2")))
        Assert.True(WaitFor(Function() Events.Length = 2))
        Assert.Equal("change 6031=Mic 1,6032=Mic 2", Events.Last)
    End Sub

    <Fact>
    Public Sub AChangedAdvvUpdatesTheSourcesAndTheSameOneDoesNot()
        Advertise(NodeIp, FullAd(Term(NodeIp, 1, 1, "Studio A"), Source(1, 6031, "Mic 1")))
        Assert.True(WaitFor(Function() Events.Length = 2))
        ' The same ADVV 1 with a new name must be ignored; the test expects the third event to
        ' carry Host, not Renamed.
        Advertise(NodeIp, FullAd(Term(NodeIp, 1, 1, "Studio A"), Source(1, 6031, "Renamed")))
        Advertise(NodeIp, FullAd(Term(NodeIp, 2, 1, "Studio A"), Source(1, 6031, "Host")))
        Assert.True(WaitFor(Function() Events.Length = 3))
        Assert.Equal("change 6031=Host", Events.Last)
    End Sub
End Class
