Imports System.Net

''' <summary>
''' A node heard on the network, with its sources keyed by source address.
''' </summary>
Public Class LivewireTerminal
    ''' <summary>
    ''' A node not heard for this long is lapsed. Nodes advertise every few seconds.
    ''' </summary>
    Private Shared ReadOnly LapseTime As TimeSpan = TimeSpan.FromSeconds(30)

    Public HardwareId As Integer
    Public AdvertisementVersion As Integer
    Public IpAddress As IPAddress
    Public UdpPort As Integer
    Public TerminalName As String
    Public SourceCount As Integer
    ''' <summary>
    ''' Keyed by source address; CreateSource uses Dictionary.Add, so a second source with an
    ''' address already present throws ArgumentException instead of replacing it.
    ''' </summary>
    Public Sources As New Dictionary(Of IPAddress, LivewireSource)
    ''' <summary>
    ''' Source sections of a full advertisement that may arrive over several datagrams.
    ''' </summary>
    Public CachedSourceMessages As New Dictionary(Of IPAddress, CMsgPacket)
    Public CachedSourceMessagesChanged As DateTime
    Public ProcessCount As Integer
    Private _LastContact As DateTime

    ''' <summary>
    ''' HardwareId is set only here; the rest goes through Update, which also stamps the contact
    ''' time, so a new terminal starts out not lapsed.
    ''' </summary>
    Public Sub New(ByVal hardwareId As Integer, ByVal advertisementVersion As Integer, ByVal ip As IPAddress, ByVal udpPort As Integer,
                   ByVal name As String, ByVal sourceCount As Integer, ByVal locklist As Dictionary(Of IPAddress, String))
        Me.HardwareId = hardwareId
        Update(advertisementVersion, ip, udpPort, name, sourceCount)
    End Sub

    Public Sub UpdateLastContact()
        _LastContact = DateTime.UtcNow
    End Sub

    ''' <summary>
    ''' Overwrites every advertised field and refreshes the contact time, so each call keeps the
    ''' terminal from lapsing for another LapseTime.
    ''' </summary>
    Public Sub Update(ByVal advertisementVersion As Integer, ByVal ip As IPAddress, ByVal udpPort As Integer, ByVal name As String, ByVal sourceCount As Integer)
        Me.AdvertisementVersion = advertisementVersion
        IpAddress = ip
        UdpPort = udpPort
        TerminalName = name
        Me.SourceCount = sourceCount
        UpdateLastContact()
    End Sub

    Public Function CreateSource(ByVal sourceName As String, ByVal shareable As Byte, ByVal sourceAddress As IPAddress,
                                 ByVal backfeedAddress As IPAddress, ByVal locklist As Dictionary(Of IPAddress, String)) As LivewireSource
        Dim source As New LivewireSource(Me)
        ' The new source takes the terminal's current AdvertisementVersion, so its HasChanged
        ' stays false until an advertisement with another version arrives.
        source.Update(AdvertisementVersion, sourceName, shareable, sourceAddress, backfeedAddress,
                      LivewireAdvertismentClient.checkLockStatus(sourceAddress, locklist))
        Sources.Add(sourceAddress, source)
        Return source
    End Function

    Public ReadOnly Property Lapsed As Boolean
        Get
            ' UTC keeps local clock shifts out of the comparison; with a 30-second LapseTime, a
            ' terminal last heard 31 seconds ago is lapsed and one heard exactly 30 seconds ago is
            ' not.
            Return DateTime.UtcNow - _LastContact > LapseTime
        End Get
    End Property
End Class
