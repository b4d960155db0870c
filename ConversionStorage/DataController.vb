' Stores the Domain objects in the review storage database (tables in Schema.sql).
' Every call opens its own SqlConnection on the string set by CreateConnectionString, runs
' parameterised commands and closes it again, so a stored row is committed before the call
' returns (callers read the new ID back with IDENT_CURRENT on their own connection).
' Nothing, a nullable without a value and DateTime.MinValue are written as NULL.
Namespace Global.ConversionStorage

    Public Class DataController

        ''' <summary>
        ''' Holds the connection string every helper below opens. It stays Nothing until
        ''' CreateConnectionString runs. Because it is Shared, one call redirects all later stores
        ''' and reads of every nested class at once.
        ''' </summary>
        Private Shared connectionString As String

        ''' <summary>Sets the destination database, built like SQLCLIENT_CONSTR.</summary>
        Public Shared Sub CreateConnectionString(server As String, database As String)
            ' The server and database names go into the string as given, so server "srv" and
            ' database "review" give "Data Source=srv;Initial Catalog=review;Integrated
            ' Security=SSPI;". SSPI logs in with the Windows account the process runs under, so no
            ' user name or password is kept.
            connectionString = "Data Source=" & server & ";Initial Catalog=" & database & ";Integrated Security=SSPI;"
        End Sub

#Region "Helpers"

        ''' <summary>
        ''' Returns an already open connection that the caller owns and must dispose, and every
        ''' helper here does that with Using. If CreateConnectionString has not run yet, the
        ''' connection has no string and Open throws before any command is built.
        ''' </summary>
        Private Shared Function Open() As SqlConnection
            Dim con As New SqlConnection(connectionString)
            con.Open()
            Return con
        End Function

        ''' <summary>
        ''' Maps a value to what goes into a parameter. A Nullable without a value boxes to Nothing
        ''' when passed as Object, so the first test covers nullable members too. Zero, False and
        ''' empty strings pass through unchanged and are stored as such, not as NULL.
        ''' </summary>
        Private Shared Function DbValue(v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            ' The TypeOf test matches both a plain Date and a Date? that has a value, so
            ' Date.MinValue, the default of an unset Date member, is stored as NULL in either
            ' case.
            If TypeOf v Is Date AndAlso CDate(v) = Date.MinValue Then Return DBNull.Value
            Return v
        End Function

        ''' <summary>A command whose parameters @p0, @p1, ... hold values.</summary>
        Private Shared Function Command(con As SqlConnection, sql As String, values As IEnumerable(Of Object)) As SqlCommand
            Dim cmd As New SqlCommand(sql, con)
            ' Numbering follows the order in which values are enumerated, so callers must write
            ' their SQL placeholders in the same order. InsertRows and Update build both from one
            ' loop to keep them aligned.
            Dim n As Integer = 0
            For Each v In values
                ' Every value passes through DbValue here, so callers never convert Nothing or
                ' empty dates themselves.
                cmd.Parameters.AddWithValue("@p" & n, DbValue(v))
                n += 1
            Next
            Return cmd
        End Function

        ''' <summary>Inserts one row per entry; an entry lists column, value, column, value, ...</summary>
        Private Shared Sub InsertRows(table As String, rows As IEnumerable(Of Object()))
            ' A Nothing list returns before any connection is opened. An empty list opens and
            ' closes one connection and writes nothing.
            If rows Is Nothing Then Return
            ' One connection serves the whole batch, but each row is its own INSERT with no
            ' transaction around them. If the third row fails, the first two stay stored and the
            ' exception leaves the method.
            Using con = Open()
                For Each pairs In rows
                    Dim cols As New List(Of String), names As New List(Of String), vals As New List(Of Object)
                    ' Entries must have an even length, with column names at even indexes and each
                    ' value right after its name. An odd length makes pairs(i + 1) run past the
                    ' end and throw before that row is sent.
                    For i = 0 To pairs.Length - 1 Step 2
                        cols.Add(CStr(pairs(i)))
                        ' The placeholder index is the pair index, i \ 2, which is also the
                        ' position the value takes in vals, so the counter in Command gives it the
                        ' same name. For i = 4 the column and its value both become @p2.
                        names.Add("@p" & (i \ 2))
                        vals.Add(pairs(i + 1))
                    Next
                    ' For table "Subdivisions" and the entry {"SubdivisionName", "Oak", "SubCode",
                    ' "O1", "Description", Nothing}, this sends "INSERT INTO Subdivisions
                    ' (SubdivisionName, SubCode, Description) VALUES (@p0, @p1, @p2)" with @p2 set
                    ' to DBNull. Table and column names are written into the text, and only the
                    ' values travel as parameters.
                    Using cmd = Command(con, "INSERT INTO " & table & " (" & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", names) & ")", vals)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End Sub

        Private Shared Sub Insert(table As String, ParamArray pairs() As Object)
            ' Wraps the ParamArray as a one-entry batch so single-row stores share the code of
            ' InsertRows. Each call still opens and closes its own connection.
            InsertRows(table, New Object()() {pairs})
        End Sub

        ''' <summary>Updates the row whose keyColumn equals key with the column, value pairs.</summary>
        Private Shared Sub Update(table As String, keyColumn As String, key As Integer, pairs() As Object)
            ' Builds "column = @pN" for each pair with the same numbering InsertRows uses, so
            ' pairs need the same even-length, name-then-value layout.
            Dim sets As New List(Of String), vals As New List(Of Object)
            For i = 0 To pairs.Length - 1 Step 2
                sets.Add(CStr(pairs(i)) & " = @p" & (i \ 2))
                vals.Add(pairs(i + 1))
            Next
            ' The key is added after all pair values, so its placeholder is the last index. The 34
            ' pairs of Documents.Columns fill @p0 to @p33, and the key becomes @p34 in the WHERE
            ' clause.
            vals.Add(key)
            ' The affected row count is discarded. A key that matches no row changes nothing and
            ' raises no error, and a key shared by several rows updates all of them.
            Using con = Open(), cmd = Command(con, "UPDATE " & table & " SET " & String.Join(", ", sets) & " WHERE " & keyColumn & " = @p" & (vals.Count - 1), vals)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>The first row of a query as column -> value (NULL as Nothing), or Nothing when there is none.</summary>
        Private Shared Function ReadRow(sql As String, ParamArray values() As Object) As Dictionary(Of String, Object)
            ' The reader, command and connection are disposed in reverse order when the block
            ' exits, including on the early Return, so no connection stays open after the call.
            Using con = Open(), cmd = Command(con, sql, values), r = cmd.ExecuteReader()
                ' Only the first row is read, and any further rows the query returns are ignored.
                If Not r.Read() Then Return Nothing
                ' Keys ignore case, so lookups such as r("DocID") match the column whatever its
                ' casing. If two result columns share a name, the later one overwrites the
                ' earlier.
                Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For i = 0 To r.FieldCount - 1
                    ' DBNull becomes Nothing, so callers test a single empty marker. A column the
                    ' query does not return is not a key, and looking it up throws
                    ' KeyNotFoundException.
                    row(r.GetName(i)) = If(r.IsDBNull(i), Nothing, r.GetValue(i))
                Next
                Return row
            End Using
        End Function

        ''' <summary>
        ''' Turns a value read from a row into Date?: Nothing gives a Date? without a value, and
        ''' anything else goes through CDate. This keeps NULL apart from a real date for the Date?
        ''' members.
        ''' </summary>
        Private Shared Function NDate(v As Object) As Date?
            If v Is Nothing Then Return Nothing
            Return CDate(v)
        End Function

        ''' <summary>
        ''' Works like NDate for Decimal? members: NULL gives no value, otherwise CDec, so a stored
        ''' 0 stays 0 and is not confused with NULL.
        ''' </summary>
        Private Shared Function NDec(v As Object) As Decimal?
            If v Is Nothing Then Return Nothing
            Return CDec(v)
        End Function

        ''' <summary>A parent ID of 0 marks a root folder, stored as NULL.</summary>
        Private Shared Function ParentOrNull(id As Integer) As Object
            ' CObj makes both branches Object. Without it, If would type the result as Integer and
            ' Nothing would become 0 instead of NULL. ParentID 0 gives Nothing, which DbValue
            ' writes as NULL, while 7 is stored as 7.
            Return If(id = 0, Nothing, CObj(id))
        End Function

#End Region

        Public Class Documents
            ''' <summary>
            ''' DocNumber "123" is stored in DocNumberPadded as seventeen zeros followed by "123".
            ''' PadLeft never shortens, so a number of 20 or more characters is stored unchanged.
            ''' </summary>
            Public Const PaddedWidth As Integer = 20

            ''' <summary>
            ''' StoreDocument and UpdateDocument both use this list, so an insert and an update
            ''' write exactly the same columns. DocID is not in the list, so an insert never sets it
            ''' and an update never changes it.
            ''' </summary>
            Private Shared Function Columns(d As Domain.Document) As Object()
                ' DocNumberPadded is derived here rather than held on Document, so it is
                ' recomputed on every store and update. A Nothing DocNumber leaves both columns
                ' NULL.
                Return New Object() {"DocNumber", d.DocNumber, "DocNumberPadded", If(d.DocNumber Is Nothing, Nothing, d.DocNumber.PadLeft(PaddedWidth, "0"c)),
                    "OldDocNumber", d.OldDocNumber, "DepartmentID", d.DepartmentID, "DocumentDate", d.DocumentDate,
                    "RecordDateTime", d.RecordDateTime, "CustomerID", d.CustomerID, "ReceiptID", d.ReceiptID,
                    "ReceivedFrom", d.ReceivedFrom, "ReturnTo", d.ReturnTo, "ReturnAdd1", d.ReturnAdd1, "ReturnAdd2", d.ReturnAdd2,
                    "ReturnCity", d.ReturnCity, "ReturnState", d.ReturnState, "ReturnZip", d.ReturnZip, "DateReturned", d.DateReturned,
                    "Pages", d.Pages, "Paid", d.Paid, "Notes", d.Notes, "Consideration", d.Consideration, "UCCDesc", d.UCCDesc,
                    "ReleasedBy", d.ReleasedBy, "FileNumber", d.FileNumber, "TitleNumber", d.TitleNumber, "Exempt", d.Exempt,
                    "Charged", d.Charged, "CreateDateTime", d.CreateDateTime, "CreatorID", d.CreatorID,
                    "LastModDateTime", d.LastModDateTime, "LastModID", d.LastModID, "ValidatedDate", d.ValidatedDate,
                    "ExpirationDate", d.ExpirationDate, "MortgageAmount", d.MortgageAmount, "eVendorID", d.eVendorID}
            End Function

            ''' <summary>
            ''' d.DocID is not written, so a Document built only for insert can leave it at 0.
            ''' </summary>
            Public Shared Sub StoreDocument(d As Domain.Document)
                InsertRows("Documents", New Object()() {Columns(d)})
            End Sub

            ''' <summary>
            ''' The row is found by d.DocID, so the Document must carry the ID of an existing row,
            ''' for example one returned by GetDocument. A freshly built Document has 0 there.
            ''' </summary>
            Public Shared Sub UpdateDocument(d As Domain.Document)
                Update("Documents", "DocID", d.DocID, Columns(d))
            End Sub

            ''' <summary>The document with this number in this department, or Nothing.</summary>
            Public Shared Function GetDocument(docNumber As String, deptID As Integer) As Domain.Document
                ' The SQL has no ORDER BY. If several documents share the number within one
                ' department, which of them comes back is not fixed.
                Dim r = ReadRow("SELECT * FROM Documents WHERE DocNumber = @p0 AND DepartmentID = @p1", docNumber, deptID)
                If r Is Nothing Then Return Nothing
                ' Nullable members go through NDate and NDec so that NULL stays "no value". The
                ' other members take the raw value, and a NULL there converts to the type's
                ' default: a NULL RecordDateTime reads as Date.MinValue, a NULL CustomerID as 0
                ' and a NULL Exempt as False.
                Return New Domain.Document With {.DocID = r("DocID"), .DocNumber = r("DocNumber"), .OldDocNumber = r("OldDocNumber"),
                    .DepartmentID = r("DepartmentID"), .DocumentDate = NDate(r("DocumentDate")), .RecordDateTime = r("RecordDateTime"),
                    .CustomerID = r("CustomerID"), .ReceiptID = r("ReceiptID"), .ReceivedFrom = r("ReceivedFrom"), .ReturnTo = r("ReturnTo"),
                    .ReturnAdd1 = r("ReturnAdd1"), .ReturnAdd2 = r("ReturnAdd2"), .ReturnCity = r("ReturnCity"), .ReturnState = r("ReturnState"),
                    .ReturnZip = r("ReturnZip"), .DateReturned = NDate(r("DateReturned")), .Pages = r("Pages"), .Paid = NDec(r("Paid")),
                    .Notes = r("Notes"), .Consideration = NDec(r("Consideration")), .UCCDesc = r("UCCDesc"), .ReleasedBy = r("ReleasedBy"),
                    .FileNumber = r("FileNumber"), .TitleNumber = r("TitleNumber"), .Exempt = r("Exempt"), .Charged = r("Charged"),
                    .CreateDateTime = r("CreateDateTime"), .CreatorID = r("CreatorID"), .LastModDateTime = r("LastModDateTime"),
                    .LastModID = r("LastModID"), .ValidatedDate = NDate(r("ValidatedDate")), .ExpirationDate = NDate(r("ExpirationDate")),
                    .MortgageAmount = NDec(r("MortgageAmount")), .eVendorID = r("eVendorID")}
            End Function
        End Class

        Public Class DocumentInstruments
            Private Shared Function Columns(di As Domain.DocumentInstrument) As Object()
                ' The domain's DocumentId and InstrumentId go to the DocID and InstrumentID
                ' columns. DocInstrumentID is left out, so inserts never set it and updates never
                ' change it.
                Return New Object() {"DocID", di.DocumentId, "InstrumentID", di.InstrumentId, "Book", di.Book, "Page", di.Page,
                    "VolCert", di.VolCert, "IsPrimary", di.IsPrimary}
            End Function

            Public Shared Sub StoreDocumentInstrument(di As Domain.DocumentInstrument)
                InsertRows("DocInstruments", New Object()() {Columns(di)})
            End Sub

            Public Shared Sub UpdateDocumentInstrument(di As Domain.DocumentInstrument)
                ' The DocumentInstrument must carry the DocInstrumentID of an existing row. A
                ' freshly built one has 0 there.
                Update("DocInstruments", "DocInstrumentID", di.DocInstrumentID, Columns(di))
            End Sub

            ''' <summary>The DocInstruments row with this DocInstrumentID, or Nothing.</summary>
            Public Shared Function GetDocInstrument(id As Integer) As Domain.DocumentInstrument
                Dim r = ReadRow("SELECT * FROM DocInstruments WHERE DocInstrumentID = @p0", id)
                If r Is Nothing Then Return Nothing
                ' Members are read by column name, with DocID feeding DocumentId. A NULL in any of
                ' these columns converts to 0, Nothing or False.
                Return New Domain.DocumentInstrument With {.DocInstrumentID = r("DocInstrumentID"), .DocumentId = r("DocID"),
                    .InstrumentId = r("InstrumentID"), .Book = r("Book"), .Page = r("Page"), .VolCert = r("VolCert"), .IsPrimary = r("IsPrimary")}
            End Function
        End Class

        Public Class Instruments
            Public Shared Sub StoreInstrument(i As Domain.Instrument)
                ' Writes one row per call on its own connection, each property to the column of
                ' the same name. Integer IDs of 0 are stored as 0, not NULL.
                Insert("Instruments", "Name", i.Name, "Code", i.Code, "BookTypeID", i.BookTypeID, "FeeStructureID", i.FeeStructureID,
                    "FieldGroupID", i.FieldGroupID, "WorkflowSchemaID", i.WorkflowSchemaID, "FileNumberGroupID", i.FileNumberGroupID,
                    "eRecordingSchemaID", i.eRecordingSchemaID, "Party1", i.Party1, "Party2", i.Party2, "DocLabel2", i.DocLabel2,
                    "eRecord", i.eRecord, "ExportToiDoc", i.ExportToiDoc, "HasLabelsDefined", i.HasLabelsDefined, "LienSearch", i.LienSearch,
                    "MortgageReg", i.MortgageReg, "PT55", i.PT55, "SalesReport", i.SalesReport, "ShowAssessorTab", i.ShowAssessorTab,
                    "ShowCollateralTab", i.ShowCollateralTab, "ShowExtendedTab", i.ShowExtendedTab)
            End Sub
        End Class

        Public Class Subdivisions
            Public Shared Sub StoreSubdivision(s As Domain.Subdivision)
                ' Name and Code are written to the SubdivisionName and SubCode columns.
                Insert("Subdivisions", "SubdivisionName", s.Name, "SubCode", s.Code, "Description", s.Description)
            End Sub
        End Class

        Public Class Customers
            Public Shared Sub StoreCustomer(c As Domain.Customer)
                ' The Cust prefix of the property names is dropped in the column names, so
                ' CustName goes to Name and CustCredit goes to Credit.
                Insert("Customers", "Name", c.CustName, "Address1", c.CustAddress1, "Address2", c.CustAddress2, "City", c.CustCity,
                    "State", c.CustState, "Zip", c.CustZip, "Phone", c.CustPhone, "Fax", c.CustFax, "EMail", c.CustEmail,
                    "ExternalID", c.ExternalID, "Contact", c.Contact, "Notes", c.Notes, "Credit", c.CustCredit, "Debit", c.CustDebit,
                    "PrintReturnLabels", c.CustPrintReturnLabels)
            End Sub
        End Class

        Public Class Parties
            Public Shared Sub StoreParty(p As Domain.Party)
                ' PartyType and SortOrder are Integer?, so without a value they are stored as
                ' NULL. DocumentID goes to the DocID column.
                Insert("Parties", "DocID", p.DocumentID, "PartyName", p.PartyName, "PartyType", p.PartyType, "SortOrder", p.SortOrder)
            End Sub
        End Class

        Public Class PartyAddresses
            Public Shared Sub StorePartyAddress(a As Domain.PartyAddress)
                Insert("PartyAddresses", "PartyID", a.PartyID, "Address1", a.Address1, "Address2", a.Address2, "City", a.City,
                    "State", a.State, "Zip", a.Zip)
            End Sub
        End Class

        Public Class Legals
            Public Shared Sub StoreLegal(l As Domain.Legal)
                ' LegalSort goes to the Sort column. Integer members such as CityID and
                ' SubdivisionID are stored as 0 when unset, not as NULL.
                Insert("Legals", "DocID", l.DocID, "Sort", l.LegalSort, "Block", l.Block, "Lot", l.Lot, "Twp", l.Twp, "Rge", l.Rge,
                    "Sec", l.Sec, "Legal", l.Legal, "LegalCompare", l.LegalCompare, "Notes", l.Notes, "Custom1", l.Custom1,
                    "Custom2", l.Custom2, "Custom3", l.Custom3, "Page", l.Page, "AbstractNumber", l.AbstractNumber, "CityID", l.CityID,
                    "SubdivisionID", l.SubdivisionID, "SurveyName", l.SurveyName)
            End Sub
        End Class

        Public Class ConversionLogProvider
            Public Shared Sub StoreConversionLog(l As Domain.ConversionLog)
                ' Wraps one log in a list so that single and batch writes share one path.
                StoreConversionLogs(New List(Of Domain.ConversionLog) From {l})
            End Sub

            Public Shared Sub StoreConversionLogs(logs As List(Of Domain.ConversionLog))
                If logs Is Nothing Then Return
                ' ToList runs every lambda before InsertRows opens its connection. A Nothing
                ' element therefore throws NullReferenceException here, and no row of the batch is
                ' written.
                InsertRows("ConversionLog", logs.Select(Function(l) New Object() {"DocID", l.DocID, "DocNumber", l.DocNumber,
                    "ConversionSection", l.ConversionSection, "Type", l.Type, "Comment", l.Comment, "Exception", l.Exception,
                    "InnerException", l.InnerException, "OriginalValue", l.OriginalValue, "NewValue", l.NewValue}).ToList())
            End Sub
        End Class

        Public Class ConversionKeyProvider
            Public Shared Sub StoreConversionKey(k As Domain.ConversionKey)
                ' DocID is an Integer, while DocumentID, Department and AttachmentID are strings.
                ' Each is stored as given in the column of the same name.
                Insert("ConversionKey", "DocID", k.DocID, "DocumentID", k.DocumentID, "Department", k.Department, "AttachmentID", k.AttachmentID)
            End Sub
        End Class

        Public Class EventLogProvider
            Public Shared Sub StoreEventLogs(logs As List(Of Domain.EventLog))
                If logs Is Nothing Then Return
                ' An EventDateTime left at Date.MinValue is stored as NULL. As with every batch
                ' here, one connection carries all rows without a transaction.
                InsertRows("EventLogs", logs.Select(Function(e) New Object() {"Title", e.Title, "Details", e.Details, "ItemType", e.ItemType,
                    "UserID", e.UserID, "ItemID", e.ItemID, "EventDateTime", e.EventDateTime, "WorkStation", e.WorkStation}).ToList())
            End Sub
        End Class

        Public Class Receipt
            Public Shared Sub StoreReceipt(r As Domain.Receipt)
                ' Amount is a plain Decimal, so an unset amount is stored as 0 rather than NULL.
                Insert("Receipts", "ReceiptNumber", r.ReceiptNumber, "ReceiptDateTime", r.ReceiptDateTime, "Amount", r.Amount)
            End Sub
        End Class

        Public Class ReceiptItem
            Public Shared Sub StoreReceiptItems(items As List(Of Domain.ReceiptItem))
                If items Is Nothing Then Return
                ' Each item becomes one row on the shared batch connection, and a ChargeTotal of 0
                ' is stored as 0.
                InsertRows("ReceiptItems", items.Select(Function(i) New Object() {"ReceiptID", i.ReceiptID, "DocID", i.DocID,
                    "InstrumentID", i.InstrumentID, "ChargeTotal", i.ChargeTotal}).ToList())
            End Sub
        End Class

        Public Class Transaction
            Public Shared Sub StoreTransactions(items As List(Of Domain.Transaction))
                If items Is Nothing Then Return
                ' The domain's DocID goes to the DocumentID column, unlike most tables here, which
                ' name it DocID.
                InsertRows("Transactions", items.Select(Function(t) New Object() {"ReceiptID", t.ReceiptID, "ReceiptItemID", t.ReceiptItemID,
                    "DocumentID", t.DocID, "AccountID", t.AccountID, "Amount", t.Amount, "PaymentType", t.PaymentType}).ToList())
            End Sub
        End Class

        Public Class BookVaultListing
            Public Shared Sub StoreBookVaultListing(l As Domain.BookVaultListing)
                ' ParentOrNull turns a ParentID of 0 into NULL, so that listing is stored as a
                ' root.
                Insert("BookVault", "Name", l.Name, "ParentID", ParentOrNull(l.ParentID), "Restricted", l.Restricted, "Active", l.Active)
            End Sub

            Public Shared Sub StoreBookVaultListings(l As Domain.BookVaultListing)
                ' Takes a single listing and does exactly what StoreBookVaultListing does.
                StoreBookVaultListing(l)
            End Sub
        End Class

        Public Class BookVaultImages
            Public Shared Sub StoreBookVaultImages(i As Domain.BookVaultImage)
                ' CreatedDocID is Integer?, so an image whose CreatedDocID has no value is stored
                ' with NULL there.
                Insert("BookVaultImages", "BookVaultListingID", i.BookVaultListingID, "RelativePath", i.RelativePath,
                    "FileName", i.FileName, "PageNumber", i.PageNumber, "CreatedDocID", i.CreatedDocID)
            End Sub
        End Class

        Public Class HistoricalIndexListings
            Public Shared Sub StoreHistoricalIndexListing(l As Domain.HistoricalIndexListing)
                ' Follows the same root rule as BookVault: a ParentID of 0 is stored as NULL.
                Insert("HistoricalIndexListings", "Name", l.Name, "ParentID", ParentOrNull(l.ParentID), "Restricted", l.Restricted)
            End Sub
        End Class

        Public Class HistoricalIndexImages
            Public Shared Sub StoreHistoricalIndexImage(i As Domain.HistoricalIndexImage)
                Insert("HistoricalIndexImages", "HistoricalIndexListingID", i.HistoricalIndexListingID, "RelativePath", i.RelativePath,
                    "FileName", i.FileName, "PageNumber", i.PageNumber)
            End Sub
        End Class

        Public Class BirthAndDeath
            Public Shared Sub StoreBirthAndDeath(b As Domain.BirthAndDeath)
                ' BirthDate and DeathDate are Date?, so missing dates are stored as NULL.
                Insert("BirthAndDeath", "DocID", b.DocID, "RecordType", b.RecordType, "FirstName", b.FirstName, "MiddleName", b.MiddleName,
                    "LastName", b.LastName, "Gender", b.Gender, "SSN", b.SSN, "BirthDate", b.BirthDate, "DeathDate", b.DeathDate,
                    "City", b.City, "County", b.County, "Father", b.Father, "Mother", b.Mother, "Informant", b.Informant,
                    "PlaceOfDeath", b.PlaceOfDeath, "Cemetery", b.Cemetery, "Plot", b.Plot)
            End Sub
        End Class

        Public Class MarriageLicense
            Public Shared Sub StoreLicenses(l As Domain.MarriageLicense)
                ' The RecordeByTitle property feeds the RecordedByTitle column. The five Date?
                ' members are stored as NULL when they have no value, while Integer members such
                ' as IssuedBy are stored as 0 when unset.
                Insert("MarriageLicenses", "LicenseNumber", l.LicenseNumber, "DocID", l.DocID, "RecordedDocID", l.RecordedDocID,
                    "IssuedBy", l.IssuedBy, "ReturnedBy", l.ReturnedBy, "RecordedBy", l.RecordedBy, "CeremonyState", l.CeremonyState,
                    "ApplicationDate", l.ApplicationDate, "MarriageDate", l.MarriageDate, "ReturnedDate", l.ReturnedDate,
                    "IssueDate", l.IssueDate, "RecordedDate", l.RecordedDate, "IssuedByTitle", l.IssuedByTitle,
                    "IssuedByCounty", l.IssuedByCounty, "CeremonyType", l.CeremonyType, "MaritalStatus", l.MaritalStatus,
                    "HowRelated", l.HowRelated, "CeremonyCity", l.CeremonyCity, "CeremonyCounty", l.CeremonyCounty,
                    "ReturnedByTitle", l.ReturnedByTitle, "RecordedByTitle", l.RecordeByTitle, "ResidenceStreet", l.ResidenceStreet,
                    "ResidenceCity", l.ResidenceCity, "ResidenceZip", l.ResidenceZip, "MarriageLocation", l.MarriageLocation,
                    "AreApplicantsRelated", l.AreApplicantsRelated, "HadCounciling", l.HadCounciling)
            End Sub
        End Class

        Public Class MarriageParty
            Public Shared Sub StoreMarriageParties(parties As List(Of Domain.MarriageParty))
                If parties Is Nothing Then Return
                ' MarrigeCount feeds the MarriageCount column. DOB and DateEnded are plain Date,
                ' so when left at Date.MinValue they are stored as NULL through DbValue.
                InsertRows("MarriageParties", parties.Select(Function(p) New Object() {"LicenseID", p.LicenseID, "Type", p.Type,
                    "FirstName", p.FirstName, "MiddleName", p.MiddleName, "LastName", p.LastName, "Suffix", p.Suffix,
                    "MaidenName", p.MaidenName, "BirthName", p.BirthName, "AltFirstName", p.AltFirstName,
                    "AltMiddleName", p.AltMiddleName, "AltLastName", p.AltLastName, "SSN", p.SSN, "DOB", p.DOB, "Gender", p.Gender,
                    "Street", p.Street, "City", p.City, "State", p.State, "Zip", p.Zip, "ResidenceCounty", p.ResidenceCounty,
                    "EmailAddress", p.EmailAddress, "Telephone", p.Telephone, "POB", p.POB, "POBText", p.POBText, "BirthPlace", p.BirthPlace,
                    "BirthCounty", p.BirthCounty, "BirthCity", p.BirthCity, "MarriageCount", p.MarrigeCount, "Education", p.Education,
                    "College", p.College, "EndReasonID", p.EndReasonID, "DateEnded", p.DateEnded, "ApproximateEndDate", p.ApproximateEndDate,
                    "CourtType", p.CourtType, "PreviousMarriageLocation", p.PreviousMarriageLocation, "PreviousPartner", p.PreviousPartner,
                    "RaceID", p.RaceID, "ProofTypeID", p.ProofTypeID, "ProofDescription", p.ProofDescription, "ProofAge", p.ProofAge,
                    "Classification", p.Classification, "FelonyLocation", p.FelonyLocation, "HasFelonyConviction", p.HasFelonyConviction,
                    "IsFirstMarriage", p.IsFirstMarriage, "RelatedToApplicant", p.RelatedToApplicant, "DelinquentSupport", p.DelinquentSupport,
                    "DivorcedLast30", p.DivorcedLast30, "EitherMarried", p.EitherMarried, "OtherNotMarried", p.OtherNotMarried,
                    "VoluntaryContribution", p.VoluntaryContribution}).ToList())
            End Sub
        End Class

        Public Class MarriagePartyParent
            Public Shared Sub StoreMarriagePartyParents(parents As List(Of Domain.MarriagePartyParent))
                If parents Is Nothing Then Return
                ' The Type property feeds the TypeID column.
                InsertRows("MarriagePartyParents", parents.Select(Function(p) New Object() {"PartyID", p.PartyID, "TypeID", p.Type,
                    "FirstName", p.FirstName, "MiddleName", p.MiddleName, "LastName", p.LastName, "FullName", p.FullName,
                    "MaidenName", p.MaidenName, "Location", p.Location, "POB", p.POB, "Address", p.Address, "City", p.City,
                    "State", p.State, "Zip", p.Zip}).ToList())
            End Sub
        End Class

        Public Class MarriageWitness
            Public Shared Sub StoreMarriageWitnesses(witnesses As List(Of Domain.MarriageWitness))
                If witnesses Is Nothing Then Return
                ' Each witness becomes one row. State and Type are Integer and are stored as 0
                ' when unset.
                InsertRows("MarriageWitnesses", witnesses.Select(Function(w) New Object() {"LicenseID", w.LicenseID, "Type", w.Type,
                    "Name", w.Name, "FirstName", w.FirstName, "LastName", w.LastName, "Title", w.Title,
                    "CredentialsRecorded", w.CredentialsRecorded, "Street", w.Street, "City", w.City, "County", w.County,
                    "State", w.State, "Zip", w.Zip, "TelephoneNumber", w.TelephoneNumber}).ToList())
            End Sub
        End Class

        Public Class Images
            Public Shared Sub StoreImage(i As Domain.Image)
                ' Writes one image row per call on its own connection, with DocID and PageNumber
                ' stored as given.
                Insert("Images", "DocID", i.DocID, "PageNumber", i.PageNumber, "FileName", i.FileName, "RelativePath", i.RelativePath)
            End Sub
        End Class

    End Class

End Namespace
