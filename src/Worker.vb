Imports PDUConverter
Imports GSMCommunication
Imports System.Data.OleDb

''' <summary>
''' Runs the service's endless polling jobs, most public methods being the body of one thread.
''' RunForEver gives each pass a freshly opened connection, then logs the pass's returned status, or
''' ERROR with the exception message, under a named element of the status log, and sleeps. Passes
''' call stored procedures through NewCommand and read module-level settings, blnActivated and the
''' cached dtInstrument, which must be filled before the threads start. objService must be set
''' before CheckDatabaseConnection runs.
''' </summary>
Public Class Worker
    'One lock for the status log of all threads
    Private Shared objLogLock As New Object
    Private intThreadIndex As Integer
    'The service whose start sequence CheckDatabaseConnection runs again
    Public objService As Service1

    Public Sub New(ByVal intIndex As Integer)
        intThreadIndex = intIndex
    End Sub

    'Each pass on its own connection, then the node's status or ERROR, then sleep
    Private Sub RunForEver(ByVal strNodeName As String, ByVal intSleep As Integer, ByVal objWork As Func(Of OleDbConnection, String))
        ' Nothing ends this loop from inside: a failed pass is logged and the next one follows, so
        ' the thread stops only when it is ended from outside, as the tests do with Abort.
        While True
            Dim conn As New OleDbConnection(strConnectionString)
            Try
                conn.Open()
                ' Arguments are evaluated left to right, so DateTime is taken before objWork runs
                ' and marks the start of the pass; a success clears Error.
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
        ' Gives one placeholder per value, bound by position as OleDb does: NewCommand(conn,
        ' "Parameter_WriteDone", 5) gives "Execute Parameter_WriteDone ?" with 5 as its parameter.
        Dim myCommand As New OleDbCommand("Execute " & strProcedure & " " & String.Join(", ", Enumerable.Repeat("?", arrValues.Length)), conn)
        For Each objValue As Object In arrValues
            myCommand.Parameters.AddWithValue("?", objValue)
        Next
        Return myCommand
    End Function

    Private Function ReadProcedure(ByVal conn As OleDbConnection, ByVal strProcedure As String, ByVal ParamArray arrValues() As Object) As DataTable
        ReadProcedure = New DataTable
        Call New OleDbDataAdapter(NewCommand(conn, strProcedure, arrValues)).Fill(ReadProcedure)
    End Function

    Private Function RunProcedure(ByVal conn As OleDbConnection, ByVal strProcedure As String, ByVal ParamArray arrValues() As Object) As String
        NewCommand(conn, strProcedure, arrValues).ExecuteNonQuery()
        Return "OK"
    End Function

    Public Sub CheckDatabaseConnection()
        Dim objConnection As New clsConnection
        While Not objConnection.OpenDBConnection()
            updateXmlFileErrorLog("CheckDatabaseConnection", Now.ToString("yyyy-MM-dd HH:mm:ss"), "", "NOT CONNECTED")
            Thread.Sleep(30000)
        End While
        updateXmlFileErrorLog("CheckDatabaseConnection", Now.ToString("yyyy-MM-dd HH:mm:ss"), "", "CONNECTED")
        ' Runs Service1's non-public OnStart again with one argument, a null args array;
        ' reflection needs objService as the instance to invoke it on.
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
        ' Uses the table cached by initiateTotalNoOfInstrumentCNT, so instruments added later are
        ' not seen until it runs again; a failed update ends the pass and leaves later instruments
        ' unchanged.
        For Each drInstrument As DataRow In dtInstrument.Rows
            Dim objModBus As New clsModBusTCPIP
            Dim strStatus As String = If(objModBus.InitializeConnection(drInstrument("IPAddress")), "ONLINE", "OFFLINE")
            objModBus.socServer.Close()
            RunProcedure(conn, "Instrument_UpdateCommunicationStatus", drInstrument("InstrumentID"), strStatus)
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
                For Each drParameter As DataRow In ReadProcedure(conn, "Parameter_List", drInstrument("InstrumentID")).Rows
                    If Not IsDBNull(drParameter("WriteValue")) Then
                        Dim intValue As Integer = drParameter("WriteValue")
                        ' The value goes out as one register, high byte first: 345 is &H0159 and
                        ' goes out as {1, 89}. Parameter_WriteDone runs only when the write
                        ' returns True, so a failed write is tried again on the next pass.
                        If objModBus.WriteRegister(drInstrument("DeviceID"), drParameter("Address"), 1, New Byte() {(intValue >> 8) And &HFF, intValue And &HFF}) Then
                            RunProcedure(conn, "Parameter_WriteDone", drParameter("ParameterID"))
                        End If
                    End If
                    ' The read comes after the write, so a register just written is stored with
                    ' its new value; element 0 is the one register asked for.
                    Dim arrValue() As Long = objModBus.ReadRegister(drInstrument("DeviceID"), drParameter("Address"), 1)
                    If blnReadResponse Then
                        RunProcedure(conn, "ParameterValue_Insert", drParameter("ParameterID"), arrValue(0), Now)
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
        ' Only the top folder is searched, so moved files are not matched again; a name already in
        ' Imported makes File.Move throw and leaves the remaining files for the next pass.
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
        ' Bad lines from all files are reported by the Throw at the end, after the good lines are
        ' stored and every file is renamed.
        Dim strSkipped As String = ""
        For Each strFile As String In Directory.GetFiles(strImportedFileReadPath, "*.csv")
            For Each strLine As String In File.ReadAllLines(strFile)
                Dim arrField() As String = strLine.Split(","c)
                Dim intParameterID As Integer, dblValue As Double, dtValue As DateTime
                ' A line without exactly three fields, an empty one included, is skipped; the
                ' value is read in the invariant culture, so 1.5 is one and a half on any machine.
                If arrField.Length = 3 AndAlso Integer.TryParse(arrField(0), intParameterID) _
                    AndAlso Double.TryParse(arrField(1), NumberStyles.Float, CultureInfo.InvariantCulture, dblValue) _
                    AndAlso DateTime.TryParseExact(arrField(2), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dtValue) Then
                    ' An exception here ends the pass before the rename, so the file stays .csv
                    ' and is read again from its first line on the next pass.
                    RunProcedure(conn, "ParameterValue_Insert", intParameterID, dblValue, dtValue)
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
        RunForEver("AutoEmailGenerate", 10000, Function(conn) RunProcedure(conn, "Alarm_EmailGenerate"))
    End Sub

    Public Sub AutoSupervisorEmailGenerate()
        RunForEver("AutoSupervisorEmailGenerate", 10000, Function(conn) RunProcedure(conn, "Alarm_SupervisorEmailGenerate"))
    End Sub

    Public Sub AutoEmailSend()
        ' Logged under LastEmailSentDateTime, the node the tests wait for, so its DateTime is the
        ' start of the last send pass.
        RunForEver("LastEmailSentDateTime", 10000, AddressOf AutoEmailSendPass)
    End Sub

    Private Function AutoEmailSendPass(ByVal conn As OleDbConnection) As String
        Dim objSmtp As New SmtpClient(strSMTPAddress, intEmailPort)
        objSmtp.EnableSsl = strSMTPSSL = "Y"
        If strSMTPAuthentication = "Y" Then objSmtp.Credentials = New Net.NetworkCredential(strSMTPUserName, strSMTPPassword)
        For Each drEmail As DataRow In ReadProcedure(conn, "EmailQueue_Pending").Rows
            ' Each row is sent, then marked sent; if Send throws, this row and all later ones stay
            ' pending and the pass ends as ERROR.
            objSmtp.Send(New MailMessage(New MailAddress(strSMTPEmailAddress, strCompanyName), New MailAddress(drEmail("Email"))) With {.Subject = drEmail("Subject"), .Body = drEmail("Body")})
            RunProcedure(conn, "EmailQueue_Sent", drEmail("EmailQueueID"))
        Next
        Return "OK"
    End Function

    Public Sub AutoSMSGenerate()
        RunForEver("AutoSMSGenerate", 10000, Function(conn) RunProcedure(conn, "Alarm_SMSGenerate"))
    End Sub

    Public Sub AutoSMSSend()
        RunForEver("LastSMSSentDateTime", 10000, AddressOf AutoSMSSendPass)
    End Sub

    Private Function AutoSMSSendPass(ByVal conn As OleDbConnection) As String
        For Each drSMS As DataRow In ReadProcedure(conn, "SMSQueue_Pending").Rows
            ' The modem is opened and closed for each message, and the wait of intSMSDelay seconds
            ' follows every message, the last one included.
            Dim objGsm As New GsmCommMain(strCommunicationPort, intBaudRate, 10000)
            objGsm.Open()
            objGsm.SendMessage(New SmsSubmitPdu(drSMS("Message"), drSMS("MobileNo"), ""))
            objGsm.Close()
            RunProcedure(conn, "SMSQueue_Sent", drSMS("SMSQueueID"))
            Thread.Sleep(intSMSDelay * 1000)
        Next
        Return "OK"
    End Function

    'ErrorLog.xml beside the exe: one element per node under <ErrorLog>, replaced on each call
    Public Sub updateXmlFileErrorLog(ByVal strNodeName As String, ByVal strDateTime As String, ByVal strError As String, ByVal strStatus As String)
        ' Load, change and save all run under the one shared lock, so two threads never both load
        ' the old file and drop each other's element.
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
            ' All four attributes are set each time, so a later success clears Error.
            xmlNode.SetAttribute("Thread", intThreadIndex)
            xmlNode.SetAttribute("DateTime", strDateTime)
            xmlNode.SetAttribute("Error", strError)
            xmlNode.SetAttribute("Status", strStatus)
            xmlDoc.Save(strFileName)
        End SyncLock
    End Sub
End Class
