Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

    Private Sub btnSelectCover_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSelectCover.Click
        Dim dlgresult As Windows.Forms.DialogResult
        Dim strFilename As String
        Dim imgTemp As System.Drawing.Image
        dlgresult = OpenCoverFile.ShowDialog()
        If dlgresult = System.Windows.Forms.DialogResult.OK Then
            strFilename = OpenCoverFile.FileName()
            imgTemp = System.Drawing.Image.FromFile(strFilename)
            If picCover.Image IsNot Nothing Then picCover.Image.Dispose()
            picCover.Image = imgTemp
            ' Fills only an empty box, so text the user typed is kept.
            If txtSearch.Text = "" Then
                ' Use the name of the folder that holds the cover file
                Dim strTemp As String = OpenCoverFile.FileName
                If strTemp <> "" Then
                    ' Keeps everything before the last separator, so /films/Alien/cover.jpg
                    ' becomes /films/Alien.
                    strTemp = Mid(OpenCoverFile.FileName, 1, InStrRev(OpenCoverFile.FileName, IO.Path.DirectorySeparatorChar) - 1)
                End If
                If strTemp <> "" Then
                    ' Keeps the last path segment, so /films/Alien gives Alien. If no separator is
                    ' left, the whole string stays.
                    strTemp = Mid(strTemp, InStrRev(strTemp, IO.Path.DirectorySeparatorChar) + 1, Len(strTemp) - InStrRev(strTemp, IO.Path.DirectorySeparatorChar))
                End If
                txtSearch.Text = strTemp
            End If
        End If
    End Sub
End Class
