' Saves the movie currently entered on the form as a new title through an ADODB connection to the
' database file in the install folder, then clears the form for the next entry. Genre, director,
' certification and each listed actor are looked up by name and inserted only when absent, and
' their IDs are written into the title row and the actor links. One recordset is reused
' throughout, so each lookup closes it before reopening. For a newly inserted director or actor
' with a page URL, the page is downloaded, a headshot JPEG is saved under Photos, and the row is
' updated with its path and size. The status label reports progress, and the form-level URL state
' is cleared at the end.
Imports System.Net
Imports System.Data.OleDb
Imports System.Text
Imports System.IO

Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

    Private Sub AddTitle(ByVal strFolder As String, ByVal intDiscNumber As Integer)
        ' Makes sure the folder is a string before it goes through Strings.Left and into the
        ' quoted nvcFolder value of the INSERT.
        If strFolder = Nothing Then strFolder = ""
        If intDiscNumber = Nothing Then intDiscNumber = 0
        ' The install path is used as a direct prefix for the database file and the Photos folder,
        ' so it has to end with a path separator.
        Dim strInstallPath As String = GetInstallPath()
        Dim intBoxWidth, intBoxHeight, intGenreId, intDirectorId, intCertificationID, intTitleID, intActorID As Integer
        Dim objCon, strDvdRelease, objRes As Object
        Dim strCommand, strSql As String
        objCon = CreateObject("ADODB.Connection")
        ' Opened once here and closed only after the actor links are written, so every lookup and
        ' insert below shares this connection.
        objCon.Open("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & strInstallPath & "dvdcollection.mdb")
        objRes = CreateObject("ADODB.Recordset")
        'insert genre if there is one, otherwise, get id
        strSql = "SELECT intID FROM tblGenres WHERE nvcName = '" & SecureSQL(txtGenre.Text) & "'"
        ' An empty result (EOF) means the genre name is new, so it is inserted and then selected
        ' again to read the ID it was given.
        objRes.Open(strSql, objCon)
        If objRes.EOF Then
            strCommand = "INSERT INTO tblGenres (nvcName) VALUES ('" & SecureSQL(txtGenre.Text) & "')"
            objCon.Execute(strCommand)
            strSql = "SELECT intID FROM tblGenres WHERE nvcName = '" & SecureSQL(txtGenre.Text) & "'"
            objRes.Close()
            objRes.Open(strSql, objCon)
            ' If the second select still finds nothing, ID 0 is stored in the title row instead of
            ' failing.
            If objRes.EOF Then intGenreId = 0 Else intGenreId = objRes.Fields("intID").Value
        Else
            intGenreId = objRes.Fields("intID").Value
        End If
        'get dvd release date
        If Not txtDVDRelease.Text = "" Then
            ' The text is parsed with CDate and written as a #yyyy-MM-dd# literal, which keeps the
            ' value independent of the display culture. Empty text becomes an unquoted NULL, and
            ' text that CDate cannot parse throws here, before anything about the title is
            ' inserted.
            strDvdRelease = "#" & CDate(txtDVDRelease.Text).ToString("yyyy-MM-dd") & "#"
        Else
            strDvdRelease = "NULL"
        End If
        'get box height and width
        intBoxWidth = 0
        intBoxHeight = 0
        ' A chosen cover file implies picCover holds its image, and the image's pixel size is
        ' stored as the box size. Without a cover both values stay 0.
        If Not OpenCoverFile.FileName = "" Then
            intBoxWidth = picCover.Image.Width
            intBoxHeight = picCover.Image.Height
        End If
        'insert director if there is one, otherwise, get id
        strSql = "SELECT intID FROM tblDirectors WHERE nvcName = '" & SecureSQL(txtDirector.Text) & "'"
        ' ADO needs the recordset closed before it can be opened with new SQL. The same
        ' close-then-open pair comes before every later lookup.
        objRes.Close()
        objRes.Open(strSql, objCon)
        ' Only a director inserted by this call has a photo fetched. An existing director keeps
        ' its stored data and only its ID is reused.
        If objRes.EOF Then
            strCommand = "INSERT INTO tblDirectors (nvcName, nvcUrl) VALUES ('" & SecureSQL(txtDirector.Text) & "', '" & SecureSQL(strDirectorUrl) & "')"
            objCon.Execute(strCommand)
            strSql = "SELECT intID FROM tblDirectors WHERE nvcName = '" & SecureSQL(txtDirector.Text) & "'"
            objRes.Close()
            objRes.Open(strSql, objCon)
            If objRes.EOF Then
                intDirectorId = 0
            Else
                intDirectorId = objRes.Fields("intID").Value
                If Not strDirectorUrl = "" Then
                    lblStatus.Text = "Getting director information..."
                    ' DoEvents lets the label repaint before the blocking download, because this
                    ' runs on the UI thread.
                    Application.DoEvents()
                    Dim objWebClient As WebClient = New WebClient()
                    Dim strPageContents As String = ""
                    Try
                        Dim aryDirectorPage As Byte() = objWebClient.DownloadData(strDirectorUrl)
                        lblStatus.Text = "Parsing director information..."
                        Application.DoEvents()
                        ' Any download failure is swallowed, which leaves the contents empty so
                        ' the photo step is skipped.
                        strPageContents = Encoding.Default.GetString(aryDirectorPage)
                    Catch ex As Exception
                    End Try
                    ' The headshot anchor must be present, otherwise the src search below would
                    ' have no starting point.
                    If Not strPageContents = "" AndAlso InStr(strPageContents, "<a name=""headshot", CompareMethod.Binary) > 0 Then
                        Dim intPictureUrlBeginIndex, intPictureUrlEndIndex As Integer
                        Dim strPictureUrl, strImageCommand As String
                        'look for picture's url
                        intPictureUrlBeginIndex = InStr(InStr(strPageContents, "<a name=""headshot", CompareMethod.Binary), strPageContents, "src=", CompareMethod.Binary) + 5 'src="
                        intPictureUrlEndIndex = InStr(intPictureUrlBeginIndex, strPageContents, """", CompareMethod.Binary)
                        ' The length is end minus begin: with the start at 105 and the closing
                        ' quote at 130, Mid returns the 25 characters at positions 105 to 129.
                        strPictureUrl = Mid(strPageContents, intPictureUrlBeginIndex, intPictureUrlEndIndex - intPictureUrlBeginIndex)
                        'make sure file is a jpg
                        If Mid(strPictureUrl, Len(strPictureUrl) - 2, 3) = "jpg" Then
                            Dim intDirectorImageHeight, intDirectorImageWidth As Integer
                            'get director picture
                            lblStatus.Text = "Getting director image..."
                            Application.DoEvents()
                            ' picActor is reused to hold the director's image. The image is saved
                            ' as JPEG under a name built from the new director ID, so each
                            ' director has one file.
                            picActor.Image = Image.FromStream(objWebClient.OpenRead(strPictureUrl))
                            Using objPhotoFile As Stream = File.Create(strInstallPath & "Photos\Director" & intDirectorId & ".jpg")
                                picActor.Image.Save(objPhotoFile, System.Drawing.Imaging.ImageFormat.Jpeg)
                            End Using
                            intDirectorImageWidth = picActor.Image.Width
                            intDirectorImageHeight = picActor.Image.Height
                            'save it in database
                            strImageCommand = "UPDATE tblDirectors SET nvcImage = '" & SecureSQL(strInstallPath & "Photos\Director" & intDirectorId & ".jpg") & "', nvcImageUrl = '" & SecureSQL(strPictureUrl) & "', intImageWidth = " & intDirectorImageWidth & ", intImageHeight = " & intDirectorImageHeight & " WHERE intID = " & intDirectorId
                            objCon.Execute(strImageCommand)
                        End If
                    End If
                End If
            End If
        Else
            intDirectorId = objRes.Fields("intID").Value
        End If
        'get cert id
        If cmbMPAARating.SelectedIndex > 0 Then
            strSql = "SELECT intID FROM tblCertifications WHERE nvcName = '" & SecureSQL(cmbMPAARating.Items(cmbMPAARating.SelectedIndex)) & "'"
        Else
            strSql = "SELECT intID FROM tblCertifications WHERE nvcName = 'Unrated'"
        End If
        objRes.Close()
        objRes.Open(strSql, objCon)
        ' Same find-or-insert pattern as genre, with the inserted name chosen by the same test on
        ' SelectedIndex.
        If objRes.EOF Then
            If cmbMPAARating.SelectedIndex > 0 Then
                strCommand = "INSERT INTO tblCertifications (nvcName) VALUES ('" & SecureSQL(cmbMPAARating.Items(cmbMPAARating.SelectedIndex)) & "')"
                objCon.Execute(strCommand)
                strSql = "SELECT intID FROM tblCertifications WHERE nvcName = '" & SecureSQL(cmbMPAARating.Items(cmbMPAARating.SelectedIndex)) & "'"
            Else
                strCommand = "INSERT INTO tblCertifications (nvcName) VALUES ('Unrated')"
                objCon.Execute(strCommand)
                strSql = "SELECT intID FROM tblCertifications WHERE nvcName = 'Unrated'"
            End If
            objRes.Close()
            objRes.Open(strSql, objCon)
            If objRes.EOF Then
                intCertificationID = 0
            Else
                intCertificationID = objRes.Fields("intID").Value
            End If
        Else
            intCertificationID = objRes.Fields("intID").Value
        End If
        'insert title
        If txtProductionYear.Text = "" Then txtProductionYear.Text = "0000"
        If txtRuntime.Text = "" Then txtRuntime.Text = "0"
        If txtRating.Text = "" Then txtRating.Text = "0"
        ' Val reads the leading number and Str writes it with a period decimal separator. For
        ' example, Val("7.5") gives 7.5 and Str makes " 7.5", while "abc" becomes 0. The Boolean
        ' checkboxes are concatenated as True or False, and text fields are cut to 255 characters
        ' with Strings.Left.
        strCommand = "INSERT INTO tblTitles (nvcLocalTitle, nvcOriginalTitle, ntxDescription, nvcDirector, intDirector, intProductionYear, datDVDRelease, intRating, intRuntime, intGenre, nvcFolder, nvcCover, intCoverWidth, intCoverHeight, nvcUrl, nvcTrailerUrl, bitOnline, intOfflineNumber, nvcTagLine, bitWatched, intCertification, nvcCertificationCause) VALUES ('" & SecureSQL(Strings.Left(txtLocalTitle.Text, 255)) & "','" & SecureSQL(Strings.Left(txtOriginalTitle.Text, 255)) & "','" & SecureSQL(txtDescription.Text) & "','" & SecureSQL(Strings.Left(txtDirector.Text, 255)) & "'," & intDirectorId & "," & CInt(txtProductionYear.Text) & ", " & strDvdRelease & ", " & Str(Val(txtRating.Text)) & ", " & Str(Val(txtRuntime.Text)) & ", " & intGenreId & ", '" & SecureSQL(Strings.Left(strFolder, 255)) & "', '" & SecureSQL(Strings.Left(OpenCoverFile.FileName, 255)) & "', " & intBoxWidth & ", " & intBoxHeight & ", '" & SecureSQL(Strings.Left(txtUrl.Text, 255)) & "', '" & SecureSQL(Strings.Left(txtTrailerUrl.Text, 255)) & "', " & rbtOnline.Checked & "," & intDiscNumber & ",'" & SecureSQL(Strings.Left(txtTagLine.Text, 255)) & "', " & chkWatched.Checked & "," & intCertificationID & ", '" & SecureSQL(Strings.Left(txtMPAARatingCause.Text, 255)) & "')"
        objCon.Execute(strCommand)
        ' The new title's ID is taken as the highest intID in the table, which relies on the
        ' insert just made having received the largest ID.
        strSql = "SELECT intID FROM tblTitles ORDER BY intID DESC;"
        objRes.Close()
        objRes.Open(strSql, objCon)
        If Not objRes.EOF Then
            intTitleID = objRes.Fields("intID").Value
            'insert actors
            Dim intA As Integer
            ' aryActorUrls is indexed in step with lstActors, so both must hold the same actors in
            ' the same order.
            For intA = 0 To lstActors.Items.Count - 1
                strSql = "SELECT intID FROM tblActors WHERE nvcName = '" & SecureSQL(lstActors.Items(intA)) & "'"
                objRes.Close()
                objRes.Open(strSql, objCon)
                ' As with the director, only a newly inserted actor with a non-empty URL has its
                ' page and photo fetched.
                If objRes.EOF Then
                    strCommand = "INSERT INTO tblActors (nvcName, nvcUrl) VALUES ('" & SecureSQL(lstActors.Items(intA)) & "', '" & SecureSQL(aryActorUrls(intA)) & "')"
                    objCon.Execute(strCommand)
                    strSql = "SELECT intID FROM tblActors WHERE nvcName = '" & SecureSQL(lstActors.Items(intA)) & "'"
                    objRes.Close()
                    objRes.Open(strSql, objCon)
                    If objRes.EOF Then
                        intActorID = 0
                    Else
                        intActorID = objRes.Fields("intID").Value
                        If aryActorUrls(intA) <> "" Then
                            ' The status text replaces %1 with the 1-based actor number and %2
                            ' with the actor count. For the second of five actors it reads with 2
                            ' and 5.
                            lblStatus.Text = Replace(Replace(LocalizationString(10068), "%1", intA + 1), "%2", lstActors.Items.Count)
                            Application.DoEvents()
                            Dim objWebClient As WebClient = New WebClient()
                            Dim strPageContents As String = ""
                            Try
                                Dim aryActorPage As Byte() = objWebClient.DownloadData(aryActorUrls(intA))
                                lblStatus.Text = Replace(Replace(LocalizationString(10069), "%1", intA + 1), "%2", lstActors.Items.Count)
                                Application.DoEvents()
                                strPageContents = Encoding.Default.GetString(aryActorPage)
                            Catch ex As Exception
                            End Try
                            If Not strPageContents = "" AndAlso InStr(strPageContents, "<a name=""headshot", CompareMethod.Binary) > 0 Then
                                Dim intPictureUrlBeginIndex, intPictureUrlEndIndex As Integer
                                Dim strPictureUrl, strImageCommand As String
                                'look for picture's url
                                intPictureUrlBeginIndex = InStr(InStr(strPageContents, "<a name=""headshot", CompareMethod.Binary), strPageContents, "src=", CompareMethod.Binary) + 5 'src="
                                intPictureUrlEndIndex = InStr(intPictureUrlBeginIndex, strPageContents, """", CompareMethod.Binary)
                                strPictureUrl = Mid(strPageContents, intPictureUrlBeginIndex, intPictureUrlEndIndex - intPictureUrlBeginIndex)
                                'make sure file is a jpg
                                If Mid(strPictureUrl, Len(strPictureUrl) - 2, 3) = "jpg" Then
                                    Dim intActorImageHeight, intActorImageWidth As Integer
                                    'get actor picture
                                    lblStatus.Text = Replace(Replace(LocalizationString(10070), "%1", intA + 1), "%2", lstActors.Items.Count)
                                    Application.DoEvents()
                                    picActor.Image = Image.FromStream(objWebClient.OpenRead(strPictureUrl))
                                    ' The photo file name carries the actor ID, so a later actor
                                    ' with a different ID never overwrites it.
                                    Using objPhotoFile As Stream = File.Create(strInstallPath & "Photos\Actor" & intActorID & ".jpg")
                                        picActor.Image.Save(objPhotoFile, System.Drawing.Imaging.ImageFormat.Jpeg)
                                    End Using
                                    intActorImageWidth = picActor.Image.Width
                                    intActorImageHeight = picActor.Image.Height
                                    'save it in database
                                    strImageCommand = "UPDATE tblActors SET nvcImage = '" & SecureSQL(strInstallPath & "Photos\Actor" & intActorID & ".jpg") & "', nvcImageUrl = '" & SecureSQL(strPictureUrl) & "', intImageWidth = " & intActorImageWidth & ", intImageHeight = " & intActorImageHeight & " WHERE intID = " & intActorID
                                    objCon.Execute(strImageCommand)
                                End If
                            End If
                        End If
                    End If
                Else
                    intActorID = objRes.Fields("intID").Value
                End If
                ' An ID of 0 means the actor row could not be read back, so no link row is written
                ' for it.
                If intActorID <> 0 Then
                    'insert titleactors
                    strCommand = "INSERT INTO tblTitleActor (intTitle, intActor) VALUES (" & intTitleID & "," & intActorID & ")"
                    objCon.Execute(strCommand)
                End If
            Next
        End If
        objCon.Close()
        ' Reached only after every insert has run on the open connection, so it reports
        ' completion.
        lblStatus.Text = LocalizationString(10071)
        'reset fields
        txtLocalTitle.Text = ""
        txtOriginalTitle.Text = ""
        txtProductionYear.Text = ""
        txtDVDRelease.Text = ""
        txtGenre.Text = ""
        txtRating.Text = ""
        txtUrl.Text = ""
        txtTrailerUrl.Text = ""
        txtRuntime.Text = ""
        txtDescription.Text = ""
        txtTagLine.Text = ""
        txtDirector.Text = ""
        cmbMPAARating.ResetText()
        txtMPAARatingCause.Text = ""
        chkWatched.Checked = False
        ' The director URL and the actor URL list are form state filled elsewhere. Clearing them
        ' together with lstActors keeps the parallel lists empty and aligned for the next movie.
        strDirectorUrl = ""
        aryActorUrls.Clear()
        lstActors.Items.Clear()
        picCover.Image = Nothing
        ' Resetting the file name makes the cover check above see no cover on the next save unless
        ' a new file is picked.
        OpenCoverFile.FileName = Nothing
        lstResults.Items.Clear()
        txtSearch.Text = ""
    End Sub
End Class
