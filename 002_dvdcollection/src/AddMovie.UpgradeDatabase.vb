Option Strict Off
Option Explicit On
Imports Microsoft.Win32
Imports System.Resources
Imports System.Data.OleDb
Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

	''' <summary>
	''' Brings the database file up to version 4 by reading the stored version once and running
	''' every upgrade block whose threshold it meets. A version-0 database therefore passes through
	''' all three blocks in one call. For example, a stored version of 2 skips the schema block,
	''' gets the trailer pass (version 3), then the certification pass (version 4).
	''' </summary>
	Private Sub UpgradeDatabase()
		Dim objConnection As OleDbConnection
		objConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
		objConnection.Open()
		
		' Stays 0 when tblDatabase does not exist or has no row, because the failing SELECT's
		' exception is swallowed, so such a database is treated as the oldest layout.
		Dim intDatabaseVersion As Integer
		intDatabaseVersion = 0
		Try
			Dim command As OleDbCommand
			command = objConnection.CreateCommand
			command.CommandText = "SELECT intVersion FROM tblDatabase"
			Dim dataReader As OleDbDataReader
			dataReader = command.ExecuteReader()
			If dataReader.Read() Then
				intDatabaseVersion = CInt(dataReader.GetValue(0))
			End If
			dataReader.Close()
		Catch excDatabase As Exception
		End Try
		
		' Each statement has its own swallowed Try, so a change that is already present, such as
		' an existing column, does not stop the later ones; the block can run again on a partly
		' upgraded file.
		If intDatabaseVersion = 0 Then
			Try
				Dim commandUpgrade As OleDbCommand
				commandUpgrade = objConnection.CreateCommand
				commandUpgrade.CommandText = "ALTER TABLE tblTitles ADD COLUMN nvcTagLine TEXT(255)"
				commandUpgrade.ExecuteNonQuery()
			Catch excSQL As Exception
			End Try

			Try
				Dim commandUpgrade As OleDbCommand
				commandUpgrade = objConnection.CreateCommand
				commandUpgrade.CommandText = "CREATE TABLE tblCertifications (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, nvcName TEXT(255))"
				commandUpgrade.ExecuteNonQuery()
			Catch excSQL As Exception
			End Try

			Try
				Dim commandUpgrade As OleDbCommand
				commandUpgrade = objConnection.CreateCommand
				commandUpgrade.CommandText = "ALTER TABLE tblTitles ADD COLUMN intCertification NUMBER"
				commandUpgrade.ExecuteNonQuery()
			Catch excSQL As Exception
			End Try

			Try
				Dim commandUpgrade As OleDbCommand
				commandUpgrade = objConnection.CreateCommand
				commandUpgrade.CommandText = "ALTER TABLE tblTitles ADD COLUMN nvcCertificationCause TEXT(255)"
				commandUpgrade.ExecuteNonQuery()
			Catch excSQL As Exception
			End Try

			Try
				Dim commandUpgrade As OleDbCommand
				commandUpgrade = objConnection.CreateCommand
				commandUpgrade.CommandText = "CREATE TABLE tblDatabase (intVersion NUMBER)"
				commandUpgrade.ExecuteNonQuery()
			Catch excSQL As Exception
			End Try

			' The version row starts at 1; the later blocks only UPDATE it, so they rely on this
			' row existing.
			Try
				Dim commandUpgrade As OleDbCommand
				commandUpgrade = objConnection.CreateCommand
				commandUpgrade.CommandText = "INSERT INTO tblDatabase (intVersion) VALUES (1)"
				commandUpgrade.ExecuteNonQuery()
			Catch excSQL As Exception
			End Try
		End If
		
		' Versions 0, 1 and 2 all enter here; version 0 arrives already raised to 1 in the file by
		' the block above.
		If intDatabaseVersion <= 2 Then
			MsgBox(LocalizationString(10081))
			
			' Updates go through this second connection because dataReader keeps objConnection
			' busy until it is closed.
			Dim objConnection2 As OleDbConnection
			objConnection2 = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
			objConnection2.Open()
			
			Try
				Dim commandUpgrade As OleDbCommand
				commandUpgrade = objConnection.CreateCommand
				commandUpgrade.CommandText = "ALTER TABLE tblTitles ADD COLUMN nvcTrailerUrl TEXT(255)"
				commandUpgrade.ExecuteNonQuery()
			Catch excSQL As Exception
			End Try

			Dim commandUpdate As OleDbCommand
			commandUpdate = objConnection.CreateCommand
			' The `<> ''` test also drops NULL URLs, since a comparison with NULL is never true.
			commandUpdate.CommandText = "SELECT intId, nvcUrl FROM tblTitles WHERE tblTitles.nvcUrl <> ''"
			Dim dataReader As OleDbDataReader
			dataReader = commandUpdate.ExecuteReader
			
			While dataReader.Read()
				' Any failure for one title (parsing, network or update) is caught here, so only
				' that title keeps no trailer; each Exit Try below ends work on the current row
				' the same way.
				Try
					Dim strUrlIMDB As String
					strUrlIMDB = dataReader.GetString(1)
					' A URL containing "?" is rebuilt from the number after it, zero-padded to
					' seven digits: "...?123" becomes a title path ending "tt0000123". A
					' non-numeric tail makes CInt throw and skips the row.
					If InStr(strUrlIMDB, "?") > 0 Then
						Dim intMovieID As Integer
						intMovieID = CInt(Mid(strUrlIMDB, InStr(strUrlIMDB, "?") + 1))
						strUrlIMDB = "http://www.imdb.com/title/tt" & intMovieID.ToString("0000000")
					End If
					
					Dim strTrailerVD As String
					strTrailerVD = ""
					
					Dim objWebClient As New System.Net.WebClient
					Dim strRawData As String
					strRawData = ""
					Try
						' A failed download leaves strRawData empty, which ends this row at the
						' check below.
						Dim objData As Byte() = objWebClient.DownloadData(strUrlIMDB & "/trailers")
						lblStatus.Text = LocalizationString(10063)
						' DoEvents lets the form repaint its status label during this long,
						' blocking loop.
						System.Windows.Forms.Application.DoEvents()
						strRawData = System.Text.Encoding.Default.GetString(objData)
					Catch excWeb As Exception
					End Try
					
					If strRawData = "" Then Exit Try
					If InStr(strRawData, "http://videodetective.com/home.asp?PublishedID=") = 0 Then Exit Try
					Dim intPosStart, intPosEnd, intPublishedID As Integer
					' The link runs from the start of its first occurrence up to the next double
					' quote, so strVDUrl excludes the closing quote.
					intPosStart = InStr(strRawData, "http://videodetective.com/home.asp?PublishedID=")
					intPosEnd = InStr(intPosStart, strRawData, ControlChars.Quote)
					Dim strVDUrl As String
					strVDUrl = Mid(strRawData, intPosStart, intPosEnd - intPosStart)
					' The ID lies between the first "=" and the first "&", or the end of the link:
					' for a tail "PublishedID=4567&x=1" this yields 4567.
					intPosStart = InStr(strVDUrl, "=") + 1
					If InStr(strVDUrl, "&") <> 0 Then
						intPosEnd = InStr(strVDUrl, "&")
					Else
						intPosEnd = Len(strVDUrl) + 1
					End If
					intPublishedID = CInt(Mid(strVDUrl, intPosStart, intPosEnd - intPosStart))
					
					Dim strUrlVDAd, strDataVDAd As String
					strUrlVDAd = "http://www.videodetective.net/videoad/adredir.asp?publishedid=" & CStr(intPublishedID)
					strDataVDAd = ""
					
					Try
						Dim objData2 As Byte() = objWebClient.DownloadData(strUrlVDAd)
						strDataVDAd = System.Text.Encoding.Default.GetString(objData2)
					Catch excWeb As Exception
					End Try
					
					If strDataVDAd = "" Then Exit Try
					If InStr(strDataVDAd, "<REF HREF=" & ControlChars.Quote & "http://") = 0 Then Exit Try
					' Adding 11 skips exactly the 11 characters of `<REF HREF="`, so the trailer
					' URL starts at "http" and runs to the next quote.
					intPosStart = InStr(strDataVDAd, "<REF HREF=" & ControlChars.Quote & "http://") + 11
					intPosEnd = InStr(intPosStart, strDataVDAd, ControlChars.Quote)
					strTrailerVD = Mid(strDataVDAd, intPosStart, intPosEnd - intPosStart)
					If Not strTrailerVD = "" Then
						Dim commandUpdate2 As OleDbCommand
						commandUpdate2 = objConnection2.CreateCommand
						commandUpdate2.CommandText = "UPDATE tblTitles SET nvcTrailerUrl = '" & SecureSQL(strTrailerVD) & "' WHERE intId = " & dataReader.GetInt32(0)
						commandUpdate2.ExecuteNonQuery()
					End If
				Catch excUpdate As Exception
				End Try
			End While
			' The reader must be closed before objConnection can run the version UPDATE. The
			' version becomes 3 even when some titles found no trailer.
			dataReader.Close()
			objConnection2.Close()
			
			commandUpdate = objConnection.CreateCommand
			commandUpdate.CommandText = "UPDATE tblDatabase SET intVersion = 3"
			commandUpdate.ExecuteNonQuery()
			
			MsgBox(LocalizationString(10082))
		End If
		
		' Looks up a certification for every title, maps its name to an id in tblCertifications,
		' and stores that id with the cause text.
		If intDatabaseVersion <= 3 Then
			MsgBox(LocalizationString(10083))
			
			Dim objCommand As OleDbCommand
			objCommand = objConnection.CreateCommand
			objCommand.CommandText = "SELECT intId, nvcLocalTitle, nvcUrl, intCertification FROM tblTitles"
			Dim objReader As OleDbDataReader
			objReader = objCommand.ExecuteReader
			
			Dim objConnection2 As OleDbConnection
			objConnection2 = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
			objConnection2.Open()
			
			While objReader.Read
				Dim intIDMovie As Integer
				intIDMovie = objReader.GetInt32(0)
				Dim strMovieUrl As String
				strMovieUrl = ""
				Dim strMovieName As String
				strMovieName = objReader.GetString(1)
				Dim intCertification As Integer
				intCertification = 0
				' NULL certification and URL become 0 and "", so the reads below never see DBNull.
				If Not objReader.IsDBNull(3) Then
					intCertification = CInt(objReader.GetValue(3))
				Else
					intCertification = 0
				End If
				If Not objReader.IsDBNull(2) Then
					strMovieUrl = objReader.GetString(2)
				Else
					strMovieUrl = ""
				End If
				Dim strCertification As String
				' "Unrated" is kept when there is no URL, the download fails, or parsing finds no
				' known rating, so every title ends with some certification id.
				strCertification = "Unrated"
				Dim strCertificationCause As String
				strCertificationCause = ""
				
				If strMovieUrl <> "" Then
					lblStatus.Text = Replace(LocalizationString(10084), "%1", strMovieName)
					System.Windows.Forms.Application.DoEvents()
					
					Dim objWebClient As New System.Net.WebClient
					Dim strRawData As String
					strRawData = ""
					Try
						Dim objData As Byte() = objWebClient.DownloadData(strMovieUrl)
						lblStatus.Text = Replace(LocalizationString(10085), "%1", strMovieName)
						System.Windows.Forms.Application.DoEvents()
						strRawData = System.Text.Encoding.Default.GetString(objData)
					Catch excWeb As Exception
						'Do nothing here
					End Try
					
					If strRawData <> "" Then
						' After the first "/mpaa", the cause is taken from 5 characters past the
						' next "</b>" (the 4-character tag plus one) up to the next "<br>". Only
						' then is the rating word after "Rated " read.
						If InStr(strRawData, "/mpaa") > 0 Then
							If InStr(InStr(strRawData, "/mpaa"), strRawData, "Rated ") > 0 Then
								Dim intPosStart, intPosEnd As Integer
								intPosStart = InStr(InStr(strRawData, "/mpaa"), strRawData, "</b>") + 5
								intPosEnd = InStr(intPosStart, strRawData, "<br>")
								If intPosEnd > 0 Then strCertificationCause = Mid(strRawData, intPosStart, intPosEnd - intPosStart)
								If strCertificationCause <> "" Then
									' For a cause "Rated PG-13 for violence", the rating starts at
									' 1+6=7, the next space is at 12, and Mid(7, 5) gives "PG-13";
									' with no space the rating runs to the end.
									intPosStart = InStr(strCertificationCause, "Rated") + 6
									intPosEnd = InStr(intPosStart, strCertificationCause, " ")
									If intPosEnd = 0 Then intPosEnd = Len(strCertificationCause) + 1
									strCertification = Mid(strCertificationCause, intPosStart, intPosEnd - intPosStart)
								End If
							End If
						End If
						' Fallback when the first parse gave none of the five ratings: take the
						' text 22 characters after the marker (its 21 characters plus one) up to
						' the next "&"; for example "USA" followed by one character, then "R&",
						' gives "R".
						If strCertification <> "G" And strCertification <> "PG" And strCertification <> "PG-13" And strCertification <> "R" And strCertification <> "NC-17" Then
							If InStr(strRawData, "List?certificates=USA") > 0 Then
								Dim intPosStart, intPosEnd As Integer
								intPosStart = InStr(strRawData, "List?certificates=USA") + 22
								intPosEnd = InStr(intPosStart, strRawData, "&")
								strCertification = Mid(strRawData, intPosStart, intPosEnd - intPosStart)
							End If
						End If
						' Anything still unrecognised becomes "Unrated", so this pass only ever
						' stores six names.
						If strCertification <> "G" And strCertification <> "PG" And strCertification <> "PG-13" And strCertification <> "R" And strCertification <> "NC-17" Then
							strCertification = "Unrated"
						End If
					End If
					
					lblStatus.Text = ""
					System.Windows.Forms.Application.DoEvents()
				End If
				
				' Lookup-or-insert: find the id by name; if absent, insert it and select again to
				' get the generated COUNTER id; 0 if it still cannot be read.
				Dim intCertificationNew As Integer
				Dim objCommandCertification As OleDbCommand
				objCommandCertification = objConnection2.CreateCommand
				objCommandCertification.CommandText = "SELECT intID FROM tblCertifications WHERE nvcName = '" & strCertification & "'"
				Dim objReaderCertification As OleDbDataReader
				objReaderCertification = objCommandCertification.ExecuteReader
				If Not objReaderCertification.Read Then
					' The reader is closed first because the same command and connection are
					' reused for the INSERT.
					objReaderCertification.Close()
					
					objCommandCertification.CommandText = "INSERT INTO tblCertifications (nvcName) VALUES ('" & strCertification & "')"
					objCommandCertification.ExecuteNonQuery()
					
					objCommandCertification.CommandText = "SELECT intID FROM tblCertifications WHERE nvcName = '" & strCertification & "'"
					objReaderCertification = objCommandCertification.ExecuteReader
					If objReaderCertification.Read Then
						intCertificationNew = objReaderCertification.GetInt32(0)
					Else
						intCertificationNew = 0
					End If
				Else
					intCertificationNew = objReaderCertification.GetInt32(0)
				End If
				objReaderCertification.Close()
				
				' Runs on objConnection2 because objReader still holds objConnection.
				objCommandCertification.CommandText = "UPDATE tblTitles SET intCertification = " & CStr(intCertificationNew) & ", nvcCertificationCause = '" & SecureSQL(strCertificationCause) & "' WHERE intId = " & intIDMovie
				objCommandCertification.ExecuteNonQuery()
			End While
			objReader.Close()
			
			' Reached only after objReader is closed, so objConnection is free for this UPDATE.
			objCommand = objConnection.CreateCommand
			objCommand.CommandText = "UPDATE tblDatabase SET intVersion = 4"
			objCommand.ExecuteNonQuery()
			
			objConnection2.Close()
			objConnection.Close()
			
			MsgBox(LocalizationString(10086))
		End If
		
		objConnection.Close()
	End Sub
	
	''' <summary>
	''' Re-saves every existing actor and director image file as JPEG and records its width and
	''' height. Each file is loaded through a temporary ".jpg" copy: Image.FromStream needs its
	''' stream open while the image is used, so reading from the copy leaves the original path free
	''' for Save to overwrite.
	''' </summary>
	Private Sub btnFixImages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		Dim objConnection As OleDbConnection
		objConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
		objConnection.Open()
		
		Dim objCommand As OleDbCommand
		objCommand = objConnection.CreateCommand
		objCommand.CommandText = "SELECT intId, nvcImage FROM tblActors WHERE nvcImage <> ''"
		
		Dim objReader As OleDbDataReader
		objReader = objCommand.ExecuteReader
		
		While objReader.Read
			If System.IO.File.Exists(objReader.GetString(1)) Then
				' File.Copy does not overwrite here, so it throws if a ".jpg" copy is left over
				' from an earlier run.
				System.IO.File.Copy(objReader.GetString(1), objReader.GetString(1) & ".jpg")
				Dim objStream As New System.IO.FileStream(objReader.GetString(1) & ".jpg", IO.FileMode.Open)
				Me.picActor.Image = Image.FromStream(objStream)
				picActor.Image.Save(objReader.GetString(1), System.Drawing.Imaging.ImageFormat.Jpeg)
				
				Dim intWidth, intHeight As Integer
				intWidth = picActor.Image.Width
				intHeight = picActor.Image.Height
				
				' A second connection is needed because objReader keeps objConnection busy.
				Dim objConnection2 As OleDbConnection
				objConnection2 = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
				objConnection2.Open()
				
				Dim objCommand2 As OleDbCommand
				objCommand2 = objConnection2.CreateCommand
				objCommand2.CommandText = "UPDATE tblActors SET intImageWidth = " & CStr(intWidth) & ", intImageHeight = " & CStr(intHeight) & " WHERE intId = " & CStr(objReader.GetInt32(0))
				objCommand2.ExecuteNonQuery()
				' The stream is closed before the copy is deleted, since an open handle would
				' block File.Delete.
				objStream.Close()
				System.IO.File.Delete(objReader.GetString(1) & ".jpg")
				objConnection2.Close()
			End If
		End While
		objReader.Close()
		
		' Reuses the command after the actor reader is closed; the directors get the same steps.
		objCommand.CommandText = "SELECT intId, nvcImage FROM tblDirectors WHERE nvcImage <> ''"
		
		objReader = objCommand.ExecuteReader
		
		While objReader.Read
			If System.IO.File.Exists(objReader.GetString(1)) Then
				System.IO.File.Copy(objReader.GetString(1), objReader.GetString(1) & ".jpg")
				Dim objStream As New System.IO.FileStream(objReader.GetString(1) & ".jpg", IO.FileMode.Open)
				Me.picActor.Image = Image.FromStream(objStream)
				picActor.Image.Save(objReader.GetString(1), System.Drawing.Imaging.ImageFormat.Jpeg)
				
				Dim intWidth, intHeight As Integer
				intWidth = picActor.Image.Width
				intHeight = picActor.Image.Height
				
				Dim objConnection2 As OleDbConnection
				objConnection2 = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
				objConnection2.Open()
				
				Dim objCommand2 As OleDbCommand
				objCommand2 = objConnection2.CreateCommand
				objCommand2.CommandText = "UPDATE tblDirectors SET intImageWidth = " & CStr(intWidth) & ", intImageHeight = " & CStr(intHeight) & " WHERE intId = " & CStr(objReader.GetInt32(0))
				objCommand2.ExecuteNonQuery()
				objStream.Close()
				System.IO.File.Delete(objReader.GetString(1) & ".jpg")
				objConnection2.Close()
			End If
		End While
		objReader.Close()
		
		objConnection.Close()
		
		MsgBox(LocalizationString(10087))
	End Sub
	
	''' <summary>
	''' Shows the import dialog and, on OK, takes over its non-empty search text and its cover
	''' image.
	''' </summary>
	Private Sub btnImportCover_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImportCover.Click
		Dim frmImportCover As New ImportCover
		If frmImportCover.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
			' Controls lists only the dialog's direct children, so a txtSearch inside a container
			' would not be found.
			For Each C As Control In frmImportCover.Controls
				If TypeOf C Is TextBox AndAlso C.Name = "txtSearch" AndAlso Not C.Text = "" Then
					txtSearch.Text = C.Text
				End If
			Next C
			
			If Not frmImportCover.picCover.Image Is Nothing Then
				picCover.Image = frmImportCover.picCover.Image
				' The cover now comes from the dialog, not from a chosen file, so the file name is
				' cleared.
				OpenCoverFile.FileName = ""
			End If
		End If
	End Sub

#Region "Import from DAEMON Tools Lite"
	''' <summary>
	''' Reads the program's own config file and returns the value attribute of the appSettings entry
	''' keyed 'D-Tools'. It returns "" when that attribute is missing and Nothing when the entry is
	''' missing; Load throws if the file is absent.
	''' </summary>
	Private Function GetDaemonInstallPath() As String
		Dim daemonConfig As New System.Xml.XmlDocument
		daemonConfig.Load(GetInstallPath() & "dvdcollection.exe.config")
		Dim daemonnode As System.Xml.XmlNode
		daemonnode = daemonConfig.SelectSingleNode("configuration/appSettings/add[@key = 'D-Tools']")
		If Not daemonnode Is Nothing Then
			Return GetNodeAttribute(daemonnode, "value", "")
		Else
			Return Nothing
		End If
	End Function
#End Region

	''' <summary>
	''' Returns DefaultValue for a Nothing node or a missing attribute, so callers never handle
	''' Nothing themselves.
	''' </summary>
	Public Function GetNodeAttribute(ByVal Node As System.Xml.XmlNode, ByVal AttributeName As String, ByVal DefaultValue As String) As String
		If Not Node Is Nothing Then
			Dim Attribute As System.Xml.XmlAttribute = Node.Attributes.GetNamedItem(AttributeName)
			If Attribute Is Nothing Then
				Return DefaultValue
			Else
				Return Attribute.Value
			End If
		Else
			Return DefaultValue
		End If
	End Function
	
	''' <summary>
	''' Picks the Danish or the UK loader from the language chosen in cmbLanguage; Items.Item throws
	''' when no language is selected (index -1).
	''' </summary>
	Private Sub lstResults_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstResults.SelectedIndexChanged
		If cmbLanguage.Items.Item(cmbLanguage.SelectedIndex) = "Danish" Then
			LoadDataDK()
		Else
			LoadDataUK()
		End If
	End Sub
	
	Private Sub txtSearch_KeyPressed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSearch.KeyPress
		' Enter (carriage return) starts the same search as the search button.
		If e.KeyChar = ControlChars.Cr Then
			btnSearch_Click(Nothing, Nothing)
		End If
	End Sub
	
End Class
