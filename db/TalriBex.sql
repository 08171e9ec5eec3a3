-- TalriBex database: tables and procedures (MariaDB dialect), with the one ApplicationSetup row.
DROP TABLE IF EXISTS ApplicationSetup;
CREATE TABLE ApplicationSetup (
  CompanyName VARCHAR(100) NOT NULL DEFAULT '',
  EmailEnabled CHAR(1) NOT NULL DEFAULT 'N',
  SMTPAddress VARCHAR(100) NOT NULL DEFAULT '',
  SMTPEmailPort INT NOT NULL DEFAULT 25,
  SMTPEmail VARCHAR(100) NOT NULL DEFAULT '',
  SMTPUserName VARCHAR(100) NOT NULL DEFAULT '',
  SMTPPassword VARCHAR(200) NOT NULL DEFAULT '0',
  SMTPAuthentication CHAR(1) NOT NULL DEFAULT 'N',
  SMTPEmailSSL CHAR(1) NOT NULL DEFAULT 'N',
  SupervisorEmailDelay INT NOT NULL DEFAULT 30,
  SMSEnabled CHAR(1) NOT NULL DEFAULT 'N',
  CommunicationPort VARCHAR(200) NOT NULL DEFAULT '',
  BaudRate INT NOT NULL DEFAULT 9600,
  Parity VARCHAR(10) NOT NULL DEFAULT 'None',
  DataBits INT NOT NULL DEFAULT 8,
  StopBits INT NOT NULL DEFAULT 1,
  SMSOption VARCHAR(10) NOT NULL DEFAULT 'PDU',
  SMSDelay INT NOT NULL DEFAULT 5,
  ImportedFileReadPath VARCHAR(260) NOT NULL DEFAULT '',
  ActivationKey VARCHAR(200) NULL,
  ActivationRequestKey VARCHAR(200) NULL
);
INSERT INTO ApplicationSetup (CompanyName, SMTPAddress, SMTPEmailPort, SMTPEmail, CommunicationPort, ImportedFileReadPath)
VALUES ('My Company', '127.0.0.1', 2525, 'alarms@localhost', '/tmp/talribex-modem.txt', '/tmp/talribex-import');

DROP TABLE IF EXISTS Instrument;
CREATE TABLE Instrument (
  InstrumentID INT AUTO_INCREMENT PRIMARY KEY,
  InstrumentName VARCHAR(100) NOT NULL,
  IPAddress VARCHAR(50) NOT NULL,
  DeviceID INT NOT NULL DEFAULT 1,
  CommunicationStatus VARCHAR(10) NULL,
  LastCommunicationDateTime DATETIME NULL
);

DROP TABLE IF EXISTS Parameter;
CREATE TABLE Parameter (
  ParameterID INT AUTO_INCREMENT PRIMARY KEY,
  InstrumentID INT NOT NULL,
  ParameterName VARCHAR(100) NOT NULL,
  Address INT NOT NULL,
  LowLimit DOUBLE NOT NULL,
  HighLimit DOUBLE NOT NULL,
  Value DOUBLE NULL,
  ValueDateTime DATETIME NULL,
  WriteValue INT NULL
);

DROP TABLE IF EXISTS ParameterValue;
CREATE TABLE ParameterValue (
  ParameterValueID INT AUTO_INCREMENT PRIMARY KEY,
  ParameterID INT NOT NULL,
  Value DOUBLE NOT NULL,
  ValueDateTime DATETIME NOT NULL
);

DROP TABLE IF EXISTS Alarm;
CREATE TABLE Alarm (
  AlarmID INT AUTO_INCREMENT PRIMARY KEY,
  ParameterID INT NOT NULL,
  Value DOUBLE NOT NULL,
  AlarmDateTime DATETIME NOT NULL,
  Acknowledged CHAR(1) NOT NULL DEFAULT 'N'
);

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
DELIMITER ;
