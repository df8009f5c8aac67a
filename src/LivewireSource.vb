Imports System.Net

''' <summary>
''' One source of a node, as its full advertisements and allocation messages describe it.
''' </summary>
Public Class LivewireSource
    Public Terminal As LivewireTerminal
    Public SourceName As String
    Public Shareable As Byte
    Public SourceAddress As IPAddress
    Public BackfeedAddress As IPAddress
    Public Locked As Boolean
    ''' <summary>
    ''' Set once the first allocation value (BUSY) has arrived.
    ''' </summary>
    Public AllocationRcvd As Boolean
    Public AllocatedTerminal As String
    Private _AdvertisementVersion As Integer
    Private _Busy As Long

    Public Sub New(ByVal terminal As LivewireTerminal)
        Me.Terminal = terminal
    End Sub

    ''' <summary>
    ''' The channel number of the source address (239.192.hi.lo).
    ''' </summary>
    Public ReadOnly Property PrimarySourceId As Integer
        Get
            Dim bytes = SourceAddress.GetAddressBytes
            Return bytes(2) * 256 + bytes(3)
        End Get
    End Property

    Public Function HasChanged(ByVal advertisementVersion As Integer) As Boolean
        Return advertisementVersion <> _AdvertisementVersion
    End Function

    Public Sub Update(ByVal advertisementVersion As Integer, ByVal sourceName As String, ByVal shareable As Byte,
                      ByVal sourceAddress As IPAddress, ByVal backfeedAddress As IPAddress, ByVal locked As Boolean)
        _AdvertisementVersion = advertisementVersion
        Me.SourceName = sourceName
        Me.Shareable = shareable
        Me.SourceAddress = sourceAddress
        Me.BackfeedAddress = backfeedAddress
        Me.Locked = locked
    End Sub

    Public Property Busy As Long
        Get
            Return _Busy
        End Get
        Set(value As Long)
            _Busy = value
            AllocationRcvd = True
        End Set
    End Property

    ''' <summary>
    ''' The endpoint packed into Busy by SendSourceAllocated: little-endian bytes 1, 0, 5, 4 are
    ''' the address and bytes 2 and 3 the port. Nothing while Busy is 0.
    ''' </summary>
    Public ReadOnly Property BusyFaderAddress As IPEndPoint
        Get
            If _Busy = 0 Then Return Nothing
            Dim b = BitConverter.GetBytes(_Busy)
            Return New IPEndPoint(New IPAddress(New Byte() {b(1), b(0), b(5), b(4)}), BitConverter.ToUInt16(b, 2))
        End Get
    End Property

    Public ReadOnly Property AllocationText As String
        Get
            Return If(AllocatedTerminal, "None")
        End Get
    End Property
End Class
