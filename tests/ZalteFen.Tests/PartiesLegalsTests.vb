''' <summary>
''' Parties and Legals read dbo.Object of tests/data/source/parties.sql against the documents, conversion keys,
''' legal and subdivisions of tests/data/parties.sql (what the Documents and Subdivisions jobs leave).
''' </summary>
Public Class PartiesLegalsTests
    ''' <summary>
    ''' xUnit creates a new class instance for each test, so each test gets a fresh destination
    ''' database.
    ''' </summary>
    Private ReadOnly db As New TestDb

    ''' <summary>
    ''' Loads the parties.sql destination rows, builds a separate source database from
    ''' source/parties.sql and points the window at it. It then clicks the given button and returns
    ''' the joined log.
    ''' </summary>
    Private Function Run(button As Windows.Forms.Button) As String
        db.RunFile("parties.sql")
        TestDb.Source("source/parties.sql")
        button.PerformClick()
        Return TestDb.Log()
    End Function

    <Fact>
    Public Sub PartiesButtonStoresGrantorsAndGranteesInSortOrderWithAddresses()
        Assert.Equal("Parties: finished", Run(TestDb.Window.btnParties))
        Dim parties = db.Rows("SELECT DocID, PartyType, SortOrder FROM Parties ORDER BY DocID, PartyType, SortOrder")
        ' SortOrder restarts at 1 for each document and party type. Document 1 has two type 1
        ' parties and document 2 has two type 2 parties.
        Assert.Equal({"1|1|1", "1|1|2", "1|2|1", "2|1|1", "2|2|1", "2|2|2"}, parties.Select(Function(r) String.Join("|", r)).ToArray())
        Dim names = db.Rows("SELECT PartyName, DocID, PartyType FROM Parties ORDER BY PartyName")
        Assert.Equal({"ACME LIEN CO|2|2", "DOE JANE|2|1", "FIRST BANK|1|2", "SMITH JOHN|1|1", "SMITH MARY|1|1", "TRUST CO|2|2"},
                     names.Select(Function(r) String.Join("|", r)).ToArray())
        Dim addresses = db.Rows("SELECT p.PartyName, a.Address1, a.Address2, a.City, a.State, a.Zip FROM PartyAddresses a JOIN Parties p ON p.PartyID = a.PartyID ORDER BY p.PartyName")
        ' Only two parties have addresses, and a missing Address2 prints empty.
        Assert.Equal({"FIRST BANK|PO Box 9|Suite 2|Tulsa|OK|74101", "SMITH JOHN|12 Main St||Austin|TX|78701"},
                     addresses.Select(Function(r) String.Join("|", r)).ToArray())
        ' The party of no document is logged, not stored.
        Dim missing = db.Rows("SELECT DocID, DocNumber, ConversionSection, Comment, Exception FROM ConversionLog").Single()
        ' The DocID of 0 and the message show that the row was refused at the DocID check instead
        ' of being inserted.
        Assert.Equal("0|29999999|Parties|Exception occurred writing party record|DocID needs to be set to a value", String.Join("|", missing))
        ' None of these source names may reach Parties.
        Assert.Equal(0, CInt(db.Scalar("SELECT COUNT(*) FROM Parties WHERE PartyName IN ('NOBODY', 'NO INSTRUMENT', 'NOT A PARTY')")))
    End Sub

    <Fact>
    Public Sub LegalsButtonStoresLegalsWithSubdivisionAndSortAfterTheExistingOnes()
        Assert.Equal("Legals: finished", Run(TestDb.Window.btnLegals))
        ' The new legals continue the Sort numbering after the rows that parties.sql already
        ' placed on document 1.
        Assert.Equal({"1|1", "1|2", "1|3", "2|1"}, db.Rows("SELECT DocID, Sort FROM Legals ORDER BY DocID, Sort").Select(Function(r) String.Join("|", r)).ToArray())
        Dim legals = db.Rows("SELECT l.DocID, l.Block, l.Lot, l.Twp, l.Rge, l.Sec, s.SubdivisionName, l.Notes FROM Legals l JOIN Subdivisions s ON s.SubdivisionID = l.SubdivisionID ORDER BY l.DocID, l.Block")
        ' An empty township, range or section prints as an empty field, and BLK1 is the truncated
        ' BLK10.
        Assert.Equal({"1|12|1|||14|RIVER BEND|TWP 12 NORTH", "1|3|7|12N|4W|05|OAK HILLS|NE4", "2|BLK1|2||||OAK HILLS|"},
                     legals.Select(Function(r) String.Join("|", r)).ToArray())
        ' The truncated block is logged against its document; the legal of no document is logged, not stored.
        Dim truncation = db.Rows("SELECT ConversionSection, Type, OriginalValue, NewValue, DocNumber FROM ConversionLog WHERE Type = 'Truncation'").Single()
        Assert.Equal("Legals|Truncation|BLK10|BLK1|2001-00102", String.Join("|", truncation))
        Dim missing = db.Rows("SELECT DocID, DocNumber, ConversionSection, Exception FROM ConversionLog WHERE Type = 'Exception'").Single()
        ' Only the first three fields are compared exactly; the exception text is matched by its
        ' prefix.
        Assert.Equal("0|29999999|Legals", String.Join("|", missing.Take(3)))
        Assert.StartsWith("DocID must be greater than zero", missing(3))
        ' The refused legal leaves no row with DocID 0.
        Assert.Equal(0, CInt(db.Scalar("SELECT COUNT(*) FROM Legals WHERE DocID = 0")))
    End Sub
End Class
