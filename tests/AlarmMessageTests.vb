''' <summary>
''' Drives the alarm notification passes against the database, one Worker pass per RunPass, and
''' checks the email and SMS queues and the messages sent. After the base class has emptied the
''' tables, the constructor adds an alarm with value 12 on a parameter with limits 1 to 10, and
''' three users. The second test fills the settings through Service1 and sends through a local SMTP
''' debugging server and through GsmCommMain, which here appends each message to the file named as
''' its port.
''' </summary>
Public Class AlarmMessageTests
    Inherits DatabaseTest

    'An alarm of Tank Level; an operator, a supervisor without mobile number, a user with neither address
    Public Sub New()
        Sql("INSERT INTO Instrument (InstrumentID, InstrumentName) VALUES (@p0, @p1)", 1, "Tank")
        ' @p0 serves as the parameter ID, the instrument ID and LowLimit, so the limits are 1 to
        ' 10.
        Sql("INSERT INTO Parameter (ParameterID, InstrumentID, ParameterName, LowLimit, HighLimit) VALUES (@p0, @p0, @p1, @p0, @p2)", 1, "Level", 10)
        Sql("INSERT INTO Alarm (ParameterID, Value, AlarmDateTime) VALUES (@p0, @p1, NOW())", 1, 12)
        Sql("INSERT INTO Users (UserName, Email, MobileNo, IsSupervisor) VALUES (@p0, @p1, @p2, @p3), (@p4, @p5, @p6, @p7), (@p6, @p6, @p6, @p3)", "op", "op@localhost", "+100", "N", "boss", "boss@localhost", "", "Y")
    End Sub

    <Fact>
    Public Sub NewAlarmQueuesEmailAndSMSPerUserAndSupervisorEmailAfterDelay()
        RunPass(AddressOf New Worker(6).AutoEmailGenerate, "AutoEmailGenerate")
        ' A second pass must add nothing: the count below stays at 2, for op and boss, with no
        ' mail for the user without an address and no supervisor mail before the delay.
        RunPass(AddressOf New Worker(6).AutoEmailGenerate, "AutoEmailGenerate")
        RunPass(AddressOf New Worker(7).AutoSupervisorEmailGenerate, "AutoSupervisorEmailGenerate")
        Assert.Equal(2L, Sql("SELECT COUNT(*) FROM EmailQueue WHERE Body LIKE @p0", "My Company alarm: Tank Level = 12 outside 1 to 10 at 2%"))
        ' Moves the alarm 31 minutes back, past the supervisor delay.
        Sql("UPDATE Alarm SET AlarmDateTime = NOW() - INTERVAL @p0 MINUTE", 31)
        RunPass(AddressOf New Worker(7).AutoSupervisorEmailGenerate, "AutoSupervisorEmailGenerate")
        Assert.Equal("boss@localhost", Sql("SELECT Email FROM EmailQueue WHERE Subject LIKE @p0", "Unacknowledged%"))
        RunPass(AddressOf New Worker(9).AutoSMSGenerate, "AutoSMSGenerate")
        Assert.Equal("+100", Sql("SELECT GROUP_CONCAT(MobileNo) FROM SMSQueue"))
    End Sub

    <Fact>
    Public Sub QueuedEmailAndSMSAreSentAndMarked()
        Dim strModem As String = Path.GetTempFileName()
        Sql("UPDATE ApplicationSetup SET EmailEnabled = @p0, SMSEnabled = @p0, SMTPEmailPort = @p1, CommunicationPort = @p2, SMSDelay = @p3", "Y", 2526, strModem, 0)
        Sql("INSERT INTO EmailQueue (Email, Subject, Body) VALUES (@p0, @p1, @p1)", "op@localhost", "level high")
        Sql("INSERT INTO SMSQueue (MobileNo, Message) VALUES (@p0, @p1)", "+100", "level high")
        Dim objService As New Service1
        Assert.True(objService.CheckEmail() And objService.CheckSMS())
        ' No SMTP server listens yet, so the first send pass ends as ERROR and the mail stays
        ' queued.
        Assert.Equal("ERROR", RunPass(AddressOf New Worker(8).AutoEmailSend, "LastEmailSentDateTime").GetAttribute("Status"))
        Dim objSmtp As Process = Process.Start(New ProcessStartInfo("python3", "-u -m smtpd -n -c DebuggingServer 127.0.0.1:2526") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Thread.Sleep(1500)
        RunPass(AddressOf New Worker(8).AutoEmailSend, "LastEmailSentDateTime")
        objSmtp.Kill()
        Assert.Contains("From: ""My Company"" <alarms@localhost>", objSmtp.StandardOutput.ReadToEnd())
        RunPass(AddressOf New Worker(10).AutoSMSSend, "LastSMSSentDateTime")
        Assert.Equal("+100 level high" & vbLf, File.ReadAllText(strModem))
        Assert.Equal("0 0", Sql("SELECT CONCAT((SELECT COUNT(*) FROM EmailQueue WHERE SentDateTime IS NULL), ' ', COUNT(*)) FROM SMSQueue WHERE SentDateTime IS NULL"))
    End Sub
End Class
