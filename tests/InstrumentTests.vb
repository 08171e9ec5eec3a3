Public Class InstrumentTests
    Inherits DatabaseTest

    'One device stand-in on 127.0.0.1 for all tests; nothing listens on 127.0.0.2
    Shared Sub New()
        Dim objThread As New Thread(Sub() ModbusDevice.Program.Listen("127.0.0.1"))
        objThread.IsBackground = True
        objThread.Start()
        Thread.Sleep(500)
    End Sub

    Private Function AddInstrument(ByVal strIPAddress As String) As Integer
        Return Sql("INSERT INTO Instrument (InstrumentName, IPAddress, DeviceID) VALUES (@p0, @p0, @p1); SELECT LAST_INSERT_ID()", strIPAddress, 1)
    End Function

    Private Function AddParameter(ByVal intInstrumentID As Integer, ByVal intAddress As Integer, ByVal objWriteValue As Object) As Integer
        Return Sql("INSERT INTO Parameter (InstrumentID, ParameterName, Address, LowLimit, HighLimit, WriteValue) VALUES (@p0, @p1, @p1, @p2, @p3, @p4); SELECT LAST_INSERT_ID()", intInstrumentID, intAddress, 0, 100, objWriteValue)
    End Function

    <Fact>
    Public Sub CommunicationStatusIsOnlineOnlyWhereADeviceAnswers()
        Dim intOnline As Integer = AddInstrument("127.0.0.1")
        Dim intOffline As Integer = AddInstrument("127.0.0.2")
        initiateTotalNoOfInstrumentCNT()
        Assert.Equal(2, intTotalNoOfInstrumentCNT)
        Assert.Equal("OK", RunPass(AddressOf New Worker(0).UpdateCommunicationStatus, "UpdateCommunicationStatus").GetAttribute("Status"))
        Assert.Equal("ONLINE", Sql("SELECT CommunicationStatus FROM Instrument WHERE InstrumentID = @p0", intOnline))
        Assert.Equal("OFFLINE", Sql("SELECT CommunicationStatus FROM Instrument WHERE InstrumentID = @p0", intOffline))
    End Sub

    <Fact>
    Public Sub ReadWriteValuesStoresValuesAndWritesPendingOnesOnlyWhenActivated()
        ModbusDevice.Program.arrRegisters(10) = -12
        ModbusDevice.Program.arrRegisters(11) = 0
        Dim intInstrumentID As Integer = AddInstrument("127.0.0.1")
        Dim intRead As Integer = AddParameter(intInstrumentID, 11, DBNull.Value)
        Dim intWrite As Integer = AddParameter(intInstrumentID, 12, 345)
        initiateTotalNoOfInstrumentCNT()

        Assert.Equal("NOT ACTIVATED", RunPass(AddressOf New Worker(5).ReadWriteValues, "ReadWriteValues").GetAttribute("Status"))
        Assert.Equal(0L, Sql("SELECT COUNT(*) FROM ParameterValue"))
        Assert.Equal(0, ModbusDevice.Program.arrRegisters(11))

        blnActivated = True
        Assert.Equal("OK", RunPass(AddressOf New Worker(5).ReadWriteValues, "ReadWriteValues").GetAttribute("Status"))
        Assert.Equal(-12.0, Sql("SELECT Value FROM Parameter WHERE ParameterID = @p0", intRead))
        Assert.Equal(345, ModbusDevice.Program.arrRegisters(11))
        Assert.Equal(345.0, Sql("SELECT Value FROM ParameterValue WHERE ParameterID = @p0", intWrite))
        Assert.Equal(DBNull.Value, Sql("SELECT WriteValue FROM Parameter WHERE ParameterID = @p0", intWrite))
    End Sub

    <Fact>
    Public Sub AlarmIsRaisedOnceWhileUnacknowledged()
        Dim intParameterID As Integer = AddParameter(AddInstrument("127.0.0.1"), 1, DBNull.Value)
        Sql("UPDATE Parameter SET Value = @p0", 50)
        RunPass(AddressOf New Worker(1).General, "General")
        Assert.Equal(0L, Sql("SELECT COUNT(*) FROM Alarm"))
        Sql("UPDATE Parameter SET Value = @p0", 101)
        RunPass(AddressOf New Worker(1).General, "General")
        RunPass(AddressOf New Worker(1).General, "General")
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM Alarm WHERE ParameterID = @p0", intParameterID))
        Sql("UPDATE Alarm SET Acknowledged = @p0", "Y")
        RunPass(AddressOf New Worker(1).General, "General")
        Assert.Equal(2L, Sql("SELECT COUNT(*) FROM Alarm"))
    End Sub

    <Fact>
    Public Sub ModbusClientWritesAndReadsSignedRegisters()
        Dim objModBus As New clsModBusTCPIP
        Assert.True(objModBus.InitializeConnection("127.0.0.1"))
        Assert.True(objModBus.WriteRegister(1, 21, 1, New Byte() {&H80, &H0}))
        Assert.Equal({-32768L}, objModBus.ReadRegister(1, 21, 1))
        Assert.True(blnReadResponse)
        Assert.True(objModBus.WriteRegister(1, 21, 1, New Byte() {&H1, &H2}))
        Assert.Equal(New Byte() {&H1, &H2}, objModBus.ReadRegister_bak(1, 21, 1).Skip(9).ToArray())
        objModBus.socServer.Close()
    End Sub
End Class
