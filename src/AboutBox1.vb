Public NotInheritable Class AboutBox1

    Private Sub AboutBox1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The title, version and description are read from the assembly.
        Me.Text = "About " & My.Application.Info.Title
        LabelTitle.Text = My.Application.Info.Title
        LabelVersion.Text = "Version " & My.Application.Info.Version.ToString
        LabelDescription.Text = My.Application.Info.Description
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        Me.Close()
    End Sub

End Class
