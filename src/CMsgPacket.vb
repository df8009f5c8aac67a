Imports System.IO
Imports System.Text

''' <summary>
''' One advertisement message: a 4-character id with a count, then that many phrases, each a
''' 4-character name, a type byte and the value. Read messages key their values by type letter
''' and name (bADVT, wHWID, dINIP, qBUSY, bvATRN, mTERM); built ones by the bare name, and the
''' value's .NET type chooses the wire type.
''' </summary>
Public Class CMsgPacket
    Public Id As String
    Public Values As New Dictionary(Of String, Object)
    ' Ids and names are 4 bytes; Latin-1 keeps each character to one byte.
    Private Shared ReadOnly NameEncoding As Encoding = Encoding.GetEncoding(28591)

    Public Sub New(ByVal id As String)
        Me.Id = id
    End Sub

    ''' <summary>
    ''' Reads the message at the start of bytes. Reading stops after the counted phrases, so
    ''' anything behind the message is ignored.
    ''' </summary>
    Public Shared Function GetCMsg(ByVal bytes() As Byte) As CMsgPacket
        Dim reader As New BinaryReader(New MemoryStream(bytes))
        Dim msg As New CMsgPacket(NameEncoding.GetString(reader.ReadBytes(4)))
        reader.ReadByte()
        Dim count As Integer = reader.ReadByte()
        For i As Integer = 1 To count
            Dim name As String = NameEncoding.GetString(reader.ReadBytes(4))
            Select Case reader.ReadByte()
                Case 0, 7
                    msg.Values("b" & name) = reader.ReadByte()
                Case 8
                    msg.Values("w" & name) = BitConverter.ToUInt16(ReadNumber(reader, 2), 0)
                Case 1
                    msg.Values("d" & name) = BitConverter.ToInt32(ReadNumber(reader, 4), 0)
                Case 9
                    msg.Values("q" & name) = BitConverter.ToInt64(ReadNumber(reader, 8), 0)
                Case 3
                    msg.Values("bv" & name) = reader.ReadBytes(BitConverter.ToUInt16(ReadNumber(reader, 2), 0))
                Case 6
                    msg.Values("m" & name) = GetCMsg(reader.ReadBytes(BitConverter.ToUInt16(ReadNumber(reader, 2), 0)))
                Case Else
                    ' The length of an unknown type is not known, so nothing after it can be read.
                    Exit For
            End Select
        Next
        Return msg
    End Function

    Private Shared Function ReadNumber(ByVal reader As BinaryReader, ByVal size As Integer) As Byte()
        Return Common.BigEndian(reader.ReadBytes(size))
    End Function

    Public Function ToBytes() As Byte()
        Dim stream As New MemoryStream
        Dim writer As New BinaryWriter(stream)
        writer.Write(NameEncoding.GetBytes(Id))
        writer.Write(CByte(0))
        writer.Write(CByte(Values.Count))
        For Each pair As KeyValuePair(Of String, Object) In Values
            writer.Write(NameEncoding.GetBytes(pair.Key))
            Select Case True
                Case TypeOf pair.Value Is Byte
                    writer.Write(CByte(7))
                    writer.Write(CByte(pair.Value))
                Case TypeOf pair.Value Is UShort
                    writer.Write(CByte(8))
                    writer.Write(Common.BigEndian(BitConverter.GetBytes(CUShort(pair.Value))))
                Case TypeOf pair.Value Is Integer
                    writer.Write(CByte(1))
                    writer.Write(Common.BigEndian(BitConverter.GetBytes(CInt(pair.Value))))
                Case TypeOf pair.Value Is Long
                    writer.Write(CByte(9))
                    writer.Write(Common.BigEndian(BitConverter.GetBytes(CLng(pair.Value))))
                Case Else
                    ' Text (Byte()) or a nested message: a 16-bit length, then the bytes.
                    Dim body() As Byte = If(TypeOf pair.Value Is CMsgPacket, DirectCast(pair.Value, CMsgPacket).ToBytes, DirectCast(pair.Value, Byte()))
                    writer.Write(CByte(If(TypeOf pair.Value Is CMsgPacket, 6, 3)))
                    writer.Write(Common.BigEndian(BitConverter.GetBytes(CUShort(body.Length))))
                    writer.Write(body)
            End Select
        Next
        Return stream.ToArray
    End Function
End Class
