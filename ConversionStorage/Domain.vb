' Domain classes of the review storage: one class per destination row, with only the members
' the ZalteFen program uses. DataController maps them to the tables of Schema.sql.
Namespace Global.ConversionStorage.Domain

    ''' <summary>
    ''' ConversionLogProvider writes each property to the column of the same name, and a string left
    ''' Nothing is stored as NULL.
    ''' </summary>
    Public Class ConversionLog
        Public Property DocID As Integer
        Public Property DocNumber As String
        Public Property ConversionSection As String
        Public Property Type As String
        Public Property Comment As String
        Public Property Exception As String
        Public Property InnerException As String
        Public Property OriginalValue As String
        Public Property NewValue As String
    End Class

    ''' <summary>
    ''' Document is both written and read back. StoreDocument ignores DocID, GetDocument fills it,
    ''' and UpdateDocument finds the row by it. Nullable members round-trip NULL as "no value", but
    ''' the plain value types do not, as the notes on them say.
    ''' </summary>
    Public Class Document
        Public Property DocID As Integer
        Public Property DocNumber As String
        Public Property OldDocNumber As String
        Public Property DepartmentID As Integer
        ''' <summary>
        ''' A DocumentDate without a value is stored as NULL and is read back through NDate as a
        ''' value-less Date? again.
        ''' </summary>
        Public Property DocumentDate As Date?
        ''' <summary>
        ''' Date.MinValue is written as NULL, and a NULL read back converts to Date.MinValue, so an
        ''' unset value survives a round trip.
        ''' </summary>
        Public Property RecordDateTime As Date
        ''' <summary>
        ''' Unlike the Date members, 0 is written as 0, not NULL. A NULL read from the row turns
        ''' into 0.
        ''' </summary>
        Public Property CustomerID As Integer
        Public Property ReceiptID As Integer
        Public Property ReceivedFrom As String
        Public Property ReturnTo As String
        Public Property ReturnAdd1 As String
        Public Property ReturnAdd2 As String
        Public Property ReturnCity As String
        Public Property ReturnState As String
        Public Property ReturnZip As String
        Public Property DateReturned As Date?
        Public Property Pages As Integer
        ''' <summary>
        ''' Paid, Consideration and MortgageAmount are Decimal?, so "no amount" (NULL) stays apart
        ''' from an amount of 0 on both write and read.
        ''' </summary>
        Public Property Paid As Decimal?
        Public Property Notes As String
        Public Property Consideration As Decimal?
        Public Property UCCDesc As String
        Public Property ReleasedBy As String
        Public Property FileNumber As String
        Public Property TitleNumber As String
        ''' <summary>
        ''' A NULL read back from the row converts to False.
        ''' </summary>
        Public Property Exempt As Boolean
        Public Property Charged As Boolean
        Public Property CreateDateTime As Date
        Public Property CreatorID As Integer
        Public Property LastModDateTime As Date
        Public Property LastModID As Integer
        Public Property ValidatedDate As Date?
        Public Property ExpirationDate As Date?
        Public Property MortgageAmount As Decimal?
        Public Property eVendorID As Integer
    End Class

    ''' <summary>
    ''' The property names DocumentId and InstrumentId differ in case from the DocID and
    ''' InstrumentID columns they map to. DocumentInstruments writes and reads them by column name.
    ''' </summary>
    Public Class DocumentInstrument
        ''' <summary>Row key, filled by DocumentInstruments.GetDocInstrument.</summary>
        Public Property DocInstrumentID As Integer
        Public Property DocumentId As Integer
        Public Property InstrumentId As Integer
        Public Property Book As String
        Public Property Page As String
        Public Property VolCert As String
        Public Property IsPrimary As Boolean
    End Class

    ''' <summary>
    ''' Every property is written to a column of the same name. The Boolean flags are always stored
    ''' as True or False, never NULL.
    ''' </summary>
    Public Class Instrument
        Public Property Name As String
        Public Property Code As String
        Public Property BookTypeID As Integer
        Public Property FeeStructureID As Integer
        Public Property FieldGroupID As Integer
        Public Property WorkflowSchemaID As Integer
        Public Property FileNumberGroupID As Integer
        Public Property eRecordingSchemaID As Integer
        Public Property Party1 As String
        Public Property Party2 As String
        Public Property DocLabel2 As String
        Public Property eRecord As Boolean
        Public Property ExportToiDoc As Boolean
        Public Property HasLabelsDefined As Boolean
        Public Property LienSearch As Boolean
        Public Property MortgageReg As Boolean
        Public Property PT55 As Boolean
        Public Property SalesReport As Boolean
        Public Property ShowAssessorTab As Boolean
        Public Property ShowCollateralTab As Boolean
        Public Property ShowExtendedTab As Boolean
    End Class

    ''' <summary>
    ''' Name and Code are stored in the SubdivisionName and SubCode columns.
    ''' </summary>
    Public Class Subdivision
        Public Property Name As String
        Public Property Code As String
        Public Property Description As String
    End Class

    ''' <summary>
    ''' Each Cust-prefixed property goes to the column without the prefix, such as CustZip to Zip.
    ''' </summary>
    Public Class Customer
        Public Property CustName As String
        Public Property CustAddress1 As String
        Public Property CustAddress2 As String
        Public Property CustCity As String
        Public Property CustState As String
        Public Property CustZip As String
        Public Property CustPhone As String
        Public Property CustFax As String
        Public Property CustEmail As String
        Public Property ExternalID As String
        Public Property Contact As String
        Public Property Notes As String
        Public Property CustCredit As Boolean
        Public Property CustDebit As Boolean
        Public Property CustPrintReturnLabels As Boolean
    End Class

    ''' <summary>
    ''' DocumentID is stored in the DocID column.
    ''' </summary>
    Public Class Party
        Public Property DocumentID As Integer
        Public Property PartyName As String
        ''' <summary>
        ''' These are Integer? so that a missing type or sort order is stored as NULL instead of 0.
        ''' </summary>
        Public Property PartyType As Integer?
        Public Property SortOrder As Integer?
    End Class

    ''' <summary>
    ''' PartyID is stored as given, and 0 is not turned into NULL.
    ''' </summary>
    Public Class PartyAddress
        Public Property PartyID As Integer
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
    End Class

    ''' <summary>
    ''' LegalSort is stored in the Sort column, and the Integer members are stored as 0 when unset.
    ''' </summary>
    Public Class Legal
        Public Property DocID As Integer
        Public Property AbstractNumber As Integer
        Public Property CityID As Integer
        Public Property LegalSort As Integer
        Public Property Page As Integer
        Public Property SubdivisionID As Integer
        Public Property Block As String
        Public Property Custom1 As String
        Public Property Custom2 As String
        Public Property Custom3 As String
        Public Property Legal As String
        Public Property Lot As String
        Public Property Notes As String
        Public Property Rge As String
        Public Property Sec As String
        Public Property SurveyName As String
        Public Property Twp As String
        Public Property LegalCompare As Long
    End Class

    ''' <summary>
    ''' DocID, PageNumber, FileName and RelativePath go to columns of the same name in Images.
    ''' </summary>
    Public Class Image
        ''' <summary>Not stored: the table assigns ImageID.</summary>
        Public Property ID As Integer
        Public Property DocID As Integer
        Public Property PageNumber As Integer
        Public Property FileName As String
        Public Property RelativePath As String
    End Class

    ''' <summary>
    ''' An EventDateTime left at Date.MinValue is stored as NULL, while the Integer IDs are stored
    ''' as 0 when unset.
    ''' </summary>
    Public Class EventLog
        Public Property Title As String
        Public Property Details As String
        Public Property WorkStation As String
        Public Property ItemType As Integer
        Public Property UserID As Integer
        Public Property ItemID As Integer
        Public Property EventDateTime As Date
    End Class

    ''' <summary>
    ''' Amount is a plain Decimal, so an unset receipt amount is stored as 0.
    ''' </summary>
    Public Class Receipt
        Public Property ReceiptNumber As String
        Public Property ReceiptDateTime As Date
        Public Property Amount As Decimal
    End Class

    ''' <summary>
    ''' ChargeTotal is a plain Decimal, so an unset total is stored as 0, not NULL.
    ''' </summary>
    Public Class ReceiptItem
        Public Property ReceiptID As Integer
        Public Property DocID As Integer
        Public Property InstrumentID As Integer
        Public Property ChargeTotal As Decimal
    End Class

    ''' <summary>
    ''' The DocID property is stored in the DocumentID column of Transactions.
    ''' </summary>
    Public Class Transaction
        Public Property ReceiptID As Integer
        Public Property ReceiptItemID As Integer
        Public Property DocID As Integer
        Public Property AccountID As Integer
        Public Property Amount As Decimal
        Public Property PaymentType As String
    End Class

    ''' <summary>
    ''' The five dates are Date? and are stored as NULL without a value. Integer members such as
    ''' IssuedBy and CeremonyState are stored as 0 when unset.
    ''' </summary>
    Public Class MarriageLicense
        Public Property LicenseNumber As String
        Public Property IssuedByTitle As String
        Public Property IssuedByCounty As String
        Public Property CeremonyType As String
        Public Property MaritalStatus As String
        Public Property HowRelated As String
        Public Property CeremonyCity As String
        Public Property CeremonyCounty As String
        Public Property ReturnedByTitle As String
        Public Property ResidenceStreet As String
        Public Property ResidenceCity As String
        Public Property ResidenceZip As String
        Public Property MarriageLocation As String
        ''' <summary>
        ''' This property is written to the RecordedByTitle column.
        ''' </summary>
        Public Property RecordeByTitle As String
        Public Property DocID As Integer
        Public Property RecordedDocID As Integer
        Public Property IssuedBy As Integer
        Public Property ReturnedBy As Integer
        Public Property RecordedBy As Integer
        Public Property CeremonyState As Integer
        Public Property ApplicationDate As Date?
        Public Property MarriageDate As Date?
        Public Property ReturnedDate As Date?
        Public Property IssueDate As Date?
        Public Property RecordedDate As Date?
        Public Property AreApplicantsRelated As Boolean
        Public Property HadCounciling As Boolean
    End Class

    ''' <summary>
    ''' Stored in batches, one row per party. MarrigeCount goes to the MarriageCount column, and
    ''' every other property goes to the column of the same name.
    ''' </summary>
    Public Class MarriageParty
        Public Property LicenseID As Integer
        Public Property Type As Integer
        Public Property State As Integer
        Public Property POB As Integer
        Public Property MarrigeCount As Integer
        Public Property Education As Integer
        Public Property College As Integer
        Public Property EndReasonID As Integer
        Public Property RaceID As Integer
        Public Property ProofTypeID As Integer
        Public Property Classification As Integer
        Public Property Gender As Integer
        Public Property ProofAge As Integer
        ''' <summary>
        ''' DOB and DateEnded are plain Date, so when left at Date.MinValue they are stored as NULL.
        ''' </summary>
        Public Property DOB As Date
        Public Property DateEnded As Date
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property LastName As String
        Public Property MaidenName As String
        Public Property SSN As String
        Public Property Street As String
        Public Property City As String
        Public Property Zip As String
        Public Property POBText As String
        Public Property BirthPlace As String
        Public Property CourtType As String
        Public Property PreviousMarriageLocation As String
        Public Property ResidenceCounty As String
        Public Property ProofDescription As String
        Public Property BirthName As String
        Public Property AltFirstName As String
        Public Property AltMiddleName As String
        Public Property AltLastName As String
        Public Property FelonyLocation As String
        ''' <summary>
        ''' This is a String and is stored as text exactly as given, unlike DateEnded.
        ''' </summary>
        Public Property ApproximateEndDate As String
        Public Property PreviousPartner As String
        Public Property EmailAddress As String
        Public Property Telephone As String
        Public Property BirthCounty As String
        Public Property BirthCity As String
        Public Property Suffix As String
        Public Property HasFelonyConviction As Boolean
        Public Property IsFirstMarriage As Boolean
        Public Property RelatedToApplicant As Boolean
        Public Property DelinquentSupport As Boolean
        Public Property DivorcedLast30 As Boolean
        Public Property EitherMarried As Boolean
        Public Property OtherNotMarried As Boolean
        Public Property VoluntaryContribution As Boolean
    End Class

    ''' <summary>
    ''' Type is stored in the TypeID column, and the other properties go to columns of the same
    ''' name.
    ''' </summary>
    Public Class MarriagePartyParent
        Public Property PartyID As Integer
        Public Property Type As Integer
        Public Property POB As Integer
        Public Property State As Integer
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property LastName As String
        Public Property FullName As String
        Public Property MaidenName As String
        Public Property Location As String
        Public Property Address As String
        Public Property City As String
        Public Property Zip As String
    End Class

    ''' <summary>
    ''' Every property is written to the column of the same name in MarriageWitnesses.
    ''' </summary>
    Public Class MarriageWitness
        Public Property LicenseID As Integer
        Public Property State As Integer
        Public Property Type As Integer
        Public Property Name As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property CredentialsRecorded As String
        Public Property Street As String
        Public Property City As String
        Public Property Zip As String
        Public Property Title As String
        Public Property County As String
        Public Property TelephoneNumber As String
    End Class

    ''' <summary>
    ''' Gender is text here, unlike the Integer Gender of MarriageParty. Dates without a value are
    ''' stored as NULL.
    ''' </summary>
    Public Class BirthAndDeath
        Public Property DocID As Integer
        Public Property BirthDate As Date?
        Public Property DeathDate As Date?
        Public Property Cemetery As String
        Public Property City As String
        Public Property County As String
        Public Property Father As String
        Public Property FirstName As String
        Public Property Gender As String
        Public Property Informant As String
        Public Property LastName As String
        Public Property MiddleName As String
        Public Property Mother As String
        Public Property PlaceOfDeath As String
        Public Property Plot As String
        Public Property RecordType As String
        Public Property SSN As String
    End Class

    ''' <summary>
    ''' A ParentID of 0 marks a root and is stored as NULL, and any other value is stored as given.
    ''' </summary>
    Public Class BookVaultListing
        Public Property Name As String
        Public Property ParentID As Integer
        Public Property Restricted As Boolean
        Public Property Active As Boolean
    End Class

    Public Class BookVaultImage
        Public Property BookVaultListingID As Integer
        Public Property RelativePath As String
        Public Property FileName As String
        Public Property PageNumber As Integer
        ''' <summary>
        ''' Without a value this is stored as NULL, while a 0 would be stored as 0.
        ''' </summary>
        Public Property CreatedDocID As Integer?
    End Class

    ''' <summary>
    ''' Follows the same ParentID rule as BookVaultListing, but has no Active column.
    ''' </summary>
    Public Class HistoricalIndexListing
        Public Property Name As String
        Public Property ParentID As Integer
        Public Property Restricted As Boolean
    End Class

    Public Class HistoricalIndexImage
        Public Property HistoricalIndexListingID As Integer
        Public Property RelativePath As String
        Public Property FileName As String
        Public Property PageNumber As Integer
    End Class

    Public Class RelatedDocument
        Public Property DocID As Integer
        Public Property RelatedDocID As Integer
        Public Property RelatedDocNumber As String
        Public Property RelatedBook As String
        Public Property RelatedPage As String
    End Class

    ''' <summary>
    ''' DocID is an Integer while DocumentID is a String. Both are stored as given, in columns of
    ''' the same names.
    ''' </summary>
    Public Class ConversionKey
        Public Property DocID As Integer
        Public Property DocumentID As String
        Public Property Department As String
        Public Property AttachmentID As String
    End Class

End Namespace

' Imported by two program files but nothing in it is used; this type keeps the namespace present.
Namespace Global.ConversionStorage.DAO
    Public Class DataAccess
    End Class
End Namespace
