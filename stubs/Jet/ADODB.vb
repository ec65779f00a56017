' Stand-in for ADO (ADODB.Connection and ADODB.Recordset), which AddTitle and UpdateTitle create
' with CreateObject and call late-bound. It keeps only the members that they call and runs the
' SQL through the Jet stand-in, on SQLite.
Imports System.Data.OleDb

Namespace ADODB

    Public Class Connection
        Friend Jet As OleDbConnection

        Public Sub Open(ByVal connectionString As String)
            Jet = New OleDbConnection(connectionString)
            Jet.Open()
        End Sub

        Public Function Execute(ByVal commandText As String) As Object
            Dim objCommand As OleDbCommand = Jet.CreateCommand()
            objCommand.CommandText = commandText
            Return objCommand.ExecuteNonQuery()
        End Function

        Public Sub Close()
            Jet.Close()
        End Sub
    End Class

    Public Class Field
        Public Property Value As Object
    End Class

    ''' <summary>Open reads the first row, the only one that the callers read; EOF says there is none.</summary>
    Public Class Recordset
        Private objRow As Dictionary(Of String, Object)

        Public Sub Open(ByVal source As String, ByVal activeConnection As Connection)
            Dim objCommand As OleDbCommand = activeConnection.Jet.CreateCommand()
            objCommand.CommandText = source
            Dim objReader As OleDbDataReader = objCommand.ExecuteReader()
            objRow = Nothing
            If objReader.Read() Then
                objRow = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For intIndex As Integer = 0 To objReader.FieldCount - 1
                    objRow(objReader.GetName(intIndex)) = objReader.GetValue(intIndex)
                Next
            End If
            objReader.Close()
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return objRow Is Nothing
            End Get
        End Property

        Public Function Fields(ByVal name As String) As Field
            Return New Field With {.Value = objRow(name)}
        End Function

        Public Sub Close()
            objRow = Nothing
        End Sub
    End Class

End Namespace
