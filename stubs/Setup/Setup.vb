' Stand-in for the Windows Installer setup project and installutil, which do not exist here (and
' Mono's installutil cannot host this installer). It does the host's part only: copies the
' program, makes its database, writes HKLM\Software\My DVD Collection\InstallPath, and runs the
' installer of dvdcollectiondeployment.dll with Context.Parameters taken from the command line.
'   Setup.exe TargetDir [/Language=..] [/ProgramName=..] [/ProgramTitle=..] [/Donation=1]
'   Setup.exe /u
Imports System.Configuration.Install
Imports System.Data.OleDb
Imports System.Reflection
Imports Microsoft.Win32

Public Class Setup

    Private Shared ReadOnly aryProgramFiles As String() = {"dvdcollection.exe", "dvdcollection.exe.config", "dvdcollection.mcl", "Jet.dll", "Mono.Data.Sqlite.dll"}

    Public Shared Function Main(ByVal aryArguments As String()) As Integer
        Dim objInstaller As New dvdcollectiondeployment.dvdcollectiondeployment()
        objInstaller.Context = New InstallContext()
        For Each strArgument As String In aryArguments
            Dim intEquals As Integer = strArgument.IndexOf("="c)
            If strArgument.StartsWith("/") AndAlso intEquals > 0 Then
                objInstaller.Context.Parameters(strArgument.Substring(1, intEquals - 1)) = strArgument.Substring(intEquals + 1)
            End If
        Next

        If aryArguments.Length > 0 AndAlso aryArguments(0) = "/u" Then
            objInstaller.Uninstall(Nothing)
            Return 0
        End If
        If aryArguments.Length = 0 OrElse aryArguments(0).Contains("=") Then
            Console.Error.WriteLine("Setup.exe TargetDir [/Language=..] [/ProgramName=..] [/ProgramTitle=..] [/Donation=1] | Setup.exe /u")
            Return 2
        End If

        ' The program joins file names straight onto the install folder.
        Dim strTargetDir As String = Path.GetFullPath(aryArguments(0)).TrimEnd("/"c) & "/"
        CopyProgram(strTargetDir)
        Registry.LocalMachine.CreateSubKey("Software\My DVD Collection").SetValue("InstallPath", strTargetDir)

        objInstaller.Context.Parameters("TargetDir") = strTargetDir
        Dim objState As New Hashtable
        objInstaller.Install(objState)
        ' What Installer.Commit does on Windows; Mono's Commit is empty.
        For Each strStep As String In {"OnCommitting", "OnCommitted"}
            GetType(Installer).GetMethod(strStep, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(objInstaller, {objState})
        Next
        Return 0
    End Function

    ''' <summary>Copies the program and makes its database unless one is there already.</summary>
    Public Shared Sub CopyProgram(ByVal strTargetDir As String)
        Dim strSourceDir As String = AppDomain.CurrentDomain.BaseDirectory
        For Each strFolder As String In {"Localization", "Covers", "Photos"}
            Directory.CreateDirectory(strTargetDir & strFolder)
        Next
        For Each strFile As String In Directory.GetFiles(Path.Combine(strSourceDir, "Localization"))
            File.Copy(strFile, strTargetDir & "Localization/" & Path.GetFileName(strFile), True)
        Next
        For Each strFile As String In aryProgramFiles
            File.Copy(Path.Combine(strSourceDir, strFile), strTargetDir & strFile, True)
        Next

        If File.Exists(strTargetDir & "dvdcollection.mdb") Then Return
        Execute(strTargetDir, File.ReadAllText(Path.Combine(strSourceDir, "dvdcollection.sql")).Split(";"c).Where(Function(s) s.Trim() <> "").ToArray())
    End Sub

    ''' <summary>Runs the statements on the folder's database, through the Jet stand-in.</summary>
    Public Shared Sub Execute(ByVal strTargetDir As String, ParamArray aryStatements As String())
        Dim objConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & strTargetDir & "dvdcollection.mdb")
        objConnection.Open()
        For Each strStatement As String In aryStatements
            Dim objCommand As OleDbCommand = objConnection.CreateCommand()
            objCommand.CommandText = strStatement
            objCommand.ExecuteNonQuery()
        Next
        objConnection.Close()
    End Sub

End Class
