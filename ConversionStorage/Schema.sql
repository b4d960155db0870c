-- Destination (review storage) schema used by ZalteFen and ConversionStorage.DataController.
-- Plain T-SQL; statements are separated by lines holding only GO.

CREATE TABLE Documents (
    DocID int IDENTITY(1,1) PRIMARY KEY,
    DocNumber nvarchar(20) NOT NULL,
    DocNumberPadded nvarchar(50) NULL,
    OldDocNumber nvarchar(20) NULL,
    DepartmentID int NULL,
    DocumentDate datetime NULL,
    RecordDateTime datetime NULL,
    CustomerID int NULL,
    ReceiptID int NOT NULL DEFAULT 0,
    ReceivedFrom nvarchar(50) NULL,
    ReturnTo nvarchar(50) NULL,
    ReturnAdd1 nvarchar(50) NULL,
    ReturnAdd2 nvarchar(50) NULL,
    ReturnCity nvarchar(50) NULL,
    ReturnState nvarchar(2) NULL,
    ReturnZip nvarchar(10) NULL,
    DateReturned datetime NULL,
    Pages int NULL,
    Paid decimal(19,4) NULL,
    Notes nvarchar(max) NULL,
    Consideration decimal(19,4) NULL,
    UCCDesc nvarchar(40) NULL,
    ReleasedBy nvarchar(20) NULL,
    FileNumber nvarchar(20) NULL,
    TitleNumber nvarchar(10) NULL,
    Exempt bit NULL,
    Charged bit NULL,
    CreateDateTime datetime NULL,
    CreatorID int NULL,
    LastModDateTime datetime NULL,
    LastModID int NULL,
    ValidatedDate datetime NULL,
    ExpirationDate datetime NULL,
    MortgageAmount decimal(19,4) NULL,
    eVendorID int NULL
)
GO

CREATE TABLE DocInstruments (
    DocInstrumentID int IDENTITY(1,1) PRIMARY KEY,
    DocID int NULL,
    InstrumentID int NULL,
    Book nvarchar(30) NULL,
    Page nvarchar(10) NULL,
    VolCert nvarchar(10) NULL,
    IsPrimary bit NULL
)
GO

CREATE TABLE Instruments (
    InstrumentID int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(50) NULL,
    Code nvarchar(15) NULL,
    BookTypeID int NULL,
    FeeStructureID int NULL,
    FieldGroupID int NULL,
    WorkflowSchemaID int NULL,
    FileNumberGroupID int NULL,
    eRecordingSchemaID int NULL,
    Party1 nvarchar(50) NULL,
    Party2 nvarchar(50) NULL,
    DocLabel2 nvarchar(50) NULL,
    eRecord bit NULL,
    ExportToiDoc bit NULL,
    HasLabelsDefined bit NULL,
    LienSearch bit NULL,
    MortgageReg bit NULL,
    PT55 bit NULL,
    SalesReport bit NULL,
    ShowAssessorTab bit NULL,
    ShowCollateralTab bit NULL,
    ShowExtendedTab bit NULL
)
GO

CREATE TABLE DeptInstruments (
    DeptID int NULL,
    InstrumentID int NULL
)
GO

CREATE TABLE Parties (
    PartyID int IDENTITY(1,1) PRIMARY KEY,
    DocID int NULL,
    PartyName nvarchar(70) NULL,
    PartyType int NULL,
    SortOrder int NULL
)
GO

CREATE TABLE PartyAddresses (
    PartyAddressID int IDENTITY(1,1) PRIMARY KEY,
    PartyID int NULL,
    Address1 nvarchar(50) NULL,
    Address2 nvarchar(50) NULL,
    City nvarchar(50) NULL,
    State nvarchar(2) NULL,
    Zip nvarchar(10) NULL
)
GO

CREATE TABLE Legals (
    LegalID int IDENTITY(1,1) PRIMARY KEY,
    DocID int NULL,
    Sort int NULL,
    Block nvarchar(4) NULL,
    Lot nvarchar(10) NULL,
    Twp nvarchar(7) NULL,
    Rge nvarchar(7) NULL,
    Sec nvarchar(2) NULL,
    Legal nvarchar(1024) NULL,
    LegalCompare bigint NULL,
    Notes nvarchar(max) NULL,
    Custom1 nvarchar(20) NULL,
    Custom2 nvarchar(20) NULL,
    Custom3 nvarchar(20) NULL,
    Page int NULL,
    AbstractNumber int NULL,
    CityID int NULL,
    SubdivisionID int NULL,
    SurveyName nvarchar(256) NULL
)
GO

CREATE TABLE Images (
    ImageID int IDENTITY(1,1) PRIMARY KEY,
    DocID int NULL,
    PageNumber int NULL,
    FileName nvarchar(255) NULL,
    RelativePath nvarchar(255) NULL
)
GO

CREATE TABLE Receipts (
    ReceiptID int IDENTITY(1,1) PRIMARY KEY,
    ReceiptNumber nvarchar(20) NULL,
    ReceiptDateTime datetime NULL,
    Amount decimal(19,4) NULL
)
GO

CREATE TABLE ReceiptItems (
    ReceiptItemID int IDENTITY(1,1) PRIMARY KEY,
    ReceiptID int NULL,
    DocID int NULL,
    InstrumentID int NULL,
    ChargeTotal decimal(19,4) NULL
)
GO

CREATE TABLE Transactions (
    TransactionID int IDENTITY(1,1) PRIMARY KEY,
    ReceiptID int NULL,
    ReceiptItemID int NULL,
    DocumentID int NULL,
    AccountID int NULL,
    Amount decimal(19,4) NULL,
    PaymentType nvarchar(20) NULL
)
GO

CREATE TABLE ConversionLog (
    ConversionLogID int IDENTITY(1,1) PRIMARY KEY,
    DocID int NULL,
    DocNumber nvarchar(50) NULL,
    ConversionSection nvarchar(50) NULL,
    Type nvarchar(50) NULL,
    Comment nvarchar(max) NULL,
    Exception nvarchar(max) NULL,
    InnerException nvarchar(max) NULL,
    OriginalValue nvarchar(max) NULL,
    NewValue nvarchar(max) NULL
)
GO

CREATE TABLE ConversionKey (
    DocID int NULL,
    DocumentID nvarchar(50) NULL,
    Department nvarchar(50) NULL,
    AttachmentID nvarchar(50) NULL
)
GO

CREATE TABLE ConvReviewMissingDocsDB (
    DocNumber nvarchar(20) NULL,
    ExpectedNextDocNumber nvarchar(20) NULL,
    NextDocNumber nvarchar(20) NULL,
    RecordingDate datetime NULL,
    Book nvarchar(30) NULL,
    Page nvarchar(10) NULL,
    VolCert nvarchar(10) NULL,
    DocID int NULL,
    DepartmentID int NULL
)
GO

CREATE TABLE EventLogs (
    EventLogID int IDENTITY(1,1) PRIMARY KEY,
    Title nvarchar(50) NULL,
    Details nvarchar(max) NULL,
    ItemType int NULL,
    UserID int NULL,
    ItemID int NULL,
    EventDateTime datetime NULL,
    WorkStation nvarchar(50) NULL
)
GO

CREATE TABLE MarriageLicenses (
    LicenseID int IDENTITY(1,1) PRIMARY KEY,
    LicenseNumber nvarchar(20) NULL,
    DocID int NULL,
    RecordedDocID int NULL,
    IssuedBy int NULL,
    ReturnedBy int NULL,
    RecordedBy int NULL,
    CeremonyState int NULL,
    ApplicationDate datetime NULL,
    MarriageDate datetime NULL,
    ReturnedDate datetime NULL,
    IssueDate datetime NULL,
    RecordedDate datetime NULL,
    IssuedByTitle nvarchar(100) NULL,
    IssuedByCounty nvarchar(100) NULL,
    CeremonyType nvarchar(50) NULL,
    MaritalStatus nvarchar(50) NULL,
    HowRelated nvarchar(50) NULL,
    CeremonyCity nvarchar(100) NULL,
    CeremonyCounty nvarchar(100) NULL,
    ReturnedByTitle nvarchar(150) NULL,
    RecordedByTitle nvarchar(150) NULL,
    ResidenceStreet nvarchar(250) NULL,
    ResidenceCity nvarchar(250) NULL,
    ResidenceZip nvarchar(20) NULL,
    MarriageLocation nvarchar(100) NULL,
    AreApplicantsRelated bit NULL,
    HadCounciling bit NULL
)
GO

CREATE TABLE MarriageParties (
    PartyID int IDENTITY(1,1) PRIMARY KEY,
    LicenseID int NULL,
    Type int NULL,
    FirstName nvarchar(50) NULL,
    MiddleName nvarchar(50) NULL,
    LastName nvarchar(50) NULL,
    Suffix nvarchar(20) NULL,
    MaidenName nvarchar(50) NULL,
    BirthName nvarchar(150) NULL,
    AltFirstName nvarchar(50) NULL,
    AltMiddleName nvarchar(50) NULL,
    AltLastName nvarchar(50) NULL,
    SSN nvarchar(20) NULL,
    DOB datetime NULL,
    Gender int NULL,
    Street nvarchar(250) NULL,
    City nvarchar(100) NULL,
    State int NULL,
    Zip nvarchar(20) NULL,
    ResidenceCounty nvarchar(100) NULL,
    EmailAddress nvarchar(100) NULL,
    Telephone nvarchar(25) NULL,
    POB int NULL,
    POBText nvarchar(10) NULL,
    BirthPlace nvarchar(150) NULL,
    BirthCounty nvarchar(100) NULL,
    BirthCity nvarchar(100) NULL,
    MarriageCount int NULL,
    Education int NULL,
    College int NULL,
    EndReasonID int NULL,
    DateEnded datetime NULL,
    ApproximateEndDate nvarchar(50) NULL,
    CourtType nvarchar(100) NULL,
    PreviousMarriageLocation nvarchar(250) NULL,
    PreviousPartner nvarchar(150) NULL,
    RaceID int NULL,
    ProofTypeID int NULL,
    ProofDescription nvarchar(250) NULL,
    ProofAge int NULL,
    Classification int NULL,
    FelonyLocation nvarchar(250) NULL,
    HasFelonyConviction bit NULL,
    IsFirstMarriage bit NULL,
    RelatedToApplicant bit NULL,
    DelinquentSupport bit NULL,
    DivorcedLast30 bit NULL,
    EitherMarried bit NULL,
    OtherNotMarried bit NULL,
    VoluntaryContribution bit NULL
)
GO

CREATE TABLE MarriagePartyParents (
    ParentID int IDENTITY(1,1) PRIMARY KEY,
    PartyID int NULL,
    TypeID int NULL,
    FirstName nvarchar(50) NULL,
    MiddleName nvarchar(50) NULL,
    LastName nvarchar(50) NULL,
    FullName nvarchar(150) NULL,
    MaidenName nvarchar(50) NULL,
    Location nvarchar(50) NULL,
    POB int NULL,
    Address nvarchar(150) NULL,
    City nvarchar(50) NULL,
    State int NULL,
    Zip nvarchar(20) NULL
)
GO

CREATE TABLE MarriageWitnesses (
    WitnessID int IDENTITY(1,1) PRIMARY KEY,
    LicenseID int NULL,
    Type int NULL,
    Name nvarchar(100) NULL,
    FirstName nvarchar(100) NULL,
    LastName nvarchar(100) NULL,
    Title nvarchar(100) NULL,
    CredentialsRecorded nvarchar(100) NULL,
    Street nvarchar(100) NULL,
    City nvarchar(100) NULL,
    County nvarchar(50) NULL,
    State int NULL,
    Zip nvarchar(20) NULL,
    TelephoneNumber nvarchar(20) NULL
)
GO

CREATE TABLE BirthAndDeath (
    BirthAndDeathID int IDENTITY(1,1) PRIMARY KEY,
    DocID int NULL,
    RecordType nvarchar(10) NULL,
    FirstName nvarchar(50) NULL,
    MiddleName nvarchar(50) NULL,
    LastName nvarchar(50) NULL,
    Gender nvarchar(7) NULL,
    SSN nvarchar(50) NULL,
    BirthDate datetime NULL,
    DeathDate datetime NULL,
    City nvarchar(50) NULL,
    County nvarchar(50) NULL,
    Father nvarchar(100) NULL,
    Mother nvarchar(100) NULL,
    Informant nvarchar(125) NULL,
    PlaceOfDeath nvarchar(200) NULL,
    Cemetery nvarchar(100) NULL,
    Plot nvarchar(200) NULL
)
GO

CREATE TABLE BookVault (
    BookVaultID int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(100) NULL,
    ParentID int NULL,
    Restricted bit NULL,
    Active bit NULL
)
GO

CREATE TABLE BookVaultImages (
    BookVaultImageID int IDENTITY(1,1) PRIMARY KEY,
    BookVaultListingID int NULL,
    RelativePath nvarchar(255) NULL,
    FileName nvarchar(255) NULL,
    PageNumber int NULL,
    CreatedDocID int NULL
)
GO

CREATE TABLE HistoricalIndexListings (
    HistoricalIndexListingID int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(100) NULL,
    ParentID int NULL,
    Restricted bit NULL
)
GO

CREATE TABLE HistoricalIndexImages (
    HistoricalIndexImageID int IDENTITY(1,1) PRIMARY KEY,
    HistoricalIndexListingID int NULL,
    RelativePath nvarchar(255) NULL,
    FileName nvarchar(255) NULL,
    PageNumber int NULL
)
GO

CREATE TABLE Customers (
    CustomerID int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(50) NULL,
    ExternalID nvarchar(20) NULL,
    Address1 nvarchar(50) NULL,
    Address2 nvarchar(50) NULL,
    City nvarchar(50) NULL,
    State nvarchar(2) NULL,
    Zip nvarchar(10) NULL,
    Phone nvarchar(50) NULL,
    Fax nvarchar(50) NULL,
    EMail nvarchar(100) NULL,
    Contact nvarchar(50) NULL,
    Notes nvarchar(max) NULL,
    Credit bit NULL,
    Debit bit NULL,
    PrintReturnLabels bit NULL
)
GO

CREATE TABLE Subdivisions (
    SubdivisionID int IDENTITY(1,1) PRIMARY KEY,
    SubdivisionName nvarchar(70) NULL,
    SubCode nvarchar(10) NULL,
    Description nvarchar(50) NULL
)
GO

CREATE TABLE RelatedDocs (
    RelatedDocsID int IDENTITY(1,1) PRIMARY KEY,
    DocID int NULL,
    RelatedDocID int NULL,
    RelationID int NULL,
    RelatedDocNumber nvarchar(20) NULL,
    RelatedBook nvarchar(30) NULL,
    RelatedPage nvarchar(10) NULL,
    RelatedVolCert nvarchar(10) NULL,
    PartialRelease bit NULL,
    FullRelease bit NULL,
    Released bit NULL,
    SortOrder int NULL
)
GO

CREATE TABLE Departments (
    DeptID int IDENTITY(1,1) PRIMARY KEY,
    DeptName nvarchar(50) NULL
)
GO

CREATE TABLE Users (
    UserID int IDENTITY(1,1) PRIMARY KEY,
    UserName nvarchar(50) NULL
)
GO

CREATE TABLE Cities (
    CityID int IDENTITY(1,1) PRIMARY KEY,
    CityName nvarchar(50) NULL,
    CityCode nvarchar(10) NULL
)
GO

CREATE TABLE States (
    StateID int IDENTITY(1,1) PRIMARY KEY,
    Abbreviation nvarchar(2) NULL,
    Name nvarchar(50) NULL
)
GO

CREATE TABLE ZipCodes (
    Zip nvarchar(10) NULL,
    City nvarchar(50) NULL,
    State nvarchar(2) NULL
)
GO

CREATE TABLE BookTypes (
    BookTypeID int IDENTITY(1,1) PRIMARY KEY,
    TypeName nvarchar(50) NULL
)
GO

CREATE TABLE FeeStructures (
    FeeStructureID int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(50) NULL
)
GO

CREATE TABLE MarriageRaces (
    RaceID int IDENTITY(1,1) PRIMARY KEY,
    Race nvarchar(50) NULL
)
GO

CREATE TABLE MarriageEndReasons (
    ReasonID int IDENTITY(1,1) PRIMARY KEY,
    Reason nvarchar(50) NULL
)
GO

CREATE TABLE Options (
    OptionID int IDENTITY(1,1) PRIMARY KEY,
    OptionKey nvarchar(100) NULL,
    OptionValue nvarchar(max) NULL
)
GO

CREATE TABLE Titles (
    TitleID int IDENTITY(1,1) PRIMARY KEY,
    IssueDate datetime NULL,
    Cancelled bit NULL
)
GO

CREATE TABLE TitleLiens (
    TitleLienID int IDENTITY(1,1) PRIMARY KEY,
    TitleID int NULL
)
GO
