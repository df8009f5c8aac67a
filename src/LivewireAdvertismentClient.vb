' Keeps a registry of network terminals and their sources, built from advertisement datagrams that
' arrive on two sockets: a multicast socket on port 4001, read by a dedicated thread running
' BeginListen, and a unicast UdpClient on port 4000, read through a BeginReceive chain that
' re-arms itself after each datagram. Both paths decode an RUDPPacket into a CMsgPacket. NEST
' advertisements (full, short and allocation forms) go to the Process methods, and READ requests
' raise FullAdvertismentRequestReceived. The receive paths, the 15 second lapse timer and the
' Sources property read or change _Terminals under _TerminalsSync. Outgoing messages go through
' SendMsg, which stamps each with a transaction id. Close, or Dispose, stops the listener, closes
' both sockets and disposes the timer.
Imports System.Net
Imports System.Text
Imports System.Net.Sockets
Imports System.Threading


''' <summary>
''' Each instance starts its own listener thread and adds it to a thread list owned by the caller;
''' Close must be called to end that thread.
''' </summary>
Public Class LivewireAdvertismentClient
    Implements IDisposable


    Private _multicastGroup As IPAddress
    Public Shared ReadOnly DefaultMulticastGroup As IPAddress = IPAddress.Parse("239.192.255.3")
    ''' <summary>
    ''' Interface address used both to join the group and to bind the port 4000 client. Its text is
    ''' also passed as the sender argument to the full and short advertisement handlers.
    ''' </summary>
    Public _LocalIP As IPAddress
    ''' <summary>
    ''' Bound to LocalIP:4000. It receives node messages through ReceiveMulticastCallback and
    ''' carries every datagram sent by SendMsg. Close sets it to Nothing, after which SendMsg sends
    ''' nothing.
    ''' </summary>
    Public _NodeUdp As UdpClient
    Public Event SourceListChanged As EventHandler
    Public Event TerminalChanged(sender As Object, e As TerminalChangeEventArgs)

    ''' <summary>
    ''' Raised when a READ message carries bADVD 1, and also by Raisefullad. This class sends no
    ''' advertisement in reply itself.
    ''' </summary>
    Public Event FullAdvertismentRequestReceived(sender As Object, e As StartEventArgs)
    Public Event RaiseLogEvent(msg As String) 'sends messages to the log
    ''' <summary>
    ''' Set to 1 only when the multicast socket is bound and has joined the group without error; it
    ''' stays 0 otherwise.
    ''' </summary>
    Public advdv_version As Integer


    Public Event SAChanged(sender As Object, e As LivewireSourceAllocationChangeEventArgs)


    ''' <summary>
    ''' These are Shared events, so a handler attached here hears about terminals added or changed
    ''' by every instance of the class.
    ''' </summary>
    Public Shared Event TerminalNew(term As LivewireTerminal)
    Public Shared Event TerminalChange(term As LivewireTerminal)
    ''' <summary>
    ''' A flat record of one source's advertised fields. The constructor fixes fasm, bast, basm and
    ''' Stapled to constants, so callers supply only the remaining fields.
    ''' </summary>
    Public Structure Source
        Public primarySourceId As Integer
        Public shareable As Byte
        Public sourceAddress As Net.IPAddress
        Public fast As Byte
        Public fasm As Byte
        Public backfeedAddress As Net.IPAddress
        Public bast As Byte
        Public basm As Byte
        Public lwProtocolId As Integer
        Public Stapled As Byte
        Public sourceName As String

        Public Sub New(ByVal primarySourceId As Integer, ByVal shareable As Byte, ByVal sourceAddress As Net.IPAddress, ByVal fast As Byte,
                       ByVal backfeedAddress As Net.IPAddress, ByVal lwProtocolId As Integer, ByVal sourceName As String)
            Me.primarySourceId = primarySourceId
            Me.shareable = shareable
            Me.sourceAddress = sourceAddress
            Me.fast = fast
            Me.fasm = 2
            Me.backfeedAddress = backfeedAddress
            Me.bast = 1
            Me.basm = 0
            Me.lwProtocolId = lwProtocolId
            Me.Stapled = 0
            Me.sourceName = sourceName
        End Sub
    End Structure
    Public mcastSocket As Net.Sockets.Socket
    ''' <summary>
    ''' Known terminals, keyed by the wHWID hardware id. Entries are added by full advertisements
    ''' and removed once they lapse.
    ''' </summary>
    Public _Terminals As New SortedList(Of Integer, LivewireTerminal)()
    Private _TerminalsSync As New Object()
    Public bufferlength As Integer = 20000
    Public dataBuffer() As Byte
    Private _SendMessageTid As UInteger
    ''' <summary>
    ''' Fires every 15 seconds on a thread-pool thread to drop terminals whose Lapsed reports True.
    ''' </summary>
    Private _Timer_CheckTerminals As New Timers.Timer(15 * 1000)

    ''' <summary>
    ''' Sets things up in a fixed order: the multicast socket first, then the listener thread, then
    ''' the port 4000 client, then the timer. Each stage has its own Try, so a failure in one stage
    ''' is logged and the later stages still run.
    ''' </summary>
    Public Sub New(ByVal multicastGroup As IPAddress, ByVal LocalIP As IPAddress, ByRef threads As List(Of Thread))
        _LocalIP = LocalIP
        _multicastGroup = multicastGroup
        mcastSocket = New System.Net.Sockets.Socket(LocalIP.AddressFamily, Net.Sockets.SocketType.Dgram, ProtocolType.Udp)
        Dim ep4001 As IPEndPoint

        Try
            ' Bound to Any: on Linux a socket bound to a unicast address gets nothing sent to a
            ' multicast group. The group is still joined on LocalIP below.
            ep4001 = New IPEndPoint(IPAddress.Any, 4001) 'end point to connect with
            mcastSocket.SetSocketOption(SocketOptionLevel.Socket, _
                                SocketOptionName.ReuseAddress, True) 'ensures the socket can be used again later
            mcastSocket.Bind(ep4001)

            ' Membership is tied to LocalIP, so the group's traffic is taken from that interface
            ' even though the socket is bound to Any.
            Dim mcastOption As New MulticastOption(multicastGroup, LocalIP)
            mcastSocket.SetSocketOption(SocketOptionLevel.IP, _
                                SocketOptionName.AddMembership, mcastOption) 'joins the multicast group
            advdv_version = 1
        Catch e As Exception
            RaiseEvent RaiseLogEvent(_LocalIP.ToString & " ADVD Connect Error - " & e.ToString)

        End Try


        ' In VB the ReDim bound is the upper index, so the buffer holds 20001 bytes. The listener
        ' reuses it for every datagram.
        ReDim dataBuffer(bufferlength) 'allocate the buffer
        Dim threadRecieve As Thread
        Try
            threadRecieve = New Thread(New ThreadStart(AddressOf BeginListen))
            ' Runs BeginListen until stop_receive is set and the socket is closed.
            threadRecieve.Priority = ThreadPriority.Lowest
            threads.Add(threadRecieve) ' need to add the thread to the list for closure
            threadRecieve.Start()
        Catch e As Exception
            RaiseEvent RaiseLogEvent(_LocalIP.ToString & " ADVD Connect Error - " & e.ToString)

        End Try

        ' The listener is already running at this point. If it handles a short advertisement from
        ' an unknown terminal before _NodeUdp is set, SendMsg skips the request because _NodeUdp
        ' is still Nothing.
        Try
            Dim ep4000 As New IPEndPoint(LocalIP, 4000)
            _NodeUdp = New UdpClient
            _NodeUdp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            _NodeUdp.Client.Bind(ep4000)
            ' Starts the unicast receive chain. Each callback issues the next BeginReceive, so
            ' only one receive is pending at a time.
            _NodeUdp.BeginReceive(New AsyncCallback(AddressOf ReceiveMulticastCallback), _NodeUdp)
        Catch e As Exception
            RaiseEvent RaiseLogEvent(_LocalIP.ToString & " ADVD 4000 Connect Error - " & e.ToString)

        End Try


        AddHandler _Timer_CheckTerminals.Elapsed, AddressOf _Timer_CheckTerminals_Elapsed
        _Timer_CheckTerminals.Start()

        Dim r As New Random()

        ' The upper bound of Next is exclusive, so the start lies between 1 and Int32.MaxValue -
        ' 1. SendMsg increments before use, so the first TID sent is the start plus one.
        _SendMessageTid = Convert.ToUInt32(r.Next(1, Int32.MaxValue)) 'Start TID at a random value
    End Sub

    ''' <summary>
    ''' Lets outside code raise FullAdvertismentRequestReceived with a sender of its choosing; a
    ''' READ request raises the same event.
    ''' </summary>
    Public Sub Raisefullad(client As LivewireAdvertismentClient)
        RaiseEvent FullAdvertismentRequestReceived(client, New StartEventArgs)
    End Sub

    ''' <summary>
    ''' Handles one datagram from the port 4000 client. The nested empty handlers drop any packet
    ''' that fails to parse or dispatch, and the Finally re-arms the receive either way. Once the
    ''' client is closed, EndReceive or the re-arming BeginReceive throws, the outer Catch swallows
    ''' it, and the chain ends.
    ''' </summary>
    Private Sub ReceiveMulticastCallback(ar As IAsyncResult)
        Try
            Dim udp As UdpClient = CType(ar.AsyncState, UdpClient)
            If udp.Client Is Nothing Then Return

            Dim remoteEndPoint As IPEndPoint = Nothing

            Dim bteReceiveData() As Byte = udp.EndReceive(ar, remoteEndPoint)
            Try
                Try
                    Dim message As RUDPPacket = New RUDPPacket(bteReceiveData)
                    Try
                        Dim cMsg As CMsgPacket = CMsgPacket.GetCMsg(message.Data)
                        Select Case cMsg.Id
                            Case "NEST"
                                Dim result As Object = Nothing
                                If cMsg.Values.TryGetValue("bADVT", result) Then
                                    ' Values outside 1 to 4, or a message without bADVT, fall
                                    ' through and nothing is done. Values 3 and 4 share one
                                    ' handler.
                                    Select Case Convert.ToInt16(result)
                                        Case 1 ' full
                                            ProcessFullAdvertisment(cMsg, _LocalIP.ToString)
                                        Case 2 ' short form
                                            ProcessShortAdvertisment(cMsg, _LocalIP.ToString)
                                        Case 3 ' sacfull
                                            ProcessSACAdvertisment(cMsg)
                                        Case 4 ' sacshort
                                            ProcessSACAdvertisment(cMsg)

                                    End Select
                                End If

                            Case "READ"
                                Dim result As Object = Nothing
                                If cMsg.Values.TryGetValue("bADVD", result) Then
                                    ' Only value 1 raises the event; any other value is ignored.
                                    Select Case Convert.ToInt16(result)
                                        Case 1 'request the advertisement
                                            Dim e As New StartEventArgs()
                                            RaiseEvent FullAdvertismentRequestReceived(Me, e)
                                        Case Else

                                    End Select
                                End If
                            Case Else

                        End Select

                    Catch ex As Exception

                    End Try

                Catch ex As Exception
                End Try
            Finally
                ' Immediately begin receiving any more results.
                udp.BeginReceive(New AsyncCallback(AddressOf ReceiveMulticastCallback), udp)
            End Try
        Catch ex As ObjectDisposedException
            'ignore
        Catch ex As Exception
            'ignore
        End Try
    End Sub

    ''' <summary>
    ''' Body of the listener thread. It reads each datagram from the multicast socket into the
    ''' shared dataBuffer and handles it in full before reading the next one, so a slow handler
    ''' delays later datagrams.
    ''' </summary>
    Private Sub BeginListen()
        ' This is only a starting value; ReceiveFrom overwrites EndPoint with each sender's
        ' address.
        Dim remoteEndPoint As IPEndPoint = New IPEndPoint(_LocalIP, 0)
        Dim EndPoint As EndPoint = remoteEndPoint
        Dim bytesRead As Integer

        While stop_receive = False

            Try
                ' ReceiveFrom blocks until a datagram arrives or Close closes the socket. A
                ' SocketException is logged and the loop checks stop_receive again, as it does when
                ' Close came just before ReceiveFrom.
                bytesRead = mcastSocket.ReceiveFrom(dataBuffer, EndPoint)
                remoteEndPoint = CType(EndPoint, IPEndPoint)
                ' Handling finishes before the next ReceiveFrom, so dataBuffer is not overwritten
                ' while a message is being parsed.
                Process_mcast_message(dataBuffer, bytesRead, remoteEndPoint.Address.ToString)


            Catch e As SocketException
                ' Errors here go to the console, not to RaiseLogEvent.
                Console.WriteLine("Multicast ReceiveFrom() failed: " + e.Message)
            Catch e As ObjectDisposedException
            End Try


        End While
        ' Usually runs after Close has already closed the socket; closing a Socket a second time
        ' has no further effect.
        mcastSocket.Close()
    End Sub

    ''' <summary>
    ''' Set by Close; BeginListen checks it once per pass of its loop.
    ''' </summary>
    Public stop_receive As Boolean = False
    Public sourcecount As Integer = 0

    ''' <summary>
    ''' Performs the same dispatch as ReceiveMulticastCallback for multicast datagrams: NEST is
    ''' routed by bADVT and READ by bADVD. Every error is swallowed so the listener loop keeps
    ''' running.
    ''' </summary>
    Private Sub Process_mcast_message(ByVal bteReceiveData() As Byte, ByVal count As Integer, ByVal sender As String)
        Try
            Try
                Try
                    Dim message As RUDPPacket = New RUDPPacket(bteReceiveData)
                    Try
                        Dim cMsg As CMsgPacket = CMsgPacket.GetCMsg(message.Data)
                        Select Case cMsg.Id
                            Case "NEST"
                                Dim result As Object = Nothing
                                If cMsg.Values.TryGetValue("bADVT", result) Then
                                    Select Case Convert.ToInt16(result)
                                        Case 1 ' full
                                            ProcessFullAdvertisment(cMsg, _LocalIP.ToString)
                                        Case 2 ' short form
                                            ProcessShortAdvertisment(cMsg, _LocalIP.ToString)
                                        Case 3 ' sacfull
                                            ProcessSACAdvertisment(cMsg)
                                        Case 4 ' sacshort
                                            ProcessSACAdvertisment(cMsg)

                                    End Select
                                End If

                            Case "READ"
                                Dim result As Object = Nothing
                                If cMsg.Values.TryGetValue("bADVD", result) Then
                                    Select Case Convert.ToInt16(result)
                                        Case 1 'request the advertisement
                                            Dim e As New StartEventArgs()
                                            RaiseEvent FullAdvertismentRequestReceived(Me, e)
                                        Case Else

                                    End Select
                                End If
                            Case Else

                        End Select

                    Catch ex As Exception

                    End Try

                Catch ex As Exception
                End Try
            Finally
            End Try
        Catch ex As ObjectDisposedException
            'ignore
        Catch ex As Exception
            'ignore
        End Try
    End Sub



    ''' <summary>
    ''' Builds or refreshes a terminal from a full advertisement, which may arrive split across
    ''' several datagrams. Source sub-messages, whose keys start with mS, are collected in the
    ''' terminal's cache until the number of distinct source addresses equals wNUMS. Only then are
    ''' the terminal's sources brought in line with the cache. Example: with wNUMS 3 sent as two
    ''' datagrams of 2 and 1 sources, the first leaves ProcessCount at 2 and returns, and the second
    ''' brings it to 3 so the update runs.
    ''' </summary>
    Public Sub ProcessFullAdvertisment(ByVal cMsg As CMsgPacket, ByVal sender As String)
        ' These fields are read before the lock is taken. A missing key or a wrong type throws out
        ' of this method, and the caller's handlers drop the message.
        Dim terminalMsg = DirectCast(cMsg.Values.Item("mTERM"), CMsgPacket)
        Dim adverVersion = Convert.ToInt32(terminalMsg.Values("dADVV"))
        Dim hardwareId = Convert.ToInt32(terminalMsg.Values("wHWID"))
        Dim sourceCount = Convert.ToInt16(terminalMsg.Values("wNUMS"))
        Dim initialIP = Common.GetIp(Convert.ToInt32(terminalMsg.Values("dINIP")))
        Dim udpc = Convert.ToInt16(terminalMsg.Values("wUDPC"))
        Dim terminalName As String = Common.GetString(DirectCast(terminalMsg.Values("bvATRN"), Byte()))


        Dim terminal As LivewireTerminal = Nothing
        Dim sourcesChanged As Boolean = False

        ' Exceptions inside this block are swallowed. A malformed message empties the cache and
        ' ProcessCount, and the sources it changed before the fault are announced.
        SyncLock _TerminalsSync
            Try
                ' For a known terminal only the last-contact time is refreshed here; its stored
                ' fields are refreshed by Update once every source has arrived.
                If _Terminals.TryGetValue(hardwareId, terminal) Then
                    terminal.UpdateLastContact()
                Else
                    terminal = New LivewireTerminal(hardwareId, 0, initialIP, udpc, terminalName, sourceCount, locklist)
                    _Terminals.Add(hardwareId, terminal)

                    ' Raised while _TerminalsSync is held, on the thread that received the
                    ' datagram.
                    RaiseEvent TerminalNew(terminal)

                End If


                'if the cache has anything in it and not been updated for 10 secs
                If terminal.CachedSourceMessages.Count > 0 AndAlso (DateTime.UtcNow - terminal.CachedSourceMessagesChanged) > TimeSpan.FromSeconds(10) Then
                    terminal.CachedSourceMessages.Clear()
                    terminal.ProcessCount = 0
                End If

                For Each pair As KeyValuePair(Of String, Object) In cMsg.Values
                    'find the source messages and see which ones have changed

                    If pair.Key.StartsWith("mS") Then

                        Dim sourceCMsg As CMsgPacket = DirectCast(pair.Value, CMsgPacket)

                        Dim primarySourceId = Convert.ToInt32(sourceCMsg.Values("dPSID"))
                        Dim sourceAddress = Common.GetIp(Convert.ToInt32(sourceCMsg.Values("dFSID")))
                        ' A source address already in the cache is neither counted again nor
                        ' replaced. A repeated sub-message therefore keeps the first copy, and
                        ' ProcessCount counts distinct addresses only.
                        If terminal.CachedSourceMessages.ContainsKey(sourceAddress) Then
                        Else
                            'so lets count the sources to be processed in this round. 
                            terminal.ProcessCount += 1
                            terminal.CachedSourceMessages.Add(sourceAddress, sourceCMsg)

                            terminal.CachedSourceMessagesChanged = DateTime.UtcNow
                        End If
                    End If
                Next

                'lets see if the number of sources mentioned is the number added to the list.
                If terminal.ProcessCount <> sourceCount Then Return

                terminal.Update(adverVersion, initialIP, udpc, terminalName, sourceCount)


                'lets see who the current terminal has as sources, if we did not get one pop the list!
                terminal.Sources.Keys.ToList.ForEach(Sub(p)
                                                         If Not terminal.CachedSourceMessages.ContainsKey(p) Then
                                                             terminal.Sources.Remove(p)
                                                             sourcesChanged = True
                                                         End If
                                                     End Sub)


                'add new sources, and update existing sources. 
                For Each cachedSource As KeyValuePair(Of IPAddress, CMsgPacket) In terminal.CachedSourceMessages
                    Dim msg = cachedSource.Value

                    Dim sourceName = Common.GetString(DirectCast(msg.Values("bvPSNM"), Byte()))
                    Dim shareable = Convert.ToByte(msg.Values("bFAST"))
                    Dim sourceAddress = Common.GetIp(Convert.ToInt32(msg.Values("dFSID")))
                    Dim backfeedAddress = Common.GetIp(Convert.ToInt32(msg.Values("dBSID")))


                    Dim liveSource As LivewireSource = Nothing

                    ' An existing source is rewritten only when HasChanged reports a change for
                    ' this advertisement version. Its lock state is then recomputed from locklist.
                    If terminal.Sources.TryGetValue(sourceAddress, liveSource) Then

                        If liveSource.HasChanged(adverVersion) Then
                            liveSource.Update(adverVersion, sourceName, shareable, sourceAddress, backfeedAddress, checkLockStatus(sourceAddress, locklist))
                            sourcesChanged = True
                        End If

                    Else
                        ' A new source is created by the terminal itself, which is given locklist.
                        terminal.CreateSource(sourceName, shareable, sourceAddress, backfeedAddress, locklist)
                        sourcesChanged = True
                    End If

                Next

                'and clean up
                terminal.CachedSourceMessages.Clear()
                terminal.ProcessCount = 0

                ' Fires only when a source was added, removed or updated. A new terminal
                ' advertising no sources raises only TerminalNew.
                If sourcesChanged Then
                    RaiseEvent TerminalChange(terminal)
                    OnSourceListChanged()
                End If
            Catch ex As Exception
                terminal.CachedSourceMessages.Clear()
                terminal.ProcessCount = 0
                If sourcesChanged Then
                    RaiseEvent TerminalChange(terminal)
                    OnSourceListChanged()
                End If
            End Try
        End SyncLock

    End Sub


    ''' <summary>
    ''' Returns True when the address is a key in the given list; the string value is not read.
    ''' </summary>
    Public Shared Function checkLockStatus(ip As IPAddress, ByRef locklist As Dictionary(Of IPAddress, String)) As Boolean

        If locklist.ContainsKey(ip) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' A short advertisement only refreshes a known terminal. For an unknown hardware id it asks
    ''' the terminal, at dINIP and port wUDPC, to resend its full advertisement, which then goes
    ''' through ProcessFullAdvertisment. The request is sent while _TerminalsSync is held.
    ''' </summary>
    Public Sub ProcessShortAdvertisment(ByVal cMsg As CMsgPacket, ByVal sender As String)
        Dim terminalMsg = DirectCast(cMsg.Values.Item("mTERM"), CMsgPacket)
        Dim terminal As LivewireTerminal = Nothing
        Dim hardwareId = Convert.ToInt32(terminalMsg.Values("wHWID"))

        SyncLock _TerminalsSync
            If _Terminals.TryGetValue(hardwareId, terminal) Then
                terminal.UpdateLastContact()
            Else
                'request the ADVD node resends its full advertisement
                Dim initialIP = Common.GetIp(Convert.ToInt32(terminalMsg.Values("dINIP")))
                ' Converting to UInt16 keeps the port within 0 to 65535 for IPEndPoint. A value
                ' outside that range throws OverflowException, and the caller drops the message.
                Dim udpc = Convert.ToUInt16(terminalMsg.Values("wUDPC"))
                RequestFullAdvertisment(New IPEndPoint(initialIP, udpc))
            End If
        End SyncLock
    End Sub


    ''' <summary>
    ''' Updates the allocation state of sources already known on a known terminal. Messages from
    ''' unknown terminals, or about unknown sources, are ignored and trigger no request. Sources are
    ''' matched by converting dPSID with Common.ToLivewireAddress, whereas full advertisements key
    ''' them by dFSID.
    ''' </summary>
    Public Sub ProcessSACAdvertisment(cmsg As CMsgPacket)

        Dim terminalMsg = DirectCast(cmsg.Values.Item("mTERM"), CMsgPacket)
        Dim terminal As LivewireTerminal = Nothing
        Dim hardwareId = Convert.ToInt32(terminalMsg.Values("wHWID"))

        SyncLock _TerminalsSync
            If _Terminals.TryGetValue(hardwareId, terminal) Then
                For Each pair As KeyValuePair(Of String, Object) In cmsg.Values

                    If pair.Key.StartsWith("mS") Then

                        Dim sourceCMsg As CMsgPacket = DirectCast(pair.Value, CMsgPacket)

                        Dim liveSource As LivewireSource = Nothing
                        Dim primarySourceId = Convert.ToInt32(sourceCMsg.Values("dPSID"))
                        Dim sourceaddr = Common.ToLivewireAddress(primarySourceId)
                        If terminal.Sources.TryGetValue(sourceaddr, liveSource) Then
                            Dim busy = Convert.ToInt64(sourceCMsg.Values("qBUSY"))
                            ' SAChanged fires when AllocationRcvd is False, and otherwise only
                            ' when qBUSY differs from the stored Busy, so repeated identical
                            ' messages raise nothing.
                            If (Not liveSource.AllocationRcvd) OrElse (liveSource.Busy <> busy) Then
                                liveSource.Busy = busy

                                Dim busyaddr = liveSource.BusyFaderAddress
                                If busyaddr IsNot Nothing Then
                                    ' The address comes from the Busy value just stored.
                                    ' ResolveTerminalName turns it into a terminal name, or into
                                    ' the address text if no terminal matches.
                                    liveSource.AllocatedTerminal = ResolveTerminalName(busyaddr.Address)
                                Else
                                    liveSource.AllocatedTerminal = Nothing
                                End If
                                RaiseEvent SAChanged(Me, New LivewireSourceAllocationChangeEventArgs With {.Source = liveSource})
                            End If
                        End If
                    End If

                Next

            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds a READ with ADVD 1 and PVER 3 and sends it through SendMsg, so it takes the next TID.
    ''' </summary>
    Private Sub RequestFullAdvertisment(ByVal ep As IPEndPoint)
        Dim msg As New CMsgPacket("READ")
        msg.Values.Add("ADVD", Convert.ToByte(1))
        msg.Values.Add("PVER", Convert.ToUInt16(3))
        SendMsg(msg, ep)
    End Sub

    ' Closes the advertising client
    Public Sub Close()
        ' Unbind from all Multicast groups
        ' Closing the socket also ends the listener's blocked ReceiveFrom.
        If mcastSocket IsNot Nothing Then
            ' The flag is set before the socket closes, so when ReceiveFrom fails the loop sees it
            ' and exits instead of reading again.
            stop_receive = True
            mcastSocket.Close()
        End If

        ' Close the transmitting socket
        If _NodeUdp IsNot Nothing Then
            _NodeUdp.Close()
            ' After this, SendMsg sends nothing, and a second Close skips this step.
            _NodeUdp = Nothing
        End If

        ' Detach the check timer handler and stop the timer
        RemoveHandler _Timer_CheckTerminals.Elapsed, AddressOf _Timer_CheckTerminals_Elapsed
        _Timer_CheckTerminals.Dispose()
    End Sub

    ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) below.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private disposedValue As Boolean = False

    ''' <summary>
    ''' disposedValue makes repeated Dispose calls do nothing. Close runs only when disposing is
    ''' True.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then

                Me.Close()
            End If

        End If
        disposedValue = True
    End Sub

    ''' <summary>
    ''' Exceptions are swallowed, so a failure in one pass leaves the timer running for the next.
    ''' Removals raise their events on the timer thread while the lock is held.
    ''' </summary>
    Private Sub _Timer_CheckTerminals_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            SyncLock _TerminalsSync
                ' The ToList snapshot lets RemoveTerminal delete entries from _Terminals during
                ' the loop.
                _Terminals.Values.ToList.ForEach(Sub(p)
                                                     If p.Lapsed Then
                                                         RemoveTerminal(p)
                                                     End If
                                                 End Sub)


            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Both callers hold _TerminalsSync, so the handlers of both events run inside the lock.
    ''' Monitor locks are reentrant, so a handler on the same thread can still read Sources.
    ''' </summary>
    Private Sub RemoveTerminal(ByVal terminal As LivewireTerminal)
        _Terminals.Remove(terminal.HardwareId)
        RaiseEvent TerminalChanged(Me, New TerminalChangeEventArgs() With {.Terminal = terminal, .Removed = True})
        OnSourceListChanged()
    End Sub

    Public Function ResolveTerminalName(ByVal busyAddress As IPAddress) As String
        If busyAddress Is Nothing Then Return Nothing

        Dim bytes = busyAddress.GetAddressBytes
        'CAUTION - the vdm probe stores hex bytes in ascending order which is opp of livewire
        Array.Reverse(bytes)
        Dim livewireId = BitConverter.ToUInt16(bytes, 0)
        Dim terminal = _Terminals.Values.FirstOrDefault(Function(p) p.HardwareId = livewireId)
        If terminal Is Nothing Then Return busyAddress.ToString
        Return terminal.TerminalName
    End Function


    ''' <summary>
    ''' Built from the Sources property, so reading it also removes lapsed terminals. Each entry is
    ''' preceded by a line break, so the text starts with one, and the result is empty when there
    ''' are no sources.
    ''' </summary>
    Public ReadOnly Property SourceList() As String
        Get
            Dim sb = New StringBuilder
            Sources.ToList.ForEach(Sub(s)
                                       sb.AppendLine()
                                       sb.AppendFormat("{0} - {1}@{2} - Address: {3} - Allocated: {4}", _
                                                       s.PrimarySourceId, _
                                                       s.SourceName, _
                                                       s.Terminal.TerminalName, s.sourceaddress, s.AllocationText)
                                   End Sub)
            Return sb.ToString
        End Get
    End Property

    Private Sub OnSourceListChanged()
        RaiseEvent SourceListChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Returns a new list each call, with terminals in hardware id order. Reading it also removes
    ''' lapsed terminals and raises their removal events.
    ''' </summary>
    Public ReadOnly Property Sources() As List(Of LivewireSource)
        Get
            Dim srcs As New List(Of LivewireSource)
            SyncLock _TerminalsSync
                _Terminals.Values.ToList _
                    .ForEach(Sub(t)
                                 If t.Lapsed() Then
                                     RemoveTerminal(t)
                                 Else
                                     t.Sources.Values.ToList.ForEach(Sub(s) srcs.Add(s))
                                 End If
                             End Sub)
            End SyncLock

            Return srcs
        End Get
    End Property


    ''' <summary>
    ''' Returns the live collection, not a copy, and takes no lock; it changes as advertisements
    ''' arrive and terminals lapse.
    ''' </summary>
    Public ReadOnly Property Terminals() As SortedList(Of Integer, LivewireTerminal)
        Get
            Return _Terminals
        End Get
    End Property


    Private send_lock As New Object
    Private source_lock As New Object
    ''' <summary>
    ''' Keyed by source address. It is passed to new terminals and to CreateSource; this class
    ''' itself reads only its keys.
    ''' </summary>
    Public locklist As New Dictionary(Of IPAddress, String)


    ''' <summary>
    ''' Encodes the CMsgPacket and wraps it in an RUDPPacket whose header values are fixed apart
    ''' from the TID. If _NodeUdp is Nothing, a TID is still used up but nothing is sent.
    ''' </summary>
    Private Sub SendMsg(ByVal msg As CMsgPacket, ByVal dest As IPEndPoint)
        ' The TID wraps from UInt32.MaxValue back to 1, so it is never 0 after the random start.
        ' Both receive paths send, so each TID is taken under send_lock.
        SyncLock send_lock
            If _SendMessageTid = UInt32.MaxValue Then
                _SendMessageTid = 1
            Else
                _SendMessageTid += 1
            End If

            Dim data = msg.ToBytes


            Dim packet = New RUDPPacket(3, 0, 2, 7, _SendMessageTid, 0, 0, 0, data)


            Dim bytes = packet.ToBytes()
            If _NodeUdp IsNot Nothing Then
                _NodeUdp.Send(bytes, bytes.Length, dest)

            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Tells the node on port 4000 that source psid is allocated to allocatedAddress. BUSY packs
    ''' the first four address bytes and the two port bytes, in a fixed order with two constant
    ''' trailing bytes, into one Int64 read by BitConverter.
    ''' </summary>
    Public Sub SendSourceAllocated(ByVal psid As Integer, ByVal nodeAddress As IPAddress, ByVal allocatedAddress As IPEndPoint)
        Dim req As New CMsgPacket("NEST")
        Dim src As New CMsgPacket("WRIN")
        Dim ipBytes = allocatedAddress.Address.GetAddressBytes()
        Dim portBytes = BitConverter.GetBytes(Convert.ToUInt16(allocatedAddress.Port))
        Dim busy = BitConverter.ToInt64(New Byte() {ipBytes(1), ipBytes(0), portBytes(0), portBytes(1), ipBytes(3), ipBytes(2), 2, 0}, 0)
        src.Values.Add("PSID", psid)
        src.Values.Add("BUSY", busy)
        req.Values.Add("S001", src)
        SendMsg(req, New IPEndPoint(nodeAddress, 4000))
    End Sub

    ''' <summary>
    ''' Sends a release. BUSY inside S001 is zero, and the packed address, built as in
    ''' SendSourceAllocated, is added under a second key made from four fixed bytes.
    ''' </summary>
    Public Sub SendSourceReleased(ByVal psid As Integer, ByVal nodeAddress As IPAddress, ByVal allocatedAddress As IPEndPoint)
        Dim req As New CMsgPacket("NEST")
        Dim src As New CMsgPacket("WRIN")
        Dim ipBytes = allocatedAddress.Address.GetAddressBytes()
        Dim portBytes = BitConverter.GetBytes(Convert.ToUInt16(allocatedAddress.Port))
        Dim unbusy = BitConverter.ToInt64(New Byte(7) {}, 0)
        Dim busy = BitConverter.ToInt64(New Byte() {ipBytes(1), ipBytes(0), portBytes(0), portBytes(1), ipBytes(3), ipBytes(2), 2, 0}, 0)
        src.Values.Add("PSID", psid)
        src.Values.Add("BUSY", unbusy)
        req.Values.Add("S001", src)
        req.Values.Add(Encoding.Default.GetString(New Byte() {255, 255, 255, 254}), busy)
        SendMsg(req, New IPEndPoint(nodeAddress, 4000))
    End Sub


End Class
