' The installer (001) through the setup stand-in's hosting: Install, Commit, Uninstall.
Imports System.Xml

Public Class InstallerTests

    ''' <summary>
    ''' Reads one appSettings value from the installed config in the target folder. The file name is
    ''' appended directly, so strTarget must already end with a path separator. A missing key makes
    ''' SelectSingleNode return Nothing, and the test then stops on a NullReferenceException rather
    ''' than on an assertion.
    ''' </summary>
    Private Shared Function Setting(ByVal strTarget As String, ByVal strKey As String) As String
        Dim objConfig As New XmlDocument
        objConfig.Load(strTarget & "dvdcollection.exe.config")
        Return objConfig.SelectSingleNode("configuration/appSettings/add[@key = '" & strKey & "']").Attributes("value").Value
    End Function

    ''' <summary>
    ''' Wraps a parental-control fragment in the root element. An empty fragment gives a bare root,
    ''' which the theory below expects to keep controls enabled without any message.
    ''' </summary>
    Private Shared Function Ehshell(ByVal strParental As String) As String
        Return "<eHomeConfig>" & strParental & "</eHomeConfig>"
    End Function

    <Fact>
    Public Sub InstallWritesManifestCopyAndConfigAndUninstallRemovesTheCopy()
        Dim strCopy As String = "/Zubehör/Media Center/Media Center-Programme/My DVD Collection.mcl"
        ' File.Delete does nothing when the file is absent. Deleting first means that loading the
        ' copy later proves this install wrote it.
        File.Delete(strCopy)
        Dim strTarget As String = Nothing
        ' The install runs while parental control is enabled with a maximum rating, so
        ' DisableParentalControls must come out "false" further down.
        WithEhshell(Ehshell("<ParentalControl><MPAA_Enable>true</MPAA_Enable><MPAA_MaxAllowed>MPAA_R</MPAA_MaxAllowed></ParentalControl>"),
                    Sub() strTarget = Install("/Language=de", "/ProgramName=Filme", "/ProgramTitle=Meine Filme"))

        Dim objManifest As New XmlDocument
        objManifest.Load(strCopy)
        ' Every manifest path is absolute into the target folder, because strTarget is prefixed to
        ' each expected value.
        Assert.Equal(strTarget & "dvdcollection.htm", objManifest.DocumentElement.GetAttribute("URL"))
        Assert.Equal("Filme", objManifest.DocumentElement.GetAttribute("name"))
        Assert.Equal(strTarget & "dvdcollection_l.png", objManifest.DocumentElement.GetAttribute("StartImage"))
        Assert.Equal(strTarget & "dvdcollection_s.png", objManifest.DocumentElement.GetAttribute("ThumbnailImage"))
        ' The copy in the programs folder must have the same text as the manifest left in the
        ' target folder.
        Assert.Equal(File.ReadAllText(strCopy), File.ReadAllText(strTarget & "dvdcollection.mcl"))
        Assert.Equal("Filme", Setting(strTarget, "ProgramName"))
        Assert.Equal("Meine Filme", Setting(strTarget, "ProgramTitle"))
        Assert.Equal("de", Setting(strTarget, "Language"))
        Assert.Equal("false", Setting(strTarget, "DisableParentalControls"))
        Dim objConfig As New XmlDocument
        objConfig.Load(strTarget & "dvdcollection.exe.config")
        ' The names are compared in document order across all views, so the repeated last value
        ' must stay a separate entry.
        Assert.Equal({"10095", "10096", "10097", "10098", "10099", "10100", "10101", "10096"},
                     objConfig.SelectNodes("//view/sorting").Cast(Of XmlElement)().Select(Function(e) e.GetAttribute("name")).ToArray())

        ' Uninstall goes through the same entry point with "/u" and must remove the copy that
        ' Install placed.
        Setup.Setup.Main({"/u"})
        Assert.False(File.Exists(strCopy))
    End Sub

    <Theory>
    <InlineData("fr", "/Accessoires/Media Center/Programmes Media Center/My DVD Collection.mcl")>
    <InlineData("sv", "/Accessories/Media Center/Media Center Programs/My DVD Collection.mcl")>
    Public Sub TheManifestCopyGoesToTheLanguagesProgramsFolder(ByVal strLanguage As String, ByVal strCopy As String)
        File.Delete(strCopy)
        ' No name or title switches are passed, so the config must hold the defaults. The Swedish
        ' case expects the English folder names.
        Dim strTarget As String = Install("/Language=" & strLanguage)
        Assert.True(File.Exists(strCopy))
        Assert.Equal("My DVD Collection", Setting(strTarget, "ProgramName"))
        Assert.Equal("collection", Setting(strTarget, "ProgramTitle"))
        Setup.Setup.Main({"/u"})
        Assert.False(File.Exists(strCopy))
    End Sub

    <Theory>
    <InlineData(Nothing, "true", "The configuration file was not found on the expected place.")>
    <InlineData("", "false", Nothing)>
    <InlineData("<ParentalControl><MPAA_Enable>false</MPAA_Enable></ParentalControl>", "false", Nothing)>
    <InlineData("<ParentalControl><MPAA_MaxAllowed>MPAA_G</MPAA_MaxAllowed></ParentalControl>", "true", "The MPAA_Enable node was not found")>
    <InlineData("<ParentalControl><MPAA_Enable>true</MPAA_Enable></ParentalControl>", "true", "The MPAA_MaxAllowed node was not found")>
    <InlineData("<ParentalControl><MPAA_Enable>true</MPAA_Enable><MPAA_MaxAllowed>PG</MPAA_MaxAllowed></ParentalControl>", "true", "The MPAA_MaxAllowed string was invalid (PG)")>
    Public Sub ParentalControlsAreDisabledWithAMessageWhenMediaCenterCannotUseThem(ByVal strParental As String, ByVal strDisabled As String, ByVal strMessage As String)
        ' A fresh folder keeps config left by earlier installs out of this run.
        Dim strTarget As String = NewFolder()
        Dim lstMessages As List(Of String) = Nothing
        ' Nothing means no settings file at all. Any other value is wrapped, and each faulty node
        ' must give exactly one message containing the expected text, with controls disabled.
        WithEhshell(If(strParental Is Nothing, Nothing, Ehshell(strParental)), Sub() lstMessages = InstallInto(strTarget))
        Assert.Equal(strDisabled, Setting(strTarget, "DisableParentalControls"))
        If strMessage Is Nothing Then
            Assert.Empty(lstMessages)
        Else
            Assert.Contains(strMessage, Assert.Single(lstMessages))
        End If
    End Sub

    <Fact>
    Public Sub AnOldDatabaseGetsAWarningAndIsKept()
        Dim strTarget As String = Install()
        ' Setting the stored version to 3 makes the second install into the same folder meet an
        ' older database. The warning must be the last message, and the version stays 3, so the
        ' database is kept rather than replaced.
        Execute(strTarget, "UPDATE tblDatabase SET intVersion = 3")
        Dim lstMessages As List(Of String) = InstallInto(strTarget)
        Assert.Contains("older version", lstMessages.Last())
        Assert.Equal(3, CInt(Column(strTarget, "SELECT intVersion FROM tblDatabase").Single()))
    End Sub

    <Fact>
    Public Sub CommitOpensTheDonationPageOnlyWithDonation()
        Dim strLog As String = Path.GetTempFileName()
        ' GetTempFileName creates the file, so it is deleted to start with no log. If the first
        ' install opened the page, there would be two lines and Assert.Single would fail.
        File.Delete(strLog)
        Environment.SetEnvironmentVariable("IEXPLORE_LOG", strLog)
        ' The stub folder goes first on PATH, so the commit step finds it before anything else
        ' with that name. Both variables stay set for the rest of the process.
        Environment.SetEnvironmentVariable("PATH", Stub("iexplore") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Install()
        Install("/Donation=1")
        Assert.StartsWith("https://www.paypal.com/xclick/business=donations%40mydvd.example", Assert.Single(LogLines(strLog)))
    End Sub

End Class
