' The jobs' database paths that the Jet stand-in carries, through the program's own code.
Imports dvdcollection

Public Class DatabaseTests

    <Fact>
    Public Sub CollectionCountsListsAndLoadsTitles()
        Dim strTarget As String = Install()
        Seed(strTarget)
        Dim objCollection As New collection()

        Assert.Equal(3, objCollection.GetCollectionItems("Titles", "", ""))
        Dim strTable As String = objCollection.GetFocusTable("Titles", "nvcLocalTitle", "DESC", "", "", 4, 0)
        ' DESC reverses the title order.
        Assert.Equal({"Gamma", "Beta", "Alpha"}, strTable.Split("|"c).Select(Function(s) s.Split("'"c)(17)).ToArray())
        ' Alpha and Gamma are online, so the HTML carries the online icon.
        Assert.Contains("Images/online.gif", objCollection.GetFocusTableHTML())
        ' True and False in Jet SQL, and a bit column read back.
        Assert.Equal(2, objCollection.GetCollectionItems("Titles", "Online", "true"))
        Assert.Equal(1, objCollection.GetCollectionItems("Titles", "Watched", "true"))

        ' LoadTitle selects the title that the Item getters then read.
        objCollection.LoadTitle(1)
        Assert.Equal("Alpha", objCollection.ItemTitle())
        ' The expected value goes through CStr, so both sides use the current culture's date
        ' format.
        Assert.Equal(CStr(New Date(2006, 5, 1)), objCollection.ItemDVDRelease())
        Assert.True(objCollection.ItemOnline())
        Assert.False(objCollection.ItemWatched())
        Assert.Equal("R", objCollection.ItemMPAARating())
        objCollection.LoadTitle(3)
        ' The Jet literal #5/2/2007# in the seed is read month first, as 2 May.
        Assert.Equal(CStr(New Date(2007, 5, 2)), objCollection.ItemDVDRelease())
    End Sub

    <Fact>
    Public Sub WindowListsTheTitlesOfTheDatabase()
        Dim strTarget As String = Install()
        Seed(strTarget)
        Using objForm As New AddMovie()
            Dim lstSeen As List(Of String) = Answering(Sub() objForm.Show())
            ' No message box opened while the window loaded.
            Assert.Empty(lstSeen)
            ' The combo box lists every title alphabetically.
            Assert.Equal({"Alpha", "Beta", "Gamma"}, objForm.cmbMovies.Items.Cast(Of String)().ToArray())
            Assert.Equal("Local title:", objForm.lblLocalTitle.Text)
        End Using
    End Sub

End Class
