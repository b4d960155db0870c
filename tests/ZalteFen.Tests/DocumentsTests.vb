''' <summary>
''' The Documents job: inst of the source database (tests/data/source/documents.sql) with the
''' instrument types mapped through [Instrument Mapping.csv], added and then updated.
''' </summary>
Public Class DocumentsTests

    ' A destination with the instruments converted first, as the job needs, and the department
    ' picked in the window.
    Private Shared Function NewDestination() As TestDb
        Dim db As New TestDb
        ' The documents source script goes into the destination before the Instruments job runs,
        ' because the Documents job needs converted instruments to map each record's type code.
        db.RunFile("documents.sql")
        TestDb.Window.txtSrcText.Text = Path.Combine(TestDb.Data, "text")
        TestDb.Window.btnInstruments.PerformClick()
        TestDb.Window.cboDepartments.Text = "Real Property"
        Return db
    End Function

    ' Presses the button in add or update mode; returns the job's last log line.
    Private Shared Function RunDocuments(add As Boolean, dataTable As Boolean) As String
        ' Both modes are set explicitly because the window is shared between tests. The first run
        ' uses the data-table path and the second does not, so each test run covers both.
        TestDb.Window.radAddDocs.Checked = add
        TestDb.Window.radUpdateDocs.Checked = Not add
        TestDb.Window.chkDataTable.Checked = dataTable
        TestDb.Window.btnDocuments.PerformClick()
        ' The last item in lstLog is the job's final line, "Documents: finished" when the run
        ' completes.
        Return CStr(TestDb.Window.lstLog.Items(TestDb.Window.lstLog.Items.Count - 1))
    End Function

    Private Shared Function Text(rows As List(Of Object())) As String()
        ' Dates are written as M/d/yyyy H:mm in 24-hour form, so midnight shows as 0:00. Decimals
        ' keep two places, so 15.5 becomes "15.50", and DBNull becomes "-".
        Return rows.Select(Function(r) String.Join("|", r.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("M/d/yyyy H:mm"), If(TypeOf v Is Decimal, CDec(v).ToString("0.00"), CStr(If(IsDBNull(v), "-", v))))))).ToArray()
    End Function

    <Fact>
    Public Sub DocumentsButtonAddsPaidAndUnpaidDocumentsThenUpdatesAConvertedOne()
        Dim db = NewDestination()
        Dim src = TestDb.Source("source/documents.sql")
        Assert.Equal("Documents: finished", RunDocuments(add:=True, dataTable:=True))

        ' The unpaid second document has a NULL Paid, ReceiptID 0, empty return fields and a NULL
        ' DocumentDate and Consideration.
        Assert.Equal({"1|2001-00101|6|4/9/2001 10:00|4/2/2001 0:00|15.50|1|First Title Co|100 Main St|Austin|TX|78701|2|Corrected copy|150000.00",
                      "2|2001-00102|6|4/10/2001 0:00|-|-|0||||||1||-"},
                     Text(db.Rows("SELECT DocID, DocNumber, DepartmentID, RecordDateTime, DocumentDate, Paid, ReceiptID, ReturnTo, ReturnAdd1, ReturnCity, ReturnState, ReturnZip, Pages, Notes, Consideration FROM Documents ORDER BY DocID")))
        Assert.Equal(2, db.Scalar("SELECT COUNT(*) FROM Documents WHERE CreateDateTime IS NOT NULL"))
        Assert.Equal({"1|101|12|345", "2|102|12|346"}, Text(db.Rows("SELECT DocID, Code, Book, Page FROM DocInstruments d JOIN Instruments i ON i.InstrumentID = d.InstrumentID ORDER BY DocID")))
        Assert.Equal({"1|2001-00101|", "2|2001-00102|"}, Text(db.Rows("SELECT DocID, DocumentID, Department FROM ConversionKey ORDER BY DocID")))
        ' Only the paid document has a receipt, an item and its pair of transactions.
        Assert.Equal({"1|CO000001|4/9/2001 10:00|15.50"}, Text(db.Rows("SELECT ReceiptID, ReceiptNumber, ReceiptDateTime, Amount FROM Receipts")))
        Assert.Equal({"1|1|101|15.50"}, Text(db.Rows("SELECT ReceiptID, DocID, Code, ChargeTotal FROM ReceiptItems r JOIN Instruments i ON i.InstrumentID = r.InstrumentID")))
        ' A receipt item is paired with a -15.50 Charge on AccountID 1 and a +15.50 Cash on
        ' AccountID 0, so the two transactions sum to zero.
        Assert.Equal({"1|1|1|1|-15.50|Charge", "1|1|1|0|15.50|Cash"}, Text(db.Rows("SELECT ReceiptID, ReceiptItemID, DocumentID, AccountID, Amount, PaymentType FROM Transactions ORDER BY TransactionID")))
        ' Each added document gets a Converted event and then a Created event, in that order.
        Assert.Equal({"Converted|1", "Created|1", "Converted|2", "Created|2"}, Text(db.Rows("SELECT Title, ItemID FROM EventLogs ORDER BY EventLogID")))
        Assert.Equal({"1|1|Lot 4 Block 2 Oak Hills"}, Text(db.Rows("SELECT DocID, Sort, Notes FROM Legals")))
        ' The third record maps to code 104, which is not an instrument: it is skipped and logged.
        Assert.Equal({"2001-00103|XX|104|Exception occurred creating document record"}, Text(db.Rows("SELECT DocNumber, OriginalValue, NewValue, Comment FROM ConversionLog WHERE ConversionSection = 'Documents'")))

        ' The source record changes: a higher fee, another return name, and it is now a release.
        Using con As New SqlConnection(SQLCLIENT_CONSTR.Replace("[server]", "localhost").Replace("[database]", src)),
              cmd As New SqlCommand("UPDATE inst SET A7 = 20, B1 = 'Second Title Co', insttype = 'REL' WHERE ID = 1", con)
            ' The connection string is made from SQLCLIENT_CONSTR by filling its [server] and
            ' [database] placeholders with the name that TestDb.Source returned.
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
        ' CreateDateTime is saved here so the test can show afterwards that update mode keeps it.
        Dim created = db.Scalar("SELECT CreateDateTime FROM Documents WHERE DocID = 1")
        Assert.Equal("Documents: finished", RunDocuments(add:=False, dataTable:=False))

        ' A source fee of 20 is stored as Paid 23.00, so Paid is not a plain copy of A7. The
        ' receipt link stays the same.
        Assert.Equal({"1|Second Title Co|23.00|1", "2||-|0"}, Text(db.Rows("SELECT DocID, ReturnTo, Paid, ReceiptID FROM Documents ORDER BY DocID")))
        Assert.Equal(created, db.Scalar("SELECT CreateDateTime FROM Documents WHERE DocID = 1"))
        ' The type REL now maps to code 103, so the document's instrument is replaced rather than
        ' a second one added.
        Assert.Equal({"1|103", "2|102"}, Text(db.Rows("SELECT DocID, Code FROM DocInstruments d JOIN Instruments i ON i.InstrumentID = d.InstrumentID ORDER BY DocID")))
        Assert.Equal({"103|23.00"}, Text(db.Rows("SELECT Code, ChargeTotal FROM ReceiptItems r JOIN Instruments i ON i.InstrumentID = r.InstrumentID")))
        Assert.Equal({"-23.00|Charge", "23.00|Cash"}, Text(db.Rows("SELECT Amount, PaymentType FROM Transactions ORDER BY TransactionID")))
        ' The receipt item and both transactions follow the new 23.00, but the receipt's own
        ' Amount stays at 15.50.
        Assert.Equal({"15.50"}, Text(db.Rows("SELECT Amount FROM Receipts")))
        ' Update mode adds no events: there are still two per document.
        Assert.Equal(4, db.Scalar("SELECT COUNT(*) FROM EventLogs"))
        ' D1 is stored again on update.
        Assert.Equal(2, db.Scalar("SELECT COUNT(*) FROM Legals WHERE DocID = 1"))
    End Sub

    <Fact>
    Public Sub UpdateModeLogsDocumentsThatWereNeverConverted()
        Dim db = NewDestination()
        TestDb.Source("source/documents.sql")
        Assert.Equal("Documents: finished", RunDocuments(add:=False, dataTable:=True))
        ' In update mode nothing is inserted; each source record with no converted document is
        ' logged instead.
        Assert.Equal(0, db.Scalar("SELECT COUNT(*) FROM Documents"))
        Assert.Equal({"2001-00101|Unable to find existing docId", "2001-00102|Unable to find existing docId"},
                     Text(db.Rows("SELECT DocNumber, Exception FROM ConversionLog WHERE Comment = 'Unable to find document docId to do update' ORDER BY DocNumber")))
    End Sub

    <Fact>
    Public Sub ValidatorNeedsADocNumberAndTreatsAZeroFeeAsUnpaid()
        Dim logs As New List(Of ConversionLog)
        Dim template As New ConversionLog With {.DocNumber = "2001-00101", .ConversionSection = "Documents"}
        Dim v As New DocumentsValidator
        v.setRecordingDateTime("4/9/2001 10:00:00 AM", DATE_FORMAT_TIME, DEFAULT_DATE, True, logs, template)
        ' Without a doc number, Validate returns Nothing even though a record date is set.
        Assert.Null(v.Validate(logs))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() v.setDocNumber(""))
        ' A doc number of 1 to 20 characters is accepted; an empty one or one of 21 characters
        ' throws.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() v.setDocNumber(New String("1"c, 21)))
        v.setDocNumber(New String("1"c, 20))
        v.setFilingFee("0", logs, template)
        ' A fee of zero is treated as unpaid, so Paid is null rather than 0.
        Assert.Null(v.Validate(logs).Paid)
        v.setFilingFee("15.50", logs, template)
        Assert.Equal(15.5D, v.Validate(logs).Paid.Value)
        Assert.Equal(New Date(2001, 4, 9, 10, 0, 0), v.Validate(logs).RecordDateTime)
        ' None of the valid values above adds a log entry, so the single entry checked next can
        ' only come from the bad date.
        Assert.Empty(logs)
        ' Month 13 fails to parse; this setter takes no default date, and one "Invalid Date" entry
        ' is logged.
        v.setDocumentDate("13/45/2001", DATE_FORMAT, True, logs, template)
        Assert.Equal("Invalid Date", logs.Single().Comment)
    End Sub
End Class
