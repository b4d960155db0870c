''' <summary>
''' Drives the marriage license job through its button and checks what it stores in documents,
''' licenses, parties, parents, witnesses and instruments. It also calls the party, license and
''' witness validators directly. Each test builds its own TestDb. Run loads marriage.sql into that
''' database, points the window's source text folder at the given folder, clicks the button and
''' returns the joined log. The failure tests confirm that a bad row goes to ConversionLog while the
''' job still reports finished.
''' </summary>
Public Class MarriageTests
    ''' <summary>
    ''' The script is loaded before the click so its rows are present when the job runs. The log is
    ''' every window log line joined by semicolons, so matching one finished line means nothing else
    ''' was logged.
    ''' </summary>
    Private Shared Function Run(db As TestDb, folder As String) As String
        db.RunFile("marriage.sql")
        TestDb.Window.txtSrcText.Text = folder
        TestDb.Window.btnMarriageLicenses.PerformClick()
        Return TestDb.Log()
    End Function

    <Fact>
    Public Sub MarriageLicensesButtonStoresLicensesPartiesParentsWitnessesAndOfficiant()
        Dim db As New TestDb
        Assert.Equal("Marriage licenses: finished", Run(db, Path.Combine(TestDb.Data, "text")))
        ' A clean run logs nothing, so every later check depends only on what was stored.
        Assert.Equal(0, CInt(db.Scalar("SELECT COUNT(*) FROM ConversionLog")))
        ' The department name comes through the join on DepartmentID. The second license's stored
        ' time is midnight, so it formats as 12:00:00 AM.
        Assert.Equal({"1001|Marriage|5/4/2020 10:30:00 AM", "1002|Marriage|6/1/2021 12:00:00 AM"},
                     db.Rows("SELECT DocNumber, DeptName, RecordDateTime FROM Documents d JOIN Departments p ON p.DeptID = d.DepartmentID ORDER BY DocNumber").
                         Select(Function(r) r(0) & "|" & r(1) & "|" & CDate(r(2)).ToString(DATE_FORMAT_TIME)).ToArray())
        Dim lic = db.Rows("SELECT l.LicenseID, l.DocID, d.DocID, l.RecordedDate, l.ApplicationDate, l.MarriageDate, u.UserName, l.CeremonyState, l.RecordedDocID, l.RecordedBy, l.CeremonyType " &
                          "FROM MarriageLicenses l JOIN Documents d ON d.DocNumber = l.LicenseNumber JOIN Users u ON u.UserID = l.IssuedBy WHERE l.LicenseNumber = '1001'").Single()
        ' The license's DocID must equal the document found by number, RecordedDocID must point at
        ' that same document, and RecordedBy must be 2.
        Assert.Equal({lic(1), lic(1), 2}, {lic(2), lic(8), lic(9)})
        ' RecordedDate keeps its time of day, while the application and marriage dates are whole
        ' days.
        Assert.Equal({New Date(2020, 5, 4, 10, 30, 0), New Date(2020, 4, 20), New Date(2020, 5, 2)}, {CDate(lic(3)), CDate(lic(4)), CDate(lic(5))})
        ' IssuedBy resolves through Users to ADMIN, and CeremonyState compares as the string 1.
        Assert.Equal({"ADMIN", "1", "Religious"}, {CStr(lic(6)), CStr(lic(7)), CStr(lic(10))})
        ' In PartyID order the Type 2 party comes first, so it was written before the Type 1
        ' party.
        Assert.Equal({"2|Dallas", "1|Tulsa"}, db.Rows("SELECT Type, POBText FROM MarriageParties WHERE LicenseID = @p0 ORDER BY PartyID", lic(0)).Select(Function(r) r(0) & "|" & r(1)).ToArray())
        Assert.Equal(2, CInt(db.Scalar("SELECT COUNT(*) FROM MarriageLicenses")))
        ' Each license gets one DocInstruments row under code ML. The second license has no
        ' volume, so its VolCert prints as nothing in the joined string.
        Assert.Equal({"1001|ML|M12|34|V3", "1002|ML|M13|2|"},
                     db.Rows("SELECT d.DocNumber, i.Code, di.Book, di.Page, di.VolCert FROM DocInstruments di JOIN Documents d ON d.DocID = di.DocID " &
                             "JOIN Instruments i ON i.InstrumentID = di.InstrumentID ORDER BY d.DocNumber").Select(Function(r) String.Join("|", r)).ToArray())
        ' In ParentID order each party has two parents, and the Type 2 party's parents carry the
        ' lower IDs.
        Assert.Equal({"2|Anna|Cole|Tom Cole|1|1", "2|Anna|Cole|Ruth Cole|2|2", "1|Ben|Reed|Carl Reed|1|2", "1|Ben|Reed|Jane Reed|2|1"},
                     db.Rows("SELECT p.Type, p.FirstName, p.LastName, m.FullName, m.TypeID, m.POB FROM MarriageParties p JOIN MarriagePartyParents m ON m.PartyID = p.PartyID " &
                             "WHERE p.LicenseID = @p0 ORDER BY m.ParentID", lic(0)).Select(Function(r) String.Join("|", r)).ToArray())
        ' Both witnesses are Type 1 and the officiant is Type 4. A missing street or title prints
        ' empty, and State is 1 for all three.
        Assert.Equal({"1|Lily Moss|5 Elm St||1", "1|Sam Ortiz|||1", "4|Amos Hale|1 Church Ave|Reverend|1"},
                     db.Rows("SELECT Type, Name, Street, Title, State FROM MarriageWitnesses WHERE LicenseID = @p0 ORDER BY WitnessID", lic(0)).
                         Select(Function(r) String.Join("|", r)).ToArray())
        ' The other license's rows are reached by excluding the first license's ID. This works
        ' because only two licenses exist.
        Assert.Equal({"Ida Fox|1", "Judge Ray Hill|4"},
                     db.Rows("SELECT Name, Type FROM MarriageWitnesses WHERE LicenseID <> @p0 ORDER BY WitnessID", lic(0)).Select(Function(r) r(0) & "|" & r(1)).ToArray())
    End Sub

    <Fact>
    Public Sub LicenseThatFailsIsLoggedAndTheNextStillRuns()
        Dim db As New TestDb
        ' The folder sits under the temp path, named after this database, so the file stays apart
        ' from other tests' data.
        Dim folder = Path.Combine(Path.GetTempPath(), db.Name, "text")
        Directory.CreateDirectory(folder)
        ' Two rows, the first without a license number. Both are expected to fail at the license
        ' write while the job carries on.
        File.WriteAllText(Path.Combine(folder, "MarriageLicenses.csv"),
                          "LicenseNumber,RecordedDate,DocBook,DocPage,DocVol" & vbLf & ",5/4/2020,M1,1," & vbLf & "2002,5/4/2020,M1,P-123456789," & vbLf)
        Assert.Equal("Marriage licenses: finished", Run(db, folder))
        ' Each failure is logged under its row's license number, empty for the first, with the
        ' same comment.
        Assert.Equal({"|Exception occurred writing marriage license record", "2002|Exception occurred writing marriage license record"},
                     db.Rows("SELECT DocNumber, Comment FROM ConversionLog ORDER BY ConversionLogID").Select(Function(r) r(0) & "|" & r(1)).ToArray())
        ' Neither failed license leaves a document behind.
        Assert.Equal(0, CInt(db.Scalar("SELECT COUNT(*) FROM Documents")))
    End Sub

    <Fact>
    Public Sub LicenseWhoseDocumentIsNotStoredIsNotStoredEither()
        Dim db As New TestDb
        ' With Documents dropped, every document write fails, so no license may be stored after
        ' it.
        db.Execute("DROP TABLE Documents")
        Assert.Equal("Marriage licenses: finished", Run(db, Path.Combine(TestDb.Data, "text")))
        Assert.Equal(0, CInt(db.Scalar("SELECT COUNT(*) FROM MarriageLicenses")))
        Assert.Equal(0, CInt(db.Scalar("SELECT COUNT(*) FROM MarriageParties")))
        ' Each source license fails at the document step, one log row apiece, and never reaches
        ' the license step.
        Assert.Equal({"1001|Exception occurred writing document record", "1002|Exception occurred writing document record"},
                     db.Rows("SELECT DocNumber, Comment FROM ConversionLog ORDER BY ConversionLogID").Select(Function(r) r(0) & "|" & r(1)).ToArray())
    End Sub

    <Fact>
    Public Sub PartyWithoutFelonyKeepsTheStateOfBirthItIsGiven()
        Dim db As New TestDb
        ' The validator is used without the job: license ID, felony flag and POB are set, then
        ' Validate builds the record.
        Dim v As New MarriagePartiesValidator
        v.setLicenseID(1)
        v.setHasFelonyConviction(False)
        Using con = db.Connect()
            ' setPOB resolves the state name through the open connection, so it must be called
            ' inside the Using block. The result is compared with the StateID of Texas in States.
            v.setPOB("Texas", con, New List(Of ConversionLog), Nothing)
        End Using
        Assert.False(v.Validate().HasFelonyConviction)
        Assert.Equal(CInt(db.Scalar("SELECT StateID FROM States WHERE Name = 'Texas'")), v.Validate().POB)
    End Sub

    <Fact>
    Public Sub LicenseDatesWithoutDefaultStayEmptyAndBadOnesAreLogged()
        Dim logs As New List(Of ConversionLog)
        Dim template As New ConversionLog With {.DocNumber = "1001", .ConversionSection = "Marriage"}
        Dim v As New MarriageLicensesValidator
        ' An empty date with no default leaves the field Nothing and logs nothing.
        v.setApplicationDate("", DATE_FORMAT, Nothing, True, logs, template)
        ' February 30 does not exist, so with no default the date stays Nothing and one Invalid
        ' Date entry is logged.
        v.setMarriageDate("2/30/2020", DATE_FORMAT, Nothing, True, logs, template)
        Assert.Null(v.Validate().ApplicationDate)
        Assert.Null(v.Validate().MarriageDate)
        Assert.Equal("Invalid Date", logs.Single().Comment)
        ' Given DEFAULT_DATE, the same bad text yields 1/1/1800 instead.
        v.setMarriageDate("2/30/2020", DATE_FORMAT, DEFAULT_DATE, True, logs, template)
        Assert.Equal(New Date(1800, 1, 1), v.Validate().MarriageDate.Value)
    End Sub

    <Fact>
    Public Sub WitnessNeedsATypeAndANameOrTitle()
        Dim logs As New List(Of ConversionLog)
        Dim w As New MarriageWitnessesValidator
        w.setLicenseID(7)
        ' Type.None is refused at once with ArgumentNullException.
        Assert.Throws(Of ArgumentNullException)(Sub() w.setWitnessType(MarriageWitnessesValidator.Type.None))
        w.setWitnessType(MarriageWitnessesValidator.Type.Officient)
        w.setStreet("1 Church Ave", True, logs, Nothing)
        ' A type and street alone are not enough: Validate returns Nothing until a name or title
        ' is set.
        Assert.Null(w.Validate())
        w.setTitle("Judge", True, logs, Nothing)
        ' Adding a title makes the witness valid, and Officient is stored as type 4.
        Assert.Equal(4, w.Validate().Type)
    End Sub
End Class
