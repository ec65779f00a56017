' Setup-time installer that adapts the installed program to the target machine. Install edits the
' Media Center manifest and saves it twice, into the install folder and into a Start menu folder
' chosen by language. It then updates the application's config file, writes it back, and reads the
' database version to decide whether to warn about an old database. OnCommitted optionally opens a
' donation web page, and Uninstall deletes the manifest copies. All setup input arrives through
' Context.Parameters, and every XML edit goes through GetNodeAttribute and SetNodeAttribute.
Imports System.Xml
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Data.OleDb
Imports System.IO


''' <summary>
''' RunInstaller(True) lets the setup's custom action discover this class and call Install,
''' OnCommitted and Uninstall on it.
''' </summary>
<RunInstaller(True)> Public Class dvdcollectiondeployment
    Inherits System.Configuration.Install.Installer

    ''' <summary>
    ''' Filled only by InitializeComponent and released in Dispose.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    ''' IMPORTANT NOTE: The following configuration settings (installation properties) must be set
    ''' in the Visual Studio setup project
    '''     TargetDir           The target directory where the program should be installed
    '''     Language            The language the program should be configured to

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed components are released only on an explicit dispose, not during finalization.
        If disposing Then
            ' Guards against the container never having been created.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Installer Class Designer
    'DO NOT MODIFY the following code in the Code Editor.
    'Use the Component Designer instead.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Runs after the whole installation has been committed, so the browser opens only on a
    ''' successful install.
    ''' </summary>
    Protected Overrides Sub OnCommitted(ByVal savedState As System.Collections.IDictionary)
        ' A missing Donation parameter yields Nothing, which is not "1", so nothing is launched.
        If Context.Parameters("Donation") = "1" Then
            System.Diagnostics.Process.Start("iexplore", "https://www.paypal.com/xclick/business=donations%40mydvd.example&item_name=My+DVD+Collection&item_number=1&no_note=1&tax=0")
        End If

    End Sub

    Public Overloads Overrides Sub Install(ByVal savedState As System.Collections.IDictionary)
        MyBase.Install(savedState)

        ' Paths below are built by plain concatenation, so TargetDir must end with a separator;
        ' for example "C:\Apps\DVD\" gives "C:\Apps\DVD\dvdcollection.mcl".
        Dim strTargetDir As String = Context.Parameters("TargetDir")
        Dim strProgramName As String = "My DVD Collection"
        Dim strProgramTitle As String = "collection"

        ' A missing parameter yields Nothing, which Visual Basic compares as equal to "", so the
        ' default name is kept.
        If Context.Parameters("ProgramName") <> "" Then strProgramName = Context.Parameters("ProgramName")
        If Context.Parameters("ProgramTitle") <> "" Then strProgramTitle = Context.Parameters("ProgramTitle")

        'Adding correct parameters to the dvdcollection.mcl file
        Dim xmlManifest As XmlDocument = New XmlDocument

        ' Load throws if the manifest is absent or malformed, and that exception ends Install
        ' before any file is changed.
        xmlManifest.Load(strTargetDir & "dvdcollection.mcl")
        Dim objNode As XmlNode

        ' If the root element is not named application, no attributes change, but the file is
        ' still saved to both locations below.
        objNode = xmlManifest.SelectSingleNode("/application")

        If objNode IsNot Nothing Then
            SetNodeAttribute(objNode, "URL", strTargetDir & "dvdcollection.htm")
            SetNodeAttribute(objNode, "name", strProgramName)
            SetNodeAttribute(objNode, "StartImage", strTargetDir & "dvdcollection_l.png")
            SetNodeAttribute(objNode, "ThumbnailImage", strTargetDir & "dvdcollection_s.png")
        End If

        'Copying the dvdcollection.mcl file to the Media Center Programs folder by utilizing the current system language
        Dim strProgramsDir As String = Environment.GetFolderPath(Environment.SpecialFolder.Programs) & "\Accessories\Media Center\Media Center Programs"

        ' Only "de" and "fr" switch folders; any other value, including a missing parameter, keeps
        ' the English path.
        Select Case Context.Parameters("Language")
            Case "de"
                strProgramsDir = Environment.GetFolderPath(Environment.SpecialFolder.Programs) & "\Zubehör\Media Center\Media Center-Programme"
            Case "fr"
                strProgramsDir = Environment.GetFolderPath(Environment.SpecialFolder.Programs) & "\Accessoires\Media Center\Programmes Media Center"
        End Select

        If Not Directory.Exists(strProgramsDir) Then Directory.CreateDirectory(strProgramsDir)

        ' Writes the edited manifest back over the original in the install folder.
        xmlManifest.Save(strTargetDir & "dvdcollection.mcl")

        ' The copy always has this fixed file name, whatever ProgramName is, because Uninstall
        ' deletes it by that same name.
        xmlManifest.Save(strProgramsDir & "\My DVD Collection.mcl")


        'Setting Application Settings in the configuration file
        'Setting whether parental controls can be used

        Dim xmlConfig As New XmlDocument
        ' Like the manifest, the config file must already exist under TargetDir, or Load throws.
        xmlConfig.Load(strTargetDir + "dvdcollection.exe.config")

        'TITLE

        Dim xmlProgramName = xmlConfig.SelectSingleNode("configuration/appSettings/add[@key = 'ProgramName']")
        ' When a key is absent from appSettings it is skipped and not created, unlike Language
        ' further down.
        If xmlProgramName IsNot Nothing Then
            SetNodeAttribute(xmlProgramName, "value", strProgramName)
        End If

        Dim xmlProgramTitle = xmlConfig.SelectSingleNode("configuration/appSettings/add[@key = 'ProgramTitle']")
        If xmlProgramTitle IsNot Nothing Then
            SetNodeAttribute(xmlProgramTitle, "value", strProgramTitle)
        End If

        'PARENTAL CONTROLS
        Dim strParentalControlsStatus As String = GetParentalControlsStatus()

        ' GetParentalControlsStatus returns Nothing when parental controls can be used, and
        ' otherwise returns a readable reason that is shown to the user.
        If strParentalControlsStatus <> Nothing Then
            MsgBox("The installation has found that parental controls cannot be enabled, due to the following error: " & strParentalControlsStatus & ". Parental Controls will be disabled.")

            ' Both branches write the flag explicitly, so a value left over from an earlier
            ' install is always overwritten when the key exists.
            Dim xmlDisableParentalControls = xmlConfig.SelectSingleNode("configuration/appSettings/add[@key = 'DisableParentalControls']")
            If xmlDisableParentalControls IsNot Nothing Then
                SetNodeAttribute(xmlDisableParentalControls, "value", "true")
            End If
        Else
            Dim xmlDisableParentalControls = xmlConfig.SelectSingleNode("configuration/appSettings/add[@key = 'DisableParentalControls']")
            If xmlDisableParentalControls IsNot Nothing Then
                SetNodeAttribute(xmlDisableParentalControls, "value", "false")
            End If
        End If

        'LANGUAGE
        Dim oViews As XmlNodeList

        ' The view elements sit under a custom sortingOptions node inside appSettings, not under
        ' add entries.
        oViews = xmlConfig.SelectNodes("configuration/appSettings/sortingOptions/view")

        For Each Node As XmlNode In oViews

            ' A view without a name attribute gets "", which matches no case and is left
            ' untouched.
            Dim strView As String = GetNodeAttribute(Node, "name", "")

            Select Case strView
                Case "Titles"
                    For Each objSortingOption As XmlNode In Node.SelectNodes("sorting")
                        Dim strSortOption As String = GetNodeAttribute(objSortingOption, "field", "")
                        Select Case strSortOption
                            Case "nvcLocalTitle"
                                ' Each known sort field gets a fixed literal as its name
                                ' attribute; other fields, and views not listed, keep their
                                ' existing names.
                                SetNodeAttribute(objSortingOption, "name", "10095")
                            Case "intProductionYear"
                                SetNodeAttribute(objSortingOption, "name", "10096")
                            Case "datDVDRelease"
                                SetNodeAttribute(objSortingOption, "name", "10097")
                            Case "intRating"
                                SetNodeAttribute(objSortingOption, "name", "10098")
                        End Select
                    Next
                Case "Actors"
                    For Each objSortingOption As XmlNode In Node.SelectNodes("sorting")
                        Dim strSortOption As String = GetNodeAttribute(objSortingOption, "field", "")
                        Select Case strSortOption
                            Case "nvcName"
                                SetNodeAttribute(objSortingOption, "name", "10099")
                        End Select
                    Next
                Case "Directors"
                    For Each objSortingOption As XmlNode In Node.SelectNodes("sorting")
                        Dim strSortOption As String = GetNodeAttribute(objSortingOption, "field", "")
                        Select Case strSortOption
                            Case "nvcName"
                                SetNodeAttribute(objSortingOption, "name", "10100")
                        End Select
                    Next
                Case "Genres"
                    For Each objSortingOption As XmlNode In Node.SelectNodes("sorting")
                        Dim strSortOption As String = GetNodeAttribute(objSortingOption, "field", "")
                        Select Case strSortOption
                            Case "nvcName"
                                SetNodeAttribute(objSortingOption, "name", "10101")
                        End Select
                    Next
            End Select
        Next

        ' An existing Language entry is updated; otherwise a new add element is created and
        ' appended, as long as appSettings exists.
        Dim xmlLanguage = xmlConfig.SelectSingleNode("configuration/appSettings/add[@key = 'Language']")
        If xmlLanguage IsNot Nothing Then
            SetNodeAttribute(xmlLanguage, "value", Context.Parameters("Language"))
        Else
            Dim xmlAppSettings As XmlNode = xmlConfig.SelectSingleNode("configuration/appSettings")

            If xmlAppSettings IsNot Nothing Then
                ' CreateElement sets OwnerDocument, which SetNodeAttribute needs, even before the
                ' element is appended.
                xmlLanguage = xmlConfig.CreateElement("add")

                SetNodeAttribute(xmlLanguage, "key", "Language")
                SetNodeAttribute(xmlLanguage, "value", Context.Parameters("Language"))

                xmlAppSettings.AppendChild(xmlLanguage)

            End If


        End If


        ' Every config change above reaches disk only at this single save.
        xmlConfig.Save(strTargetDir + "dvdcollection.exe.config")

        'Detecting current datebase version
        Dim db As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" + strTargetDir + "dvdcollection.mdb;")
        ' Stays 0 when tblDatabase has no row or the query fails, and 0 triggers the upgrade
        ' warning below.
        Dim intCurrentDatabaseVersion As Integer = 0
        Dim cmd As OleDbCommand
        Dim reader As OleDbDataReader

        ' The open runs outside the Try, so a missing or unopenable database file throws out of
        ' Install.
        db.Open()

        Try
            cmd = db.CreateCommand
            cmd.CommandText = "SELECT intVersion FROM tblDatabase"

            reader = cmd.ExecuteReader

            ' Only the first row's intVersion is used.
            If reader.Read Then
                intCurrentDatabaseVersion = CInt(reader.GetValue(0))
            End If

            reader.Close()

        Catch ex As Exception

        End Try

        ' Reached even when the query failed, because the Catch swallows the error.
        db.Close()

        'Displaying an alert if database version is too old
        If intCurrentDatabaseVersion <= 3 Then
            ' Shown for version 3 or lower; for example, a stored 4 shows nothing, while 2 or an
            ' unreadable version of 0 shows the message.
            MsgBox("It was detected that your database is of an older version, to upgrade the database, you should start the ""Manage Collection"" program right after the installation.")
        End If


    End Sub

    ''' <summary>
    ''' Returns DefaultValue both for a Nothing node and for a missing attribute, so callers in the
    ''' loop above need no null checks.
    ''' </summary>
    Function GetNodeAttribute(ByVal Node As XmlNode, ByVal AttributeName As String, ByVal DefaultValue As String) As String
        If Node IsNot Nothing Then
            Dim attribute As XmlAttribute = CType(Node.Attributes.GetNamedItem(AttributeName), XmlAttribute)

            If attribute Is Nothing Then
                Return DefaultValue
            Else
                Return attribute.Value
            End If
        Else
            Return DefaultValue
        End If
    End Function

    ''' <summary>
    ''' Removes the copy from whichever of Install's folders (English, German, French) holds it. A
    ''' missing file is not an error; nothing else is removed here.
    ''' </summary>
    Public Overloads Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        ' These three subfolders are the same ones Install can write to, so the copy is found
        ' whichever language was chosen.
        For Each strFolder As String In {"\Accessories\Media Center\Media Center Programs", "\Zubehör\Media Center\Media Center-Programme", "\Accessoires\Media Center\Programmes Media Center"}
            ' The existence check means a missing copy is simply skipped.
            If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Programs) & strFolder & "\My DVD Collection.mcl") Then File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.Programs) & strFolder & "\My DVD Collection.mcl")
        Next
    End Sub

    ''' <summary>
    ''' Checks the Media Center shell configuration for parental control settings: it returns
    ''' Nothing when they are usable or not configured, and returns an error description otherwise.
    ''' </summary>
    Private Function GetParentalControlsStatus() As String
        ' A missing shell config counts as an error, so Install then writes true to
        ' DisableParentalControls.
        If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\eHome\ehshell.config") Then
            Try
                Dim xml As New XmlDocument
                xml.Load(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\eHome\ehshell.config")

                Dim xmlParentalControl = xml.SelectSingleNode("/eHomeConfig/ParentalControl")

                If xmlParentalControl IsNot Nothing Then
                    ' The leading // searches the whole document, not only the ParentalControl
                    ' subtree, and the same applies to MPAA_MaxAllowed.
                    Dim optionEnable = xmlParentalControl.SelectSingleNode("//MPAA_Enable")

                    If optionEnable IsNot Nothing Then
                        ' Only the exact text "false" counts as off; any other value, such as
                        ' "true" or "False", goes on to validate the maximum rating.
                        If optionEnable.InnerText <> "false" Then
                            Dim optionMaxAllowed = xmlParentalControl.SelectSingleNode("//MPAA_MaxAllowed")

                            If optionMaxAllowed IsNot Nothing Then
                                Dim strMPAAValue = optionMaxAllowed.InnerText

                                ' Only these exact, case-sensitive rating strings are accepted.
                                Select Case strMPAAValue
                                    Case "Default", "MPAA_G", "MPAA_PG", "MPAA_PG_13", "MPAA_R", "MPAA_NC_17", "MPAA_X"
                                        Return Nothing
                                    Case Else
                                        Return "The MPAA_MaxAllowed string was invalid (" & strMPAAValue & ")"
                                End Select

                            Else
                                Return "The MPAA_MaxAllowed node was not found in the configuration file."
                            End If
                        Else
                            Return Nothing
                        End If

                    Else
                        Return "The MPAA_Enable node was not found in the configuration file."
                    End If

                Else
                    Return Nothing
                End If
            Catch ex As Exception
                ' Load and parse failures are turned into a message instead of aborting the
                ' install.
                Return "There was an exception (" & ex.Message & ")"
            End Try
        Else
            Return "The configuration file was not found on the expected place."
        End If

    End Function

    ''' <summary>
    ''' Adds the attribute or replaces it; callers ignore the returned Boolean, which is False only
    ''' for a Nothing node.
    ''' </summary>
    Private Function SetNodeAttribute(ByRef Node As XmlNode, ByVal AttributeName As String, ByVal Value As String) As Boolean
        If Node IsNot Nothing Then
            Dim NewAttributeNode As XmlAttribute = _
            Node.OwnerDocument.CreateAttribute(AttributeName)
            NewAttributeNode.Value = Value
            ' SetNamedItem replaces any existing attribute of the same name, so repeated calls
            ' overwrite rather than duplicate.
            Node.Attributes.SetNamedItem(NewAttributeNode)
            Return True
        Else
            Return False
        End If
    End Function

End Class
