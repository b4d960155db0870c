-- Destination rows for the image jobs: the military discharge instrument, and documents whose page
-- files sit in the image folder (tests/data/images): B12 as the image data file lists them
-- (0031.TIF, 0031A.TIF, ...), V1 numbered on through the book (0001.tif, 0002.tif, ...).
INSERT INTO Instruments (Name, Code) VALUES ('Military Discharge', 'DD214')
INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime, Pages) SELECT '2011-31', DeptID, '2011-03-07', 3 FROM Departments WHERE DeptName = 'Recording'
INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime, Pages) SELECT '2011-35', DeptID, '2011-03-08', 2 FROM Departments WHERE DeptName = 'Recording'
INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime, Pages) SELECT '1999-1', DeptID, '1999-06-01', 2 FROM Departments WHERE DeptName = 'Recording'
INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime, Pages) SELECT '1999-2', DeptID, '1999-06-02', 1 FROM Departments WHERE DeptName = 'Recording'
INSERT INTO DocInstruments (DocID, Book, Page) SELECT DocID, 'B12', '0031' FROM Documents WHERE DocNumber = '2011-31'
INSERT INTO DocInstruments (DocID, Book, Page) SELECT DocID, 'B12', '0035' FROM Documents WHERE DocNumber = '2011-35'
INSERT INTO DocInstruments (DocID, Book, Page) SELECT DocID, 'V1', '0001' FROM Documents WHERE DocNumber = '1999-1'
INSERT INTO DocInstruments (DocID, Book, Page) SELECT DocID, 'V1', '0002' FROM Documents WHERE DocNumber = '1999-2'
