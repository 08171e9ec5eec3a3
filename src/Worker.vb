Imports System.Data.OleDb

Public Class Worker
    'One lock for the status log of all threads
    Private Shared objLogLock As New Object
    Private intThreadIndex As Integer
    'The service whose start sequence CheckDatabaseConnection runs again
    Public objService As Service1

    Public Sub New(ByVal intIndex As Integer)
        intThreadIndex = intIndex
    End Sub

    'Does the work at once on its own connection, writes the node's status (or ERROR with the message), then sleeps, for ever
    Private Sub RunForEver(ByVal strNodeName As String, ByVal intSleep As Integer, ByVal objWork As Func(Of OleDbConnection, String))
        While True
            Dim conn As New OleDbConnection(strConnectionString)
            Try
                conn.Open()
                updateXmlFileErrorLog(strNodeName, Now.ToString("yyyy-MM-dd HH:mm:ss"), "", objWork(conn))
            Catch ex As Exception
                updateXmlFileErrorLog(strNodeName, Now.ToString("yyyy-MM-dd HH:mm:ss"), ex.Message, "ERROR")
            Finally
                conn.Close()
            End Try
            Thread.Sleep(intSleep)
        End While
    End Sub

    'A procedure call with its values as parameters
    Private Function NewCommand(ByVal conn As OleDbConnection, ByVal strProcedure As String, ByVal ParamArray arrValues() As Object) As OleDbCommand
        Dim myCommand As New OleDbCommand(("Execute " & strProcedure & " " & String.Join(", ", Array.ConvertAll(arrValues, Function(objValue) "?"))).Trim, conn)
        For Each objValue As Object In arrValues
            myCommand.Parameters.AddWithValue("?", objValue)
        Next
        Return myCommand
    End Function

    Private Function RunProcedure(ByVal conn As OleDbConnection, ByVal strProcedure As String) As String
        NewCommand(conn, strProcedure).ExecuteNonQuery()
        Return "OK"
    End Function

    Public Sub CheckDatabaseConnection()
        Dim objConnection As New clsConnection
        While Not objConnection.OpenDBConnection()
            updateXmlFileErrorLog("CheckDatabaseConnection", Now.ToString("yyyy-MM-dd HH:mm:ss"), "", "NOT CONNECTED")
            Thread.Sleep(30000)
        End While
        updateXmlFileErrorLog("CheckDatabaseConnection", Now.ToString("yyyy-MM-dd HH:mm:ss"), "", "CONNECTED")
        GetType(Service1).GetMethod("OnStart", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(objService, New Object() {Nothing})
    End Sub

    Public Sub ActivationCheck()
        RunForEver("ActivationCheck", 3600000, Function(conn)
                                                   CheckActivationType(1)
                                                   Return If(blnActivated, "ACTIVATED", "NOT ACTIVATED")
                                               End Function)
    End Sub

    Public Sub UpdateCommunicationStatus()
        RunForEver("UpdateCommunicationStatus", 10000, AddressOf UpdateCommunicationStatusPass)
    End Sub

    Private Function UpdateCommunicationStatusPass(ByVal conn As OleDbConnection) As String
        For Each drInstrument As DataRow In dtInstrument.Rows
            Dim objModBus As New clsModBusTCPIP
            Dim strStatus As String = If(objModBus.InitializeConnection(drInstrument("IPAddress")), "ONLINE", "OFFLINE")
            objModBus.socServer.Close()
            NewCommand(conn, "Instrument_UpdateCommunicationStatus", drInstrument("InstrumentID"), strStatus).ExecuteNonQuery()
        Next
        Return "OK"
    End Function

    Public Sub ReadWriteValues()
        RunForEver("ReadWriteValues", 10000, AddressOf ReadWriteValuesPass)
    End Sub

    Private Function ReadWriteValuesPass(ByVal conn As OleDbConnection) As String
        If Not blnActivated Then Return "NOT ACTIVATED"
        For Each drInstrument As DataRow In dtInstrument.Rows
            Dim objModBus As New clsModBusTCPIP
            If objModBus.InitializeConnection(drInstrument("IPAddress")) Then
                Dim dtParameter As New DataTable
                Dim MyDataAdapter As New OleDbDataAdapter(NewCommand(conn, "Parameter_List", drInstrument("InstrumentID")))
                MyDataAdapter.Fill(dtParameter)
                For Each drParameter As DataRow In dtParameter.Rows
                    If Not IsDBNull(drParameter("WriteValue")) Then
                        Dim intValue As Integer = drParameter("WriteValue")
                        If objModBus.WriteRegister(drInstrument("DeviceID"), drParameter("Address"), 1, New Byte() {(intValue >> 8) And &HFF, intValue And &HFF}) Then
                            NewCommand(conn, "Parameter_WriteDone", drParameter("ParameterID")).ExecuteNonQuery()
                        End If
                    End If
                    Dim arrValue() As Long = objModBus.ReadRegister(drInstrument("DeviceID"), drParameter("Address"), 1)
                    If blnReadResponse Then
                        NewCommand(conn, "ParameterValue_Insert", drParameter("ParameterID"), arrValue(0), Now).ExecuteNonQuery()
                    End If
                Next
            End If
            objModBus.socServer.Close()
        Next
        Return "OK"
    End Function

    Public Sub General()
        RunForEver("General", 10000, Function(conn) RunProcedure(conn, "Alarm_Generate"))
    End Sub

    Public Sub MovingFile()
        RunForEver("MovingFile", 10000, AddressOf MovingFilePass)
    End Sub

    Private Function MovingFilePass(ByVal conn As OleDbConnection) As String
        Dim strFolder As String = Path.Combine(strImportedFileReadPath, "Imported")
        Directory.CreateDirectory(strFolder)
        For Each strFile As String In Directory.GetFiles(strImportedFileReadPath, "*.imported")
            File.Move(strFile, Path.Combine(strFolder, Path.GetFileName(strFile)))
        Next
        Return "OK"
    End Function

    Public Sub ImportFiles()
        RunForEver("ImportFiles", 10000, AddressOf ImportFilesPass)
    End Sub

    'Lines ParameterID,Value,yyyy-MM-dd HH:mm:ss; a line that does not parse is skipped and named in the error
    Private Function ImportFilesPass(ByVal conn As OleDbConnection) As String
        Dim strSkipped As String = ""
        For Each strFile As String In Directory.GetFiles(strImportedFileReadPath, "*.csv")
            For Each strLine As String In File.ReadAllLines(strFile)
                Dim arrField() As String = strLine.Split(","c)
                Dim intParameterID As Integer, dblValue As Double, dtValue As DateTime
                If arrField.Length = 3 AndAlso Integer.TryParse(arrField(0), intParameterID) _
                    AndAlso Double.TryParse(arrField(1), NumberStyles.Float, CultureInfo.InvariantCulture, dblValue) _
                    AndAlso DateTime.TryParseExact(arrField(2), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dtValue) Then
                    NewCommand(conn, "ParameterValue_Insert", intParameterID, dblValue, dtValue).ExecuteNonQuery()
                Else
                    strSkipped &= Path.GetFileName(strFile) & ": " & strLine & "; "
                End If
            Next
            File.Move(strFile, Path.ChangeExtension(strFile, ".imported"))
        Next
        If strSkipped <> "" Then Throw New Exception("Lines not imported: " & strSkipped)
        Return "OK"
    End Function

    Public Sub AutoEmailGenerate()
        RunForEver("AutoEmailGenerate", 10000, Function(conn) "OK")
    End Sub

    Public Sub AutoSupervisorEmailGenerate()
        RunForEver("AutoSupervisorEmailGenerate", 10000, Function(conn) "OK")
    End Sub

    Public Sub AutoEmailSend()
        RunForEver("LastEmailSentDateTime", 10000, Function(conn) "OK")
    End Sub

    Public Sub AutoSMSGenerate()
        RunForEver("AutoSMSGenerate", 10000, Function(conn) "OK")
    End Sub

    Public Sub AutoSMSSend()
        RunForEver("LastSMSSentDateTime", 10000, Function(conn) "OK")
    End Sub

    'ErrorLog.xml beside the exe: one element per node under <ErrorLog>, replaced on each call
    Public Sub updateXmlFileErrorLog(ByVal strNodeName As String, ByVal strDateTime As String, ByVal strError As String, ByVal strStatus As String)
        SyncLock objLogLock
            Dim strFileName As String = Path.Combine(Path.GetDirectoryName(GetType(Worker).Assembly.Location), "ErrorLog.xml")
            Dim xmlDoc As New XmlDocument
            If File.Exists(strFileName) Then
                xmlDoc.Load(strFileName)
            Else
                xmlDoc.AppendChild(xmlDoc.CreateElement("ErrorLog"))
            End If
            Dim xmlNode As XmlElement = xmlDoc.DocumentElement.Item(strNodeName)
            If xmlNode Is Nothing Then
                xmlNode = xmlDoc.DocumentElement.AppendChild(xmlDoc.CreateElement(strNodeName))
            End If
            xmlNode.SetAttribute("Thread", intThreadIndex)
            xmlNode.SetAttribute("DateTime", strDateTime)
            xmlNode.SetAttribute("Error", strError)
            xmlNode.SetAttribute("Status", strStatus)
            xmlDoc.Save(strFileName)
        End SyncLock
    End Sub
End Class
