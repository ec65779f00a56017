' The collection library (002, dvdcollection.collection) as the Media Center page calls it.
Imports System.Xml
Imports dvdcollection

Public Class CollectionTests

    ''' <summary>
    ''' Rewrites one appSettings value in the installed config through an XPath lookup on the key.
    ''' The key must already be in the file, or SelectSingleNode finds nothing and the assignment
    ''' throws. strTarget must end with a separator, as Install's folders do.
    ''' </summary>
    Private Shared Sub SetSetting(ByVal strTarget As String, ByVal strKey As String, ByVal strValue As String)
        Dim objConfig As New XmlDocument
        objConfig.Load(strTarget & "dvdcollection.exe.config")
        objConfig.SelectSingleNode("configuration/appSettings/add[@key = '" & strKey & "']").Attributes("value").Value = strValue
        objConfig.Save(strTarget & "dvdcollection.exe.config")
    End Sub

    ''' <summary>
    ''' Installs and seeds first, then builds the collection last, after the install and data it
    ''' works on.
    ''' </summary>
    Private Shared Function Seeded() As collection
        Seed(Install())
        Return New collection()
    End Function

    Private Shared Function Names(ByVal strTable As String) As String()
        ' An empty table means no items. Splitting "" would give one empty row, and index 17 of it
        ' would throw.
        If strTable = "" Then Return {}
        ' Rows are split on "|". The 18th apostrophe-delimited field of each row is the item's
        ' name.
        Return strTable.Split("|"c).Select(Function(s) s.Split("'"c)(17)).ToArray()
    End Function

    ''' <summary>
    ''' Each row gives the view, the filter and its value, online only, not watched only, and the
    ''' names expected in sort order. For example, Actors filtered by Title 2 is Al Cy, because Beta
    ''' (id 2) links actors 1 and 3. Directors not watched is only Ann, because Bob's one title,
    ''' Beta, is watched. Years online only is 1999, because Beta is the only 2001 title and it is
    ''' offline.
    ''' </summary>
    <Theory>
    <InlineData("Titles", "", "", False, False, "Alpha Beta Gamma")>
    <InlineData("Titles", "Actor", "1", False, False, "Alpha Beta")>
    <InlineData("Titles", "Director", "1", False, False, "Alpha Gamma")>
    <InlineData("Titles", "Genre", "2", False, False, "Beta")>
    <InlineData("Titles", "Year", "1999", False, False, "Alpha Gamma")>
    <InlineData("Titles", "Online", "false", False, False, "Beta")>
    <InlineData("Titles", "Watched", "true", False, False, "Beta")>
    <InlineData("Titles", "", "", True, False, "Alpha Gamma")>
    <InlineData("Titles", "", "", False, True, "Alpha Gamma")>
    <InlineData("Actors", "", "", False, False, "Al Bea")>
    <InlineData("Actors", "Title", "2", False, False, "Al Cy")>
    <InlineData("Directors", "", "", False, False, "Ann Bob")>
    <InlineData("Directors", "", "", False, True, "Ann")>
    <InlineData("Genres", "", "", False, False, "Comedy Drama")>
    <InlineData("Years", "", "", False, False, "1999 2001")>
    <InlineData("Years", "", "", True, False, "1999")>
    Public Sub BrowseCountsAndListsTheSameItems(ByVal strView As String, ByVal strFilter As String, ByVal strValue As String, ByVal bolOnline As Boolean, ByVal bolNotWatched As Boolean, ByVal strExpected As String)
        Dim objCollection As collection = Seeded()
        ' Titles sort by local title, Years by production year, and the rest by name, all
        ' ascending, so each expected list is in that order.
        Dim strOrder As String = If(strView = "Titles", "nvcLocalTitle", If(strView = "Years", "intProductionYear", "nvcName"))
        ' The 4 and 0 are the column count and the count of items before the grid.
        Dim strTable As String = objCollection.GetFocusTable(strView, strOrder, "ASC", strFilter, strValue, 4, 0, bolOnline, bolNotWatched)
        Assert.Equal(strExpected, String.Join(" ", Names(strTable)))
        ' The count, under the same filters, must equal the number of names listed.
        Assert.Equal(strExpected.Split(" "c).Length, CInt(objCollection.GetCollectionItems(strView, strFilter, strValue, bolOnline, bolNotWatched)))
        ' GetFocusTableHTML takes no arguments. It renders the table from the GetFocusTable call
        ' just before it.
        Assert.Contains(">" & strExpected.Split(" "c)(0) & "</nobr>", objCollection.GetFocusTableHTML())
    End Sub

    <Fact>
    Public Sub GridNumbersItemsAndTheirNeighboursRowByRow()
        Dim objCollection As collection = Seeded()
        ' Two columns after five items, with an empty direction. Alpha, Beta and Gamma come back
        ' in title order.
        Dim aryItems As String() = objCollection.GetFocusTable("Titles", "nvcLocalTitle", "", "", "", 2, 5).Split("|"c)
        ' Left, right, up, down of three items in two columns after five ordinary items.
        Assert.Equal({"-1,8,1,7", "-1,-1,6,-1", "6,-1,1,-1"}, aryItems.Select(Function(s) String.Join(",", s.Substring(10).Split(","c).Take(4))).ToArray())
        Dim strHtml As String = objCollection.GetFocusTableHTML()
        ' Three items in two columns make two table rows.
        Assert.Equal(2, strHtml.Split({"<tr><td width=""228"""}, StringSplitOptions.None).Length - 1)
        Assert.Contains("<span id=""item8""", strHtml)
        ' A filter that matches nothing gives an empty string, not an empty grid.
        Assert.Equal("", objCollection.GetFocusTable("Titles", "nvcLocalTitle", "", "Year", "1900", 4, 0))
    End Sub

    <Fact>
    Public Sub SortFieldAndDirectionAreChecked()
        Dim objCollection As collection = Seeded()
        ' Ratings run Alpha 8, Gamma 7, Beta 6. The lower-case "desc" is still accepted.
        Assert.Equal({"Alpha", "Gamma", "Beta"}, Names(objCollection.GetFocusTable("Titles", "intRating", "desc", "", "", 4, 0)))
        ' A sort field that is not a known column is refused with ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() objCollection.GetFocusTable("Titles", "intRating;DROP TABLE tblTitles", "", "", "", 4, 0))
        ' Only ASC or DESC, in either case, passes as a direction.
        Assert.Throws(Of ArgumentException)(Function() objCollection.GetFocusTable("Titles", "intRating", "DOWN", "", "", 4, 0))
        ' A Genre value must convert to a number, so text like this fails with
        ' InvalidCastException.
        Assert.Throws(Of InvalidCastException)(Function() objCollection.GetCollectionItems("Titles", "Genre", "1 OR 1=1"))
    End Sub

    ''' <summary>
    ''' Titles are 1 Alpha R, 2 Beta PG and 3 Gamma Unrated. With no ehshell file, PG is refused.
    ''' With no ParentalControl, or with it disabled, R passes. A limit counts only when enabled,
    ''' and it is matched case-sensitively, so mpaa_r blocks R. An unrated title passes only when
    ''' MPAA_BlockUnrated is explicitly false.
    ''' </summary>
    <Theory>
    <InlineData(Nothing, 2, False)>
    <InlineData("<Other />", 1, True)>
    <InlineData("<ParentalControl><MPAA_Enable>false</MPAA_Enable></ParentalControl>", 1, True)>
    <InlineData("<ParentalControl><MPAA_MaxAllowed>MPAA_R</MPAA_MaxAllowed></ParentalControl>", 2, False)>
    <InlineData("<ParentalControl><MPAA_Enable>true</MPAA_Enable><MPAA_MaxAllowed>MPAA_PG_13</MPAA_MaxAllowed></ParentalControl>", 2, True)>
    <InlineData("<ParentalControl><MPAA_Enable>true</MPAA_Enable><MPAA_MaxAllowed>MPAA_PG_13</MPAA_MaxAllowed></ParentalControl>", 1, False)>
    <InlineData("<ParentalControl><MPAA_Enable>true</MPAA_Enable><MPAA_MaxAllowed>MPAA_R</MPAA_MaxAllowed></ParentalControl>", 1, True)>
    <InlineData("<ParentalControl><MPAA_Enable>true</MPAA_Enable><MPAA_MaxAllowed>mpaa_r</MPAA_MaxAllowed></ParentalControl>", 1, False)>
    <InlineData("<ParentalControl><MPAA_Enable>true</MPAA_Enable></ParentalControl>", 1, False)>
    <InlineData("<ParentalControl><MPAA_Enable>true</MPAA_Enable><MPAA_BlockUnrated>false</MPAA_BlockUnrated></ParentalControl>", 3, True)>
    <InlineData("<ParentalControl><MPAA_Enable>true</MPAA_Enable><MPAA_BlockUnrated>true</MPAA_BlockUnrated></ParentalControl>", 3, False)>
    <InlineData("<ParentalControl><MPAA_Enable>true</MPAA_Enable></ParentalControl>", 3, False)>
    Public Sub TitlesAreAllowedAgainstMediaCentersMpaaSettings(ByVal strParental As String, ByVal intTitle As Integer, ByVal bolAllowed As Boolean)
        Dim strTarget As String = Install()
        Seed(strTarget)
        ' Whatever Media Center's file said at install, parental controls are on here.
        SetSetting(strTarget, "DisableParentalControls", "false")
        Dim objCollection As New collection()
        ' The rules are wrapped in an eHomeConfig root, or the file is removed for Nothing. The
        ' earlier file is put back afterwards.
        WithEhshell(If(strParental Is Nothing, Nothing, "<eHomeConfig>" & strParental & "</eHomeConfig>"),
                    Sub() Assert.Equal(bolAllowed, objCollection.IsTitleAllowed(intTitle)))
    End Sub

    <Fact>
    Public Sub DisabledParentalControlsAllowEveryTitleAndThePinIsCheckedAgainstMediaCenters()
        Dim strTarget As String = Install()
        Seed(strTarget)
        Dim objCollection As New collection()
        ' The setting changes after the collection is built, and IsTitleAllowed still follows it.
        SetSetting(strTarget, "DisableParentalControls", "true")
        WithEhshell(File.ReadAllText(Stub("ehshell.config")),
            Sub()
                ' Gamma is unrated, which would be blocked with no BlockUnrated setting, but is
                ' allowed here.
                Assert.True(objCollection.IsTitleAllowed(3))
                ' PINs are compared with the one in Media Center's file, so the same digits in
                ' another order fail.
                Assert.True(objCollection.IsPinCorrect("1234"))
                Assert.False(objCollection.IsPinCorrect("1243"))
            End Sub)
    End Sub

    <Fact>
    Public Sub SettingsAreReadFromTheConfig()
        Dim strTarget As String = Install("/ProgramTitle=Films")
        Dim objCollection As New collection()
        ' Each view's sorting comes back as a JavaScript array literal. A view with no sorting
        ' gives Nothing.
        Assert.Equal("new Array('10099','nvcName','ASC')", objCollection.GetSortings("Actors"))
        Assert.Null(objCollection.GetSortings("Nope"))
        ' The /ProgramTitle setup parameter reaches GetProgramTitle.
        Assert.Equal("Films", objCollection.GetProgramTitle())
        Assert.Equal("56", objCollection.GetTrailerQuality())
        ' A setting changed after construction is still seen by the same instance.
        SetSetting(strTarget, "DisableOnlineCheckbox", "true")
        Assert.True(objCollection.DisableOnlineCheckbox())
        Assert.False(objCollection.DisableNotWatchedCheckbox())
        Assert.Equal(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern, objCollection.GetLocaleDateFormat())
        Assert.Equal(strTarget, objCollection.GetInstallPath())
        ' The English string for the id. An unknown id gives "Localization failed: " and the id.
        Assert.Equal("The folder %1 was not found.", objCollection.LocalizationString(10127))
        Assert.Equal("Localization failed: 99999", objCollection.LocalizationString(99999))
        SetSetting(strTarget, "Language", "xx")
        ' A new collection picks up the unknown language, and the lookup then fails with the same
        ' message.
        Assert.Equal("Localization failed: 10127", New collection().LocalizationString(10127))
        File.Delete(strTarget & "dvdcollection.exe.config")
        ' With no config file at all, the lookup still returns the failure text instead of
        ' throwing.
        Assert.Equal("Localization failed: 10127", New collection().LocalizationString(10127))
    End Sub

    <Fact>
    Public Sub PlayFindsAVideoInTheTitlesFolderAndMountsWithDaemonTools()
        Dim strTarget As String = Install()
        Seed(strTarget)
        Directory.CreateDirectory(strTarget & "Alpha")
        File.WriteAllText(strTarget & "Alpha/notes.txt", "")
        ' The text file is not a video, and the upper-case .MPG still counts as one.
        File.WriteAllText(strTarget & "Alpha/Film.MPG", "")
        Directory.CreateDirectory(strTarget & "Empty")
        Execute(strTarget, "UPDATE tblTitles SET nvcFolder = '" & strTarget & "Alpha' WHERE intId = 1",
                "UPDATE tblTitles SET nvcFolder = '" & strTarget & "Empty' WHERE intId = 2",
                "UPDATE tblTitles SET nvcFolder = '" & strTarget & "Gone' WHERE intId = 3")
        Dim objCollection As New collection()
        Assert.Equal(strTarget & "Alpha/Film.MPG", objCollection.GetFirstCompatibleVideo(1))
        ' An existing folder with no video gives an empty string.
        Assert.Equal("", objCollection.GetFirstCompatibleVideo(2))
        ' A missing folder gives -2, a bar, and message 10127 with %1 replaced by the folder.
        Assert.Equal("-2|The folder " & strTarget & "Gone was not found.", objCollection.GetFirstCompatibleVideo(3))
        Execute(strTarget, "UPDATE tblTitles SET nvcFolder = NULL WHERE intId = 2")
        Assert.Equal("", objCollection.GetFirstCompatibleVideo(2))

        ' With no D-Tools path configured, mounting reports that Daemon Tools was not found.
        Assert.StartsWith("Daemon Tools was not found", objCollection.MountISOFile("/films/a.iso"))
        Dim strLog As String = strTarget & "daemon.log"
        Environment.SetEnvironmentVariable("DAEMON_LOG", strLog)
        ' A file that cannot be started.
        SetSetting(strTarget, "D-Tools", strTarget & "dvdcollection.mcl")
        Assert.StartsWith("Could not start Daemon Tools", objCollection.MountISOFile("/films/a.iso"))
        SetSetting(strTarget, "D-Tools", Stub("daemon/daemon"))
        ' An empty string means the mount started.
        Assert.Equal("", objCollection.MountISOFile("/films/a ""b"".iso"))
        ' Double quotes are stripped from the path, which is passed once as "-mount 0," followed
        ' by the path.
        Assert.Equal("-mount 0,/films/a b.iso", Assert.Single(LogLines(strLog)))
    End Sub

    <Fact>
    Public Sub WatchedStatusIsSetAndFiltered()
        Dim objCollection As collection = Seeded()
        ' Gamma becomes watched alongside Beta.
        objCollection.SetTitleWatchedStatus(3, 1)
        Assert.Equal({"Beta", "Gamma"}, Names(objCollection.GetFocusTable("Titles", "nvcLocalTitle", "ASC", "Watched", "true", 4, 0)))
        objCollection.SetTitleWatchedStatus(2, 0)
        ' After Beta is unmarked only Gamma is watched, and "yes" is also read as true.
        Assert.Equal(1, CInt(objCollection.GetCollectionItems("Titles", "Watched", "yes")))
    End Sub

End Class
