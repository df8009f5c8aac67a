''' <summary>
''' Event data naming the one source an allocation event reports.
''' </summary>
Public Class LivewireSourceAllocationChangeEventArgs
    Inherits EventArgs
    Public Source As LivewireSource
End Class
