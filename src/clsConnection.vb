Imports System.Data.OleDb

Public Class clsConnection

    ''' <summary>
    ''' Only tests connectivity: it opens and closes at once, and returns False on any exception
    ''' instead of raising it.
    ''' </summary>
    Public Function OpenDBConnection() As Boolean
        Try
            Dim objConnection As New OleDbConnection(strConnectionString)
            objConnection.Open()
            objConnection.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
