Imports System.Xml

''' <summary>
''' The main window, through Form1 as the program opens it.
''' </summary>
Public Class FormTests
    Implements IDisposable
    ''' <summary>
    ''' Each test instance opens its own Form1; nested instances open further forms.
    ''' </summary>
    Private ReadOnly _form As New Form1
    ''' <summary>
    ''' Only a path: SCAN creates it, and Dispose deletes it if it exists.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)

    Public Sub New()
        _form.Show()
        ' Pumps queued messages so the form's start-up work, such as devices.xml and the adapter
        ' list, finishes before any assertion.
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' CloseClosesTheWindowAndStopsListening already disposes the form, so Close runs only
        ' otherwise.
        If Not _form.IsDisposed Then _form.Close()
        Application.DoEvents()
        If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
    End Sub

    Private ReadOnly Property Log As String()
        Get
            Return _form.ListBox1.Items.Cast(Of String).ToArray
        End Get
    End Property

    ''' <summary>
    ''' Chooses the test adapter and the program's address, a fresh output folder, and presses SCAN.
    ''' </summary>
    Private Function Scan() As DirectoryInfo
        ' Selecting the adapter fills the address list, which ProbeIp must be in before it can be
        ' selected. After the click, the output folder must hold exactly one subfolder.
        _form.nic_combobox.SelectedItem = "vdm0"
        _form.ipv4_avail_address.SelectedItem = ProbeIp
        _form.TextBox1.Text = _folder
        _form.join_network.PerformClick()
        Return New DirectoryInfo(_folder).GetDirectories.Single
    End Function

    <Fact>
    Public Sub StartCreatesDevicesXmlOnceAndListsTheAdapters()
        Dim devices = Path.Combine(Application.StartupPath, "devices.xml")
        ' The outer form has already started, so the second instance creates the file and the
        ' third finds it.
        File.Delete(devices)
        Using second As New FormTests
            Assert.True(File.Exists(devices))
            Assert.Contains("devices.xml was not found and has been created.", second.Log)
        End Using
        Using third As New FormTests
            Assert.Contains("devices.xml already exists.", third.Log)
            ' Sorted because adapter order is not fixed; the first adapter is selected at start.
            Assert.Equal({"vdm0", "vdm1"}, third._form.nic_combobox.Items.Cast(Of String).OrderBy(Function(n) n))
            Assert.Equal(0, third._form.nic_combobox.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingAnAdapterListsItsIPv4AddressesAndRefreshListsAdaptersAgain()
        _form.nic_combobox.SelectedItem = "vdm0"
        Assert.Equal({ProbeIp, NodeIp, Node2Ip}, _form.ipv4_avail_address.Items.Cast(Of String))
        ' Clearing first shows that the refresh menu item refills the list itself.
        _form.nic_combobox.Items.Clear()
        _form.RefreshNetworkAdaptersToolStripMenuItem.PerformClick()
        Assert.Equal(2, _form.nic_combobox.Items.Count)
    End Sub

    <Fact>
    Public Sub ScanWithoutAnAddressAsksForOne()
        _form.ipv4_avail_address.Items.Clear()
        _form.TextBox1.Text = _folder
        Dim shown As String = Nothing
        ' SCAN without an address shows a modal box that blocks PerformClick. This timer ticks
        ' inside the box's message loop, reads its private msgbox_text by reflection and closes
        ' it, so the click returns.
        Dim closer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType.Name = "MessageBoxForm")
                                    If box Is Nothing Then Return
                                    shown = box.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
                                    box.Close()
                                End Sub
        closer.Start()
        _form.join_network.PerformClick()
        closer.Stop()
        Assert.Equal("Please Select IPV4 Address", shown)
        ' No folder is made when no address is chosen.
        Assert.False(Directory.Exists(_folder))
    End Sub

    <Fact>
    Public Sub ScanMakesADatedFolderWithALogAndListens()
        Dim scanFolder = Scan()
        Dim logFile = scanFolder.GetFiles("Log_*.txt").Single
        Assert.Equal("Starting Advertisement" & vbCrLf, File.ReadAllText(logFile.FullName))
        ' The folder is named by scan time, with the month lacking a leading zero and the day
        ' keeping one.
        Assert.Equal(DateTime.Now.ToString("yyyy-M-dd_HH-mm"), scanFolder.Name)
        Assert.NotNull(_form.AdvertisementClient)
    End Sub

    <Fact>
    Public Sub EachNodeHeardGetsOneRowAndItsSourceChangesUpdateIt()
        Scan()
        ' The same advertisement is sent twice, and later checks expect a single row.
        Advertise(NodeIp, FullAd(Term(NodeIp, 1, 1, "Studio A"), Source(1, 6031, "Mic 1")))
        Advertise(NodeIp, FullAd(Term(NodeIp, 1, 1, "Studio A"), Source(1, 6031, "Mic 1")))
        Assert.True(WaitFor(Function() _form.devicecountlabel.Text = "1 Devices"))
        Dim row = _form.DataGridView1.Rows(0)
        ' Cells hold the address, the ATRN name and, in the third cell, the count advertised with
        ' the terminal (NUMS 1 here, 2 after the next advertisement).
        Assert.Equal({NodeIp, "Studio A", "1"}, {row.Cells(0).Value, row.Cells(1).Value, row.Cells(2).Value})
        Assert.Contains(NodeIp & "  - Found New Terminal", Log)
        ' A newer ADVV with a second source must update the existing row, not add one.
        Advertise(NodeIp, FullAd(Term(NodeIp, 2, 2, "Studio A"), Source(1, 6031, "Mic 1"), Source(2, 6032, "Mic 2")))
        Assert.True(WaitFor(Function() row.Cells(2).Value = "2"))
        Assert.Equal(1, _form.DataGridView1.Rows.Count)
    End Sub

    <Fact>
    Public Sub EachNewNodeShowsItsVersionAndItsSavedConfiguration()
        Using lwrp = LwrpPeer(NodeIp, "node-a"), web = HttpPeer(NodeIp, "/cgi-bin/cgi_amcconf")
            Dim scanFolder = Scan()
            Advertise(NodeIp, FullAd(Term(NodeIp, 1, 1, "Studio A"), Source(1, 6031, "Mic 1")))
            ' Waits for both the saved-config label and the file name in cell 5, which are set
            ' separately.
            Assert.True(WaitFor(Function() _form.Label3.Text = "1 Device Configs Saved" AndAlso _form.DataGridView1.Rows(0).Cells(5).Value IsNot Nothing))
            Dim row = _form.DataGridView1.Rows(0)
            Assert.Equal("VER LWRP:1.4 DEVN:""node-a"" SYSV:""2.1"" NSRC:1 NDST:1", row.Cells(4).Value)
            Dim saved = scanFolder.GetFiles("*.xml").Single
            Assert.Equal(saved.Name, row.Cells(5).Value)
            Assert.EndsWith(" [node-a] " & NodeIp & ".xml", saved.Name)
            Dim doc As New XmlDocument
            doc.Load(saved.FullName)
            Assert.Equal(row.Cells(4).Value, doc.SelectSingleNode("configuration/VDM/VER").InnerText)
            Assert.Equal("Studio A", doc.SelectSingleNode("configuration/VDM/DNS").InnerText)
            Assert.Contains(Log, Function(l) l.StartsWith(NodeIp & " - TX → VER"))
        End Using
    End Sub

    <Fact>
    Public Sub DoubleClickingAnIpCellQueriesTheNodeAgain()
        ' The row is added directly, without SCAN or an advertisement.
        _form.DataGridView1.Rows.Add(NodeIp, "Studio A", "1", "2")
        Using lwrp = LwrpPeer(NodeIp, "node-a")
            ' OnCellDoubleClick is protected, so it is invoked by reflection to raise
            ' CellDoubleClick on column 0, row 0 without mouse input.
            GetType(DataGridView).GetMethod("OnCellDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                .Invoke(_form.DataGridView1, {New DataGridViewCellEventArgs(0, 0)})
            Assert.True(WaitFor(Function() Log.Any(Function(l) l.StartsWith(NodeIp & " - TCPVER RX - VER LWRP:1.4"))))
            ' The peer sees an empty line, then the login, then VER, in that order and nothing
            ' else.
            Assert.Equal({"", "LOGIN user", "VER"}, lwrp.Received)
        End Using
    End Sub

    <Fact>
    Public Sub ClearListBoxEmptiesTheLog()
        _form.ClearListBoxToolStripMenuItem.PerformClick()
        Assert.Empty(Log)
    End Sub

    <Fact>
    Public Sub AboutOpensTheAboutBoxAndItsOkClosesIt()
        _form.AboutToolStripMenuItem.PerformClick()
        Dim about = Application.OpenForms.OfType(Of AboutBox1).Single
        Assert.Equal("Version 1.0.0.0", about.LabelVersion.Text)
        Assert.Equal("VDMProbe", about.LabelTitle.Text)
        about.OKButton.PerformClick()
        Assert.Empty(Application.OpenForms.OfType(Of AboutBox1))
    End Sub

    <Fact>
    Public Sub CloseClosesTheWindowAndStopsListening()
        Scan()
        _form.CloseToolStripMenuItem.PerformClick()
        Assert.True(_form.IsDisposed)
        ' Closing must clear the advertisement client's UDP socket.
        Assert.Null(_form.AdvertisementClient._NodeUdp)
        ' /proc/net/udp lists bound UDP ports in hex; 0FA1 is 4001, the port Advertise sends to,
        ' so the socket must be released.
        Assert.True(WaitFor(Function() Not File.ReadAllText("/proc/net/udp").Contains(":0FA1 ")))
        ' Every thread the form started must end.
        Assert.All(_form.threads, Sub(t) Assert.True(WaitFor(Function() Not t.IsAlive)))
    End Sub
End Class
