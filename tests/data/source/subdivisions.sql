-- Source rows for the subdivisions job: dbo.Object rows of typ 13 carry the subdivision name in Key2.
CREATE TABLE dbo.Object (Typ int NULL, Key2 nvarchar(100) NULL)
GO
INSERT INTO dbo.Object (Typ, Key2) VALUES (13, 'OAK HILL')
INSERT INTO dbo.Object (Typ, Key2) VALUES (13, 'OAK HILL')
INSERT INTO dbo.Object (Typ, Key2) VALUES (13, '12 OAKS')
INSERT INTO dbo.Object (Typ, Key2) VALUES (13, 'BRIARWOOD ADDITION')
INSERT INTO dbo.Object (Typ, Key2) VALUES (13, NULL)
INSERT INTO dbo.Object (Typ, Key2) VALUES (5, 'PINE RIDGE')
GO
