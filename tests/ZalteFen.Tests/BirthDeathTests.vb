Imports System.Drawing
Imports System.Drawing.Imaging

''' <summary>
''' The birth and death jobs: BIRTH.txt and DEATH.txt of the text folder, with their TIFFs in the
''' image folder's Birth\&lt;number&gt; and Death\&lt;number&gt; folders.
''' </summary>
Public Class BirthDeathTests
    ' Fills in the window as a user does: the sample text folder, a copy of the sample image folder and
    ' the copy/move choice; the instruments the jobs look up go into the destination.
    Private Shared Function Prepare(db As TestDb, move As Boolean) As String
        db.RunFile("birthdeath.sql")
        TestDb.Window.txtSrcText.Text = Path.Combine(TestDb.Data, "text")
        ' TestDb.Window is reached through the class, so one window serves every test; both radio
        ' buttons are set rather than one, so a choice left by an earlier test cannot carry over.
        TestDb.Window.radCopy.Checked = Not move
        TestDb.Window.radMove.Checked = move
        ' The returned path is the copied image folder, which the tests check afterwards: copy
        ' mode leaves Birth\1001's files in place, and move mode removes Death\2001.
        Return db.CopyImages("Birth", "Death")
    End Function

    Private Shared Function Joined(rows As List(Of Object())) As String()
        ' Each row becomes one "|"-joined string, so a whole result set is compared as one array.
        ' Dates are written as yyyy-MM-dd with the time dropped, DBNull becomes "-", and anything
        ' else goes through CStr. That keeps an empty string and a NULL apart: in "Luis||Ortiz"
        ' the middle name is empty, while the "-" in the same row is a NULL DeathDate.
        Return rows.Select(Function(r) String.Join("|", r.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd"), CStr(If(IsDBNull(v), "-", v)))))).ToArray()
    End Function

    <Fact>
    Public Sub BirthsButtonStoresDocumentsRecordsAndSplitImages()
        Dim db As New TestDb
        Dim images = Prepare(db, False)
        TestDb.Window.btnBirths.PerformClick()
        Dim nl = Environment.NewLine
        ' The window log holds only the finish line even though record 1003 fails; that failure is
        ' checked in ConversionLog at the end of this test.
        Assert.Equal("Births: finished", TestDb.Log())
        ' Each Notes value joins the record's own note, if it has one, with a DOCUMENT line and a
        ' CERTIFICATE NUMBER line, split by Environment.NewLine. Record 1002 has no note of its
        ' own, so its Notes start at DOCUMENT. VolCert comes out as 1 for both births.
        Assert.Equal({"1001|1950-03-10|R-17|Born at home" & nl & "DOCUMENT: ORIGINAL" & nl & "CERTIFICATE NUMBER: 50-001|Birth|1001|BIRTH CERTIFICATE|B12|34|1",
                      "1002|1951-12-01|R-18|DOCUMENT: DELAYED" & nl & "CERTIFICATE NUMBER: 51-044|Birth|1002|BIRTH CERTIFICATE|B12|35|1"},
                     Joined(db.Rows("SELECT d.DocNumber, d.RecordDateTime, d.FileNumber, d.Notes, p.DeptName, k.DocumentID, i.Name, di.Book, di.Page, di.VolCert " &
                                    "FROM Documents d JOIN Departments p ON p.DeptID = d.DepartmentID JOIN ConversionKey k ON k.DocID = d.DocID AND k.Department = 'Birth' " &
                                    "JOIN DocInstruments di ON di.DocID = d.DocID JOIN Instruments i ON i.InstrumentID = di.InstrumentID ORDER BY d.DocNumber")))
        Assert.Equal({"1001|Birth|Ada|Rose|Hale|female|1950-03-07|-|Ponca City|Kay|John Hale|Mary Hale",
                      "1002|Birth|Luis||Ortiz|male|1951-11-23|-|Newkirk|Kay|Jose Ortiz|Ana Ortiz"},
                     Joined(db.Rows("SELECT d.DocNumber, b.RecordType, b.FirstName, b.MiddleName, b.LastName, b.Gender, b.BirthDate, b.DeathDate, b.City, b.County, b.Father, b.Mother " &
                                    "FROM BirthAndDeath b JOIN Documents d ON d.DocID = b.DocID ORDER BY d.DocNumber")))
        ' P1 is one page; P2 has two, split into pages 2 and 3 of the document.
        Assert.Equal({"1|1001-0001.tif|Birth\1950\Mar\10", "2|1001-0002.tif|Birth\1950\Mar\10", "3|1001-0003.tif|Birth\1950\Mar\10"},
                     Joined(db.Rows("SELECT PageNumber, FileName, RelativePath FROM Images ORDER BY PageNumber")))
        ' The destination folder comes from the record date: 1950-03-10 gives Birth\1950\Mar\10,
        ' the same as the RelativePath stored above.
        Dim dest = Path.Combine(db.Resources, "Images", "Birth", "1950", "Mar", "10")
        For Each page In {"1001-0001.tif", "1001-0002.tif", "1001-0003.tif"}
            ' The Using block disposes each Bitmap before the next is opened, so no stored TIFF
            ' stays locked. A frame count of 1 for all three files shows that the two-page P2 was
            ' split.
            Using img As New Bitmap(Path.Combine(dest, page))
                Assert.Equal(1, img.GetFrameCount(FrameDimension.Page))
            End Using
        Next
        ' The file names are sorted because Directory.GetFiles does not promise any order; in copy
        ' mode both source TIFFs must still be there.
        Assert.Equal({"P1.TIF", "P2.TIF"}, Directory.GetFiles(Path.Combine(images, "Birth", "1001")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        ' A key too long for a doc number fails its row alone, logged against no document.
        Assert.Equal({"0|Exception occurred creating birth record|Birth"},
                     Joined(db.Rows("SELECT DocID, Comment, ConversionSection FROM ConversionLog WHERE DocNumber = @p0", "1003-AMENDED-AND-REFILED")))
    End Sub

    <Fact>
    Public Sub DeathsButtonStoresDeathDetailsAndMovesImages()
        Dim db As New TestDb
        Dim images = Prepare(db, True)
        TestDb.Window.btnDeaths.PerformClick()
        Dim nl = Environment.NewLine
        Assert.Equal("Deaths: finished", TestDb.Log())
        ' For a death, the extra source fields come after the DOCUMENT line as "Label: value"
        ' lines, and the labels must match exactly. VolCert is the text V2 here, against the
        ' number 1 for births.
        Assert.Equal({"2001|1951-02-05|51-D-7|DOCUMENT: ORIGINAL" & nl & "Place of Death: County Hospital" & nl & "Cemetary: IOOF Cemetery" & nl & "Plot: B-12" & nl &
                          "Occupation: Farmer" & nl & "Address: 12 Elm St" & nl & "Informant: Ada Hale|Death|2001|DEATH CERTIFICATE|D4|10|V2",
                      "2002|1952-07-20|52-D-3|Copy on file" & nl & "DOCUMENT: ORIGINAL" & nl & "Maiden Name: Lopez|Death|2002|DEATH CERTIFICATE|D4|11|V2"},
                     Joined(db.Rows("SELECT d.DocNumber, d.RecordDateTime, d.FileNumber, d.Notes, p.DeptName, k.DocumentID, i.Name, di.Book, di.Page, di.VolCert " &
                                    "FROM Documents d JOIN Departments p ON p.DeptID = d.DepartmentID JOIN ConversionKey k ON k.DocID = d.DocID AND k.Department = 'Death' " &
                                    "JOIN DocInstruments di ON di.DocID = d.DocID JOIN Instruments i ON i.InstrumentID = di.InstrumentID ORDER BY d.DocNumber")))
        ' Record 2002's last name is cut to exactly 50 characters, ending at "San Bar". Its
        ' missing SSN, place of death, cemetery, plot and informant are stored as empty strings,
        ' not NULLs.
        Assert.Equal({"2001|Death|Walter|Hale|male|123456789|1880-01-02|1951-02-03|County Hospital|IOOF Cemetery|B-12|Ada Hale",
                      "2002|Death|Ana|Ortiz de la Vega y Montenegro del Valle de San Bar|female||1890-06-09|1952-07-14||||"},
                     Joined(db.Rows("SELECT d.DocNumber, b.RecordType, b.FirstName, b.LastName, b.Gender, b.SSN, b.BirthDate, b.DeathDate, b.PlaceOfDeath, b.Cemetery, b.Plot, b.Informant " &
                                    "FROM BirthAndDeath b JOIN Documents d ON d.DocID = b.DocID ORDER BY d.DocNumber")))
        ' The last record's over-long last name is logged against its own document.
        Assert.Equal({"2002|2002|Value Too Long"},
                     Joined(db.Rows("SELECT d.DocNumber, l.DocNumber, l.Comment FROM ConversionLog l JOIN Documents d ON d.DocID = l.DocID WHERE l.Type = 'Truncation'")))
        ' Only 2001 has images. Its date 1951-02-05 gives Death\1951\Feb\05, with the day kept at
        ' two digits.
        Assert.Equal({"2001|1|2001-0001.tif|Death\1951\Feb\05"},
                     Joined(db.Rows("SELECT d.DocNumber, m.PageNumber, m.FileName, m.RelativePath FROM Images m JOIN Documents d ON d.DocID = m.DocID")))
        Assert.True(File.Exists(Path.Combine(db.Resources, "Images", "Death", "1951", "Feb", "05", "2001-0001.tif")))
        ' Moved: the emptied source folder goes too.
        Assert.False(Directory.Exists(Path.Combine(images, "Death", "2001")))
    End Sub

    <Fact>
    Public Sub BirthsAndDeathsButtonRunsBothFilesThoughVolCertIsANumberInOneAndTextInTheOther()
        Dim db As New TestDb
        Prepare(db, False)
        TestDb.Window.btnBirthsAndDeaths.PerformClick()
        Assert.Equal("Births and deaths: finished", TestDb.Log())
        ' Ordering by DocNumber puts the 100x births before the 200x deaths. Each row's
        ' department, record type and ConversionKey department must agree.
        Assert.Equal({"Birth|Birth|1001", "Birth|Birth|1002", "Death|Death|2001", "Death|Death|2002"},
                     Joined(db.Rows("SELECT p.DeptName, b.RecordType, k.DocumentID FROM Documents d JOIN Departments p ON p.DeptID = d.DepartmentID " &
                                    "JOIN BirthAndDeath b ON b.DocID = d.DocID JOIN ConversionKey k ON k.DocID = d.DocID ORDER BY d.DocNumber")))
    End Sub

    <Fact>
    Public Sub BirthAndDeathDatesHaveNoDefaultAndABadOneIsLogged()
        Dim logs As New List(Of ConversionLog)
        Dim template As New ConversionLog With {.DocNumber = "1001", .ConversionSection = "Birth"}
        Dim v As New BirthAndDeathValidator
        v.setDocID(1)
        ' Nothing is passed as the default date, so a date that fails to parse is left null rather
        ' than replaced with a fallback.
        v.setBirthDate("3/7/1950", DATE_FORMAT, Nothing, True, logs, template)
        ' February has no 30th, so this parse fails: DeathDate stays Nothing and exactly one log
        ' entry is added.
        v.setDeathDate("2/30/1951", DATE_FORMAT, Nothing, True, logs, template)
        Dim record = v.Validate()
        Assert.Equal(New Date(1950, 3, 7), record.BirthDate.Value)
        Assert.Null(record.DeathDate)
        Assert.Equal("Invalid Date", logs.Single().Comment)
    End Sub
End Class
