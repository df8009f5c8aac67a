''' <summary>
''' Fills the about dialog's caption and labels from the title, version and description of the
''' assembly containing this form, and closes the dialog when OK is clicked.
''' </summary>
Public NotInheritable Class AboutBox1

    Private Sub AboutBox1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The title, version and description are read from the program's assembly.
        Dim info As New ApplicationServices.AssemblyInfo(GetType(AboutBox1).Assembly)
        Me.Text = "About " & info.Title
        LabelTitle.Text = info.Title
        LabelVersion.Text = "Version " & info.Version.ToString
        LabelDescription.Text = info.Description
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        Me.Close()
    End Sub

End Class
