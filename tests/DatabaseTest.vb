<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'Each test starts from the setup row with email, SMS and licence cleared, empty tables and no status log
Public MustInherit Class DatabaseTest
    Protected Shared strLogFile As String = Path.Combine(Path.GetDirectoryName(GetType(Worker).Assembly.Location), "ErrorLog.xml")

    Public Sub New()
        Sql("UPDATE ApplicationSetup SET EmailEnabled = @p0, SMSEnabled = @p0, ActivationKey = NULL, ActivationRequestKey = NULL", "N")
        For Each strTable As String In {"Instrument", "Parameter", "ParameterValue", "Alarm", "Users", "EmailQueue", "SMSQueue"}
            Sql("DELETE FROM " & strTable)
        Next
        blnActivated = False
        File.Delete(strLogFile)
    End Sub

    Protected Shared Function Sql(ByVal strQuery As String, ParamArray args() As Object) As Object
        Using conn As New MySqlConnection(strConnectionString.Replace("Provider=SQLOLEDB;", ""))
            conn.Open()
            Dim cmd As New MySqlCommand(strQuery & "; SELECT LAST_INSERT_ID()", conn)
            For i As Integer = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, args(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    'Waits until the status log holds the node, and returns it
    Protected Shared Function WaitForNode(ByVal strNodeName As String) As XmlElement
        For i As Integer = 1 To 450
            Thread.Sleep(200)
            Try
                Dim xmlDoc As New XmlDocument
                xmlDoc.Load(strLogFile)
                If xmlDoc.DocumentElement.Item(strNodeName) IsNot Nothing Then Return xmlDoc.DocumentElement.Item(strNodeName)
            Catch ex As Exception
            End Try
        Next
        Throw New TimeoutException(strNodeName)
    End Function

    'Runs one pass of a worker on its own thread and returns its node
    Protected Shared Function RunPass(ByVal objWork As ThreadStart, ByVal strNodeName As String) As XmlElement
        File.Delete(strLogFile)
        Dim objThread As New Thread(objWork)
        objThread.Start()
        Try
            Return WaitForNode(strNodeName)
        Finally
            objThread.Abort()
        End Try
    End Function
End Class

'Runs the start and stop sequences as the Service Control Manager does
Public Class TestService
    Inherits Service1

    Public Sub StartService()
        OnStart(Nothing)
    End Sub

    Public Sub StopService()
        OnStop()
    End Sub

    Public Sub EndAllWorkers()
        For Each objThread As Thread In m_ThreadList
            If objThread IsNot Nothing Then objThread.Abort()
        Next
    End Sub
End Class
