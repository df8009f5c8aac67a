' Connects to a device on TCP port 93, logs in, sends a fixed set of queries, and saves the reply
' lines as an XML configuration file in a directory. The constructor builds an empty XML skeleton
' and then calls connect. OnConnect posts the first receive and sends the queries. Each receive
' splits its text into lines, and parseMessages keeps the useful ones in SResult. When a reply
' contains "IP address", BuildXML sorts the kept lines into the skeleton, the file is written,
' FileUpdate is raised and the socket is disconnected. One LWConnectMode instance carries the
' socket as async state through every callback.
Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml
Public Class TcpLW
    Public clientSocket As Socket
    Public ip As String
    Public strName As String
    ''' <summary>
    ''' A single receive buffer of 8097 bytes, reused by every BeginReceive. Each callback decodes
    ''' it before the next receive is posted, so the two steps must stay in that order.
    ''' </summary>
    Public byteData(8096) As Byte
    Public bufferedData(6) As String
    Public form As Form
    Public _livewiresource As String


    Enum Command
        Login
        Logout
        Message
        List
        Null
    End Enum

    Public _LWConnectMode As New LWConnectMode
    ' Events and Stuff
    Public Event Connected As EventHandler
    Public Event Disconnected As EventHandler
    Public Shared Event FileUpdate(ByVal [file] As String, hwid As String)
    Public Event FailedConnect As EventHandler

    Public hwid As String
    ''' <summary>
    ''' Filtered reply lines, gathered across all receives of the session. BuildXML reads them in
    ''' arrival order.
    ''' </summary>
    Public SResult As New List(Of String)
    ' XML
    Dim xml As XmlDocument
    Public dns As String
    Public devn As String
    Public directory As String
    Public Event RaiseLogEntry(ByVal msg As String)
    ' Set up the socket with which to communicate with the server
    Public Sub New(ByVal ip As String, directory As String, devn As String, dns As String, hwid As String)
        Me.ip = ip
        ' An IPv4 stream socket, created once per instance and passed to every later call through
        ' _LWConnectMode.
        clientSocket = New Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
        ' The Begin calls pass this object as state, so the callbacks get the socket from
        ' AsyncState.
        _LWConnectMode.sock = clientSocket
        Me.dns = dns
        Me.hwid = hwid
        Me.directory = directory
        Me.devn = devn

        ' Create XML
        xml = New XmlDocument()
        RaiseEvent RaiseLogEntry($"{ip} - TcpLW initializing for devn '{devn}' (HWID: {hwid})")

        ' A failure here is only logged and the connection still goes ahead. BuildXML then cannot
        ' find its sections and logs its own error.
        Try
            ' Create the top level configuration element
            Dim config As XmlNode = xml.CreateElement("configuration")
            RaiseEvent RaiseLogEntry($"{ip} - Creating <configuration> root node")

            ' Create and configure the global element
            Dim global_node As XmlNode = xml.CreateElement("global")
            Dim global_desc As XmlAttribute = xml.CreateAttribute("description")
            global_desc.Value = "Global Parameters"
            global_node.Attributes.Append(global_desc)
            RaiseEvent RaiseLogEntry($"{ip} - Created <global> node with description")

            ' Create the audioSources element
            Dim sources As XmlNode = xml.CreateElement("audioSources")
            Dim sources_desc As XmlAttribute = xml.CreateAttribute("description")
            sources_desc.Value = "Audio Sources"
            sources.Attributes.Append(sources_desc)
            RaiseEvent RaiseLogEntry($"{ip} - Created <audioSources> node with description")

            ' Create the audioDestinations element
            Dim destinations As XmlNode = xml.CreateElement("audioDestinations")
            Dim dest_desc As XmlAttribute = xml.CreateAttribute("description")
            dest_desc.Value = "Audio Destinations"
            destinations.Attributes.Append(dest_desc)
            RaiseEvent RaiseLogEntry($"{ip} - Created <audioDestinations> node with description")

            ' Create the VDM element
            Dim VDM As XmlNode = xml.CreateElement("VDM")
            Dim VDM_desc As XmlAttribute = xml.CreateAttribute("description")
            VDM_desc.Value = "Virtual Device Manager"
            VDM.Attributes.Append(VDM_desc)
            RaiseEvent RaiseLogEntry($"{ip} - Created <VDM> node with description")

            ' Append nodes
            config.AppendChild(global_node)
            config.AppendChild(sources)
            config.AppendChild(destinations)
            config.AppendChild(VDM)
            ' The root is appended last, giving the document the single root "configuration" that
            ' BuildXML looks up.
            xml.AppendChild(config)

            RaiseEvent RaiseLogEntry($"{ip} - XML structure assembled successfully")
        Catch ex As Exception
            RaiseEvent RaiseLogEntry($"{ip} - Error building XML structure: {ex.Message}")
        End Try
        RaiseEvent RaiseLogEntry($"{ip} - Calling connect()")
        connect()
    End Sub

    Public Sub disconnect()
        If clientSocket.Connected Then
            RaiseEvent RaiseLogEntry($"{ip} - Disconnecting socket")
            ' OnDisconnect finishes the disconnect, closes the socket and raises Disconnected.
            clientSocket.BeginDisconnect(True, AddressOf OnDisconnect, _LWConnectMode)
        Else
            RaiseEvent RaiseLogEntry($"{ip} - Disconnect skipped - socket already disconnected")
        End If
    End Sub

    ''' <summary>
    ''' Returns True once the attempt has started, not when it succeeds. The outcome arrives later
    ''' as the Connected or FailedConnect event from OnConnect. The mode is stored on the shared
    ''' state object.
    ''' </summary>
    Public Function connect(Optional mode As Integer = 0) As Boolean

        Dim address As System.Net.IPAddress = Nothing
        _LWConnectMode.mode = mode
        RaiseEvent RaiseLogEntry($"{ip} - Attempting to connect on port 93 (mode {mode})")

        Try
            ' Only a numeric address passes. A host name such as "device.local" fails, raises
            ' FailedConnect and returns False; the dns field is never used to connect.
            If System.Net.IPAddress.TryParse(ip, address) = False Then
                RaiseEvent RaiseLogEntry($"{ip} - Failed to parse IP address: {ip}")
                RaiseEvent FailedConnect(Me, New EventArgs)
                Return False
            End If

            ' The endpoint is used only in the log line. BeginConnect takes the address and port
            ' directly.
            Dim remoteEP As IPEndPoint = New IPEndPoint(address, 93)
            RaiseEvent RaiseLogEntry($"{ip} - Parsed IP address OK: {remoteEP.ToString}")

            Dim callback As AsyncCallback = New AsyncCallback(AddressOf OnConnect)
            clientSocket.BeginConnect(address, 93, callback, _LWConnectMode)
            RaiseEvent RaiseLogEntry($"{ip} - Connection initiated asynchronously")

        Catch ex As Exception
            RaiseEvent RaiseLogEntry($"{ip} - TCPLW ConnectError - {ex}")
            Return False
        End Try

        Return True



    End Function
    Public Sub SendMessage(msg As String)
        RaiseEvent RaiseLogEntry($"{ip} - TX → {msg}")
        Try
            ' Sent as UTF-8, while replies are decoded as ASCII.
            Dim data() As Byte = Encoding.UTF8.GetBytes(msg)
            ' Does not wait for completion. The consecutive calls in OnConnect each start their
            ' own send, and OnSend ends them.
            clientSocket.BeginSend(data, 0, data.Length, SocketFlags.None, AddressOf OnSend, Nothing)
            RaiseEvent RaiseLogEntry($"{ip} - Send initiated")
        Catch ex As Exception
            RaiseEvent RaiseLogEntry($"{ip} - TCPLW SendMessage Error - {ex}")
        End Try
    End Sub
    Public Sub OnRecievedData(ByVal ar As IAsyncResult)
        Dim conn As LWConnectMode = TryCast(ar.AsyncState, LWConnectMode)
        Try

            Dim bytesRead As Integer = conn.sock.EndReceive(ar)

            If bytesRead > 0 Then
                ' Only the bytesRead bytes just filled are decoded, so older content left in the
                ' shared buffer is ignored.
                Dim Data As String = Encoding.ASCII.GetString(byteData, 0, bytesRead)
                RaiseEvent RaiseLogEntry(ip & " - TCPLW RX - " & Data)
                ' Splitting on CRLF means a line cut across two receives is parsed as two
                ' fragments. For example, "SRC 1 x" & vbCrLf & "END" & vbCrLf gives "SRC 1 x",
                ' "END" and "", and only the first is kept.
                Dim messages = Split(Data, vbCrLf)
                For i = 0 To messages.Count - 1
                    parseMessages(messages(i))
                Next

                ' The reply to the final IP query is taken as the end of the configuration dump.
                If Data.Contains("IP address") Then ' Completed asking for config
                    ' Build XML
                    BuildXML()

                    ' Save XML
                    Dim settings = New XmlWriterSettings
                    settings.Indent = True
                    Dim filedate As Date = Date.Now
                    ' Month without a leading zero and day with two digits, followed by the device
                    ' name in brackets and the IP, for example "[devn] 10.0.0.5.xml" after the
                    ' date.
                    Dim strFileDateFormat As String = "yyyy-M-dd_HH-mm"
                    Using writer As XmlWriter = XmlWriter.Create(directory & "\" & filedate.ToString(strFileDateFormat) & " [" & devn & "] " & ip & ".xml", settings)
                        xml.Save(writer)
                    End Using
                    ' Raised as a Shared event with the bare file name, without the directory.
                    RaiseEvent FileUpdate(filedate.ToString(strFileDateFormat) & " [" & devn & "] " & ip & ".xml", hwid)

                    ' Disconnect
                    disconnect()
                End If

                ' A receive is also posted after the save. If the socket is already closed,
                ' SetupRecieveCallback swallows the exception.
                SetupRecieveCallback(conn)
            Else
                ' Zero bytes means the peer closed the connection, so the socket is shut down and
                ' Disconnected is raised.
                conn.sock.Shutdown(SocketShutdown.Both)
                conn.sock.Close()
                RaiseEvent Disconnected(Me, New EventArgs)
            End If
        Catch ex As Exception
            RaiseEvent RaiseLogEntry(ip & " - TCPLW OnDataReceived Error - " & ex.ToString())
        End Try
    End Sub
    Public Function parseMessages(ByVal str As String) As Boolean
        ' These are substring tests, so a line containing "END" or "BEGIN" anywhere is dropped,
        ' not only the marker lines. Empty strings from the split are dropped too.
        If str.Contains("bad command") = False And str.Contains("BEGIN") = False And str.Contains("END") = False And str <> "" Then
            SResult.Add(str)
        End If

    End Function
    Public Function FixMessages()
        For i = 0 To SResult.Count - 1
            ' Rewrites each entry in place, so calling it twice nests the tags twice.
            SResult(i) = "<lwrpCommand>" & SResult(i) & "</lwrpCommand>"

        Next
    End Function
    Public Function BuildXML()
        Try
            ' Routing uses the first three characters. SRC goes to audioSources, DST to
            ' audioDestinations and SET to global, each as an lwrpCommand element. VER goes to VDM
            ' together with a DNS node. Any other prefix, including "IP address", adds nothing.
            For i As Integer = 0 To SResult.Count - 1
                If Left(SResult(i), 3) = "SRC" Then
                    Dim node As XmlNode = xml.CreateElement("lwrpCommand")
                    node.AppendChild(xml.CreateTextNode(SResult(i)))
                    xml.SelectSingleNode("configuration").SelectSingleNode("audioSources").AppendChild(node)

                ElseIf Left(SResult(i), 3) = "DST" Then
                    Dim node As XmlNode = xml.CreateElement("lwrpCommand")
                    node.AppendChild(xml.CreateTextNode(SResult(i)))
                    xml.SelectSingleNode("configuration").SelectSingleNode("audioDestinations").AppendChild(node)

                ElseIf Left(SResult(i), 3) = "VER" Then
                    Dim node As XmlNode = xml.CreateElement("VER")
                    node.AppendChild(xml.CreateTextNode(SResult(i)))
                    xml.SelectSingleNode("configuration").SelectSingleNode("VDM").AppendChild(node)

                    ' One DNS node is added for every VER line, carrying the dns value given to
                    ' the constructor.
                    Dim dnsNode As XmlNode = xml.CreateElement("DNS")
                    dnsNode.AppendChild(xml.CreateTextNode(dns))
                    xml.SelectSingleNode("configuration").SelectSingleNode("VDM").AppendChild(dnsNode)

                ElseIf Left(SResult(i), 3) = "SET" Then
                    Dim node As XmlNode = xml.CreateElement("lwrpCommand")
                    node.AppendChild(xml.CreateTextNode(SResult(i)))
                    xml.SelectSingleNode("configuration").SelectSingleNode("global").AppendChild(node)
                ElseIf Left(SResult(i), 10) = "IP address" Then

                End If
            Next
        Catch ex As Exception
            RaiseEvent RaiseLogEntry(ip & " - TCPLW BuildXML Error - " & ex.ToString())
        End Try

    End Function
    Public Sub SetupRecieveCallback(sock As LWConnectMode)

        Try
            ' Passes _LWConnectMode as state regardless of the argument. In the shown calls both
            ' are the same object.
            sock.sock.BeginReceive(byteData, 0, byteData.Length, SocketFlags.None, AddressOf OnRecievedData, _LWConnectMode)
        Catch ex As Exception

        End Try


    End Sub

    Public Sub OnConnect(ByVal ar As IAsyncResult)

        Dim conn As LWConnectMode = TryCast(ar.AsyncState, LWConnectMode)
        Try
            ' Checks Connected instead of calling EndConnect, so a failed attempt reaches the Else
            ' branch without an exception.
            If conn.sock.Connected = True Then
                ' The receive is posted before any query is sent, so early replies have a buffer
                ' to land in.
                SetupRecieveCallback(conn)
                SendMessage(vbCrLf)
                SendMessage("LOGIN user" & vbCrLf)


                SendMessage("VER" & vbCrLf)
                SendMessage("SET" & vbCrLf)
                SendMessage("SRC" & vbCrLf)
                SendMessage("DST" & vbCrLf)
                ' This must stay last, because its "IP address" reply triggers the save and the
                ' disconnect.
                SendMessage("IP" & vbCrLf)

                RaiseEvent Connected(Me, New EventArgs)
            Else
                conn.sock.Close()
                RaiseEvent FailedConnect(Me, New EventArgs)
                RaiseEvent RaiseLogEntry(ip & " - TCPLW OnConnect Error - Failed to Connect")
            End If
        Catch ex As Exception
            RaiseEvent RaiseLogEntry(ip & " - TCPLW OnConnectError - " & ex.ToString())
        End Try

    End Sub
    Public Sub OnDisconnect(ByVal ar As IAsyncResult)
        ' The state is the shared LWConnectMode, which gives the same socket that BeginDisconnect
        ' was called on.
        Dim sock As Socket = TryCast(ar.AsyncState, LWConnectMode).sock
        Try
            sock.EndDisconnect(ar)
            sock.Close()
            RaiseEvent Disconnected(Me, New EventArgs)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub OnSend(ByVal ar As IAsyncResult)
        Try
            clientSocket.EndSend(ar)
        Catch ob As System.ObjectDisposedException
        Catch e As Exception
            RaiseEvent RaiseLogEntry(ip & " - TCPLW OnSend Error - " & e.ToString())
        End Try
    End Sub

End Class
''' <summary>
''' Async state passed to the Begin calls, holding the socket and the mode given to connect.
''' </summary>
Public Class LWConnectMode
    Public mode As Integer = 0
    Public sock As Socket
End Class
