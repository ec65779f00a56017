' Supplies localized interface text and a movie-title search for the add-movie form. Strings are
' looked up by numeric id in an XML file chosen by the Language setting in the application config.
' That file is loaded on first use, and loading is retried on later calls while it keeps failing.
' The Search button queries either a Danish DVD site or IMDb, scans the returned HTML with plain
' string searches, and fills aryMovieIds and lstResults in step, so a list index gives the
' matching id. When there is exactly one hit, it is selected and passed to the selection handler.
Imports System
Imports System.Xml
Imports System.Windows.Forms
Imports System.Net
Imports System.Text


Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

#Region " Localization "

  ''' <summary>
  ''' Always returns a string. If the file is unavailable or the id is absent, id 10037 yields
  ''' "Localization failed: 10037". A failed load leaves xmlLocalization as Nothing, so the next
  ''' call tries to load it again.
  ''' </summary>
  Private Function LocalizationString(ByVal intStringId As Integer)

    If xmlLocalization Is Nothing Then
      Call InitializeLocalization()
    End If

    If Not (xmlLocalization Is Nothing) Then
      Dim nodString As XmlNode

      ' The id is compared as text inside the XPath predicate, and only the first matching str
      ' node is used.
      nodString = xmlLocalization.SelectSingleNode("/localization/str[@id = '" & intStringId & "']")
      If Not (nodString Is Nothing) Then
        Return nodString.InnerText
      Else
        Return "Localization failed: " & intStringId
      End If

    Else
      Return "Localization failed: " & intStringId
    End If

  End Function

  ''' <summary>
  ''' Language "en" gives the path Localization\localization_en.xml under the install path. On any
  ''' failure the field is reset to Nothing, which LocalizationString treats as unavailable.
  ''' </summary>
  Private Sub InitializeLocalization()

    Dim strLanguage As String

    Try
      ' A missing or malformed config falls back like a missing language file.
      strLanguage = LocalizationLanguage()
      xmlLocalization = New XmlDocument()
      xmlLocalization.Load(GetInstallPath() & "Localization\localization_" & strLanguage & ".xml")
    Catch exc As Exception
      xmlLocalization = Nothing
    End Try

  End Sub

  ''' <summary>
  ''' Exceptions from loading the config are not caught here and reach InitializeLocalization. A
  ''' config with no Language key yields "en".
  ''' </summary>
  Private Function LocalizationLanguage()
    Dim xmlConfiguration As XmlDocument
    Dim nodLanguage As XmlNode

    xmlConfiguration = New XmlDocument()
    xmlConfiguration.Load(GetInstallPath() & "dvdcollection.exe.config")

    nodLanguage = xmlConfiguration.SelectSingleNode("configuration/appSettings/add[@key = 'Language']")
    If Not (nodLanguage Is Nothing) Then
      Return GetNodeAttribute(nodLanguage, "value", "en")
    Else
      Return "en"
    End If

  End Function

#End Region

#Region " Search "

  Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click

    CancelEdit(False)

    ' Only the exact item text "Danish" picks the Danish site; every other language searches IMDb.
    If cmbLanguage.Items(cmbLanguage.SelectedIndex) = "Danish" Then
      Call PerformSearchDK()
    Else
      Call PerformSearchUK()
    End If

  End Sub

  Private Sub PerformSearchUK()

    ' Queries of fewer than two characters send no request and show message 10043.
    If Len(txtSearch.Text) > 1 Then

      aryMovieIds.Clear()

      lblStatus.Text = LocalizationString(10037)
      ' DoEvents lets the status label repaint before the blocking download.
      Application.DoEvents()

      Dim strResponse As String = ""

      Dim httRequest As WebClient
      httRequest = New WebClient()

      Try
        Dim binResponse As Byte()

        ' The query is escaped so spaces and symbols cannot break the URL.
        binResponse = httRequest.DownloadData("http://www.imdb.com/find?tt=on;nm=on;mx=20;q=" & Uri.EscapeDataString(txtSearch.Text))
        strResponse = System.Text.Encoding.Default.GetString(binResponse)
      Catch exc As Exception
        ' After a failed download strResponse stays empty, so all parsing below is skipped.
        MsgBox(LocalizationString(10131))
      End Try

      If strResponse <> "" Then
        lblStatus.Text = LocalizationString(10038)
        Application.DoEvents()

        lstResults.Items.Clear()

        ' If this marker text is present, the response is read as a list of results; otherwise it
        ' is read as a single title page.
        If InStr(strResponse, "IMDb name and title search") > 0 Then
          Dim lngTitlePos As Integer
          Dim lngTitleIdEnd As Integer
          Dim lngNamePos As Integer

          lngTitlePos = 1

          Do While InStr(lngTitlePos, strResponse, "/title/") > 0
            ' Adding 7 skips "/title/". For example, in href="/title/abc/" the id runs from here
            ' to the next "/" and becomes "abc".
            lngNamePos = InStr(lngTitlePos, strResponse, "/title/") + 7

            If lngNamePos > 0 Then
              lngTitleIdEnd = InStr(lngNamePos, strResponse, "/")
            Else
              lngTitleIdEnd = 0
            End If

            If lngNamePos > 0 Then
              Dim strTitleId As String
              Dim strTitleName As String
              Dim lngTitleNameEnd As Integer

              strTitleId = Mid(strResponse, lngNamePos, lngTitleIdEnd - lngNamePos)
              lngNamePos = InStr(lngNamePos, strResponse, ">")


              If lngNamePos > 0 Then
                lngTitleNameEnd = InStr(lngNamePos, strResponse, "<")
              Else
                lngTitleNameEnd = 0
              End If

              If lngNamePos > 0 Then
                ' The name is the text between the next ">" and the following "<", with the ">"
                ' itself excluded.
                strTitleName = StripeString(Mid(strResponse, lngNamePos + 1, lngTitleNameEnd - lngNamePos - 1))

                aryMovieIds.Add(strTitleId)
                lstResults.Items.Add(strTitleName)

              Else
                MsgBox(LocalizationString(10039))
              End If
            Else
              MsgBox(LocalizationString(10040))
            End If

            ' Moving one past the current match makes the next InStr find the following link, so
            ' every "/title/" occurrence adds an entry, repeats included.
            lngTitlePos = InStr(lngTitlePos, strResponse, "/title/") + 1
          Loop
        Else
          Dim intIdPos As Integer
          Dim intIdEnd As Integer
          Dim strImdbId As String

          ' On a single title page, the first "/title/" link supplies the id.
          intIdPos = InStr(strResponse, "/title/") + 7
          intIdEnd = InStr(intIdPos, strResponse, "/")
          strImdbId = Trim(Mid(strResponse, intIdPos, intIdEnd - intIdPos))

          ' Offset 14 is the length of class="title">, so the title starts just after that tag's
          ' closing bracket. Without that element the name stays empty.
          intIdPos = InStr(strResponse, "class=""title"">") + 14
          intIdEnd = InStr(intIdPos, strResponse, "<")
          Dim strMovieTitle As String = ""
          If intIdPos > 14 Then strMovieTitle = Trim(Mid(strResponse, intIdPos, intIdEnd - intIdPos))

          aryMovieIds.Add(strImdbId)
          lstResults.Items.Add(strMovieTitle)
        End If

        ' "%1" in message 10041 is replaced by the number of listed results.
        lblStatus.Text = Replace(LocalizationString(10041), "%1", lstResults.Items.Count)

        ' A lone result is selected, and its handler is called directly, just as if the user had
        ' clicked it.
        If lstResults.Items.Count = 1 Then
          lstResults.SelectedIndex = 0
          Call lstResults_SelectedIndexChanged(Nothing, Nothing)
        End If
      End If
    Else
      MsgBox(LocalizationString(10043))
    End If

  End Sub

  ''' <summary>
  ''' Clears the selection first, so a rating that matches nothing leaves nothing selected. The loop
  ''' does not stop at a match, so if items repeat, the last match wins.
  ''' </summary>
  Private Sub SetMPAARating(ByVal strRating As String)

    Dim intIndex As Integer

    cmbMPAARating.SelectedIndex = -1

    For intIndex = 0 To cmbMPAARating.Items.Count - 1
      If cmbMPAARating.Items(intIndex) = strRating Then
        cmbMPAARating.SelectedIndex = intIndex
      End If
    Next

  End Sub

  Private Sub PerformSearchDK()

    If Len(txtSearch.Text) > 1 Then

      aryMovieIds.Clear()

      lblStatus.Text = LocalizationString(10037)
      Application.DoEvents()

      Dim strResponse As String = ""

      Dim httRequest As WebClient
      httRequest = New WebClient()

      Dim clcParams As Specialized.NameValueCollection
      clcParams = New Specialized.NameValueCollection()

      Try
        clcParams.Add("search", txtSearch.Text)
        clcParams.Add("filmusik", "film")

        Dim binResponse As Byte()

        ' UploadValues sends the two fields as a form-encoded POST.
        binResponse = httRequest.UploadValues("http://www.dvd-venner.dk/filminfo/find_dvd.asp", "POST", clcParams)
        strResponse = System.Text.Encoding.Default.GetString(binResponse)
      Catch exc As Exception
        MsgBox(LocalizationString(10131))
      End Try

      If strResponse <> "" Then
        lblStatus.Text = LocalizationString(10038)
        Application.DoEvents()

        lstResults.Items.Clear()

        Dim lngTitlePos As Integer
        Dim lngTitleIdEnd As Integer
        Dim lngNamePos As Integer

        ' Scanning begins at this marker, so links earlier in the page are ignored.
        lngTitlePos = InStr(strResponse, "Tabeloverskrift1")

        Do While InStr(lngTitlePos, strResponse, "film_fakta.asp?dvd_id=") > 0

          ' 22 is the length of "film_fakta.asp?dvd_id=", so this position is where the id starts.
          lngNamePos = InStr(lngTitlePos, strResponse, "film_fakta.asp?dvd_id=") + 22

          ' The id ends at the closing quote of the link's attribute.
          lngTitleIdEnd = InStr(lngNamePos, strResponse, """")

          Dim strTitleId As String
          Dim strTitleName As String
          Dim lngTitleNameEnd As Integer

          strTitleId = Mid(strResponse, lngNamePos, lngTitleIdEnd - lngNamePos)
          lngNamePos = InStr(lngNamePos, strResponse, ">")

          lngTitleNameEnd = InStr(lngNamePos, strResponse, "<")

          ' Unlike IMDb names, these are not passed through StripeString.
          strTitleName = Mid(strResponse, lngNamePos + 1, lngTitleNameEnd - lngNamePos - 1)

          aryMovieIds.Add(strTitleId)
          lstResults.Items.Add(strTitleName)

          lngTitlePos = InStr(lngTitlePos, strResponse, "film_fakta.asp?dvd_id=") + 1
        Loop

        lblStatus.Text = Replace(LocalizationString(10041), "%1", lstResults.Items.Count)

        If lstResults.Items.Count = 1 Then
          lstResults.SelectedIndex = 0
          Call lstResults_SelectedIndexChanged(Nothing, Nothing)
        End If
      End If
    Else
      MsgBox(LocalizationString(10043))
    End If

  End Sub

#End Region

End Class
