''' <summary>
''' Raised when a node asks for this side's full advertisement (READ with ADVD 1).
''' </summary>
Public Class StartEventArgs
    Inherits EventArgs
End Class
