' Fills the add-movie form from the IMDb title page of the movie selected in lstResults, using
' aryMovieIds at the same index to build the URL. The page is downloaded once, and each field is
' cut out by finding a text marker with InStr and taking the text with Mid up to a delimiter after
' it. A missing marker usually leaves a default value and shows a localized message. Two more
' downloads, the trailers page and then a videodetective redirect, give the trailer URL. The cast
' loop fills lstActors and aryActorUrls in step, so an index in one matches the same index in the
' other.
Imports System.Net
Imports System.Text

Partial Public Class AddMovie
	Inherits Form

#Region "Private Subs"

	''' <summary>
	''' Needs a selection in lstResults whose index is valid in aryMovieIds; without one it only
	''' shows message 10058.
	''' </summary>
	Private Sub LoadDataUK()

		' Counts cast-loop passes and caps them at 100.
		Dim x As Integer

		If lstResults.SelectedIndex > -1 Then

			' Both lists are cleared together so that actor names and their URLs stay paired by
			' index.
			lstActors.Items.Clear()
			aryActorUrls.Clear()

			lblStatus.Text = LocalizationString(10037)
			' DoEvents lets the status label repaint before the blocking download starts.
			Application.DoEvents()

			' This one WebClient is reused for the title page, the trailers page and the video
			' redirect.
			Dim WC As New WebClient()

			Dim responseData As String = ""
			' A failed download only shows a message, and responseData stays empty, so all parsing
			' below is skipped.
			Try
				Dim buffer As Byte() = WC.DownloadData("http://www.imdb.com/title/" & aryMovieIds(lstResults.SelectedIndex))
				responseData = Encoding.Default.GetString(buffer)

				lblStatus.Text = LocalizationString(10044)
				Application.DoEvents()
			Catch ex As Exception
				MsgBox(LocalizationString(10131))
			End Try

			If responseData <> "" Then

				' Any exception while parsing ends up in the handler at the bottom. The text boxes
				' are written only at the end, so they keep their old values, but actors added
				' before the failure stay in the lists.
				Try
					Dim posStringstart As Integer
					Dim posStringend As Integer

					Dim intRuntime As Integer

					Dim strLocaltitle As String
					Dim strOriginaltitle As String
					Dim intProductionYear As Integer
					Dim strDVDRelease As String
					Dim strGenre As String
					Dim intRating As Integer
					Dim strTagLine As String
					Dim strPlotOutline As String
					Dim strUrl As String
					Dim strDirector As String
					Dim strMPAARating As String
					Dim strMPAARatingCause As String

					Dim strTrailerUrl As String

					' 14 is the length of the marker class="title">, so the start moves on to the
					' first character of the title once the marker is found.
					posStringstart = InStr(responseData, "class=""title"">", CompareMethod.Binary)
					If posStringstart > 0 Then
						posStringstart = posStringstart + 14
						posStringend = InStr(posStringstart, responseData, "<", CompareMethod.Binary)
					Else
						posStringend = 0
					End If

					strLocaltitle = ""
					If posStringstart > 0 Then
						' If no "<" follows, posStringend is 0 and Mid gets a negative length,
						' which throws into the outer handler.
						strLocaltitle = Trim(Mid(responseData, posStringstart, posStringend - posStringstart))
					Else
						MsgBox(LocalizationString(10045))
					End If

					' No separate original title is read, so it copies the local title.
					strOriginaltitle = strLocaltitle

					' The year is the text of the first "/Years/" link, between its ">" and the
					' next "<". For example, /Years/1999">1999< gives "1999".
					posStringstart = InStr(responseData, "/Years/", CompareMethod.Binary)
					If posStringstart > 0 Then
						posStringstart = InStr(posStringstart, responseData, ">", CompareMethod.Binary) + 1
						posStringend = InStr(posStringstart, responseData, "<", CompareMethod.Binary)
					Else
						posStringend = 0
					End If

					' The year stays 0 when it is missing or its text does not parse.
					intProductionYear = 0
					If posStringstart > 0 Then
						Dim strYear As String
						strYear = Mid(responseData, posStringstart, posStringend - posStringstart)

						Try
							intProductionYear = CInt(strYear)
						Catch ex As Exception
							intProductionYear = 0
						End Try
					Else
						MsgBox(LocalizationString(10046))
					End If

					' The DVD release date is not read from the page and is always left empty.
					strDVDRelease = ""

					strGenre = "Unknown"
					If InStr(responseData, "/Genres/", CompareMethod.Binary) > 0 Then
						' Only the first genre link after "/Genres/" is used, taken from its ">"
						' to the next "<".
						posStringstart = InStr(InStr(responseData, "/Genres/", CompareMethod.Binary), responseData, ">", CompareMethod.Binary) + 1
						If posStringstart > 0 Then
							posStringend = InStr(posStringstart, responseData, "<", CompareMethod.Binary)
						Else
							posStringend = 0
						End If

						If posStringstart > 0 Then
							strGenre = Mid(responseData, posStringstart, posStringend - posStringstart)
						End If
					Else
						MsgBox(LocalizationString(10047))
					End If

					' Stays "0" when the page has no "User Rating:", so the rating becomes 0.
					Dim strRating As String = "0"
					If InStr(responseData, "User Rating:") > 0 Then
						' The rating is the text after the "<b>" that follows "User Rating:", up
						' to the next "/". For example, <b>7.8/10 gives "7.8".
						posStringstart = InStr(InStr(responseData, "User Rating:"), responseData, "<b>", CompareMethod.Binary) + 3
						If posStringstart > 0 Then
							posStringend = InStr(posStringstart, responseData, "/", CompareMethod.Binary)
						Else
							posStringend = 0
						End If

						If posStringstart > 0 Then
							strRating = Mid(responseData, posStringstart, posStringend - posStringstart)

							' The page uses "." as its separator, so it is swapped for the current
							' culture's currency decimal separator before CDbl parses it.
							strRating = Replace(strRating, ".", Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator, 1, -1, CompareMethod.Binary)
						End If
					Else
						MsgBox(LocalizationString(10048))
					End If

					Try
						' CInt rounds half to even, so 7.8 gives 8 and 6.5 gives 6. Text that does
						' not parse gives -1, which tells it apart from a missing rating (0).
						intRating = CInt(CDbl(strRating))
					Catch ex As Exception
						intRating = -1
					End Try

					strUrl = "http://www.imdb.com/title/" & aryMovieIds(lstResults.SelectedIndex)

					strTagLine = ""
					If InStr(responseData, "Tagline:", CompareMethod.Binary) > 0 Then
						' The +12 skips the 8-character marker and the 4 characters after it. The
						' tagline runs to the next "<".
						posStringstart = InStr(responseData, "Tagline:", CompareMethod.Binary) + 12
						If posStringstart > 0 Then
							posStringend = InStr(posStringstart, responseData, "<", CompareMethod.Binary)
						Else
							posStringend = 0
						End If
						If posStringstart > 0 Then
							strTagLine = Trim(Mid(responseData, posStringstart, posStringend - posStringstart))
						End If
					Else
						MsgBox(LocalizationString(10049))
					End If

					strPlotOutline = ""
					If InStr(responseData, "Plot Outline:", CompareMethod.Binary) > 0 Then
						' The +18 skips the 13-character marker and 5 more characters.
						posStringstart = InStr(responseData, "Plot Outline:", CompareMethod.Binary) + 18
						If posStringstart > 0 Then
							posStringend = InStr(posStringstart, responseData, "<", CompareMethod.Binary)
						Else
							posStringend = 0
						End If
						If posStringstart > 0 Then
							strPlotOutline = Mid(responseData, posStringstart, posStringend - posStringstart)
						End If
					Else
						MsgBox(LocalizationString(10050))
					End If

					intRuntime = 0
					If InStr(responseData, "Runtime:", CompareMethod.Binary) > 0 Then
						' The +13 skips the 8-character marker and 5 more characters. The end is
						' set just before "min".
						posStringstart = InStr(responseData, "Runtime:", CompareMethod.Binary) + 13
						If posStringstart > 0 Then
							posStringend = InStr(posStringstart, responseData, "min", CompareMethod.Binary) - 1
						Else
							posStringend = 0
						End If
						If posStringstart > 0 Then
							Dim strRuntimes As String = Mid(responseData, posStringstart, posStringend - posStringstart)

							Dim i As Integer
							Dim strRuntime As String = ""
							Dim booFinished As Boolean = False

							' Walks backward from two characters before "min", collecting digits
							' until the first non-digit. For "128 min", the character before "m"
							' is the space and is skipped, then 8, 2 and 1 are prepended, giving
							' "128".
							For i = 1 To 99
								If Not booFinished Then
									If IsNumeric(Mid(responseData, posStringend - i, 1)) Then
										strRuntime = Mid(responseData, posStringend - i, 1) & strRuntime
									Else
										booFinished = True
									End If
								End If
							Next

							If IsNumeric(strRuntime) Then
								intRuntime = CInt(strRuntime)
							End If
						Else
							MsgBox(LocalizationString(10051))
						End If
					End If

					strMPAARating = "Unrated"
					strMPAARatingCause = ""
					' Parses only when a "Rated " follows the first "/mpaa" link. Otherwise the
					' rating stays "Unrated" with an empty cause.
					If InStr(responseData, "/mpaa", CompareMethod.Binary) > 0 AndAlso InStr(InStr(responseData, "/mpaa", CompareMethod.Binary), responseData, "Rated ", CompareMethod.Binary) > 0 Then
						' The cause is the text from 5 past the "</b>" after "/mpaa" up to the
						' next "<br>". It is shown in full, including the "Rated ..." words.
						posStringstart = InStr(InStr(responseData, "/mpaa", CompareMethod.Binary), responseData, "</b>", CompareMethod.Binary) + 5
						If posStringstart > 0 Then
							posStringend = InStr(posStringstart, responseData, "<br>", CompareMethod.Binary)
						Else
							posStringend = 0
						End If

						If posStringstart > 0 AndAlso posStringend > 0 Then
							strMPAARatingCause = Mid(responseData, posStringstart, posStringend - posStringstart)
							If strMPAARatingCause <> "" Then
								' The rating is the word after "Rated ". For example, "Rated PG-13
								' for violence" gives a start of 7 and the space at 12, so
								' "PG-13".
								posStringstart = InStr(strMPAARatingCause, "Rated", CompareMethod.Binary) + 6
								If posStringstart > 0 Then
									posStringend = InStr(posStringstart, strMPAARatingCause, " ", CompareMethod.Binary)
									' A cause that ends with the rating has no space after it.
									If posStringend = 0 Then posStringend = Len(strMPAARatingCause) + 1
								Else
									posStringend = 0
								End If
								If posStringstart > 0 Then
									strMPAARating = Mid(strMPAARatingCause, posStringstart, posStringend - posStringstart)
								End If
							End If

							' When the word is not one of the five US ratings, it tries the text
							' between "List?certificates=USA" plus one character and the next "&".
							If strMPAARating <> "G" And strMPAARating <> "PG" And strMPAARating <> "PG-13" And strMPAARating <> "R" And strMPAARating <> "NC-17" Then
								If InStr(responseData, "List?certificates=USA", CompareMethod.Binary) > 0 Then
									posStringstart = InStr(responseData, "List?certificates=USA", CompareMethod.Binary) + 22
									posStringend = InStr(posStringstart, responseData, "&", CompareMethod.Binary)
									strMPAARating = Mid(responseData, posStringstart, posStringend - posStringstart)
								End If
							End If

							' Anything that is still not one of the five ratings is stored as
							' "Unrated".
							If strMPAARating <> "G" And strMPAARating <> "PG" And strMPAARating <> "PG-13" And strMPAARating <> "R" And strMPAARating <> "NC-17" Then
								strMPAARating = "Unrated"
							End If
						Else
							MsgBox(LocalizationString(10052))
						End If

					End If

					strTrailerUrl = ""

					Dim strTrailerResult As String = ""

					' A failed trailers download is ignored, and the trailer URL stays empty.
					Try

						Dim buffer2 As Byte() = WC.DownloadData("http://www.imdb.com/title/" & aryMovieIds(lstResults.SelectedIndex) & "/trailers")
						lblStatus.Text = LocalizationString(10063)
						Application.DoEvents()

						strTrailerResult = Encoding.Default.GetString(buffer2)
					Catch ex As Exception
					End Try

					If strTrailerResult <> "" Then
						If InStr(strTrailerResult, "http://videodetective.com/home.asp?PublishedID=", CompareMethod.Binary) > 0 Then
							' The link runs to the next double quote, and the digits after its "="
							' become the video id. Non-numeric text makes CInt throw into the
							' outer handler.
							posStringstart = InStr(strTrailerResult, "http://videodetective.com/home.asp?PublishedID=", CompareMethod.Binary)
							If posStringstart > 0 Then
								posStringend = InStr(posStringstart, strTrailerResult, """", CompareMethod.Binary)
							Else
								posStringend = 0
							End If

							If posStringstart > 0 Then
								Dim strTemp As String = Mid(strTrailerResult, posStringstart, posStringend - posStringstart)
								posStringstart = InStr(strTemp, "=", CompareMethod.Binary) + 1

								If posStringstart > 0 Then
									Dim intVideoId As Integer = CInt(Mid(strTemp, posStringstart))

									Dim strVideoUrl As String = "http://www.videodetective.net/videoad/adredir.asp?publishedid=" & CStr(intVideoId)

									Dim result As String = ""

									' A failed redirect download is ignored, and the trailer URL
									' stays empty.
									Try
										Dim buffer As Byte() = WC.DownloadData(strVideoUrl)
										result = Encoding.Default.GetString(buffer)
									Catch ex As Exception
									End Try

									If result <> "" Then
										If InStr(result, "<REF HREF=""http://", CompareMethod.Binary) > 0 Then
											posStringstart = InStr(result, "<REF HREF=""http://", CompareMethod.Binary) + 11
											If posStringstart > 0 Then
												posStringend = InStr(posStringstart, result, """", CompareMethod.Binary)
											Else
												posStringend = 0
											End If

											If posStringstart > 0 Then
												strTrailerUrl = Mid(result, posStringstart, posStringend - posStringstart)
											Else
												MsgBox(LocalizationString(10053))
											End If
										End If
									End If
								Else
									MsgBox(LocalizationString(10053))
								End If
							End If
						End If
					End If

					strDirector = ""
					If InStr(responseData, "Directed by", CompareMethod.Binary) > 0 Then
						' The director is the text of the first "/name" link after "Directed by".
						' Its URL goes into the form-level strDirectorUrl.
						posStringstart = InStr(InStr(InStr(responseData, "Directed by", CompareMethod.Binary), responseData, "<a href=""/name", CompareMethod.Binary) + 1, responseData, ">", CompareMethod.Binary) + 1
						If posStringstart > 0 Then
							posStringend = InStr(posStringstart, responseData, "<", CompareMethod.Binary)
						Else
							posStringend = 0
						End If
						If posStringstart > 0 Then
							strDirector = Mid(responseData, posStringstart, posStringend - posStringstart)

							' The same name link: +9 skips <a href=" and the opening quote; ending two
							' before ">" keeps the closing quote and the character before it out of
							' the URL.
							posStringstart = InStr(InStr(responseData, "Directed by", CompareMethod.Binary), responseData, "<a href=""/name", CompareMethod.Binary) + 9

							If posStringstart > 0 Then
								posStringend = InStr(posStringstart, responseData, ">", CompareMethod.Binary) - 2
							Else
								posStringend = 0
							End If

							If posStringstart > 0 Then
								strDirectorUrl = "http://www.imdb.com" & Mid(responseData, posStringstart, posStringend - posStringstart)
							Else
								MsgBox(LocalizationString(10054))
							End If
						Else
							MsgBox(LocalizationString(10054))
						End If
					Else
						' Without a "Directed by" section, both the name and strDirectorUrl are
						' cleared.
						strDirector = ""
						strDirectorUrl = ""
					End If

					x = 0
					Dim blnFinished As Boolean = False

					Dim cast As Integer

					' The headings are tried in this order on a lowercased copy, and the position
					' found is used as the starting point in the original text.
					If InStr(LCase(responseData), "cast overview", CompareMethod.Binary) > 0 Then
						cast = InStr(LCase(responseData), "cast overview", CompareMethod.Binary)
					ElseIf InStr(LCase(responseData), "credited cast", CompareMethod.Binary) > 0 Then
						cast = InStr(LCase(responseData), "credited cast", CompareMethod.Binary)
					ElseIf InStr(LCase(responseData), "cast:", CompareMethod.Binary) > 0 Then
						cast = InStr(LCase(responseData), "cast:", CompareMethod.Binary)
					End If

					' Stops at the "(more)" link or after 100 links, whichever comes first. A page
					' without a cast heading has no actors.
					Do Until blnFinished Or x = 100 Or cast = 0

						' Each pass takes the next "<a href=" at or after cast. Its link text is
						' the actor name and its href, built as for the director, is the actor
						' URL.
						posStringstart = InStr(InStr(cast, responseData, "<a href=", CompareMethod.Binary) + 1, responseData, ">", CompareMethod.Binary) + 1
						If posStringstart > 0 Then
							posStringend = InStr(posStringstart, responseData, "<", CompareMethod.Binary)
						Else
							posStringend = 0
						End If

						If posStringstart > 0 Then
							Dim strActor As String = Mid(responseData, posStringstart, posStringend - posStringstart)
							strActor = StripeString(strActor)

							posStringstart = InStr(cast, responseData, "<a href=", CompareMethod.Binary) + 9

							If posStringstart > 0 Then
								posStringend = InStr(posStringstart, responseData, ">", CompareMethod.Binary) - 2
							Else
								posStringend = 0
							End If

							If posStringstart > 0 Then
								Dim strActorUrl As String = Mid(responseData, posStringstart, posStringend - posStringstart)

								' The "(more)" link ends the loop and is not added to either list.
								If strActor <> "(more)" Then
									aryActorUrls.Add("http://www.imdb.com" + strActorUrl)
									lstActors.Items.Add(strActor)
								Else
									blnFinished = True
								End If
							Else
								MsgBox(LocalizationString(10055))
							End If
						Else
							MsgBox(LocalizationString(10055))
						End If

						' Moving cast to the end of the current href makes the next pass find the
						' following link.
						cast = posStringend

						x = x + 1
					Loop

					' All form fields are written here, in one place, only after every step above
					' has succeeded.
					txtLocalTitle.Text = StripeString(strLocaltitle)
					txtOriginalTitle.Text = StripeString(strOriginaltitle)
					txtProductionYear.Text = CStr(intProductionYear)
					txtDVDRelease.Text = StripeString(strDVDRelease)
					txtGenre.Text = StripeString(strGenre)
					txtRating.Text = CStr(intRating)
					txtUrl.Text = StripeString(strUrl)
					txtTrailerUrl.Text = StripeString(strTrailerUrl)
					txtRuntime.Text = CStr(intRuntime)
					txtDescription.Text = StripeMultilineString(strPlotOutline)
					txtTagLine.Text = StripeMultilineString(strTagLine)
					txtDirector.Text = StripeString(strDirector)

					' The combo text is cleared first, so the value from SetMPAARating replaces
					' any earlier selection.
					cmbMPAARating.ResetText()
					SetMPAARating(strMPAARating)

					txtMPAARatingCause.Text = StripeString(strMPAARatingCause)

					' The completion status is set only when parsing finished without an
					' exception.
					lblStatus.Text = LocalizationString(10057)
				Catch ex As Exception
					MsgBox(LocalizationString(10056) & ex.Message)
				End Try

			End If
		Else
			MsgBox(LocalizationString(10058))
		End If
	End Sub


#End Region

End Class
