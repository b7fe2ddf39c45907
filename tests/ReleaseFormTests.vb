Public Class ReleaseFormTests

    <Fact>
    Public Sub AboutShowsTheStartTextsAndOKClosesIt()
        My.MyProject.Forms.ReleaseForm = Nothing
        Dim about As ReleaseForm = My.MyProject.Forms.ReleaseForm
        about.Show()
        Application.DoEvents()

        Dim start As StartForm = My.MyProject.Forms.StartForm
        Assert.Equal("Stock Pollution Model", about.ApplicationTitle.Text)
        Assert.Equal(start.SubTitleLabel.Text, about.SubTitleLabel.Text)
        Assert.Equal(start.AuthorLabel.Text, about.Copyright.Text)

        about.OKButton.PerformClick()

        Assert.True(about.IsDisposed)
    End Sub

End Class
