' Saves edits to an existing title and keeps the form's actor list in step with its URL list.
' UpdateTitle opens a Jet connection to dvdcollection.mdb under the install path and turns the
' genre, director and certification names into ids, inserting any missing row and reading it back.
' For a newly added director with a page URL, it may also fetch a photo. It then writes one UPDATE
' to tblTitles for the movie chosen in cmbMovies and resets the form. The actor handlers keep
' lstActors and aryActorUrls aligned by index.
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Text
Imports System.Data
Imports Microsoft.Win32
Imports System.Data.OleDb
Imports System.Web

Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Needs valid selections in cmbMovies and cmbMPAARating, since both SelectedIndex values are
    ''' used directly as indexes; strFolder and intDiscNumber end up in nvcFolder and
    ''' intOfflineNumber.
    ''' </summary>
    Private Sub UpdateTitle(ByVal strFolder As String, ByVal intDiscNumber As Integer)
        ' A Nothing folder becomes an empty string, so Left and SecureSQL below always get a
        ' string.
        If strFolder = Nothing Then strFolder = ""
        If intDiscNumber = Nothing Then intDiscNumber = 0

        Dim strInstallPath As String = GetInstallPath()

        Dim objConnection As Object
        Dim objRecordset As Object
        Dim strSQL As String

        'Open connection with the database.
        objConnection = CreateObject("ADODB.Connection")
        ' The install path is joined directly to the file name, here and for the Photos folder
        ' below, so the returned path is used as a plain prefix.
        objConnection.Open("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & strInstallPath & "dvdcollection.mdb")

        'Determine the genre id of the selected genre.
        Dim intGenre As Integer
        Dim strDVDRelease As String
        Dim intDirector As Integer
        Dim intCoverWidth As Integer
        Dim intCoverHeight As Integer

        ' Each of the three lookups follows the same pattern: select by name, insert if absent,
        ' select again, and fall back to id 0 if the row still isn't found.
        objRecordset = CreateObject("ADODB.Recordset")
        strSQL = "SELECT intID FROM tblGenres WHERE nvcName = '" & SecureSQL(txtGenre.Text) & "'"
        objRecordset.Open(strSQL, objConnection)
        If objRecordset.EOF = True Then
            Dim strInsertGenres As String = "INSERT INTO tblGenres (nvcName) VALUES ('" & SecureSQL(txtGenre.Text) & "')"

            objConnection.Execute(strInsertGenres)

            strSQL = "SELECT intID FROM tblGenres WHERE nvcName = '" & SecureSQL(txtGenre.Text) & "'"
            objRecordset.Close()
            objRecordset.Open(strSQL, objConnection)

            If objRecordset.EOF = True Then
                intGenre = 0
            Else
                intGenre = objRecordset.Fields("intID").Value
            End If
        Else
            intGenre = objRecordset.Fields("intID").Value
        End If

        'The DVD release date, if one was given.
        If txtDVDRelease.Text <> "" Then strDVDRelease = "#" & CDate(txtDVDRelease.Text).ToString("yyyy-MM-dd") & "#" Else strDVDRelease = "NULL"

        'Determine cover width and height.
        intCoverWidth = 0
        intCoverHeight = 0
        ' Cover dimensions are read only when a cover file name is set, which assumes picCover
        ' already holds that image; otherwise both stay 0.
        If OpenCoverFile.FileName <> "" Then
            intCoverWidth = picCover.Image.Width
            intCoverHeight = picCover.Image.Height
        End If

        'Determine the director id of the selected director.
        strSQL = "SELECT intID FROM tblDirectors WHERE nvcName = '" & SecureSQL(txtDirector.Text) & "'"
        ' One recordset object is reused for every query, so it is closed before each reopen.
        objRecordset.Close()
        objRecordset.Open(strSQL, objConnection)

        ' The photo download happens only when the director row is newly inserted here; a director
        ' found on the first lookup just takes its id.
        If objRecordset.EOF = True Then
            'Handles old versions where directors wasn't stored in tblDirectors.
            Dim strInsertDirectors As String = "INSERT INTO tblDirectors (nvcName, nvcUrl) VALUES ('" & SecureSQL(txtDirector.Text) & "', '" & SecureSQL(strDirectorUrl) & "')"

            objConnection.Execute(strInsertDirectors)

            strSQL = "SELECT intID FROM tblDirectors WHERE nvcName = '" & SecureSQL(txtDirector.Text) & "'"
            objRecordset.Close()
            objRecordset.Open(strSQL, objConnection)

            If objRecordset.EOF = True Then
                intDirector = 0
            Else
                intDirector = objRecordset.Fields("intID").Value

                If strDirectorUrl <> "" Then

                    lblStatus.Text = LocalizationString(10072)
                    Application.DoEvents()

                    Dim clsWebClient As New System.Net.WebClient
                    Dim strHTML As String = ""

                    ' Any download error leaves strHTML empty, so the photo step below is skipped,
                    ' as it is for a page without a headshot.
                    Try
                        Dim arrHTML As Byte() = clsWebClient.DownloadData(strDirectorUrl)

                        lblStatus.Text = LocalizationString(10073)
                        Application.DoEvents()

                        ' The downloaded bytes are decoded with the platform's default encoding
                        ' before the text search.
                        strHTML = System.Text.Encoding.Default.GetString(arrHTML)
                    Catch ex As Exception

                    End Try

                    If strHTML <> "" AndAlso InStr(strHTML, "<a name=""headshot") > 0 Then
                        Dim intStart, intEnd As Integer
                        Dim strImageUrl As String

                        ' InStr is 1-based: find the headshot anchor, then the first "src=" after
                        ' it, and add 5 to step past src and the opening quote. For example, src=
                        ' at 100 gives intStart 105, the URL's first character; intEnd is the next
                        ' double quote, and Mid takes intEnd - intStart characters.
                        intStart = InStr(InStr(strHTML, "<a name=""headshot"), strHTML, "src=") + 5
                        intEnd = InStr(intStart, strHTML, """")
                        strImageUrl = Mid(strHTML, intStart, intEnd - intStart)

                        ' Compares the last three characters, case-sensitively; for "a/b.jpg"
                        ' (length 7), Mid starts at 5 and yields "jpg".
                        If Mid(strImageUrl, Len(strImageUrl) - 2, 3) = "jpg" Then
                            lblStatus.Text = LocalizationString(10074)
                            Application.DoEvents()

                            ' The file name comes from the new director id, so each director maps
                            ' to Photos\Director<id>.jpg.
                            clsWebClient.DownloadFile(strImageUrl, strInstallPath & "Photos\Director" & intDirector & ".jpg")
                            ' The image is shown in picActor, and its width and height are then
                            ' read back for the database row.
                            picActor.Image = Image.FromStream(IO.File.OpenRead(strInstallPath & "Photos\Director" & intDirector & ".jpg"))

                            Dim intImageWidth, intImageHeight As Integer
                            Dim strUpdateDirector As String

                            intImageWidth = picActor.Image.Width
                            intImageHeight = picActor.Image.Height

                            ' Stores the local photo path, its source URL and its pixel size on
                            ' the director row just inserted.
                            strUpdateDirector = "UPDATE tblDirectors SET nvcImage = '" & SecureSQL(strInstallPath) & "Photos\Director" & intDirector & ".jpg', nvcImageUrl = '" & SecureSQL(strImageUrl) & "', intImageWidth = " & intImageWidth & ", intImageHeight = " & intImageHeight & " WHERE intID = " & intDirector

                            objConnection.Execute(strUpdateDirector)
                        End If
                    End If
                End If
            End If
        Else
            intDirector = objRecordset.Fields("intID").Value
        End If

        'Get the database id of the selected certification
        strSQL = "SELECT intID FROM tblCertifications WHERE nvcName = '" & SecureSQL(cmbMPAARating.Items(cmbMPAARating.SelectedIndex)) & "'"
        objRecordset.Close()
        objRecordset.Open(strSQL, objConnection)

        Dim intMPAARating As Integer

        If objRecordset.EOF = True Then
            Dim strInsertMPAARating As String = "INSERT INTO tblCertifications (nvcName) VALUES ('" & SecureSQL(cmbMPAARating.Items(cmbMPAARating.SelectedIndex)) & "')"

            objConnection.Execute(strInsertMPAARating)

            strSQL = "SELECT intID FROM tblCertifications WHERE nvcName = '" & SecureSQL(cmbMPAARating.Items(cmbMPAARating.SelectedIndex)) & "'"
            objRecordset.Close()
            objRecordset.Open(strSQL, objConnection)

            If objRecordset.EOF = True Then
                intMPAARating = 0
            Else
                intMPAARating = objRecordset.Fields("intID").Value
            End If
        Else
            intMPAARating = objRecordset.Fields("intID").Value
        End If

        'Determine the movie id the movie that is being edited.
        Dim intMovieId As Integer = aryEditMovieIds.Item(cmbMovies.SelectedIndex)

        'Set default values if fields where left blank.
        If txtProductionYear.Text = "" Then txtProductionYear.Text = "0000"
        ' Blank numeric fields are filled in the text boxes themselves, so the CInt calls below
        ' never see an empty string; "0000" converts to 0. Non-numeric text still makes CInt raise
        ' before the UPDATE runs.
        If txtRuntime.Text = "" Then txtRuntime.Text = "0"
        If txtRating.Text = "" Then txtRating.Text = "0"

        ' Booleans joined with & become "True" or "False" in the SQL text; integers go in
        ' unquoted, and strings go through SecureSQL inside single quotes.
        Dim strUpdateTitle As String
        ' Text fields are cut to 255 characters, except the description. The release date goes in
        ' as a #yyyy-MM-dd# Jet date literal or NULL.
        strUpdateTitle = "UPDATE tblTitles SET nvcLocalTitle = '" & SecureSQL(VB.Left(txtLocalTitle.Text, 255)) & "', nvcOriginalTitle = '" & SecureSQL(VB.Left(txtOriginalTitle.Text, 255)) & "', ntxDescription = '" & SecureSQL(txtDescription.Text) & "', nvcDirector = '" & SecureSQL(VB.Left(txtDirector.Text, 255)) & "', intDirector = " & intDirector & ", intProductionYear = " & CInt(txtProductionYear.Text) & ", datDVDRelease = " & strDVDRelease & ", intRating = " & CInt(txtRating.Text) & ", intRuntime = " & CInt(txtRuntime.Text) & ", intGenre = " & intGenre & ", nvcFolder = '" & SecureSQL(VB.Left(strFolder, 255)) & "', nvcCover = '" & SecureSQL(VB.Left(OpenCoverFile.FileName, 255)) & "', intCoverWidth = " & intCoverWidth & ", intCoverHeight = " & intCoverHeight & ", nvcUrl = '" & SecureSQL(VB.Left(txtUrl.Text, 255)) & "', nvcTrailerUrl = '" & SecureSQL(VB.Left(txtTrailerUrl.Text, 255)) & "', bitOnline = " & rbtOnline.Checked & ", intOfflineNumber = " & intDiscNumber & ", nvcTagLine = '" & SecureSQL(VB.Left(txtTagLine.Text, 255)) & "', bitWatched = " & chkWatched.Checked & ", intCertification = " & intMPAARating & ", nvcCertificationCause = '" & SecureSQL(VB.Left(txtMPAARatingCause.Text, 255)) & "' WHERE intId = " & intMovieId & ";"

        objConnection.Execute(strUpdateTitle)

        ' The connection is closed before the form refresh, which reloads the movie list
        ' separately.
        objConnection.Close()

        lblStatus.Text = LocalizationString(10075)

        ' The movie combo is refilled before the selection is cleared and the edit state is reset
        ' through the cancel handler.
        PopulateCmbMovies()

        cmbMovies.SelectedIndex = -1
        btnCancelEdit_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value stays inside a quoted SQL literal, and turns "|" into
    ''' "/"; for example, O'Brien|X becomes O''Brien/X. Having no As clause, it returns Object.
    ''' </summary>
    Private Function SecureSQL(ByVal strValue As String)
        SecureSQL = Replace(Replace(strValue, "'", "''"), "|", "/")
    End Function

    ''' <summary>
    ''' Selecting an actor copies the name into the text box and switches the button to its edit
    ''' caption; clearing the selection switches it back.
    ''' </summary>
    Private Sub lstActors_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstActors.SelectedIndexChanged
        btnAddEditActor.Text = LocalizationString(If(lstActors.SelectedIndex > -1, 10076, 10028))
        If lstActors.SelectedIndex > -1 Then
            txtActor.Text = lstActors.Items(lstActors.SelectedIndex)
        End If
    End Sub

    ''' <summary>
    ''' Edits the selected actor in place, or appends a new one when nothing is selected; an empty
    ''' name only shows a message.
    ''' </summary>
    Private Sub btnAddEditActor_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddEditActor.Click
        If Not Me.txtActor.Text = "" Then
            If lstActors.SelectedIndex > -1 Then
                ' The index is saved first, because clearing the selection on the next line loses
                ' it and also fires SelectedIndexChanged.
                Dim intTmp As Integer = lstActors.SelectedIndex

                lstActors.SelectedIndex = -1

                ' Editing replaces only the name, so the matching aryActorUrls entry is kept.
                lstActors.Items(intTmp) = txtActor.Text

                btnAddEditActor.Text = LocalizationString(10028)
            Else
                lstActors.Items.Add(txtActor.Text)

                ' Each new name gets an empty URL, so both lists keep the same length and order.
                aryActorUrls.Add("")
            End If

            txtActor.Text = ""
            lstActors.SelectedIndex = -1
        Else
            MsgBox(LocalizationString(10077))
        End If
    End Sub

    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        If lstActors.SelectedIndex > -1 Then
            ' The index is kept before the selection is cleared, so the name and its URL can be
            ' removed at the same position and the two lists stay aligned.
            Dim intTmp As Integer = lstActors.SelectedIndex

            txtActor.Text = ""
            lstActors.SelectedIndex = -1
            lstActors.Items.RemoveAt(intTmp)
            aryActorUrls.RemoveAt(intTmp)
        Else
            MsgBox(LocalizationString(10078))
        End If
    End Sub

    Private Sub AddMovie_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetLocalizationStrings()

        cmbLanguage.Items.Add("Danish")
        cmbLanguage.Items.Add("English")

        ' A culture whose English name contains "Denmark", such as "Danish (Denmark)", selects
        ' index 0, which is Danish in the order added above; any other culture selects English.
        If InStr(System.Globalization.CultureInfo.CurrentCulture.EnglishName, "Denmark") > 0 Then
            cmbLanguage.SelectedIndex = 0
        Else
            cmbLanguage.SelectedIndex = 1
        End If

        PopulateCmbMovies()
        PopulateCmbMPAARating()
        UpgradeDatabase()
    End Sub

End Class
