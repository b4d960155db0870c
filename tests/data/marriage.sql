-- Destination lookup rows the marriage licenses job reads besides lookups.sql: the instrument its
-- documents are given (looked up by the name "Marriage License").
INSERT INTO Instruments (Name, Code) VALUES ('Marriage License', 'ML')
GO
