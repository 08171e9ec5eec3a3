''' <summary>
''' Tests the service's start, reconnect and stop through TestService, the settings and licence
''' checks of Service1 and modGlobal, and the shared status log written from many threads.
''' </summary>
Public Class ServiceTests
    Inherits DatabaseTest

    <Fact>
    Public Sub StartRunsWorkersInTheirSlotsAndStopEndsTheFirstThree()
        Sql("UPDATE ApplicationSetup SET SMSEnabled = @p0", "Y")
        Dim objService As New TestService
        Try
            objService.StartService()
            ' The index of each name here is the Thread attribute expected, that is, the worker's
            ' slot in m_ThreadList.
            Dim arrNodes() As String = {"UpdateCommunicationStatus", "General", "MovingFile", "ImportFiles", "ActivationCheck", "ReadWriteValues", "AutoSMSGenerate", "LastSMSSentDateTime"}
            For i As Integer = 0 To arrNodes.Length - 1
                Assert.Equal(i.ToString, WaitForNode(arrNodes(i)).GetAttribute("Thread"))
            Next
            Assert.Equal("NOT ACTIVATED", WaitForNode("ActivationCheck").GetAttribute("Status"))
            ' Email is disabled by the base setup, and its node reports DISABLED.
            Assert.Equal("DISABLED", WaitForNode("LastEmailSentDateTime").GetAttribute("Status"))
            objService.StopService()
            For i As Integer = 0 To 3
                ' Slots 0 to 2 must end within two seconds of the stop, and slot 3 must still be
                ' running.
                Assert.Equal(i = 3, Not CType(objService.m_ThreadList(i), Thread).Join(2000))
            Next
        Finally
            objService.EndAllWorkers()
        End Try
    End Sub

    <Fact>
    Public Sub ReconnectRunsTheStartAgainOnceTheDatabaseAnswers()
        Dim strGood As String = strConnectionString
        Dim objService As New TestService
        Try
            ' Nothing answers on port 3399, so the start cannot connect and goes into the
            ' reconnect loop.
            strConnectionString = strGood & ";Port=3399"
            objService.StartService()
            Assert.Equal("NOT CONNECTED", WaitForNode("CheckDatabaseConnection").GetAttribute("Status"))
            strConnectionString = strGood
            ' ReadWriteValues appears only once the start has run again, and by then the reconnect
            ' node must say CONNECTED.
            Assert.Equal("CONNECTED", WaitForNode("ReadWriteValues").ParentNode.Item("CheckDatabaseConnection").GetAttribute("Status"))
        Finally
            strConnectionString = strGood
            objService.EndAllWorkers()
        End Try
    End Sub

    <Fact>
    Public Sub SettingsAreFilledOnlyWhenEnabled()
        Dim objService As New Service1
        Assert.False(objService.CheckEmail() Or objService.CheckSMS())
        Sql("UPDATE ApplicationSetup SET EmailEnabled = @p0, SMSEnabled = @p0, SMTPPassword = @p1, BaudRate = @p2", "Y", clsCryptography.Encrypt("secret"), 19200)
        Assert.True(objService.CheckEmail() And objService.CheckSMS())
        Assert.Equal({"secret", "19200"}, {strSMTPPassword, intBaudRate.ToString})
    End Sub

    <Fact>
    Public Sub LicenceStoresTheRequestKeyAndRefusesWrongKeys()
        CheckActivationType(0)
        Assert.Equal(clsCryptography.Encrypt(Environment.MachineName), Sql("SELECT ActivationRequestKey FROM ApplicationSetup"))
        Assert.False(blnActivated)
        For Each strKey As String In {clsCryptography.Encrypt("another machine"), "not a key"}
            ' The request key is cleared each time, so type 0 stores a fresh one while a wrong or
            ' unreadable activation key is in place.
            Sql("UPDATE ApplicationSetup SET ActivationKey = @p0, ActivationRequestKey = NULL", strKey)
            CheckActivationType(0)
            Assert.False(blnActivated)
        Next
    End Sub

    <Fact>
    Public Sub StatusLogKeepsOneElementPerNodeAcrossThreads()
        ' Twenty threads write ten node names, two writes each; without the shared lock, a rewrite
        ' could drop another thread's element.
        Dim arrThreads() As Thread = Enumerable.Range(0, 20).Select(Function(i) New Thread(Sub() Call New Worker(i).updateXmlFileErrorLog("Node" & i Mod 10, "", "", "OK"))).ToArray()
        Array.ForEach(arrThreads, Sub(objThread) objThread.Start())
        Array.ForEach(arrThreads, Sub(objThread) objThread.Join())
        Call New Worker(3).updateXmlFileErrorLog("Node5", "2026-01-02 03:04:05", "lost", "ERROR")
        Dim xmlNode As XmlElement = WaitForNode("Node5")
        Assert.Equal(10, xmlNode.ParentNode.ChildNodes.Count)
        ' The last write replaces all four attributes, in the order Thread, DateTime, Error,
        ' Status.
        Assert.Equal("3 2026-01-02 03:04:05 lost ERROR", String.Join(" ", xmlNode.Attributes.Cast(Of XmlAttribute).Select(Function(objAttribute) objAttribute.Value)))
    End Sub
End Class
