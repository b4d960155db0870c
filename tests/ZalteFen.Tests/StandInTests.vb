Imports System.Data.Odbc
Imports ConversionStorage

''' <summary>
''' The storage library and the program's own SQL against the SQL Server stand-in, over the
''' Integrated Security connections the program opens, and the text driver under TEXT_CONSTR.
''' </summary>
Public Class StandInTests
    Private ReadOnly db As New TestDb

    <Fact>
    Public Sub StoredRowsAreReadBackWithTheirNewIds()
        DataController.CreateConnectionString("localhost", db.Name)
        DataController.Documents.StoreDocument(New Document With {.DocNumber = "2005-77", .DepartmentID = 1, .RecordDateTime = #3/7/2005 4:05:09 PM#, .Paid = 12.5D})
        Using con = db.Connect()
            Dim docId = GetNewRecordID(con, "Documents")
            Assert.Equal(docId, GetDocID(con, "2005-77"))
            DataController.DocumentInstruments.StoreDocumentInstrument(New DocumentInstrument With {.DocumentId = docId, .InstrumentId = 4, .Book = "B1", .Page = "12"})
            Dim docInstrumentId = GetDocInstrumentID(con, docId, 4)
            Assert.Equal(GetNewRecordID(con, "DocInstruments"), docInstrumentId)
            Assert.Equal("12", DataController.DocumentInstruments.GetDocInstrument(docInstrumentId).Page)
            Dim doc = DataController.Documents.GetDocument("2005-77", 1)
            Assert.Equal({docId, 12.5D, #3/7/2005 4:05:09 PM#}, {doc.DocID, doc.Paid, doc.RecordDateTime})
        End Using
        DataController.ConversionLogProvider.StoreConversionLog(New ConversionLog With {.DocID = 3, .DocNumber = "2005-77", .Type = "Exception"})
        Assert.Equal(Of Object)("2005-77", db.Scalar("SELECT DocNumber FROM ConversionLog WHERE DocID = 3 AND Exception IS NULL"))
    End Sub

    <Fact>
    Public Sub ReportSqlGetsSqlServerAnswers()
        db.Run("INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime) VALUES ('1', 1, '2004-05-01')
                INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime) VALUES ('2', 1, '2005-06-01 10:30:00')
                INSERT INTO ConvReviewMissingDocsDB (DocNumber) VALUES ('9')")
        Assert.Equal(#6/1/2005 10:30:00 AM#, db.Scalar("SELECT TOP 1 RecordDateTime FROM Documents ORDER BY RecordDateTime DESC"))
        Assert.Equal(1, db.Scalar("SELECT COUNT(*) FROM Documents WHERE DATEPART([YEAR],RecordDateTime) = '2004'"))
        Using con = db.Connect()
            Assert.Equal(2, GetNewRecordID(con, "Documents"))
            Assert.True(HasConversionTable(con, "ConvReviewMissingDocsDB"))
            Assert.False(HasConversionTable(con, "NoSuchTable"))
        End Using
        db.Execute("TRUNCATE TABLE ConvReviewMissingDocsDB")
        Assert.Equal(0, db.Scalar("SELECT COUNT(*) FROM ConvReviewMissingDocsDB"))
        Dim ex = Assert.Throws(Of SqlException)(Function() db.Scalar("SELECT DocNumber FROM NoSuchTable"))
        Assert.Contains("NoSuchTable", ex.Errors(0).Message)
    End Sub

    <Fact>
    Public Sub TextDriverRunsTheProgramsStatementsOnTheTextFolder()
        Using con As New OdbcConnection(TEXT_CONSTR & Path.Combine(TestDb.Data, "text"))
            con.Open()
            Using rdr = New OdbcCommand("SELECT DISTINCT NewInstrumentName, InstrumentCode FROM [DrataRen Instrument List.csv] WHERE NewInstrumentName <> ''", con).ExecuteReader()
                Assert.True(rdr.Read())
                Assert.Equal(101, getDataFieldAsInteger(rdr, "InstrumentCode"))
                Assert.Equal("Warranty Deed", GetDataField(rdr, "NewInstrumentName"))
            End Using
            Dim births As New List(Of String)
            Using rdr = New OdbcCommand("SELECT * FROM BIRTH.txt WHERE Key <> 'KEY'", con).ExecuteReader()
                While rdr.Read()
                    births.Add(GetDataField(rdr, "Key") & " " & GetDataField(rdr, "LastName"))
                End While
            End Using
            Assert.Equal({"1001 Hale", "1002 Ortiz", "1003-AMENDED-AND-REFILED Moss"}, births)
            Assert.Throws(Of OdbcException)(Function() New OdbcCommand("SELECT * FROM [NoSuchFile.csv]", con).ExecuteReader())
        End Using
        ' KPImages.txt has no header row: the folder's schema.ini names its columns, Page as Text.
        Dim folder = Path.Combine(Path.GetTempPath(), db.Name)
        Directory.CreateDirectory(folder)
        File.Copy(Path.Combine(TestDb.Data, "images", "schema.ini"), Path.Combine(folder, "schema.ini"))
        File.WriteAllLines(Path.Combine(folder, "KPImages.txt"), {"0035, B12, 0035.TIF", "0031A, B12, 0031A.TIF", "0031, B12, 0031.TIF", "0001, V1, 0001.tif"})
        Using con As New OdbcConnection(TEXT_CONSTR & folder)
            con.Open()
            Dim pages As New List(Of String)
            Using rdr = New OdbcCommand("SELECT * FROM [KPImages.txt] WHERE LEN([Page]) = 4 ORDER BY Book, Page", con).ExecuteReader()
                While rdr.Read()
                    pages.Add(GetDataField(rdr, "Book") & " " & GetDataField(rdr, "Page"))
                End While
            End Using
            Assert.Equal({"B12 0031", "B12 0035", "V1 0001"}, pages)
        End Using
    End Sub
End Class
