' Part of the stand-in for the Jet OLE DB provider and ADO: turns the Jet SQL that the program
' sends into SQLite's, for both of them.
Imports Mono.Data.Sqlite

Friend Module JetSql

    Private ReadOnly rexLiteral As New Regex("'(?:[^']|'')*'")
    Private ReadOnly rexDate As New Regex("#([^#]+)#")
    Private ReadOnly rexTrue As New Regex("\b(True|Yes)\b", RegexOptions.IgnoreCase)
    Private ReadOnly rexFalse As New Regex("\b(False|No)\b", RegexOptions.IgnoreCase)
    Private ReadOnly rexCounter As New Regex("\bCOUNTER(\s+CONSTRAINT\s+\w+)?(\s+PRIMARY\s+KEY)?", RegexOptions.IgnoreCase)
    Private ReadOnly rexText As New Regex("\b(TEXT(\(\d+\))?|MEMO)(?=[\s,)]|$)", RegexOptions.IgnoreCase)
    Private ReadOnly rexCreate As New Regex("^\s*CREATE\s+TABLE\s+(\w+)", RegexOptions.IgnoreCase)
    Private ReadOnly rexBit As New Regex("(\w+)\s+(BIT|YESNO)\b", RegexOptions.IgnoreCase)

    Public Function DataSource(ByVal strConnection As String) As String
        For Each strPart As String In strConnection.Split(";"c)
            Dim aryPair As String() = strPart.Split("="c)
            If aryPair.Length = 2 AndAlso aryPair(0).Trim().ToLowerInvariant() = "data source" Then Return aryPair(1).Trim()
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Rewrites what lies outside string literals: date literals (#2006-05-01#, #5/1/2006#, read the
    ''' US way as Jet does), True/Yes and False/No as Jet's -1 and 0, COUNTER, TEXT and MEMO columns, and
    ''' ? parameters as @p0, @p1 ... in their order.
    ''' </summary>
    Public Function Translate(ByVal strSql As String) As String
        Dim objResult As New Text.StringBuilder
        Dim intParameter As Integer = 0
        Dim intPosition As Integer = 0
        For Each objLiteral As Match In rexLiteral.Matches(strSql)
            objResult.Append(TranslateCode(strSql.Substring(intPosition, objLiteral.Index - intPosition), intParameter)).Append(objLiteral.Value)
            intPosition = objLiteral.Index + objLiteral.Length
        Next
        Return objResult.Append(TranslateCode(strSql.Substring(intPosition), intParameter)).ToString()
    End Function

    Private Function TranslateCode(ByVal strCode As String, ByRef intParameter As Integer) As String
        strCode = rexDate.Replace(strCode, Function(m) "'" & Date.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd HH:mm:ss") & "'")
        strCode = rexTrue.Replace(strCode, "-1")
        strCode = rexFalse.Replace(strCode, "0")
        strCode = rexCounter.Replace(strCode, "INTEGER PRIMARY KEY AUTOINCREMENT")
        ' Jet compares and sorts text without regard to case.
        strCode = rexText.Replace(strCode, "TEXT COLLATE NOCASE")
        While strCode.Contains("?")
            Dim intMark As Integer = strCode.IndexOf("?"c)
            strCode = strCode.Substring(0, intMark) & "@p" & intParameter & strCode.Substring(intMark + 1)
            intParameter += 1
        End While
        Return strCode
    End Function

    ''' <summary>
    ''' A Jet Yes/No column stores any number but 0 as -1; after CREATE TABLE, triggers make its
    ''' bit columns do the same.
    ''' </summary>
    Public Sub AfterCreate(ByVal objConnection As SqliteConnection, ByVal strSql As String)
        Dim objCreate As Match = rexCreate.Match(strSql)
        If Not objCreate.Success Then Return
        Dim strTable As String = objCreate.Groups(1).Value
        For Each objBit As Match In rexBit.Matches(strSql.Substring(objCreate.Length))
            Dim strColumn As String = objBit.Groups(1).Value
            For Each strEvent As String In {"INSERT", "UPDATE OF " & strColumn}
                Run(objConnection, "CREATE TRIGGER " & strTable & "_" & strColumn & "_" & strEvent.Split(" "c)(0) & " AFTER " & strEvent & " ON " & strTable &
                    " WHEN NEW." & strColumn & " NOT IN (0, -1) BEGIN UPDATE " & strTable & " SET " & strColumn & " = -1 WHERE rowid = NEW.rowid; END")
            Next
        Next
    End Sub

    Public Sub Run(ByVal objConnection As SqliteConnection, ByVal strSql As String)
        Using objCommand As SqliteCommand = objConnection.CreateCommand()
            objCommand.CommandText = strSql
            objCommand.ExecuteNonQuery()
        End Using
    End Sub

End Module
