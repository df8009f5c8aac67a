Imports System.Net
Imports System.Net.Sockets
Imports System.Text
''' <summary>
''' Asks one node for its version over LWRP (TCP 93). The VER reply line is handed on through the
''' Shared HwidUpdate event with the hardware id this client was made for, then it disconnects.
''' </summary>
Public Class TcpAsyncvb
    Public clientSocket As Socket
    Public ip As String
    Public form As Form
    Public hwid As String
    ''' <summary>
    ''' A bound of 8096 gives 8097 bytes; every BeginReceive reuses this one buffer, which works
    ''' because a new receive starts only after the previous one has been handled.
    ''' </summary>
    Public byteData(8096) As Byte
    ' Text after the last CRLF, kept until the rest of its line arrives.
    Private _partialLine As String = ""

    ''' <summary>
    ''' Passed as the async state to connect, receive and disconnect, so the callbacks reach the
    ''' socket through it.
    ''' </summary>
    Public _LWConnectMode As New LWConnectMode
    Public Event Connected As EventHandler
    Public Event Disconnected As EventHandler
    Public Event FailedConnect As EventHandler
    Public Event RaiseLogEntry(ByVal msg As String)
    ''' <summary>
    ''' Shared, so a handler hears the VER replies of every instance; the hwid argument tells the
    ''' nodes apart.
    ''' </summary>
    Public Shared Event HwidUpdate(ByVal ver As String, ByVal hwid As String)

    ''' <summary>
    ''' Keeps the node's address, the form and the hardware id; connect starts the connection.
    ''' </summary>
    Public Sub New(ByVal ip As String, form As Form, hwid As String)
        Me.ip = ip
        Me.form = form
        Me.hwid = hwid
        ' There is one socket per instance; once a failure or a disconnect closes it, a later
        ' connect call on the same instance hits the closed socket and returns False from the
        ' Catch.
        clientSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        _LWConnectMode.sock = clientSocket
    End Sub

    ''' <summary>
    ''' True only means the connection attempt started. The result arrives later through Connected
    ''' or FailedConnect.
    ''' </summary>
    Public Function connect(Optional mode As Integer = 0) As Boolean
        Dim address As IPAddress = Nothing
        _LWConnectMode.mode = mode
        RaiseEvent RaiseLogEntry($"{ip} - Connecting for VER on port 93 (mode {mode})")
        Try
            ' A bad address raises FailedConnect, but an exception thrown by BeginConnect below is
            ' only logged and raises no event.
            If IPAddress.TryParse(ip, address) = False Then
                RaiseEvent RaiseLogEntry($"{ip} - Failed to parse IP address: {ip}")
                RaiseEvent FailedConnect(Me, New EventArgs)
                Return False
            End If
            clientSocket.BeginConnect(address, 93, AddressOf OnConnect, _LWConnectMode)
        Catch ex As Exception
            RaiseEvent RaiseLogEntry($"{ip} - TCPVER ConnectError - {ex}")
            Return False
        End Try
        Return True
    End Function

    Public Sub disconnect()
        If clientSocket.Connected Then
            clientSocket.BeginDisconnect(True, AddressOf OnDisconnect, _LWConnectMode)
        End If
    End Sub

    Public Sub SendMessage(msg As String)
        RaiseEvent RaiseLogEntry($"{ip} - TX → {msg}")
        Try
            Dim data() As Byte = Encoding.UTF8.GetBytes(msg)
            clientSocket.BeginSend(data, 0, data.Length, SocketFlags.None, AddressOf OnSend, Nothing)
        Catch ex As Exception
            RaiseEvent RaiseLogEntry($"{ip} - TCPVER SendMessage Error - {ex}")
        End Try
    End Sub

    Public Sub OnConnect(ByVal ar As IAsyncResult)
        Dim conn As LWConnectMode = TryCast(ar.AsyncState, LWConnectMode)
        Try
            ' EndConnect rethrows a failed connect, which sends control to the Catch that closes
            ' the socket and raises FailedConnect.
            conn.sock.EndConnect(ar)
            ' The receive is armed before the commands go out, and the sends are queued in order:
            ' an empty line, LOGIN, then VER, whose reply OnRecievedData waits for.
            SetupRecieveCallback(conn)
            SendMessage(vbCrLf)
            SendMessage("LOGIN user" & vbCrLf)
            SendMessage("VER" & vbCrLf)
            ' Raised once the sends are queued, not when they complete.
            RaiseEvent Connected(Me, New EventArgs)
        Catch ex As Exception
            conn.sock.Close()
            RaiseEvent FailedConnect(Me, New EventArgs)
            RaiseEvent RaiseLogEntry(ip & " - TCPVER OnConnect Error - Failed to Connect")
        End Try
    End Sub

    Public Sub SetupRecieveCallback(conn As LWConnectMode)
        Try
            ' An exception here is swallowed, so reading simply stops and neither Disconnected nor
            ' a log entry follows.
            conn.sock.BeginReceive(byteData, 0, byteData.Length, SocketFlags.None, AddressOf OnRecievedData, conn)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub OnRecievedData(ByVal ar As IAsyncResult)
        Dim conn As LWConnectMode = TryCast(ar.AsyncState, LWConnectMode)
        Try
            Dim bytesRead As Integer = conn.sock.EndReceive(ar)
            ' Zero bytes means the node closed the connection.
            If bytesRead = 0 Then
                conn.sock.Close()
                RaiseEvent Disconnected(Me, New EventArgs)
                Return
            End If
            Dim data As String = Encoding.ASCII.GetString(byteData, 0, bytesRead)
            RaiseEvent RaiseLogEntry(ip & " - TCPVER RX - " & data)
            ' Lines can straddle receives: with _partialLine "VER LW" and data "RP:1.4" & CRLF &
            ' "ERR", the lines are "VER LWRP:1.4" and "ERR", and "ERR" is kept; data ending in
            ' CRLF leaves an empty remainder.
            Dim lines = Split(_partialLine & data, vbCrLf)
            _partialLine = lines(lines.Length - 1)
            For i = 0 To lines.Length - 2
                ' The first complete VER line ends the exchange: later lines in this chunk are
                ' ignored and no further receive is started.
                If lines(i).StartsWith("VER ") Then
                    RaiseEvent HwidUpdate(lines(i), hwid)
                    disconnect()
                    Return
                End If
            Next
            SetupRecieveCallback(conn)
        Catch ex As Exception
            RaiseEvent RaiseLogEntry(ip & " - TCPVER OnDataReceived Error - " & ex.ToString())
        End Try
    End Sub

    Public Sub OnDisconnect(ByVal ar As IAsyncResult)
        Dim sock As Socket = TryCast(ar.AsyncState, LWConnectMode).sock
        Try
            ' Errors here are swallowed, so Disconnected is raised only when the disconnect
            ' completes cleanly.
            sock.EndDisconnect(ar)
            sock.Close()
            RaiseEvent Disconnected(Me, New EventArgs)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub OnSend(ByVal ar As IAsyncResult)
        Try
            clientSocket.EndSend(ar)
        Catch e As Exception
            RaiseEvent RaiseLogEntry(ip & " - TCPVER OnSend Error - " & e.ToString())
        End Try
    End Sub
End Class
