' Stand-in for the Microsoft Jet OLE DB provider (System.Data.OleDb with
' Provider=Microsoft.Jet.OLEDB.4.0), which does not exist outside Windows. It keeps only the
' members that the program calls and hands the work on to SQLite through Mono.Data.Sqlite; the
' connection string's Data Source is the database file. JetSql turns the Jet SQL that the program
' sends into SQLite's.
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Sqlite As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            ' WAL lets a reader stay open on one connection while another connection writes.
            Sqlite = New SqliteConnection("Data Source=" & JetSql.DataSource(connectionString) & ";Journal Mode=Wal;Default Timeout=30")
        End Sub

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand With {.Connection = Me}
        End Function
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        ''' <summary>Jet binds ? parameters by position, so the name is not used.</summary>
        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As Object
            Values.Add(value)
            Return value
        End Function
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Private Function Prepare() As SqliteCommand
            Dim objCommand As SqliteCommand = Connection.Sqlite.CreateCommand()
            objCommand.CommandText = JetSql.Translate(CommandText)
            For intIndex As Integer = 0 To Parameters.Values.Count - 1
                objCommand.Parameters.AddWithValue("@p" & intIndex, Parameters.Values(intIndex))
            Next
            Return objCommand
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Prepare().ExecuteReader())
        End Function

        ''' <summary>Nothing when no row comes back, DBNull for a NULL, as Jet answers.</summary>
        Public Function ExecuteScalar() As Object
            Using objReader As SqliteDataReader = Prepare().ExecuteReader()
                If objReader.Read() Then Return objReader.GetValue(0)
                Return Nothing
            End Using
        End Function

        Public Function ExecuteNonQuery() As Integer
            Dim intRows As Integer = Prepare().ExecuteNonQuery()
            JetSql.AfterCreate(Connection.Sqlite, CommandText)
            Return intRows
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly objReader As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            objReader = reader
        End Sub

        Public Function Read() As Boolean
            Return objReader.Read()
        End Function

        Public Sub Close()
            objReader.Close()
        End Sub

        Friend ReadOnly Property FieldCount As Integer
            Get
                Return objReader.FieldCount
            End Get
        End Property

        Friend Function GetName(ByVal ordinal As Integer) As String
            Return objReader.GetName(ordinal)
        End Function

        Public Function IsDBNull(ByVal ordinal As Integer) As Boolean
            Return objReader.IsDBNull(ordinal)
        End Function

        Public Function GetValue(ByVal ordinal As Integer) As Object
            Return objReader.GetValue(ordinal)
        End Function

        ''' <summary>Like Jet, a number is not read as a string.</summary>
        Public Function GetString(ByVal ordinal As Integer) As String
            Return DirectCast(GetValue(ordinal), String)
        End Function

        Public Function GetInt32(ByVal ordinal As Integer) As Integer
            Return Convert.ToInt32(GetValue(ordinal))
        End Function

        ''' <summary>Bit columns hold Jet's -1 for True and 0 for False.</summary>
        Public Function GetBoolean(ByVal ordinal As Integer) As Boolean
            Return Convert.ToInt64(GetValue(ordinal)) <> 0
        End Function

        Public Function GetDateTime(ByVal ordinal As Integer) As Date
            Dim objValue As Object = GetValue(ordinal)
            If TypeOf objValue Is Date Then Return objValue
            Return Date.Parse(CStr(objValue), Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
