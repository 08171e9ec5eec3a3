-- TalriBex database: tables and procedures (MariaDB dialect), with the one ApplicationSetup row.
DROP TABLE IF EXISTS ApplicationSetup, Instrument, Parameter, ParameterValue, Alarm, Users, EmailQueue, SMSQueue;
CREATE TABLE ApplicationSetup (
  CompanyName TEXT,
  EmailEnabled CHAR(1),
  SMTPAddress TEXT,
  SMTPEmailPort INT,
  SMTPEmail TEXT,
  SMTPUserName TEXT,
  SMTPPassword TEXT,
  SMTPAuthentication CHAR(1),
  SMTPEmailSSL CHAR(1),
  SupervisorEmailDelay INT,
  SMSEnabled CHAR(1),
  CommunicationPort TEXT,
  BaudRate INT,
  Parity TEXT,
  DataBits INT,
  StopBits INT,
  SMSOption TEXT,
  SMSDelay INT,
  ImportedFileReadPath TEXT,
  ActivationKey TEXT,
  ActivationRequestKey TEXT
);
INSERT INTO ApplicationSetup VALUES ('My Company', 'N', '127.0.0.1', 2525, 'alarms@localhost', '', '0', 'N', 'N', 30,
  'N', '/tmp/talribex-modem.txt', 9600, 'None', 8, 1, 'PDU', 5, '/tmp/talribex-import', NULL, NULL);

CREATE TABLE Instrument (
  InstrumentID INT AUTO_INCREMENT PRIMARY KEY,
  InstrumentName TEXT,
  IPAddress TEXT,
  DeviceID INT DEFAULT 1,
  CommunicationStatus TEXT,
  LastCommunicationDateTime DATETIME
);

CREATE TABLE Parameter (
  ParameterID INT AUTO_INCREMENT PRIMARY KEY,
  InstrumentID INT,
  ParameterName TEXT,
  Address INT,
  LowLimit DOUBLE,
  HighLimit DOUBLE,
  Value DOUBLE,
  ValueDateTime DATETIME,
  WriteValue INT
);

CREATE TABLE ParameterValue (
  ParameterValueID INT AUTO_INCREMENT PRIMARY KEY,
  ParameterID INT,
  Value DOUBLE,
  ValueDateTime DATETIME
);

CREATE TABLE Alarm (
  AlarmID INT AUTO_INCREMENT PRIMARY KEY,
  ParameterID INT,
  Value DOUBLE,
  AlarmDateTime DATETIME,
  Acknowledged CHAR(1) DEFAULT 'N',
  EmailGenerated CHAR(1) DEFAULT 'N',
  SupervisorEmailGenerated CHAR(1) DEFAULT 'N',
  SMSGenerated CHAR(1) DEFAULT 'N'
);

CREATE TABLE Users (
  UserID INT AUTO_INCREMENT PRIMARY KEY,
  UserName TEXT,
  Email TEXT DEFAULT '',
  MobileNo TEXT DEFAULT '',
  IsSupervisor CHAR(1) DEFAULT 'N'
);

CREATE TABLE EmailQueue (
  EmailQueueID INT AUTO_INCREMENT PRIMARY KEY,
  Email TEXT,
  Subject TEXT,
  Body TEXT,
  SentDateTime DATETIME
);

CREATE TABLE SMSQueue (
  SMSQueueID INT AUTO_INCREMENT PRIMARY KEY,
  MobileNo TEXT,
  Message TEXT,
  SentDateTime DATETIME
);

-- The texts of an alarm's email and SMS
CREATE OR REPLACE VIEW AlarmMessage AS
  SELECT a.*, CONCAT(s.CompanyName, ' alarm: ', i.InstrumentName, ' ', p.ParameterName, ' = ', a.Value,
      ' outside ', p.LowLimit, ' to ', p.HighLimit, ' at ', a.AlarmDateTime) AS Message
  FROM Alarm a JOIN Parameter p ON p.ParameterID = a.ParameterID
    JOIN Instrument i ON i.InstrumentID = p.InstrumentID CROSS JOIN ApplicationSetup s;

DELIMITER //
CREATE OR REPLACE PROCEDURE ApplicationSetup_EmailCheck()
  SELECT CompanyName, SMTPAddress, SMTPEmailPort, SMTPEmail, SMTPUserName, SMTPPassword, SMTPAuthentication, SMTPEmailSSL
  FROM ApplicationSetup WHERE EmailEnabled = 'Y' //
CREATE OR REPLACE PROCEDURE ApplicationSetup_SMSCheck()
  SELECT CommunicationPort, BaudRate, Parity, DataBits, StopBits, SMSOption, SMSDelay
  FROM ApplicationSetup WHERE SMSEnabled = 'Y' //
CREATE OR REPLACE PROCEDURE ApplicationSetup_ImportedFilePath()
  SELECT ImportedFileReadPath FROM ApplicationSetup //
CREATE OR REPLACE PROCEDURE ApplicationSetup_ActivationCheck()
  SELECT ActivationKey, ActivationRequestKey FROM ApplicationSetup //
CREATE OR REPLACE PROCEDURE ApplicationSetup_UpdateActivationRequestKey(IN pActivationRequestKey VARCHAR(200))
  UPDATE ApplicationSetup SET ActivationRequestKey = pActivationRequestKey //
CREATE OR REPLACE PROCEDURE Instrument_List()
  SELECT InstrumentID, InstrumentName, IPAddress, DeviceID FROM Instrument ORDER BY InstrumentID //
CREATE OR REPLACE PROCEDURE Instrument_UpdateCommunicationStatus(IN pInstrumentID INT, IN pCommunicationStatus VARCHAR(10))
  UPDATE Instrument SET CommunicationStatus = pCommunicationStatus,
    LastCommunicationDateTime = IF(pCommunicationStatus = 'ONLINE', NOW(), LastCommunicationDateTime)
  WHERE InstrumentID = pInstrumentID //
CREATE OR REPLACE PROCEDURE Parameter_List(IN pInstrumentID INT)
  SELECT ParameterID, Address, WriteValue FROM Parameter WHERE InstrumentID = pInstrumentID ORDER BY ParameterID //
CREATE OR REPLACE PROCEDURE Parameter_WriteDone(IN pParameterID INT)
  UPDATE Parameter SET WriteValue = NULL WHERE ParameterID = pParameterID //
CREATE OR REPLACE PROCEDURE ParameterValue_Insert(IN pParameterID INT, IN pValue DOUBLE, IN pValueDateTime DATETIME)
BEGIN
  INSERT INTO ParameterValue (ParameterID, Value, ValueDateTime) VALUES (pParameterID, pValue, pValueDateTime);
  UPDATE Parameter SET Value = pValue, ValueDateTime = pValueDateTime WHERE ParameterID = pParameterID;
END //
-- An alarm for each value outside its limits, unless the parameter has one not yet acknowledged
CREATE OR REPLACE PROCEDURE Alarm_Generate()
  INSERT INTO Alarm (ParameterID, Value, AlarmDateTime)
  SELECT p.ParameterID, p.Value, NOW() FROM Parameter p
  WHERE (p.Value < p.LowLimit OR p.Value > p.HighLimit)
    AND NOT EXISTS (SELECT 1 FROM Alarm a WHERE a.ParameterID = p.ParameterID AND a.Acknowledged = 'N') //
-- Each generator marks the alarms it takes ('P'), queues their texts, then marks them done
CREATE OR REPLACE PROCEDURE Alarm_EmailGenerate()
BEGIN
  UPDATE Alarm SET EmailGenerated = 'P' WHERE EmailGenerated = 'N';
  INSERT INTO EmailQueue (Email, Subject, Body)
    SELECT u.Email, m.Message, m.Message FROM AlarmMessage m JOIN Users u ON u.Email <> '' WHERE m.EmailGenerated = 'P';
  UPDATE Alarm SET EmailGenerated = 'Y' WHERE EmailGenerated = 'P';
END //
CREATE OR REPLACE PROCEDURE Alarm_SupervisorEmailGenerate()
BEGIN
  UPDATE Alarm a, ApplicationSetup s SET a.SupervisorEmailGenerated = 'P'
    WHERE a.SupervisorEmailGenerated = 'N' AND a.Acknowledged = 'N' AND a.AlarmDateTime <= NOW() - INTERVAL s.SupervisorEmailDelay MINUTE;
  INSERT INTO EmailQueue (Email, Subject, Body)
    SELECT u.Email, CONCAT('Unacknowledged: ', m.Message), m.Message FROM AlarmMessage m
    JOIN Users u ON u.Email <> '' AND u.IsSupervisor = 'Y' WHERE m.SupervisorEmailGenerated = 'P';
  UPDATE Alarm SET SupervisorEmailGenerated = 'Y' WHERE SupervisorEmailGenerated = 'P';
END //
CREATE OR REPLACE PROCEDURE Alarm_SMSGenerate()
BEGIN
  UPDATE Alarm SET SMSGenerated = 'P' WHERE SMSGenerated = 'N';
  INSERT INTO SMSQueue (MobileNo, Message)
    SELECT u.MobileNo, m.Message FROM AlarmMessage m JOIN Users u ON u.MobileNo <> '' WHERE m.SMSGenerated = 'P';
  UPDATE Alarm SET SMSGenerated = 'Y' WHERE SMSGenerated = 'P';
END //
CREATE OR REPLACE PROCEDURE EmailQueue_Pending()
  SELECT EmailQueueID, Email, Subject, Body FROM EmailQueue WHERE SentDateTime IS NULL //
CREATE OR REPLACE PROCEDURE EmailQueue_Sent(IN pEmailQueueID INT)
  UPDATE EmailQueue SET SentDateTime = NOW() WHERE EmailQueueID = pEmailQueueID //
CREATE OR REPLACE PROCEDURE SMSQueue_Pending()
  SELECT SMSQueueID, MobileNo, Message FROM SMSQueue WHERE SentDateTime IS NULL //
CREATE OR REPLACE PROCEDURE SMSQueue_Sent(IN pSMSQueueID INT)
  UPDATE SMSQueue SET SentDateTime = NOW() WHERE SMSQueueID = pSMSQueueID //
DELIMITER ;
