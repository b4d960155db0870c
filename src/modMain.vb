' Converts instrument, subdivision and customer records from an ODBC or OLE DB source into
' ConversionStorage, with module-level constants naming the source tables, columns and date
' formats. Each Convert method runs one query, fills a DataTable, then runs the same command again
' as a reader and hands each row to its Process method. The Process method reads columns with
' GetDataField, passes them through a validator (and, for customers, Cleaner.cleanText), and gives
' the validated object to an Insert method that stores it through
' ConversionStorage.DataController. Exceptions during storage are written with WriteConversionLog,
' and any entries gathered in a ConversionLog list are saved through ConversionLogProvider. The
' source connection must already be open before any Convert method is called, because each one
' calls ExecuteReader on it.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports ZalteFen.GlobalMethods
Imports ZalteFen.StringFunctions
Imports System.IO
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController

Partial Module modMain
    ''' <summary>
    ''' The two source flags are set opposite to each other here: text-file source on, database
    ''' source off.
    ''' </summary>
    Public Const USE_SOURCE_TEXT_FILE As Boolean = True
    Public Const USE_SOURCE_DATABASE As Boolean = False
    ''' <summary>
    ''' Public and module-level, so its value is shared by every caller and persists across rows and
    ''' conversions until something resets it.
    ''' </summary>
    Public bSplitFailed As Boolean = False
    ''' <summary>
    ''' Month and day are written without leading zeros, so 7 March 2004 formats as "3/7/2004", and
    ''' the same instant at 14:05:09 under DATE_FORMAT_TIME gives "3/7/2004 2:05:09 PM".
    ''' </summary>
    Public Const DATE_FORMAT As String = "M/d/yyyy"
    Public Const DATE_FORMAT_TIME As String = "M/d/yyyy h:mm:ss tt"
    ''' <summary>
    ''' This fallback keeps leading zeros, while defaultRecordDate below is "1/1/1800". Formatting
    ''' that date with DATE_FORMAT gives "1/1/1800", which is not equal as text to DEFAULT_DATE, so
    ''' compare such values as dates rather than strings.
    ''' </summary>
    Public Const DEFAULT_DATE As String = "01/01/1800"
    ''' <summary>
    ''' Friend fields, so code anywhere in the same assembly shares this single stream and writer
    ''' through the module.
    ''' </summary>
    Friend mDataFile As FileStream
    Friend mDataWriter As StreamWriter
    Private Const instrumentsTable As String = ""
    Private Const subdivisionsTable As String = ""
    ''' <summary>
    ''' Square brackets make the source read "Customers.csv", dot included, as one table identifier.
    ''' ConvertCustomers builds its SELECT from this constant, so renaming it changes which source
    ''' table is queried.
    ''' </summary>
    Private Const customersTable As String = "[Customers.csv]"
    Private Const documentsTable As String = "inst"
    Private Const partiesTable As String = ""
    Private Const grantorsTable As String = ""
    Private Const granteesTable As String = ""
    Private Const legalsTable As String = ""
    Private Const parcelsTable As String = ""
    Private Const relatedDocsTable As String = ""
    Private Const marriageLicensesTable As String = "[MarriageLicenses.csv]"
    Private Const marriageBrideTable As String = ""
    Private Const marriageGroomTable As String = ""
    Private Const birthTable As String = ""
    Private Const deathTable As String = ""
    Private Const imagesTable As String = ""
    Private Const militaryDischargeTable As String = ""
    Private Const titlesTable As String = ""
    Private Const bookVaultTable As String = "tblBookVault"

    ''' <summary>
    ''' Both the instrument code and the instrument name constants point at the same source column,
    ''' "InstType", so either lookup returns the same value.
    ''' </summary>
    Private Const instrumentCodeField As String = "InstType"
    Private Const instrumentNameField As String = "InstType"
    Private Const subdivNameField As String = ""
    Private Const subdivCodeField As String = ""
    Private Const subdivDescField As String = ""
    ''' <summary>
    ''' The source column names below must match the source columns exactly as written.
    ''' ProcessInstruments, ProcessSubdivisions and ProcessCustomers pass literal column names to
    ''' GetDataField rather than these constants.
    ''' </summary>
    Private Const defaultRecordDate As String = "1/1/1800"
    Private Const sDocNumberField As String = "InstNo"
    Private Const DocTypeCodeField As String = ""
    Private Const DocTypeNameField As String = ""
    Private Const docCustomerIdField As String = ""
    Private Const documentDateField As String = ""
    Private Const createDateTimeField As String = ""
    Private Const modifiedDateTimeField As String = ""
    Private Const recordDateField As String = "recdate"
    Private Const recordTimeField As String = "rectime"
    Private Const recordTimeAorP As String = ""
    Private Const receiveFromField As String = ""
    Private Const returnToField As String = ""
    Private Const returnAdd1Field As String = ""
    Private Const returnAdd2Field As String = ""
    Private Const returnAdd3Field As String = ""
    Private Const returnCityField As String = ""
    Private Const returnStateField As String = ""
    Private Const returnZipField As String = ""
    Private Const returnDateField As String = ""
    Private Const uccDescField As String = ""
    Private Const fileNumberField As String = ""
    Private Const docTitleNumberField As String = ""
    Private Const releasedByField As String = ""
    Private Const expirationDateField As String = ""
    Private Const mortgageAmountField As String = ""
    Private Const validatedDateField As String = ""
    Private Const createByField As String = ""
    Private Const considerationField As String = ""
    Private Const docNotesField As String = ""
    Private Const docNote1Field As String = ""
    Private Const docNote2Field As String = ""
    Private Const docNote3Field As String = ""
    Private Const pagesField As String = "ImageCount"
    Private Const voidField As String = ""
    Private Const feeField As String = ""
    Private Const eRecordedField As String = ""
    Private Const docInstNameField As String = "insttype"
    Private Const docInstCodeField As String = "InstCode"
    Private Const docBookField As String = ""
    Private Const docPageField As String = ""
    Private Const docVolField As String = ""
    Private Const sGrantorNameField As String = ""
    Private Const sGrantorAddress1Field As String = ""
    Private Const sGrantorAddress2Field As String = ""
    Private Const sGrantorAddress3Field As String = ""
    Private Const sGrantorCityField As String = ""
    Private Const sGrantorStateField As String = ""
    Private Const sGrantorZipField As String = ""
    Private Const sGranteeNameField As String = ""
    Private Const sGranteeAddress1Field As String = ""
    Private Const sGranteeAddress2Field As String = ""
    Private Const sGranteeAddress3Field As String = ""
    Private Const sGranteeCityField As String = ""
    Private Const sGranteeStateField As String = ""
    Private Const sGranteeZipField As String = ""
    Private Const legalDocNumField As String = ""
    Private Const legalCityField As String = ""
    Private Const legalSubdivisionField As String = ""
    Private Const legalBlockField As String = ""
    Private Const legalLotField As String = ""
    Private Const legalTwpField As String = ""
    Private Const legalRgeField As String = ""
    Private Const legalSecField As String = ""
    Private Const legalNotesField As String = ""
    Private Const legal1Field As String = ""
    Private Const legal2Field As String = ""
    Private Const legal3Field As String = ""
    Private Const legalPageField As String = ""
    Private Const legalAbstractNumberField As String = ""
    Private Const legalSurveyNameField As String = ""
    Private Const legalSortOrderField As String = ""
    Private Const relatedDocField As String = ""
    Private Const relatedBook1Field As String = ""
    Private Const relatedBook2Field As String = ""
    Private Const relatedBook3Field As String = ""
    Private Const relatedPage1Field As String = ""
    Private Const relatedPage2Field As String = ""
    Private Const relatedPage3Field As String = ""
    Private Const relatedVolField As String = ""
    Private Const sImageDocumentNumField As String = ""
    Private Const sImageBookField As String = ""
    Private Const sImagePageField As String = ""
    Private Const sImagelocation1Field As String = ""
    Private Const sImageFileField As String = ""
    Private Const sImagePageNumberField As String = ""
    ''' <summary>
    ''' Marriage-license fields map each license attribute to its source column. Most of them carry
    ''' the attribute name unchanged as the column name.
    ''' </summary>
    Private Const marriageDocBookField As String = "DocBook"
    Private Const marriageDocPageField As String = "DocPage"
    Private Const marriageDocVolField As String = "DocVol"
    Private Const marriageLicenseNumberField As String = "LicenseNumber"
    Private Const marriageAppDateField As String = "AppDate"
    Private Const marriageDateField As String = "Date"
    Private Const marriageCeremonyTypeField As String = "CeremonyType"
    Private Const marriageStatusField As String = "Status"
    Private Const marriageCeremonyCityField As String = "CeremonyCity"
    Private Const marriageCeremonyCountyField As String = "CeremonyCounty"
    Private Const marriageCeremonyStateField As String = "CeremonyState"
    Private Const marriageReturnedDateField As String = "ReturnedDate"
    ''' <summary>
    ''' Kept exactly as the source column text "RetunedBy". Changing the spelling here changes which
    ''' column is looked up.
    ''' </summary>
    Private Const marriageRetunedByField As String = "RetunedBy"
    Private Const marriageRetunedByTitleField As String = "RetunedByTitle"
    Private Const marriageResidenceStreetField As String = "ResidenceStreet"
    Private Const marriageResidenceCityField As String = "ResidenceCity"
    Private Const marriageResidenceStateField As String = "ResidenceState"
    Private Const marriageResidenceZipField As String = "ResidenceZip"
    Private Const marriageIssuedDateField As String = "IssuedDate"
    Private Const marriageIssuedByField As String = "IssuedBy"
    Private Const marriageIssuedByCountyField As String = "IssuedByCounty"
    Private Const marriageIssuedByTitleField As String = "IssuedByTitle"
    Private Const marriageLocationField As String = "Location"
    Private Const marriageRecordedDateField As String = "RecordedDate"
    Private Const marriageRecordedByField As String = "RecordedBy"
    Private Const marriageRecordedByTitleField As String = "RecordedByTitle"
    Private Const marriageMailtoStreetField As String = "MailtoStreet"
    Private Const marriageMailToCityField As String = "MailToCity"
    Private Const marriageMailToStateField As String = "MailToState"
    Private Const marriageMailToZipField As String = "MailToZip"
    Private Const marriagePerformedByField As String = "PerformedBy"
    Private Const marriageTypeField As String = "Type"
    Private Const marriageFiveDayWaiverField As String = "FiveDayWaiver"
    Private Const marriageHadCouncelingField As String = "HadCounceling"
    Private Const marriageAreApplicantsRelatedField As String = "AreApplicantsRelated"
    Private Const marriageHowRelatedField As String = "HowRelated"

    Private Const marriagePartyFirstNameField As String = ""
    Private Const marriagePartyMiddleNameField As String = ""
    Private Const marriagePartyLastNameField As String = ""
    Private Const marriagePartySuffixNameField As String = "PartySuffixName"
    Private Const marriagePartyAltFirstNameField As String = "PartyAltFirstName"
    Private Const marriagePartyAltMiddleNameField As String = "PartyAltMiddleName"
    Private Const marriagePartyAltLastNameField As String = "PartyAltLastName"
    Private Const marriagePartySSNField As String = ""
    Private Const marriagePartyProofTypeIDField As String = ""
    Private Const marriagePartyProofDescriptionField As String = "PartyProofDescription"
    Private Const marriagePartyRaceIDField As String = ""
    Private Const marriagePartyDOBField As String = ""
    Private Const marriagePartyBirthNameField As String = "PartyBirthName"
    Private Const marriagePartyMaidenNameField As String = ""
    Private Const marriagePartyPOBField As String = "PartyPOB"
    Private Const marriagePartyBirthplaceField As String = "PartyBirthplace"
    Private Const marriagePartyMarriageCountField As String = ""
    Private Const marriagePartyPrevMarriageLocationField As String = "PartyPrevMarriageLocation"
    Private Const marriagePartyDateEndedField As String = ""
    Private Const marriagePartyApproximateEndDateField As String = "PartyApproximateEndDate"
    Private Const marriagePartyEndReasonIDField As String = ""
    Private Const marriagePartyStreetField As String = ""
    Private Const marriagePartyCityField As String = ""
    Private Const marriagePartyStateField As String = ""
    Private Const marriagePartyZipField As String = "PartyZip"
    Private Const marriagePartyResidenceCountyField As String = ""
    Private Const marriagePartyCollegeField As String = ""
    Private Const marriagePartyEducationField As String = ""
    Private Const marriagePartyHasFelonyConvictionField As String = ""
    Private Const marriagePartyFelonyLocationField As String = "PartyFelonyLocation"
    Private Const marriagePartyCourtTypeField As String = "PartyCourtType"
    Private Const marriagePartyPreviousPartnerField As String = ""
    Private Const marriagePartyClassificationField As String = ""
    Private Const marriagePartyGenderField As String = ""
    Private Const marriagePartyProofAgeField As String = ""
    Private Const marriagePartyRelatedToApplicantField As String = ""
    Private Const marriagePartyDelinquentSupportField As String = ""
    Private Const marriagePartyDivorcedLast30Field As String = ""
    Private Const marriagePartyEmailAddressField As String = ""
    Private Const marriagePartyTelephoneField As String = ""
    Private Const marriagePartyBirthCountyField As String = ""
    Private Const marriagePartyBirthCityField As String = ""

    Private Const marriagePartyEitherMarriedField As String = ""
    Private Const marriagePartyVoluntaryContributionField As String = ""
    Private Const marriagePartyOtherMarriedField As String = ""
    Private Const marriagePartyIsFirstMarriageField As String = ""

    Private Const marriagePartyMotherFullNameField As String = "PartyMotherFullName"
    Private Const marriagePartyMotherFirstNameField As String = ""
    Private Const marriagePartyMotherMiddleNameField As String = ""
    Private Const marriagePartyMotherLastNameField As String = ""
    Private Const marriagePartyMotherMaidenNameField As String = ""
    Private Const marriagePartyMotherPOBField As String = "PartyMotherPOB"
    Private Const marriagePartyMotherLocationField As String = ""
    Private Const marriagePartyMotherAddressField As String = ""
    Private Const marriagePartyMotherCityField As String = ""
    Private Const marriagePartyMotherStateField As String = ""
    Private Const marriagePartyMotherZipField As String = ""
    Private Const marriagePartyFatherFullNameField As String = "PartyFatherFullName"
    Private Const marriagePartyFatherFirstNameField As String = ""
    Private Const marriagePartyFatherMiddleNameField As String = ""
    Private Const marriagePartyFatherLastNameField As String = ""
    Private Const marriagePartyFatherMaidenNameField As String = ""
    Private Const marriagePartyFatherPOBField As String = "PartyFatherPOB"
    Private Const marriagePartyFatherLocationField As String = ""
    Private Const marriagePartyFatherAddressField As String = ""
    Private Const marriagePartyFatherCityField As String = ""
    Private Const marriagePartyFatherStateField As String = ""
    Private Const marriagePartyFatherZipField As String = ""
    ''' <summary>
    ''' Second-party fields point at GROOM-prefixed columns where the source provides them, while
    ''' the rest use Party2-prefixed names.
    ''' </summary>
    Private Const marriageParty2FirstNameField As String = "GROOMFIRST"
    Private Const marriageParty2MiddleNameField As String = "GROOMMIDDLE"
    Private Const marriageParty2LastNameField As String = "GROOMLAST"
    Private Const marriageParty2SuffixNameField As String = "Party2SuffixName"
    Private Const marriageParty2AltFirstNameField As String = "Party2AltFirstName"
    Private Const marriageParty2AltMiddleNameField As String = "Party2AltMiddleName"
    Private Const marriageParty2AltLastNameField As String = "Party2AltLastName"
    Private Const marriageParty2SSNField As String = "GROOMSSN"
    Private Const marriageParty2ProofTypeIDField As String = ""
    Private Const marriageParty2ProofDescriptionField As String = "Party2ProofDescription"
    Private Const marriageParty2RaceIDField As String = "GROOMRACE"
    Private Const marriageParty2DOBField As String = "GROOMDOB"
    Private Const marriageParty2BirthNameField As String = "Party2BirthName"
    Private Const marriageParty2MaidenNameField As String = "Party2MaidenName"
    Private Const marriageParty2POBField As String = "GROOMBP"
    ''' <summary>
    ''' Place of birth and birthplace both map to "GROOMBP", so the two attributes are filled from
    ''' the same column.
    ''' </summary>
    Private Const marriageParty2BirthplaceField As String = "GROOMBP"
    Private Const marriageParty2MarriageCountField As String = "GROOMMNUMBER"
    Private Const marriageParty2PrevMarriageLocationField As String = "Party2PrevMarriageLocation"
    Private Const marriageParty2DateEndedField As String = "GROOMPMEDATE"
    Private Const marriageParty2ApproximateEndDateField As String = "Party2ApproximateEndDate"
    Private Const marriageParty2EndReasonIDField As String = ""
    Private Const marriageParty2StreetField As String = "GROOMADDRESS"
    Private Const marriageParty2CityField As String = "GROOMCITY"
    Private Const marriageParty2StateField As String = "GROOMSTATE"
    Private Const marriageParty2ZipField As String = "Party2Zip"
    Private Const marriageParty2ResidenceCountyField As String = "GROOMCOUNTY"
    Private Const marriageParty2CollegeField As String = ""
    Private Const marriageParty2EducationField As String = ""
    Private Const MarriageParty2HasFelonyConvictionField As String = ""
    Private Const MarriageParty2FelonyLocationField As String = "Party2FelonyLocation"
    Private Const MarriageParty2CourtTypeField As String = "Party2CourtType"

    Private Const marriageParty2MotherFullNameField As String = "Party2MotherFullName"
    Private Const marriageParty2MotherFirstNameField As String = ""
    Private Const marriageParty2MotherMiddleNameField As String = ""
    Private Const marriageParty2MotherLastNameField As String = ""
    Private Const marriageParty2MotherMaidenNameField As String = ""
    Private Const marriageParty2MotherPOBField As String = "Party2MotherPOB"
    Private Const marriageParty2MotherLocationField As String = ""
    Private Const marriageParty2MotherAddressField As String = ""
    Private Const marriageParty2MotherCityField As String = ""
    Private Const marriageParty2MotherStateField As String = ""
    Private Const marriageParty2MotherZipField As String = ""
    Private Const marriageParty2FatherFullNameField As String = "Party2FatherFullName"
    Private Const marriageParty2FatherFirstNameField As String = ""
    Private Const marriageParty2FatherMiddleNameField As String = ""
    Private Const marriageParty2FatherLastNameField As String = ""
    Private Const marriageParty2FatherMaidenNameField As String = ""
    Private Const marriageParty2FatherPOBField As String = "Party2FatherPOB"
    Private Const marriageParty2FatherLocationField As String = ""
    Private Const marriageParty2FatherAddressField As String = ""
    Private Const marriageParty2FatherCityField As String = ""
    Private Const marriageParty2FatherStateField As String = ""
    Private Const marriageParty2FatherZipField As String = ""

    ''' <summary>
    ''' Witness and officiant fields each use one full-name column. The first and last name variants
    ''' have their own separate constants.
    ''' </summary>
    Private Const marriageWitness1NameField As String = "Witness1Name"
    Private Const marriageWitness1FirstNameField As String = ""
    Private Const marriageWitness1LastNameField As String = ""
    Private Const marriageWitness1AddressField As String = "Witness1Address"
    Private Const marriageWitness1CityField As String = "Witness1City"
    Private Const marriageWitness1CountyField As String = ""
    Private Const marriageWitness1StateField As String = "Witness1State"
    Private Const marriageWitness1ZipField As String = "Witness1Zip"
    Private Const marriageWitness1PhoneField As String = ""
    Private Const marriageWitness2NameField As String = "Witness2Name"
    Private Const marriageWitness2FirstNameField As String = ""
    Private Const marriageWitness2LastNameField As String = ""
    Private Const marriageWitness2AddressField As String = "Witness2Address"
    Private Const marriageWitness2CityField As String = "Witness2City"
    Private Const marriageWitness2CountyField As String = ""
    Private Const marriageWitness2StateField As String = "Witness2State"
    Private Const marriageWitness2ZipField As String = "Witness2Zip"
    Private Const marriageWitness2PhoneField As String = ""
    Private Const marriageOfficientNameField As String = "OfficientName"
    Private Const marriageOfficientFirstNameField As String = ""
    Private Const marriageOfficientLastNameField As String = ""
    Private Const marriageOfficientTitleField As String = "OfficientTitle"
    Private Const marriageOfficientAddressField As String = "OfficientAddress"
    Private Const marriageOfficientCityField As String = "OfficientCity"
    Private Const marriageOfficientCountyField As String = ""
    Private Const marriageOfficientStateField As String = "OfficientState"
    Private Const marriageOfficientZipField As String = "OfficientZip"
    Private Const marriageOfficientCredentialsField As String = ""
    Private Const marriageOfficientPhoneField As String = ""
    Private Const sHIListingNameFromField As String = ""
    Private Const sHIListingNameToField As String = ""
    ''' <summary>
    ''' The two image-listing groups use identical column names for path, file name and page number,
    ''' so the same names work against either source table.
    ''' </summary>
    Private Const sHIImagePathField As String = "ImagePath"
    Private Const sHIFileNameField As String = "FileName"
    Private Const sHIPageNumberField As String = "PageNumber"
    Private Const sHIParentField As String = ""
    Private Const bookVaultListingNameFromField As String = ""
    Private Const bookVaultListingNameToField As String = ""
    Private Const bookVaultImagePathField As String = "ImagePath"
    Private Const bookVaultFileNameField As String = "FileName"
    Private Const bookVaultPageNumberField As String = "PageNumber"
    Private Const bookVaultParentField As String = ""
    ''' <summary>
    ''' Birth and death fields share several column names such as "Key", "LastName" and "DOB". They
    ''' are separate constants, so one record kind can be remapped without touching the other.
    ''' </summary>
    Private Const birthKeyField As String = "Key"
    Private Const birthLastNameField As String = "LastName"
    Private Const birthFirstNameField As String = "FirstName"
    Private Const birthMiddleNameField As String = "MiddleName"
    Private Const birthDOBField As String = "DOB"
    Private Const birthFatherNameField As String = "FatherName"
    Private Const birthMotherNameField As String = "MotherName"
    Private Const birthSexField As String = "Sex"
    Private Const birthRaceField As String = "Race"
    Private Const birthBookField As String = "Book"
    Private Const birthPageField As String = "Page"
    Private Const birthVolCertField As String = "VolCert"
    Private Const birthAmendmentField As String = "Amendment"
    Private Const birthDateEnteredField As String = "DateEntered"
    Private Const birthImageKeyField As String = "ImageKey"
    Private Const birthDODField As String = "DOD"
    Private Const birthCommentsField As String = "Comments"
    Private Const birthPrintCountField As String = "PrintCount"
    Private Const birthStolenField As String = "Stolen"
    Private Const birthDocTypeField As String = "DocType"
    Private Const birthImageFlagField As String = "ImageFlag"
    Private Const birthRecNumField As String = "RecNum"
    Private Const birthCertNumField As String = "CertNum"
    Private Const birthCountyField As String = "County"
    Private Const birthCityField As String = "City"
    Private Const birthAlertField As String = "Alert"
    Private Const birthAlertMsgField As String = "AlertMsg"
    Private Const deathKeyField As String = "Key"
    Private Const deathLastNameField As String = "LastName"
    Private Const deathFirstNameField As String = "FirstName"
    Private Const deathMiddleNameField As String = "MiddleName"
    Private Const deathDateEnteredField As String = "DateEntered"
    Private Const deathSexField As String = "Sex"
    Private Const deathRaceField As String = "Race"
    Private Const deathFatherNameField As String = "FatherName"
    Private Const deathMotherNameField As String = "MotherName"
    Private Const deathBookField As String = "Book"
    Private Const deathPageField As String = "Page"
    Private Const deathVolCertField As String = "VolCert"
    Private Const deathImageKeyField As String = "ImageKey"
    Private Const deathAmendmentField As String = "Amendment"
    Private Const deathDODField As String = "DOD"
    Private Const deathSSNField As String = "SSN"
    Private Const deathDOBField As String = "DOB"
    Private Const deathCertNumField As String = "CertNum"
    Private Const deathCommentsField As String = "Comments"
    Private Const deathFullNameField As String = "FullName"
    Private Const deathDocTypeField As String = "DocType"
    Private Const deathImageFlgField As String = "ImageFlg"
    Private Const deathDisinterDateField As String = "DisinterDate"
    Private Const deathImageFlg2Field As String = "ImageFlg2"
    Private Const deathImageKey2Field As String = "ImageKey2"
    Private Const deathYearsField As String = "Years"
    Private Const deathMonthsField As String = "Months"
    Private Const deathHrsField As String = "Hrs"
    Private Const deathMinsField As String = "Mins"
    Private Const deathCityField As String = "City"
    Private Const deathPlaceField As String = "Place"
    Private Const deathCountyField As String = "County"
    Private Const deathCemetaryField As String = "Cemetary"
    Private Const deathPlotField As String = "Plot"
    Private Const deathOccupationField As String = "Occupation"
    Private Const deathAddressField As String = "Address"
    Private Const deathInformantField As String = "Informant"
    Private Const deathMaidenNameField As String = "MaidenName"

    ''' <summary>
    ''' DateValue parses with the current culture's date order. This month-first text therefore
    ''' depends on a culture that reads "12/28" as month then day.
    ''' </summary>
    Private dtSystemStartDate As Date = DateValue("12/28/1800")

    '
    'Instruments Conversion Methods
    '		
    Public Sub ConvertInstruments(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)

        ' Reads each distinct instrument name and code pair and hands it to ProcessInstruments one
        ' row at a time. conSrc must already be open: ExecuteReader throws on a closed connection,
        ' whereas Fill opens and closes a closed one on its own.
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim adpSrc As New OdbcDataAdapter
        Dim rdrSrc As OdbcDataReader
        Dim tblSrc As New DataTable
        Dim sSQL As String

        ' setup source and destination command objects
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' set query and add info to dest table
        sSQL = "SELECT DISTINCT NewInstrumentName, InstrumentCode FROM [DrataRen Instrument List.csv] WHERE NewInstrumentName <> ''"
        ' DISTINCT applies to the name and code pair, so a name listed with codes "D" and "DD"
        ' yields two rows and two ProcessInstruments calls. Rows whose name is blank are filtered
        ' out in the query itself.
        cmdSrc.CommandText = sSQL
        adpSrc.SelectCommand = cmdSrc
        ' Fill runs the query once into tblSrc, and ExecuteReader below runs it a second time
        ' against the source.
        adpSrc.Fill(tblSrc)

        ' ProcessInstruments gets the live reader and must only read the current row. Calling Read
        ' or Close on it there would skip rows or end this loop early.
        rdrSrc = cmdSrc.ExecuteReader
        ' An exception thrown from ProcessInstruments, for example inside validation, is not
        ' caught here. It ends the conversion before rdrSrc.Close runs.
        While rdrSrc.Read

            ProcessInstruments(rdrSrc, conDest)
        End While
        rdrSrc.Close()

        ' clean up
        cmdDest.Dispose()
        cmdSrc.Dispose()

    End Sub

    ''' <summary>
    ''' Builds one Instrument from the current reader row: the code is capped at 15 characters, code
    ''' and name are handed to an InstrumentsValidator, and the validated result is stored. Any log
    ''' entries the validator produced are then saved.
    ''' </summary>
    Private Sub ProcessInstruments(ByVal dr As OdbcDataReader, ByVal conDest As SqlConnection)
        Dim currInstrument As Instrument
        Dim iv As New InstrumentsValidator
        Dim code As String
        Dim name As String

        ' A fresh list for every row, so log entries never carry over from one instrument to the
        ' next.
        Dim logs As New List(Of ConversionLog)

        ''''''''validate code''''''''''''''''''
        code = GetDataField(dr, "InstrumentCode")
        ' Only codes longer than 15 characters are cut and then trimmed. For example, an
        ' 18-character code whose 15th character is a space becomes 14 characters. Codes of 15
        ' characters or fewer are left untrimmed.
        If code.Length > 15 Then code = Trim(code.Substring(0, 15))


        ''''''''validate name''''''''''''''''''
        name = GetDataField(dr, "NewInstrumentName")

        ' setCode receives the name as well as the code, and both setters write into the same logs
        ' list. Both setters must run before Validate, which builds the Instrument from the values
        ' they set.
        iv.setCode(code, name, logs)
        iv.setInstrumentName(name, logs)
        ''''''''''''''''''''''''''''''''''''''''
        currInstrument = iv.Validate


        ' InsertInstrument catches its own storage errors, so the log entries below are still
        ' saved when the insert failed.
        InsertInstrument(currInstrument)
        ' Logs are saved only when a setter actually added an entry, so no call is made for a row
        ' that produced none.
        If logs.Any Then
            ConversionLogProvider.StoreConversionLogs(logs)
        End If
    End Sub

    ''' <summary>
    ''' Stores one validated Instrument. A storage exception is recorded as a conversion log entry
    ''' instead of being rethrown, so the caller's row loop keeps going.
    ''' </summary>
    Public Sub InsertInstrument(ByVal i As Instrument)

        Try
            'For the safety of the archived source data, source data should not be imported directly into DMS tables.
            'Review storage project should be used for preprocessing data so conversion can be legally defended and easily cleared.
            ConversionStorage.DataController.Instruments.StoreInstrument(i)
        Catch ex As Exception
            ' Logged with record id 0 and empty identifying fields, under the Instruments section.
            ' The inner exception's full text is included when one exists; otherwise that argument
            ' is empty.
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), "Exception occurred writing instrument", ConversionSections.Instruments.ToString(), EventType.Exception.ToString())
            Exit Sub
        End Try
    End Sub

    '
    'Subdivision Conversion Methods
    '		
    Public Sub ConvertSubdivisions(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)

        ' Reads distinct subdivision keys through OLE DB and sends each one to
        ' ProcessSubdivisions. conSrc must be open, because ExecuteReader throws on a closed
        ' connection.
        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim adpSrc As New OleDbDataAdapter
        Dim rdrSrc As OleDbDataReader
        Dim tblSrc As New DataTable
        Dim sSQL As String

        ' setup source and destination command objects
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' set query and add info to dest table
        sSQL = "SELECT distinct Key2 FROM dbo.Object where typ = 13 order by key2"
        ' Only Key2 is selected, deduplicated and sorted, from Object rows where typ = 13.
        ' ProcessSubdivisions uses that one column as the subdivision name.
        cmdSrc.CommandText = sSQL
        adpSrc.SelectCommand = cmdSrc
        adpSrc.Fill(tblSrc)

        ' The same command is run again as a reader, and ProcessSubdivisions reads only the
        ' current row of it.
        rdrSrc = cmdSrc.ExecuteReader
        While rdrSrc.Read

            ProcessSubdivisions(rdrSrc, conDest)
        End While
        rdrSrc.Close()

        ' clean up
        cmdDest.Dispose()
        cmdSrc.Dispose()

    End Sub

    ''' <summary>
    ''' Turns one Key2 value into a Subdivision. Values starting with a digit are dropped, the code
    ''' is always left empty, and only a kept, non-empty name is validated and stored.
    ''' </summary>
    Public Sub ProcessSubdivisions(ByVal dr As OleDbDataReader, ByVal conDest As SqlConnection)

        Dim currSubdivision As Subdivision
        Dim sv As New SubdivisionsValidator
        Dim code As String
        Dim name As String
        ' Set to 1 when the name starts with a digit and 0 otherwise; only that nonzero case
        ' clears the name.
        Dim iNumeric As Integer

        Dim logs As New List(Of ConversionLog)


        ''''''''validate name''''''''''''''''''
        name = GetDataField(dr, "Key2")
        ' IsNullOrEmpty is checked first so Substring(0, 1) never runs on a null or zero-length
        ' name. For example, "12 Oak" starts with a digit and is dropped, while "Oak Hills" is
        ' kept.
        If String.IsNullOrEmpty(name) OrElse Not (IsNumeric(name.Substring(0, 1))) Then
            iNumeric = 0
        Else
            iNumeric = 1
        End If
        If iNumeric <> 0 Then
            name = String.Empty
        End If
        ' The setter is called even when the name was just cleared; the check before Validate
        ' decides whether anything is stored.
        sv.setSubdivisionName(name)
        ''''''''''''''''''''''''''''''''''''''''

        code = String.Empty
        ' The subdivision code is always set to an empty string, whatever the source row holds.
        sv.setSubdivisionCode(code)

        ' Validate and InsertSubdivision run only for kept names, so numeric-leading and empty
        ' keys produce no Subdivision at all.
        If Not String.IsNullOrEmpty(name) Then
            currSubdivision = sv.Validate
            InsertSubdivision(currSubdivision)
        End If
        If logs.Any Then
            ConversionLogProvider.StoreConversionLogs(logs)
        End If
    End Sub

    ''' <summary>
    ''' Stores one validated Subdivision. A storage exception is written as a Subdivisions
    ''' conversion log entry and is not rethrown.
    ''' </summary>
    Public Sub InsertSubdivision(ByVal s As Subdivision)
        Try
            'For the safety of the archived source data, source data should not be imported directly into DMS tables.
            'Review storage project should be used for preprocessing data so conversion can be legally defended and easily cleared.
            ConversionStorage.DataController.Subdivisions.StoreSubdivision(s)
        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), "Exception occurred writing subdivision", ConversionSections.Subdivisions.ToString(), EventType.Exception.ToString())
            Exit Sub
        End Try
    End Sub

    '
    'Customer Conversion Methods
    '		
    Public Sub ConvertCustomers(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)

        ' Reads every row of the customers source table and passes each to ProcessCustomers with a
        ' running position, the total row count and one shared log list. conSrc must already be
        ' open for ExecuteReader.
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim adpSrc As New OdbcDataAdapter
        Dim rdrSrc As OdbcDataReader
        Dim tblSrc As New DataTable
        Dim sSQL As String
        ' iRows and iProcd feed the progress display: the total rows and the number handed over so
        ' far.
        Dim iRows As Integer
        Dim iProcd As Integer
        Dim logs As New List(Of ConversionLog)


        ' setup source and destination command objects
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' set query and add info to dest table
        sSQL = "SELECT * FROM " & customersTable
        ' SELECT * means every column name that ProcessCustomers reads, such as "CustomerCode" or
        ' "DebitCustomer", must exist in this table, or the reads for that row fail and the row is
        ' logged and skipped.
        cmdSrc.CommandText = sSQL
        adpSrc.SelectCommand = cmdSrc
        adpSrc.Fill(tblSrc)

        ' The total comes from the Fill snapshot. The reader below runs the query again, so the
        ' count only matches if the source does not change in between.
        iRows = tblSrc.Rows.Count
        iProcd = 0
        rdrSrc = cmdSrc.ExecuteReader
        While rdrSrc.Read
            ' Incremented before the call, so the first row reports 1 of iRows and the last
            ' reports iRows of iRows.
            iProcd += 1
            ' The same logs list is passed for every row; ProcessCustomers saves and clears it
            ' after each successful insert.
            ProcessCustomers(rdrSrc, conDest, iProcd, iRows, logs)
        End While

        ' Closed only after the loop finishes. ProcessCustomers catches its own exceptions, so one
        ' bad row does not stop the loop or skip this close.
        rdrSrc.Close()

        ' clean up
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Reads one customer row field by field, cleans each value with Cleaner.cleanText under a
    ''' Customers-section log template, and feeds it to a CustomersValidator. It then validates
    ''' against the destination connection, reports progress, stores the customer and saves the
    ''' gathered log entries.
    ''' </summary>
    Public Sub ProcessCustomers(ByVal dr As OdbcDataReader, ByVal con As SqlConnection, ByVal curr As Integer, ByVal ttl As Integer, ByVal logs As List(Of ConversionLog))

        Dim currCustomer As Customer
        Dim cv As New CustomersValidator

        ' Replaced with a new object before each field, so no two fields share the same template
        ' instance.
        Dim co As ConversionLog        'log entry template for each cleaned field

        Dim sName As String
        Dim sCurCustomName As String
        Dim sAddr1 As String
        Dim sAddr2 As String
        Dim sCity As String
        Dim sZip As String
        Dim sState As String
        Dim sPhone As String
        Dim sFax As String
        Dim sEmail As String
        Dim sContact As String
        Dim sCredit As String
        Dim sDebit As String
        Dim sID As String

        'use the customer name to identify the record in the log
        sCurCustomName = String.Empty

        ' The Try covers the whole row, so any failure in reading, cleaning, validating or storing
        ' is logged and this row alone is skipped.
        Try

            ''''''''validate name'
            sName = GetDataField(dr, "Name")
            ' The raw name, before cleaning, is kept to identify the row in an exception message.
            ' If reading Name itself fails, the message carries no name.
            sCurCustomName = sName
            'validate and clean incoming data
            'send validated and cleaned data to storage project
            co = New ConversionLog
            ' Tags the template with the Customers section, the same section the exception log at
            ' the end of this method uses.
            co.ConversionSection = ZalteFen.GlobalMethods.ConversionSections.Customers.ToString()
            ' The cleaned value replaces the raw one, and only the cleaned value reaches the
            ' validator setter.
            sName = Cleaner.cleanText(sName, logs, co)
            cv.setName(sName)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            sAddr1 = GetDataField(dr, "Address1")
            co = New ConversionLog
            co.ConversionSection = ZalteFen.GlobalMethods.ConversionSections.Customers.ToString()
            sAddr1 = Cleaner.cleanText(sAddr1, logs, co)
            cv.setAddress1(sAddr1)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            sAddr2 = GetDataField(dr, "Address2")
            co = New ConversionLog
            co.ConversionSection = ZalteFen.GlobalMethods.ConversionSections.Customers.ToString()
            sAddr2 = Cleaner.cleanText(sAddr2, logs, co)
            cv.setAddress2(sAddr2)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            sCity = GetDataField(dr, "City")
            co = New ConversionLog
            co.ConversionSection = ZalteFen.GlobalMethods.ConversionSections.Customers.ToString()
            sCity = Cleaner.cleanText(sCity, logs, co)
            cv.setCity(sCity)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            sState = GetDataField(dr, "State")
            co = New ConversionLog
            co.ConversionSection = ZalteFen.GlobalMethods.ConversionSections.Customers.ToString()
            sState = Cleaner.cleanText(sState, logs, co)
            cv.setState(sState)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            sZip = GetDataField(dr, "Zip")
            co = New ConversionLog
            co.ConversionSection = ZalteFen.GlobalMethods.ConversionSections.Customers.ToString()
            sZip = Cleaner.cleanText(sZip, logs, co)
            cv.setZip(sZip)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            sPhone = GetDataField(dr, "Phone")
            co = New ConversionLog
            co.ConversionSection = ZalteFen.GlobalMethods.ConversionSections.Customers.ToString()
            sPhone = Cleaner.cleanText(sPhone, logs, co)
            cv.setPhone(sPhone)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            sFax = GetDataField(dr, "Fax")
            co = New ConversionLog
            co.ConversionSection = ZalteFen.GlobalMethods.ConversionSections.Customers.ToString()
            sFax = Cleaner.cleanText(sFax, logs, co)
            cv.setFax(sFax)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            sEmail = GetDataField(dr, "EMail")
            co = New ConversionLog
            co.ConversionSection = ZalteFen.GlobalMethods.ConversionSections.Customers.ToString()
            sEmail = Cleaner.cleanText(sEmail, logs, co)
            cv.setEMail(sEmail)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            sContact = GetDataField(dr, "Contact")
            co = New ConversionLog
            co.ConversionSection = ZalteFen.GlobalMethods.ConversionSections.Customers.ToString()
            sContact = Cleaner.cleanText(sContact, logs, co)
            cv.setContact(sContact)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            sCredit = GetDataField(dr, "CreditCustomer")
            co = New ConversionLog
            co.ConversionSection = ZalteFen.GlobalMethods.ConversionSections.Customers.ToString()
            sCredit = Cleaner.cleanText(sCredit, logs, co)
            cv.setCredit(sCredit)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''

            sDebit = GetDataField(dr, "DebitCustomer")
            co = New ConversionLog
            co.ConversionSection = ZalteFen.GlobalMethods.ConversionSections.Customers.ToString()
            sDebit = Cleaner.cleanText(sDebit, logs, co)
            cv.setDebit(sDebit)

            ' The source CustomerCode becomes the customer's external ID after cleaning.
            sID = GetDataField(dr, "CustomerCode")
            co = New ConversionLog
            co.ConversionSection = ZalteFen.GlobalMethods.ConversionSections.Customers.ToString()
            sID = Cleaner.cleanText(sID, logs, co)
            cv.setExternalID(sID)


            '''''''''''''''''''''''''''''''''''''''''''''''''''
            currCustomer = cv.Validate(con, logs)

            ' Unlike the instrument and subdivision validators, this Validate receives the
            ' destination connection and the log list. The status text uses the validated
            ' CustName, not the raw source name.
            Dim sStatusLog As String = "Converting customer " + currCustomer.CustName
            ' PadRight pads to at least 75 characters and never truncates. For example,
            ' "Converting customer Acme" is 24 characters and gains 51 spaces, while names longer
            ' than 55 characters are passed through unpadded.
            UpdateStatus(sStatusLog.PadRight(75, " "), curr, ttl, False)

            ' InsertCustomer catches its own storage errors and returns 0 on failure, so control
            ' always reaches the log handling below.
            InsertCustomer(con, currCustomer)
            ' Because one list is shared across rows, Clear keeps these entries from being saved
            ' again with the next customer. If a row throws before this point, its entries stay in
            ' the list and are saved together with the next row that gets here.
            If logs.Any Then
                ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If
        Catch ex As Exception
            ' Records which customer failed by its raw source name, under the Customers section
            ' with record id 0.
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), "Exception occurred processing customer record for " & sCurCustomName, ConversionSections.Customers.ToString(), EventType.Exception.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Stores a Customer and returns the ID reported by GetNewRecordID for the "Customers" table,
    ''' or 0 if either step throws.
    ''' </summary>
    Public Function InsertCustomer(ByVal con As SqlConnection, ByVal c As Customer) As Integer

        Try
            ConversionStorage.DataController.Customers.StoreCustomer(c)
            ' The ID comes from a separate GetNewRecordID call on con after StoreCustomer returns;
            ' StoreCustomer is not given con.
            InsertCustomer = GetNewRecordID(con, "Customers")
        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), "Exception occurred writing customer record", ConversionSections.Customers.ToString(), EventType.Exception.ToString())
            ' 0 is returned for any failure, including when the store succeeded but reading the
            ' new ID then threw.
            InsertCustomer = 0
            Exit Function
        End Try
    End Function

End Module
