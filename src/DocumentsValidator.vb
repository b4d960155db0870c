Imports ConversionStorage.Domain

''' <summary>
''' Collects one document's fields through the setters. Validate builds the Document and
''' ValidateDocInstrument builds its instrument link. Any setter that is never called leaves its
''' field default in the output. Notes append to earlier notes, so values from a previous document
''' carry over if an instance is reused.
''' </summary>
Public Class DocumentsValidator

#Region "Fields"

    Private sDocNumber As String = String.Empty
    Private iDeptID As Integer = 0
    Private sDocDate As String = String.Empty
    Private dtDocDate As Date? = Nothing
    Private sRecDate As String = String.Empty
    Private sRecTime As String = String.Empty
    Private sRecTimeSuffix As String = String.Empty
    Private dtRecordDateTime As Date
    Private iCustID As Integer = 0
    Private iReceiptID As Integer = 0
    Private sReceivedFrom As String = String.Empty
    Private sReturnTo As String = String.Empty
    Private sReturnAdd1 As String = String.Empty
    Private sReturnAdd2 As String = String.Empty
    Private sReturnCity As String = String.Empty
    Private sReturnState As String = String.Empty
    Private sReturnZip As String = String.Empty
    Private dtDateReturned As Date? = Nothing
    Private iPages As Integer = 0
    Private dPaid As Decimal? = Nothing
    Private sNotes As String = String.Empty
    Private dConsideration As Decimal? = Nothing
    Private sUCCDesc As String = String.Empty
    Private sReleasedBy As String = String.Empty
    Private sFileNumber As String = String.Empty
    Private bExempt As Boolean = False
    Private bCharged As Boolean = False
    Private bERecorded As Boolean = False
    Private sTitleNumber As String = String.Empty
    ''' <summary>
    ''' If no setter supplies them, CreateDateTime and LastModDateTime keep the time this validator
    ''' was constructed, and CreatorID and LastModID keep 1.
    ''' </summary>
    Private dtCreateDateTime As DateTime = DateTime.Now
    Private iCreatorID As Integer = 1
    Private dtLastModDateTime As DateTime = DateTime.Now
    Private iLastModID As Integer = 1

    Private dtValidatedDate As Date? = Nothing
    Private eVendorID As Integer = 0   'key into Vendors Table where VendorID = (select id from vendors where state = 'wa')
    'new file that goes with doc table
    Private NewDeptID As Integer = 0    'from new file used for Dept code 01,27,60 from Dept file
    Private dtExpirationDate As Date? = Nothing
    Private dMortgageAmount As Decimal? = Nothing
    'from either old file or new
    'Old file always sets Expiration to null since the Mortgage and Update tables
    'were combined in the old database
    'The new file with pull the ExpirationDate from the Mortgage table

    Private sBook As String = String.Empty
    Private sPage As String = String.Empty
    Private sVolCert As String = String.Empty
    Private sInstName As String = String.Empty
    Private sInstCode As String = String.Empty
    Private iInst As Integer = 0

#End Region

#Region "Setters"

    ''' <summary>
    ''' Sets a DocNumber in the Doc Table.
    ''' </summary>
    ''' <param name="DocNum">The DocNumber to set.</param>
    ''' <remarks>String,20,Not Null
    ''' Throws ArgumentOutOfRangeException if the string is not between 1 and 20 characters.</remarks>
    Public Sub setDocNumber(ByVal DocNum As String)

        Dim maxLen = 20
        ' An empty string and a 21-character string both throw, while exactly 20 characters is
        ' accepted. A null DocNum throws NullReferenceException from .Length instead.
        If DocNum.Length < 1 Or DocNum.Length > maxLen Then
            Throw New ArgumentOutOfRangeException("DocNumber", "Docnumber must be between 1 and " & maxLen & " characters")
        Else
            sDocNumber = DocNum
        End If

    End Sub

    ''' <summary>
    ''' Sets the value of the Department. 
    ''' </summary>
    ''' <param name="DepartmentID">The DepartmentID which is an integer reference to the Department table primary key.</param>
    ''' <remarks>Int,Not Null</remarks>
    Public Sub setDepartmentID(ByVal DepartmentID As Integer)

        iDeptID = DepartmentID

    End Sub

    ''' <summary>
    ''' Sets the value for the Document Date. If DocumentDate is non-null, the value is parsed to ensure it is a valid date.
    ''' </summary>
    ''' <param name="DocumentDate">The document date.</param>
    ''' <param name="sDateFormat">The date format to be used by the parser.</param>
    ''' <remarks>DateTime,Nullable</remarks>
    Public Sub setDocumentDate(ByVal DocumentDate As String, ByVal sDateFormat As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        ' Text that does not match the format is logged by ParseDateTime. Null or empty input
        ' leaves the previous value in place.
        If Not String.IsNullOrEmpty(DocumentDate) Then
            dtDocDate = GlobalMethods.ParseDateTime(DocumentDate, sDateFormat, "DocumentDate", logMessage, Nothing, logs, logTemplate)
        End If

    End Sub

    ''' <summary>
    ''' Parses the date time.
    ''' sets value to recorddatetime
    ''' </summary>
    ''' <param name="sRecDate">The value for Record Date.</param>
    ''' <param name="sDateFormat">The date format to be used by the parser.</param>
    ''' <param name="defaultDate">The date to be used if there is no parseable date present in the values passed in.</param>
    Public Sub setRecordingDateTime(ByVal sRecDate As String, ByVal sDateFormat As String, ByVal defaultDate As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        'time element is null for each of these, the current data file uses the system default of '12:00AM' for this time
        dtRecordDateTime = CType(GlobalMethods.ParseDateTime(sRecDate, sDateFormat, "Recording Date", logMessage, CType(defaultDate, Date), logs, logTemplate), Date)

    End Sub

    ''' <summary>
    ''' Sets the value of the CustomerID Integer.
    ''' </summary>
    ''' <param name="sCustCode">The value for the Customer Code.</param>
    ''' <param name="conDest"></param>
    Public Sub setCustomerID(ByVal sCustCode As String, conDest As SqlClient.SqlConnection, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        ' An empty code leaves iCustID unchanged, 0 unless set before. The lookup uses the cleaned
        ' code, not the raw text.
        If Not String.IsNullOrEmpty(sCustCode) Then
            sCustCode = Cleaner.cleanText(sCustCode, logs, logTemplate)
            iCustID = GlobalMethods.GetCustomerIDByCode(conDest, sCustCode)
        End If

    End Sub

    Public Sub setReceiptID(ByVal ReceiptID As Integer)
        iReceiptID = ReceiptID
    End Sub

    ''' <summary>
    ''' Sets the value of the Validated Date.
    ''' </summary>
    ''' <param name="sValDate">The value for the Validated Date.</param>
    ''' <param name="sDateFormat">The format for the date.</param>
    Public Sub setValidationDate(ByVal sValDate As String, ByVal sDateFormat As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sValDate) Then
            dtValidatedDate = GlobalMethods.ParseDateTime(sValDate, sDateFormat, "ValidatedDate", logMessage, Nothing, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Sets the name of the entity which originally submitted a document for recording.
    ''' </summary>
    ''' <param name="ReceivedFrom">The name of the entity which submitted the document for recording.</param>
    Public Sub setReceivedFrom(ByVal ReceivedFrom As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Null or empty input keeps the previous value rather than clearing it. This applies to
        ' every length-checked text setter below, each with its own limit: 50 for names and
        ' address lines, 40 for UCCDesc and 20 for ReleasedBy.
        If Not String.IsNullOrEmpty(ReceivedFrom) Then
            Me.sReceivedFrom = ValidatorUtilities.checkStringForLengthError(ReceivedFrom, "ReceivedFrom", 50, logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Sets the name of the entity to which a document is to be returned.
    ''' </summary>
    ''' <param name="ReturnTo">The name of the entity to which a document is to be returned.</param>
    Public Sub setReturnTo(ByVal ReturnTo As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(ReturnTo) Then
            Me.sReturnTo = ValidatorUtilities.checkStringForLengthError(ReturnTo, "ReturnTo", 50, logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Sets the first line of the address where a document is to be returned.
    ''' </summary>
    ''' <param name="returnAdd1">The value of the first line of the address where a document is to be returned.</param>
    Public Sub setReturnAdd1(ByVal returnAdd1 As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(returnAdd1) Then
            Me.sReturnAdd1 = ValidatorUtilities.checkStringForLengthError(returnAdd1, "ReturnAdd1", 50, logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Sets the second line of the address where a document is to be returned.
    ''' </summary>
    ''' <param name="returnAdd2">The value of the second line of the address where a document is to be returned.</param>
    Public Sub setReturnAdd2(ByVal returnAdd2 As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(returnAdd2) Then
            Me.sReturnAdd2 = ValidatorUtilities.checkStringForLengthError(returnAdd2, "ReturnAdd2", 50, logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Sets the city where a document is to be returned.
    ''' </summary>
    ''' <param name="returnCity">The city where a document is to be returned.</param>
    Public Sub setReturnCity(ByVal returnCity As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(returnCity) Then
            Me.sReturnCity = ValidatorUtilities.checkStringForLengthError(returnCity, "ReturnCity", 50, logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Sets the state where a document is to be returned.
    ''' </summary>
    ''' <param name="returnState">The state where a document is to be returned.</param>
    Public Sub setReturnState(ByVal returnState As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(returnState) Then
            ' The limit is 2 characters, e.g. "WA". Anything longer goes through the length check.
            Me.sReturnState = ValidatorUtilities.checkStringForLengthError(returnState, "ReturnState", 2, logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Sets the zip code for where a document is to be returned.
    ''' </summary>
    ''' <param name="ReturnZip">The zip code for where a document is to be returned.</param>
    Public Sub setReturnZip(ByVal ReturnZip As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(ReturnZip) Then
            ' Only lengths 5 ("12345") and 10 ("12345-6789") skip the length check and are just
            ' cleaned. Any other length goes through the 10-character check, including 9 digits
            ' with no hyphen ("123456789").
            If ReturnZip.Length <> 5 And ReturnZip.Length <> 10 Then
                Me.sReturnZip = ValidatorUtilities.checkStringForLengthError(ReturnZip, "ReturnZip", 10, logMessage, logs, logTemplate)
            Else
                Me.sReturnZip = Cleaner.cleanText(ReturnZip, logs, logTemplate)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the value of the Date Returned property.
    ''' </summary>
    ''' <param name="DateReturned">The value to which Date Returned should be set.</param>
    ''' <remarks>DateTime,Nullable</remarks>
    Public Sub setDateReturned(ByVal DateReturned As String, ByVal sDateFormat As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        If Not String.IsNullOrEmpty(DateReturned) Then
            dtDateReturned = GlobalMethods.ParseDateTime(DateReturned, sDateFormat, "DateReturned", logMessage, Nothing, logs, logTemplate)
        End If

    End Sub

    ''' <summary>
    ''' Sets the Page value to 0 if the passed in value is not a valid zero or positive integer.
    ''' </summary>
    ''' <param name="sPages">The number of pages.</param>
    Public Sub setPages(ByVal sPages As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' The count is reset to 0 on every call, so an empty value overwrites an earlier count.
        ' Unparseable text falls back to the 0 passed in. An empty value is logged whatever
        ' logMessage says, so logs must not be Nothing.
        iPages = 0
        Dim valueName = "Num Pages"

        If Not String.IsNullOrEmpty(sPages) Then
            iPages = CType(GlobalMethods.ParseInteger(sPages, valueName, logMessage, 0, logs, logTemplate), Integer)
        Else
            logs.Add(ConversionLogWriter.CreateLogEntry(logTemplate, "Empty Pages Value", New ArgumentException(valueName & " must be a zero or positive integer, setting Pages to 0", sPages), String.Empty, String.Empty, GlobalMethods.EventType.Invalid_Entry))
        End If
    End Sub

    ''' <summary>
    ''' Sets the User Entered Notes about the Document
    ''' </summary>
    ''' <param name="Notes">The value for the Notes.</param>
    ''' <remarks>String</remarks>
    Public Sub setNotes(ByVal Notes As String, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        ' Notes accumulate rather than replace: "A" and then "B" gives "A", a line break, then
        ' "B". Whitespace-only input is ignored here, while most other setters skip only null or
        ' empty input.
        If Not String.IsNullOrWhiteSpace(Notes) Then
            If String.IsNullOrWhiteSpace(sNotes) Then
                sNotes = Cleaner.cleanText(Notes, logs, logTemplate)
            Else
                sNotes = sNotes & Environment.NewLine & Cleaner.cleanText(Notes, logs, logTemplate)
            End If
        End If

    End Sub

    ''' <summary>
    ''' sets the value of the consideration data from the old database
    ''' </summary>
    ''' <param name="Consideration">Setting for the consideration</param>
    Public Sub setConsideration(ByVal Consideration As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' There is no empty check here. Every call replaces dConsideration with whatever
        ' ParseDecimal returns, with Nothing passed as the fallback, so a blank value can
        ' overwrite an earlier amount.
        Me.dConsideration = GlobalMethods.ParseDecimal(Consideration, "Consideration", logMessage, Nothing, logs, logTemplate)
    End Sub

    ''' <summary>
    ''' sets the value of the filing fee paid from the old database
    ''' </summary>
    ''' <param name="Paid">Filing Fee paid</param>
    Public Sub setFilingFee(ByVal Paid As String, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' True is passed in place of a logMessage flag, so problems with the filing fee are always
        ' logged.
        Me.dPaid = GlobalMethods.ParseDecimal(Paid, "Filing Fee", True, Nothing, logs, logTemplate)
    End Sub

    ''' <summary>
    ''' Sets the value of the Description data from the old database converted into a UCCDesc for the Doc table.
    ''' </summary>
    ''' <param name="UCCDesc">The UCC Descriptor.</param>
    ''' <remarks>String,40,Nullable</remarks>
    Public Sub setUCCDesc(ByVal UCCDesc As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        If Not String.IsNullOrEmpty(UCCDesc) Then
            Me.sUCCDesc = ValidatorUtilities.checkStringForLengthError(UCCDesc, "UCCDesc", 40, logMessage, logs, logTemplate)
        End If

    End Sub

    ''' <summary>
    ''' Sets the value of the Satisfied By data from the old database converted into the ReleaseBy for the Doc table.
    ''' </summary>
    ''' <param name="ReleasedBy">The Released By data.</param>
    ''' <remarks>String,20,Nullable</remarks>
    Public Sub setReleasedBy(ByVal ReleasedBy As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        If Not String.IsNullOrEmpty(ReleasedBy) Then
            Me.sReleasedBy = ValidatorUtilities.checkStringForLengthError(ReleasedBy, "ReleasedBy", 20, logMessage, logs, logTemplate)
        End If

    End Sub

    ''' <summary>
    ''' Sets the value of the File Number.
    ''' </summary>
    ''' <param name="FileNumber"></param>
    ''' <remarks>String,20,Nullable</remarks>
    Public Sub setFileNumber(ByVal FileNumber As String, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        ' The length is measured before cleaning, so the stored value may end up shorter than the
        ' value checked. Over 20 characters throws instead of logging, and null throws
        ' NullReferenceException.
        If FileNumber.Length > 20 Then
            Throw New ArgumentOutOfRangeException("FileNumber", "FileNumber must be 20 characters or fewer")
        Else
            Me.sFileNumber = Cleaner.cleanText(FileNumber, logs, logTemplate)
        End If


    End Sub

    Public Sub setExempt(ByVal Exempt As Boolean, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        Me.bExempt = Exempt

    End Sub

    Public Sub setCharged(ByVal Charged As Boolean, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        Me.bCharged = Charged

    End Sub

    Public Sub setTitleNumber(ByVal titleNumber As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(titleNumber) Then
            ' True is passed instead of logMessage, so an over-length title number is logged even
            ' when the caller turned logging off. The limit is 10 characters.
            Me.sTitleNumber = ValidatorUtilities.checkStringForLengthError(titleNumber, "TitleNumber", 10, True, logs, logTemplate)
        End If
    End Sub

    Public Sub setCreateDateTime(ByVal CreateDateTime As String, ByVal sDateFormat As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        If Not String.IsNullOrEmpty(CreateDateTime) Then

            dtCreateDateTime = CType(GlobalMethods.ParseDateTime(CreateDateTime, sDateFormat, "CreateDate", logMessage, Nothing, logs, logTemplate), Date)

        End If

    End Sub

    Public Sub setCreatorID(ByVal CreatorID As Integer)

        Me.iCreatorID = CreatorID

    End Sub

    Public Sub setLastModDateTime(ByVal LastModDateTime As String, ByVal sDateFormat As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        If Not String.IsNullOrEmpty(LastModDateTime) Then

            dtLastModDateTime = CType(GlobalMethods.ParseDateTime(LastModDateTime, sDateFormat, "LastModDate", logMessage, Nothing, logs, logTemplate), Date)

        End If

    End Sub

    Public Sub setValidatedDate(ByVal ValidatedDate As Date, ByVal sDateFormat As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        ' ValidatedDate is already a Date. Passing it through CStr and DateValue drops the time
        ' part, so 3:45 PM on a given day is stored as midnight of that day. This setter and
        ' setValidationDate write the same field, and the later call wins.
        dtValidatedDate = GlobalMethods.ParseDateTime(CType(DateValue(CStr(ValidatedDate)), String), sDateFormat, "ValidatedDate", logMessage, Nothing, logs, logTemplate)

    End Sub

    Public Sub seteRecorded(ByVal eRecorded As String, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        Dim eRecordedState = Cleaner.cleanText(eRecorded, logs, logTemplate)

        ' Only "Yes", "True" or "1", after cleaning, set the flag. The comparison is exact and
        ' case-sensitive, so "yes", "Y" or "TRUE" all give False.
        If eRecordedState = "Yes" OrElse eRecordedState = "True" OrElse eRecordedState = "1" Then
            bERecorded = True
        Else
            bERecorded = False
        End If

    End Sub

    Public Sub setInstrumentName(ByVal con As SqlClient.SqlConnection, ByVal InstrumentName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        'get lookup value for instrument ID
        'instrument name is what comes in and instrument ID is set by looking up this name
        sInstName = InstrumentName
        ' A result of 0 means the name was not found. If logging is off, or logs or logTemplate is
        ' Nothing, an unknown name throws. Otherwise it is logged and iInst stays 0.
        ' setInstrumentCode also writes iInst, so whichever of the two runs last decides the
        ' instrument ID.
        iInst = GlobalMethods.GetInstID(con, InstrumentName)
        If iInst = 0 Then
            If logMessage And Not logs Is Nothing And Not logTemplate Is Nothing Then
                ConversionLogWriter.logErrorMessages("InstName", GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " "), "Unknown Instrument", "The given instrument name could not be found in the instrument table", InstrumentName, "Unknown (ID: 0)", logs, logTemplate)
            Else
                Throw New ArgumentException("Unknown Instrument: The given instrument name could not be found in the instrument table.", "Instrument")
            End If
        End If

    End Sub

    Public Sub setInstrumentCode(ByVal con As SqlClient.SqlConnection, ByVal InstrumentCode As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        'get look up value for instrument id using abbreviation
        'instrument code is what comes in and instrument ID is set by looking up this code
        sInstCode = InstrumentCode
        iInst = GlobalMethods.GetInstIDByCode(con, InstrumentCode)
        If iInst = 0 Then
            If logMessage And Not logs Is Nothing And Not logTemplate Is Nothing Then
                ConversionLogWriter.logErrorMessages("InstCode", GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " "), "Unknown Instrument", "The given instrument code could not be found in the instrument table", InstrumentCode, "Unknown (ID: 0)", logs, logTemplate)
            Else
                Throw New ArgumentException("Unknown Instrument: The given instrument code could not be found in the instrument table.", "Instrument")
            End If
        End If
    End Sub

    Public Sub setBook(ByVal Book As String, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        ' Book follows the same pattern as FileNumber, with a limit of 30 characters checked
        ' before cleaning. Page and Volume below use 10, and Volume is stored in sVolCert.
        If Book.Length > 30 Then
            Throw New ArgumentOutOfRangeException("Book", "Book must be 30 characters or fewer")
        Else
            Me.sBook = Cleaner.cleanText(Book, logs, logTemplate)
        End If


    End Sub

    Public Sub setPage(ByVal Page As String, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        If Page.Length > 10 Then
            Throw New ArgumentOutOfRangeException("Page", "Page must be 10 charaters or fewer")
        Else
            Me.sPage = Cleaner.cleanText(Page, logs, logTemplate)
        End If

    End Sub

    Public Sub setVolume(ByVal Vol As String, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)

        If Vol.Length > 10 Then
            Throw New ArgumentOutOfRangeException("Volume", "Volume must be 10 characters or fewer")
        Else
            Me.sVolCert = Cleaner.cleanText(Vol, logs, logTemplate)
        End If


    End Sub

    Public Sub setExpirationDate(ByVal expDate As String, ByVal sDateFormat As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(expDate) Then
            Me.dtExpirationDate = GlobalMethods.ParseDateTime(expDate, sDateFormat, "ExpirationDate", logMessage, Nothing, logs, logTemplate)
        End If
    End Sub

    Public Sub setMortgageAmount(ByVal mtgAmount As String, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Mortgage amount problems are always logged, and every call replaces the previous amount,
        ' as with the filing fee.
        Me.dMortgageAmount = GlobalMethods.ParseDecimal(mtgAmount, "Mortgage Amount", True, Nothing, logs, logTemplate)
    End Sub

#End Region

#Region "Validation"

    ''' <summary>
    ''' Validates the current set of values. Requires setDocNumber and setRecordingDateTime to have been called.
    ''' </summary>
    ''' <returns>Returns a document object if all required fields have been set. Returns nothing if none
    ''' of the final criteria were met.</returns>
    Public Function Validate(ByRef logs As List(Of ConversionLog)) As Document


        ' A document with no DocNumber yields Nothing rather than throwing, so callers must check
        ' the result. Nothing is added to logs here.
        Dim isValid = 0
        If Not String.IsNullOrEmpty(sDocNumber) AndAlso Not IsNothing(dtRecordDateTime) Then
            isValid = 1
        Else
            isValid = 0
        End If

        If isValid Then

            Dim newDocument As Document = New Document
            newDocument.DocNumber = sDocNumber
            newDocument.DocumentDate = dtDocDate
            newDocument.RecordDateTime = dtRecordDateTime
            newDocument.DepartmentID = iDeptID
            newDocument.CustomerID = iCustID
            newDocument.ReceivedFrom = sReceivedFrom
            newDocument.ReturnTo = sReturnTo
            newDocument.ReturnAdd1 = sReturnAdd1
            newDocument.ReturnAdd2 = sReturnAdd2
            newDocument.ReturnCity = sReturnCity
            newDocument.ReturnState = sReturnState
            newDocument.ReturnZip = sReturnZip
            newDocument.DateReturned = dtDateReturned
            newDocument.Pages = iPages
            newDocument.Notes = sNotes
            newDocument.Consideration = dConsideration
            newDocument.UCCDesc = sUCCDesc
            newDocument.ReleasedBy = sReleasedBy
            newDocument.FileNumber = sFileNumber
            newDocument.TitleNumber = sTitleNumber
            newDocument.CreateDateTime = dtCreateDateTime
            newDocument.CreatorID = iCreatorID
            newDocument.LastModDateTime = dtLastModDateTime
            newDocument.LastModID = iLastModID

            newDocument.ValidatedDate = dtValidatedDate
            newDocument.Paid = dPaid

            newDocument.ExpirationDate = dtExpirationDate
            newDocument.MortgageAmount = dMortgageAmount

            Return newDocument
        Else
            Return Nothing
        End If

    End Function

#End Region

#Region "InstrumentValidation"

    ''' <summary>
    ''' d is stored as DocumentId. Everything else comes from this instance, so the instrument,
    ''' book, page and volume setters must run first. InstrumentId 0 means the instrument lookup did
    ''' not find a match.
    ''' </summary>
    Public Function ValidateDocInstrument(ByVal d As Integer) As DocumentInstrument

        Dim newDocInst As New DocumentInstrument
        newDocInst.DocumentId = d
        newDocInst.InstrumentId = iInst
        newDocInst.Book = sBook
        newDocInst.Page = sPage
        newDocInst.VolCert = sVolCert

        Return newDocInst

    End Function

#End Region

End Class
