Public Class InstrumentTests
    Inherits DatabaseTest

    'One device stand-in on 127.0.0.1 for all tests; nothing listens on 127.0.0.2
    Shared Sub New()
        Dim objThread As New Thread(Sub() ModbusDevice.Program.Listen("127.0.0.1"))
        objThread.IsBackground = True
        objThread.Start()
        ' Gives the listener time to bind before any test connects.
        Thread.Sleep(500)
    End Sub

    Private Function AddParameter(ByVal intInstrumentID As Integer, ByVal intAddress As Integer, ByVal objWriteValue As Object) As Integer
        ' Sql returns LAST_INSERT_ID, so this gives the new ParameterID; the address doubles as
        ' the name, and the limits are 0 to 100.
        Return Sql("INSERT INTO Parameter (InstrumentID, ParameterName, Address, LowLimit, HighLimit, WriteValue) VALUES (@p0, @p1, @p1, @p2, @p3, @p4)", intInstrumentID, intAddress, 0, 100, objWriteValue)
    End Function

    <Fact>
    Public Sub CommunicationStatusIsOnlineOnlyWhereADeviceAnswers()
        Sql("INSERT INTO Instrument (InstrumentName, IPAddress) VALUES (@p0, @p0), (@p1, @p1)", "127.0.0.1", "127.0.0.2")
        initiateTotalNoOfInstrumentCNT()
        RunPass(AddressOf New Worker(0).UpdateCommunicationStatus, "UpdateCommunicationStatus")
        Assert.Equal("127.0.0.1 ONLINE,127.0.0.2 OFFLINE", Sql("SELECT GROUP_CONCAT(IPAddress, ' ', CommunicationStatus ORDER BY IPAddress) FROM Instrument"))
    End Sub

    <Fact>
    Public Sub ReadWriteValuesStoresSignedValuesAndWritesPendingOnesOnlyWhenActivated()
        ' Parameter addresses 11 and 12 are expected at indices 10 and 11, one below; -32768
        ' checks that the stored reading stays signed.
        ModbusDevice.Program.arrRegisters(10) = -32768
        ModbusDevice.Program.arrRegisters(11) = 0
        Dim intInstrumentID As Integer = Sql("INSERT INTO Instrument (InstrumentName, IPAddress, DeviceID) VALUES (@p0, @p0, @p1)", "127.0.0.1", 2)
        Dim intRead As Integer = AddParameter(intInstrumentID, 11, DBNull.Value)
        Dim intWrite As Integer = AddParameter(intInstrumentID, 12, 345)
        ' Address 40001 is past the listener's 1000 registers, so the write and the read both get
        ' exception 2: its WriteValue stays 7, and only two readings are stored.
        AddParameter(intInstrumentID, 40001, 7)
        initiateTotalNoOfInstrumentCNT()
        Assert.Equal("NOT ACTIVATED", RunPass(AddressOf New Worker(5).ReadWriteValues, "ReadWriteValues").GetAttribute("Status"))
        Assert.Equal(0L, Sql("SELECT COUNT(*) FROM ParameterValue"))
        Assert.Equal(0, ModbusDevice.Program.arrRegisters(11))

        ' Set directly rather than through a stored key.
        blnActivated = True
        Assert.Equal("OK", RunPass(AddressOf New Worker(5).ReadWriteValues, "ReadWriteValues").GetAttribute("Status"))
        Assert.Equal(-32768.0, Sql("SELECT Value FROM Parameter WHERE ParameterID = @p0", intRead))
        Assert.Equal(345, ModbusDevice.Program.arrRegisters(11))
        Assert.Equal("345 ", Sql("SELECT CONCAT(v.Value, ' ', IFNULL(WriteValue, '')) FROM ParameterValue v JOIN Parameter USING (ParameterID) WHERE ParameterID = @p0", intWrite))
        Assert.Equal("7 2", Sql("SELECT CONCAT(WriteValue, ' ', (SELECT COUNT(*) FROM ParameterValue)) FROM Parameter WHERE Address = @p0", 40001))
    End Sub

    <Fact>
    Public Sub AlarmIsRaisedOnceWhileUnacknowledged()
        AddParameter(0, 1, DBNull.Value)
        ' 50 is within the limits, and 101 twice in a row above them must give one alarm; after it
        ' is acknowledged, a further pass raises a second one.
        For Each intValue As Integer In {50, 101, 101}
            Sql("UPDATE Parameter SET Value = @p0", intValue)
            RunPass(AddressOf New Worker(1).General, "General")
        Next
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM Alarm"))
        Sql("UPDATE Alarm SET Acknowledged = @p0", "Y")
        RunPass(AddressOf New Worker(1).General, "General")
        Assert.Equal(2L, Sql("SELECT COUNT(*) FROM Alarm"))
    End Sub
End Class
