' Manage Collection (AddMovie) as the program joins it: its start and its jobs.
Imports System.Drawing
Imports dvdcollection

Public Class AddMovieTests

    <Fact>
    Public Sub WindowStartsOnAFreshInstall()
        Dim strTarget As String = Install()
        Using objForm As New AddMovie()
            ' The list that Answering returns must be empty, so showing the form on a fresh
            ' install may bring up no prompt or message.
            Assert.Empty(Answering(Sub() objForm.Show()))
            Assert.Equal("Local title:", objForm.lblLocalTitle.Text)
            Assert.Equal("Select title", objForm.cmbMovies.Text)
            Assert.Empty(objForm.cmbMovies.Items)
            ' Arrays are compared item by item, so the order of the ratings and the languages is
            ' checked as well as their content.
            Assert.Equal({"Unrated", "G", "PG", "PG-13", "R", "NC-17"}, objForm.cmbMPAARating.Items.Cast(Of String)().ToArray())
            Assert.Equal({"Danish", "English"}, objForm.cmbLanguage.Items.Cast(Of String)().ToArray())
        End Using
        ' Without its config the window starts with placeholders for its texts.
        File.Delete(strTarget & "dvdcollection.exe.config")
        Using objForm As New AddMovie()
            Assert.Empty(Answering(Sub() objForm.Show()))
            ' The whole fallback text is compared, number included, so changing either the
            ' placeholder wording or its key breaks this check.
            Assert.Equal("Localization failed: 10006", objForm.lblLocalTitle.Text)
        End Using
    End Sub

    ''' <summary>
    ''' The handler is found by its name at run time and gets Nothing as sender and EventArgs.Empty,
    ''' as a click would. A renamed handler therefore fails only when the test runs. OK is the
    ''' default answer to any dialog.
    ''' </summary>
    Private Shared Function Click(ByVal objForm As AddMovie, ByVal strHandler As String, Optional ByVal objAnswer As DialogResult = DialogResult.OK, Optional ByVal strInput As String = Nothing) As List(Of String)
        Return Answering(Sub() CallPrivate(objForm, strHandler, Nothing, EventArgs.Empty), objAnswer, strInput)
    End Function

    ''' <summary>
    ''' Single throws unless the query gives exactly one row, so a missing or duplicated row fails
    ''' the test here rather than in the comparison.
    ''' </summary>
    Private Shared Function One(ByVal strTarget As String, ByVal strSql As String) As Object
        Return Column(strTarget, strSql).Single()
    End Function

    <Fact>
    Public Sub AddAFoundTitleOnlineWithItsCoverPeopleAndPhotos()
        Dim strTarget As String = Install()
        Dim strFolder As String = strTarget & "WinterRoad"
        Directory.CreateDirectory(strFolder)
        Using objForm As AddMovie = WebTests.Opened()
            WebTests.Search(objForm, "winter")
            ' A cover picked in the film's folder: the folder dialog starts there.
            objForm.picCover.Image = New Bitmap(120, 160)
            objForm.OpenCoverFile.FileName = strFolder & "/cover.jpg"
            ' An empty list means the add went through without any message. The cleared title and
            ' actor list that follow show that the form was reset afterwards.
            Assert.Empty(Click(objForm, "btnAddTitle_Click"))
            Assert.Equal("", objForm.txtLocalTitle.Text)
            Assert.Empty(objForm.lstActors.Items)
        End Using

        ' The picked cover is saved as folder.jpg in the film's own folder, at the size of the
        ' bitmap that was set, 120 by 160.
        Using objCover As Image = Image.FromFile(strFolder & "/folder.jpg")
            Assert.Equal(New Size(120, 160), objCover.Size)
        End Using
        Assert.Equal("Winter Road|Winter Road|2005|7|124|" & strFolder & "/|" & strFolder & "/\folder.jpg|120|160|http://www.imdb.com/title/tt0000105|-1|0|0|Bob Maker|Drama|PG|Rated PG for thematic elements",
            One(strTarget, "SELECT nvcLocalTitle || '|' || nvcOriginalTitle || '|' || intProductionYear || '|' || intRating || '|' || intRuntime || '|' || nvcFolder || '|' || nvcCover || '|' || intCoverWidth || '|' || intCoverHeight || '|' || tblTitles.nvcUrl || '|' || bitOnline || '|' || intOfflineNumber || '|' || bitWatched || '|' || tblDirectors.nvcName || '|' || tblGenres.nvcName || '|' || tblCertifications.nvcName || '|' || nvcCertificationCause FROM tblTitles, tblDirectors, tblGenres, tblCertifications WHERE tblDirectors.intID = intDirector AND tblGenres.intID = intGenre AND tblCertifications.intID = intCertification"))
        Assert.Equal(strTarget & "Photos\Director1.jpg|http://www.imdb.com/images/nm0000012.jpg|100|140", One(strTarget, "SELECT nvcImage || '|' || nvcImageUrl || '|' || intImageWidth || '|' || intImageHeight FROM tblDirectors"))
        Assert.Equal({"Bea Lead|http://www.imdb.com/name/nm0000022|" & strTarget & "Photos\Actor1.jpg|100", "Al Star|http://www.imdb.com/name/nm0000021|" & strTarget & "Photos\Actor2.jpg|100",
                      "Ed Cameo|http://www.imdb.com/name/nm0000025|" & strTarget & "Photos\Actor3.jpg|100", "Flo Voice|http://www.imdb.com/name/nm0000026|" & strTarget & "Photos\Actor4.jpg|100"},
                     Column(strTarget, "SELECT nvcName || '|' || nvcUrl || '|' || nvcImage || '|' || intImageWidth FROM tblActors, tblTitleActor WHERE intActor = tblActors.intID AND intTitle = 1 ORDER BY tblActors.intID").ToArray())
        For Each strPhoto As String In {"Director1", "Actor1", "Actor4"}
            Using objPhoto As Image = Image.FromFile(strTarget & "Photos/" & strPhoto & ".jpg")
                Assert.Equal(New Size(100, 140), objPhoto.Size)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub AddOfflineAsksForADiscNumberAndReusesGenreDirectorCertificationAndActors()
        Dim strTarget As String = Install()
        Using objForm As AddMovie = WebTests.Opened()
            ' With no local title typed, the add stops at this one message before anything else
            ' happens.
            Assert.Equal({"Type a local title first."}, Click(objForm, "btnAddTitle_Click"))
            WebTests.Search(objForm, "space")
            ' Selecting a result is wrapped in Answering so that any dialog it raises is answered,
            ' not left waiting.
            Answering(Sub() objForm.lstResults.SelectedIndex = 0)
            objForm.rbtOffline.Checked = True
            ' A non-numeric disc number gives two texts in order, the input prompt and then the
            ' error, and no row is written.
            Assert.Equal({"Disc number", "The disc number must be a number."}, Click(objForm, "btnAddTitle_Click", strInput:="three"))
            Assert.Empty(Column(strTarget, "SELECT intID FROM tblTitles"))
            objForm.picCover.Image = New Bitmap(90, 130)
            ' The folder dialog still holds a folder, as an earlier online add leaves it.
            objForm.SelectVideoFolder.SelectedPath = strTarget
            Click(objForm, "btnAddTitle_Click", strInput:="3")
            ' A successful add clears the cover picture, so the second title is added with no
            ' cover at all.
            Assert.Null(objForm.picCover.Image)

            WebTests.Search(objForm, "harbour")
            objForm.rbtOffline.Checked = True
            Click(objForm, "btnAddTitle_Click", strInput:="4")
        End Using

        Dim strCover As String = CStr(One(strTarget, "SELECT nvcCover FROM tblTitles WHERE intID = 1"))
        ' The cover path is stored with backslashes under Covers, so it is turned into slashes
        ' before the file is opened on this file system.
        Assert.StartsWith(strTarget & "Covers\", strCover)
        Using objCover As Image = Image.FromFile(strCover.Replace("\", "/"))
            Assert.Equal(New Size(90, 130), objCover.Size)
        End Using
        ' Both titles are offline with discs 3 and 4. The second shows 0 by 0 because no cover was
        ' set for it.
        Assert.Equal({"0|3||90|130|R", "0|4||0|0|PG"}, Column(strTarget, "SELECT bitOnline || '|' || intOfflineNumber || '|' || nvcFolder || '|' || intCoverWidth || '|' || intCoverHeight || '|' || tblCertifications.nvcName FROM tblTitles, tblCertifications WHERE tblCertifications.intID = intCertification ORDER BY tblTitles.intID").ToArray())
        Assert.Equal({"Sci-Fi", "Comedy"}, Column(strTarget, "SELECT nvcName FROM tblGenres ORDER BY intID").ToArray())
        ' Both films share one director, and it is stored once.
        Assert.Equal({"Ann Director"}, Column(strTarget, "SELECT nvcName FROM tblDirectors").ToArray())
        ' Eight title links but only five actor rows: an actor named again is linked to the row
        ' already there instead of being added twice.
        Assert.Equal(5, Column(strTarget, "SELECT nvcName FROM tblActors").Count)
        Assert.Equal(8, Column(strTarget, "SELECT intActor FROM tblTitleActor").Count)
    End Sub

    <Fact>
    Public Sub EditLoadsEveryFieldAndUpdateWritesTheChanges()
        Dim strTarget As String = Install()
        Seed(strTarget)
        Dim strCover As String = strTarget & "Covers\alpha.jpg"
        Using objCover As New Bitmap(80, 110)
            objCover.Save(strTarget & "Covers/alpha.jpg", Imaging.ImageFormat.Jpeg)
        End Using
        ' The cover path is written with backslashes, in the form the program itself stores,
        ' before the form loads the title.
        Execute(strTarget, "UPDATE tblTitles SET nvcCover = '" & strCover & "' WHERE intID = 1")
        Using objForm As AddMovie = WebTests.Opened()
            objForm.cmbMovies.SelectedIndex = 0
            Assert.Equal("Alpha", objForm.txtLocalTitle.Text)
            Assert.Equal("Alpha O", objForm.txtOriginalTitle.Text)
            ' The date is expected as CStr prints it in the current culture, so this check follows
            ' whatever culture the test runs under.
            Assert.Equal(CStr(New Date(2006, 5, 1)), objForm.txtDVDRelease.Text)
            Assert.Equal("Drama", objForm.txtGenre.Text)
            Assert.Equal("It's first", objForm.txtTagLine.Text)
            Assert.Equal("R", objForm.cmbMPAARating.SelectedItem)
            Assert.True(objForm.rbtOnline.Checked)
            Assert.Equal(New Size(80, 110), objForm.picCover.Image.Size)
            Assert.Equal(strCover, objForm.OpenCoverFile.FileName)
            Assert.Equal("Update title", objForm.btnAddTitle.Text)

            objForm.txtRating.Text = "9"
            ' Found whatever its case, as Jet compares text.
            objForm.txtGenre.Text = "COMEDY"
            objForm.cmbMPAARating.SelectedItem = "PG-13"
            objForm.rbtOffline.Checked = True
            ' Switching to offline makes the update ask for a disc number, and 7 is the answer
            ' given.
            Click(objForm, "btnAddTitle_Click", strInput:="7")
            ' After an update the form leaves edit mode: no title selected and the button back to
            ' Add title.
            Assert.Equal(-1, objForm.cmbMovies.SelectedIndex)
            Assert.Equal("Add title", objForm.btnAddTitle.Text)

            ' Loading the title again shows that the new rating and the offline choice were saved.
            objForm.cmbMovies.SelectedIndex = 0
            Assert.Equal("9", objForm.txtRating.Text)
            Assert.True(objForm.rbtOffline.Checked)
        End Using
        ' The cover size stays 80 by 110 although no new cover was picked. The release date reads
        ' back as 2006-05-01 00:00:00.
        Assert.Equal("9|0|7|Comedy|PG-13|2006-05-01 00:00:00|80|110", One(strTarget, "SELECT intRating || '|' || bitOnline || '|' || intOfflineNumber || '|' || tblGenres.nvcName || '|' || tblCertifications.nvcName || '|' || datDVDRelease || '|' || intCoverWidth || '|' || intCoverHeight FROM tblTitles, tblGenres, tblCertifications WHERE tblGenres.intID = intGenre AND tblCertifications.intID = intCertification AND tblTitles.intID = 1"))
        ' Still two genres: COMEDY matched the existing Comedy row instead of adding a third one.
        Assert.Equal(2, Column(strTarget, "SELECT intID FROM tblGenres").Count)
    End Sub

    <Fact>
    Public Sub UpdateKeepsADanishReleaseDateAndTakesANewDirectorWithoutAPhoto()
        Dim strTarget As String = Install()
        Seed(strTarget)
        Dim objCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under da-DK a date prints day first, so the date box shows 01-05-2006. The update must
        ' read it back as the 1st of May, as the final check confirms.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("da-DK")
        Try
            Using objForm As AddMovie = WebTests.Opened()
                ' The director of the film last loaded, typed in while editing another title.
                WebTests.Search(objForm, "reel")
                objForm.cmbMovies.SelectedIndex = 0
                Assert.Equal("01-05-2006", objForm.txtDVDRelease.Text)
                objForm.txtDirector.Text = "Dot Unseen"
                ' No message comes up although the new director has no photo.
                Assert.Empty(Click(objForm, "btnAddTitle_Click"))
            End Using
        Finally
            ' The culture is restored in Finally so that a failed check cannot leave later tests
            ' on this thread running under da-DK.
            Threading.Thread.CurrentThread.CurrentCulture = objCulture
        End Try
        Assert.Equal("2006-05-01 00:00:00|Dot Unseen|http://www.imdb.com/name/nm0000014", One(strTarget, "SELECT datDVDRelease || '|' || tblDirectors.nvcName || '|' || tblDirectors.nvcUrl FROM tblTitles, tblDirectors WHERE tblDirectors.intID = intDirector AND tblTitles.intID = 1"))
    End Sub

    <Fact>
    Public Sub DeleteAfterYesRemovesTheTitleItsLinksAndActorsLeftWithoutATitle()
        Dim strTarget As String = Install()
        Seed(strTarget)
        Using objForm As AddMovie = WebTests.Opened()
            objForm.cmbMovies.SelectedIndex = 1
            ' The prompt names the selected title. Answering No must leave all three titles in
            ' place.
            Assert.Equal({"Do you want to delete Beta?"}, Click(objForm, "btnDeleteTitle_Click", DialogResult.No))
            Assert.Equal(3, Column(strTarget, "SELECT intID FROM tblTitles").Count)
            Click(objForm, "btnDeleteTitle_Click", DialogResult.Yes)
            Assert.Equal({"Alpha", "Gamma"}, objForm.cmbMovies.Items.Cast(Of String)().ToArray())
            ' After the delete no title is selected, so the delete button is hidden again.
            Assert.False(objForm.btnDeleteTitle.Visible)
        End Using
        Assert.Equal({"Alpha", "Gamma"}, Column(strTarget, "SELECT nvcLocalTitle FROM tblTitles ORDER BY intID").ToArray())
        ' The deleted title's actor links are gone too.
        Assert.Empty(Column(strTarget, "SELECT intActor FROM tblTitleActor WHERE intTitle = 2"))
        ' Only actors with no title left are removed; Al and Bea stay because another title still
        ' links them.
        Assert.Equal({"Al", "Bea"}, Column(strTarget, "SELECT nvcName FROM tblActors ORDER BY intID").ToArray())
    End Sub

    <Fact>
    Public Sub TheActorListAddsChangesAndRemoves()
        Install()
        Using objForm As AddMovie = WebTests.Opened()
            ' With nothing typed or selected, both buttons only show a message.
            Assert.Equal({"Type the actor's name first."}, Click(objForm, "btnAddEditActor_Click"))
            Assert.Equal({"Select the actor to remove first."}, Click(objForm, "btnRemove_Click"))
            For Each strName As String In {"Ann", "Ben"}
                objForm.txtActor.Text = strName
                Click(objForm, "btnAddEditActor_Click")
            Next
            ' Selecting an actor copies the name into the text box and turns the button into
            ' Change. The next click then replaces that entry in place, keeping its position.
            objForm.lstActors.SelectedIndex = 0
            Assert.Equal("Ann", objForm.txtActor.Text)
            Assert.Equal("Change", objForm.btnAddEditActor.Text)
            objForm.txtActor.Text = "Cay"
            Click(objForm, "btnAddEditActor_Click")
            Assert.Equal({"Cay", "Ben"}, objForm.lstActors.Items.Cast(Of String)().ToArray())
            objForm.lstActors.SelectedIndex = 1
            Click(objForm, "btnRemove_Click")
            Assert.Equal({"Cay"}, objForm.lstActors.Items.Cast(Of String)().ToArray())
            ' The private aryActorUrls is read back to check that it shrank along with the list
            ' and still holds one entry per actor.
            Assert.Equal(1, Field(Of Collections.ArrayList)(objForm, "aryActorUrls").Count)
        End Using
    End Sub

    <Fact>
    Public Sub SelectCoverShowsThePictureAndAnEmptySearchTakesItsFolderName()
        Dim strTarget As String = Install()
        Directory.CreateDirectory(strTarget & "Alien")
        Using objCover As New Bitmap(70, 100)
            objCover.Save(strTarget & "Alien/cover.jpg", Imaging.ImageFormat.Jpeg)
        End Using
        Using objForm As AddMovie = WebTests.Opened()
            ' The file name is set beforehand, so the dialog answered with OK gives back this
            ' file.
            objForm.OpenCoverFile.FileName = strTarget & "Alien/cover.jpg"
            Click(objForm, "btnSelectCover_Click")
            Assert.Equal(New Size(70, 100), objForm.picCover.Image.Size)
            ' With the search box empty, it takes the name of the folder that holds the cover.
            ' Text already typed there is kept, as the second click shows.
            Assert.Equal("Alien", objForm.txtSearch.Text)
            objForm.txtSearch.Text = "typed"
            Click(objForm, "btnSelectCover_Click")
            Assert.Equal("typed", objForm.txtSearch.Text)
        End Using
    End Sub

    <Fact>
    Public Sub CancelClearsTheFormAndLeavesEditMode()
        Dim strTarget As String = Install()
        Seed(strTarget)
        Using objForm As AddMovie = WebTests.Opened()
            objForm.cmbMovies.SelectedIndex = 0
            ' An actor added but never saved must also be cleared by Cancel.
            objForm.lstActors.Items.Add("Someone")
            Click(objForm, "btnCancelEdit_Click")
            Assert.Equal("", objForm.txtLocalTitle.Text)
            Assert.Equal("", objForm.txtDVDRelease.Text)
            Assert.Empty(objForm.lstActors.Items)
            Assert.Null(objForm.picCover.Image)
            Assert.Equal(-1, objForm.cmbMovies.SelectedIndex)
            ' The combo box shows its placeholder text again once nothing is selected.
            Assert.Equal("Select title", objForm.cmbMovies.Text)
            Assert.False(objForm.btnCancelEdit.Enabled)
            Assert.False(objForm.btnDeleteTitle.Visible)
            Assert.Equal("Add title", objForm.btnAddTitle.Text)
        End Using
    End Sub

End Class
