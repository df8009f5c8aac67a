''' <summary>
''' Holds a device address; ver, hwid and dns stay unset until callers assign them.
''' </summary>
Public Class httpServerObject
    Public ip As String
    Public ver As String
    Public hwid As String
    Public dns As String
    Public Sub New(ByVal ip As String)
        Me.ip = ip
    End Sub
End Class
