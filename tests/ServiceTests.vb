Public Class ServiceTests
    Inherits DatabaseTest

    <Fact>
    Public Sub StartRunsWorkersAndSMSTakesSlotsAfterDisabledEmail()
        Sql("UPDATE ApplicationSetup SET SMSEnabled = @p0", "Y")
        Dim objService As New TestService
        Try
            objService.StartService()
            Dim arrNodes() As String = {"UpdateCommunicationStatus", "General", "MovingFile", "ImportFiles", "ActivationCheck", "ReadWriteValues", "AutoSMSGenerate"}
            For i As Integer = 0 To arrNodes.Length - 1
                Assert.Equal(i.ToString, WaitForNode(arrNodes(i)).GetAttribute("Thread"))
            Next
            Assert.Equal("NOT ACTIVATED", WaitForNode("ActivationCheck").GetAttribute("Status"))
            Assert.Equal("DISABLED", WaitForNode("LastEmailSentDateTime").GetAttribute("Status"))
            Assert.Equal("7", WaitForNode("LastSMSSentDateTime").GetAttribute("Thread"))
        Finally
            objService.EndAllWorkers()
        End Try
    End Sub

    <Fact>
    Public Sub ReconnectRunsStartOnceDatabaseAnswers()
        Dim strGood As String = strConnectionString
        Dim objService As New TestService
        Try
            strConnectionString = strGood & ";Port=3399"
            objService.StartService()
            Assert.Equal("NOT CONNECTED", WaitForNode("CheckDatabaseConnection").GetAttribute("Status"))
            strConnectionString = strGood
            Assert.Equal("CONNECTED", WaitForNode("ReadWriteValues", 90).ParentNode.Item("CheckDatabaseConnection").GetAttribute("Status"))
            Assert.Equal("DISABLED", WaitForNode("LastSMSSentDateTime").GetAttribute("Status"))
        Finally
            strConnectionString = strGood
            objService.EndAllWorkers()
        End Try
    End Sub

    <Fact>
    Public Sub StopEndsTheFirstThreeWorkers()
        Dim objService As New TestService
        Try
            objService.StartService()
            objService.StopService()
            For i As Integer = 0 To 2
                Assert.True(CType(objService.m_ThreadList(i), Thread).Join(5000))
            Next
            Assert.True(CType(objService.m_ThreadList(3), Thread).IsAlive)
        Finally
            objService.EndAllWorkers()
        End Try
    End Sub

    <Fact>
    Public Sub SettingsAreFilledOnlyWhenEnabled()
        Dim objService As New TestService
        Assert.False(objService.CheckEmail())
        Assert.False(objService.CheckSMS())
        Sql("UPDATE ApplicationSetup SET EmailEnabled = @p0, SMSEnabled = @p0, SMTPPassword = @p1, SMTPUserName = @p2, CommunicationPort = @p3, BaudRate = @p4", "Y", clsCryptography.Encrypt("secret"), "mailer", "/tmp/modem", 19200)
        Assert.True(objService.CheckEmail())
        Assert.Equal("secret", strSMTPPassword)
        Assert.Equal("mailer", strSMTPUserName)
        Assert.True(objService.CheckSMS())
        Assert.Equal("/tmp/modem", strCommunicationPort)
        Assert.Equal(19200, intBaudRate)
    End Sub

    <Fact>
    Public Sub LicenceStoresRequestKeyAndRefusesWrongKeys()
        CheckActivationType(0)
        Assert.Equal(clsCryptography.Encrypt(Environment.MachineName), Sql("SELECT ActivationRequestKey FROM ApplicationSetup"))
        Assert.False(blnActivated)
        Sql("UPDATE ApplicationSetup SET ActivationKey = @p0", clsCryptography.Encrypt("another machine"))
        CheckActivationType(0)
        Assert.False(blnActivated)
        'A key that does not decrypt, before any request key exists
        Sql("UPDATE ApplicationSetup SET ActivationKey = @p0, ActivationRequestKey = NULL", "not a key")
        CheckActivationType(1)
        Assert.False(blnActivated)
        Assert.Equal("NOT ACTIVATED", RunPass(AddressOf New Worker(4).ActivationCheck, "ActivationCheck").GetAttribute("Status"))
    End Sub

    <Fact>
    Public Sub StatusLogKeepsOneElementPerNodeAcrossThreads()
        Dim arrThreads(19) As Thread
        For i As Integer = 0 To 19
            Dim objWorker As New Worker(i)
            Dim strNode As String = "Node" & i
            arrThreads(i) = New Thread(Sub() objWorker.updateXmlFileErrorLog(strNode, "first", "", "OK"))
            arrThreads(i).Start()
        Next
        For Each objThread As Thread In arrThreads
            objThread.Join()
        Next
        Call New Worker(3).updateXmlFileErrorLog("Node5", "2026-01-02 03:04:05", "lost", "ERROR")
        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(strLogFile)
        Assert.Equal(20, xmlDoc.DocumentElement.ChildNodes.Count)
        Dim xmlNode As XmlElement = xmlDoc.DocumentElement.Item("Node5")
        Assert.Equal({"3", "2026-01-02 03:04:05", "lost", "ERROR"}, {xmlNode.GetAttribute("Thread"), xmlNode.GetAttribute("DateTime"), xmlNode.GetAttribute("Error"), xmlNode.GetAttribute("Status")})
    End Sub

    <Fact>
    Public Sub CryptographyRoundTrips()
        Dim strEncrypted As String = clsCryptography.Encrypt("pass word")
        Assert.NotEqual("pass word", strEncrypted)
        Assert.Equal("pass word", clsCryptography.Decrypt(strEncrypted))
        Assert.Equal("", clsCryptography.Decrypt("0"))
    End Sub
End Class
