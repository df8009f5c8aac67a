''' <summary>
''' Event data naming a terminal and whether it was removed.
''' </summary>
Public Class TerminalChangeEventArgs
    Inherits EventArgs
    Public Terminal As LivewireTerminal
    Public Removed As Boolean
End Class
