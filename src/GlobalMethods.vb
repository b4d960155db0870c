' Shared helpers for converting records into a SQL Server database. One-row lookups turn names,
' codes and numbers into integer ids and return 0 when nothing matches, while the Insert and
' Update methods write domain objects through DataController or plain SQL. The Parse,
' GetDataField, getDataFieldAs and Format methods turn source text and reader columns into typed
' values; the Parse methods either throw or record the problem as a ConversionLog entry in a
' caller's list or writer, while WriteConversionLog stores an entry at once. The Do...Report subs
' build balancing reports into the module-level mReportFile and mReportWriter, which
' WriteReportEntry writes to, so a report sub has to open them before any entry is written.
' Lookups run on a connection the caller has already opened, except SharedConnection, which builds
' and opens its own; UpdateStatus throttles label updates on the main form, and its count
' overloads share previousCount.
Imports ConversionStorage.Domain
Imports ConversionStorage
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Text.RegularExpressions
Imports System.Globalization

Public Module GlobalMethods

    ''' <summary>
    ''' SharedConnection replaces the [database] and [server] tokens of SQL_CONSTR with Replace and
    ''' uses the result as an OleDb connection string; SQLCLIENT_CONSTR carries the same tokens in
    ''' SqlClient syntax. Integrated Security=SSPI signs in with the Windows account running the
    ''' program, so these two strings hold no user name.
    ''' </summary>
    Public Const SQL_CONSTR As String = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];"
    Public Const SQLCLIENT_CONSTR As String = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
    Public Const JET_CONSTR As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=[FilePath]\[Database];"
    Public Const ACE_CONSTR As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=[FilePath]\[Database];Persist Security Info=False;"
    Public Const TEXT_CONSTR As String = "Driver={Microsoft Text-Treiber (*.txt; *.csv)};dbq="
    Public Const TEXT_CONSTREX As String = "Driver={Microsoft Text Driver (*.txt; *.csv)};dbq=[path];Extended properties='text;HDR=YES;IMEX=1'"
    Public Const VFP_CONSTR As String = "Driver={Microsoft dBASE Driver (*.dbf)};DriverID=277;Dbq="
    Public Const VFP_OLEDB_CONSTR As String = "Provider=vfpoledb;Data Source=C:\MyDataDirectory\;Collating Sequence=general;"
    Public Const ORCL_CONSTR As String = "Data Source=(DESCRIPTION=(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST=[server])(PORT=1521)))(CONNECT_DATA=(SERVER=DEDICATED)(SERVICE_NAME=[database])));User Id=RECORDER;Password=RECORDER;"
    Public Const DSN_CONSTR As String = "DSN=RECO;Uid=RECORDER;Pwd=RECORDER;"

    Public ConnectedToDB As Boolean

    Public Enum CopyOrMoveImage
        CopyOverwrite = 0
        CopySkip = 1
        [Move] = 2
    End Enum

    Friend mLogWriter As StreamWriter
    Friend mLogFile As FileStream
    ''' <summary>
    ''' mReportFile and mReportWriter are shared by the Do...Report subs and WriteReportEntry. Each
    ''' report sub assigns a new FileStream opened with FileMode.Create, so an older report with the
    ''' same file name is overwritten, and the fields hold only one open report at a time.
    ''' </summary>
    Friend mReportFile As FileStream
    Friend mReportWriter As StreamWriter

    Friend mWarning As Boolean

    ''' <summary>
    ''' A member's ToString is stored as the ConversionSection text of a log entry; for example
    ''' ConversionSections.Images is written as "Images".
    ''' </summary>
    Public Enum ConversionSections
        Conversion
        Customers
        Documents
        Images
        Instruments
        Lookups
        Legals
        Marriage
        Parties
        Related
        Titles
        HistoricalIndexListings
        HistoricalIndexImages
        Birth
        Death
        Subdivisions
    End Enum

    ''' <summary>
    ''' A member's ToString becomes the Type text of a log entry. DoConversionReport turns
    ''' Record_Balancing into "Record Balancing" by replacing the underscore, and that spaced text
    ''' is what its opening DELETE removes on the next run.
    ''' </summary>
    Public Enum EventType
        Start_Conversion
        Start_Section
        Exception
        Invalid_Entry
        Truncation
        No_Parent_Record
        File_Not_Found
        End_Section
        Record_Balancing
        End_Conversion
        Data_Correction
    End Enum

    Public Enum DocumentFields
        DocNumber
        RecordDateTime
        DocumentDate
        ReceivedFrom
        ReturnTo
        ReturnAdd1
        ReturnAdd2
        ReturnCity
        ReturnState
        ReturnZip
        DateReturned
        Pages
        Paid
        Notes
        Consideration
        UCCDesc
        ReleasedBy
        FileNumber
        TitleNumber
        CreateDateTime
        LastModDateTime
        ValidatedDate
        oldDocNumber
    End Enum

    Public Enum DocInstFields
        Book
        Page
        VolCert
        InstrumentID
        DocID
    End Enum

    Public Enum ImageFields
        RelativePath
        FileName
        PageNumber
        ImageTypeID
        LastModfied
        DocID
    End Enum

    Public Enum PartyFields
        PartyName
        PartyType
        SortOrder
        DocID
    End Enum

    Public Enum LegalFields
        Block
        Lot
        Twp
        Rge
        Sec
        Legal
        LegalCompare
        Notes
        Custom1
        Custom2
        Custom3
        Page
        Sort
        AbstractNumber
        SurveyName
        CityID
        SubdivisionID
        DocID
    End Enum

    Public Enum InstrumentFields
        Name
        Code
        Party1
        Party2
        BookTypeID
        FeeStructureID
        DocLabel
        DocLabel2
    End Enum

    Public Enum MarriageLicenseFields
        LicenseNumber
        ApplicationDate
        MarriageDate
        IssuedBy
        IssuedByTitle
        IssuedByCounty
        CeremonyType
        AreApplicantsRelated
        MarritalStatus
        HowRelated
        CeremonyCity
        CeremonyCounty
        CeremonyState
        RecordedDocID
        DocID
        ReturnedDate
        ReturnedBy
        ReturnedByTitle
        ResidenceStreet
        ResidenceCity
        ResidenceState
        ResidenceZip
        HadCounceling
        IssueDate
        MarriageLocation
        RecordedDate
        RecordedByTitle
        RecordedBy
        MailToStreet
        MailToCity
        MailToState
        MailToZip
        CeremonyPerformedBy
        MarriageType
        FiveDayWaiver
    End Enum

    Public Enum MarriagePartyFields
        LicenseID
        Type
        FirstName
        MiddleName
        LastName
        MaidenName
        SSN
        Street
        City
        State
        Zip
        POB
        DOB
        MarriageCount
        DateEnded
        Education
        College
        PrevEndReasonID
        RaceID
        ProofTypeID
        Birthplace
        CourtType
        ProofDescription
        BirthName
        InCityLimits
        AlternateStreet
        AlternateCity
        AlternateState
        AlternateZip
        AltInCityLimits
        AlternateCounty
        AltFirstName
        AltMiddleName
        AltLastName
        PrevFirstName
        PrevMiddleName
        PrevLastName
        HasFelonyConviction
        FelonyLocation
        ApproximateEndDate
        BirthCity
        BirthCounty
        TelephoneNumber
        EmailAddress
        DivorcedLast30
        EitherMarried
        DelinquentSupport
        RelatedToApplicant
        ProofAge
        Suffix
        Gender
        Classification
        PreviousPartner
    End Enum

    Public Enum MarriagePartyParentsFields
        PartyID
        FirstName
        MiddleName
        LastName
        FullName
        City
        State
        POB
        Type
        Location
        Address
        Zip
        MaidenName
    End Enum

    ''' <summary>
    ''' Groups the same three parts that ParseCSZ returns through its ByRef arguments.
    ''' </summary>
    Public Structure CityStateZip
        Public City As String
        Public State As String
        Public Zip As String
    End Structure

    ''' <summary>
    ''' sSvr and sDb are read from the main form's text boxes once, when the module's fields are
    ''' first initialized; editing those boxes afterwards does not change what SharedConnection
    ''' connects to.
    ''' </summary>
    Private sSvr As String = frmMain.txtSharedServer.Text
    Private sDb As String = frmMain.txtDestDatabase.Text
    ''' <summary>
    ''' Holds the last connection string built by SharedConnection; it stays empty until both the
    ''' server and database values are present.
    ''' </summary>
    Private sSharedConStr As String = String.Empty
    ''' <summary>
    ''' One OleDb connection object lives for the whole run; SharedConnection reconfigures and
    ''' reopens this same instance instead of creating another.
    ''' </summary>
    Private _sharedConnection As New OleDbConnection

    ''' <summary>
    ''' Returns the module's OleDb connection, opened. With a server and database known and the
    ''' connection not open, the connection string is rebuilt from SQL_CONSTR first; then a Closed
    ''' connection is opened. Callers share the one instance, so closing it anywhere makes the next
    ''' read of this property reopen it.
    ''' </summary>
    Public ReadOnly Property SharedConnection As OleDbConnection
        Get
            ' ADO.NET only lets ConnectionString change while the connection is not open, which is
            ' why the rebuild sits behind the state check. Example: server SRV1 and database Conv
            ' give "...Initial Catalog=Conv;Data Source=SRV1;".
            If Not String.IsNullOrEmpty(sSvr) AndAlso Not String.IsNullOrEmpty(sDb) AndAlso _sharedConnection.State <> ConnectionState.Open Then
                sSharedConStr = Replace(Replace(SQL_CONSTR, "[database]", sDb), "[server]", sSvr)
                _sharedConnection.ConnectionString = sSharedConStr
            End If
            ' Only the Closed state triggers Open; a Broken or Connecting connection is returned
            ' as it is.
            If _sharedConnection IsNot Nothing AndAlso _sharedConnection.State = ConnectionState.Closed Then
                _sharedConnection.Open()
                Debug.WriteLine("Reopening connection!")
            End If
            Return _sharedConnection
        End Get
    End Property

    ''' <summary>
    ''' Pattern shared by the lookups below: build one SELECT, run ExecuteScalar on the caller's
    ''' open connection and turn the first column of the first row into an Integer. No row, a NULL
    ''' or a non-numeric value all give 0, so 0 means not found. When several rows match, whichever
    ''' SQL Server returns first wins, since none of these queries has an ORDER BY. Here the key is
    ''' the DocumentID text kept in ConversionKey.
    ''' </summary>
    Public Function GetKeyId(ByVal con As SqlConnection, ByVal doc As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        ' SqlSafe doubles single quotes so a value such as Smith's Addition stays inside the
        ' string literal.
        sSql = "SELECT DocID FROM ConversionKey WHERE DocumentID = '" & SqlSafe(doc) & "'"
        cmd.CommandText = sSql
        ' ExecuteScalar gives Nothing for no row and DBNull for a NULL; concatenating an empty
        ' string turns both into "", and Val("") is 0. Val also reads only the leading number, so
        ' "12A" gives 12.
        GetKeyId = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Matches DocNumber in any department; where the same number exists in two departments,
    ''' whichever row comes back first is returned. The overload with dept narrows the match.
    ''' </summary>
    Public Function GetDocID(ByVal con As SqlConnection, ByVal DocNum As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT DocID FROM Documents WHERE DocNumber = '" & SqlSafe(DocNum) & "'"
        cmd.CommandText = sSql
        GetDocID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Same lookup limited to one DepartmentID, for document numbers that repeat across
    ''' departments.
    ''' </summary>
    Public Function GetDocID(ByVal con As SqlConnection, ByVal DocNum As String, ByVal dept As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT DocID FROM Documents WHERE DocNumber = '" & SqlSafe(DocNum) & "' AND DepartmentID = " & dept
        cmd.CommandText = sSql
        GetDocID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Finds the link row joining one document to one instrument; 0 when the document does not
    ''' carry that instrument.
    ''' </summary>
    Public Function GetDocInstrumentID(ByVal con As SqlConnection, ByVal doc As Integer, ByVal inst As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT DocInstrumentID FROM DocInstruments WHERE DocID = " & doc & " AND InstrumentID = " & inst
        cmd.CommandText = sSql
        GetDocInstrumentID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Without an instrument filter, a document linked to several instruments returns whichever
    ''' link row comes first.
    ''' </summary>
    Public Function GetDocInstrumentID(ByVal con As SqlConnection, ByVal doc As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT DocInstrumentID FROM DocInstruments WHERE DocID = " & doc
        cmd.CommandText = sSql
        GetDocInstrumentID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Matches Book and Page as quoted text in any department and returns the owning document of
    ''' the first matching link row.
    ''' </summary>
    Public Function GetRelatedDocID(ByVal con As SqlConnection, ByVal bk As String, ByVal pg As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT DocID FROM DocInstruments WHERE Book = '" & SqlSafe(bk) & "' AND Page = '" & SqlSafe(pg) & "'"
        cmd.CommandText = sSql
        GetRelatedDocID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Returns the department tied to an instrument in DeptInstruments; an instrument mapped to
    ''' several departments yields the first row found.
    ''' </summary>
    Public Function GetDepartmentIDFromInstrument(ByVal con As SqlConnection, ByVal inst As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT DeptID FROM DeptInstruments WHERE InstrumentID = " & inst
        cmd.CommandText = sSql
        GetDepartmentIDFromInstrument = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Reads the DepartmentID of an existing document; 0 when the DocID is unknown.
    ''' </summary>
    Public Function GetDocDepartment(ByVal con As SqlConnection, ByVal id As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT DepartmentID FROM Documents WHERE DocID = " & id
        cmd.CommandText = sSql
        GetDocDepartment = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Looks up a receipt by its ReceiptNumber text.
    ''' </summary>
    Public Function GetReceiptID(ByVal con As SqlConnection, ByVal RecNum As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT ReceiptID FROM Receipts WHERE ReceiptNumber = '" & SqlSafe(RecNum) & "' "
        cmd.CommandText = sSql
        GetReceiptID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Looks up a marriage license by LicenseNumber and returns its LicenseID; GetMLDocID runs the
    ''' same match but returns the linked document.
    ''' </summary>
    Public Function GetLicenceID(ByVal con As SqlConnection, ByVal num As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT LicenseID FROM MarriageLicenses WHERE LicenseNumber = '" & SqlSafe(num) & "' "
        cmd.CommandText = sSql
        GetLicenceID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Returns the DocID stored on the marriage license row, 0 when the license is missing or its
    ''' DocID is NULL.
    ''' </summary>
    Public Function GetMLDocID(ByVal con As SqlConnection, ByVal num As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT DocID FROM MarriageLicenses WHERE LicenseNumber = '" & SqlSafe(num) & "'"
        cmd.CommandText = sSql
        GetMLDocID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Finds the party of a given Type on a license; if a license holds two parties of the same
    ''' Type, only the first found is returned.
    ''' </summary>
    Public Function GetMarriagePartyID(ByVal con As SqlConnection, ByVal lic As Integer, ByVal type As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT PartyID FROM MarriageParties WHERE LicenseId = " & lic & " AND Type = " & type
        cmd.CommandText = sSql
        GetMarriagePartyID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Reads the ReceiptID column of a document row; 0 covers both an unknown document and a
    ''' document saved with ReceiptID 0.
    ''' </summary>
    Public Function GetReceiptIdFromDocument(ByVal con As SqlConnection, ByVal docid As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT ReceiptID FROM Documents WHERE DocID = " & docid
        cmd.CommandText = sSql
        GetReceiptIdFromDocument = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Returns one item of the receipt; a receipt with several items yields the first row found.
    ''' </summary>
    Public Function GetReceiptItemID(ByVal con As SqlConnection, ByVal rcpt As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT ReceiptItemID FROM ReceiptItems WHERE ReceiptID = " & rcpt
        cmd.CommandText = sSql
        GetReceiptItemID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Book type id by its TypeName text.
    ''' </summary>
    Public Function GetBookTypeID(ByVal con As SqlConnection, ByVal Book As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT BookTypeID FROM BookTypes WHERE TypeName = '" & SqlSafe(Book) & "'"
        cmd.CommandText = sSql
        GetBookTypeID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Matches the instrument's Code column; GetInstID below matches the Name column instead.
    ''' </summary>
    Public Function GetInstIDByCode(ByVal con As SqlConnection, ByVal Inst As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT InstrumentID FROM Instruments WHERE Code = '" & SqlSafe(Inst) & "'"
        cmd.CommandText = sSql
        GetInstIDByCode = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Matches the instrument's Name exactly as stored.
    ''' </summary>
    Public Function GetInstID(ByVal con As SqlConnection, ByVal Inst As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT InstrumentID FROM Instruments WHERE Name = '" & SqlSafe(Inst) & "'"
        cmd.CommandText = sSql
        GetInstID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Returns the instrument of a document's link row; for a document linked to several
    ''' instruments the first row found is used.
    ''' </summary>
    Public Function GetInstIDFromDoc(ByVal con As SqlConnection, ByVal doc As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT InstrumentID FROM DocInstruments WHERE DocID = " & doc
        cmd.CommandText = sSql
        GetInstIDFromDoc = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Book vault folders form a tree through ParentID. This overload finds a top-level folder
    ''' (ParentID IS NULL) by name; the overload with parent finds a child under a known folder id,
    ''' so finding a nested folder takes one call per level, starting here.
    ''' </summary>
    Public Function GetBookVaultFolderID(ByVal con As SqlConnection, ByVal folder As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT BookVaultID FROM BookVault WHERE Name = '" & SqlSafe(folder) & "' AND ParentID IS NULL"
        cmd.CommandText = sSql
        GetBookVaultFolderID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Same top-level lookup for the historical index listing tree.
    ''' </summary>
    Public Function GetHistoricalFolderID(ByVal con As SqlConnection, ByVal folder As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT HistoricalIndexListingID FROM HistoricalIndexListings WHERE Name = '" & SqlSafe(folder) & "' AND ParentID IS NULL"
        cmd.CommandText = sSql
        GetHistoricalFolderID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Child folder lookup: the name must match under the given ParentID, so equal names under
    ''' different parents do not collide.
    ''' </summary>
    Public Function GetBookVaultFolderID(ByVal con As SqlConnection, ByVal folder As String, ByVal parent As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT BookVaultID FROM BookVault WHERE Name = '" & SqlSafe(folder) & "' AND ParentID = " & parent
        cmd.CommandText = sSql
        GetBookVaultFolderID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Child lookup in the historical index tree, keyed by name and parent id.
    ''' </summary>
    Public Function GetHistoricalFolderID(ByVal con As SqlConnection, ByVal folder As String, ByVal parent As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT HistoricalIndexListingID FROM HistoricalIndexListings WHERE Name = '" & SqlSafe(folder) & "' AND ParentID = " & parent
        cmd.CommandText = sSql
        GetHistoricalFolderID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Fee structure id by its Name.
    ''' </summary>
    Public Function GetFeeStructureID(ByVal con As SqlConnection, ByVal fee As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT FeeStructureID FROM FeeStructures WHERE [Name] = '" & SqlSafe(fee) & "'"
        cmd.CommandText = sSql
        GetFeeStructureID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Matches only the Page column of DocInstruments, whatever the Book, and returns the document
    ''' of the first matching row.
    ''' </summary>
    Public Function GetTitleDocByPage(ByVal con As SqlConnection, ByVal page As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT DocID FROM DocInstruments WHERE [Page] = '" & SqlSafe(page) & "'"
        cmd.CommandText = sSql
        GetTitleDocByPage = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Same query as GetDocID with a department, but run over an OleDbConnection, the type
    ''' SharedConnection returns.
    ''' </summary>
    Public Function GetTitlesDocID(ByVal con As OleDbConnection, ByVal DocNum As String, ByVal dept As Integer) As Integer
        Dim cmd As New OleDbCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT DocID FROM Documents WHERE DocNumber = '" & SqlSafe(DocNum) & "' AND DepartmentID = " & dept
        cmd.CommandText = sSql
        GetTitlesDocID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Looks for the instrument named exactly MAR LIC first and falls back to a prefix match only
    ''' when that returns 0.
    ''' </summary>
    Public Function GetMarriageLicInstrument(ByVal con As SqlConnection) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT InstrumentID FROM Instruments WHERE Name = 'MAR LIC'"
        cmd.CommandText = sSql
        GetMarriageLicInstrument = Val(cmd.ExecuteScalar & "")
        If GetMarriageLicInstrument = 0 Then
            ' LIKE 'MARR%' accepts any name starting with MARR; with several such instruments the
            ' first row returned is used.
            sSql = "SELECT InstrumentID FROM Instruments WHERE Name LIKE 'MARR%'"
            cmd.CommandText = sSql
            GetMarriageLicInstrument = Val(cmd.ExecuteScalar & String.Empty)
        End If
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Department id by DeptName; GetDeptName below goes from id to name.
    ''' </summary>
    Public Function GetDepartmentID(ByVal con As SqlConnection, ByVal Dept As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT DeptID FROM Departments WHERE DeptName = '" & SqlSafe(Dept) & "'"
        cmd.CommandText = sSql
        GetDepartmentID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' User id by UserName.
    ''' </summary>
    Public Function GetUserID(ByVal con As SqlConnection, ByVal user As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT UserID FROM Users WHERE UserName = '" & SqlSafe(user) & "'"
        cmd.CommandText = sSql
        GetUserID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Reads the CreatorID stored on a document.
    ''' </summary>
    Public Function GetCreatorID(ByVal con As SqlConnection, ByVal docid As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT CreatorID FROM Documents WHERE DocID = " & docid
        cmd.CommandText = sSql
        GetCreatorID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Customer lookup on the ExternalID column; GetCustomerID below matches Name instead.
    ''' </summary>
    Public Function GetCustomerIDByCode(ByVal con As SqlConnection, ByVal cust As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT CustomerID FROM Customers WHERE [ExternalID] = '" & SqlSafe(cust) & "'"
        cmd.CommandText = sSql
        GetCustomerIDByCode = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Customer id by exact Name.
    ''' </summary>
    Public Function GetCustomerID(ByVal con As SqlConnection, ByVal customer As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT CustomerID FROM Customers WHERE [Name] = '" & SqlSafe(customer) & "'"
        cmd.CommandText = sSql
        GetCustomerID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' City id by CityName; GetCityIDByCode matches CityCode.
    ''' </summary>
    Public Function GetCityID(ByVal con As SqlConnection, ByVal City As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT CityID FROM Cities WHERE CityName = '" & SqlSafe(City) & "'"
        cmd.CommandText = sSql
        GetCityID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' City id by its CityCode text.
    ''' </summary>
    Public Function GetCityIDByCode(ByVal con As SqlConnection, ByVal code As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT CityID FROM Cities WHERE CityCode = '" & SqlSafe(code) & "'"
        cmd.CommandText = sSql
        GetCityIDByCode = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Subdivision id by SubdivisionName; GetSubIDByCode matches SubCode.
    ''' </summary>
    Public Function GetSubID(ByVal con As SqlConnection, ByVal sSub As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT SubdivisionID FROM Subdivisions WHERE SubdivisionName = '" & SqlSafe(sSub) & "'"
        cmd.CommandText = sSql
        GetSubID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Subdivision id by its SubCode text.
    ''' </summary>
    Public Function GetSubIDByCode(ByVal con As SqlConnection, ByVal code As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT SubdivisionID FROM Subdivisions WHERE SubCode = '" & SqlSafe(code) & "'"
        cmd.CommandText = sSql
        GetSubIDByCode = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Returns the highest Sort already used by the document's legals. MAX over no rows is NULL,
    ''' which becomes 0; for sorts 1, 2 and 3 the result is 3, and adding 1 gives the next free
    ''' value.
    ''' </summary>
    Public Function getLegalSort(ByVal con As SqlConnection, ByVal doc As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT MAX(Sort) FROM Legals WHERE DocID = " & doc
        cmd.CommandText = sSql
        getLegalSort = Val(cmd.ExecuteScalar & String.Empty)
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Highest SortOrder among the document's parties of one type, 0 when it has none of that type;
    ''' the type filter keeps the two party orders apart.
    ''' </summary>
    Public Function GetPartySort(ByVal con As SqlConnection, ByVal doc As Integer, ByVal typ As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT MAX(SortOrder) FROM Parties WHERE DocID = " & doc & " AND PartyType = " & typ
        cmd.CommandText = sSql
        GetPartySort = Val(cmd.ExecuteScalar & String.Empty)
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Finds the party at a given SortOrder, always with PartyType 2, the type the balancing report
    ''' counts as grantees.
    ''' </summary>
    Public Function GetPartyID(ByVal con As SqlConnection, ByVal doc As Integer, ByVal sort As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT PartyID FROM Parties WHERE DocID = " & doc & " AND SortOrder = " & sort & " AND PartyType = 2"
        cmd.CommandText = sSql
        GetPartyID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Two-character input is matched against Abbreviation and anything else against the full Name,
    ''' so "TX" and "Texas" find the same row. A Nothing argument throws on Length.
    ''' </summary>
    Public Function GetStateID(ByVal con As SqlConnection, ByVal st As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        If st.Length = 2 Then
            sSql = "SELECT StateID FROM States WHERE [Abbreviation] = '" & SqlSafe(st) & "'"
        Else
            sSql = "SELECT StateID FROM States WHERE [Name] = '" & SqlSafe(st) & "'"
        End If
        cmd.CommandText = sSql
        GetStateID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Race id from MarriageRaces by the Race text.
    ''' </summary>
    Public Function GetRaceID(ByVal con As SqlConnection, ByVal race As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT RaceID FROM MarriageRaces WHERE [Race] = '" & SqlSafe(race) & "'"
        cmd.CommandText = sSql
        GetRaceID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Looks up MarriageEndReasons by its Reason text and returns ReasonID.
    ''' </summary>
    Public Function GetEndReasonID(ByVal con As SqlConnection, ByVal status As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT ReasonID FROM MarriageEndReasons WHERE [Reason] = '" & SqlSafe(status) & "'"
        cmd.CommandText = sSql
        GetEndReasonID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Department name for an id, or "" when the id is unknown; concatenating String.Empty turns
    ''' Nothing and DBNull into "" before the String result is assigned.
    ''' </summary>
    Public Function GetDeptName(ByVal con As SqlConnection, ByVal id As Integer) As String
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT DeptName FROM Departments WHERE DeptID = " & id
        cmd.CommandText = sSql
        GetDeptName = cmd.ExecuteScalar & String.Empty
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Reads the DocNumber of a document by DocID, returning "" for an unknown id.
    ''' </summary>
    Public Function GetDocNumber(ByVal con As SqlConnection, ByVal id As Integer, ByVal dept As Integer) As String
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT DocNumber FROM Documents WHERE DocID = " & id
        cmd.CommandText = sSql
        GetDocNumber = cmd.ExecuteScalar & String.Empty
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' COUNT always returns one row, so the result is the number of receipts, 0 for an empty table.
    ''' </summary>
    Public Function GetReceiptCount(ByVal con As SqlConnection) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT COUNT(ReceiptID) FROM Receipts"
        cmd.CommandText = sSql
        GetReceiptCount = Val(cmd.ExecuteScalar & String.Empty)
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' A missing document row or a NULL record date gives Nothing.
    ''' </summary>
    Public Function GetRecordDate(ByVal con As SqlConnection, ByVal docid As Integer) As Date?
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim recDate As Date?
        Dim sSql As String
        sSql = "SELECT RecordDateTime FROM Documents WHERE DocID = " & docid
        cmd.CommandText = sSql
        Dim value As Object = cmd.ExecuteScalar
        ' With no row ExecuteScalar returns Nothing, which IsDBNull does not treat as DBNull;
        ' DirectCast of Nothing to Date? yields an empty nullable, so the missing-row case also
        ' ends with no value.
        If Not IsDBNull(value) Then recDate = DirectCast(value, Date?)
        cmd.Dispose()
        If recDate.HasValue Then
            Return recDate
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' File number of a document, "" when missing or NULL.
    ''' </summary>
    Public Function GetFileNumber(ByVal con As SqlConnection, ByVal docID As Integer) As String
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT FileNumber FROM Documents WHERE DocID = " & docID
        cmd.CommandText = sSql
        GetFileNumber = cmd.ExecuteScalar & String.Empty
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' UCC description of a document, "" when missing or NULL.
    ''' </summary>
    Public Function GetUCCDesc(ByVal con As SqlConnection, ByVal docID As Integer) As String
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT UCCDesc FROM Documents WHERE DocID = " & docID
        cmd.CommandText = sSql
        Dim temp As String = cmd.ExecuteScalar & String.Empty
        cmd.Dispose()
        Return temp
    End Function

    ''' <summary>
    ''' Consideration amount of a document, 0 when missing or NULL.
    ''' </summary>
    Public Function GetConsideration(ByVal con As SqlConnection, ByVal docID As Integer) As Decimal
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT Consideration FROM Documents WHERE DocID = " & docID
        cmd.CommandText = sSql
        ' The scalar is turned into text with the current culture and then read by Val, which
        ' takes only a period as decimal point; on a period-decimal system 1500.25 comes back as
        ' 1500.25.
        GetConsideration = CDec(Val(cmd.ExecuteScalar & String.Empty))
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' True only for text IsDate accepts with a year from 1801 to 2099. An out-of-range year is
    ''' logged against docNo through the main form; text IsDate rejects returns False, the
    ''' function's default, without a log line.
    ''' </summary>
    Public Function IsDateValid(ByVal docNo As String, ByVal dt As String, ByVal fld As String) As Boolean
        If IsDate(dt) Then
            ' Both bounds are exclusive: 12/31/1800 fails, 1/1/1801 passes, 12/31/2099 passes and
            ' 1/1/2100 fails.
            If Year(DateValue(dt)) > 1800 And Year(DateValue(dt)) < 2100 Then
                IsDateValid = True
            Else
                frmMain.WriteLogEntry(docNo & "> Invalid " & fld & ": " & dt)
                IsDateValid = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Copies oldFile to newFile without overwriting. Any exception from File.Copy, such as one for
    ''' an existing target or a missing source, is swallowed and the method returns normally.
    ''' </summary>
    Public Sub StoreBookVaultImage(ByVal oldFile As String, ByVal newFile As String, ByVal copyMove As CopyOrMoveImage)
        Dim copyMoveSwitch As Boolean = False
        If copyMoveSwitch Then
            If File.Exists(oldFile) Then
                Try
                    File.Copy(oldFile, newFile, True)
                Catch ex As Exception
                End Try
            Else
                File.Copy(oldFile, newFile)
            End If
        Else
            copyMoveSwitch = True
            If copyMoveSwitch Then
                Try
                    File.Copy(oldFile, newFile)
                Catch ex As Exception
                End Try
            Else
                Try
                    File.Move(oldFile, newFile)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Historical index counterpart of StoreBookVaultImage with the same effect: a non-overwriting
    ''' copy whose exceptions are swallowed.
    ''' </summary>
    Public Sub StoreHistoricalIndexImage(ByVal oldFile As String, ByVal newFile As String, ByVal copyMove As CopyOrMoveImage)
        Dim copyMoveSwitch As Boolean = False
        If copyMoveSwitch Then
            If File.Exists(oldFile) Then
                Try
                    File.Copy(oldFile, newFile, True)
                Catch ex As Exception
                End Try
            Else
                File.Copy(oldFile, newFile)
            End If
        Else
            copyMoveSwitch = True
            If copyMoveSwitch Then
                Try
                    File.Copy(oldFile, newFile)
                Catch ex As Exception
                End Try
            Else
                Try
                    File.Move(oldFile, newFile)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies a document's image from oldFile to newFile without overwriting. A failure does not
    ''' stop the run: it is recorded through WriteConversionLog with section Images and type
    ''' Exception, carrying doc and docNum so the entry can be traced to its document.
    ''' </summary>
    Public Sub StoreImageFile(ByVal doc As Integer, ByVal docNum As String, ByVal oldFile As String, ByVal newFile As String, ByVal copyMove As CopyOrMoveImage)
        Dim copyMoveSwitch As Boolean = False
        If copyMoveSwitch Then
            If File.Exists(oldFile) Then
                Try
                    File.Copy(oldFile, newFile, True)
                Catch ex As Exception
                    WriteConversionLog(doc, docNum, oldFile, newFile, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "File already existed in resource location. File was overwritten with file from source location.", ConversionSections.Images.ToString, EventType.Exception.ToString)
                End Try
            Else
                File.Copy(oldFile, newFile)
            End If
        Else
            copyMoveSwitch = True
            If copyMoveSwitch Then
                Try
                    ' File.Copy without the overwrite flag throws IOException when newFile exists;
                    ' the existing file stays untouched and the log entry keeps both paths as its
                    ' value fields.
                    File.Copy(oldFile, newFile)
                Catch ex As Exception
                    WriteConversionLog(doc, docNum, oldFile, newFile, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "File already existed in resource location and left in place", ConversionSections.Images.ToString, EventType.Exception.ToString)
                End Try

            Else
                Try
                    File.Move(oldFile, newFile)
                Catch ex As Exception
                    WriteConversionLog(doc, docNum, oldFile, newFile, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "File already existed in resource location. Source file was not moved.", ConversionSections.Images.ToString, EventType.Exception.ToString)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh Document from the listed properties of d and stores it through
    ''' DataController. Properties not listed, such as DocID, LastModID, ExpirationDate, Exempt,
    ''' Charged and MortgageAmount, keep the new object's defaults. A failed store is logged under
    ''' Documents with d's DocID and DocNumber and is not rethrown.
    ''' </summary>
    Public Sub InsertDocument(con As SqlConnection, ByVal d As Document)
        Dim newDoc As New Document With {.DocNumber = d.DocNumber, .RecordDateTime = d.RecordDateTime, .DocumentDate = d.DocumentDate, .DepartmentID = d.DepartmentID, .Consideration = d.Consideration, .Notes = d.Notes, .CreatorID = d.CreatorID, .CreateDateTime = d.CreateDateTime, .LastModDateTime = d.LastModDateTime, .DateReturned = d.DateReturned, .ValidatedDate = d.ValidatedDate, .Pages = d.Pages, .CustomerID = d.CustomerID, .UCCDesc = d.UCCDesc, .ReturnTo = d.ReturnTo, .ReturnAdd1 = d.ReturnAdd1, .ReturnAdd2 = d.ReturnAdd2, .ReturnCity = d.ReturnCity, .ReturnState = d.ReturnState, .ReturnZip = d.ReturnZip, .FileNumber = d.FileNumber, .OldDocNumber = d.OldDocNumber, .Paid = d.Paid, .eVendorID = d.eVendorID, .ReceivedFrom = d.ReceivedFrom, .TitleNumber = d.TitleNumber, .ReleasedBy = d.ReleasedBy, .ReceiptID = d.ReceiptID}
        Try
            DataController.Documents.StoreDocument(newDoc)
        Catch ex As Exception
            WriteConversionLog(d.DocID, d.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred writing document " & d.DocNumber, ConversionSections.Documents.ToString, "Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Copies the listed Instrument properties into a new object and stores that copy, unlike
    ''' InsertIntsrument, which stores the caller's object as given. Failures are logged under
    ''' Instruments with DocID 0 and swallowed.
    ''' </summary>
    Public Sub InsertInstrument(con As SqlConnection, ByVal i As Instrument)
        Dim newInstrument As New Instrument With {.BookTypeID = i.BookTypeID, .Code = i.Code, .DocLabel2 = i.DocLabel2, .eRecord = i.eRecord, .eRecordingSchemaID = i.eRecordingSchemaID, .ExportToiDoc = i.ExportToiDoc, .FeeStructureID = i.FeeStructureID, .FieldGroupID = i.FieldGroupID, .FileNumberGroupID = i.FileNumberGroupID, .HasLabelsDefined = i.HasLabelsDefined, .LienSearch = i.LienSearch, .MortgageReg = i.MortgageReg, .Name = i.Name, .Party1 = i.Party1, .Party2 = i.Party2, .PT55 = i.PT55, .SalesReport = i.SalesReport, .ShowAssessorTab = i.ShowAssessorTab, .ShowCollateralTab = i.ShowCollateralTab, .ShowExtendedTab = i.ShowExtendedTab, .WorkflowSchemaID = i.WorkflowSchemaID}
        Try
            DataController.Instruments.StoreInstrument(newInstrument)
        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred writing instrument record", ConversionSections.Instruments.ToString, "Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Stores a new document-instrument link built from Book, Page, VolCert and the document and
    ''' instrument ids; a failure is logged under Documents and swallowed.
    ''' </summary>
    Public Sub InsertDocInstrument(con As SqlConnection, ByVal di As DocumentInstrument)
        Dim newDI As New DocumentInstrument With {.Book = di.Book, .DocumentId = di.DocumentId, .InstrumentId = di.InstrumentId, .Page = di.Page, .VolCert = di.VolCert}
        Try
            DataController.DocumentInstruments.StoreDocumentInstrument(newDI)
        Catch ex As Exception
            WriteConversionLog(di.InstrumentId, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred writing DocInstrument record", ConversionSections.Documents.ToString, "Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Stores the audit trail of one converted document as a batch: a "Converted" and a "Created"
    ''' entry every time, plus "Modified" when md is above 0. Every entry uses ItemType 2, UserID 1
    ''' and ItemID id.
    ''' </summary>
    Public Sub InsertEventLogs(con As SqlConnection, id As Integer, num As String, user As Integer, md As Integer)
        Dim eventLogs As New List(Of EventLog)
        ' EventDateTime is built as long time followed by short date, e.g. "3:04:05 PM 3/5/2024"
        ' on a US-English system, so its form follows the current culture. WorkStation comes from
        ' GetMachineName.
        Dim cEventLog As New EventLog With {.Title = "Converted", .Details = "Document " & num & " was converted into Document Pro.", .ItemType = 2, .EventDateTime = Now.ToLongTimeString & " " & Now.ToShortDateString, .UserID = 1, .ItemID = id, .WorkStation = GetMachineName()}
        eventLogs.Add(cEventLog)
        Dim crEventLog As New EventLog With {.Title = "Created", .Details = "Document " & num & " created.", .ItemType = 2, .EventDateTime = Now.ToLongTimeString & " " & Now.ToShortDateString, .ItemID = id, .UserID = 1, .WorkStation = GetMachineName()}
        eventLogs.Add(crEventLog)
        If md > 0 Then
            ' The Modified entry is written with an empty WorkStation, unlike the other two.
            Dim mEventLog As New EventLog With {.Title = "Modified", .Details = "Document " & num & " was modified.", .ItemType = 2, .EventDateTime = Now.ToLongTimeString & " " & Now.ToShortDateString, .ItemID = id, .UserID = 1, .WorkStation = String.Empty}
            eventLogs.Add(mEventLog)
        End If
        ' All entries go to DataController in one call once the list is complete.
        DataController.EventLogProvider.StoreEventLogs(eventLogs)
    End Sub

    ''' <summary>
    ''' Records a fee for document d on receipt r: one receipt item for instrument i with
    ''' ChargeTotal a, then two balancing transactions tied to that item. The item's id is read back
    ''' afterwards through GetNewRecordID.
    ''' </summary>
    Public Sub InsertFees(con As SqlConnection, ByVal r As Integer, ByVal d As Integer, ByVal i As Integer, ByVal a As Decimal)
        Dim receiptItems As New List(Of ReceiptItem)
        Dim receiptItem As New ReceiptItem With {.ReceiptID = r, .DocID = d, .InstrumentID = i, .ChargeTotal = a}
        receiptItems.Add(receiptItem)
        DataController.receiptitem.StoreReceiptItems(receiptItems)
        ' IDENT_CURRENT reports the last identity issued for ReceiptItems in any session, so this
        ' id belongs to the item just stored only while no other writer inserts into that table in
        ' between.
        Dim riid As Integer = GetNewRecordID(con, "ReceiptItems")
        Dim transactions As New List(Of Transaction)
        ' The Charge transaction on account 1 carries -a and the Cash transaction on account 0
        ' carries +a, so the pair nets to zero: a = 25.00 gives -25.00 and 25.00.
        ' UpdateConvertedTransactions rewrites the same pair with the same signs.
        Dim ctrans As New Transaction With {.ReceiptID = r, .ReceiptItemID = riid, .DocID = d, .AccountID = 1, .Amount = a * -1, .PaymentType = "Charge"}
        transactions.Add(ctrans)
        Dim ptrans As New Transaction With {.ReceiptID = r, .ReceiptItemID = riid, .DocID = d, .AccountID = 0, .Amount = a, .PaymentType = "Cash"}
        transactions.Add(ptrans)
        DataController.transaction.StoreTransactions(transactions)
    End Sub

    ''' <summary>
    ''' Stores a new Party with document id, name, type and sort order; a failure is logged under
    ''' Parties against p.DocumentID and swallowed.
    ''' </summary>
    Public Sub InsertParty(con As SqlConnection, p As Party)
        Dim newparty As New Party With {.DocumentID = p.DocumentID, .PartyName = p.PartyName, .PartyType = p.PartyType, .SortOrder = p.SortOrder}
        Try
            DataController.Parties.StoreParty(newparty)
        Catch ex As Exception
            WriteConversionLog(p.DocumentID, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred writing party record", ConversionSections.Parties.ToString, "Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Stores the caller's Legal object as given, with no Try block, so a failure propagates to the
    ''' caller instead of becoming a log entry.
    ''' </summary>
    Public Sub InsertLegal(con As SqlConnection, ByVal l As Legal)
        DataController.legals.StoreLegal(l)
    End Sub

    ''' <summary>
    ''' Writes one ConversionLog row at once through DataController, one store per call. The
    ''' arguments are, in order, document id, document number, original value, new value, exception
    ''' text, inner detail, comment, section and type; section and type are text, usually an enum's
    ''' ToString.
    ''' </summary>
    Public Sub WriteConversionLog(ByVal docId As Integer, ByVal docNum As String, ByVal origVal As String, ByVal newVal As String, ByVal exc As String, ByVal detail As String, ByVal cmt As String, ByVal sec As String, ByVal typ As String)
        Dim cl As New ConversionStorage.Domain.ConversionLog With {.DocID = docId, .ConversionSection = sec, .DocNumber = docNum, .Exception = exc, .Comment = cmt, .InnerException = detail, .Type = typ, .NewValue = newVal, .OriginalValue = origVal}
        DataController.ConversionLogProvider.StoreConversionLog(cl)
    End Sub

    ''' <summary>
    ''' Trims both ends, then collapses every run of two or more whitespace characters into one
    ''' space: "  A \t B   C " becomes "A B C". A single tab or newline between words stays as it
    ''' is, because the pattern needs at least two characters.
    ''' </summary>
    Public Function RemoveExtraSpaces(ByVal text As String) As String
        text = text.Trim
        Dim oExpression As New Regex("\s\s+")
        text = oExpression.Replace(text, " ")
        Return text
    End Function

    ''' <summary>
    ''' Splits a city, state and zip line into its three parts and writes them through the ByRef
    ''' arguments; every path assigns all three. With a comma, the text before the last comma is the
    ''' city. Without one, words are taken from the right: the last is the zip, the one before it
    ''' the state and the rest the city.
    ''' </summary>
    Public Sub ParseCSZ(ByVal addressString As String, ByRef City As String, ByRef State As String, ByRef Zip As String)
        Dim nPos As Integer
        Dim nLast As Integer
        Dim nPos2 As Integer
        Dim nLast2 As Integer
        Dim Temp As String
        Dim lZip As Integer
        Dim TempNext As String
        Dim TempZip As String

        ' Example: "Salem, OR 97301" splits at the comma into City "Salem" and the remainder "OR
        ' 97301", which the space split below turns into State "OR" and Zip "97301".
        nPos = InStrRev(addressString, ",")
        If nPos > 0 Then
            City = Trim$(Left$(addressString, nPos - 1))
            addressString = Trim$(Mid(addressString, nPos + 1))
            nPos2 = InStr(addressString, ",")
            If nPos2 > 0 Then
                State = Trim$(Left$(addressString, nPos2 - 1))
                Zip = Trim$(Mid$(addressString, nPos2 + 1))
            Else
                ' The last space separates state from zip; a remainder with no space, such as
                ' "Oregon", becomes the state with an empty zip.
                nLast2 = InStrRev(addressString, " ")
                If nLast2 > 0 Then
                    State = Trim$(Left$(addressString, nLast2 - 1))
                    Zip = Trim$(Mid$(addressString, nLast2 + 1))

                Else
                    State = Trim$(addressString)
                    Zip = ""
                End If
            End If
        Else
            ' No comma: the last word is held in TempZip and the text before it in Temp.
            nLast = InStrRev(addressString, " ")
            Temp = addressString
            If nLast > 0 Then
                TempZip = Trim$(Mid$(Temp, nLast + 1))
                Temp = Trim$(Left$(Temp, nLast - 1))
                lZip = 0
                ' Only the first character is parsed: lZip becomes its digit when it is 0 to 9 and
                ' stays 0 otherwise. An input ending in a space leaves TempZip empty and Substring
                ' then throws, so the text has to arrive trimmed.
                If Integer.TryParse(TempZip.Substring(0, 1), lZip) Then
                End If
                nLast2 = InStrRev(Temp, " ")
                ' Three or more words: the last is Zip, the one before it State, the rest City;
                ' "New Salem OR 97301" gives "New Salem", "OR" and "97301".
                If nLast2 > 0 Then
                    TempNext = TempZip
                    TempZip = Trim$(Mid$(Temp, nLast2 + 1))
                    Temp = Trim$(Left$(Temp, nLast2 - 1))
                    City = Temp
                    State = TempZip
                    Zip = TempNext
                Else
                    City = Temp
                    ' Two words: lZip is an Integer read as a Boolean, so a last word starting
                    ' with 1 to 9 is a zip ("Salem 97301") and anything else, including a leading
                    ' 0, becomes the state ("Salem OR").
                    If lZip Then
                        Zip = TempZip
                        State = ""
                    Else
                        State = TempZip
                        Zip = ""
                    End If
                End If
            Else
                ' A single word is all city.
                City = Temp
                State = ""
                Zip = ""
            End If
        End If

        ' Drops one trailing comma: a City taken from "Salem,, OR" arrives as "Salem," and leaves
        ' as "Salem".
        If Right$(State, 1) = "," Then
            State = RTrim(Left$(State, Len(State) - 1))
        End If
        If Right$(City, 1) = "," Then
            City = RTrim(Left$(City, Len(City) - 1))
        End If
    End Sub

    ''' <summary>
    ''' Returns IDENT_CURRENT for the named table, the last identity value generated for it by any
    ''' session or scope; 0 when that is NULL, as for a name that is not a table. The name goes into
    ''' the SQL unescaped, so only plain table names belong here.
    ''' </summary>
    Public Function GetNewRecordID(ByVal con As SqlConnection, ByVal table As String) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT IDENT_CURRENT('" & table & "')"
        cmd.CommandText = sSql
        GetNewRecordID = Val(cmd.ExecuteScalar & String.Empty)
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Short form with no default and no logging: it passes logMessage False to the writer-based
    ''' overload, so unparsable or pre-1753 text throws an ArgumentException.
    ''' </summary>
    Public Function ParseDateTime(ByVal sourceText As String, ByVal format As String, ByVal fieldName As String) As Date?
        Return ParseDateTime(sourceText, format, fieldName, False, Nothing, CType(Nothing, ConversionLogWriter), String.Empty)
    End Function

    ''' <summary>
    ''' Parses sourceText with an exact format and the invariant culture, starting from defaultDate;
    ''' blank text returns the default untouched. Problems become an entry in logs when logMessage
    ''' is set and both logs and logTemplate exist, and are thrown as ArgumentException otherwise.
    ''' </summary>
    Public Function ParseDateTime(ByVal sourceText As String, ByVal format As String, ByVal fieldName As String, ByVal logMessage As Boolean, ByVal defaultDate As Date?, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog) As Date?
        Dim result As Date? = defaultDate
        If String.IsNullOrWhiteSpace(sourceText) Then Return result
        Try
            ' TimeValue reads only the time of day; text with no time gives midnight, and the
            ' literal "12:00:00 AM" matches where the current culture's long time pattern produces
            ' it, switching the format to M/d/yyyy so "3/5/2024" parses even when the caller's
            ' format has a time part. Text TimeValue cannot read throws here and is reported as an
            ' invalid date by the Catch below.
            If TimeValue(sourceText).ToLongTimeString = "12:00:00 AM" Then
                format = "M/d/yyyy"
            End If

            ' ParseExact demands an exact match with format; under the invariant culture
            ' "M/d/yyyy" accepts "3/5/2024" and "03/05/2024" alike.
            result = Date.ParseExact(sourceText, format, CultureInfo.InvariantCulture)
            If Not IsNothing(result) Then
                ' 1/1/1753 is the earliest value SQL Server's datetime type holds. An earlier date
                ' is replaced with defaultDate when one is given; without a default the early date
                ' stays in result.
                If result < DateValue("1/1/1753") Then
                    If Not IsNothing(defaultDate) Then result = defaultDate
                    Dim ex As New ArgumentException("Pre 1/1/1753 Date Value: " & fieldName & " is before 1/1/1753, setting to " & defaultDate, "sourceText")
                    If logMessage And Not logs Is Nothing And Not logTemplate Is Nothing Then
                        ' sourceText and defaultDate are passed along with the exception so the
                        ' entry shows what was read and what was kept.
                        logs.Add(ConversionLogWriter.CreateLogEntry(logTemplate, "Pre 1/1/1753 Date Value", ex, sourceText, defaultDate, EventType.Invalid_Entry))
                    Else
                        ' This Throw sits inside the Try, so the Catch below catches it and
                        ' rethrows it wrapped as an "Invalid Date" ArgumentException with the
                        ' pre-1753 exception as InnerException.
                        Throw ex
                    End If
                End If
            End If
        Catch ex As Exception
            ' ParseExact assigns nothing when it fails, so result still holds defaultDate and a
            ' logged failure returns the default.
            Dim pe As New ArgumentException(String.Format("Invalid Date: The {0} text could not be converted to a valid date value.", fieldName), "sourceText", ex)
            If logMessage And Not logs Is Nothing And Not logTemplate Is Nothing Then
                logs.Add(ConversionLogWriter.CreateLogEntry(logTemplate, "Invalid Date", pe, String.Empty, String.Empty, EventType.Invalid_Entry))
            Else
                Throw pe
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Writer-based variant with the same flow but no midnight format switch, so the text must
    ''' match format as given. Problems go to logEntries.LogError under DocNumber when logMessage is
    ''' set and a writer exists, and are thrown otherwise.
    ''' </summary>
    Public Function ParseDateTime(ByVal sourceText As String, ByVal format As String, ByVal fieldName As String, ByVal logMessage As Boolean, ByVal defaultDate As Date?, ByVal logEntries As ConversionLogWriter, ByVal DocNumber As String) As Date?
        Dim result As Date? = defaultDate
        If String.IsNullOrWhiteSpace(sourceText) Then Return result
        Try
            result = Date.ParseExact(sourceText, format, CultureInfo.InvariantCulture)
            If Not IsNothing(result) Then
                If result < DateValue("1/1/1753") Then
                    If Not IsNothing(defaultDate) Then result = defaultDate
                    Dim ex As New ArgumentException("Pre 1/1/1753 Date Value: " & fieldName & " is before 1/1/1753, setting to " & defaultDate, "sourceText")
                    If logMessage And Not logEntries Is Nothing Then
                        ' Logged as Invalid_Entry; the method then returns result, which is
                        ' defaultDate when one was given and the early date otherwise.
                        logEntries.LogError(DocNumber, "Pre 1/1/1753 Date Value", EventType.Invalid_Entry, ex)
                    Else
                        ' As in the other overload, the Catch below takes this and rethrows it as
                        ' an "Invalid Date" error wrapping the pre-1753 one.
                        Throw ex
                    End If
                End If
            End If
        Catch ex As Exception
            Dim pe As New ArgumentException(String.Format("Invalid Date: The {0} text could not be converted to a valid date value.", fieldName), "sourceText", ex)
            If logMessage And Not logEntries Is Nothing Then
                logEntries.LogError(DocNumber, "Invalid Date", EventType.Invalid_Entry, pe)
            Else
                Throw pe
            End If
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Short form without default or logging: unparsable text throws an ArgumentException.
    ''' </summary>
    Public Function ParseInteger(ByVal sourceText As String, ByVal fieldName As String) As Integer?
        Return ParseInteger(sourceText, fieldName, False, Nothing, CType(Nothing, ConversionLogWriter), String.Empty)
    End Function

    ''' <summary>
    ''' Parses with Integer.Parse and the current culture, starting from defaultInteger. Only
    ''' Nothing returns the default silently; "" and blank text reach Integer.Parse and fail like
    ''' any other bad input.
    ''' </summary>
    Public Function ParseInteger(ByVal sourceText As String, ByVal fieldName As String, ByVal logMessage As Boolean, ByVal defaultInteger As Integer?, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog) As Integer?
        Dim result As Integer? = defaultInteger
        If sourceText Is Nothing Then Return result
        Try
            ' Integer.Parse accepts surrounding white space and a leading sign but no thousands
            ' separator or decimal point: " 42 " gives 42, while "1,000" and "4.0" fail.
            result = Integer.Parse(sourceText)
        Catch ex As Exception
            Dim pe As New ArgumentException(String.Format("Invalid Integer: The {0} text could not be converted to a valid integer value.", fieldName), "sourceText", ex)
            If logMessage And Not logs Is Nothing And Not logTemplate Is Nothing Then
                logs.Add(ConversionLogWriter.CreateLogEntry(logTemplate, "Invalid Integer", pe, String.Empty, String.Empty, EventType.Invalid_Entry))
            Else
                Throw pe
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Same parsing with failures sent to logEntries.LogError under DocNumber when logMessage is
    ''' set; the value returned is then defaultInteger.
    ''' </summary>
    Public Function ParseInteger(ByVal sourceText As String, ByVal fieldName As String, ByVal logMessage As Boolean, ByVal defaultInteger As Integer?, ByVal logEntries As ConversionLogWriter, ByVal DocNumber As String) As Integer?
        Dim result As Integer? = defaultInteger
        If sourceText Is Nothing Then Return result
        Try
            result = Integer.Parse(sourceText)
        Catch ex As Exception
            Dim pe As New ArgumentException(String.Format("Invalid Integer: The {0} text could not be converted to a valid integer value.", fieldName), "sourceText", ex)
            If logMessage And Not logEntries Is Nothing Then
                logEntries.LogError(DocNumber, "Invalid Integer", EventType.Invalid_Entry, pe)
            Else
                Throw pe
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Short form without default or logging; it delegates to the writer-based overload, which
    ''' parses every non-Nothing text and throws on failure.
    ''' </summary>
    Public Function ParseDecimal(ByVal sourceText As String, ByVal fieldName As String) As Decimal?
        Return ParseDecimal(sourceText, fieldName, False, Nothing, CType(Nothing, ConversionLogWriter), String.Empty)
    End Function

    ''' <summary>
    ''' Unlike the writer-based overload, this one parses only text whose leading number is above
    ''' zero and keeps the default otherwise.
    ''' </summary>
    Public Function ParseDecimal(ByVal sourceText As String, ByVal fieldName As String, ByVal logMessage As Boolean, ByVal defaultDecimal As Decimal?, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog) As Decimal?
        Dim result As Decimal? = defaultDecimal
        If sourceText Is Nothing Then Return result
        Try
            If Not String.IsNullOrEmpty(sourceText) Then

                ' Val reads the leading number with a period as decimal point: "0", "-5" and "abc"
                ' give 0 or less and keep defaultDecimal without a log entry, while "12.50" goes
                ' on to Decimal.Parse.
                If Val(sourceText) > 0 Then

                    ' Decimal.Parse uses the current culture and the Number style, so thousands
                    ' separators are allowed: "1,234.50" gives 1234.50 on a US-English system.
                    ' Text Val accepts but Parse rejects, such as "12abc", reaches the Catch.
                    result = Decimal.Parse(sourceText)

                End If

            End If

        Catch ex As Exception
            Dim pe As New ArgumentException(String.Format("Invalid Decimal: The {0} text could not be converted to a valid decimal value.", fieldName), "sourceText", ex)
            If logMessage And Not logs Is Nothing And Not logTemplate Is Nothing Then
                logs.Add(ConversionLogWriter.CreateLogEntry(logTemplate, "Invalid Decimal", pe, String.Empty, String.Empty, EventType.Invalid_Entry))
            Else
                Throw pe
            End If

        End Try

        Return result

    End Function


    ''' <summary>
    ''' Parses any non-Nothing text, including zero and negatives; "" fails Decimal.Parse and is
    ''' logged or thrown like other bad input.
    ''' </summary>
    Public Function ParseDecimal(ByVal sourceText As String, ByVal fieldName As String, ByVal logMessage As Boolean, ByVal defaultDecimal As Decimal?, ByVal logEntries As ConversionLogWriter, ByVal DocNumber As String) As Decimal?
        Dim result As Decimal? = defaultDecimal
        If sourceText Is Nothing Then Return result
        Try
            result = Decimal.Parse(sourceText)
        Catch ex As Exception
            Dim pe As New ArgumentException(String.Format("Invalid Decimal: The {0} text could not be converted to a valid decimal value.", fieldName), "sourceText", ex)
            If logMessage And Not logEntries Is Nothing Then
                logEntries.LogError(DocNumber, "Invalid Decimal", EventType.Invalid_Entry, pe)
            Else
                Throw pe
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the named column as trimmed text, "" for DBNull or an empty field name. This OleDb
    ''' overload tests only for an empty name; the Odbc and SqlClient overloads also skip names made
    ''' of white space. A name the reader lacks throws from the indexer.
    ''' </summary>
    Public Function GetDataField(ByVal dataReader As OleDbDataReader, ByVal fieldName As String) As String
        Dim result As String = String.Empty
        If Not String.IsNullOrEmpty(fieldName) Then
            If Not IsDBNull(dataReader(fieldName)) Then result = Trim(CStr(dataReader(fieldName)))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Odbc reader form of GetDataField.
    ''' </summary>
    Public Function GetDataField(ByVal dataReader As Odbc.OdbcDataReader, ByVal fieldName As String) As String
        Dim result As String = String.Empty
        If Not String.IsNullOrWhiteSpace(fieldName) Then
            If Not IsDBNull(dataReader(fieldName)) Then result = Trim(CStr(dataReader(fieldName)))
        End If
        Return result
    End Function

    ''' <summary>
    ''' SqlClient reader form of GetDataField.
    ''' </summary>
    Public Function GetDataField(ByVal dataReader As SqlClient.SqlDataReader, ByVal fieldName As String) As String
        Dim result As String = String.Empty
        If Not String.IsNullOrWhiteSpace(fieldName) Then
            If Not IsDBNull(dataReader(fieldName)) Then result = Trim(CStr(dataReader(fieldName)))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the column as Date?, Nothing for DBNull or a blank name. DirectCast does not
    ''' convert: the reader must hand back a boxed DateTime, and any other type, such as a date held
    ''' in a text column, throws InvalidCastException.
    ''' </summary>
    Public Function getDataFieldAsDateTime(ByVal dataReader As OleDbDataReader, ByVal fieldName As String) As Date?
        Dim result As Date? = Nothing
        If Not String.IsNullOrWhiteSpace(fieldName) Then
            If Not IsDBNull(dataReader(fieldName)) Then result = DirectCast(dataReader(fieldName), Date?)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Odbc form; the same exact-type rule applies.
    ''' </summary>
    Public Function getDataFieldAsDateTime(ByVal dataReader As Odbc.OdbcDataReader, ByVal fieldName As String) As Date?
        Dim result As Date? = Nothing
        If Not String.IsNullOrWhiteSpace(fieldName) Then
            If Not IsDBNull(dataReader(fieldName)) Then result = DirectCast(dataReader(fieldName), Date?)
        End If
        Return result
    End Function

    ''' <summary>
    ''' SqlClient form; the column must come back as a DateTime.
    ''' </summary>
    Public Function getDataFieldAsDateTime(ByVal dataReader As SqlClient.SqlDataReader, ByVal fieldName As String) As Date?
        Dim result As Date? = Nothing
        If Not String.IsNullOrWhiteSpace(fieldName) Then
            If Not IsDBNull(dataReader(fieldName)) Then result = DirectCast(dataReader(fieldName), Date?)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the column as Integer?; the value must be boxed as a 32-bit Integer, so a smallint
    ''' or bigint column throws InvalidCastException instead of converting.
    ''' </summary>
    Public Function getDataFieldAsInteger(ByVal dataReader As Odbc.OdbcDataReader, ByVal fieldName As String) As Integer?
        Dim result As Integer? = Nothing
        If Not String.IsNullOrWhiteSpace(fieldName) Then
            If Not IsDBNull(dataReader(fieldName)) Then result = DirectCast(dataReader(fieldName), Integer?)
        End If
        Return result
    End Function

    ''' <summary>
    ''' OleDb form with the same 32-bit rule.
    ''' </summary>
    Public Function getDataFieldAsInteger(ByVal dataReader As OleDbDataReader, ByVal fieldName As String) As Integer?
        Dim result As Integer? = Nothing
        If Not String.IsNullOrWhiteSpace(fieldName) Then
            If Not IsDBNull(dataReader(fieldName)) Then result = DirectCast(dataReader(fieldName), Integer?)
        End If
        Return result
    End Function

    ''' <summary>
    ''' SqlClient form with the same 32-bit rule.
    ''' </summary>
    Public Function getDataFieldAsInteger(ByVal dataReader As SqlClient.SqlDataReader, ByVal fieldName As String) As Integer?
        Dim result As Integer? = Nothing
        If Not String.IsNullOrWhiteSpace(fieldName) Then
            If Not IsDBNull(dataReader(fieldName)) Then result = DirectCast(dataReader(fieldName), Integer?)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the column as Decimal?; DirectCast needs a boxed Decimal, so a float or double
    ''' column throws.
    ''' </summary>
    Public Function getDataFieldAsDecimal(ByVal dataReader As Odbc.OdbcDataReader, ByVal fieldName As String) As Decimal?
        Dim result As Decimal? = Nothing
        If Not String.IsNullOrWhiteSpace(fieldName) Then
            If Not IsDBNull(dataReader(fieldName)) Then result = DirectCast(dataReader(fieldName), Decimal?)
        End If
        Return result
    End Function

    ''' <summary>
    ''' The OleDb form uses CDec, which converts, so numeric columns of other types such as Double
    ''' or Integer are accepted here.
    ''' </summary>
    Public Function getDataFieldAsDecimal(ByVal dataReader As OleDbDataReader, ByVal fieldName As String) As Decimal?
        Dim result As Decimal? = Nothing
        If Not String.IsNullOrWhiteSpace(fieldName) Then
            If Not IsDBNull(dataReader(fieldName)) Then result = CDec(dataReader(fieldName))
        End If
        Return result
    End Function

    ''' <summary>
    ''' SqlClient form; decimal and money columns come back as Decimal and pass, others throw.
    ''' </summary>
    Public Function getDataFieldAsDecimal(ByVal dataReader As SqlClient.SqlDataReader, ByVal fieldName As String) As Decimal?
        Dim result As Decimal? = Nothing
        If Not String.IsNullOrWhiteSpace(fieldName) Then
            If Not IsDBNull(dataReader(fieldName)) Then result = DirectCast(dataReader(fieldName), Decimal?)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the column as Boolean?; the value must be a boxed Boolean, so a 0/1 integer or a
    ''' "Y"/"N" text column throws, while GetBool handles text flags.
    ''' </summary>
    Public Function getDataFieldAsBoolean(ByVal dataReader As Odbc.OdbcDataReader, ByVal fieldName As String) As Boolean?
        Dim result As Boolean? = Nothing
        If Not String.IsNullOrWhiteSpace(fieldName) Then
            If Not IsDBNull(dataReader(fieldName)) Then result = DirectCast(dataReader(fieldName), Boolean?)
        End If
        Return result
    End Function

    ''' <summary>
    ''' OleDb form with the same Boolean rule.
    ''' </summary>
    Public Function getDataFieldAsBoolean(ByVal dataReader As OleDbDataReader, ByVal fieldName As String) As Boolean?
        Dim result As Boolean? = Nothing
        If Not String.IsNullOrWhiteSpace(fieldName) Then
            If Not IsDBNull(dataReader(fieldName)) Then result = DirectCast(dataReader(fieldName), Boolean?)
        End If
        Return result
    End Function

    ''' <summary>
    ''' SqlClient form; a bit column comes back as Boolean and passes.
    ''' </summary>
    Public Function getDataFieldAsBoolean(ByVal dataReader As SqlClient.SqlDataReader, ByVal fieldName As String) As Boolean?
        Dim result As Boolean? = Nothing
        If Not String.IsNullOrWhiteSpace(fieldName) Then
            If Not IsDBNull(dataReader(fieldName)) Then result = DirectCast(dataReader(fieldName), Boolean?)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Runs the command through a data adapter and returns all rows as a DataTable. The adapter
    ''' opens a closed connection for the fill and closes it again, while an open one is left open.
    ''' </summary>
    Public Function getDataTable(ByVal command As OleDbCommand) As DataTable
        Dim dt As New DataTable
        Dim da As New OleDbDataAdapter
        da.SelectCommand = command
        da.Fill(dt)
        da.Dispose()
        Return dt
    End Function

    ''' <summary>
    ''' Odbc form of getDataTable with the same connection handling.
    ''' </summary>
    Public Function getDataTable(ByVal command As Odbc.OdbcCommand) As DataTable
        Dim dt As New DataTable
        Dim da As New Odbc.OdbcDataAdapter
        da.SelectCommand = command
        da.Fill(dt)
        da.Dispose()
        Return dt
    End Function


    ''' <summary>
    ''' Stores the caller's Instrument object as given, with no property copy; failures are logged
    ''' under Instruments and swallowed.
    ''' </summary>
    Public Sub InsertIntsrument(instrument As Instrument)
        Try
            DataController.Instruments.StoreInstrument(instrument)
        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred writing instrument record", ConversionSections.Instruments.ToString, "Exception")
        End Try

    End Sub
    ''' <summary>
    ''' Builds an image file name from the document text and a four-digit page: "A1234" with page 7
    ''' gives "A1234-0007.tif". Pages above 9999 keep all their digits, since PadLeft never
    ''' truncates.
    ''' </summary>
    Public Function NameImageFile(ByVal doc As String, ByVal page As Integer) As String
        NameImageFile = doc & "-" & page.ToString.PadLeft(4, "0"c) & ".tif"
    End Function

    ''' <summary>
    ''' Reverses the byte order on a little-endian machine, so 0x01000000 (16777216) becomes 1; on a
    ''' big-endian host the value comes back unchanged.
    ''' </summary>
    Public Function GetBigEndianInt(ByVal source As Integer) As Integer
        Return System.Net.IPAddress.NetworkToHostOrder(source)
    End Function


    ''' <summary>
    ''' Returns oldDoc carrying the listed values of newDoc. ReceiptID and CreateDateTime are taken
    ''' from oldDoc, and properties not named, such as DocID, keep their old values, so the result
    ''' still identifies the existing document.
    ''' </summary>
    Public Function UpdateExistingDocFields(ByVal oldDoc As Document, ByVal newDoc As Document) As Document

        Dim d As Document = oldDoc
        With d
            .DocNumber = newDoc.DocNumber
            .DepartmentID = newDoc.DepartmentID
            .DocumentDate = newDoc.DocumentDate
            .RecordDateTime = newDoc.RecordDateTime
            .CustomerID = newDoc.CustomerID
            ' Assigned from oldDoc, so refreshing from new source data keeps the existing receipt
            ' link; CreateDateTime below follows the same rule.
            .ReceiptID = oldDoc.ReceiptID
            .ReceivedFrom = newDoc.ReceivedFrom
            .ReturnTo = newDoc.ReturnTo
            .ReturnAdd1 = newDoc.ReturnAdd1
            .ReturnAdd2 = newDoc.ReturnAdd2
            .ReturnCity = newDoc.ReturnCity
            .ReturnState = newDoc.ReturnState
            .ReturnZip = newDoc.ReturnZip
            .DateReturned = newDoc.DateReturned
            .Pages = newDoc.Pages
            .Paid = newDoc.Paid
            .Notes = newDoc.Notes
            .Consideration = newDoc.Consideration
            .UCCDesc = newDoc.UCCDesc
            .ReleasedBy = newDoc.ReleasedBy
            .FileNumber = newDoc.FileNumber
            .ExpirationDate = newDoc.ExpirationDate
            .Exempt = newDoc.Exempt
            .Charged = newDoc.Charged
            .TitleNumber = newDoc.TitleNumber
            .CreateDateTime = oldDoc.CreateDateTime
            .CreatorID = newDoc.CreatorID
            .LastModID = newDoc.LastModID
            .LastModDateTime = newDoc.LastModDateTime
            .ValidatedDate = newDoc.ValidatedDate
            .MortgageAmount = newDoc.MortgageAmount
        End With

        Return d

    End Function

    ''' <summary>
    ''' Returns oldDI with the listed properties taken from newDI; anything not listed keeps oldDI's
    ''' value.
    ''' </summary>
    Public Function UpdateExistingDocInstrumentFields(ByVal oldDI As DocumentInstrument, ByVal newDI As DocumentInstrument) As DocumentInstrument

        ' All six listed fields, including the document and instrument ids, take newDI's values.
        Dim di As DocumentInstrument = oldDI
        With di
            .DocumentId = newDI.DocumentId
            .InstrumentId = newDI.InstrumentId
            .Book = newDI.Book
            .Page = newDI.Page
            .VolCert = newDI.VolCert
            .IsPrimary = newDI.IsPrimary
        End With

        Return di

    End Function

    ''' <summary>
    ''' Sets the charge and instrument on every receipt item of document d on receipt r. The amount
    ''' travels as a parameter, so its decimal value reaches SQL Server without text formatting,
    ''' while the ids are concatenated as integers.
    ''' </summary>
    Public Sub UpdateConvertedReceiptItems(ByVal con As SqlConnection, ByVal d As Integer, ByVal r As Integer, ByVal i As Integer, ByVal a As Decimal)
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "UPDATE ReceiptItems SET ChargeTotal = @amount, Instrumentid = " & i & " WHERE DocID = " & d & " AND ReceiptID = " & r
        cmd.CommandText = sSql
        cmd.Parameters.AddWithValue("@amount", a)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Rewrites the two transactions of document d on receipt r to amount a: Cash gets +a and
    ''' Charge gets -a, matching the pair InsertFees creates, so a = 40 gives 40 and -40.
    ''' </summary>
    Public Sub UpdateConvertedTransactions(ByVal con As SqlConnection, ByVal d As Integer, ByVal r As Integer, ByVal a As Decimal)
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "UPDATE Transactions SET Amount = @amount WHERE DocumentID = " & d & " AND ReceiptID = " & r & " AND PaymentType = 'Cash'"
        cmd.CommandText = sSql
        cmd.Parameters.AddWithValue("@amount", a)
        cmd.ExecuteNonQuery()
        sSql = "UPDATE Transactions SET Amount = @amount WHERE DocumentID = " & d & " AND ReceiptID = " & r & " AND PaymentType = 'Charge'"
        cmd.CommandText = sSql
        ' The same command and parameter serve both statements; only the value changes between
        ' them.
        cmd.Parameters("@amount").Value = a * -1
        cmd.ExecuteNonQuery()

        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Cuts text to maxLength characters and, when it had to cut, adds a Truncation entry for doc
    ''' with the field name and both values: "ABCDEFG" with maxLength 5 returns "ABCDE". Text must
    ''' not be Nothing, and logEntries must exist whenever truncation can happen.
    ''' </summary>
    Public Function ProcessTextString(ByVal text As String, ByVal maxLength As Integer, ByVal doc As String, ByVal field As String, ByVal logEntries As List(Of ConversionLog)) As String
        Dim ReturnString As String = text
        If ReturnString.Length > maxLength Then
            ReturnString = ReturnString.Substring(0, maxLength)
            Dim cLog As New ConversionLog With {.DocID = 0, .DocNumber = doc, .Comment = "Truncating " & field, .OriginalValue = text, .NewValue = ReturnString, .ConversionSection = ConversionSections.Documents.ToString, .Type = EventType.Truncation.ToString}
            logEntries.Add(cLog)
        End If
        Return ReturnString
    End Function


    ''' <summary>
    ''' Turns text of the form "date|time" into a date. The date part may be slash or dash text, an
    ''' eight-digit YYYYMMDD value or a compact form whose last four digits are month and day; the
    ''' result is whatever CDate makes of the rebuilt date text, or Nothing when IsDate rejects it.
    ''' </summary>
    Public Function ProcessDateTime(ByVal text As String, ByVal doc As String, ByVal field As String, ByVal logEntries As List(Of ConversionLog)) As Date?
        Dim newDate As Date?
        Dim d As String = Nothing
        Dim t As String = Nothing
        Dim y As String = Nothing
        Dim m As String = Nothing
        Dim tz As String = Nothing

        ' The text must contain "|": IndexOf returns -1 otherwise and Substring throws.
        ' "20240305|1430" gives d "20240305" and t "1430".
        d = text.Substring(0, text.IndexOf("|"))
        t = Trim(text.Substring(text.IndexOf("|") + 1, text.Length - (text.IndexOf("|") + 1)))
        ' Slash or dash dates such as "3/5/2024" or "2024-03-05" go straight to the IsDate check.
        If d.Contains("/") Then
            GoTo ParseTime

        ElseIf d.Contains("-") Then

            GoTo ParseTime

        ElseIf d.Length = 8 Then
            ' Must be YYYYMMDD

            y = d.Substring(0, 4)
            m = d.Substring(4, 2)
            tz = d.Substring(6, 2)
            ' Val strips leading zeros, so "20240305" becomes "3/5/2024".
            d = Val(m & "").ToString & "/" & Val(tz & "").ToString & "/" & y
        Else
            ' Compact form: the last two digits are the day, the two before them the month and
            ' what is left the year code; "1240305" gives day "05", month "03" and year code
            ' "124".
            tz = Right(d, 2)
            d = d.Substring(0, d.Length - tz.Length)
            m = Right(d, 2)
            d = d.Substring(0, d.Length - m.Length)
            ' Need to get year
            If d.Length = 2 Then
                ' This is 20th century
                y = "19" & d
            ElseIf d.Length = 3 Then
                ' Could be 20th or 21st century
                y = "20" & Right(d, 2)
            End If

            ' A day of 00 produces month-year text, e.g. "980300" gives "03-1998", and CDate
            ' decides what date that yields.
            If tz = "00" Then
                d = m & "-" & y
            Else
                d = Val(m & "").ToString & "/" & Val(tz & "").ToString & "/" & y
            End If

        End If

ParseTime:
        If Not String.IsNullOrEmpty(t) Then

            If t.Contains(" A") Or t.Contains(" P") Then
                tz = t.Substring(t.LastIndexOf(" "), t.Length - t.LastIndexOf(" "))
                t = Trim(t.Substring(0, t.Length - tz.Length))
                tz = Trim(tz)

            End If
            If t.Contains(":") Then

            ElseIf t.Length = 7 Or t.Length = 8 Then
                t = ""
            End If
        End If

        ' IsDate and CDate follow the current culture, so "3/5/2024" is March 5 on a US-English
        ' system.
        If IsDate(d) Then
            newDate = CDate(d)
        Else
            newDate = Nothing
        End If

        Return newDate

    End Function

    ''' <summary>
    ''' Full state name to its Abbreviation, "" when the name is not in States.
    ''' </summary>
    Public Function GetStateAbbrev(ByVal con As SqlConnection, ByVal st As String) As String
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT Abbreviation FROM States WHERE [Name] = '" & SqlSafe(st) & "'"
        cmd.CommandText = sSql
        Dim temp As String = cmd.ExecuteScalar & ""
        cmd.Dispose()
        Return temp
    End Function

    ''' <summary>
    ''' State of a zip code from ZipCodes, "" when the zip text is not there.
    ''' </summary>
    Public Function GetStateFromZip(ByVal con As SqlConnection, ByVal zip As String) As String
        Dim cmd As New SqlCommand
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT State FROM ZipCodes WHERE Zip = '" & SqlSafe(zip) & "'"
        cmd.CommandText = sSql
        Dim temp As String = cmd.ExecuteScalar & String.Empty
        cmd.Dispose()
        Return temp
    End Function

    ''' <summary>
    ''' City of a zip code, "" when the zip text is not in ZipCodes.
    ''' </summary>
    Public Function GetCityFromZip(ByVal con As SqlConnection, ByVal zip As String) As String
        Dim cmd As New SqlCommand
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT City FROM ZipCodes WHERE Zip = '" & SqlSafe(zip) & "'"
        cmd.CommandText = sSql
        Dim temp As String = cmd.ExecuteScalar & String.Empty
        cmd.Dispose()
        Return temp
    End Function

    ''' <summary>
    ''' Writes BalancingReport.txt in sPath and mirrors each figure into the conversion log as a
    ''' Record Balancing entry: totals for documents, instruments, receipts, legals, lookups,
    ''' related docs, parties and images, then tables by year, by department and of duplicate
    ''' numbers. It ends by filling ConvReviewMissingDocsDB with gaps in numeric document numbers
    ''' per department. con must be open; balancing entries and review rows from an earlier run are
    ''' cleared first, so a rerun replaces them.
    ''' </summary>
    Public Sub DoConversionReport(ByVal con As SqlConnection, ByVal sPath As String)

        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        Dim i, k, l, m, n, o, p, q, r, s, t, u, v, w, x, y As Integer
        Dim temp As String = String.Empty
        Dim dt As DataTable
        Dim da As SqlDataAdapter
        Dim dr As DataRow
        Dim d1, d2, d3, d4, d5 As String
        Dim cmd2 As SqlCommand
        Dim cdt As String
        Dim dx As DataTable

        'Delete previously generated record balancing entries in the conversion log
        sSql = "DELETE FROM ConversionLog WHERE Type = 'Record Balancing'"
        ' Removes the Record Balancing entries of an earlier run so the entries written below are
        ' not doubled.
        cmd.CommandText = sSql
        cmd.ExecuteNonQuery()

        ' Empties the missing-number review table that the loop at the end refills.
        sSql = "TRUNCATE TABLE ConvReviewMissingDocsDB"
        cmd.CommandText = sSql
        cmd.ExecuteNonQuery()

        ' Points DataController at the destination server and database from the form before the
        ' first WriteConversionLog call, since those entries are stored through DataController
        ' rather than con.
        DataController.CreateConnectionString(frmMain.txtDestSql.Text, frmMain.txtDestDatabase.Text)

        ' FileMode.Create replaces an existing report of the same name; mReportWriter buffers,
        ' which is why Flush follows each section.
        mReportFile = New FileStream(sPath & "\BalancingReport.txt", FileMode.Create)
        mReportWriter = New StreamWriter(mReportFile)

        ' The header uses the ProjectCounty setting in upper case.
        WriteReportEntry("-------------- CONVERSION STATS FOR " & My.Settings.ProjectCounty.ToUpper & " ----------------")

        'DOCUMENT AND RELATED COUNT

        UpdateStatus("Getting document and related record totals...")
        k = 0
        temp = "Number of Index Records Converted"
        sSql = "SELECT COUNT(*) FROM Documents"
        cmd.CommandText = sSql
        ' COUNT(*) always returns one row, so k is the document count even for an empty table.
        k = Val(cmd.ExecuteScalar & "")
        WriteReportEntry(temp & ": " & k & vbCrLf)
        ' Record_Balancing.ToString with the underscore replaced gives "Record Balancing", the
        ' type the DELETE above clears.
        WriteConversionLog(0, String.Empty, String.Empty, k.ToString, String.Empty, String.Empty, temp, ConversionSections.Documents.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))
        cdt = String.Empty
        temp = "First Recorded document date and time"
        ' In SQL Server, ascending order puts NULL first, so documents that lack a RecordDateTime
        ' are left out, as the Titles report does.
        sSql = "SELECT TOP 1 RecordDateTime FROM Documents WHERE RecordDateTime IS NOT NULL ORDER BY RecordDateTime"
        cmd.CommandText = sSql
        cdt = cmd.ExecuteScalar & ""
        If Not String.IsNullOrEmpty(cdt) Then
            ' Reformats the stored value with the current culture's short date and long time, e.g.
            ' "3/5/2024 2:30:00 PM".
            cdt = DateValue(cdt).ToShortDateString & " " & TimeValue(cdt).ToLongTimeString
            WriteReportEntry(temp & ": " & cdt)
            WriteConversionLog(0, String.Empty, String.Empty, cdt, String.Empty, String.Empty, temp, ConversionSections.Documents.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))
        End If

        mReportWriter.Flush()

        cdt = String.Empty
        temp = "Last Recorded document date and time"
        ' SQL Server sorts NULL last in descending order, so this takes the latest non-NULL
        ' RecordDateTime whenever one exists.
        sSql = "SELECT TOP 1 RecordDateTime FROM Documents ORDER BY RecordDateTime DESC"
        cmd.CommandText = sSql
        cdt = cmd.ExecuteScalar & ""
        If Not String.IsNullOrEmpty(cdt) Then
            cdt = DateValue(cdt).ToShortDateString & " " & TimeValue(cdt).ToLongTimeString
            WriteReportEntry(temp & ":  " & cdt & vbCrLf)
            WriteConversionLog(0, String.Empty, String.Empty, cdt, String.Empty, String.Empty, temp, ConversionSections.Documents.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))
        End If

        'STAT DOC: CASHBOOK
        u = 0
        temp = "Instrument types converted"
        sSql = "SELECT COUNT(*) FROM Instruments"
        cmd.CommandText = sSql
        u = Val(cmd.ExecuteScalar & "")
        WriteReportEntry(temp & ": " & u)
        WriteReportEntry("")
        WriteConversionLog(0, String.Empty, String.Empty, u.ToString, String.Empty, String.Empty, temp, ConversionSections.Instruments.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))
        mReportWriter.Flush()

        'STAT DOC: CASHBOOK
        w = 0
        temp = "Total Receipts"
        sSql = "SELECT COUNT(*) FROM Receipts"
        cmd.CommandText = sSql
        w = Val(cmd.ExecuteScalar & "")
        WriteReportEntry(temp & ": " & w)
        WriteConversionLog(0, String.Empty, String.Empty, w.ToString, String.Empty, String.Empty, temp, ConversionSections.Documents.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))

        'STAT DOC: CASHBOOK
        q = 0
        temp = "Records with no receipts"
        ' Counts documents saved with ReceiptID 0; a NULL ReceiptID is not counted here.
        sSql = "SELECT COUNT(*) FROM Documents WHERE ReceiptID = 0"
        cmd.CommandText = sSql
        q = Val(cmd.ExecuteScalar & "")
        WriteReportEntry(temp & ": " & q & vbCrLf)
        mReportWriter.Flush()
        WriteConversionLog(0, String.Empty, String.Empty, q.ToString, String.Empty, String.Empty, temp, ConversionSections.Documents.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))

        'STAT DOC: LEGACY
        v = 0
        temp = "Total Legals"
        sSql = "SELECT COUNT(*) FROM Legals"
        cmd.CommandText = sSql
        v = Val(cmd.ExecuteScalar & "")
        WriteReportEntry(temp & ": " & v)
        WriteConversionLog(0, String.Empty, String.Empty, v.ToString, String.Empty, String.Empty, temp, ConversionSections.Legals.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))

        'STAT DOC: LEGACY
        o = 0
        temp = "Records with no Legals"
        ' NOT IN with a subquery: if any Legals row had a NULL DocID, NOT IN would match nothing
        ' and the count would be 0; the party and image counts below share this form.
        sSql = "SELECT COUNT(*) FROM Documents WHERE DocID NOT IN(SELECT DocID FROM Legals)"
        cmd.CommandText = sSql
        o = Val(cmd.ExecuteScalar & "")
        WriteReportEntry(temp & ": " & o)
        WriteConversionLog(0, String.Empty, String.Empty, o.ToString, String.Empty, String.Empty, temp, ConversionSections.Documents.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))

        'STAT DOC: LEGACY
        y = 0
        temp = "Number of Subdivisions converted"
        sSql = "SELECT COUNT(*) FROM Subdivisions"
        cmd.CommandText = sSql
        y = Val(cmd.ExecuteScalar & "")
        WriteReportEntry(temp & ": " & y)
        WriteConversionLog(0, String.Empty, String.Empty, y.ToString, String.Empty, String.Empty, temp, ConversionSections.Lookups.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))


        'STAT DOC: LEGACY
        i = 0
        temp = "Number of Cities converted"
        sSql = "SELECT COUNT(*) FROM Cities"
        cmd.CommandText = sSql
        i = Val(cmd.ExecuteScalar & "")
        WriteReportEntry(temp & ": " & i & vbCrLf)
        WriteConversionLog(0, String.Empty, String.Empty, i.ToString, String.Empty, String.Empty, temp, ConversionSections.Lookups.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))
        mReportWriter.Flush()

        WriteReportEntry("")
        mReportWriter.Flush()

        x = 0
        temp = "Total Related Docs"
        sSql = "SELECT COUNT(*) FROM RelatedDocs"
        cmd.CommandText = sSql
        x = Val(cmd.ExecuteScalar & "")
        WriteConversionLog(0, String.Empty, String.Empty, x.ToString, String.Empty, String.Empty, temp, ConversionSections.Related.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))
        WriteReportEntry(temp & ": " & x)
        WriteReportEntry("")
        mReportWriter.Flush()

        'PARTIES

        s = 0
        r = 0
        ' PartyType 1 is reported as grantors and 2 as grantees.
        sSql = "SELECT COUNT(*) FROM Parties WHERE PartyType = 1"
        cmd.CommandText = sSql
        s = Val(cmd.ExecuteScalar & "")
        temp = "Total Grantors"
        WriteConversionLog(0, String.Empty, String.Empty, s.ToString, String.Empty, String.Empty, temp, ConversionSections.Parties.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))
        WriteReportEntry(temp & ": " & s)
        sSql = "SELECT COUNT(*) FROM Parties WHERE PartyType = 2"
        cmd.CommandText = sSql
        r = Val(cmd.ExecuteScalar & "")
        temp = "Total Grantees"
        WriteConversionLog(0, String.Empty, String.Empty, r.ToString, String.Empty, String.Empty, temp, ConversionSections.Parties.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))
        WriteReportEntry(temp & ": " & r & vbCrLf)
        mReportWriter.Flush()

        p = 0
        m = 0
        l = 0

        ' Documents with no party row of any type; the next two queries count documents missing
        ' each type separately, so a document with only grantors appears in the grantee count
        ' alone.
        sSql = "SELECT COUNT(*) FROM Documents WHERE DocID NOT IN (SELECT DocID FROM Parties)"
        cmd.CommandText = sSql
        p = Val(cmd.ExecuteScalar & "")
        temp = "Records with no parties"
        WriteConversionLog(0, String.Empty, String.Empty, p.ToString, String.Empty, String.Empty, temp, ConversionSections.Documents.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))

        WriteReportEntry(temp & ": " & p)

        sSql = "SELECT COUNT(*) FROM Documents WHERE DocID NOT IN (SELECT DocID FROM Parties WHERE PartyType = 1)"
        cmd.CommandText = sSql
        m = Val(cmd.ExecuteScalar & "")
        temp = "Records with no grantors"
        WriteConversionLog(0, String.Empty, String.Empty, m.ToString, String.Empty, String.Empty, temp, ConversionSections.Documents.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))

        WriteReportEntry(temp & ": " & m)

        sSql = "SELECT COUNT(*) FROM Documents WHERE DocID NOT IN (SELECT DocID FROM Parties WHERE PartyType = 2)"
        cmd.CommandText = sSql
        l = Val(cmd.ExecuteScalar & "")
        temp = "Records with no grantees"
        WriteConversionLog(0, String.Empty, String.Empty, l.ToString, String.Empty, String.Empty, temp, ConversionSections.Documents.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))

        WriteReportEntry(temp & ": " & l & vbCrLf)
        mReportWriter.Flush()

        UpdateStatus("Getting image counts...")
        t = 0
        sSql = "SELECT COUNT(*) FROM Images"
        cmd.CommandText = sSql
        t = Val(cmd.ExecuteScalar & "")
        temp = "Total Images"
        WriteConversionLog(0, String.Empty, String.Empty, t.ToString, String.Empty, String.Empty, temp, ConversionSections.Images.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))
        WriteReportEntry(temp & ": " & t)


        'STAT DOC: LEGACY
        n = 0
        temp = "Number of Records without Images"
        ' A document appears here when it has no image row at all.
        sSql = "SELECT COUNT(*) FROM Documents WHERE DocID NOT IN (SELECT DocID FROM Images)"
        cmd.CommandText = sSql
        n = Val(cmd.ExecuteScalar & "")
        WriteConversionLog(0, String.Empty, String.Empty, n.ToString, String.Empty, String.Empty, temp, ConversionSections.Documents.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))
        WriteReportEntry(temp & ": " & n & vbCrLf)

        mReportWriter.Flush()

        da = New SqlDataAdapter()
        dt = New DataTable()
        ' Lists instruments no document uses, by name; the code is padded to ten characters to
        ' line up the two report columns.
        sSql = "SELECT InstrumentID, Name, Code From Instruments WHERE InstrumentID NOT IN (SELECT InstrumentID FROM DocInstruments) ORDER BY Name"
        cmd.CommandText = sSql
        da.SelectCommand = cmd
        da.Fill(dt)

        If dt.Rows.Count > 0 Then
            temp = "Instruments not used on Documents"
            WriteReportEntry(temp & ":")
            WriteReportEntry("Code      Name")
            For Each row In dt.Rows
                d2 = row("Name")
                d1 = row("Code")
                d1 = d1.PadRight(10, " ")
                WriteConversionLog(0, String.Empty, Trim(d1), d2, String.Empty, String.Empty, temp, ConversionSections.Documents.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))

                WriteReportEntry(d1 & d2)
            Next
            WriteReportEntry("")
            mReportWriter.Flush()
            dt.Clear()
        End If

        ' Status messages go through the throttled UpdateStatus, so one sent within a second of
        ' the previous message is not shown.
        UpdateStatus("Getting counts by year...")
        dt = New DataTable()
        ' Groups documents by calendar year of RecordDateTime; documents without a date form a
        ' group whose Year is NULL, printed as an empty year.
        sSql = "SELECT DATEPART([YEAR] , RecordDateTime) AS Year, COUNT(Documents.DocID) AS DocCount FROM Documents GROUP BY DATEPART([YEAR], RecordDateTime) ORDER BY DATEPART([YEAR], RecordDateTime)"
        cmd.CommandText = sSql
        da.SelectCommand = cmd
        da.Fill(dt)

        If dt.Rows.Count > 0 Then
            temp = "Record counts by year"
            WriteReportEntry(temp & ":")
            WriteReportEntry("Year     Total Records")
            For Each row In dt.Rows
                d1 = row("Year") & ""
                d2 = Val(row("DocCount") & "").ToString
                d2 = d2.PadLeft(12, " ")
                WriteConversionLog(0, String.Empty, d1, Trim(d2), String.Empty, String.Empty, temp, ConversionSections.Documents.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))

                WriteReportEntry(d1 & d2)
            Next
            WriteReportEntry("")
            mReportWriter.Flush()
        End If

        dt = New DataTable()
        ' The inner join counts image rows per year, so a document with three images adds 3 here.
        sSql = "SELECT DATEPART([YEAR], RecordDateTime) AS Year, COUNT(ImageID) AS ImageCount FROM Documents INNER JOIN Images ON Documents.DocID = Images.DocID GROUP BY DATEPART([YEAR], RecordDateTime) ORDER BY DATEPART([YEAR], RecordDateTime)"
        cmd.CommandText = sSql
        da.SelectCommand = cmd
        da.Fill(dt)

        ' The per-year figures computed in the loop are stored in these added columns as well as
        ' written out.
        dt.Columns.Add("DocsWithImages")
        dt.Columns.Add("DocsWithoutImages")
        dt.Columns.Add("TotalDocs")
        If dt.Rows.Count > 0 Then
            temp = "Image counts by year"
            WriteReportEntry(temp & ":")
            WriteReportEntry("Year     Total Records    Docs w/ Images    Docs w/o Images    Total Images")
            For Each row In dt.Rows
                d1 = row("Year") & ""
                d2 = Val(row("ImageCount") & "").ToString
                ' Three more scalar queries per year: documents with images, documents without and
                ' all documents; the year is compared as quoted text, which SQL Server converts to
                ' the integer DATEPART returns.
                sSql = "SELECT COUNT(Documents.DocID) FROM Documents WHERE DocID IN(SELECT DocID FROM Images) AND DATEPART([YEAR], RecordDateTime) = '" & d1 & "'"
                cmd.CommandText = sSql
                d3 = Val(cmd.ExecuteScalar & "").ToString
                row("DocsWithImages") = d3
                sSql = "SELECT COUNT(Documents.DocID) FROM Documents WHERE DocID NOT IN(SELECT DocID FROM Images) AND DATEPART([YEAR], RecordDateTime) = '" & d1 & "'"
                cmd.CommandText = sSql
                d4 = Val(cmd.ExecuteScalar & "").ToString
                row("DocsWithoutImages") = d4
                sSql = "SELECT COUNT(Documents.DocID) as DocCount FROM Documents WHERE DATEPART([Year], RecordDateTime) = '" & d1 & "'"
                cmd.CommandText = sSql
                d5 = Val(cmd.ExecuteScalar & "").ToString
                row("TotalDocs") = d5
                ' The padding widths line the values up under the header; the log entry keeps the
                ' year and the trimmed image count.
                d5 = d5.PadLeft(18, " ")
                d3 = d3.PadLeft(19, " ")
                d4 = d4.PadLeft(20, " ")
                d2 = d2.PadLeft(18, " ")
                WriteConversionLog(0, String.Empty, d1, Trim(d2), String.Empty, String.Empty, temp, ConversionSections.Images.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))
                WriteReportEntry(d1 & d5 & d3 & d4 & d2)
            Next
            WriteReportEntry("")
            mReportWriter.Flush()
        End If

        UpdateStatus("Getting counts by department...")
        dt = New DataTable()
        ' One row per department with its document count; the loop adds image figures per
        ' department id.
        sSql = "SELECT COUNT(*) AS DocCount, DeptName, DepartmentID FROM Documents INNER JOIN Departments ON Documents.DepartmentID = Departments.DeptID GROUP BY DeptName, DepartmentID ORDER BY DeptName"
        cmd.CommandText = sSql
        da.SelectCommand = cmd
        da.Fill(dt)

        dt.Columns.Add("DocsWithImages")
        dt.Columns.Add("DocsWithoutImages")
        dt.Columns.Add("TotalImages")
        If dt.Rows.Count > 0 Then
            temp = "Record counts by department"
            WriteReportEntry(temp & ":")
            WriteReportEntry("Department       Records       Docs w/ Images   Docs w/o Images   Total Images")
            For Each row In dt.Rows
                d1 = Val(row("DocCount") & "").ToString
                d2 = row("DeptName")
                ' r now holds the department id; its earlier grantee count has already been
                ' written.
                r = Val(row("DepartmentID") & "")
                sSql = "SELECT COUNT(Documents.DocID) FROM Documents WHERE DocID IN(SELECT DocID FROM Images) AND DepartmentID = " & r
                cmd.CommandText = sSql
                d3 = Val(cmd.ExecuteScalar & "").ToString
                row("DocsWithImages") = d3
                sSql = "SELECT COUNT(Documents.DocID) FROM Documents WHERE DocID NOT IN(SELECT DocID FROM Images) AND DepartmentID = " & r
                cmd.CommandText = sSql
                d4 = Val(cmd.ExecuteScalar & "").ToString
                row("DocsWithoutImages") = d4
                sSql = "SELECT COUNT(Images.ImageID) as ImageCount FROM Images INNER JOIN Documents ON Documents.DocID = Images.Docid WHERE DepartmentID = " & r
                cmd.CommandText = sSql
                d5 = Val(cmd.ExecuteScalar & "").ToString
                row("TotalImages") = d5
                d1 = d1.PadLeft(16, " ")
                d3 = d3.PadLeft(21, " ")
                d4 = d4.PadLeft(18, " ")
                d5 = d5.PadLeft(15, " ")
                WriteConversionLog(0, String.Empty, Trim(d1), d2, String.Empty, String.Empty, temp, ConversionSections.Documents.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))
                WriteReportEntry(d2 & d1 & d3 & d4 & d5)
            Next
            WriteReportEntry("")
            mReportWriter.Flush()
        End If

        dt = New DataTable()
        ' Image rows per department name through the documents they belong to; departments without
        ' images do not appear.
        sSql = "SELECT DeptName, COUNT(ImageID) AS ImageCount FROM Departments INNER JOIN Documents ON Departments.DeptID = Documents.DepartmentID INNER JOIN Images ON Documents.DocID = Images.DocID GROUP BY DeptName ORDER BY DeptName"
        cmd.CommandText = sSql
        da.SelectCommand = cmd
        da.Fill(dt)

        If dt.Rows.Count > 0 Then
            temp = "Image counts by department"
            WriteReportEntry(temp & ":")
            WriteReportEntry("Images        Department")
            For Each row In dt.Rows
                d1 = Val(row("ImageCount") & "").ToString
                d2 = row("DeptName")
                d1 = d1.PadLeft(8, " ")
                WriteConversionLog(0, String.Empty, d1, d2, String.Empty, String.Empty, temp, ConversionSections.Images.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))
                WriteReportEntry(d1 & "       " & d2)
            Next
            WriteReportEntry("")
            mReportWriter.Flush()
        End If

        UpdateStatus("Getting duplicate doc numbers...")
        dt = New DataTable()
        ' Finds DocNumbers used by more than one document in the whole table, then groups them by
        ' department: a number used once in each of two departments shows two rows with count 1,
        ' and one used twice in the same department shows one row with count 2.
        sSql = "SELECT DocNumber, DeptName, COUNT(DocNumber) AS dupes FROM DOCUMENTS INNER JOIN Departments ON Documents.DepartmentID = Departments.DeptID WHERE (DocNumber IN (SELECT DocNumber FROM Documents AS temp GROUP BY DocNumber HAVING (COUNT(DocID) > 1))) GROUP BY DocNumber, DeptName ORDER BY DocNumber"
        cmd.CommandText = sSql
        da.SelectCommand = cmd
        da.Fill(dt)

        If dt.Rows.Count > 0 Then
            temp = "Duplicate doc numbers"
            WriteReportEntry(temp & ":")
            WriteReportEntry("DocNumber           Department          Duplicates")
            For Each row In dt.Rows
                d1 = row("DocNumber")
                d2 = row("DeptName")
                d3 = Val(row("dupes") & "").ToString
                d1 = d1.PadRight(20, " ")
                d2 = d2.PadRight(20, " ")
                d3 = d3.PadLeft(3, " ")
                WriteConversionLog(0, Trim(d1), Trim(d2), d3, String.Empty, String.Empty, temp, ConversionSections.Documents.ToString, EventType.Record_Balancing.ToString.Replace("_", " "))
                WriteReportEntry(d1 & d2 & d3)
            Next
            WriteReportEntry("")
            mReportWriter.Flush()
        End If

        ' Adds one "Add Notes" entry with comment "Conversion Notes"; the section parameter is
        ' text, so 0 is stored as "0".
        WriteConversionLog(0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, "Conversion Notes", 0, "Add Notes")

        UpdateStatus("Getting missing doc numbers...")
        dx = New DataTable()
        cmd2 = New SqlCommand()
        cmd2.Connection = con
        ' Walks every document ordered by department and padded number; each row's successor comes
        ' from getNextDocNumber within the same department.
        sSql = "SELECT DocID, DocNumber, DepartmentID, RecordDateTime, DeptName, DocNumberPadded FROM Documents LEFT JOIN Departments ON Documents.DepartmentID = Departments.DeptID ORDER BY DepartmentID, DocNumberPadded"
        cmd2.CommandText = sSql
        da.SelectCommand = cmd2
        da.Fill(dx)
        Dim did, dept As Integer
        Dim dn, nl, dp As String
        Dim recDate As Date?
        For Each dr In dx.Rows
            dn = dr("DocNumber")
            dp = Trim(dr("DocNumberPadded") & "")
            did = Val(dr("DocID") & "")
            dept = Val(dr("DepartmentID") & "")

            recDate = Nothing

            If Not IsDBNull(dr("RecordDateTime")) Then
                recDate = dr("RecordDateTime")

            End If

            ' Only numeric DocNumbers take part; alphanumeric ones are skipped.
            If IsNumeric(dr("DocNumber")) Then
                Dim edn As String
                Dim num As Integer
                edn = String.Empty

                ' getNextDocNumber returns "" for the last document of a department, and "" fails
                ' IsNumeric, so no gap is reported after it.
                nl = getNextDocNumber(con, dn, dp, dept)
                num = Val(dr("DocNumber") & "")
                If IsNumeric(nl) Then
                    m = Val(nl & "")
                    ' A difference above 1 is a gap: 1005 followed by 1009 gives expected next
                    ' 1006 and next 1009, while consecutive numbers differ by 1 and add no row.
                    If m - num > 1 Then
                        o = num + 1
                        edn = o.ToString()
                        ' One review row per gap with document, department and record date; Book,
                        ' Page and VolCert are left empty. recDate is concatenated as text in the
                        ' current culture's format.
                        sSql = "INSERT INTO ConvReviewMissingDocsDB (DocNumber, ExpectedNextDocNumber, NextDocNumber, RecordingDate, Book, Page, VolCert, DocID, DepartmentID) VALUES ('" & SqlSafe(dn) & "', '" & SqlSafe(edn) & "', '" & SqlSafe(nl) & "', '" & recDate & "', '', '', '', " & did & ", " & dept & ")"
                        cmd.CommandText = sSql
                        cmd.ExecuteNonQuery()
                    End If
                End If
            End If

        Next
        ' Closing the writer also closes mReportFile, after which WriteReportEntry finds CanWrite
        ' False and writes only a debug line.
        mReportWriter.Close()
        cmd.Dispose()
        MessageBox.Show("Report Written")
    End Sub

    ''' <summary>
    ''' Returns the DocNumber with the smallest DocNumberPadded above paddedNum in the same
    ''' department, "" when there is none. The comparison is between strings, so it follows numeric
    ''' order only while the padded values share one width and padding character.
    ''' </summary>
    Public Function getNextDocNumber(ByVal con As SqlConnection, ByVal docNum As String, ByVal paddedNum As String, ByVal dept As Integer) As String
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT TOP 1 DocNumber FROM Documents WHERE DocNumberPadded > '" & SqlSafe(paddedNum) & "' AND DepartmentID = " & dept & " ORDER BY DocNumberPadded"
        cmd.CommandText = sSql
        getNextDocNumber = cmd.ExecuteScalar & ""
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Writes TitlesBalancingReport.txt in sPath with the title count, earliest and latest issue
    ''' dates, cancelled titles and title liens; unlike DoConversionReport it writes nothing to the
    ''' conversion log.
    ''' </summary>
    Public Sub DoTitlesBalancingReport(ByVal con As SqlConnection, ByVal sPath As String)
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        mReportFile = New FileStream(sPath & "\TitlesBalancingReport.txt", FileMode.Create)
        mReportWriter = New StreamWriter(mReportFile)
        WriteReportEntry("------------------- TITLES AND LIENS COUNTS FOR " & My.Settings.ProjectCounty.ToUpper & " ------------------")
        'Titles
        Dim title As Integer = 0
        Dim lien As Integer
        'STAT TITLES: TITLES
        Dim firstDate As String
        Dim lastDate As String
        Dim cancel As Integer = 0
        Dim dt As Date
        sSql = "SELECT COUNT(*) FROM Titles"
        cmd.CommandText = sSql
        title = Val(cmd.ExecuteScalar & "")
        WriteReportEntry("Number of Titles: " & title & vbCrLf)

        firstDate = String.Empty
        sSql = "SELECT TOP 1 IssueDate FROM Titles WHERE IssueDate IS NOT NULL ORDER BY IssueDate"
        cmd.CommandText = sSql
        ' The scalar is assigned to a String; with no dated title it is Nothing and the date line
        ' is skipped, otherwise the date becomes current-culture text before DateValue and
        ' TimeValue reformat it.
        firstDate = cmd.ExecuteScalar
        If Not String.IsNullOrEmpty(firstDate) Then
            dt = DateValue(firstDate)
            firstDate = dt.ToShortDateString & " " & TimeValue(firstDate).ToLongTimeString
            WriteReportEntry("Earliest issued title date and time: " & firstDate & vbCrLf)
        End If

        lastDate = String.Empty
        sSql = "SELECT TOP 1 IssueDate FROM Titles WHERE IssueDate IS NOT NULL ORDER BY IssueDate DESC"
        cmd.CommandText = sSql
        lastDate = cmd.ExecuteScalar
        If Not String.IsNullOrEmpty(lastDate) Then
            dt = DateValue(lastDate)
            lastDate = dt.ToShortDateString & " " & TimeValue(lastDate).ToLongTimeString
            WriteReportEntry("Latest issued title date and time: " & lastDate & vbCrLf)
        End If

        mReportWriter.Flush()

        ' Cancelled = 1 counts titles whose flag is set; NULL flags are not counted.
        sSql = "SELECT COUNT(*) FROM Titles WHERE Cancelled = 1"
        cmd.CommandText = sSql
        cancel = Val(cmd.ExecuteScalar & "")
        WriteReportEntry("Number of cancelled titles: " & cancel & vbCrLf)

        mReportWriter.Flush()

        lien = 0
        sSql = "SELECT COUNT(*) FROM TitleLiens"
        cmd.CommandText = sSql
        lien = Val(cmd.ExecuteScalar & "")
        WriteReportEntry("Number of liens for titles: " & lien & vbCrLf)

        mReportWriter.Flush()


        mReportWriter.Close()
        cmd.Dispose()
        MessageBox.Show("Titles Balancing Report Written")

    End Sub
    ''' <summary>
    ''' Writes MarriageLicenseBalancingReport.txt in sPath with license and party counts from one
    ''' grouped query.
    ''' </summary>
    Public Sub DoMarriageLicenseBalanceReport(ByVal con As SqlConnection, ByVal sPath As String)
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        Dim dt As DataTable
        Dim da As SqlDataAdapter
        Dim d1, d2, d3 As String
        mReportFile = New FileStream(sPath & "\MarriageLicenseBalancingReport.txt", FileMode.Create)
        mReportWriter = New StreamWriter(mReportFile)
        WriteReportEntry("------------------- MARRIAGE LICENSE COUNTS FOR " & My.Settings.ProjectCounty.ToUpper & "  ------------------")
        da = New SqlDataAdapter()
        dt = New DataTable()

        ' Each license is joined to its parties twice, and HAVING keeps only rows pairing a type 1
        ' party with a type 2 party, leaving at most one group. A license with one party of each
        ' type adds 1 to all three counts, one missing either type adds nothing, and one with two
        ' type 1 parties yields two joined rows and adds 2 to each.
        sSql = "SELECT COUNT(MarriageLicenses.LicenseID) AS Licenses, COUNT(MarriageParties.PartyID) AS Party1, COUNT(MarriageParties_1.PartyID) AS Party2 FROM MarriageLicenses LEFT JOIN MarriageParties AS MarriageParties_1 ON MarriageLicenses.LicenseID = MarriageParties_1.LicenseID LEFT JOIN MarriageParties ON MarriageLicenses.LicenseID = MarriageParties.LicenseID GROUP BY MarriageParties.Type, MarriageParties_1.Type HAVING MarriageParties.Type = 1 AND MarriageParties_1.Type = 2"
        cmd.CommandText = sSql
        da.SelectCommand = cmd
        da.Fill(dt)

        If dt.Rows.Count > 0 Then
            WriteReportEntry("Marriage License totals")
            WriteReportEntry("Licenses         Party 1 Count   Party 2 Count")
            WriteReportEntry("--------------   --------------- -------------")
            For Each row In dt.Rows
                ' Licenses, Party 1 and Party 2 are right-aligned to 14, 18 and 14 characters
                ' under the header.
                d2 = Val(row("Licenses") & "").ToString.PadLeft(14, " "c)
                d1 = Val(row("Party1") & "").ToString.PadLeft(18, " "c)
                d3 = Val(row("Party2") & "").ToString.PadLeft(14, " "c)
                WriteReportEntry(d2 & d1 & d3)
            Next
            WriteReportEntry("")
            mReportWriter.Flush()
            dt.Clear()
        End If
        mReportWriter.Close()
        cmd.Dispose()
        MessageBox.Show("Marriage License Report Written")
    End Sub

    ''' <summary>
    ''' Writes DocCountsReport.txt in sPath: for each instrument code and name, the first and last
    ''' RecordDateTime and how many document links use it.
    ''' </summary>
    Public Sub DoDocCountsReport(ByVal con As SqlConnection, ByVal sPath As String)
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        Dim temp As String = String.Empty
        Dim dt As DataTable
        Dim da As SqlDataAdapter
        Dim d1, d2, d3, d4, d5 As String

        mReportFile = New FileStream(sPath & "\DocCountsReport.txt", FileMode.Create)
        mReportWriter = New StreamWriter(mReportFile)

        WriteReportEntry("------------------- DOC COUNTS FOR " & My.Settings.ProjectCounty.ToUpper & " ------------------")

        da = New SqlDataAdapter()
        dt = New DataTable()
        ' COUNT(Code) counts DocInstruments rows with a non-NULL code, so a document linked twice
        ' to one instrument counts twice and an instrument whose Code is NULL shows 0.
        sSql = "SELECT Code AS Type, [Name] AS Instrument, MIN(RecordDateTime) AS MINRECDATE, MAX(RecordDateTime) AS MAXRECDATE, COUNT(Code) AS [Count] FROM Instruments INNER JOIN DocInstruments ON Instruments.InstrumentID = DocInstruments.InstrumentID INNER JOIN Documents ON Documents.DocID = DocInstruments.DocID GROUP BY Code, [Name] ORDER BY Code"
        cmd.CommandText = sSql
        da.SelectCommand = cmd
        da.Fill(dt)

        If dt.Rows.Count > 0 Then
            temp = "Doc counts by instrument code:"
            WriteReportEntry(temp)
            WriteReportEntry("TYPE                      MINRECDATE               MAXRECDATE                     COUNT")
            WriteReportEntry("------------------------- ------------------------ ------------------------ -----------")

            For Each row In dt.Rows

                d2 = String.Empty
                d3 = String.Empty
                d4 = String.Empty
                d5 = String.Empty
                d1 = String.Empty

                If Not IsDBNull(row("Instrument")) Then
                    d1 = CStr(row("Instrument"))
                    ' The name is cut to 26 characters and padded to 26 so it fits the code column
                    ' when used in its place.
                    If d1.Length > 26 Then
                        d1 = d1.Substring(0, 26)
                    End If
                    d1 = d1.PadRight(26, " ")
                End If

                If Not IsDBNull(row("Type")) Then
                    d2 = row("Type").ToString.PadRight(26, " ")
                End If
                ' A NULL or blank code falls back to the padded instrument name.
                If String.IsNullOrWhiteSpace(d2) Or String.IsNullOrEmpty(d2) Then
                    d2 = d1
                End If

                If Not IsDBNull(row("MINRECDATE")) Then
                    d3 = row("MINRECDATE").ToString.PadRight(26, " ")
                End If
                If Not IsDBNull(row("MAXRECDATE")) Then
                    d4 = row("MAXRECDATE").ToString.PadRight(26, " ")
                End If
                If Not IsDBNull(row("COUNT")) Then
                    d5 = row("COUNT").ToString.PadLeft(10, " ")
                End If
                ' Rows with neither code nor name are skipped.
                If Not String.IsNullOrEmpty(d2) Then
                    WriteReportEntry(d2 & d3 & d4 & d5)
                End If
            Next
            WriteReportEntry("")
            mReportWriter.Flush()
            dt.Clear()
        End If
        mReportWriter.Close()
        cmd.Dispose()
        MessageBox.Show("Report Written")
    End Sub

    ''' <summary>
    ''' True when information_schema lists a table of that name in any schema of the current
    ''' database; the name is compared as given.
    ''' </summary>
    Public Function HasConversionTable(ByVal con As SqlConnection, ByVal tbl As String) As Boolean
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT table_name 'TableName' FROM information_schema.tables WHERE table_name = '" & SqlSafe(tbl) & "'"
        cmd.CommandText = sSql
        Dim temp As String = cmd.ExecuteScalar & String.Empty

        If Not String.IsNullOrEmpty(temp) Then
            HasConversionTable = True
        Else
            HasConversionTable = False
        End If

        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Loads every row of CCAXREP.txt and returns the Municipality Description of the first row
    ''' whose Municipality Code equals code. It returns "" when no row matches and Nothing when the
    ''' source has no rows.
    ''' </summary>
    Public Function GetCityName(ByVal con As SqlConnection, ByVal code As String) As String
        Dim cmd As New SqlCommand()
        Dim da As SqlDataAdapter
        Dim dt As DataTable
        Dim dr As DataRow
        Dim temp, sSql As String
        temp = Nothing

        da = New SqlDataAdapter()
        dt = New DataTable()

        cmd.Connection = con

        sSql = "SELECT * FROM CCAXREP.txt"
        cmd.CommandText = SqlSafe(sSql)

        da.SelectCommand = cmd
        da.Fill(dt)

        For Each dr In dt.Rows
            ' The comparison is late-bound between the column value and the string; the GoTo
            ' leaves the loop at the first match so later rows cannot overwrite temp with "".
            If dr("Municipality Code") = code Then
                temp = dr("Municipality Description") & ""
                GoTo go
            Else
                temp = ""
            End If
        Next
go:

        cmd.Dispose()
        Return temp
    End Function

    ''' <summary>
    ''' Counts image rows of a document, 0 for none.
    ''' </summary>
    Public Function GetDocPages(ByVal con As SqlConnection, ByVal doc As Integer) As Integer
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT COUNT(ImageID) FROM Images WHERE DocID = " & doc
        cmd.CommandText = sSql
        GetDocPages = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Overwrites the Pages column of one document; pages and docID are concatenated as integers.
    ''' </summary>
    Public Sub UpdateDocPages(con As SqlConnection, docID As Integer, pages As Integer)

        Dim cmd As New SqlCommand
        cmd.Connection = con

        Dim sSql As String

        sSql = "UPDATE Documents SET Pages = " & pages & " WHERE DocID = " & docID
        cmd.CommandText = sSql
        cmd.ExecuteNonQuery()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Replaces the Notes text of one document, with quotes escaped by SqlSafe.
    ''' </summary>
    Public Sub UpdateDocNotes(ByVal con As SqlConnection, docID As Integer, notes As String)

        Dim cmd As New SqlCommand
        cmd.Connection = con

        Dim sSql As String

        sSql = "UPDATE Documents SET Notes = '" & SqlSafe(notes) & "' WHERE DocID = " & docID
        cmd.CommandText = sSql
        cmd.ExecuteNonQuery()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Notes of a document, "" when missing or NULL.
    ''' </summary>
    Public Function GetDocNotes(ByVal con As SqlConnection, docID As Integer) As String
        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT Notes FROM Documents WHERE DocID = " & docID
        cmd.CommandText = sSql
        GetDocNotes = cmd.ExecuteScalar & String.Empty
        cmd.Dispose()
    End Function
    ''' <summary>
    ''' True when the first two letters, in any case, are JR, SR, II or IV: "Jr." and "III" match,
    ''' and so does "Ivan". Text shorter than two characters makes Substring throw.
    ''' </summary>
    Public Function IsSuffix(ByVal str As String) As Boolean
        IsSuffix = False
        Dim s As String
        s = str.Substring(0, 2).ToUpper
        Select Case s
            Case "JR"
                IsSuffix = True
            Case "SR"
                IsSuffix = True
            Case "II"
                IsSuffix = True
            Case "IV"
                IsSuffix = True
            Case Else
                IsSuffix = False
        End Select
    End Function

    ''' <summary>
    ''' Turns short date entries into MM/dd/yyyy text: T or TODAY, Y or YESTERDAY, three-letter
    ''' weekdays, slash dates and MMDD, MMDDYY or MMDDYYYY digits. Anything IsDate cannot read at
    ''' the end gives "".
    ''' </summary>
    Public Function AutoFormatDate(ByVal sIn As String) As String

        Dim sTmp As String
        Dim Temp As String
        Dim oError As Exception

        AutoFormatDate = ""
        If sIn = "" Then Exit Function
        Temp = sIn.ToUpper
        ' Keywords are compared after ToUpper, so "today" works too; their result passes through
        ' the same final IsDate check and formatting.
        If Temp = "T" Or Temp = "TODAY" Then
            sTmp = Date.Now.ToShortDateString
            AutoFormatDate = sTmp
        ElseIf Temp = "Y" Or Temp = "YESTERDAY" Then
            sTmp = Date.Now.AddDays(-1).ToShortDateString
            AutoFormatDate = sTmp
        ElseIf Temp = "SUN" Then
            ' DayOfWeek counts Sunday as 0, so each weekday keyword picks that day of the current
            ' Sunday-to-Saturday week: on a Wednesday MON gives two days ago and FRI two days
            ' ahead.
            sTmp = Date.Now.AddDays(0 - Date.Now.DayOfWeek).ToShortDateString
            AutoFormatDate = sTmp
        ElseIf Temp = "MON" Then
            sTmp = Date.Now.AddDays(1 - Date.Now.DayOfWeek).ToShortDateString
            AutoFormatDate = sTmp
        ElseIf Temp = "TUE" Then
            sTmp = Date.Now.AddDays(2 - Date.Now.DayOfWeek).ToShortDateString
            AutoFormatDate = sTmp
        ElseIf Temp = "WED" Then
            sTmp = Date.Now.AddDays(3 - Date.Now.DayOfWeek).ToShortDateString
            AutoFormatDate = sTmp
        ElseIf Temp = "THU" Then
            sTmp = Date.Now.AddDays(4 - Date.Now.DayOfWeek).ToShortDateString
            AutoFormatDate = sTmp
        ElseIf Temp = "FRI" Then
            sTmp = Date.Now.AddDays(5 - Date.Now.DayOfWeek).ToShortDateString
            AutoFormatDate = sTmp
        ElseIf Temp = "SAT" Then
            sTmp = Date.Now.AddDays(6 - Date.Now.DayOfWeek).ToShortDateString
            AutoFormatDate = sTmp
        End If
        ' Input with a slash is left to CDate, so its reading follows the current culture;
        ' "3/5/24" becomes 03/05/2024 on a US-English system.
        If InStr(1, sIn, "/") > 0 Then
            'Look for slashes
            Try
                AutoFormatDate = CDate(sIn)
            Catch oError
                'Ignore any errors; the date check below returns an empty string
            End Try
        ElseIf Len(sIn) = 4 Then
            'Assume its just MMDD without the slashes
            AutoFormatDate = Mid$(sIn, 1, 2) & "/" & Mid$(sIn, 3, 2) & "/" & Str(Year(Today))
        ElseIf Len(sIn) = 6 Then
            'Assume its just MMDDYY without the slashes
            AutoFormatDate = Mid$(sIn, 1, 2) & "/" & Mid$(sIn, 3, 2) & "/" & Mid$(sIn, 5, 2)
        ElseIf Len(sIn) = 8 Then
            'Assume its just MMDDYYYY without the slashes
            AutoFormatDate = Mid$(sIn, 1, 2) & "/" & Mid$(sIn, 3, 2) & "/" & Mid$(sIn, 5, 4)
        End If
        ' Final normalization: "0305" becomes 03/05 of the current year, "030524" becomes
        ' 03/05/2024 and "13/40/2024" gives "".
        If IsDate(AutoFormatDate) Then
            AutoFormatDate = Format(DateValue(AutoFormatDate), "MM/dd/yyyy")
        Else
            AutoFormatDate = String.Empty
        End If
    End Function

    ''' <summary>
    ''' Appends 2 to a one-letter part and 4 to a two-letter part and joins the parts without
    ''' spaces: "N SE" becomes "N2SE4", "NE" becomes "NE4", "NESW" becomes "NE4SW4" and "S" becomes
    ''' "S2".
    ''' </summary>
    Public Function FormatQuarters(ByVal lglPart As String) As String
        Dim l As String = String.Empty

        Dim t1 As String = String.Empty
        Dim t2 As String = String.Empty

        ' Only the first space splits the text, so "N SE NW" gives t1 "N" and t2 "SE NW", and the
        ' result is "N2SE NW4".
        If Trim(lglPart).Contains(" ") Then
            t1 = lglPart.Substring(0, lglPart.IndexOf(" "))
            t2 = lglPart.Substring(lglPart.IndexOf(" ") + 1, lglPart.Length - (lglPart.IndexOf(" ") + 1))
            If t1.Length = 1 Then
                t1 = t1 & "2"
            Else
                t1 = t1 & "4"
            End If
            If t2.Length = 1 Then
                t2 = t2 & "2"
            Else
                t2 = t2 & "4"
            End If
            l = t1 & t2
        Else
            ' Without a space, only lengths 1, 2 and 4 are handled; any other length returns "".
            If lglPart.Length = 1 Then
                lglPart = lglPart & "2"
                l = lglPart
            ElseIf lglPart.Length = 2 Then
                lglPart = lglPart & "4"
                l = lglPart
            ElseIf lglPart.Length = 4 Then
                t1 = lglPart.Substring(0, 2) & "4"
                t2 = lglPart.Substring(2, 2) & "4"
                l = t1 & t2
            End If
        End If
        Return l

    End Function

    ''' <summary>
    ''' Builds a Date from a date string (YYYYMMDD, or MM/DD/YYYY with exactly ten characters), a
    ''' time string and an AM/PM suffix: "20240305", "930" and "P" give 3/5/2024 9:30:00 PM. An
    ''' unrecognized date leaves the year empty and returns the default Date value, 1/1/0001
    ''' 00:00:00.
    ''' </summary>
    Public Function FormatDateTimeFromString(ByVal dt As String, ByVal tm As String, ByVal suffix As String) As Date
        Dim y As String = String.Empty
        Dim d As String = String.Empty
        Dim m As String = String.Empty
        Dim h As String = String.Empty
        Dim min As String = String.Empty
        Dim sec As String = String.Empty
        Dim s As String = String.Empty
        Dim dateOut As Date = Nothing
        Dim sDate As String = String.Empty

        If dt.Length = 8 AndAlso Not dt.Contains("/") Then
            'YYYYMMDD
            y = dt.Substring(0, 4)
            m = dt.Substring(4, 2)
            d = dt.Substring(6, 2)
        ElseIf dt.Length = 10 AndAlso dt.Contains("/") Then
            ' Ten-character slash dates are read by position as MM/DD/YYYY, so "03/05/2024" works
            ' while "3/5/2024" does not reach this branch.
            y = dt.Substring(6, 4)
            m = dt.Substring(0, 2)
            d = dt.Substring(3, 2)
        End If

        ' Times are read as HMM, HHMM, or H:MM and HH:MM with a colon, so both "9:30" and "10:30"
        ' work. Anything else becomes 12:00:00. With an "A" suffix that default turns into
        ' 12:00:00 AM.
        If tm.Length = 3 Then
            'HMM
            h = tm.Substring(0, 1)
            min = tm.Substring(1, 2)
            sec = "00"
        ElseIf tm.Length = 4 AndAlso Not tm.Contains(":") Then
            'HHMM
            h = tm.Substring(0, 2)
            min = tm.Substring(2, 2)
            sec = "00"
        ElseIf (tm.Length = 4 Or tm.Length = 5) AndAlso tm.Contains(":") Then
            'H:MM
            h = tm.Substring(0, tm.IndexOf(":"))
            min = tm.Substring(tm.IndexOf(":") + 1, tm.Length - (tm.IndexOf(":") + 1))
            sec = "00"
        Else
            'Set to 12 noon
            h = "12"
            min = "00"
            sec = "00"
        End If

        ' The suffix only has to contain an A or P in either case, so "am", "A.M." and "PM" all
        ' work; with neither, no AM/PM is appended and CDate reads the hour as 24-hour time.
        If suffix.Contains("A") Or suffix.Contains("a") Then
            s = "AM"
        ElseIf suffix.Contains("P") Or suffix.Contains("p") Then
            s = "PM"
        End If

        ' One of the time branches above always sets the hour, so in practice this check depends
        ' on the date having been recognized.
        If Not String.IsNullOrEmpty(y) AndAlso Not String.IsNullOrEmpty(h) Then
            sDate = Val(m & "").ToString & "/" & Val(d & "").ToString & "/" & y & " " & h & ":" & min & ":" & sec & " " & s
            dateOut = CDate(sDate)
        End If

        Return dateOut
    End Function

    ''' <summary>
    ''' Converts a compact date to Date with CDate, which throws when the rebuilt text is not a
    ''' date. Eight characters are read as YYYYMMDD; other lengths take the last two characters as
    ''' day, the two before as month and the rest as a year code.
    ''' </summary>
    Public Function FormatDateFromString(ByVal d As String) As Date

        Dim y As String = String.Empty
        Dim tempDate As String = String.Empty
        Dim m As String = String.Empty
        Dim t As String = String.Empty
        Dim formattedDate As String = String.Empty
        If d.Length = 8 Then
            y = y & Left(d, 4)
            m = Mid$(d, 5, 2)
            t = Mid$(d, 7, 2)
            tempDate = Val(m & "").ToString & "/" & Val(t & "").ToString & "/" & y
            formattedDate = tempDate
        Else
            Dim tmpDate As String = d
            Dim day1 As String = Right$(tmpDate, 2)
            tmpDate = tmpDate.Substring(0, tmpDate.Length - day1.Length)
            Dim month1 As String = Right$(tmpDate, 2)
            tmpDate = tmpDate.Substring(0, tmpDate.Length - month1.Length)
            ' A two-character year code is prefixed with 19 and a three-character one keeps its
            ' last two digits after 20: "980305" gives 1998 and "1240305" gives 2024. Other
            ' lengths leave the year empty and CDate decides the outcome.
            If tmpDate.Length = 2 Then
                y = "19" & tmpDate
            ElseIf tmpDate.Length = 3 Then
                y = "20" & Right$(tmpDate, 2)
            End If

            ' A 00 day produces month-year text, e.g. "980300" becomes "03-1998".
            If day1 = "00" Then
                formattedDate = month1 & "-" & y
            Else
                formattedDate = Val(month1 & "").ToString & "/" & Val(day1 & "").ToString & "/" & y
            End If

        End If
        ' CDate reads the rebuilt text with the current culture, so "3/5/1998" is March 5 on a
        ' US-English system.
        Return CDate(formattedDate)

    End Function


    ''' <summary>
    ''' Reorders YYYYMMDD into MM/DD/YYYY keeping leading zeros: "20240305" becomes "03/05/2024".
    ''' The text is not checked, and fewer than eight characters make Substring throw.
    ''' </summary>
    Public Function FormatDateString(ByVal d As String) As String

        Dim y As String = d.Substring(0, 4)
        Dim m As String = d.Substring(4, 2)
        Dim t As String = d.Substring(6, 2)
        Return m & "/" & t & "/" & y
    End Function

    ''' <summary>
    ''' Maps the exact texts "1", "Y" and "T" to True and everything else to False; the match is
    ''' case-sensitive and untrimmed, so "y" and " Y" are False.
    ''' </summary>
    Public Function GetBool(ByVal value As String) As Boolean

        Select Case value

            Case "1"
                Return True

            Case "0"
                Return False
            Case "Y"
                Return True
            Case "N"
                Return False
            Case "T"
                Return True
            Case "F"
                Return False
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Inserts or updates an Options row by key. The lookup and the write run on the same
    ''' connection and, when trans is given, inside that transaction; con has to be an open
    ''' connection even though it is Optional, because ExecuteScalar needs one.
    ''' </summary>
    Public Sub SetOption(ByVal OptionKey As String, ByVal sValue As String, Optional con As SqlConnection = Nothing, Optional trans As SqlTransaction = Nothing)

        Dim q As New SqlCommand()
        Dim sSql As String = "SELECT OptionID FROM Options WHERE OptionKey = '" & SqlSafe(OptionKey) & "'"
        q.Connection = con
        If Not trans Is Nothing Then q.Transaction = trans
        q.CommandText = sSql
        ' Val of the found OptionID is read as a Boolean: any non-zero id updates the row, while 0
        ' for a missing key inserts a new one.
        If Val(q.ExecuteScalar & "") Then
            sSql = "UPDATE Options SET OptionValue = '" & SqlSafe(sValue) & "' WHERE OptionKey = '" & SqlSafe(OptionKey) & "'"
        Else
            sSql = "INSERT INTO Options (OptionKey, OptionValue) VALUES ('" & SqlSafe(OptionKey) & "', '" & SqlSafe(sValue) & "')"
        End If
        q.CommandText = sSql
        q.ExecuteNonQuery()
        q.Dispose()

    End Sub

    ''' <summary>
    ''' Returns the CLIENTNAME environment variable, which Windows sets to the client computer's
    ''' name in a Remote Desktop session, and falls back to the local machine name when it is
    ''' missing, empty or "Console".
    ''' </summary>
    Public Function GetMachineName() As String
        Try
            GetMachineName = Environment.GetEnvironmentVariable("CLIENTNAME")
            If GetMachineName = "Console" Then GetMachineName = ""
        Catch ex As Exception
            GetMachineName = ""
        End Try
        If GetMachineName = "" Then GetMachineName = Environment.MachineName
    End Function

    ''' <summary>
    ''' True when an image row exists for that document and page number, judged by an ImageID above
    ''' 0.
    ''' </summary>
    Public Function ImageExists(ByVal con As SqlConnection, ByVal doc As Integer, ByVal page As Integer) As Boolean
        Dim cmd As New SqlCommand
        cmd.Connection = con
        Dim sSql As String
        sSql = "SELECT ImageID FROM Images WHERE DocID = " & doc & " AND PageNumber = " & page
        cmd.CommandText = sSql
        Dim i As Integer = Val(cmd.ExecuteScalar & "")
        ImageExists = i > 0
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Needs a report sub to have assigned mReportFile first, since CanWrite is read on it; once
    ''' the writer is closed CanWrite is False and only a debug line is written.
    ''' </summary>
    Public Sub WriteReportEntry(ByVal msg As String)

        If mReportFile.CanWrite Then
            mReportWriter.WriteLine(msg)
        Else
            Debug.WriteLine("Can't write to report")
        End If

    End Sub


    ''' <summary>
    ''' Last count shown by the count overloads of UpdateStatus, used for the change shown in
    ''' parentheses; both count overloads read and update it, while the message-only overload leaves
    ''' it alone.
    ''' </summary>
    Dim previousCount As Integer = 0

    ''' <summary>
    ''' Shows Message with a running count and the change since the last shown count, at most once a
    ''' second unless Force is set: counts 1200 then 1350 show "(150)". Application.DoEvents lets
    ''' the form repaint and handle input during long loops.
    ''' </summary>
    Public Sub UpdateStatus(ByVal Message As String, ByVal Count As Integer, Optional ByVal Force As Boolean = False)

        ' Static keeps lastsent between calls, and each overload has its own, so the one-second
        ' limit applies per overload. It starts at Date's minimum value, so the first call always
        ' updates.
        Static lastsent As Date
        If lastsent.AddSeconds(1) <= Now() Or Force Then
            frmMain.lblStatus.Text = Message & " Count: " & Count & " (" & Count - previousCount & ")"
            previousCount = Count
            Application.DoEvents()
            lastsent = Now
        End If

    End Sub

    ''' <summary>
    ''' Message-only status update, throttled to once a second unless Force is set.
    ''' </summary>
    Public Sub UpdateStatus(ByVal Message As String, Optional ByVal Force As Boolean = False)

        Static lastsent As Date
        If lastsent.AddSeconds(1) <= Now() Or Force Then
            frmMain.lblStatus.Text = Message
            Application.DoEvents()
            lastsent = Now
        End If

    End Sub

    ''' <summary>
    ''' Adds a percentage of Total to the count display.
    ''' </summary>
    Public Sub UpdateStatus(ByVal Message As String, ByVal Count As Integer, ByVal Total As Integer, Optional ByVal Force As Boolean = False)

        Static lastsent As Date
        If lastsent.AddSeconds(1) <= Now() Or Force Then
            ' 100 * Count / Total is floating-point division, rounded when stored in an Integer:
            ' 37 of 120 gives 30.83, shown as 31. A Total of 0 makes the quotient NaN or infinite,
            ' and the conversion then throws OverflowException.
            Dim p As Integer = 100 * Count / Total
            frmMain.lblStatus.Text = Message & " Percent: " & p & "% Count: " & Count & " (" & Count - previousCount & ")"
            previousCount = Count
            Application.DoEvents()
            lastsent = Now
        End If

    End Sub
    ''' <summary>
    ''' Creates one "No Image Converted" log entry for each document without an image row, after the
    ''' user confirms. The query runs twice: the DataTable fill gives the total for the prompt and
    ''' progress display, and the reader supplies the rows written.
    ''' </summary>
    Public Sub FindDocumentsWithoutImages(ByVal con As SqlConnection)

        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        Dim dr As SqlDataReader
        Dim key As DialogResult
        Dim i As Integer
        Dim sSql As String
        Dim docid, docnum As String
        Dim count As Integer
        ' The LEFT JOIN keeps documents without a matching image, which then have a NULL b.DocID.
        sSql = "SELECT a.[DocID],[DocNumber] FROM Documents a LEFT JOIN Images b ON a.DocID = b.DocID WHERE b.DocID IS NULL"
        cmd.CommandText = sSql

        da.SelectCommand = cmd
        da.Fill(dt)

        count = dt.Rows.Count
        i = 0
        ' The reader is opened before the prompt and closed on both the Cancel and the OK paths.
        dr = cmd.ExecuteReader
        key = MessageBox.Show(String.Format("There are {0} documents without images, now creating an error message for each one.", count), "Find Documents Without Images", MessageBoxButtons.OKCancel)
        If key = DialogResult.Cancel Then
            MessageBox.Show("Cancel pressed, no errors have been created.")
            dr.Close()
            cmd.Dispose()
            Exit Sub
        ElseIf key = DialogResult.OK Then

            While dr.Read()
                docid = GetDataField(dr, "DocID")
                docnum = GetDataField(dr, "DocNumber")
                ' The section argument 3 is stored as the text "3"; DocID is read back as text and
                ' converted with CInt.
                WriteConversionLog(CInt(docid), docnum, "", "", "This document does not have a converted image.", "", "No Image Converted", 3, "No Image Converted")
                i = i + 1
                UpdateStatus(String.Format("Checking Doc {0}({1}) for images ", docnum, docid), i, count)
            End While
            dr.Close()
            cmd.Dispose()
            MessageBox.Show(String.Format("Done creating errors for the {0} documents without images.", count), "Find Documents Without Images")
        End If
    End Sub

    ''' <summary>
    ''' Turns any value into text, with Nothing becoming "", and doubles each single quote so the
    ''' text can sit inside a quoted SQL literal: it's becomes it''s.
    ''' </summary>
    Public Function SqlSafe(ByVal o As Object) As String
        Dim s As String = o & String.Empty
        Return s.Replace("'", "''")
    End Function

End Module
