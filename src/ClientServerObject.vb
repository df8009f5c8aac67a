''' <summary>
''' Holds a client's address and form; mode starts at 0, and hwid is left for callers to set.
''' </summary>
Public Class ClientServerObject
    Public form As System.Windows.Forms.Form
    Public ip As String
    Public mode As Integer = 0
    Public hwid As String
    Public Sub New(ByVal ip As String, ByVal form As System.Windows.Forms.Form)
        Me.ip = ip
        Me.form = form
    End Sub
End Class
