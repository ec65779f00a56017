' Test helpers: an installed copy made through the setup stand-in, a database query, and a
' timer that answers the modal dialogs that a path opens.
Imports System.Data.OleDb
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Helpers

    Public ReadOnly Property EhshellConfig As String = "/usr/share/Microsoft/eHome/ehshell.config"

    Sub New()
        ' Keeps the tests off the machine's registry.
        Dim strRegistry As String = Path.Combine(Path.GetTempPath(), "dvdtests-registry-" & Diagnostics.Process.GetCurrentProcess().Id)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", strRegistry)
    End Sub

    ''' <summary>
    ''' Installs into a new folder through the setup stand-in, in English unless a /Language comes
    ''' later; returns the folder.
    ''' </summary>
    Public Function Install(ParamArray aryParameters As String()) As String
        Dim strTarget As String = NewFolder()
        InstallInto(strTarget, aryParameters)
        Return strTarget
    End Function

    ''' <summary>A new empty folder for an install, its path ending with a separator.</summary>
    Public Function NewFolder() As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "dvdtests-" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(strFolder)
        Return strFolder
    End Function

    ''' <summary>Installs into the folder; returns the messages that the installer showed.</summary>
    Public Function InstallInto(ByVal strTarget As String, ParamArray aryParameters As String()) As List(Of String)
        Return Answering(Sub() Setup.Setup.Main({strTarget, "/Language=en"}.Concat(aryParameters).ToArray()))
    End Function

    ''' <summary>
    ''' Runs the action with Media Center's ehshell.config holding the text (none when Nothing), and
    ''' puts back what was there.
    ''' </summary>
    Public Sub WithEhshell(ByVal strConfig As String, ByVal objAction As Action)
        Dim strSaved As String = If(File.Exists(EhshellConfig), File.ReadAllText(EhshellConfig), Nothing)
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(EhshellConfig))
            If strConfig Is Nothing Then File.Delete(EhshellConfig) Else File.WriteAllText(EhshellConfig, strConfig)
            objAction()
        Finally
            If strSaved Is Nothing Then File.Delete(EhshellConfig) Else File.WriteAllText(EhshellConfig, strSaved)
        End Try
    End Sub

    ''' <summary>
    ''' Three titles: Alpha (1999, Drama, Ann, R, online, 8) and Gamma (1999, Drama, Ann, unrated,
    ''' online, 7), Beta (2001, Comedy, Bob, PG, offline disc 3, watched, 6); Al plays in Alpha and
    ''' Beta, Bea in Alpha and Gamma, Cy in Beta.
    ''' </summary>
    Public Sub Seed(ByVal strTarget As String)
        Execute(strTarget,
            "INSERT INTO tblGenres (nvcName) VALUES ('Drama')", "INSERT INTO tblGenres (nvcName) VALUES ('Comedy')",
            "INSERT INTO tblDirectors (nvcName, nvcUrl) VALUES ('Ann', '')", "INSERT INTO tblDirectors (nvcName, nvcUrl) VALUES ('Bob', '')",
            "INSERT INTO tblCertifications (nvcName) VALUES ('Unrated')", "INSERT INTO tblCertifications (nvcName) VALUES ('PG')", "INSERT INTO tblCertifications (nvcName) VALUES ('R')",
            "INSERT INTO tblActors (nvcName, nvcUrl, intImageWidth, intImageHeight) VALUES ('Al', '', 0, 0)",
            "INSERT INTO tblActors (nvcName, nvcUrl, intImageWidth, intImageHeight) VALUES ('Bea', '', 0, 0)",
            "INSERT INTO tblActors (nvcName, nvcUrl, intImageWidth, intImageHeight) VALUES ('Cy', '', 0, 0)",
            "INSERT INTO tblTitles (nvcLocalTitle, nvcOriginalTitle, ntxDescription, nvcDirector, intDirector, intProductionYear, datDVDRelease, intRating, intRuntime, intGenre, nvcFolder, nvcCover, intCoverWidth, intCoverHeight, nvcUrl, nvcTrailerUrl, bitOnline, intOfflineNumber, nvcTagLine, bitWatched, intCertification, nvcCertificationCause) VALUES ('Alpha', 'Alpha O', 'About Alpha', 'Ann', 1, 1999, #2006-05-01#, 8, 101, 1, '', '', 0, 0, '', 'http://trailer/alpha', True, 0, 'It''s first', False, 3, 'Rated R for fun')",
            "INSERT INTO tblTitles (nvcLocalTitle, nvcOriginalTitle, ntxDescription, nvcDirector, intDirector, intProductionYear, datDVDRelease, intRating, intRuntime, intGenre, nvcFolder, nvcCover, intCoverWidth, intCoverHeight, nvcUrl, nvcTrailerUrl, bitOnline, intOfflineNumber, nvcTagLine, bitWatched, intCertification, nvcCertificationCause) VALUES ('Beta', 'Beta O', 'About Beta', 'Bob', 2, 2001, NULL, 6, 95, 2, '', '', 0, 0, '', '', False, 3, 'Second', True, 2, '')",
            "INSERT INTO tblTitles (nvcLocalTitle, nvcOriginalTitle, ntxDescription, nvcDirector, intDirector, intProductionYear, datDVDRelease, intRating, intRuntime, intGenre, nvcFolder, nvcCover, intCoverWidth, intCoverHeight, nvcUrl, nvcTrailerUrl, bitOnline, intOfflineNumber, nvcTagLine, bitWatched, intCertification, nvcCertificationCause) VALUES ('Gamma', 'Gamma O', 'About Gamma', 'Ann', 1, 1999, #5/2/2007#, 7, 88, 1, '', '', 0, 0, '', '', True, 0, 'Third', False, 1, '')",
            "INSERT INTO tblTitleActor (intTitle, intActor) VALUES (1, 1)", "INSERT INTO tblTitleActor (intTitle, intActor) VALUES (1, 2)",
            "INSERT INTO tblTitleActor (intTitle, intActor) VALUES (2, 1)", "INSERT INTO tblTitleActor (intTitle, intActor) VALUES (2, 3)",
            "INSERT INTO tblTitleActor (intTitle, intActor) VALUES (3, 2)")
    End Sub

    ''' <summary>The first column of each row that the query gives.</summary>
    Public Function Column(ByVal strTarget As String, ByVal strSql As String) As List(Of Object)
        Dim objConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & strTarget & "dvdcollection.mdb")
        objConnection.Open()
        Dim objCommand As OleDbCommand = objConnection.CreateCommand()
        objCommand.CommandText = strSql
        Dim objReader As OleDbDataReader = objCommand.ExecuteReader()
        Dim lstValues As New List(Of Object)
        While objReader.Read()
            lstValues.Add(objReader.GetValue(0))
        End While
        objReader.Close()
        objConnection.Close()
        Return lstValues
    End Function

    Public Sub Execute(ByVal strTarget As String, ParamArray aryStatements As String())
        Setup.Setup.Execute(strTarget, aryStatements)
    End Sub

    ''' <summary>The full path of a file or folder under stubs/.</summary>
    Public Function Stub(ByVal strName As String) As String
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs", strName))
    End Function

    ''' <summary>The lines of a log that a started stand-in writes, once it has written them.</summary>
    Public Function LogLines(ByVal strLog As String) As String()
        For intWait As Integer = 1 To 100
            If File.Exists(strLog) Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Threading.Thread.Sleep(200)
        Return File.ReadAllLines(strLog)
    End Function

    ''' <summary>
    ''' Runs the action while a timer closes each modal dialog that it opens: a message box gets the
    ''' answer, an input box strInput, any other dialog objDialog (its accept button or OK when there is
    ''' none). Returns
    ''' the texts of the message and input boxes, in order.
    ''' </summary>
    Public Function Answering(ByVal objAction As Action, Optional ByVal objAnswer As DialogResult = DialogResult.OK, Optional ByVal strInput As String = Nothing, Optional ByVal objDialog As Action(Of Form) = Nothing) As List(Of String)
        Dim lstSeen As New List(Of String)
        Dim lstHandled As New HashSet(Of Form)
        Dim lstSeenTicks As New Dictionary(Of Form, Integer)
        Dim objTimer As New Timer With {.Interval = 50}
        AddHandler objTimer.Tick,
            Sub()
                For Each objForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If Not objForm.Modal OrElse Not objForm.Visible Then Continue For
                    Dim objText As FieldInfo = objForm.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                    If objText IsNot Nothing Then
                        If Not lstHandled.Add(objForm) Then Continue For
                        lstSeen.Add(CStr(objText.GetValue(objForm)))
                        objForm.DialogResult = objAnswer
                    ElseIf strInput IsNot Nothing AndAlso objForm.Controls.OfType(Of TextBox)().Any() Then
                        If Not lstHandled.Add(objForm) Then Continue For
                        lstSeen.Add(objForm.Text)
                        objForm.Controls.OfType(Of TextBox)().First().Text = strInput
                        objForm.DialogResult = DialogResult.OK
                    ElseIf objDialog IsNot Nothing Then
                        If lstHandled.Add(objForm) Then objDialog(objForm)
                    ElseIf objForm.AcceptButton IsNot Nothing Then
                        ' A file or folder dialog fills its view on a worker first: its button is
                        ' pressed once, half a second after it shows.
                        lstSeenTicks(objForm) = If(lstSeenTicks.ContainsKey(objForm), lstSeenTicks(objForm), 0) + 1
                        If lstSeenTicks(objForm) = 10 Then objForm.AcceptButton.PerformClick()
                    Else
                        objForm.DialogResult = DialogResult.OK
                    End If
                Next
            End Sub
        objTimer.Start()
        Try
            objAction()
        Finally
            objTimer.Stop()
            objTimer.Dispose()
        End Try
        Return lstSeen
    End Function

    Public Function CallPrivate(ByVal objTarget As Object, ByVal strName As String, ParamArray aryArguments As Object()) As Object
        Return objTarget.GetType().GetMethod(strName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(objTarget, aryArguments)
    End Function

    Public Function Field(Of T)(ByVal objTarget As Object, ByVal strName As String) As T
        Return CType(objTarget.GetType().GetField(strName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.IgnoreCase).GetValue(objTarget), T)
    End Function

End Module
