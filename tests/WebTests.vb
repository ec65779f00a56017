' The window's search, load, import-cover and upgrade jobs against the web stand-in, which
' tests/run.sh starts and names in http_proxy.
Imports dvdcollection

Public Class WebTests

    ''' <summary>
    ''' Shows the window and requires that showing raises no message. It then chooses the search
    ''' language by its item text. Callers dispose the form through Using.
    ''' </summary>
    Friend Shared Function Opened(Optional ByVal strLanguage As String = "English") As AddMovie
        Dim objForm As New AddMovie()
        Assert.Empty(Answering(Sub() objForm.Show()))
        objForm.cmbLanguage.SelectedItem = strLanguage
        Return objForm
    End Function

    ''' <summary>
    ''' Calls the private click handler by reflection and returns the messages raised during the
    ''' search, so an empty list means the search went through silently.
    ''' </summary>
    Friend Shared Function Search(ByVal objForm As AddMovie, ByVal strText As String) As List(Of String)
        objForm.txtSearch.Text = strText
        Return Answering(Sub() CallPrivate(objForm, "btnSearch_Click", Nothing, EventArgs.Empty))
    End Function

    ''' <summary>
    ''' Joins the cast with ", " so both the names and their order are checked in one comparison.
    ''' </summary>
    Private Shared Function Actors(ByVal objForm As AddMovie) As String
        Return String.Join(", ", objForm.lstActors.Items.Cast(Of String)())
    End Function

    <Fact>
    Public Sub SearchInEnglishListsTheMatchesAndLoadsThePick()
        ' Each test installs first so that the window finds its config and database.
        Install()
        Using objForm As AddMovie = Opened()
            Assert.Empty(Search(objForm, "space"))
            Assert.Equal({"Space Station", "Space Cowboys Return"}, objForm.lstResults.Items.Cast(Of String)().ToArray())
            Assert.Equal("Found 2 titles.", objForm.lblStatus.Text)
            ' Setting SelectedIndex fires the selection handler. The pick's details must be loaded
            ' by the time the asserts below run.
            Assert.Empty(Answering(Sub() objForm.lstResults.SelectedIndex = 0))
            Assert.Equal("Space Station", objForm.txtLocalTitle.Text)
            Assert.Equal("Space Station", objForm.txtOriginalTitle.Text)
            Assert.Equal("1999", objForm.txtProductionYear.Text)
            ' The English page gives no DVD release date, while the Danish test below expects one.
            Assert.Equal("", objForm.txtDVDRelease.Text)
            Assert.Equal("Sci-Fi", objForm.txtGenre.Text)
            Assert.Equal("8", objForm.txtRating.Text)
            Assert.Equal("http://www.imdb.com/title/tt0000101", objForm.txtUrl.Text)
            Assert.Equal("http://www.videodetective.net/trailers/9101.wmv", objForm.txtTrailerUrl.Text)
            Assert.Equal("117", objForm.txtRuntime.Text)
            Assert.Equal("A crew wakes up on a station that should be empty.", objForm.txtDescription.Text)
            Assert.Equal("In orbit, nobody hears you knock.", objForm.txtTagLine.Text)
            Assert.Equal("Ann Director", objForm.txtDirector.Text)
            Assert.Equal("R", objForm.cmbMPAARating.SelectedItem)
            Assert.Equal("Rated R for sci-fi violence and language", objForm.txtMPAARatingCause.Text)
            Assert.Equal("Al Star, Bea Lead, Cy Support, Dee Extra", Actors(objForm))
            ' Field reads private state of the form. Index 1 is the second entry of the actor URL
            ' list.
            Assert.Equal("http://www.imdb.com/name/nm0000022", Field(Of Collections.ArrayList)(objForm, "aryActorUrls")(1))
            Assert.Equal("http://www.imdb.com/name/nm0000011", Field(Of String)(objForm, "strDirectorUrl"))
            ' A rating cause that ends with the rating.
            Assert.Empty(Answering(Sub() objForm.lstResults.SelectedIndex = 1))
            ' The rating shown is the one named at the end of the cause text, PG-13 here.
            Assert.Equal("PG-13", objForm.cmbMPAARating.SelectedItem)
        End Using
    End Sub

    <Fact>
    Public Sub APageWithoutTitleYearOrCastSaysWhatIsMissingAndLoadsTheRest()
        Install()
        Using objForm As AddMovie = Opened()
            ' Distinct folds repeated messages into one. Only the title and year messages may
            ' appear, and in this order.
            Assert.Equal({"The title could not be read.", "The production year could not be read."}, Search(objForm, "reel").Distinct())
            ' The unreadable title still produces one result entry, an empty one.
            Assert.Equal("", Assert.Single(objForm.lstResults.Items))
            Assert.Equal("", objForm.txtLocalTitle.Text)
            ' An unreadable year is shown as 0, while description and director are still filled
            ' in.
            Assert.Equal("0", objForm.txtProductionYear.Text)
            Assert.Equal("A reel of film turns up with no titles on it.", objForm.txtDescription.Text)
            Assert.Equal("Dot Unseen", objForm.txtDirector.Text)
            Assert.Empty(objForm.lstActors.Items)
        End Using
    End Sub

    <Fact>
    Public Sub ASingleMatchLoadsAtOnceWithoutRatingTrailerOrCastOverview()
        Install()
        Using objForm As AddMovie = Opened()
            ' With one match the details load without any selection. A missing rating falls back
            ' to "Unrated" with an empty cause, and the trailer stays empty.
            Search(objForm, "garden")
            Assert.Equal("Quiet Garden", Assert.Single(objForm.lstResults.Items))
            Assert.Equal("Quiet Garden", objForm.txtLocalTitle.Text)
            Assert.Equal("Unrated", objForm.cmbMPAARating.SelectedItem)
            Assert.Equal("", objForm.txtMPAARatingCause.Text)
            Assert.Equal("", objForm.txtTrailerUrl.Text)
            Assert.Equal("A widow keeps her late husband's garden alive.", objForm.txtDescription.Text)
            Assert.Equal("Bea Lead, Ed Cameo, Flo Voice", Actors(objForm))
        End Using
    End Sub

    <Fact>
    Public Sub OneLetterGetsAMessageAndNoMatchAnEmptyList()
        Install()
        Using objForm As AddMovie = Opened()
            ' A one-letter search is refused with this message. "zzz" raises no message and leaves
            ' an empty list with a count of 0.
            Assert.Equal({"Type at least two letters to search."}, Search(objForm, "q"))
            Assert.Empty(Search(objForm, "zzz"))
            Assert.Empty(objForm.lstResults.Items)
            Assert.Equal("Found 0 titles.", objForm.lblStatus.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SearchInDanishOnEnterListsTheMatchesAndLoadsThePick()
        Install()
        Using objForm As AddMovie = Opened("Danish")
            objForm.txtSearch.Text = "rum"
            ' ChrW(13) is the Enter key, so the key handler starts the same search as the button.
            Assert.Empty(Answering(Sub() CallPrivate(objForm, "txtSearch_KeyPressed", Nothing, New KeyPressEventArgs(ChrW(13)))))
            Assert.Equal({"Rumstationen", "Rumcowboys"}, objForm.lstResults.Items.Cast(Of String)().ToArray())
            Assert.Empty(Answering(Sub() objForm.lstResults.SelectedIndex = 0))
            Assert.Equal("Rumstationen", objForm.txtLocalTitle.Text)
            Assert.Equal("Space Station", objForm.txtOriginalTitle.Text)
            Assert.Equal("1999", objForm.txtProductionYear.Text)
            ' The Danish page supplies a release date, shown in year-month-day form.
            Assert.Equal("2006-05-01", objForm.txtDVDRelease.Text)
            Assert.Equal("Sci-Fi", objForm.txtGenre.Text)
            Assert.Equal("8", objForm.txtRating.Text)
            Assert.Equal("http://www.imdb.com/title/tt0000101", objForm.txtUrl.Text)
            Assert.Equal("http://www.videodetective.net/trailers/9101.wmv", objForm.txtTrailerUrl.Text)
            Assert.Equal("117", objForm.txtRuntime.Text)
            Assert.StartsWith("A crew wakes up on a station that should be empty.", objForm.txtDescription.Text)
            ' The extra-material section of the page must not be copied into the description.
            Assert.DoesNotContain("Ekstramateriale", objForm.txtDescription.Text)
            Assert.Equal("Ann Director", objForm.txtDirector.Text)
            Assert.Equal("R", objForm.cmbMPAARating.SelectedItem)
            Assert.Equal("Al Star, Bea Lead, Cy Support, Dee Extra", Actors(objForm))
            ' A rating cause that ends with the rating.
            Assert.Empty(Answering(Sub() objForm.lstResults.SelectedIndex = 1))
            Assert.Equal("PG-13", objForm.cmbMPAARating.SelectedItem)
            Assert.Equal("Rated PG-13", objForm.txtMPAARatingCause.Text)
        End Using
    End Sub

    <Theory>
    <InlineData("English", "harbour")>
    <InlineData("Danish", "havnelys")>
    Public Sub AnMpaaWordThatIsNoRatingIsTakenFromTheCertificates(ByVal strLanguage As String, ByVal strSearch As String)
        Install()
        Using objForm As AddMovie = Opened(strLanguage)
            Search(objForm, strSearch)
            Assert.Equal("PG", objForm.cmbMPAARating.SelectedItem)
            Assert.Equal("Rated for mild language", objForm.txtMPAARatingCause.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ImportCoverFindsCoversAndPutsThePickOnTheWindow()
        Install()
        Using objForm As AddMovie = Opened()
            objForm.txtSearch.Text = "winter"
            Dim strDialogSearch As String = Nothing
            ' The objDialog callback receives the ImportCover dialog once it opens.
            ' strDialogSearch records that the dialog starts with the window's own search text.
            Dim lstMessages As List(Of String) = Answering(Sub() CallPrivate(objForm, "btnImportCover_Click", Nothing, EventArgs.Empty),
                objDialog:=Sub(objDialog)
                               Dim objImport As ImportCover = DirectCast(objDialog, ImportCover)
                               strDialogSearch = objImport.txtSearch.Text
                               ' After this tick, so that the timer answers the message box.
                               objImport.BeginInvoke(
                                   Sub()
                                       ' A shop page whose cover link leads nowhere.
                                       objImport.txtSearch.Text = "garden"
                                       ' The first search leads to a page without a cover, giving
                                       ' the single expected message. Searching the original text
                                       ' again and picking the first result supplies the cover,
                                       ' and DialogResult.OK closes the dialog.
                                       objImport.btnSearch.PerformClick()
                                       objImport.lstResults.SelectedIndex = 0
                                       objImport.txtSearch.Text = strDialogSearch
                                       objImport.btnSearch.PerformClick()
                                       objImport.lstResults.SelectedIndex = 0
                                       objImport.DialogResult = DialogResult.OK
                                   End Sub)
                           End Sub)
            Assert.Equal("winter", strDialogSearch)
            Assert.Equal({"The page has no cover."}, lstMessages)
            ' The picture must match the picked cover's size. An empty OpenCoverFile name shows
            ' the cover did not come through the file picker.
            Assert.Equal(New Drawing.Size(300, 420), objForm.picCover.Image.Size)
            Assert.Equal("", objForm.OpenCoverFile.FileName)
        End Using
    End Sub

    <Fact>
    Public Sub AnOldDatabaseIsUpgradedToVersion4WithTrailersAndCertifications()
        Dim strTarget As String = Install()
        ' Every file matching the database name is removed. The statements below then leave a
        ' database holding only an old tblTitles table.
        For Each strFile As String In Directory.GetFiles(strTarget, "dvdcollection.mdb*")
            File.Delete(strFile)
        Next
        Execute(strTarget,
            "CREATE TABLE tblTitles (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, nvcLocalTitle TEXT(255), nvcUrl TEXT(255), bitOnline BIT)",
            "INSERT INTO tblTitles (nvcLocalTitle, nvcUrl, bitOnline) VALUES ('Space Station', 'http://www.imdb.com/title/tt0000101', False)",
            "INSERT INTO tblTitles (nvcLocalTitle, nvcUrl, bitOnline) VALUES ('Harbour Lights', 'http://www.imdb.com/Title?0000104', False)",
            "INSERT INTO tblTitles (nvcLocalTitle, nvcUrl, bitOnline) VALUES ('Home', '', False)",
            "INSERT INTO tblTitles (nvcLocalTitle, nvcUrl, bitOnline) VALUES ('Space Cowboys Return', 'http://www.imdb.com/title/tt0000102', False)")
        Dim objForm As New AddMovie()
        ' Showing the window starts the upgrade. The four messages must arrive in exactly this
        ' order.
        Dim lstMessages As List(Of String) = Answering(Sub() objForm.Show())
        objForm.Dispose()
        Assert.Equal({"The database is of an older version and will now be upgraded. This may take a while.", "The trailers of the database are upgraded.",
                      "The MPAA ratings of the titles will now be fetched. This may take a while.", "The database is upgraded."}, lstMessages)
        Assert.Equal(4, CInt(Column(strTarget, "SELECT intVersion FROM tblDatabase").Single()))
        ' DBNull is mapped to Nothing so the title without a link compares as Nothing.
        Assert.Equal({"http://www.videodetective.net/trailers/9101.wmv", "http://www.videodetective.net/trailers/9104.wmv", Nothing, "http://www.videodetective.net/trailers/9102.wmv"},
                     Column(strTarget, "SELECT nvcTrailerUrl FROM tblTitles ORDER BY intID").Select(Function(v) If(TypeOf v Is DBNull, Nothing, v)).ToArray())
        ' Joining on intCertification and ordering by intID gives one certification name per
        ' title, in insertion order.
        Assert.Equal({"R", "PG", "Unrated", "PG-13"}, Column(strTarget, "SELECT tblCertifications.nvcName FROM tblTitles, tblCertifications WHERE tblCertifications.intID = tblTitles.intCertification ORDER BY tblTitles.intID").ToArray())
        ' The fetched cause is stored per title in nvcCertificationCause, shown here for the first
        ' title.
        Assert.Equal("Rated R for sci-fi violence and language", Column(strTarget, "SELECT nvcCertificationCause FROM tblTitles WHERE intID = 1").Single())
    End Sub

End Class
