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
DELIMITER ;
