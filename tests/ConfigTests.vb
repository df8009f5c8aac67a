Imports System.Xml

''' <summary>
''' A node's version over LWRP and its configuration saved, through TcpAsyncvb, http and TcpLW as
''' Form1 starts them, against test peers on the node's address.
''' </summary>
Public Class ConfigTests
    Implements IDisposable
    ''' <summary>
    ''' A fresh random folder under the temp path for each test instance; Saved expects exactly one
    ''' xml file in it, and Dispose deletes it with its contents.
    ''' </summary>
    Private ReadOnly _folder As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Path.GetRandomFileName))
    ''' <summary>
    ''' Entries are "hwid file", so a test can split on the first space to get the hwid, as
    ''' TwoLwrpBackupsAreCountedOnceEach does.
    ''' </summary>
    Private ReadOnly _files As New List(Of String)
    ''' <summary>
    ''' The VER line LwrpPeer answers for devn node-a; tests use Replace on node-a to build the line
    ''' for another devn.
    ''' </summary>
    Private Const Ver As String = "VER LWRP:1.4 DEVN:""node-a"" SYSV:""2.1"" NSRC:1 NDST:1"

    Public Sub New()
        ' FileUpdate is a shared event of http, so each instance attaches its handler here and
        ' detaches it in Dispose; otherwise earlier instances would keep recording into their own
        ' lists.
        AddHandler http.FileUpdate, AddressOf OnFile
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler http.FileUpdate, AddressOf OnFile
        _folder.Delete(True)
    End Sub

    Private Sub OnFile(file As String, hwid As String)
        SyncLock _files
            _files.Add(hwid & " " & file)
        End SyncLock
    End Sub

    Private Function Saved() As XmlDocument
        ' Waits until exactly one file update has been reported, then loads the only xml file in
        ' the folder; Single throws if there are none or several.
        Assert.True(WaitFor(Function() _files.Count = 1))
        Dim doc As New XmlDocument
        doc.Load(_folder.GetFiles("*.xml").Single.FullName)
        Return doc
    End Function

    <Fact>
    Public Sub TcpAsyncvbHandsOnTheVerLineWithItsHwid()
        Dim updates As New List(Of String)
        ' HwidUpdate is shared too, so the delegate is kept in a variable to remove that same
        ' handler afterwards.
        Dim handler As TcpAsyncvb.HwidUpdateEventHandler = Sub(v, h) updates.Add(h & " " & v)
        AddHandler TcpAsyncvb.HwidUpdate, handler
        Using lwrp = LwrpPeer(NodeIp, "node-a")
            Assert.True(New TcpAsyncvb(NodeIp, Nothing, "2").connect())
            Assert.True(WaitFor(Function() updates.Count = 1))
        End Using
        RemoveHandler TcpAsyncvb.HwidUpdate, handler
        ' The constructor's "2" comes back as h, so the update pairs the hwid with the VER line
        ' exactly as the peer sent it.
        Assert.Equal("2 " & Ver, updates.Single)
    End Sub

    <Fact>
    Public Sub AnAddressThatDoesNotParseFailsTheConnection()
        Dim failed As New List(Of Object)
        ' "Studio A" does not parse as an address, so both clients must raise FailedConnect with
        ' themselves as sender and return False.
        Dim verClient As New TcpAsyncvb("Studio A", Nothing, "2")
        Dim backup As New TcpLW("Studio A", _folder.FullName, "lwwd", "Studio A", "2")
        AddHandler verClient.FailedConnect, Sub(s, e) failed.Add(s)
        AddHandler backup.FailedConnect, Sub(s, e) failed.Add(s)
        ' Or rather than OrElse, so backup.connect still runs if the first call returns True.
        Assert.False(verClient.connect() Or backup.connect())
        ' No wait precedes this check, so each FailedConnect must be raised before its connect
        ' returns, in call order.
        Assert.Equal(New Object() {verClient, backup}, failed)
    End Sub

    ''' <summary>
    ''' The cases cover each of the three HTTP paths for node-a, no known path (/none), and devn
    ''' lwwd with the first path served. Only the first three are expected over HTTP; the others
    ''' fall back to LWRP.
    ''' </summary>
    <Theory>
    <InlineData("/cgi-bin/cgi_amcconf", "node-a")>
    <InlineData("/cgi-prg/tst_amc_config.cgi", "node-a")>
    <InlineData("/AMCConfig", "node-a")>
    <InlineData("/none", "node-a")>
    <InlineData("/cgi-bin/cgi_amcconf", "lwwd")>
    Public Sub HttpTriesNodeThenEngineThenVxThenFallsBackToLwrp(served As String, devn As String)
        Using lwrp = LwrpPeer(NodeIp, devn), web = HttpPeer(NodeIp, served)
            Dim nodeVer = Ver.Replace("node-a", devn)
            Dim client As New http(NodeIp, nodeVer, "Studio A", _folder.FullName, "2", "admin")
            Dim doc = Saved()
            ' Received includes headers, and this holds in every case, even lwwd, so an HTTP
            ' request with user admin and an empty password is always sent.
            Assert.Contains("Authorization: Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes("admin:")), web.Received)
            Assert.EndsWith($" [{devn}] {NodeIp}.xml", _files.Single)
            Assert.Equal({nodeVer, "Studio A"}, {doc.SelectSingleNode("configuration/VDM/VER").InnerText, doc.SelectSingleNode("configuration/VDM/DNS").InnerText})
            Dim overHttp = served <> "/none" AndAlso devn <> "lwwd"
            ' Only the HTTP peer's body has a served element, so its presence shows where the
            ' document came from; ?. yields Nothing when it is absent.
            Assert.Equal(If(overHttp, served, Nothing), doc.SelectSingleNode("configuration/global/served")?.InnerText)
            ' The LWRP peer receives IP only on the fallback path.
            Assert.Equal(overHttp, Not lwrp.Received.Contains("IP"))
        End Using
    End Sub

    <Fact>
    Public Sub TheLwrpBackupPutsEachReplyLineInItsSection()
        Using lwrp = LwrpPeer(NodeIp, "lwwd")
            Dim client As New http(NodeIp, Ver, "Studio A", _folder.FullName, "2", "user")
            Dim doc = Saved()
            Assert.Equal("SET MTU:1500", doc.SelectSingleNode("configuration/global/lwrpCommand").InnerText)
            Assert.Equal("SRC 1 PSNM:""Mic 1"" RTPA:""239.192.23.143""", doc.SelectSingleNode("configuration/audioSources/lwrpCommand").InnerText)
            Assert.Equal("DST 1 NAME:""Out 1"" ADDR:""239.192.0.9""", doc.SelectSingleNode("configuration/audioDestinations/lwrpCommand").InnerText)
            ' The client was given the node-a line, yet VER holds lwwd: in the LWRP backup the
            ' saved VER comes from the node's reply, not from the constructor argument.
            Assert.Equal(Ver.Replace("node-a", "lwwd"), doc.SelectSingleNode("configuration/VDM/VER").InnerText)
        End Using
    End Sub

    <Fact>
    Public Sub TwoLwrpBackupsAreCountedOnceEach()
        Using lwrp = LwrpPeer(NodeIp, "lwwd"), lwrp2 = LwrpPeer(Node2Ip, "lwwd")
            Dim first As New http(NodeIp, Ver.Replace("node-a", "lwwd"), "Studio A", _folder.FullName, "2", "user")
            ' Waiting for the first file before starting the second fixes the order of _files, so
            ' the hwids read "2", "3".
            Assert.True(WaitFor(Function() _files.Count = 1))
            Dim second As New http(Node2Ip, Ver.Replace("node-a", "lwwd"), "Studio B", _folder.FullName, "3", "user")
            Assert.True(WaitFor(Function() _files.Count >= 2))
            ' Extra time for any duplicate file or update to arrive, so the counts below would
            ' catch it.
            Thread.Sleep(500)
            Assert.Equal(2, _folder.GetFiles("*.xml").Length)
            Assert.Equal({"2", "3"}, _files.Select(Function(f) f.Split(" "c)(0)))
        End Using
    End Sub
End Class
