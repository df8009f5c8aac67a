Imports System.Net
Imports System.Text

''' <summary>
''' Conversions shared by the advertisement classes. Numbers on the wire are big-endian.
''' </summary>
Public Class Common
    ''' <summary>
    ''' The value of a 32-bit address field to its IPv4 address, most significant byte first.
    ''' </summary>
    Public Shared Function GetIp(ByVal value As Int32) As IPAddress
        Return New IPAddress(BigEndian(BitConverter.GetBytes(value)))
    End Function

    ''' <summary>
    ''' The text up to the first NUL; whatever follows it is padding or junk.
    ''' </summary>
    Public Shared Function GetString(ByVal bytes() As Byte) As String
        Dim length As Integer = Array.IndexOf(bytes, CByte(0))
        If length < 0 Then length = bytes.Length
        Return Encoding.UTF8.GetString(bytes, 0, length)
    End Function

    ''' <summary>
    ''' Channel N streams at 239.192.(N >> 8).(N And 255).
    ''' </summary>
    Public Shared Function ToLivewireAddress(ByVal channel As Integer) As IPAddress
        Return New IPAddress(New Byte() {239, 192, CByte((channel >> 8) And 255), CByte(channel And 255)})
    End Function

    ''' <summary>
    ''' Turns bytes in the machine's order into network order (a copy, reversed on little-endian
    ''' machines); the same call turns network order back.
    ''' </summary>
    Public Shared Function BigEndian(ByVal bytes() As Byte) As Byte()
        Dim copy = CType(bytes.Clone, Byte())
        If BitConverter.IsLittleEndian Then Array.Reverse(copy)
        Return copy
    End Function
End Class
