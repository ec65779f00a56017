' A dialog that searches a remote store site for DVD titles, lists the hits and previews the cover
' image of the selected one. On load it copies the owner's txtSearch text and applies localized
' captions, which are read lazily from an XML file chosen by the Language setting in the program's
' config file. A search posts the keywords and scrapes result links and titles from the returned
' HTML into two parallel lists, aryMovieUrls and lstResults, whose indexes must stay aligned.
' Selecting a result downloads that detail page and loads the cover from the link that follows the
' cover table. The install folder comes from a registry value.
Imports System.Xml
Imports System.Web
Imports System.Net
Imports System.Text
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports System.Data.OleDb
Imports System.Drawing.Imaging
Imports System.Collections.Specialized

Public Class ImportCover

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub ImportCover_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        SetLocalizationStrings()

        ' Giving the buttons a DialogResult lets them close the modal dialog with Cancel or OK
        ' without click handlers of their own.
        Me.CancelButton = btnCancel
        Me.CancelButton.DialogResult = DialogResult.Cancel
        Me.AcceptButton = btnOk
        Me.AcceptButton.DialogResult = DialogResult.OK

        'Take the search text from the calling form so we won't have to re-ask for input
        For Each curControl As Control In Me.Owner.Controls
            ' The calling form opens this dialog with itself as the owner.
            If TypeOf curControl Is TextBox Then
                ' Matching is by control name, and only the owner's top-level controls are looped
                ' over, so a txtSearch nested inside a container is not found; empty text leaves
                ' this form's box unchanged.
                If curControl.Name = "txtSearch" Then
                    If Not curControl.Text = "" Then
                        txtSearch.Text = curControl.Text
                    End If
                End If
            End If
        Next

    End Sub

#Region " Localization "

    Private xmlLocalization As XmlDocument = Nothing

    Private Sub SetLocalizationStrings()

        lblSearch.Text = LocalizationString(10032)
        btnSearch.Text = LocalizationString(10033)
        btnOk.Text = LocalizationString(10034)
        btnCancel.Text = LocalizationString(10035)

    End Sub

    ''' <summary>
    ''' The XML is loaded on first use. If loading fails, xmlLocalization stays Nothing, every later
    ''' call tries the load again, and the call returns "Localization failed: " plus the id instead
    ''' of throwing.
    ''' </summary>
    Private Function LocalizationString(ByVal intStringId As Integer)

        If xmlLocalization Is Nothing Then InitializeLocalization()

        If Not xmlLocalization Is Nothing Then

            Dim xmlStr As XmlNode

            ' Selects the str element whose id attribute equals the number; for example, 10033
            ' matches <str id='10033'>.
            xmlStr = xmlLocalization.SelectSingleNode("/localization/str[@id = '" & intStringId & "']")

            If Not xmlStr Is Nothing Then
                Return xmlStr.InnerText
            Else
                Return "Localization failed: " & intStringId
            End If

        Else
            Return "Localization failed: " & intStringId
        End If

    End Function

    Private Sub InitializeLocalization()

        Try
            Dim strSelectedLanguage As String = LocalizationLanguage()
            xmlLocalization = New XmlDocument
            ' The file name is built from the language code, so "en" gives
            ' Localization\localization_en.xml under the install path. Any failure, including a
            ' missing config file, resets the document to Nothing.
            xmlLocalization.Load(GetInstallPath() & "Localization\localization_" & strSelectedLanguage & ".xml")
        Catch objException As Exception
            xmlLocalization = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Returns DefaultValue when the node is Nothing or has no attribute of that name; otherwise it
    ''' returns the attribute's text, which may be empty.
    ''' </summary>
    Public Function GetNodeAttribute(ByVal Node As XmlNode, ByVal AttributeName As String, ByVal DefaultValue As String) As String

        If Not Node Is Nothing Then
            Dim att As XmlAttribute = CType(Node.Attributes.GetNamedItem(AttributeName), XmlAttribute)
            If att Is Nothing Then
                Return DefaultValue
            Else
                Return att.Value
            End If
        Else
            Return DefaultValue
        End If

    End Function

    ''' <summary>
    ''' Uses the Language key from the config file, or "en" when the key or value is absent. A
    ''' missing config file throws to the Try in InitializeLocalization.
    ''' </summary>
    Private Function LocalizationLanguage()

        Dim objConfig As New XmlDocument
        Dim xmlL10nLanguageXml As XmlNode
        Dim strSelectedLanguage As String

        objConfig.Load(GetInstallPath() & "dvdcollection.exe.config")
        xmlL10nLanguageXml = objConfig.SelectSingleNode("configuration/appSettings/add[@key = 'Language']")
        If Not xmlL10nLanguageXml Is Nothing Then
            strSelectedLanguage = GetNodeAttribute(xmlL10nLanguageXml, "value", "en")
        Else
            strSelectedLanguage = "en"
        End If

        Return strSelectedLanguage

    End Function

#End Region

    ''' <summary>
    ''' Holds each result's relative detail URL at the same index as its title in lstResults. Both
    ''' lists are cleared together at each search and filled together, and the selection handler
    ''' relies on this.
    ''' </summary>
    Private aryMovieUrls As New ArrayList
    Private strCoverGuid As String = Nothing
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click

        ' At least two characters are required; a shorter search only shows a message.
        If Len(txtSearch.Text) > 1 Then

            Dim objWebClient As WebClient
            Dim objPostData As NameValueCollection
            Dim aryByteBuffer() As Byte
            Dim strBuffer As String
            Dim intPosition As Integer

            aryMovieUrls.Clear()
            lstResults.Items.Clear()

            lblStatus.Text = LocalizationString(10037)
            Application.DoEvents()

            objWebClient = New WebClient
            objPostData = New NameValueCollection

            strBuffer = ""

            Try

                ' The keywords and an index=dvd value are sent as POST form fields. A failure
                ' shows a message and leaves the buffer empty, so no parsing is done.
                objPostData.Add("field-keywords", txtSearch.Text)
                objPostData.Add("url", "index=dvd")

                aryByteBuffer = objWebClient.UploadValues("http://www.amazon.com/exec/obidos/search-handle-form/104-0405332-5429526", "POST", objPostData)
                strBuffer = System.Text.Encoding.Default.GetString(aryByteBuffer)

            Catch objException As Exception

                MsgBox(LocalizationString(10131))

            End Try

            If Not (strBuffer = "") Then

                Dim intStrStartPosition As Integer
                Dim intStrEndPosition As Integer
                Dim strTitleUrl As String
                Dim strTitle As String

                lstResults.Items.Clear()

                intPosition = 1
                ' Each pass looks for a "v=glance&s=dvd" marker at or after intPosition. It takes
                ' the next detail link from intPosition as the URL, and the text between that
                ' link's ">" and the next "<" as the title. intPosition then moves one past the
                ' marker, so the next pass reaches the following one.
                While InStr(intPosition, strBuffer, "v=glance&s=dvd") > 0

                    intStrStartPosition = InStr(intPosition, strBuffer, "/exec/obidos/tg/detail")
                    intStrEndPosition = InStr(intStrStartPosition, strBuffer, ">")

                    ' For example, a link starting at 500 whose ">" is at 560 gives the 60
                    ' characters from 500, which ends just before the ">".
                    strTitleUrl = Mid(strBuffer, intStrStartPosition, intStrEndPosition - intStrStartPosition)

                    intStrStartPosition = InStr(InStr(intPosition, strBuffer, "/exec/obidos/tg/detail"), strBuffer, ">")
                    intStrEndPosition = InStr(intStrStartPosition, strBuffer, "<")

                    ' The +1 and -1 leave out the ">" itself: with ">" at 560 and "<" at 575, the
                    ' title is the 14 characters from 561 to 574.
                    strTitle = Mid(strBuffer, intStrStartPosition + 1, intStrEndPosition - intStrStartPosition - 1)

                    ' Empty text and the two purchase-link labels are dropped, and a URL is stored
                    ' only when its title is listed, which keeps both lists aligned.
                    If Not (strTitle = "") And Not (strTitle = "Buy new") And Not (strTitle = "In-store Pickup") Then
                        aryMovieUrls.Add(strTitleUrl)
                        lstResults.Items.Add(strTitle)
                    End If

                    intPosition = InStr(intPosition, strBuffer, "v=glance&s=dvd") + 1

                End While

                lblStatus.Text = "Found " & lstResults.Items.Count & " titles."

            End If

        Else
            MsgBox(LocalizationString(10043))
        End If

    End Sub

    Private Sub lstResults_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstResults.SelectedIndexChanged

        Dim objWebClient As WebClient
        Dim aryByteBuffer() As Byte
        Dim strBuffer As String

        ' With no selection the index is -1 and there is no URL to look up, so nothing is
        ' downloaded.
        If lstResults.SelectedIndex < 0 Then Exit Sub

        lblStatus.Text = LocalizationString(10037)
        Application.DoEvents()

        objWebClient = New WebClient
        strBuffer = ""

        Try
            ' The relative detail URL is appended to the site root; the selected index is valid
            ' for aryMovieUrls because both lists are filled in step.
            aryByteBuffer = objWebClient.DownloadData("http://www.amazon.com" & aryMovieUrls.Item(lstResults.SelectedIndex))
            strBuffer = System.Text.Encoding.Default.GetString(aryByteBuffer)
        Catch objException As Exception
            MsgBox(LocalizationString(10131))
        End Try

        If Not (strBuffer = "") Then

            ' InStr returns a position and any nonzero value counts as True, so this only checks
            ' that the text appears somewhere on the page.
            If InStr(strBuffer, "see larger picture") Then

                Dim intStrStartPosition As Integer
                Dim intStrEndPosition As Integer

                ' Finds the cover table, then the first "<a href=" after it. The +9 skips those 8
                ' characters and one more, and the URL ends just before the quote that precedes
                ' ">". A page without the table, a failed download or data that is no picture
                ' count as no cover.
                Try
                    intStrStartPosition = InStr(InStr(strBuffer, "<table border=0 align=left><tr><td valign=top align=center>"), strBuffer, "<a href=") + 9
                    intStrEndPosition = InStr(intStrStartPosition, strBuffer, ControlChars.Quote & ">")

                    lblStatus.Text = LocalizationString(10132)
                    Application.DoEvents()
                    ' OpenRead on the same WebClient returns a stream of the scraped image URL,
                    ' which Image.FromStream decodes into the picture box.
                    picCover.Image = System.Drawing.Image.FromStream(objWebClient.OpenRead(Mid(strBuffer, intStrStartPosition, intStrEndPosition - intStrStartPosition)))

                    lblStatus.Text = LocalizationString(10133)
                    Application.DoEvents()
                Catch objException As Exception
                    picCover.Image = Nothing
                    MsgBox(LocalizationString(10134))
                End Try

            Else
                ' Clearing the image means a previous title's cover is not left showing next to a
                ' title that has none.
                picCover.Image = Nothing
                MsgBox(LocalizationString(10134))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reads InstallPath under HKLM\Software\My DVD Collection and returns "" when the value is
    ''' absent. Callers append file names directly, so the stored path must end with a backslash for
    ''' those paths to resolve.
    ''' </summary>
    Public Function GetInstallPath()

        Dim regKey As Microsoft.Win32.RegistryKey
        Dim subKey As Microsoft.Win32.RegistryKey

        regKey = Registry.LocalMachine
        subKey = regKey.OpenSubKey("Software")
        subKey = subKey.OpenSubKey("My DVD Collection")
        Return subKey.GetValue("InstallPath", "")

    End Function

End Class
