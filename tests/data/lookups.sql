-- Destination lookup rows that the jobs read (departments, users, states) and the resource_path
-- option; the tests point resource_path at a folder of their own.
INSERT INTO Departments (DeptName) VALUES ('Recording')
INSERT INTO Departments (DeptName) VALUES ('Birth')
INSERT INTO Departments (DeptName) VALUES ('Death')
INSERT INTO Departments (DeptName) VALUES ('Marriage')
INSERT INTO Departments (DeptName) VALUES ('Military Discharge')
INSERT INTO Users (UserName) VALUES ('ADMIN')
INSERT INTO Users (UserName) VALUES ('CLERK')
INSERT INTO States (Abbreviation, Name) VALUES ('TX', 'Texas')
INSERT INTO States (Abbreviation, Name) VALUES ('OK', 'Oklahoma')
INSERT INTO Options (OptionKey, OptionValue) VALUES ('resource_path', '/tmp/zaltefen/resources')
GO
