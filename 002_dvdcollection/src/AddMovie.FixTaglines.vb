' Walks every title row whose URL is not empty, downloads that URL's page, cuts out the text that
' follows a "Tagline:" marker up to the next "<", and writes it into the row's tagline column. A
' reader on one connection stays open for the whole loop, while each update runs on a second
' connection that is opened and closed per row, since an OleDb connection with an open reader
' cannot run other commands. Each status label change is followed by Application.DoEvents so the
' form repaints during the blocking downloads, and a message box ends the run.
Imports System.Web
Imports System.Net
Imports System.Text
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports System.Data.OleDb
Imports System.Drawing.Imaging

Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

    Private Sub btnFixTaglines_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim objCn As OleDbConnection
        Dim objCmd As OleDbCommand
        Dim objRd As OleDbDataReader
        Dim objCn2 As OleDbConnection
        Dim objCmd2 As OleDbCommand
        Dim objWebClient As WebClient
        Dim aryByteBuffer() As Byte
        Dim strBuffer As String
        Dim strMovieUrl As String
        Dim strLocalTitle As String

        objCn = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
        objCn.Open()

        objCmd = objCn.CreateCommand

        ' Rows with an empty URL are left out by the query, and ordering by local title sets the
        ' order in which the status label walks through the titles.
        objCmd.CommandText = "SELECT intId, nvcUrl, nvcLocalTitle FROM tblTitles" & _
            " WHERE nvcUrl <> ''" & _
            " ORDER BY nvcLocalTitle"
        objRd = objCmd.ExecuteReader

        While objRd.Read

            strMovieUrl = objRd.GetString(1)
            strLocalTitle = objRd.GetString(2)

            lblStatus.Text = Replace(LocalizationString(10088), "%1", strLocalTitle)
            Application.DoEvents()

            objWebClient = New WebClient
            ' The buffer is reset for each row so that a failed download leaves it empty and the
            ' row is skipped, instead of reusing the previous title's page.
            strBuffer = ""

            Try
                aryByteBuffer = objWebClient.DownloadData(strMovieUrl)

                lblStatus.Text = Replace(LocalizationString(10089), "%1", strLocalTitle)
                Application.DoEvents()

                ' Encoding.Default is the system ANSI code page, so the page is decoded with the
                ' machine's local settings.
                strBuffer = System.Text.Encoding.Default.GetString(aryByteBuffer)
            Catch objException As Exception
            End Try

            If Not (strBuffer = "") Then

                Dim strTagline As String

                ' Stays empty when the page has no marker, so the update below then writes an
                ' empty tagline over the stored one.
                strTagline = ""

                If InStr(strBuffer, "Tagline:") > 0 Then
                    Dim intStartPos As Integer
                    Dim intEndPos As Integer
                    ' The start is 12 characters after the marker's first character, which is the
                    ' 8 of "Tagline:" plus 4 more; for example, a marker at 100 gives 112, and the
                    ' tagline runs up to the next "<".
                    intStartPos = InStr(strBuffer, "Tagline:") + 12
                    If intStartPos > 0 Then
                        intEndPos = InStr(intStartPos, strBuffer, "<")
                    Else
                        intEndPos = 0
                    End If
                    If intStartPos > 0 Then
                        strTagline = Mid(strBuffer, intStartPos, intEndPos - intStartPos)
                    End If
                End If

                objCn2 = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
                objCn2.Open()

                objCmd2 = objCn2.CreateCommand
                objCmd2.CommandText = "UPDATE tblTitles" & _
                    " SET nvcTagLine = ?" & _
                    " WHERE intId = " & objRd.GetInt32(0)
                ' The text is cut to 255 characters after StripeString. OleDb binds parameters by
                ' position to the single ?, so the parameter name is only a label.
                objCmd2.Parameters.AddWithValue("@nvcTagLine", Strings.Left(StripeString(strTagline), 255))
                objCmd2.ExecuteNonQuery()

                objCn2.Close()

            End If

        End While

        lblStatus.Text = ""
        Application.DoEvents()

        objRd.Close()
        objCn.Close()

        MsgBox(LocalizationString(10090))

    End Sub

End Class
