' Stand-in for System.Data.OleDb: Mono's OleDb is not implemented and SQL Server can't be had here.
' It hands on to MySqlConnector against MariaDB: it drops Provider= from the connection string and
' turns "Execute Name args" into "CALL Name(args)". Only the members that the service calls.
Imports MySqlConnector

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend objConnection As MySqlConnection

        Public Sub New(ByVal strConnectionString As String)
            objConnection = New MySqlConnection(Text.RegularExpressions.Regex.Replace(strConnectionString, "Provider=[^;]*;?", ""))
        End Sub

        Public Sub Open()
            objConnection.Open()
        End Sub

        Public Sub Close()
            objConnection.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend objCommand As MySqlCommand

        Public Sub New(ByVal strQuery As String, ByVal conn As OleDbConnection)
            objCommand = New MySqlCommand(Text.RegularExpressions.Regex.Replace(strQuery, "^\s*Execute\s+(\w+)\s*(.*)$", "CALL $1($2)"), conn.objConnection)
            Parameters = objCommand.Parameters
        End Sub

        ' Always text: the procedures are called with CALL.
        Public Property CommandType As CommandType

        Public Parameters As MySqlParameterCollection

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(objCommand.ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return objCommand.ExecuteNonQuery()
        End Function
    End Class

    Public Class OleDbDataReader
        Private objReader As MySqlDataReader

        Friend Sub New(ByVal objMySqlReader As MySqlDataReader)
            objReader = objMySqlReader
        End Sub

        Public Function Read() As Boolean
            Return objReader.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal strName As String) As Object
            Get
                Return objReader.Item(strName)
            End Get
        End Property

        Public Sub Close()
            objReader.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private objAdapter As MySqlDataAdapter

        Public Sub New(ByVal myCommand As OleDbCommand)
            objAdapter = New MySqlDataAdapter(myCommand.objCommand)
        End Sub

        Public Function Fill(ByVal dt As DataTable) As Integer
            Return objAdapter.Fill(dt)
        End Function
    End Class

End Namespace
