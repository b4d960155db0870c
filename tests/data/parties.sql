-- Destination rows that Parties and Legals look up, as ConvertDocuments and ConvertSubdivisions
-- leave them: two documents with their conversion keys, the D1 legal (sort 1) of the first one,
-- and two subdivisions.
INSERT INTO Documents (DocNumber, DepartmentID) VALUES ('2001-00101', 1)
INSERT INTO Documents (DocNumber, DepartmentID) VALUES ('2001-00102', 1)
INSERT INTO ConversionKey (DocID, DocumentID, Department, AttachmentID) VALUES (1, '2001-00101', '', '')
INSERT INTO ConversionKey (DocID, DocumentID, Department, AttachmentID) VALUES (2, '2001-00102', '', '')
INSERT INTO Legals (DocID, Sort, Notes) VALUES (1, 1, 'LOT 7 BLK 3 OAK HILLS')
INSERT INTO Subdivisions (SubdivisionName) VALUES ('RIVER BEND')
INSERT INTO Subdivisions (SubdivisionName) VALUES ('OAK HILLS')
GO
