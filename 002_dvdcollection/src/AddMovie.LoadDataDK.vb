' Fills the add-movie form from a Danish DVD listing page for the chosen search result, then saves
' the entered title. LoadDataDK downloads the listing and cuts each field out by searching for
' fixed text markers. If the listing links to another page, it also reads runtime, rating,
' director and cast from that page, and looks for a trailer address through a trailers page and a
' redirect page. Actor names go into lstActors and their addresses into aryActorUrls, in the same
' order. StripeString and StripeMultilineString clean each value before it reaches a text box.
' btnAddTitle_Click writes the cover image and calls AddTitle or UpdateTitle, depending on whether
' cmbMovies has a selection.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web

Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

    Private Sub LoadDataDK()
        ' i counts cast links read in the loop below and starts at 0 because it is a fresh local
        ' on each call.
        Dim i, intMovieYear, intRating, intRuntime, inttemp, intPos As Integer
        Dim strPreLocalTitle As String
        Dim strOriginalTitle As String
        Dim strDVDRelease, strGenre, strRating As String
        Dim strDescription, strMoreInfo As String
        Dim strDirector, strTrailerUrl, strMPAARating, strMPAARatingCause As String


        ' lstResults and aryMovieIds share an index, so the selected row chooses the id placed in
        ' the listing address.
        If lstResults.SelectedIndex > -1 Then

            ' Both lists are cleared together so that entry n of lstActors and entry n of
            ' aryActorUrls stay the same actor.
            lstActors.Items.Clear()
            aryActorUrls.Clear()

            lblStatus.Text = LocalizationString(10061)
            ' The downloads are synchronous, so DoEvents lets the status label repaint before the
            ' UI thread blocks.
            Application.DoEvents()

            ' One WebClient serves the listing page, the linked page, the trailers page and the
            ' redirect page in turn.
            Dim objClient As New WebClient
            Dim strHtml As String = ""
            Try
                Dim varAsciiBuffer As Byte() = objClient.DownloadData("http://www.dvd-venner.dk/filminfo/film_fakta.asp?dvd_id=" & aryMovieIds(lstResults.SelectedIndex))
                lblStatus.Text = LocalizationString(10059)
                Application.DoEvents()
                ' Encoding.Default decodes the bytes with the system's default code page.
                strHtml = System.Text.Encoding.Default.GetString(varAsciiBuffer)
            Catch ex As Exception
                ' A failed download leaves strHtml empty, so the parse below is skipped and the
                ' form keeps its current values.
                MsgBox(LocalizationString(10131))
            End Try

            If strHtml <> "" Then

                ' Each field is found by locating a label and then a marker after it. If a label
                ' is missing, InStr returns 0, and InStr with a start of 0 throws. If a closing
                ' marker is missing, Mid gets a negative length and throws. Either way control
                ' jumps to the handler at the end, and no text box is assigned, because all of
                ' them are filled only after parsing succeeds.
                Try
                    ' +3 steps over the 3 characters of "<b>", so the title starts right after the
                    ' tag.
                    inttemp = InStr(InStr(strHtml, "Dansk titel:"), strHtml, "<b>") + 3
                    intPos = InStr(inttemp, strHtml, "</b>")
                    strPreLocalTitle = Mid(strHtml, inttemp, intPos - inttemp)

                    inttemp = InStr(InStr(strHtml, "Engelsk titel:"), strHtml, "<p class=") + 14
                    intPos = InStr(inttemp, strHtml, "</td>")
                    strOriginalTitle = Mid(strHtml, inttemp, intPos - inttemp)

                    inttemp = InStr(InStr(strHtml, "Produceret:"), strHtml, "<p class=") + 14
                    intPos = InStr(inttemp, strHtml, "<font")
                    ' strMoreInfo is reused here as scratch space for the year text before it
                    ' later holds the link.
                    strMoreInfo = Mid(strHtml, inttemp, intPos - inttemp)

                    Try
                        ' Year text that isn't a whole number becomes 0 rather than ending the
                        ' parse.
                        intMovieYear = CInt(strMoreInfo)
                    Catch ex As Exception
                        intMovieYear = 0
                    End Try

                    ' The marker is 18 characters long, so +20 starts two characters past its end.
                    ' The Genre search below uses +18, which starts exactly at its end.
                    inttemp = InStr(InStr(strHtml, "DVD release:"), strHtml, "bgcolor=""#E9E9E9"">") + 20
                    intPos = InStr(inttemp, strHtml, "</td>")
                    strDVDRelease = Mid(strHtml, inttemp, intPos - inttemp)
                    strDVDRelease = Trim(strDVDRelease)
                    If strDVDRelease = "n/a" Then
                        strDVDRelease = ""
                    End If
                    ' Only the text before the first space is kept. "n/a" has already been blanked
                    ' so that it is not stored.
                    strDVDRelease = Split(strDVDRelease, " ")(0)

                    inttemp = InStr(InStr(strHtml, "Genre:"), strHtml, "bgcolor=""#E9E9E9"">") + 18
                    intPos = InStr(inttemp, strHtml, "<font")
                    strGenre = Mid(strHtml, inttemp, intPos - inttemp)

                    ' When the page contains the "(0  medlemmer har" marker, no image name is read
                    ' and the rating text is set to "-1".
                    If Not (InStr(strHtml, "(0  medlemmer har") > 0) Then
                        inttemp = InStr(InStr(strHtml, "Rating:"), strHtml, "src=") + 21
                        intPos = InStr(inttemp, strHtml, ".gif")
                        ' The rating is the text between the fixed offset after "src=" and ".gif".
                        strRating = Mid(strHtml, inttemp, intPos - inttemp)
                    Else
                        strRating = "-1"
                    End If

                    Try
                        ' The parsed value is doubled. For example, "4" gives 8. Text that can't
                        ' be parsed gives -1.
                        intRating = CInt(CDbl(strRating) * 2)
                    Catch ex As Exception
                        intRating = -1
                    End Try

                    inttemp = InStr(InStr(strHtml, "Mere info:"), strHtml, "<p class") + 14
                    intPos = InStr(inttemp, strHtml, "</td>")
                    strMoreInfo = Mid(strHtml, inttemp, intPos - inttemp)
                    If InStr(strMoreInfo, "http://") > 0 Then
                        ' +9 skips `<a href="`, and the address runs to the next quote. inttemp
                        ' keeps its place in the page for the description below.
                        Dim intLinkStart As Integer = InStr(strMoreInfo, "<a href") + 9
                        intPos = InStr(intLinkStart, strMoreInfo, """")
                        strMoreInfo = Mid(strMoreInfo, intLinkStart, intPos - intLinkStart)
                    Else
                        strMoreInfo = ""
                    End If

                    ' The search restarts from inttemp, which still points into the "Mere info:"
                    ' cell, so it finds the description block that follows it.
                    inttemp = InStr(inttemp, strHtml, "border-bottom: 1 dotted #91ACC6") + 51
                    intPos = InStr(inttemp, strHtml, "</td>")
                    strDescription = Mid(strHtml, inttemp, intPos - inttemp)
                    ' A description that contains "FFFFFF" is discarded.
                    If InStr(strDescription, "FFFFFF") > 0 Then
                        strDescription = ""
                    End If


                    If InStr(strDescription, ":<BR>") > 0 Then
                        ' The text is cut before the last "<BR>" that comes ahead of the first
                        ' ":<BR>", which drops the line ending in a colon and everything after it.
                        strDescription = Mid(strDescription, 1, InStrRev(strDescription, "<BR>", InStr(strDescription, ":<BR>")) - 1)
                    End If

                    ' These defaults are what the form shows when there is no linked page or the
                    ' linked page lacks a field.
                    intRuntime = 0
                    strDirector = ""
                    strTrailerUrl = ""
                    strMPAARating = "Unrated"
                    strMPAARatingCause = ""

                    'Web-site from the listing
                    If (strMoreInfo <> "") Then
                        lblStatus.Text = LocalizationString(10060)
                        Application.DoEvents()

                        Dim strIMDBHtml As String = ""
                        Try
                            ' If this download fails, strIMDBHtml stays empty and every field from
                            ' the linked page keeps its default.
                            Dim varAsciiBuffer As Byte() = objClient.DownloadData(strMoreInfo)
                            lblStatus.Text = LocalizationString(10062)
                            Application.DoEvents()
                            strIMDBHtml = System.Text.Encoding.Default.GetString(varAsciiBuffer)
                        Catch ex As Exception
                        End Try

                        If strIMDBHtml <> "" Then
                            ' Runtime digits are read backwards from the character before "min".
                            ' For "Runtime: 120 min", intPos lands on the space. The loop then
                            ' collects 0, 2 and 1 and stops at the next space, giving "120". For
                            ' "120min", the 0 sits in the skipped slot, giving 12. If no "min"
                            ' follows, intPos is -1, Mid throws, and the whole parse aborts.
                            inttemp = InStr(strIMDBHtml, "Runtime:") + 13
                            intPos = InStr(inttemp, strIMDBHtml, "min") - 1
                            Dim strruntime As String = Mid(strIMDBHtml, inttemp, intPos - inttemp)
                            Dim tempRuntime As String = ""
                            Dim runtimeNumPos As Integer
                            Dim notruntimeNum As Boolean
                            notruntimeNum = False
                            runtimeNumPos = 1
                            ' The loop reads at most 99 characters backwards.
                            While Not notruntimeNum And runtimeNumPos < 100
                                If IsNumeric(Mid(strIMDBHtml, intPos - runtimeNumPos, 1)) Then
                                    tempRuntime = Mid(strIMDBHtml, intPos - runtimeNumPos, 1) & tempRuntime
                                Else
                                    notruntimeNum = True
                                End If
                                runtimeNumPos = runtimeNumPos + 1
                            End While

                            ' An empty digit string is not numeric, so intRuntime stays 0.
                            If IsNumeric(tempRuntime) Then
                                intRuntime = CInt(tempRuntime)
                            End If

                            If InStr(strIMDBHtml, "/mpaa") > 0 Then
                                If InStr(InStr(strIMDBHtml, "/mpaa"), strIMDBHtml, "Rated ") > 0 Then
                                    ' The cause text runs from one character past the "</b>" after
                                    ' "/mpaa" up to the next "<br>".
                                    inttemp = InStr(InStr(strIMDBHtml, "/mpaa"), strIMDBHtml, "</b>") + 5
                                    intPos = InStr(inttemp, strIMDBHtml, "<br>")
                                    strMPAARatingCause = Mid(strIMDBHtml, inttemp, intPos - inttemp)

                                    If strMPAARatingCause <> "" Then
                                        ' The rating is the word after "Rated ". For example,
                                        ' "Rated R for violence" gives "R", and "Rated PG" with no
                                        ' following space runs to the end and gives "PG".
                                        inttemp = InStr(strMPAARatingCause, "Rated") + 6
                                        intPos = InStr(inttemp, strMPAARatingCause, " ")
                                        If intPos = 0 Then intPos = Len(strMPAARatingCause) + 1
                                        strMPAARating = Mid(strMPAARatingCause, inttemp, intPos - inttemp)
                                    End If
                                End If
                            End If

                            ' If the first search gave none of the five accepted ratings, the
                            ' value is taken instead from the certificates link, up to its next
                            ' "&".
                            If strMPAARating <> "G" And strMPAARating <> "PG" And strMPAARating <> "PG-13" And strMPAARating <> "R" And strMPAARating <> "NC-17" Then
                                If InStr(strIMDBHtml, "List?certificates=USA") > 0 Then
                                    inttemp = InStr(strIMDBHtml, "List?certificates=USA") + 22
                                    intPos = InStr(inttemp, strIMDBHtml, "&")
                                    strMPAARating = Mid(strIMDBHtml, inttemp, intPos - inttemp)
                                End If
                            End If

                            ' Anything still outside G, PG, PG-13, R and NC-17 is stored as
                            ' "Unrated".
                            If strMPAARating <> "G" And strMPAARating <> "PG" And strMPAARating <> "PG-13" And strMPAARating <> "R" And strMPAARating <> "NC-17" Then
                                strMPAARating = "Unrated"
                            End If

                            Dim intIMDBId As Integer

                            ' The numeric id after "?" rebuilds the title address with its seven
                            ' digits. A non-numeric id throws and aborts the parse.
                            If InStr(strMoreInfo, "?") > 0 Then
                                intIMDBId = CInt(Mid(strMoreInfo, InStr(strMoreInfo, "?") + 1))
                                strMoreInfo = "http://www.imdb.com/title/tt" & intIMDBId.ToString("0000000")
                            End If

                            Dim strVideoDetectiveHtml As String
                            strVideoDetectiveHtml = ""
                            Try
                                ' The trailers page is requested under strMoreInfo, which may have
                                ' just been rebuilt as a title address.
                                Dim varAsciiBuffer As Byte() = objClient.DownloadData(strMoreInfo & "/trailers")
                                lblStatus.Text = LocalizationString(10063)
                                Application.DoEvents()
                                strVideoDetectiveHtml = System.Text.Encoding.Default.GetString(varAsciiBuffer)
                            Catch ex As Exception
                            End Try

                            If strVideoDetectiveHtml <> "" Then
                                If InStr(strVideoDetectiveHtml, "http://videodetective.com/home.asp?PublishedID=") > 0 Then
                                    inttemp = InStr(strVideoDetectiveHtml, "http://videodetective.com/home.asp?PublishedID=")
                                    intPos = InStr(inttemp, strVideoDetectiveHtml, """")
                                    Dim tempTrailerUrl As String
                                    tempTrailerUrl = Mid(strVideoDetectiveHtml, inttemp, intPos - inttemp)

                                    Dim tempTrailerRedirectUrl As String
                                    inttemp = InStr(tempTrailerUrl, "=") + 1
                                    Dim intVideoDetectiveId As Integer
                                    ' The id after "=" in the found link is converted to an
                                    ' integer and placed in the redirect address. Text that isn't
                                    ' numeric throws and aborts the parse.
                                    intVideoDetectiveId = CInt(Mid(tempTrailerUrl, inttemp))
                                    tempTrailerRedirectUrl = "http://www.videodetective.net/videoad/adredir.asp?publishedid=" & intVideoDetectiveId

                                    Dim strVideoDetectiveTrailerHtml As String
                                    strVideoDetectiveTrailerHtml = ""
                                    Try
                                        Dim varAsciiBuffer As Byte() = objClient.DownloadData(tempTrailerRedirectUrl)
                                        strVideoDetectiveTrailerHtml = System.Text.Encoding.Default.GetString(varAsciiBuffer)
                                    Catch ex As Exception
                                    End Try

                                    If strVideoDetectiveTrailerHtml <> "" Then
                                        If InStr(strVideoDetectiveTrailerHtml, "<REF HREF=""http://") > 0 Then
                                            inttemp = InStr(strVideoDetectiveTrailerHtml, "<REF HREF=""http://") + 11
                                            intPos = InStr(inttemp, strVideoDetectiveTrailerHtml, """")
                                            strTrailerUrl = Mid(strVideoDetectiveTrailerHtml, inttemp, intPos - inttemp)
                                        End If
                                    End If
                                End If

                            End If


                            If InStr(strIMDBHtml, "Directed by") > 0 Then
                                ' The director's name is the text between the ">" that closes the
                                ' first "/name" link after "Directed by" and the next "<".
                                inttemp = InStr(InStr(InStr(strIMDBHtml, "Directed by"), strIMDBHtml, "<a href=""/name") + 1, strIMDBHtml, ">") + 1
                                intPos = InStr(inttemp, strIMDBHtml, "<")
                                strDirector = Mid(strIMDBHtml, inttemp, intPos - inttemp)

                                ' +9 skips `<a href="`, and the -2 drops the two characters before
                                ' ">". The link is stored in the form-level strDirectorUrl.
                                inttemp = InStr(InStr(strIMDBHtml, "Directed by"), strIMDBHtml, "<a href=") + 9
                                intPos = InStr(inttemp, strIMDBHtml, ">") - 2
                                strDirectorUrl = "http://www.imdb.com" & Mid(strIMDBHtml, inttemp, intPos - inttemp)
                            Else
                                strDirector = ""
                                strDirectorUrl = ""
                            End If

                            Dim intTempPos As Integer
                            intTempPos = 0

                            Dim boolMoreActors As Boolean
                            boolMoreActors = False

                            ' Headings are tried in this order. Positions found in the lowercased
                            ' copy are used on the original, because lowercasing keeps each
                            ' character's position. If no heading is found, intTempPos stays 0,
                            ' and the InStr below throws.
                            If InStr(LCase(strIMDBHtml), "cast overview") > 0 Then
                                intTempPos = InStr(LCase(strIMDBHtml), "cast overview")
                            ElseIf InStr(LCase(strIMDBHtml), "credited cast") > 0 Then
                                intTempPos = InStr(LCase(strIMDBHtml), "credited cast")
                            ElseIf InStr(LCase(strIMDBHtml), "cast:") > 0 Then
                                intTempPos = InStr(LCase(strIMDBHtml), "cast:")
                            End If

                            ' Each pass takes the next link after intTempPos. The loop ends at a
                            ' link whose text is "(more)" or after 100 links.
                            While (boolMoreActors = False And i < 100)
                                inttemp = InStr(InStr(intTempPos, strIMDBHtml, "<a href=") + 1, strIMDBHtml, ">") + 1
                                intPos = InStr(inttemp, strIMDBHtml, "<")
                                Dim strActorName As String
                                strActorName = Mid(strIMDBHtml, inttemp, intPos - inttemp)
                                strActorName = StripeString(strActorName)

                                inttemp = InStr(intTempPos, strIMDBHtml, "<a href=") + 9
                                intPos = InStr(inttemp, strIMDBHtml, ">") - 2
                                Dim strActorUrl As String
                                strActorUrl = Mid(strIMDBHtml, inttemp, intPos - inttemp)

                                If strActorName <> "(more)" Then
                                    aryActorUrls.Add("http://www.imdb.com" & strActorUrl)
                                    lstActors.Items.Add(strActorName)
                                Else
                                    boolMoreActors = True
                                End If

                                ' intTempPos moves just past the current link's "<a href=", so the
                                ' next pass finds the following link.
                                intTempPos = intPos
                                i = i + 1

                            End While
                        End If

                    End If

                    ' The fields are assigned only here, after every parse step has succeeded.
                    txtLocalTitle.Text = StripeString(strPreLocalTitle)
                    txtOriginalTitle.Text = StripeString(strOriginalTitle)
                    txtProductionYear.Text = CStr(intMovieYear)
                    txtDVDRelease.Text = StripeString(strDVDRelease)
                    txtGenre.Text = StripeString(strGenre)
                    txtRating.Text = CStr(intRating)
                    txtUrl.Text = StripeString(strMoreInfo)
                    txtTrailerUrl.Text = StripeString(strTrailerUrl)
                    txtRuntime.Text = CStr(intRuntime)
                    txtDescription.Text = StripeMultilineString(strDescription)
                    txtTagLine.Text = ""
                    txtDirector.Text = StripeString(strDirector)
                    ' The combo text is reset before SetMPAARating so that a value from an earlier
                    ' load does not remain.
                    cmbMPAARating.ResetText()
                    SetMPAARating(strMPAARating)
                    txtMPAARatingCause.Text = StripeString(strMPAARatingCause)

                    lblStatus.Text = LocalizationString(10057)

                Catch ex As Exception
                    MsgBox(LocalizationString(10056) & ex.Message)
                End Try
            End If

        Else
            ' Loading runs only when a search result is selected.
            MsgBox(LocalizationString(10058))
        End If

    End Sub

    Function StripeString(ByVal strInputString As String) As String
        ' The function decodes HTML entities, removes CR-LF pairs and trims. For example, "Tom
        ' &amp; Jerry" plus CR-LF and a space becomes "Tom & Jerry". A lone LF is not removed.
        StripeString = Trim(Replace(HttpUtility.HtmlDecode(strInputString), vbCrLf, ""))
    End Function

    Function StripeMultilineString(ByVal strInputString As String) As String
        ' Every CR and LF from the page is removed first. Only then do "<br>" and "<BR>" become
        ' CR-LF, so the page's own line breaks don't double them. For example, "A<BR>B" plus LF
        ' becomes "A", CR-LF, "B". Mixed-case tags such as "<Br>" are left unchanged.
        StripeMultilineString = Trim(Replace(Replace(Replace(Replace(HttpUtility.HtmlDecode(strInputString), vbCr, ""), vbLf, ""), "<br>", vbCrLf), "<BR>", vbCrLf))
    End Function

    ''' <summary>
    ''' When cmbMovies has no selection, a new title is added. Otherwise the selected title is
    ''' updated. Both paths need a local title and branch on the online or offline choice.
    ''' </summary>
    Private Sub btnAddTitle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddTitle.Click

        If cmbMovies.SelectedIndex = -1 Then
            If (txtLocalTitle.Text <> "") Then
                If (rbtOnline.Checked = True) Then
                    Dim strCoverPath As String
                    strCoverPath = OpenCoverFile.FileName
                    If strCoverPath <> "" Then
                        ' Keeps the folder part, including the trailing separator, so the folder
                        ' browser opens where the cover was picked.
                        strCoverPath = Mid(OpenCoverFile.FileName, 1, InStrRev(OpenCoverFile.FileName, Path.DirectorySeparatorChar))
                    End If

                    SelectVideoFolder.SelectedPath = strCoverPath
                    If (SelectVideoFolder.ShowDialog() = DialogResult.OK) Then
                        ' The cover is written only when picCover holds an image.
                        If Not picCover.Image Is Nothing Then
                            If (File.Exists(SelectVideoFolder.SelectedPath & "\folder.jpg") = True) Then
                                ' OK overwrites folder.jpg with the imported cover, and Cancel
                                ' keeps the existing file. Either way OpenCoverFile.FileName then
                                ' points at folder.jpg.
                                If MsgBox("There is already a folder.jpg file location in the selected folder. Click OK to overwrite the folder.jpg with the imported cover. Click Cancel to use the already located folder.jpg", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                                    Using objCoverFile As Stream = File.Create(SelectVideoFolder.SelectedPath & "\folder.jpg")
                                        picCover.Image.Save(objCoverFile, System.Drawing.Imaging.ImageFormat.Jpeg)
                                    End Using
                                End If
                            Else
                                Using objCoverFile As Stream = File.Create(SelectVideoFolder.SelectedPath & "\folder.jpg")
                                    picCover.Image.Save(objCoverFile, System.Drawing.Imaging.ImageFormat.Jpeg)
                                End Using
                            End If
                            OpenCoverFile.FileName = SelectVideoFolder.SelectedPath & "\folder.jpg"
                        End If

                        ' Online titles are added with the chosen folder and disc number 0.
                        AddTitle(SelectVideoFolder.SelectedPath, 0)
                    End If
                ElseIf (rbtOffline.Checked = True) Then
                    Dim strOfflineDiscNumber As String
                    strOfflineDiscNumber = InputBox(LocalizationString(10064), LocalizationString(10065), 0)
                    ' A numeric entry such as "2.5" passes this check, and CInt then rounds it to
                    ' 2.
                    If IsNumeric(strOfflineDiscNumber) Then
                        Dim intOfflineDiscNumber As Integer
                        intOfflineDiscNumber = CInt(strOfflineDiscNumber)

                        If Not (picCover.Image Is Nothing) Then
                            Dim strGuid As String
                            strGuid = Guid.NewGuid.ToString()
                            ' A new GUID name keeps offline covers in the shared Covers folder
                            ' from overwriting each other. A stream opened by File takes the install
                            ' path's backslashes the way the other file calls do.
                            Using objCoverFile As Stream = File.Create(GetInstallPath() & "Covers\" & strGuid & ".jpg")
                                picCover.Image.Save(objCoverFile, System.Drawing.Imaging.ImageFormat.Jpeg)
                            End Using
                            OpenCoverFile.FileName = GetInstallPath() & "Covers\" & strGuid & ".jpg"
                        End If

                        ' Offline titles pass no folder, only the disc number.
                        AddTitle(Nothing, intOfflineDiscNumber)
                    Else
                        MsgBox(LocalizationString(10066))
                    End If
                End If
            Else
                MsgBox(LocalizationString(10067))
            End If
        Else
            ' Unlike the add path, the update path does not write the cover image.
            If (txtLocalTitle.Text <> "") Then
                If (rbtOnline.Checked = True) Then
                    Dim strCoverPath As String
                    strCoverPath = OpenCoverFile.FileName
                    If strCoverPath <> "" Then
                        strCoverPath = Mid(OpenCoverFile.FileName, 1, InStrRev(OpenCoverFile.FileName, Path.DirectorySeparatorChar))
                    End If

                    SelectVideoFolder.SelectedPath = strCoverPath
                    If (SelectVideoFolder.ShowDialog() = DialogResult.OK) Then
                        UpdateTitle(SelectVideoFolder.SelectedPath, 0)
                    End If
                ElseIf (rbtOffline.Checked = True) Then
                    Dim strOfflineDiscNumber As String
                    ' The prompt's default is the form-level intOfflineDiscNumber. The block-local
                    ' variable of the same name declared below hides that field and does not
                    ' change it.
                    strOfflineDiscNumber = InputBox(LocalizationString(10064), LocalizationString(10065), intOfflineDiscNumber)
                    If IsNumeric(strOfflineDiscNumber) Then
                        Dim intOfflineDiscNumber As Integer
                        intOfflineDiscNumber = CInt(strOfflineDiscNumber)

                        UpdateTitle(Nothing, intOfflineDiscNumber)
                    Else
                        MsgBox(LocalizationString(10066))
                    End If
                End If
            Else
                MsgBox(LocalizationString(10067))
            End If
        End If

    End Sub


End Class
