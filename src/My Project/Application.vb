Namespace My
    ''' <summary>
    ''' Starts the program with Form1 as its main window.
    ''' </summary>
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.VDMProbe.Form1
        End Sub
    End Class
End Namespace
