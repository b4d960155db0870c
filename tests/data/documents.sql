INSERT INTO Departments (DeptName) VALUES ('Real Property')
