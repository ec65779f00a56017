' Provides a COM-visible data layer for a DVD collection front end. It reads title, actor,
' director, genre and year data from a Jet database found through an install path in the registry,
' and renders that data as HTML and JavaScript array literals for a script-driven page. Settings
' come from dvdcollection.exe.config, which is reloaded on every lookup; parental-control rules
' and the PIN hash come from ehshell.config under the common application data folder.
' GetFocusTable asks GetCollectionItems for a count, reads exactly that many rows and leaves the
' table HTML for GetFocusTableHTML, while LoadTitle fills the fields the Item getters return, so
' each pair is called in that order on one instance. Image mounting starts an external executable
' on a short-lived thread, and any error comes back through shared fields.
Imports Microsoft.win32
Imports System.Data.OleDb
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports System.IO

''' <summary>
''' Exposes the class to COM under the three GUIDs below. Its public members form the COM interface,
''' so changing their names or signatures affects existing COM clients.
''' </summary>
<ComClass(collection.ClassId, collection.InterfaceId, collection.EventsId)> _
Public Class collection

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "C48766C3-8090-43AE-ADD7-A31DAC874E5C"
    Public Const InterfaceId As String = "D36F8F0C-1413-4CF7-BBD2-E8CFAC128430"
    Public Const EventsId As String = "F9B23019-A029-4FEC-AACA-ACD70953F66B"
#End Region

    ''' <summary>
    ''' Holds the localization document once it has loaded. It stays Nothing when loading fails, so
    ''' LocalizationString tries the load again on every later call.
    ''' </summary>
    Private xmlLocalization As XmlDocument = Nothing
    ''' <summary>
    ''' HTML table built by the last GetFocusTable call and handed out by GetFocusTableHTML; it is
    ''' Nothing until GetFocusTable first runs.
    ''' </summary>
    Private strFocusTableHtml As String
    ''' <summary>
    ''' Holds details of the title last read by LoadTitle, one field per getter in the Item Details
    ''' region. The fields keep these initial defaults until LoadTitle runs.
    ''' </summary>
    Private strItemTitle As String = ""
    Private strItemOriginalTitle As String = ""
    Private strItemTagLine As String = ""
    Private strItemDescription As String = ""
    Private strItemDirector As String = ""
    Private intItemYear As Integer = 0
    Private strItemDVDRelease As String = ""
    Private intItemRating As Integer = 0
    Private intItemRuntime As Integer = 0
    Private strItemCover As String = ""
    Private intItemCoverWidth As Integer = 0
    Private intItemCoverHeight As Integer = 0
    Private strItemGenre As String = ""
    Private bolItemOnline As Boolean = False
    Private bolItemWatched As Boolean = False
    Private intItemDiscNumber As Integer = 0
    Private strItemFolder As String = ""
    Private strItemTrailer As String = ""
    ''' <summary>
    ''' Starts as Unrated, but LoadTitle stores an empty string here when the title's certification
    ''' name is null.
    ''' </summary>
    Private strItemMPAARating As String = "Unrated"
    Private strItemMPAARatingCause As String = ""

#Region "Localization"
    Public Function LocalizationString(ByVal intStringId As Integer)
        If xmlLocalization Is Nothing Then
            InitializeLocalization()
        End If

        ' Checked again because InitializeLocalization leaves the field Nothing when the file
        ' can't be loaded.
        If xmlLocalization IsNot Nothing Then
            Dim xmlLanguageNode As XmlNode = xmlLocalization.SelectSingleNode("/localization/str[@id = '" & intStringId & "']")

            If xmlLanguageNode IsNot Nothing Then
                Return xmlLanguageNode.InnerText
            Else
                Return "Localization failed: " & intStringId
            End If
        Else
            Return "Localization failed: " & intStringId
        End If
    End Function
    ''' <summary>
    ''' Loads Localization\localization_&lt;language&gt;.xml from the install folder; for example,
    ''' Localization\localization_en.xml when the configured language is en.
    ''' </summary>
    Private Sub InitializeLocalization()
        Try
            ' A missing or malformed dvdcollection.exe.config falls back like a missing file.
            Dim strLanguage As String = LocalizationLanguage()
            ' The field is assigned before Load, so the Catch has to set it back to Nothing;
            ' otherwise an empty or half-loaded document would be cached and every lookup would
            ' fail.
            xmlLocalization = New XmlDocument
            xmlLocalization.Load(GetInstallPath() & "Localization\localization_" & strLanguage & ".xml")
        Catch ex As Exception
            xmlLocalization = Nothing
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Reads the value attribute of the appSettings add entry keyed Language; a missing entry or
    ''' attribute gives en. A missing config file makes Load throw, and InitializeLocalization
    ''' absorbs that exception.
    ''' </summary>
    Private Function LocalizationLanguage()
        Dim xmlConfig As New XmlDocument

        xmlConfig.Load(GetInstallPath() & "dvdcollection.exe.config")

        Dim xmlNode As XmlNode = xmlConfig.SelectSingleNode("configuration/appSettings/add[@key = 'Language']")

        If xmlNode IsNot Nothing Then
            Return GetNodeAttribute(xmlNode, "value", "en")
        Else
            Return "en"
        End If
    End Function
#End Region

#Region "Parental Control"
    ''' <summary>
    ''' Decides whether a title may be shown under the parental-control settings. When controls are
    ''' disabled in the app config, it returns True without touching the database or ehshell.config.
    ''' Otherwise the title's certification name is compared with the maximum rating in
    ''' ehshell.config. A missing title row, a missing ehshell.config, a read error or an unknown
    ''' rating name gives False. A config with no ParentalControl element, or with MPAA_Enable set
    ''' to false, gives True.
    ''' </summary>
    Public Function IsTitleAllowed(ByVal intTitle As Integer) As Boolean
        If IsParentalControlsEnabled() Then
            Dim cmd As OleDbCommand
            Dim odrCertificationreader As OleDbDataReader

            ' Opened before the Try, so a failure to open propagates to the caller instead of
            ' returning False.
            Dim oleConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
            oleConnection.Open()

            ' Closing the connection on every way out also closes the reader.
            Try
                cmd = oleConnection.CreateCommand
                ' The certification id is an inner join, so a title whose intCertification has no
                ' matching tblCertifications row yields no row and is refused below.
                cmd.CommandText = "SELECT tblCertifications.nvcName FROM tblCertifications, tblTitles WHERE tblTitles.intCertification = tblCertifications.intId AND tblTitles.intId = " & intTitle & ";"
                odrCertificationreader = cmd.ExecuteReader

                If odrCertificationreader.Read() Then
                    ' Parental controls are on but the settings file is absent, so the title is
                    ' refused.
                    If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\eHome\ehshell.config") Then
                        Try
                            Dim xmlFile As New XmlDocument
                            xmlFile.Load(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\eHome\ehshell.config")

                            Dim ParentalControlNode As XmlNode = xmlFile.SelectSingleNode("/eHomeConfig/ParentalControl")
                            If ParentalControlNode IsNot Nothing Then
                                ' The leading // searches the whole document, not only below
                                ' ParentalControl; the same holds for the MPAA_MaxAllowed and
                                ' MPAA_BlockUnrated lookups.
                                Dim EnabledNode As XmlNode = ParentalControlNode.SelectSingleNode("//MPAA_Enable")
                                ' A ParentalControl element without MPAA_Enable counts as
                                ' enforcing, and the title is refused.
                                If EnabledNode IsNot Nothing Then
                                    ' Only the exact text false switches the rating check off and
                                    ' returns True; any other text, including False, enforces it.
                                    If EnabledNode.InnerText <> "false" Then
                                        '-------------------------------------------------------------------------

                                        Dim strMovieRating As String = "Unrated"

                                        ' A null certification name becomes an empty string. That
                                        ' is not 'unrated', so it takes the mapping path, finds no
                                        ' index there and is refused.
                                        If Not odrCertificationreader.IsDBNull(0) Then
                                            strMovieRating = odrCertificationreader.GetString(0)
                                        Else
                                            strMovieRating = ""
                                        End If

                                        ' The unrated test ignores case, but the IndexOf lookups
                                        ' below are case-sensitive, so a rating stored as pg-13
                                        ' finds no match and is refused.
                                        If LCase(strMovieRating) <> "unrated" Then
                                            ' Ordered from least to most restrictive, with
                                            ' position i here matching position i in
                                            ' MovieMappingList.
                                            Dim EHomeMaxMappingList As String() = {"Default", "MPAA_G", "MPAA_PG", "MPAA_PG_13", "MPAA_R", "MPAA_NC_17", "MPAA_X"}

                                            Dim MaxMappingNode As XmlNode = ParentalControlNode.SelectSingleNode("//MPAA_MaxAllowed")
                                            If MaxMappingNode IsNot Nothing Then

                                                'IMPORTANT: This makes "Allowed" decisions. 0 is the least value. 
                                                Dim MovieMappingList As String() = {"Default", "G", "PG", "PG-13", "R", "NC-17", "X"}

                                                ' Worked example: MPAA_MaxAllowed text MPAA_PG_13
                                                ' gives index 3. A title rated R gives index 4, and
                                                ' because 3 >= 4 fails the title is refused. A title
                                                ' rated PG gives index 2 and is allowed. Default
                                                ' sits at index 0 in both lists.
                                                Dim intEHomeMaxIndex As Integer = Array.IndexOf(EHomeMaxMappingList, MaxMappingNode.InnerText)

                                                If intEHomeMaxIndex > -1 Then

                                                    'Allowed if Array.IndexOf(MovieMappingList, strMovieRating) <=> Array.IndexOf(EHomeMaxMappingList, MaxMappingNode.InnerText) relationship is VALID
                                                    Dim intMovieMappingIndex As Integer = Array.IndexOf(MovieMappingList, strMovieRating)

                                                    If intMovieMappingIndex > -1 Then

                                                        If intEHomeMaxIndex >= intMovieMappingIndex Then
                                                            'Allowed True
                                                            Return True
                                                        Else
                                                            Return False
                                                        End If
                                                    Else
                                                        Return False ''something MOVIE VALUE mismatch / not found str is not right
                                                    End If
                                                Else
                                                    Return False 'something EHOME VALUE mismatch / not found str is not right
                                                End If
                                            Else
                                                Return False
                                            End If

                                        Else
                                            'EMOVIE RATING IS UNRATED

                                            Dim UnratedNode As XmlNode = xmlFile.SelectSingleNode("//MPAA_BlockUnrated")
                                            ' An unrated title passes only when MPAA_BlockUnrated
                                            ' exists and is exactly false; a missing element or
                                            ' any other text refuses it.
                                            If UnratedNode IsNot Nothing Then
                                                If UnratedNode.InnerText = "false" Then
                                                    Return True
                                                Else
                                                    Return False
                                                End If
                                            Else
                                                Return False
                                            End If

                                        End If

                                        '-------------------------------------------------------------------------
                                    Else
                                        Return True
                                    End If
                                Else
                                    Return False
                                End If
                            Else
                                Return True
                            End If
                        Catch ex As Exception
                            ' Any failure while reading or querying ehshell.config refuses the
                            ' title.
                            Return False
                        End Try
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Finally
                oleConnection.Close()
            End Try

        Else
            ' Parental controls are disabled, so every title is allowed.
            Return True
        End If
    End Function
    ''' <summary>
    ''' Hashes a fixed prefix followed by strPin as ASCII with MD5, Base64-encodes the digest and
    ''' puts a colon in front. The result is compared for exact equality with the PIN element text
    ''' in ehshell.config. Characters outside ASCII become question marks before hashing. A missing
    ''' or unreadable file is not caught, so the exception from Load reaches the caller. A missing
    ''' ParentalControl or PIN element gives False.
    ''' </summary>
    Public Function IsPinCorrect(ByVal strPin As String) As Boolean
        Dim strHiddenPin As String = ":" & Convert.ToBase64String(MD5.Create().ComputeHash(Encoding.ASCII.GetBytes("07211960" & strPin)))
        Dim xmlFile As New XmlDocument
        xmlFile.Load(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\eHome\ehshell.config")

        Dim ParentalControlNode As XmlNode = xmlFile.SelectSingleNode("/eHomeConfig/ParentalControl")
        If ParentalControlNode IsNot Nothing Then
            ' The // searches the whole document, so the first PIN element anywhere in it is used.
            Dim PINNode As XmlNode = ParentalControlNode.SelectSingleNode("//PIN")

            If PINNode IsNot Nothing Then
                Dim strPinFromXML As String = PINNode.InnerText

                If strHiddenPin = strPinFromXML Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function
#End Region

#Region "Configfile"
    ''' <summary>
    ''' Reads DisableNotWatchedCheckbox from the app config, reloading the file on every call. Only
    ''' the exact lowercase value true yields True; True with a capital letter, any other value or a
    ''' missing key gives False.
    ''' </summary>
    Public Function DisableNotWatchedCheckbox() As Boolean
        Dim xmlConfig As New XmlDocument
        Dim xmlNode As XmlNode
        Dim strValue As String

        xmlConfig.Load(GetInstallPath() & "dvdcollection.exe.config")

        xmlNode = xmlConfig.SelectSingleNode("configuration/appSettings/add[@key = 'DisableNotWatchedCheckbox']")

        If xmlNode IsNot Nothing Then
            strValue = GetNodeAttribute(xmlNode, "value", "")

            If strValue = "true" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Applies the same rule as DisableNotWatchedCheckbox to the DisableOnlineCheckbox key.
    ''' </summary>
    Public Function DisableOnlineCheckbox() As Boolean
        Dim xmlConfig As New XmlDocument
        Dim xmlNode As XmlNode
        Dim strValue As String

        xmlConfig.Load(GetInstallPath() & "dvdcollection.exe.config")

        xmlNode = xmlConfig.SelectSingleNode("configuration/appSettings/add[@key = 'DisableOnlineCheckbox']")

        If xmlNode IsNot Nothing Then
            strValue = GetNodeAttribute(xmlNode, "value", "")

            If strValue = "true" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Builds a JavaScript fragment from the sorting elements marked display='true' under the
    ''' sortingOptions view named strName. Each element becomes new
    ''' Array('name','field','direction'), and the entries are joined with |; two entries give new
    ''' Array('a','b','c')|new Array('d','e','f'). A missing view returns Nothing, and a view with
    ''' no displayed sortings returns an empty string. Missing attributes become empty quotes.
    ''' </summary>
    Public Function GetSortings(ByVal strName As String)
        Dim xmlConfig As New XmlDocument
        Dim xmlNodeCollection As XmlNodeList
        Dim xmlNode As XmlNode

        Dim arySortings As ArrayList
        Dim aryFields As ArrayList
        Dim strSorting As String
        xmlConfig.Load(GetInstallPath() & "dvdcollection.exe.config")

        xmlNode = xmlConfig.SelectSingleNode("configuration/appSettings/sortingOptions/view[@name = '" & strName & "']")

        If xmlNode IsNot Nothing Then
            xmlNodeCollection = xmlNode.SelectNodes("sorting[@display = 'true']")

            arySortings = New ArrayList

            ' The sorting elements appear in the output in document order.
            For Each xmlSorting As XmlNode In xmlNodeCollection
                aryFields = New ArrayList

                aryFields.Add("'" & GetNodeAttribute(xmlSorting, "name", "") & "'")
                aryFields.Add("'" & GetNodeAttribute(xmlSorting, "field", "") & "'")
                aryFields.Add("'" & GetNodeAttribute(xmlSorting, "direction", "") & "'")

                strSorting = "new Array(" & Join(aryFields.ToArray, ",") & ")"

                arySortings.Add(strSorting)
            Next

            Return Join(arySortings.ToArray, "|")
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' The flag is inverted. Only a DisableParentalControls value of exactly true turns controls
    ''' off; a missing key or any other value keeps them on.
    ''' </summary>
    Private Function IsParentalControlsEnabled() As Boolean
        Dim xmlConfig As New XmlDocument
        Dim xmlNode As XmlNode
        Dim strValue As String

        xmlConfig.Load(GetInstallPath() & "dvdcollection.exe.config")

        xmlNode = xmlConfig.SelectSingleNode("configuration/appSettings/add[@key = 'DisableParentalControls']")

        If xmlNode IsNot Nothing Then
            strValue = GetNodeAttribute(xmlNode, "value", "")

            If strValue = "true" Then
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Returns the ProgramTitle value. A missing key gives 'dvd collection', but a key without a
    ''' value attribute gives an empty string.
    ''' </summary>
    Public Function GetProgramTitle() As String
        Dim xmlConfig As New XmlDocument
        Dim xmlNode As XmlNode
        Dim strValue As String

        xmlConfig.Load(GetInstallPath() & "dvdcollection.exe.config")

        xmlNode = xmlConfig.SelectSingleNode("configuration/appSettings/add[@key = 'ProgramTitle']")

        If xmlNode IsNot Nothing Then
            strValue = GetNodeAttribute(xmlNode, "value", "")

            Return strValue
        Else
            Return "dvd collection" 'default value
        End If
    End Function
    ''' <summary>
    ''' Returns the mounting executable's path from the D-Tools key, or Nothing when the key is
    ''' absent. MountISOFile turns Nothing into its not-found message because File.Exists(Nothing)
    ''' is False.
    ''' </summary>
    Private Function GetDaemonInstallPath() As String
        Dim xmlConfig As New XmlDocument
        Dim xmlNode As XmlNode

        xmlConfig.Load(GetInstallPath() & "dvdcollection.exe.config")

        xmlNode = xmlConfig.SelectSingleNode("configuration/appSettings/add[@key = 'D-Tools']")

        If xmlNode IsNot Nothing Then
            Return GetNodeAttribute(xmlNode, "value", "")
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns the TrailerQuality value as text. A missing key gives 56, and a key with no value
    ''' attribute gives an empty string.
    ''' </summary>
    Public Function GetTrailerQuality() As String
        Dim xmlConfig As New XmlDocument
        Dim xmlNode As XmlNode

        xmlConfig.Load(GetInstallPath() & "dvdcollection.exe.config")

        xmlNode = xmlConfig.SelectSingleNode("configuration/appSettings/add[@key = 'TrailerQuality']")

        If xmlNode IsNot Nothing Then
            Return GetNodeAttribute(xmlNode, "value", "")
        Else
            Return "56" 'Default
        End If
    End Function
#End Region

    ''' <summary>
    ''' Returns the named attribute's value, or DefaultValue when the node is Nothing or lacks the
    ''' attribute. An attribute that is present but empty returns the empty string, not the default.
    ''' </summary>
    Public Function GetNodeAttribute(ByVal Node As XmlNode, ByVal AttributeName As String, ByVal DefaultValue As String) As String
        If Node IsNot Nothing Then
            Dim oAttribute As XmlAttribute = CType(Node.Attributes.GetNamedItem(AttributeName), XmlAttribute)

            If oAttribute Is Nothing Then
                Return DefaultValue
            Else
                Return oAttribute.Value
            End If
        Else
            Return DefaultValue
        End If
    End Function

    ''' <summary>
    ''' Finds a playable file for a title from its nvcFolder. It returns the full path of the first
    ''' file whose extension is img, iso, nrg, avi, mpg, mpeg, wmv or mp4, in the order
    ''' Directory.GetFiles returns them, which is not guaranteed to be sorted. An empty string means
    ''' no folder is set or nothing matched. A result starting with -2| means the folder doesn't
    ''' exist, and -3| means directory access threw; each is followed by a localized message, so
    ''' callers must check for these prefixes before treating the result as a path.
    ''' </summary>
    Public Function GetFirstCompatibleVideo(ByVal intTitle As Integer) As String

        Dim strFolder As String    'Returns folder where all disks/files are located

        Dim oleConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
        oleConnection.Open()

        Dim oleCommand As OleDbCommand = oleConnection.CreateCommand
        oleCommand.Connection = oleConnection
        oleCommand.CommandText = "SELECT nvcFolder FROM tblTitles WHERE intId = " & intTitle
        ' ExecuteScalar gives Nothing when no title has this id and DBNull when the folder is
        ' null; both leave strFolder as Nothing and lead to the empty result.
        Dim objFolder As Object = oleCommand.ExecuteScalar
        If Not IsDBNull(objFolder) Then strFolder = objFolder

        ' The connection is closed before the directory scan, so errors caught below happen with
        ' no connection open.
        oleConnection.Close()

        If strFolder IsNot Nothing Then

            If strFolder <> "" Then

                Try
                    If Directory.Exists(strFolder) Then
                        For Each strFile As String In Directory.GetFiles(strFolder)
                            ' Takes the text after the last dot and lowercases it. In C:\m\a.ISO
                            ' the last dot is at position 7, so Mid(…, 8, 10 - 7) gives ISO, which
                            ' becomes iso. A path with no dot yields the whole path, which matches
                            ' none of the extensions.
                            Dim FileExtension As String = LCase(Mid(strFile, InStrRev(strFile, ".") + 1, Len(strFile) - InStrRev(strFile, ".")))
                            If FileExtension = "img" Or FileExtension = "iso" Or FileExtension = "nrg" Or FileExtension = "avi" Or FileExtension = "mpg" Or FileExtension = "mpeg" Or FileExtension = "wmv" Or FileExtension = "mp4" Then
                                'We found a something we can play
                                Return strFile
                            End If
                        Next
                    Else
                        ' The %1 in message 10127 is replaced by the folder path.
                        Return "-2|" & Replace(LocalizationString(10127), "%1", strFolder)
                    End If
                Catch ex As Exception
                    Return "-3|" & LocalizationString(10128) & " " & ex.Message
                End Try
            Else
                'No file or folder set for this title
                Return ""
            End If
        Else
            'No file or folder set for this title
            Return ""
        End If

        ' Reached when the folder exists but holds no matching file.
        Return ""

    End Function

#Region "D-tools"
    ''' <summary>
    ''' Returns '' once Daemon Tools has been started, not once the image is mounted. An error from
    ''' Process.Start on the mount thread is handed back to this Try.
    ''' </summary>
    Public Function MountISOFile(ByVal strFilename As String) As String

        ' Reloads the executable path from config on every call, overwriting the shared default
        ' set where the field is declared. The filename then reaches the worker thread through the
        ' shared field.
        strDaemonPath = GetDaemonInstallPath()
        ' Nothing and a non-existent path both fail this check, so the method returns message
        ' 10129 without trying to start anything.
        If System.IO.File.Exists(strDaemonPath) Then
            Try
                strDaemonMountFile = strFilename
                MountDaemon()
                Return ""
            Catch ex As Exception
                Return ex.Message
            End Try
        Else
            Return LocalizationString(10129)
        End If

    End Function

    ''' <summary>
    ''' These three fields are Shared, so every instance of the class uses the same copies.
    ''' MountISOFile writes the first two before MountDaemon starts the thread, and the thread
    ''' writes excDaemonStart back.
    ''' </summary>
    Private Shared strDaemonPath As String = "c:\program files\d-tools\daemon.exe"
    Private Shared strDaemonMountFile As String = Nothing
    Private Shared excDaemonStart As Exception = Nothing
    ''' <summary>
    ''' Runs MountDaemonThread on a new thread and waits for it with Join, so the call is
    ''' synchronous. excDaemonStart is cleared first so an error left by an earlier call isn't
    ''' thrown again, and any error the thread records is thrown here for MountISOFile's Catch.
    ''' </summary>
    Private Sub MountDaemon()
        Dim objDaemonThread As New Thread(AddressOf MountDaemonThread)

        objDaemonThread.Name = "LaunchDaemon " & strDaemonMountFile

        excDaemonStart = Nothing
        objDaemonThread.Start()
        objDaemonThread.Join()
        If excDaemonStart IsNot Nothing Then Throw excDaemonStart
    End Sub
    ''' <summary>
    ''' Starts the executable with the arguments -mount 0,"file", without the shell and without a
    ''' window, and does not wait for it to exit. Double quotes are stripped from the filename so it
    ''' stays inside the quoted argument: C:\a "b".iso becomes -mount 0,"C:\a b.iso". A failure is
    ''' wrapped and stored in excDaemonStart, because an exception thrown on this thread would not
    ''' reach the caller's Try.
    ''' </summary>
    Private Shared Sub MountDaemonThread()
        Dim ps As New ProcessStartInfo()

        ps.FileName = strDaemonPath
        ps.Arguments = "-mount 0,""" & Replace(strDaemonMountFile, """", "") & """"
        ps.UseShellExecute = False
        ps.CreateNoWindow = True

        Try
            Process.Start(ps)
        Catch ex As Exception
            'when something goes wrong...
            excDaemonStart = New Exception("Could not start Daemon Tools", ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Writes intWatched straight into bitWatched for the title with id intTitle; both are
    ''' Integers, so only numbers reach the SQL text. It is declared as a Function but returns
    ''' Nothing.
    ''' </summary>
    Public Function SetTitleWatchedStatus(ByVal intTitle As Integer, ByVal intWatched As Integer)
        Dim oleCommand As OleDbCommand
        Dim oleConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
        oleConnection.Open()

        oleCommand = oleConnection.CreateCommand
        oleCommand.CommandText = "UPDATE tblTitles SET bitWatched = " & intWatched & " WHERE intId = " & intTitle
        oleCommand.ExecuteNonQuery()

        oleConnection.Close()
    End Function

    ''' <summary>
    ''' Reads InstallPath from the application's key under HKEY_LOCAL_MACHINE\Software, defaulting
    ''' to an empty string when the value is absent. Every database and config path in this class
    ''' appends a file name directly, so the stored value needs its trailing backslash. If the key
    ''' itself is missing, OpenSubKey returns Nothing and the next member access throws. The
    ''' registry is read again on every call.
    ''' </summary>
    Public Function GetInstallPath()

        Dim objRegistryLocalMachine As RegistryKey = Registry.LocalMachine
        Dim objRegistrySoftware As RegistryKey = objRegistryLocalMachine.OpenSubKey("Software")
        Dim objRegistryMyDVDCollection As RegistryKey = objRegistrySoftware.OpenSubKey("My DVD Collection")

        Return objRegistryMyDVDCollection.GetValue("InstallPath", "")

    End Function
    ''' <summary>
    ''' Returns the short date pattern of the current thread's culture, such as M/d/yyyy under
    ''' en-US.
    ''' </summary>
    Public Function GetLocaleDateFormat()
        Return System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortDatePattern
    End Function
    ''' <summary>
    ''' Counts the entries a view will list, using the same filters as GetFocusTable. The count
    ''' decides how many rows GetFocusTable reads and lays out, so each count query has to match the
    ''' row set of the corresponding list query. Unknown view modes return 0. bolOnlineOnly keeps
    ''' titles whose bitOnline is True, and bolWatchedOnly keeps titles whose bitWatched is False.
    ''' </summary>
    Public Function GetCollectionItems(ByVal strCurrentViewMode As String, ByVal strFilterType As String, ByVal strFilterValue As String, Optional ByVal bolOnlineOnly As Boolean = False, Optional ByVal bolWatchedOnly As Boolean = False)
        Dim oleCommand As OleDbCommand
        Dim oleConnection As OleDbConnection
        Dim intResult As Integer


        ' These conditions are appended after each WHERE clause, so every query below must keep
        ' tblTitles in scope.
        Dim strAdditionalSQL As String = ""

        If bolOnlineOnly = True Then
            strAdditionalSQL = strAdditionalSQL & " AND tblTitles.bitOnline = True"
        End If

        If bolWatchedOnly = True Then
            strAdditionalSQL = strAdditionalSQL & " AND tblTitles.bitWatched = False"
        End If


        Select Case strCurrentViewMode
            Case "Titles"
                oleConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
                oleConnection.Open()

                oleCommand = oleConnection.CreateCommand

                ' Filter values pass through SqlFilterValue, which lets only true, false, yes, no
                ' or a whole number into the SQL text.
                Select Case strFilterType
                    Case "Actor"
                        oleCommand.CommandText = "SELECT Count(tblTitles.intId) FROM tblTitles, tblActors, tblTitleActor WHERE tblTitles.intId = tblTitleActor.intTitle AND tblActors.intId = tblTitleActor.intActor AND tblActors.intId = " & SqlFilterValue(strFilterValue) & strAdditionalSQL
                    Case "Director"
                        oleCommand.CommandText = "SELECT Count(intID) FROM tblTitles WHERE intDirector = " & SqlFilterValue(strFilterValue) & strAdditionalSQL
                    Case "Genre"
                        oleCommand.CommandText = "SELECT Count(intID) FROM tblTitles WHERE intGenre = " & SqlFilterValue(strFilterValue) & strAdditionalSQL
                    Case "Year"
                        oleCommand.CommandText = "SELECT Count(intID) FROM tblTitles WHERE intProductionYear = " & SqlFilterValue(strFilterValue) & strAdditionalSQL
                    Case "Online"
                        oleCommand.CommandText = "SELECT Count(intID) FROM tblTitles WHERE bitOnline = " & SqlFilterValue(strFilterValue) & strAdditionalSQL
                    Case "Watched"
                        oleCommand.CommandText = "SELECT Count(intID) FROM tblTitles WHERE bitWatched = " & SqlFilterValue(strFilterValue) & strAdditionalSQL
                    Case Else
                        ' With no recognised filter, the intID <> 0 condition gives
                        ' strAdditionalSQL a clause to follow with AND, and it also leaves out the
                        ' title with id 0.
                        oleCommand.CommandText = "SELECT Count(intID) FROM tblTitles WHERE tblTitles.intID <> 0" & strAdditionalSQL
                End Select

                intResult = oleCommand.ExecuteScalar

                oleConnection.Close()

                Return intResult
            Case "Actors"
                oleConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
                oleConnection.Open()

                oleCommand = oleConnection.CreateCommand
                oleCommand.Connection = oleConnection

                Select Case strFilterType
                    Case "Title"
                        ' Counts the actors of one title, limited by the subquery to actors linked
                        ' to a title that passes the online and watched conditions.
                        oleCommand.CommandText = "SELECT COUNT(tblActors.intId) FROM tblActors, tblTitleActor WHERE tblTitleActor.intActor = tblActors.intID AND tblTitleActor.intTitle = " & SqlFilterValue(strFilterValue) & " AND tblActors.intId IN (SELECT DISTINCT tblActors.intId FROM tblActors, tblTitles, tblTitleActor WHERE tblTitles.intId = tblTitleActor.intTitle AND tblActors.intId = tblTitleActor.intActor AND tblTitles.intId <> 0" & strAdditionalSQL & ")"
                    Case Else
                        ' Without a title filter, only actors linked to at least two titles are
                        ' counted.
                        oleCommand.CommandText = "SELECT COUNT(tblActors.intId) FROM tblActors WHERE (SELECT Count(intTitle) FROM tblTitleActor WHERE intActor = tblActors.IntId) >= 2 AND intId IN (SELECT DISTINCT tblActors.intId FROM tblActors, tblTitles, tblTitleActor WHERE tblTitles.intId = tblTitleActor.intTitle AND tblActors.intId = tblTitleActor.intActor AND tblTitles.intId <> 0" & strAdditionalSQL & ")"
                End Select

                intResult = oleCommand.ExecuteScalar

                oleConnection.Close()

                Return intResult
            Case "Directors"
                Dim objConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
                Dim objCommand As OleDbCommand
                objConnection.Open()

                objCommand = objConnection.CreateCommand
                objCommand.Connection = objConnection

                ' Directors with an empty name are left out, as in the matching list query.
                objCommand.CommandText = "SELECT Count(intId) FROM tblDirectors WHERE nvcName <> '' AND intId IN (SELECT intDirector FROM tblTitles WHERE tblTitles.intId <> 0" & strAdditionalSQL & ")"
                intResult = objCommand.ExecuteScalar

                objConnection.Close()
                Return intResult
            Case "Genres"
                Dim objConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
                Dim objCommand As OleDbCommand
                objConnection.Open()

                objCommand = objConnection.CreateCommand
                objCommand.Connection = objConnection

                objCommand.CommandText = "SELECT Count(intId) FROM tblGenres WHERE intId IN (SELECT intGenre FROM tblTitles WHERE tblTitles.intId <>0" & strAdditionalSQL & ")"
                intResult = objCommand.ExecuteScalar

                objConnection.Close()
                Return intResult

            Case "Years"
                Dim objConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
                Dim objCommand As OleDbCommand
                objConnection.Open()

                objCommand = objConnection.CreateCommand
                objCommand.Connection = objConnection

                ' Counts distinct production years by wrapping a DISTINCT subquery, so the outer
                ' Count sees one row per year.
                objCommand.CommandText = "SELECT Count(intProductionYear) FROM (SELECT DISTINCT intProductionYear FROM tblTitles WHERE intId <> 0" & strAdditionalSQL & ")"
                intResult = objCommand.ExecuteScalar

                objConnection.Close()
                Return intResult
            Case Else
                Return 0
        End Select
    End Function
    ''' <summary>
    ''' Builds the navigable grid for a view. It returns the item descriptors as a |-separated list
    ''' of JavaScript new Array(...) literals, one per item, and stores the matching HTML table for
    ''' GetFocusTableHTML. Each descriptor holds four neighbour numbers, CSS class names, an
    ''' openElement('view',id) click call, the title and the tag line. intOrdinaryItems offsets
    ''' every generated item number, so the grid items follow that many earlier focusable items.
    ''' With no items, it returns an empty string and the table gets one empty row.
    ''' </summary>
    Public Function GetFocusTable(ByVal strViewMode As String, ByVal strOrderBy As String, ByVal strOrderDirection As String, ByVal strFilterType As String, ByVal strFilterValue As String, ByVal intColumns As Integer, ByVal intOrdinaryItems As Integer, Optional ByVal bolOnlineOnly As Boolean = False, Optional ByVal bolWatchedOnly As Boolean = False) As String
        Dim intItemId As Integer

        Dim objConnection As OleDbConnection
        Dim objCommand As OleDbCommand
        Dim objReader As OleDbDataReader

        Dim strResult As String = ""
        Dim intItemCount As Integer

        Dim dblRows As Double
        Dim intRows As Integer

        intItemCount = GetCollectionItems(strViewMode, strFilterType, strFilterValue, bolOnlineOnly, bolWatchedOnly)
        dblRows = intItemCount / intColumns
        intRows = Math.Floor(dblRows)

        ' VB's / is floating-point division. With 10 items in 4 columns, 2.5 floors to 2, and
        ' because 10 / 2 = 5 is not 4, a third, partial row is added; with 8 items, 8 / 2 = 4 and
        ' two rows are enough. Fewer items than columns floors to 0 rows, and dividing by that
        ' zero gives infinity, or NaN for 0 items, which also adds one row.
        If intItemCount / intRows <> intColumns Then
            intRows = intRows + 1 'add one row for unfinnished row.
        End If

        objConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
        objConnection.Open()

        objCommand = objConnection.CreateCommand

        ' These are the same extra conditions GetCollectionItems uses, and they must stay
        ' identical for the count to match the rows read.
        Dim strAdditionalSQL As String = ""

        If bolOnlineOnly = True Then
            strAdditionalSQL = strAdditionalSQL & " AND tblTitles.bitOnline = True"
        End If

        If bolWatchedOnly = True Then
            strAdditionalSQL = strAdditionalSQL & " AND tblTitles.bitWatched = False"
        End If

        Dim strTitle As String
        Dim strCover As String
        Dim strOnline As String
        Dim intCoverWidth As Integer
        Dim intCoverHeight As Integer
        Dim strCoverCopy As String
        Dim strStarDiv As String
        Dim intScore As Integer

        ' The sort field and direction are checked before being spliced into ORDER BY, because
        ' they can't be passed as values.
        Dim strSafeOrderBy As String = SqlOrderBy(strOrderBy)
        Dim strSafeOrderDirection As String = SqlOrderDirection(strOrderDirection)

        ' Every view selects eight columns in the same order: id, name, image path, width, height,
        ' online flag, rating and tag line. Non-title views fill the last three with the constants
        ' 0, -1 and an empty string, and the reading loop below depends on this layout.
        Select Case strViewMode
            Case "Titles"
                Select Case strFilterType
                    Case "Actor"
                        objCommand.CommandText = "SELECT tblTitles.intId, tblTitles.nvcLocalTitle, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, tblTitles.bitOnline, tblTitles.intRating, tblTitles.nvcTagLine FROM tblTitles, tblActors, tblTitleActor WHERE tblTitles.intId = tblTitleActor.intTitle AND tblActors.intId = tblTitleActor.intActor AND tblActors.intId = " & SqlFilterValue(strFilterValue) & strAdditionalSQL & " ORDER BY " & strSafeOrderBy & " " & strSafeOrderDirection & ";"
                    Case "Director"
                        objCommand.CommandText = "SELECT intId, nvcLocalTitle, nvcCover, intCoverWidth, intCoverHeight, bitOnline, intRating, nvcTagLine FROM tblTitles WHERE intDirector = " & SqlFilterValue(strFilterValue) & strAdditionalSQL & " ORDER BY " & strSafeOrderBy & " " & strSafeOrderDirection & ";"
                    Case "Genre"
                        objCommand.CommandText = "SELECT tblTitles.intId, tblTitles.nvcLocalTitle, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, tblTitles.bitOnline, tblTitles.intRating, tblTitles.nvcTagLine FROM tblTitles, tblGenres WHERE tblTitles.intGenre = tblGenres.intId AND tblGenres.intId = " & SqlFilterValue(strFilterValue) & strAdditionalSQL & " ORDER BY " & strSafeOrderBy & " " & strSafeOrderDirection & ";"
                    Case "Year"
                        objCommand.CommandText = "SELECT intId, nvcLocalTitle, nvcCover, intCoverWidth, intCoverHeight, bitOnline, intRating, nvcTagLine FROM tblTitles WHERE intProductionYear = " & SqlFilterValue(strFilterValue) & strAdditionalSQL & " ORDER BY " & strSafeOrderBy & " " & strSafeOrderDirection & ";"
                    Case "Online"
                        objCommand.CommandText = "SELECT intId, nvcLocalTitle, nvcCover, intCoverWidth, intCoverHeight, bitOnline, intRating, nvcTagLine FROM tblTitles WHERE bitOnline = " & SqlFilterValue(strFilterValue) & strAdditionalSQL & " ORDER BY " & strSafeOrderBy & " " & strSafeOrderDirection & ";"
                    Case "Watched"
                        objCommand.CommandText = "SELECT intId, nvcLocalTitle, nvcCover, intCoverWidth, intCoverHeight, bitOnline, intRating, nvcTagLine FROM tblTitles WHERE bitWatched = " & SqlFilterValue(strFilterValue) & strAdditionalSQL & " ORDER BY " & strSafeOrderBy & " " & strSafeOrderDirection & ";"
                    Case Else
                        objCommand.CommandText = "SELECT intId, nvcLocalTitle, nvcCover, intCoverWidth, intCoverHeight, bitOnline, intRating, nvcTagLine FROM tblTitles WHERE tblTitles.intId <> 0" & strAdditionalSQL & " ORDER BY " & strSafeOrderBy & " " & strSafeOrderDirection & ";"
                End Select
            Case "Actors"
                Select Case strFilterType
                    Case "Title"
                        objCommand.CommandText = "SELECT tblActors.intID, tblActors.nvcName, tblActors.nvcImage, tblActors.intImageWidth, tblActors.intImageHeight, 0 As bitOnline, -1 As intRating, '' As nvcTagLine FROM tblActors, tblTitleActor WHERE tblTitleActor.intActor = tblActors.intID AND tblTitleActor.intTitle = " & SqlFilterValue(strFilterValue) & " AND tblActors.intId IN (SELECT DISTINCT tblActors.intId FROM tblActors, tblTitles, tblTitleActor WHERE tblTitles.intId = tblTitleActor.intTitle AND tblActors.intId = tblTitleActor.intActor AND tblTitles.intId <> 0" & strAdditionalSQL & ") " & _
                        " ORDER BY " & strSafeOrderBy & " " & strSafeOrderDirection & ";"
                    Case Else
                        objCommand.CommandText = "SELECT intId, nvcName, nvcImage, intImageWidth, intImageHeight, 0 As bitOnline, -1 As intRating, '' As nvcTagLine FROM tblActors WHERE (SELECT Count(intTitle) FROM tblTitleActor WHERE intActor = tblActors.IntId) >= 2 AND tblActors.intId IN (SELECT DISTINCT tblActors.intId FROM tblActors, tblTitles, tblTitleActor WHERE tblTitles.intId = tblTitleActor.intTitle AND tblActors.intId = tblTitleActor.intActor AND tblTitles.intId <> 0" & strAdditionalSQL & ")" & _
                        " ORDER BY " & strSafeOrderBy & " " & strSafeOrderDirection & ";"
                End Select
            Case "Directors"
                objCommand.CommandText = "SELECT intId, nvcName, nvcImage, intImageWidth, intImageHeight, 0 As bitOnline, -1 As intRating, '' As nvcTagLine FROM tblDirectors WHERE tblDirectors.nvcName <> '' AND tblDirectors.intId IN (SELECT intDirector FROM tblTitles WHERE tblTitles.intId <> 0" & strAdditionalSQL & ")" & _
                " ORDER BY " & strSafeOrderBy & " " & strSafeOrderDirection & ";"
            Case "Genres"
                ' Needs DISTINCT because the join with tblTitles repeats a genre once for each of
                ' its titles.
                objCommand.CommandText = "SELECT DISTINCT tblGenres.intId, tblGenres.nvcName, '' As nvcImage, 0 As intImageWidth, 0 As intImageHeight, 0 As bitOnline, -1 As intRating, '' As nvcTagLine FROM tblGenres, tblTitles WHERE tblTitles.intGenre = tblGenres.intId" & strAdditionalSQL & _
                " ORDER BY " & strSafeOrderBy & " " & strSafeOrderDirection & ";"
            Case "Years"
                ' Uses the production year as both the id and the displayed name.
                objCommand.CommandText = "SELECT DISTINCT intProductionYear As intID, intProductionYear As nvcName, '' As nvcImage, 0 As intImageWidth, 0 As intImageHeight, 0 As bitOnline, -1 As intRating, '' As nvcTagLine FROM tblTitles WHERE tblTitles.intId <> 0" & strAdditionalSQL & _
                " ORDER BY " & strSafeOrderBy & " " & strSafeOrderDirection & ";"
        End Select

        objReader = objCommand.ExecuteReader

        Dim intRecordCounter As Integer

        Dim intColumnCounter As Integer
        Dim strThumbnailContainer As String

        Dim intNavigatorRight As Integer
        Dim intNavigatorLeft As Integer
        Dim intNavigatorUp As Integer
        Dim intNavigatorDown As Integer

        strFocusTableHtml = ""
        strFocusTableHtml = strFocusTableHtml & "<table id=""listTable"" border=""0"" cellpadding=""0"" cellspacing=""0"" Class=""btnMediaTable_dormant"">"

        intRecordCounter = 0

        ' Fills the grid row by row. Cells past the last item are not written, so a partial last
        ' row has fewer cells.
        For intRowCount As Integer = 1 To intRows
            strFocusTableHtml = strFocusTableHtml & "<tr>"

            For intColumnCounter = 1 To intColumns
                intRecordCounter = intRecordCounter + 1

                ' Read is called once per counted item, so the query must return at least
                ' intItemCount rows; the count from GetCollectionItems keeps the reader in step.
                If intRecordCounter <= intItemCount Then
                    objReader.Read()

                    intNavigatorLeft = 0
                    intNavigatorDown = 0
                    intNavigatorRight = 0
                    intNavigatorUp = 0

                    ' Neighbour numbers use the same numbering as the item<n> span ids, the record
                    ' number plus intOrdinaryItems. Left and right move by a whole row, and up and
                    ' down move by one cell; -1 marks a missing neighbour. With 4 columns, 3
                    ' ordinary items and 10 items, record 6 (row 2, column 2) gets left 6+3-4 = 5,
                    ' right 6+3+4 = 13 because 6+4 = 10 does not exceed 10, up 6+3-1 = 8 and down
                    ' 6+3+1 = 10.
                    If intRowCount = 1 Then
                        intNavigatorLeft = -1
                    Else
                        intNavigatorLeft = intRecordCounter + intOrdinaryItems - intColumns
                    End If

                    If intRowCount = intRows Then
                        intNavigatorRight = -1
                    Else
                        ' A row that is not the last can still lack an item below it. With 10
                        ' items in 4 columns, record 7 in row 2 gives 7 + 4 = 11 > 10, so its
                        ' right neighbour is -1.
                        If (intRecordCounter + intColumns) > intItemCount Then
                            intNavigatorRight = -1
                        Else
                            intNavigatorRight = intRecordCounter + intOrdinaryItems + intColumns
                        End If
                    End If

                    ' The first record and every first-column cell get 1 as their up value, not
                    ' -1.
                    If intRecordCounter = 1 Or intColumnCounter = 1 Then
                        intNavigatorUp = 1
                    Else
                        intNavigatorUp = intRecordCounter + intOrdinaryItems - 1
                    End If

                    ' The last item and every last-column cell have no down neighbour.
                    If intRecordCounter = intItemCount Or intColumnCounter = intColumns Then
                        intNavigatorDown = -1
                    Else
                        intNavigatorDown = intRecordCounter + intOrdinaryItems + 1
                    End If


                    ' In the Years view this column holds the year, so the click call opens by
                    ' year.
                    intItemId = objReader.GetValue(0)

                    If Not objReader.IsDBNull(1) Then
                        strTitle = objReader.GetValue(1)
                    Else
                        strTitle = ""
                    End If

                    If strViewMode = "Online" Then
                        If strTitle = "True" Then
                            strTitle = "Online"
                        ElseIf strTitle = "False" Then
                            strTitle = "Offline"
                        End If
                    End If

                    If strViewMode = "Watched" Then
                        If strTitle = "True" Then
                            strTitle = "Watched"
                        ElseIf strTitle = "False" Then
                            strTitle = "Not watched"
                        End If
                    End If

                    If Not objReader.IsDBNull(2) Then
                        strCover = objReader.GetString(2)
                    Else
                        strCover = ""
                    End If

                    ' Width, height and rating are read without null checks, so these columns must
                    ' hold a value in every row.
                    intCoverWidth = objReader.GetInt32(3)
                    intCoverHeight = objReader.GetInt32(4)

                    Dim bolOnline As Boolean = False
                    ' Only the Titles view has a real boolean online column; the other views
                    ' select the integer 0 there, which GetBoolean would not accept.
                    If strViewMode = "Titles" Then
                        bolOnline = objReader.GetBoolean(5)
                    End If

                    intScore = objReader.GetInt32(6)

                    strCoverCopy = ""
                    If Not objReader.IsDBNull(7) Then
                        ' Escapes the tag line for a single-quoted JavaScript string inside the
                        ' descriptor. Apostrophes and parentheses get a backslash, CR LF becomes
                        ' \n, and a lone CR or LF becomes a space. CR LF is replaced first so a
                        ' pair yields one \n rather than two spaces.
                        strCoverCopy = Replace(Replace(Replace(Replace(Replace(Replace(objReader.GetString(7), "'", "\'"), ")", "\)"), "(", "\("), vbCrLf, "\n"), vbCr, " "), vbLf, " ")
                    Else
                        strCoverCopy = ""
                    End If

                    strOnline = ""
                    If bolOnline = True Then
                        strOnline = "<img src=""Images/online.gif"" width=""22"" height=""21"" align=""absmiddle"">"
                    End If

                    strStarDiv = ""
                    ' -1 is the rating the non-title views select, so those views show no stars;
                    ' any other score picks starsoverview<score>.gif.
                    If intScore <> -1 Then
                        strStarDiv = "<span><img src=""Images/starsoverview" & intScore & ".gif"" width=""148"" height=""17""></span>"
                    End If

                    ' Fits the cover inside a 125 by 150 box, keeping its aspect ratio and scaling
                    ' by whichever side overflows more. A 300 by 400 cover gives 2.4 against 2.67,
                    ' so the height is fixed at 150 and the width becomes 300 * 150 / 400 = 112.5,
                    ' rounded to 112. When the cover file doesn't exist, the image stays 1 by 1
                    ' pixel.
                    Dim intCoverContainerHeight As Integer = 150
                    Dim intCoverContainerWidth As Integer = 125

                    Dim intCoverHeightTemp As Integer = 1
                    Dim intCoverWidthTemp As Integer = 1
                    strThumbnailContainer = ""

                    If intCoverWidth / intCoverContainerWidth > intCoverHeight / intCoverContainerHeight Then
                        If System.IO.File.Exists(strCover) Then
                            intCoverWidthTemp = intCoverContainerWidth
                            intCoverHeightTemp = (intCoverHeight * (intCoverContainerWidth / intCoverWidth))
                        End If
                    Else
                        If System.IO.File.Exists(strCover) Then
                            intCoverWidthTemp = (intCoverWidth * (intCoverContainerHeight / intCoverHeight))
                            intCoverHeightTemp = intCoverContainerHeight
                        End If
                    End If

                    ' Draws the cover through the AlphaImageLoader filter on a transparent
                    ' placeholder. Apostrophes and parentheses in the path are percent-encoded so
                    ' they can't end the src='...' value or close the filter's parentheses.
                    strThumbnailContainer = "<table width=""148"" height=""160"" border=""0"" cellspacing=""0"" cellpadding=""0"">" & _
                            "<tr>" & _
                             "<td valign=""middle"" align=""center"">" & _
                             "<img src=""Images/clear.gif"" style=""height: " & intCoverHeightTemp & "px; width: " & intCoverWidthTemp & "px; filter:progid:DXImageTransform.Microsoft.AlphaImageLoader(src='" & Replace(Replace(Replace(strCover, "'", "%27"), "(", "%28"), ")", "%29") & "', sizingMethod='scale')"" width=""" & intCoverWidthTemp & """ height=""" & intCoverHeightTemp & """></td>" & _
                            "</tr>" & _
                        "</table>"
                    Dim strItem As String
                    ' The descriptor order is left, right, up, down, the focus, nofocus and
                    ' dormant classes, two table classes, an empty slot, the click script, the
                    ' title with apostrophes escaped and the escaped tag line. Each descriptor is
                    ' followed by |, and the trailing one is removed at the end.
                    strItem = "new Array(" & intNavigatorLeft & "," & intNavigatorRight & "," & intNavigatorUp & "," & intNavigatorDown & ",'btnMedia_focus','btnMedia_nofocus','btnMedia_dormant','btnMediaTable_dormant','btnMediaTable_nofocus','','openElement(\'" & strViewMode & "\'," & intItemId & ")','" & Replace(strTitle, "'", "\'") & "','" & strCoverCopy & "')"
                    strResult = strResult & strItem & "|"

                    Dim intHorizontalMargin As Integer = 228

                    ' Four-column grids get wider cells (258) than other column counts (228).
                    If intColumns = 4 Then
                        intHorizontalMargin = 258
                    Else
                        intHorizontalMargin = 228
                    End If

                    ' The span id uses the same offset numbering as the neighbour values, so a
                    ' neighbour value names the span to focus.
                    strFocusTableHtml = strFocusTableHtml + "<td width=""" & intHorizontalMargin & """ height=""202"" class=""btnMediaTD"" onmouseover=""useMouse(this)"" onmousedown=""btnHiLite(this.children(0),'btnMedia_pressed')"" onmouseup=""btnHiLite(this.children(0),'btnMedia_focus')"" onclick=""DoNavigation()"">" & _
                    "<span id=""item" & intRecordCounter + intOrdinaryItems & """ class=""btnMedia_dormant"">" & strThumbnailContainer & "</span>" & _
                    "<span class=""headline3""><div style=""width: 148px; overflow: hidden; text-overflow: ellipsis;""><nobr>" & strOnline & strTitle & "</nobr></div></span>" & _
                    strStarDiv & _
                    "</td>"
                End If
            Next

            strFocusTableHtml = strFocusTableHtml + "</tr>"
        Next

        strFocusTableHtml = strFocusTableHtml + "</table>"

        objReader.Close()
        objConnection.Close()

        ' Mid drops the final |; the empty check avoids calling Mid with a length of -1, which
        ' would throw.
        If Len(strResult) = 0 Then
            Return ""
        End If

        Return Mid(strResult, 1, Len(strResult) - 1)

    End Function

#Region "SQL values"
    ''' <summary>
    ''' Admits only the words true, false, yes and no, in any case and returned trimmed, or a value
    ''' CLng can convert, which is returned as digits. Anything else makes CLng throw. For example,
    ''' ' 42 ' gives 42, 'True ' gives True and 12.6 gives 13.
    ''' </summary>
    Private Function SqlFilterValue(ByVal strValue As String) As String
        Select Case LCase(Trim(strValue))
            Case "true", "false", "yes", "no"
                Return Trim(strValue)
            Case Else
                Return CStr(CLng(strValue))
        End Select
    End Function
    ''' <summary>
    ''' Passes a sort field through only when every character is a letter, digit, underscore, dot,
    ''' comma or space. A list such as tblTitles.nvcLocalTitle, intRating is accepted, while a
    ''' semicolon, quote or parenthesis throws ArgumentException. Nothing becomes an empty string.
    ''' </summary>
    Private Function SqlOrderBy(ByVal strValue As String) As String
        If strValue Is Nothing Then
            Return ""
        End If

        For Each chrValue As Char In strValue
            If Not (Char.IsLetterOrDigit(chrValue) Or chrValue = "_"c Or chrValue = "."c Or chrValue = ","c Or chrValue = " "c) Then
                Throw New ArgumentException("Invalid sort field.")
            End If
        Next

        Return strValue
    End Function
    ''' <summary>
    ''' Accepts ASC, DESC or an empty value in any case and with surrounding spaces, and returns the
    ''' trimmed original text, so ' desc ' gives desc. Any other word throws ArgumentException.
    ''' </summary>
    Private Function SqlOrderDirection(ByVal strValue As String) As String
        Select Case UCase(Trim(strValue))
            Case "ASC", "DESC", ""
                Return Trim(strValue)
            Case Else
                Throw New ArgumentException("Invalid sort direction.")
        End Select
    End Function
#End Region

#Region "Item Details"
    ''' <summary>
    ''' Reads one title together with its genre name and certification name, and stores every column
    ''' in the item fields for the Item getters. Because of the inner joins, the title is returned
    ''' only when it has matching tblGenres and tblCertifications rows. Null text columns become
    ''' empty strings, while year, rating, runtime, cover size, disc number and both flags are read
    ''' without null checks.
    ''' </summary>
    Public Sub LoadTitle(ByVal intTitle As Integer)
        Dim oleConnection As OleDbConnection
        Dim oleCommand As OleDbCommand
        Dim odrTitlesReader As OleDbDataReader

        oleConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & GetInstallPath() & "dvdcollection.mdb;")
        oleConnection.Open()

        oleCommand = oleConnection.CreateCommand
        oleCommand.CommandText = "SELECT tblTitles.nvcLocalTitle, tblTitles.nvcOriginalTitle, tblTitles.ntxDescription, tblTitles.nvcDirector, tblTitles.intProductionYear, tblTitles.datDVDRelease, tblTitles.intRating, tblTitles.intRuntime, tblTitles.nvcCover, tblTitles.intCoverWidth, tblTitles.intCoverHeight, tblTitles.bitOnline, tblGenres.nvcName, tblTitles.intOfflineNumber, tblTitles.nvcFolder, tblTitles.nvcTagLine, tblTitles.bitWatched, tblTitles.nvcTrailerUrl, tblCertifications.nvcName, tblTitles.nvcCertificationCause " & _
                                  "FROM tblTitles, tblGenres, tblCertifications " & _
                                  "WHERE tblTitles.intCertification = tblCertifications.intId " & _
                                  "AND tblGenres.intId = tblTitles.intGenre " & _
                                  "AND tblTitles.intId = " & intTitle & ";"
        odrTitlesReader = oleCommand.ExecuteReader

        odrTitlesReader.Read()

        If Not odrTitlesReader.IsDBNull(0) Then
            strItemTitle = odrTitlesReader.GetString(0)
        Else
            strItemTitle = ""
        End If

        If Not odrTitlesReader.IsDBNull(1) Then
            strItemOriginalTitle = odrTitlesReader.GetString(1)
        Else
            strItemOriginalTitle = ""
        End If

        If Not odrTitlesReader.IsDBNull(2) Then
            strItemDescription = odrTitlesReader.GetString(2)
        Else
            strItemDescription = ""
        End If

        If Not odrTitlesReader.IsDBNull(3) Then
            strItemDirector = odrTitlesReader.GetString(3)
        Else
            strItemDirector = ""
        End If

        intItemYear = odrTitlesReader.GetInt32(4)
        If Not odrTitlesReader.IsDBNull(5) Then
            ' The release date is stored as text in the current culture's date format.
            strItemDVDRelease = odrTitlesReader.GetDateTime(5)
        Else
            strItemDVDRelease = ""
        End If

        intItemRating = odrTitlesReader.GetInt32(6)
        intItemRuntime = odrTitlesReader.GetInt32(7)

        If Not odrTitlesReader.IsDBNull(8) Then
            strItemCover = odrTitlesReader.GetString(8)
        Else
            strItemCover = ""
        End If

        intItemCoverWidth = odrTitlesReader.GetInt32(9)
        intItemCoverHeight = odrTitlesReader.GetInt32(10)

        bolItemOnline = odrTitlesReader.GetBoolean(11)

        If Not odrTitlesReader.IsDBNull(12) Then
            strItemGenre = odrTitlesReader.GetString(12)
        Else
            strItemGenre = ""
        End If

        intItemDiscNumber = odrTitlesReader.GetInt32(13)

        If Not odrTitlesReader.IsDBNull(14) Then
            strItemFolder = odrTitlesReader.GetString(14)
        Else
            strItemFolder = ""
        End If

        If Not odrTitlesReader.IsDBNull(15) Then
            strItemTagLine = odrTitlesReader.GetString(15)
        Else
            strItemTagLine = ""
        End If

        bolItemWatched = odrTitlesReader.GetBoolean(16)

        If Not odrTitlesReader.IsDBNull(17) Then
            strItemTrailer = odrTitlesReader.GetString(17)
        Else
            strItemTrailer = ""
        End If


        If Not odrTitlesReader.IsDBNull(18) Then
            strItemMPAARating = odrTitlesReader.GetString(18)
        Else
            strItemMPAARating = ""
        End If


        If Not odrTitlesReader.IsDBNull(19) Then
            strItemMPAARatingCause = odrTitlesReader.GetString(19)
        Else
            strItemMPAARatingCause = ""
        End If

        odrTitlesReader.Close()

        oleConnection.Close()
    End Sub
    ''' <summary>
    ''' Returns the value stored by the last LoadTitle call, or the field's initial default before
    ''' any call; the getters that follow work the same way for their own fields.
    ''' </summary>
    Public Function ItemTitle() As String
        Return strItemTitle
    End Function
    Public Function ItemOriginalTitle() As String
        Return strItemOriginalTitle
    End Function
    Public Function ItemDescription() As String
        Return strItemDescription
    End Function
    Public Function ItemDirector() As String
        Return strItemDirector
    End Function
    Public Function ItemYear() As Integer
        Return intItemYear
    End Function
    Public Function ItemDVDRelease() As String
        Return strItemDVDRelease
    End Function
    Public Function ItemRating() As Integer
        Return intItemRating
    End Function
    Public Function ItemRuntime() As Integer
        Return intItemRuntime
    End Function
    Public Function ItemCover() As String
        Return strItemCover
    End Function
    Public Function ItemCoverWidth() As Integer
        Return intItemCoverWidth
    End Function
    Public Function ItemCoverHeight() As Integer
        Return intItemCoverHeight
    End Function
    Public Function ItemGenre() As String
        Return strItemGenre
    End Function
    Public Function ItemOnline() As Boolean
        Return bolItemOnline
    End Function
    Public Function ItemWatched() As Boolean
        Return bolItemWatched
    End Function
    Public Function ItemDiscNumber() As Integer
        Return intItemDiscNumber
    End Function
    Public Function ItemFolder() As String
        Return strItemFolder
    End Function
    Public Function ItemTrailer() As String
        Return strItemTrailer
    End Function
    Public Function ItemMPAARating() As String
        Return strItemMPAARating
    End Function
    Public Function ItemMPAARatingCause() As String
        Return strItemMPAARatingCause
    End Function

    ''' <summary>
    ''' Returns the table HTML from the most recent GetFocusTable call, so call it after
    ''' GetFocusTable; before the first such call it returns Nothing.
    ''' </summary>
    Public Function GetFocusTableHTML() As String
        Return strFocusTableHtml
    End Function
#End Region

End Class
