-- The instruments that the birth and death jobs look up by name.
INSERT INTO Instruments (Name, Code) VALUES ('BIRTH CERTIFICATE', 'BC')
INSERT INTO Instruments (Name, Code) VALUES ('DEATH CERTIFICATE', 'DC')
GO
