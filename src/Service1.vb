' Runs as a Windows service that, on start, waits ten seconds, test-opens the database and then
' launches long-running TalriBex.Worker methods, each on its own background thread. Each thread is
' stored in m_ThreadList at the same index that was passed to its Worker constructor. Email and
' SMS threads are added only when CheckEmail or CheckSMS find setup rows, which also load the
' shared SMTP and serial-port settings those workers use. If any start step throws, a single
' thread running CheckDatabaseConnection is started instead. OnStop waits briefly on the threads
' in slots 0 to 2 and aborts any of them still running.
Imports PDUConverter
Imports GSMCommunication
Imports System.Data.OleDb

Public Class Service1
    ''' <summary>
    ''' Slot index equals the Worker number, so slots 0 to 5 are always the fixed workers, and
    ''' optional workers follow in start order.
    ''' </summary>
    Public m_ThreadList As New ArrayList
    'Thread declaration
    Dim objThreadOPC() As System.Threading.Thread
    ''' <summary>
    ''' Scratch variable reused for every thread that is created; only m_ThreadList keeps the
    ''' references.
    ''' </summary>
    Dim objThreadComm As System.Threading.Thread

    'Database exchange variable
    Dim conn As OleDbConnection
    Dim strQuery As String
    Dim myCommand As OleDbCommand
    Dim MyDataAdapter As OleDbDataAdapter
    Dim MyDataSet As DataSet
    Dim myReader As OleDbDataReader
    Dim MyDataTable As DataTable

    'Temp database variable
    Dim connTemp As OleDbConnection
    Dim myTempCommand As OleDbCommand

    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            System.Threading.Thread.Sleep(10000)
            ' Opening and closing here only proves the connection string works; a failure jumps to
            ' the Catch block before any worker thread exists.
            conn = New OleDbConnection(strConnectionString)
            conn.Open()
            conn.Close()
            GetImportedFileReadPath()
            'Check activation type:  via digital received or auto key generate to activate if digital key is no used at all
            CheckActivationType(0)

            initiateTotalNoOfInstrumentCNT()

            objThreadComm = Nothing
            ' Add(Nothing) grows the list first, because assigning m_ThreadList(0) on a shorter
            ' list would throw an out-of-range exception.
            m_ThreadList.Add(Nothing)
            Dim objClass As New TalriBex.Worker(0)
            objThreadComm = New System.Threading.Thread(AddressOf objClass.UpdateCommunicationStatus)
            ' Background threads do not keep the process alive, so the service can end even if a
            ' worker loops forever.
            objThreadComm.IsBackground = True
            m_ThreadList(0) = objThreadComm
            objThreadComm.Start()


            objThreadComm = Nothing
            m_ThreadList.Add(Nothing)
            objClass = New TalriBex.Worker(1)
            objThreadComm = New System.Threading.Thread(AddressOf objClass.General)
            objThreadComm.IsBackground = True
            m_ThreadList(1) = objThreadComm
            objThreadComm.Start()

            objThreadComm = Nothing
            m_ThreadList.Add(Nothing)
            objClass = New TalriBex.Worker(2)
            objThreadComm = New System.Threading.Thread(AddressOf objClass.MovingFile)
            objThreadComm.IsBackground = True
            m_ThreadList(2) = objThreadComm
            objThreadComm.Start()


            objThreadComm = Nothing
            m_ThreadList.Add(Nothing)
            objClass = New TalriBex.Worker(3)
            objThreadComm = New System.Threading.Thread(AddressOf objClass.ImportFiles)
            objThreadComm.IsBackground = True
            m_ThreadList(3) = objThreadComm
            objThreadComm.Start()

            objThreadComm = Nothing
            m_ThreadList.Add(Nothing)
            objClass = New TalriBex.Worker(4)
            objThreadComm = New System.Threading.Thread(AddressOf objClass.ActivationCheck)
            objThreadComm.IsBackground = True
            m_ThreadList(4) = objThreadComm
            objThreadComm.Start()

            objThreadComm = Nothing
            m_ThreadList.Add(Nothing)
            objClass = New TalriBex.Worker(5)
            objThreadComm = New System.Threading.Thread(AddressOf objClass.ReadWriteValues)
            objThreadComm.IsBackground = True
            m_ThreadList(5) = objThreadComm
            objThreadComm.Start()

            ' curPos holds the last used slot. With email and SMS both enabled, email workers take
            ' slots 6, 7 and 8 and SMS workers take 9 and 10. With email disabled, the SMS workers
            ' take 6 and 7.
            Dim curPos As Integer = 5
            If CheckEmail() = True Then
                curPos = curPos + 1
                objThreadComm = Nothing
                m_ThreadList.Add(Nothing)
                objClass = New TalriBex.Worker(curPos)
                objThreadComm = New System.Threading.Thread(AddressOf objClass.AutoEmailGenerate)
                objThreadComm.IsBackground = True
                m_ThreadList(curPos) = objThreadComm
                objThreadComm.Start()

                curPos = curPos + 1
                objThreadComm = Nothing
                m_ThreadList.Add(Nothing)
                objClass = New TalriBex.Worker(curPos)
                objThreadComm = New System.Threading.Thread(AddressOf objClass.AutoSupervisorEmailGenerate)
                objThreadComm.IsBackground = True
                m_ThreadList(curPos) = objThreadComm
                objThreadComm.Start()

                curPos = curPos + 1
                objThreadComm = Nothing
                m_ThreadList.Add(Nothing)
                objClass = New TalriBex.Worker(curPos)
                objThreadComm = New System.Threading.Thread(AddressOf objClass.AutoEmailSend)
                objThreadComm.IsBackground = True
                m_ThreadList(curPos) = objThreadComm
                objThreadComm.Start()
            Else
                ' objClass is Worker(5) at this point, so that instance records the disabled email
                ' status.
                objClass.updateXmlFileErrorLog("LastEmailSentDateTime", "", "", "DISABLED")
            End If

            If CheckSMS() = True Then
                curPos = curPos + 1
                objThreadComm = Nothing
                m_ThreadList.Add(Nothing)
                objClass = New TalriBex.Worker(curPos)
                objThreadComm = New System.Threading.Thread(AddressOf objClass.AutoSMSGenerate)
                objThreadComm.IsBackground = True
                m_ThreadList(curPos) = objThreadComm
                objThreadComm.Start()

                curPos = curPos + 1
                objThreadComm = Nothing
                m_ThreadList.Add(Nothing)
                objClass = New TalriBex.Worker(curPos)
                objThreadComm = New System.Threading.Thread(AddressOf objClass.AutoSMSSend)
                objThreadComm.IsBackground = True
                m_ThreadList(curPos) = objThreadComm
                objThreadComm.Start()
            Else
                ' objClass is Worker(8) if the email threads were started, otherwise Worker(5).
                objClass.updateXmlFileErrorLog("LastSMSSentDateTime", "", "", "DISABLED")
            End If

        Catch ex As Exception
            ' If the failure came after some workers started, the list already has entries. The
            ' appended slot stays empty, and slot 0 is overwritten with this thread.
            objThreadComm = Nothing
            m_ThreadList.Add(Nothing)
            Dim objClass As New TalriBex.Worker(0)
            ' This Worker is the only one given a reference to the service instance.
            objClass.objService = Me
            objThreadComm = New System.Threading.Thread(AddressOf objClass.CheckDatabaseConnection)
            objThreadComm.IsBackground = True
            m_ThreadList(0) = objThreadComm
            objThreadComm.Start()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True if the stored procedure returns at least one row. Each row overwrites the
    ''' shared SMTP settings, so the last row's values win. Any exception, such as a failed
    ''' conversion or decryption, returns False.
    ''' </summary>
    Public Function CheckEmail() As Boolean
        CheckEmail = False
        Dim conn As OleDbConnection
        Try
            Dim myCommand
            Dim myReader As OleDbDataReader

            conn = New OleDbConnection(strConnectionString)
            conn.Open()
            myCommand = New OleDbCommand("Execute ApplicationSetup_EmailCheck", conn)
            myCommand.CommandType = CommandType.Text
            myReader = myCommand.ExecuteReader
            While (myReader.Read())
                CheckEmail = True
                strSMTPAuthentication = myReader.Item("SMTPAuthentication")
                strSMTPSSL = myReader.Item("SMTPEmailSSL")
                strCompanyName = myReader.Item("CompanyName")
                strSMTPEmailAddress = myReader.Item("SMTPEmail")
                strSMTPAddress = myReader.Item("SMTPAddress")
                strSMTPUserName = myReader.Item("SMTPUserName")
                ' The password is stored encrypted and is decrypted by clsCryptography before it
                ' is kept in memory.
                strSMTPPassword = clsCryptography.Decrypt(myReader.Item("SMTPPassword"))
                intEmailPort = myReader.Item("SMTPEmailPort")
            End While

            myReader.Close()
        Catch ex As Exception
            CheckEmail = False
            conn.Close()
        Finally
            ' Finally closes the connection whether the read succeeded or not.
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works like CheckEmail but loads serial-port and SMS settings for the SMS workers. It returns
    ''' True only when ApplicationSetup_SMSCheck yields a row and the whole read completes without
    ''' an exception.
    ''' </summary>
    Public Function CheckSMS() As Boolean
        CheckSMS = False
        Dim conn As OleDbConnection
        Try
            Dim myCommand
            Dim myReader As OleDbDataReader

            conn = New OleDbConnection(strConnectionString)
            conn.Open()
            myCommand = New OleDbCommand("Execute ApplicationSetup_SMSCheck", conn)
            myCommand.CommandType = CommandType.Text
            myReader = myCommand.ExecuteReader
            While (myReader.Read())
                CheckSMS = True
                strCommunicationPort = myReader.Item("CommunicationPort")
                strParity = myReader.Item("Parity")
                intBaudRate = myReader.Item("BaudRate")
                intDataBits = myReader.Item("DataBits")
                intStopBits = myReader.Item("StopBits")
                strSMSOption = myReader.Item("SMSOption")
                intSMSDelay = myReader.Item("SMSDelay")
            End While

            myReader.Close()
        Catch ex As Exception
            CheckSMS = False
            conn.Close()
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Only slots 0, 1 and 2 are handled. Each Join waits up to 100 ms, and any thread still
    ''' running after that is aborted.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Try
            ' Any exception raised while joining or aborting is swallowed by the empty Catch, so
            ' OnStop returns normally.
            If Not m_ThreadList Is Nothing Then
                If Not m_ThreadList(0).Join(100) Then
                    m_ThreadList(0).Abort()
                End If

                If Not m_ThreadList(1).Join(100) Then
                    m_ThreadList(1).Abort()
                End If

                If Not m_ThreadList(2).Join(100) Then
                    m_ThreadList(2).Abort()
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

End Class
