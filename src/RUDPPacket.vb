''' <summary>
''' One advertisement datagram: a 16-byte header (four id bytes, a big-endian sequence number and
''' eight zero bytes) followed by the message in Data.
''' </summary>
Public Class RUDPPacket
    Public Const HeaderLength As Integer = 16
    Private _Header(HeaderLength - 1) As Byte
    Public Data() As Byte

    ''' <summary>
    ''' Reads a received datagram. Everything after the header is kept in Data, so any unused
    ''' buffer space behind the message is left for the message reader to ignore.
    ''' </summary>
    Public Sub New(ByVal bytes() As Byte)
        Array.Copy(bytes, _Header, HeaderLength)
        ReDim Data(bytes.Length - HeaderLength - 1)
        Array.Copy(bytes, HeaderLength, Data, 0, Data.Length)
    End Sub

    Public Sub New(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal tid As UInteger,
                   ByVal reserved1 As UInteger, ByVal reserved2 As UShort, ByVal reserved3 As UShort, ByVal data() As Byte)
        Dim header As New List(Of Byte) From {b0, b1, b2, b3}
        header.AddRange(Common.BigEndian(BitConverter.GetBytes(tid)))
        header.AddRange(Common.BigEndian(BitConverter.GetBytes(reserved1)))
        header.AddRange(Common.BigEndian(BitConverter.GetBytes(reserved2)))
        header.AddRange(Common.BigEndian(BitConverter.GetBytes(reserved3)))
        _Header = header.ToArray
        Me.Data = data
    End Sub

    Public Function ToBytes() As Byte()
        Return _Header.Concat(Data).ToArray
    End Function
End Class
