-- Source rows of dbo.Object for ConvertParties (A5 = party role, A6 = instrument number) and
-- ConvertLegals (Typ 13, A9 = document number). Columns not read by these jobs are left out.
CREATE TABLE dbo.Object (Typ int, A1 nvarchar(50), A2 nvarchar(50), A3 nvarchar(50), A5 nvarchar(50), A6 nvarchar(50), A9 nvarchar(50),
    C1 nvarchar(50), C8 nvarchar(50), C9 nvarchar(50), C10 nvarchar(50), D1 nvarchar(200), Key1 nvarchar(100), Key2 nvarchar(100), Key3 nvarchar(100))
GO
INSERT INTO dbo.Object (Typ, A5, A6, Key1, Key2, A1, A2, A3) VALUES (1, 'Grantor', '2001-00101', 'SMITH JOHN', '12 Main St', 'Austin', 'TX', '78701')
INSERT INTO dbo.Object (Typ, A5, A6, Key1) VALUES (1, 'Debtor', '2001-00101', 'SMITH MARY')
INSERT INTO dbo.Object (Typ, A5, A6, Key1) VALUES (1, 'Issued Against', '2001-00102', 'DOE JANE')
INSERT INTO dbo.Object (Typ, A5, A6, Key1, Key2, Key3, A1, A2, A3) VALUES (1, 'Grantee', '2001-00101', 'FIRST BANK', 'PO Box 9', 'Suite 2', 'Tulsa', 'OK', '74101')
INSERT INTO dbo.Object (Typ, A5, A6, Key1) VALUES (1, 'Lienholder', '2001-00102', 'ACME LIEN CO')
INSERT INTO dbo.Object (Typ, A5, A6, Key1) VALUES (1, 'Secured Party', '2001-00102', 'TRUST CO')
INSERT INTO dbo.Object (Typ, A5, A6, Key1) VALUES (1, 'Grantee', '29999999', 'NOBODY')
INSERT INTO dbo.Object (Typ, A5, A6, Key1) VALUES (1, 'Grantor', '', 'NO INSTRUMENT')
INSERT INTO dbo.Object (Typ, A5, A6, Key1) VALUES (1, 'Witness', '2001-00101', 'NOT A PARTY')
INSERT INTO dbo.Object (Typ, A9, Key2, A2, A3, C8, C9, C10, D1) VALUES (13, '2001-00101', 'OAK HILLS', '3', '7', '5', '12N', '4W', 'NE4')
INSERT INTO dbo.Object (Typ, A9, Key2, A2, A3, C8, C9, C10, D1) VALUES (13, '2001-00101', 'OAK HILLS', '3', '7', '5', '12N', '4W', 'NE4')
INSERT INTO dbo.Object (Typ, A9, Key2, A2, A3, C8, C9) VALUES (13, '2001-00101', 'RIVER BEND', '12', '1', '14', 'TWP 12 NORTH')
INSERT INTO dbo.Object (Typ, A9, Key2, A2, A3) VALUES (13, '2001-00102', 'OAK HILLS', 'BLK10', '2')
INSERT INTO dbo.Object (Typ, A9, Key2, A2) VALUES (13, '29999999', 'OAK HILLS', '9')
GO
