' Manage Collection (AddMovie) as the program joins it: its start and its jobs.
Imports dvdcollection

Public Class AddMovieTests

    <Fact>
    Public Sub WindowStartsOnAFreshInstall()
        Install()
        Using objForm As New AddMovie()
            Assert.Empty(Answering(Sub() objForm.Show()))
            Assert.Equal("Local title:", objForm.lblLocalTitle.Text)
            Assert.Equal("Select title", objForm.cmbMovies.Text)
            Assert.Empty(objForm.cmbMovies.Items)
            Assert.Equal({"Unrated", "G", "PG", "PG-13", "R", "NC-17"}, objForm.cmbMPAARating.Items.Cast(Of String)().ToArray())
            Assert.Equal({"Danish", "English"}, objForm.cmbLanguage.Items.Cast(Of String)().ToArray())
        End Using
    End Sub

End Class
