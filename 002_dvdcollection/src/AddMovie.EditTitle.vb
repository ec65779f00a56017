' Maintains the title records behind the add/edit movie form: PopulateCmbMovies fills cmbMovies
' and aryEditMovieIds side by side, so item i in the combo belongs to the id at index i. Picking a
' title loads its row into the edit fields and switches the form to update mode. CancelEdit
' returns the form to add mode. Deleting a title removes it, its actor links and any actors left
' unlinked, then reloads the list. The list has to be filled before any selection or delete,
' because both read ids by the combo's SelectedIndex.
Imports System.Data.OleDb
Imports System.IO
Imports System.Xml
Imports Microsoft.Win32

Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Gives each caption the string for a fixed numeric key. CancelEdit reuses keys 10004 and
    ''' 10022, so any change to those captions must be made in both places.
    ''' </summary>
    Private Sub SetLocalizationStrings()
        ' Set all  the strings according to the users language
        lblSearch.Text = LocalizationString(10000)
        cmbLanguage.Text = LocalizationString(10001)
        btnSearch.Text = LocalizationString(10002)
        lblEdit.Text = LocalizationString(10003)
        cmbMovies.Text = LocalizationString(10004)
        btnCancelEdit.Text = LocalizationString(10005)
        lblLocalTitle.Text = LocalizationString(10006)
        lblOriginalTitle.Text = LocalizationString(10007)
        lblProductionYear.Text = LocalizationString(10008)
        lblDVDRelease.Text = LocalizationString(10009)
        lblGenre.Text = LocalizationString(10010)
        lblRating.Text = LocalizationString(10011)
        lblUrl.Text = LocalizationString(10012)
        lblTrailerUrl.Text = LocalizationString(10013)
        lblRuntime.Text = LocalizationString(10014)
        lblDirector.Text = LocalizationString(10015)
        lblTagLine.Text = LocalizationString(10016)
        lblMPAARating.Text = LocalizationString(10017)
        lblMPAARatingCause.Text = LocalizationString(10018)
        lblDescription.Text = LocalizationString(10019)
        rbtOnline.Text = LocalizationString(10020)
        rbtOffline.Text = LocalizationString(10021)
        btnAddTitle.Text = LocalizationString(10022)
        btnDeleteTitle.Text = LocalizationString(10023)
        chkWatched.Text = LocalizationString(10024)
        btnImportCover.Text = LocalizationString(10025)
        btnSelectCover.Text = LocalizationString(10026)
        lblActors.Text = LocalizationString(10027)
        btnAddEditActor.Text = LocalizationString(10028)
        btnRemove.Text = LocalizationString(10029)

        Me.Text = LocalizationString(10032)
    End Sub

    ''' <summary>
    ''' Items are appended, not replaced, so a second call would list every rating twice. "Unrated"
    ''' comes first and is also the value used when a title has no certification.
    ''' </summary>
    Private Sub PopulateCmbMPAARating()
        cmbMPAARating.Items.Add("Unrated")
        cmbMPAARating.Items.Add("G")
        cmbMPAARating.Items.Add("PG")
        cmbMPAARating.Items.Add("PG-13")
        cmbMPAARating.Items.Add("R")
        cmbMPAARating.Items.Add("NC-17")
    End Sub

    ''' <summary>
    ''' Prefixes the entered PIN with a fixed string and takes the MD5 of its ASCII bytes. It then
    ''' Base64-encodes the hash behind a colon and compares the result with the stored PIN text. It
    ''' returns False when the ParentalControl section or the PIN node is missing; XmlDocument.Load
    ''' throws if ehshell.config cannot be found.
    ''' </summary>
    Public Function IsPinCorrect(ByVal strPin As String) As Boolean
        'Generate the MD5 of the created PIN
        Dim strConcatedPin As String
        Dim md5Hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
        Dim strMD5Pin, strOldMD5Pin As String
        'first concat the Media Center guid to your md5 hash, the only purpose of this is to
        'protect your PIN in the even the hash leaks out.
        strConcatedPin = "07211960" & strPin

        ' Encoding.ASCII turns any non-ASCII character into "?", so two PINs that differ only in
        ' such characters give the same hash.
        Dim hash() As Byte = md5Hasher.ComputeHash(System.Text.Encoding.ASCII.GetBytes(strConcatedPin))
        ' The leading colon is part of the text being matched, and the comparison below is exact
        ' and case-sensitive.
        strMD5Pin = ":" & System.Convert.ToBase64String(hash)

        'Get the MD5 of the user level PIN in the Media Center config file
        'This assumes that you have already set the pin once using Media Center
        Dim xdConfig As New XmlDocument
        xdConfig.Load(Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\eHome\ehshell.config")
        Dim xnPinNode As XmlNode = xdConfig.SelectSingleNode("/eHomeConfig/ParentalControl")
        If Not (xnPinNode Is Nothing) Then
            ' "//PIN" is an absolute XPath, so it finds the first PIN element anywhere in the
            ' file, not only one under ParentalControl.
            Dim xnPin As XmlNode = xnPinNode.SelectSingleNode("//PIN")
            If Not (xnPin Is Nothing) Then
                strOldMD5Pin = xnPin.InnerText
                If (strMD5Pin = strOldMD5Pin) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Both lists are cleared and refilled together, keeping them the same length and order. Titles
    ''' arrive sorted by local title, so a combo index maps straight to an id.
    ''' </summary>
    Private Sub PopulateCmbMovies()
        aryEditMovieIds.Clear()
        cmbMovies.Items.Clear()

        ' Connect to Db
        Dim cnDvdCollection As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
        cnDvdCollection.Open()

        Dim cmdTitles As OleDbCommand
        cmdTitles = cnDvdCollection.CreateCommand()
        cmdTitles.CommandText = "SELECT intId, nvcLocalTitle FROM tblTitles ORDER BY nvcLocalTitle;"

        Dim rdrTitles As OleDbDataReader
        rdrTitles = cmdTitles.ExecuteReader()

        While rdrTitles.Read()
            Dim intMovieId As Integer = rdrTitles.GetInt32(0)
            Dim strMovieTitle As String = rdrTitles.GetString(1)

            aryEditMovieIds.Add(intMovieId)
            cmbMovies.Items.Add(strMovieTitle)
        End While

        rdrTitles.Close()
        cnDvdCollection.Close()
    End Sub

    ''' <summary>
    ''' Reads InstallPath under HKLM\Software\My DVD Collection and returns "" when the value is
    ''' absent. If either key is absent, OpenSubKey returns Nothing and the next call throws a
    ''' NullReferenceException.
    ''' </summary>
    Public Function GetInstallPath() As Object
        Dim regKey, regSubKey As RegistryKey
        regKey = Registry.LocalMachine
        regSubKey = regKey.OpenSubKey("Software")
        regSubKey = regSubKey.OpenSubKey("My DVD Collection")
        Return regSubKey.GetValue("InstallPath", "")
    End Function

    ''' <summary>
    ''' SelectedIndex is -1 when CancelEdit clears the selection; that case is skipped, so resetting
    ''' the form does not reload a title.
    ''' </summary>
    Private Sub cmbMovies_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbMovies.SelectedIndexChanged
        If (cmbMovies.SelectedIndex > -1) Then
            btnCancelEdit.Enabled = True
            btnDeleteTitle.Visible = True
            btnAddTitle.Text = "Update title"

            lstResults.Items.Clear()
            txtSearch.Text = ""

            ' The id comes from the parallel list, so this relies on PopulateCmbMovies having
            ' filled both lists in the same order.
            Dim intMovieId As Integer = CInt(aryEditMovieIds(cmbMovies.SelectedIndex))

            ' Connect to Db
            Dim cnDvdCollection As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
            cnDvdCollection.Open()

            Dim cmdTitles As OleDbCommand
            cmdTitles = cnDvdCollection.CreateCommand()
            ' The genre and certification joins are inner joins written in the WHERE clause. A
            ' title whose genre or certification id has no matching row returns nothing, Read is
            ' False, and every field keeps its previous value.
            cmdTitles.CommandText = "SELECT tblTitles.nvcLocalTitle, tblTitles.nvcOriginalTitle, tblTitles.ntxDescription, tblTitles.nvcDirector, tblTitles.intProductionYear, tblTitles.datDVDRelease, tblTitles.intRating, tblTitles.intRuntime, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, tblTitles.bitOnline, tblGenres.nvcName, tblTitles.intOfflineNumber, tblTitles.nvcFolder, tblTitles.nvcTagLine, tblTitles.nvcUrl, tblTitles.bitWatched, tblTitles.nvcTrailerUrl, tblCertifications.nvcName, tblTitles.nvcCertificationCause FROM tblTitles, tblGenres, tblCertifications WHERE tblCertifications.intId = tblTitles.intCertification AND tblGenres.intId = tblTitles.intGenre AND tblTitles.intId = " & CStr(intMovieId) & ";"

            Dim rdrTitles As OleDbDataReader
            rdrTitles = cmdTitles.ExecuteReader()

            If (rdrTitles.Read()) Then
                If (Not rdrTitles.IsDBNull(0)) Then
                    txtLocalTitle.Text = rdrTitles.GetString(0)
                Else
                    txtLocalTitle.Text = ""
                End If
                If (Not rdrTitles.IsDBNull(1)) Then
                    txtOriginalTitle.Text = rdrTitles.GetString(1)
                Else
                    txtOriginalTitle.Text = ""
                End If
                If (Not rdrTitles.IsDBNull(2)) Then
                    txtDescription.Text = rdrTitles.GetString(2)
                Else
                    txtDescription.Text = ""
                End If
                If (Not rdrTitles.IsDBNull(3)) Then
                    txtDirector.Text = rdrTitles.GetString(3)
                Else
                    txtDirector.Text = ""
                End If

                ' Production year, rating, runtime, online flag, offline number and watched flag
                ' are read without a null check, so a null in any of them throws here.
                txtProductionYear.Text = CStr(rdrTitles.GetInt32(4))

                If (Not rdrTitles.IsDBNull(5)) Then
                    ' CStr formats the date with the current culture, so the text shown depends on
                    ' the machine's regional settings.
                    txtDVDRelease.Text = CStr(rdrTitles.GetDateTime(5))
                Else
                    txtDVDRelease.Text = ""
                End If

                txtRating.Text = CStr(rdrTitles.GetInt32(6))
                txtRuntime.Text = CStr(rdrTitles.GetInt32(7))
                ' A cover is shown only when the stored path is non-empty and the file exists. In
                ' the other branches the picture is cleared, but OpenCoverFile.FileName keeps
                ' whatever it held before.
                If (Not rdrTitles.IsDBNull(8)) Then
                    If (rdrTitles.GetString(8) <> "") Then
                        If (IO.File.Exists(rdrTitles.GetString(8))) Then
                            OpenCoverFile.FileName = rdrTitles.GetString(8)
                            ' The image keeps the cover file open for as long as it is in use.
                            picCover.Image = Image.FromStream(IO.File.OpenRead(OpenCoverFile.FileName))
                        Else
                            picCover.Image = Nothing
                        End If
                    Else
                        picCover.Image = Nothing
                    End If
                Else
                    picCover.Image = Nothing
                End If

                ' Online/Offline copy
                If (rdrTitles.GetBoolean(11)) Then
                    rbtOnline.Checked = True
                    rbtOffline.Checked = False
                Else
                    rbtOnline.Checked = False
                    rbtOffline.Checked = True
                End If

                If (Not rdrTitles.IsDBNull(12)) Then
                    txtGenre.Text = rdrTitles.GetString(12)
                Else
                    txtGenre.Text = ""
                End If

                ' Kept in a form field rather than a control; CancelEdit sets it back to 0.
                intOfflineDiscNumber = rdrTitles.GetInt32(13)

                If (Not rdrTitles.IsDBNull(14)) Then
                    If (rdrTitles.GetString(14) <> "") Then
                        ' A stored folder that no longer exists is treated like an empty one,
                        ' leaving SelectedPath blank.
                        If (IO.Directory.Exists(rdrTitles.GetString(14))) Then
                            SelectVideoFolder.SelectedPath = rdrTitles.GetString(14)
                        Else
                            SelectVideoFolder.SelectedPath = ""
                        End If
                    Else
                        SelectVideoFolder.SelectedPath = ""
                    End If
                Else
                    SelectVideoFolder.SelectedPath = ""
                End If

                If (Not rdrTitles.IsDBNull(15)) Then
                    txtTagLine.Text = rdrTitles.GetString(15)
                Else
                    txtTagLine.Text = ""
                End If

                If (Not rdrTitles.IsDBNull(16)) Then
                    txtUrl.Text = rdrTitles.GetString(16)
                Else
                    txtUrl.Text = ""
                End If

                chkWatched.Checked = rdrTitles.GetBoolean(17)

                If (Not rdrTitles.IsDBNull(18)) Then
                    txtTrailerUrl.Text = rdrTitles.GetString(18)
                Else
                    txtTrailerUrl.Text = ""
                End If

                If (Not rdrTitles.IsDBNull(19)) Then
                    ' The combo text is reset before SetMPAARating so the previous title's rating
                    ' does not linger. A null certification is shown as "Unrated".
                    cmbMPAARating.ResetText()
                    SetMPAARating(rdrTitles.GetString(19))
                Else
                    cmbMPAARating.ResetText()
                    SetMPAARating("Unrated")
                End If

                If (Not rdrTitles.IsDBNull(20)) Then
                    txtMPAARatingCause.Text = rdrTitles.GetString(20)
                Else
                    txtMPAARatingCause.Text = ""
                End If
            End If

            rdrTitles.Close()
            cnDvdCollection.Close()
        End If
    End Sub

    ''' <summary>
    ''' Empties every edit field and the actor list, and puts the buttons back into add mode.
    ''' Passing False keeps the current picture and its cover file name, so a cover picked before
    ''' cancelling stays in place.
    ''' </summary>
    Private Sub CancelEdit(Optional ByVal bolClearCover As Boolean = True)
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

        ' The director URL and actor URLs are cleared together with lstActors so no actor data
        ' carries over to the next title.
        strDirectorUrl = ""
        aryActorUrls.Clear()
        lstActors.Items.Clear()
        If (bolClearCover) Then
            picCover.Image = Nothing
            OpenCoverFile.FileName = Nothing
        End If
        ' Setting the index to -1 raises SelectedIndexChanged, which ignores -1. The prompt text
        ' is set after this so that clearing the selection does not wipe it.
        cmbMovies.SelectedIndex = -1
        intOfflineDiscNumber = 0
        cmbMovies.Text = LocalizationString(10004)
        btnCancelEdit.Enabled = False
        btnDeleteTitle.Visible = False
        btnAddTitle.Text = LocalizationString(10022)
    End Sub

    Private Sub btnCancelEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelEdit.Click
        CancelEdit(True)
    End Sub

    ''' <summary>
    ''' Asks for confirmation, putting the selected title into the message in place of "%1". It then
    ''' deletes the title row, its actor links, and every actor no longer linked to any title. Link
    ''' rows must go before the orphan sweep, or the deleted title's actors would still count as in
    ''' use.
    ''' </summary>
    Private Sub btnDeleteTitle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteTitle.Click
        If (MsgBox(Replace(LocalizationString(10079), "%1", cmbMovies.Items(cmbMovies.SelectedIndex)), MsgBoxStyle.YesNo, "Delete title?") = MsgBoxResult.Yes) Then
            Dim cnDvdCollection As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
            cnDvdCollection.Open()

            Dim cmdTitles As OleDbCommand
            cmdTitles = cnDvdCollection.CreateCommand()

            ' The id is read from SelectedIndex before PopulateCmbMovies clears the lists, which
            ' is why the reload only happens after all three deletes.
            cmdTitles.CommandText = "DELETE FROM tblTitles WHERE intId = " & aryEditMovieIds(cmbMovies.SelectedIndex)
            cmdTitles.ExecuteNonQuery()

            cmdTitles.CommandText = "DELETE FROM tblTitleActor WHERE intTitle = " & aryEditMovieIds(cmbMovies.SelectedIndex)
            cmdTitles.ExecuteNonQuery()

            cmdTitles.CommandText = "DELETE FROM tblActors WHERE intId NOT IN (SELECT DISTINCT intActor FROM tblTitleActor)"
            cmdTitles.ExecuteNonQuery()

            cnDvdCollection.Close()

            lblStatus.Text = LocalizationString(10080)
            PopulateCmbMovies()
            ' The cancel handler is called directly with no sender, which runs CancelEdit(True)
            ' and also clears the cover.
            btnCancelEdit_Click(Nothing, Nothing)
        End If
    End Sub

End Class
