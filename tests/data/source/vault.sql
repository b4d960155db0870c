-- Source rows for the book vault (tblBookVault) and historical index (tblNewIndex) jobs: each row is one
-- page, ImagePath a folder of the image folder (two levels, folder\subfolder), FileName the image in it.
CREATE TABLE tblBookVault (ImagePath nvarchar(255) NULL, FileName nvarchar(100) NULL, PageNumber int NULL)
GO
INSERT INTO tblBookVault (ImagePath, FileName, PageNumber) VALUES ('Vault Deeds\Book 1', 'page1.tif', 1)
INSERT INTO tblBookVault (ImagePath, FileName, PageNumber) VALUES ('Vault Deeds\Book 1', 'page2.tif', 2)
INSERT INTO tblBookVault (ImagePath, FileName, PageNumber) VALUES ('Vault Deeds\Book 2', 'page1.tif', 1)
INSERT INTO tblBookVault (ImagePath, FileName, PageNumber) VALUES ('Vault Plats\Book 1', 'page1.tif', 1)
GO
CREATE TABLE tblNewIndex (ImagePath nvarchar(255) NULL, FileName nvarchar(100) NULL, PageNumber int NULL)
GO
INSERT INTO tblNewIndex (ImagePath, FileName, PageNumber) VALUES ('Index Grantor\1900-1909', 'p1.tif', 1)
INSERT INTO tblNewIndex (ImagePath, FileName, PageNumber) VALUES ('Index Grantor\1900-1909', 'p2.tif', 2)
INSERT INTO tblNewIndex (ImagePath, FileName, PageNumber) VALUES ('Index Grantor\1910-1919', 'p1.tif', 1)
INSERT INTO tblNewIndex (ImagePath, FileName, PageNumber) VALUES ('Index Grantee\1900-1909', 'p1.tif', 1)
GO
