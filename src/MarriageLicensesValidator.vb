''' <summary>
''' Accumulates one marriage license from legacy text. Text fields are length-checked through
''' checkStringForLengthError, dates go through GlobalMethods.ParseDateTime, and user and state
''' names are cleaned and then resolved to IDs over con. Validate copies the fields into a
''' MarriageLicense.
''' </summary>
Public Class MarriageLicensesValidator

    'Constructor....empty
    Public Sub New()
    End Sub

#Region "Property Variables"
    ''' <summary>
    ''' These fields hold the record between the setter calls and Validate. Each setter writes one
    ''' field, and Validate reads them all. The defaults here are what Validate returns for any
    ''' setter that was never called or that skipped its input because it was empty.
    ''' </summary>
    Private sLicenseNumber As String = String.Empty
    ''' <summary>
    ''' The dates are nullable, so a date that was never parsed stays Nothing instead of taking a
    ''' placeholder value. Each date setter stores whatever ParseDateTime returns.
    ''' </summary>
    Private dtApplicationDate As Date? = Nothing
    Private dtMarriageDate As Date? = Nothing
    Private sIssuedBy As String = String.Empty
    ''' <summary>
    ''' Holds the user ID that GetUserID returns for the issuing person, not the name. Only
    ''' setIssuedBy writes it.
    ''' </summary>
    Private iIssuedBy As Integer = 0
    Private sIssuedByTitle As String = String.Empty
    Private iPrintStats As Integer = 0
    Private iDocID As Integer = 0
    Private iReceiptID As Integer = 0
    Private sCeremonyType As String = String.Empty
    ''' <summary>
    ''' setAreApplicantsRelated sets this to exactly 1 or 0, and Validate turns it into a Boolean.
    ''' </summary>
    Private iAreApplicantsRelated As Integer = 0
    Private sMaritalStatus As String = String.Empty
    Private sHowRelated As String = String.Empty
    Private sCeremonyCity As String = String.Empty
    Private sCeremonyCounty As String = String.Empty
    Private sIssuedByCounty As String = String.Empty
    Private iRecordedDocID As Integer = 0
    Private sCeremonyState As String = String.Empty
    ''' <summary>
    ''' The state IDs come from GetStateID. Like the user IDs, they stay 0 until a non-empty name
    ''' has been looked up.
    ''' </summary>
    Private iCeremonyState As Integer = 0
    Private dtReturnedDate As Date? = Nothing
    Private sReturnedBy As String = String.Empty
    Private iReturnedBy As Integer = 0
    Private sReturnedByTitle As String = String.Empty
    Private sResidenceStreet As String = String.Empty
    Private sResidenceCity As String = String.Empty
    Private sResidenceState As String = String.Empty
    Private iResidenceState As Integer = 0
    Private sResidenceZip As String = String.Empty
    ''' <summary>
    ''' This can hold -1 rather than 1, because setHadCounceling converts a Boolean with CType.
    ''' </summary>
    Private iHadCounceling As Integer = 0
    Private dtIssueDate As Date? = Nothing
    Private sMarriageLocation As String = String.Empty
    Private dtRecordedDate As Date? = Nothing
    Private sRecordedBy As String = String.Empty
    Private iRecordedBy As Integer = 0
    Private sRecordedByTitle As String = String.Empty
    Private sMailToStreet As String = String.Empty
    Private sMailToCity As String = String.Empty
    Private sMailToState As String = String.Empty
    Private iMailToState As Integer = 0
    Private sMailToZip As String = String.Empty
    Private sCeremonyPerformedBy As String = String.Empty
    Private iMarriageType As Integer = 0
    Private sMarriageType As String = String.Empty
    Private iFiveDayWaiver As Integer = 0
#End Region

#Region "Validation methods"
    ''' <summary>
    ''' The raw text is stored as given. Exactly 20 characters is accepted, while 21 throws before
    ''' anything is assigned, so a failed call leaves the earlier number in place.
    ''' </summary>
    Public Sub setLicenseNumber(ByVal LicenseNumber As String)
        ' Unlike the other text fields, a license number longer than 20 characters is not
        ' truncated. It throws, so the record fails instead of being logged. A Nothing value
        ' throws on .Length.
        If LicenseNumber.Length > 20 Then
            Throw New ArgumentOutOfRangeException("LicenseNumber", "LicenseNumber must be 20 characters or fewer")
        End If
        ' The value does not go through Cleaner.cleanText or the length checker, so no conversion
        ' log entry is written for the license number.
        sLicenseNumber = LicenseNumber
    End Sub

    ''' <summary>
    ''' Parses the application date in the caller's format and stores ParseDateTime's result,
    ''' replacing any value set earlier.
    ''' </summary>
    Public Sub setApplicationDate(ByVal inputAppDate As String, _
                                  ByVal sDateFormat As String, _
                                  ByVal defaultDate As String, _
                             ByVal logMessage As Boolean, _
                             ByVal logs As List(Of ConversionStorage.Domain.ConversionLog), _
                             ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        ' Only Nothing is skipped. An empty string still goes to ParseDateTime. A Nothing default
        ' means no default; any other default is converted before the parse, so an unconvertible
        ' default throws even when the input date is valid.
        If Not IsNothing(inputAppDate) Then
            ' The logging flag passed here is the literal True, not logMessage.
            dtApplicationDate = GlobalMethods.ParseDateTime(inputAppDate, sDateFormat, "Application Date", True, If(defaultDate Is Nothing, Nothing, CType(defaultDate, Date?)), logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Follows the same steps as setApplicationDate, except that logMessage really does reach
    ''' ParseDateTime and the log label is "Marriage Date".
    ''' </summary>
    Public Sub setMarriageDate(ByVal inputMarriageDate As String, _
                              ByVal sDateFormat As String, _
                              ByVal defaultDate As String, _
                             ByVal logMessage As Boolean, _
                              ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                             ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        ' The guard is IsNothing, not String.IsNullOrEmpty, so the date setters act differently
        ' from the text setters. An empty string still reaches ParseDateTime, and its result
        ' overwrites the field.
        If Not IsNothing(inputMarriageDate) Then
            ' A non-Nothing defaultDate is converted with CType before the parse begins. A default
            ' that cannot be read as a date therefore fails here, whatever the input date is.
            dtMarriageDate = GlobalMethods.ParseDateTime(inputMarriageDate, sDateFormat, "Marriage Date", logMessage, If(defaultDate Is Nothing, Nothing, CType(defaultDate, Date?)), logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Turns the issuing person's name into a user ID over con. The connection goes straight to
    ''' GetUserID; this setter does not open or close it.
    ''' </summary>
    Public Sub setIssuedBy(ByVal IssuedBy As String, _
                           ByVal con As SqlClient.SqlConnection, _
                          ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                           ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        ' Nothing or empty input skips both the cleaning and the lookup. iIssuedBy keeps its
        ' previous value, which is 0 if it was never set.
        If Not String.IsNullOrEmpty(IssuedBy) Then
            ' The name passes through Cleaner.cleanText, which receives logs and logTemplate,
            ' before the lookup. Only the returned ID is kept.
            iIssuedBy = GlobalMethods.GetUserID(con, Cleaner.cleanText(IssuedBy, logs, logTemplate))
        End If
    End Sub

    Public Sub setIssuedByTitle(ByVal Title As String, _
                            ByVal logMessage As Boolean, _
                            ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        ' This setter has no empty-input guard. Nothing or an empty title still goes through
        ' checkStringForLengthError, and the result overwrites the field.
        sIssuedByTitle = ValidatorUtilities.checkStringForLengthError(Title, "IssuedByTitle", 100, logMessage, logs, logTemplate)
    End Sub

    ''' <summary>
    ''' Like setIssuedByTitle, this setter has no empty guard. Every call sends County to the length
    ''' checker with a limit of 100 and overwrites sIssuedByCounty with the result.
    ''' </summary>
    Public Sub setIssuedByCounty(ByVal County As String, _
                            ByVal logMessage As Boolean, _
                             ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        sIssuedByCounty = ValidatorUtilities.checkStringForLengthError(County, _
                    "IssuedByCounty", 100, logMessage, logs, logTemplate)
    End Sub

    Public Sub setDocID(ByVal DocID As Integer)
        ' Zero is accepted here, unlike in LegalsValidator. Validate never checks DocID.
        If DocID < 0 Then
            Throw New ArgumentOutOfRangeException("DocID", "DocID must be greater than or equal to zero")
        End If
        ' A negative value throws before this assignment, so a failed call leaves iDocID as it
        ' was.
        iDocID = DocID
    End Sub

    Public Sub setReceiptID(ByVal ReceiptID As Integer)
    End Sub

    ''' <summary>
    ''' This setter has no empty guard either. A blank or Nothing ceremony type still goes to the
    ''' length checker with a limit of 50 and replaces the stored value.
    ''' </summary>
    Public Sub setCeremonyType(ByVal CeremonyType As String, _
                            ByVal logMessage As Boolean, _
                             ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        sCeremonyType = ValidatorUtilities.checkStringForLengthError(CeremonyType, _
                    "CeremonyType", 50, logMessage, logs, logTemplate)
    End Sub

    Public Sub setAreApplicantsRelated(ByVal marriageAreApplicantsRelated As String, _
                                        ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        ' cleanText runs before the comparisons, so the tests below see the cleaned text, not the
        ' raw input. Any log entries it makes go into logs.
        Dim related As String = Cleaner.cleanText(marriageAreApplicantsRelated, logs, logTemplate)
        ' Only exact "Yes", "True" or a numeric value equal to 1 counts. String = is
        ' case-sensitive, so "yes" gives 0. IsNumeric runs first, so comparing the string with the
        ' number 1 never has to convert text such as "No". "1.0" also gives 1.
        If related = "Yes" OrElse related = "True" OrElse (IsNumeric(related) AndAlso related = 1) Then
            iAreApplicantsRelated = 1
        Else
            ' Any other cleaned value, such as "No" or an empty string, resets the flag to 0. A
            ' later call therefore always replaces an earlier one and never adds to it.
            iAreApplicantsRelated = 0
        End If
    End Sub

    Public Sub setMaritalStatus(ByVal Status As String, _
                            ByVal logMessage As Boolean, _
                             ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        ' Status is limited to 50 characters. Nothing or empty input leaves the previous value.
        If Not String.IsNullOrEmpty(Status) Then
            sMaritalStatus = ValidatorUtilities.checkStringForLengthError(Status, _
                        "Marital Status", 50, logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' The relationship is stored as free text limited to 50 characters. This setter does not read
    ''' or change the related flag from setAreApplicantsRelated.
    ''' </summary>
    Public Sub setHowRelated(ByVal HowRel As String, _
                            ByVal logMessage As Boolean, _
                             ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(HowRel) Then
            sHowRelated = ValidatorUtilities.checkStringForLengthError(HowRel, _
                        "HowRelated", 50, logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Ceremony cities are limited to 100 characters. Empty or Nothing input keeps the earlier
    ''' value.
    ''' </summary>
    Public Sub setCeremonyCity(ByVal City As String, _
                            ByVal logMessage As Boolean, _
                             ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(City) Then
            sCeremonyCity = ValidatorUtilities.checkStringForLengthError(City, _
                        "CeremonyCity", 100, logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Ceremony counties share the 100-character limit with the issued-by county. Unlike
    ''' setIssuedByCounty, this setter skips empty input.
    ''' </summary>
    Public Sub setCeremonyCounty(ByVal County As String, _
                            ByVal logMessage As Boolean, _
                             ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(County) Then
            sCeremonyCounty = ValidatorUtilities.checkStringForLengthError(County, _
                        "CeremonyCounty", 100, logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' There is no range check here, unlike setDocID, so a negative ID is stored as given.
    ''' </summary>
    Public Sub setRecordedDocID(ByVal RecID As Integer)
        iRecordedDocID = RecID
    End Sub

    Public Sub setCeremonyState(ByVal State As String,
                                ByVal con As SqlClient.SqlConnection, _
                                ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        ' Empty or Nothing input skips the database lookup and keeps the earlier state ID.
        If Not String.IsNullOrEmpty(State) Then
            ' The state name is cleaned and then mapped to an ID with GetStateID. Only the ID is
            ' stored.
            iCeremonyState = GlobalMethods.GetStateID(con, Cleaner.cleanText(State, logs, logTemplate))
        End If
    End Sub

    ''' <summary>
    ''' A bad defaultDate string cannot throw here, unlike in setApplicationDate and
    ''' setRecordedDate, because it is never converted.
    ''' </summary>
    Public Sub setReturnedDate(ByVal sReturnDate As String, _
                               ByVal sDateFormat As String, _
                               ByVal defaultDate As String, _
                               ByVal logMessage As Boolean, _
                               ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not IsNothing(sReturnDate) Then
            ' The default passed is Nothing, so no default date string is converted. The
            ' defaultDate parameter is not used.
            dtReturnedDate = GlobalMethods.ParseDateTime(sReturnDate, sDateFormat, "DateReturned", logMessage, Nothing, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same lookup as setIssuedBy: the cleaned name becomes a user ID through GetUserID,
    ''' and the text itself is not kept.
    ''' </summary>
    Public Sub setReturnedBy(ByVal ReturnedBy As String, _
                             ByVal con As SqlClient.SqlConnection, _
                             ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        ' Empty input keeps the earlier ID, so the record never makes a lookup for a blank name.
        If Not String.IsNullOrEmpty(ReturnedBy) Then
            iReturnedBy = GlobalMethods.GetUserID(con, Cleaner.cleanText(ReturnedBy, logs, logTemplate))
        End If
    End Sub

    ''' <summary>
    ''' Returned-by titles allow 150 characters, more than the 100 allowed for the issued-by title.
    ''' </summary>
    Public Sub setReturnedByTitle(ByVal Title As String, _
                            ByVal logMessage As Boolean, _
                             ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Title) Then
            sReturnedByTitle = ValidatorUtilities.checkStringForLengthError(Title, _
                    "ReturnedByTiele", 150, logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Residence street text is limited to 250 characters. Empty input keeps the earlier value.
    ''' </summary>
    Public Sub setResidenceStreet(ByVal Street As String, _
                            ByVal logMessage As Boolean, _
                             ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Street) Then
            sResidenceStreet = ValidatorUtilities.checkStringForLengthError(Street, _
                        "ResStreet", 250, logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Residence cities also allow 250 characters, compared with 100 for ceremony cities.
    ''' </summary>
    Public Sub setResidenceCity(ByVal City As String, _
                            ByVal logMessage As Boolean, _
                            ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(City) Then
            sResidenceCity = ValidatorUtilities.checkStringForLengthError(City, _
                        "ResCity", 250, logMessage, logs, logTemplate)
        End If
    End Sub

    Public Sub setResidenceState(ByVal sState As String, _
                                 ByVal con As SqlClient.SqlConnection, _
                                 ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(sState) Then
            ' The same state-name-to-ID lookup as the ceremony state.
            iResidenceState = GlobalMethods.GetStateID(con, Cleaner.cleanText(sState, logs, logTemplate))
        End If
    End Sub

    ''' <summary>
    ''' The zip code stays text with a 20-character limit. It is not looked up or converted to a
    ''' number.
    ''' </summary>
    Public Sub setResidenceZip(ByVal Zip As String, _
                            ByVal logMessage As Boolean, _
                             ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Zip) Then
            sResidenceZip = ValidatorUtilities.checkStringForLengthError(Zip, "ResZip", _
                                20, logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the two yes/no setters, this one does not run the text through cleanText. It leaves
    ''' the reading of the text to GlobalMethods.GetBool.
    ''' </summary>
    Public Sub setHadCounceling(ByVal HadCounceling As String)
        If Not String.IsNullOrEmpty(HadCounceling) Then
            ' CType of Boolean True to Integer is -1 and False is 0. Validate tests <> 0, so -1
            ' reads back as True. Nothing or empty input leaves 0.
            iHadCounceling = CType(GlobalMethods.GetBool(HadCounceling), Integer)
        End If
    End Sub

    Public Sub setIssueDate(ByVal IssueDate As String, _
                                  ByVal sDateFormat As String, _
                                  ByVal defaultDate As String, _
                             ByVal logMessage As Boolean, _
                            ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not IsNothing(IssueDate) Then
            ' As with the returned date, Nothing is passed as the default and defaultDate is not
            ' used.
            dtIssueDate = GlobalMethods.ParseDateTime(IssueDate, sDateFormat, "IssueDate", logMessage, Nothing, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' The marriage location is limited to 100 characters. Empty input keeps the earlier value.
    ''' </summary>
    Public Sub setMarriageLocation(ByVal Location As String, _
                           ByVal logMessage As Boolean, _
                            ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Location) Then
            sMarriageLocation = ValidatorUtilities.checkStringForLengthError(Location, _
                                "MarrLocation", 100, logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' This date setter does use defaultDate. It converts the default before the parse, as
    ''' setApplicationDate does, but it passes logMessage through and labels the entry
    ''' "MarrRecDate".
    ''' </summary>
    Public Sub setRecordedDate(ByVal sRecDate As String, _
                               ByVal sDateFormat As String, _
                               ByVal defaultDate As String, _
                               ByVal logMessage As Boolean, _
                               ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        ' An empty string is not skipped. Only Nothing leaves dtRecordedDate unchanged.
        If Not IsNothing(sRecDate) Then
            dtRecordedDate = GlobalMethods.ParseDateTime(sRecDate, sDateFormat, "MarrRecDate", logMessage, If(defaultDate Is Nothing, Nothing, CType(defaultDate, Date?)), logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Follows the same lookup as the issued-by and returned-by setters. Empty input keeps the
    ''' earlier user ID.
    ''' </summary>
    Public Sub setRecordedBy(ByVal RecordedBy As String, _
                             ByVal con As SqlClient.SqlConnection, _
                             ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(RecordedBy) Then
            iRecordedBy = GlobalMethods.GetUserID(con, Cleaner.cleanText(RecordedBy, logs, logTemplate))
        End If
    End Sub

    Public Sub setRecordedByTitle(ByVal Title As String, _
                           ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Title) Then
            ' There is no logMessage parameter here. The length check always runs with logging set
            ' to True, and the log label is "Title".
            sRecordedByTitle = ValidatorUtilities.checkStringForLengthError(Title, _
                        "Title", 150, True, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Mail-to street text is limited to 250 characters, the same as the residence street.
    ''' </summary>
    Public Sub setMailToStreet(ByVal Street As String, _
                            ByVal logMessage As Boolean, _
                            ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Street) Then
            sMailToStreet = ValidatorUtilities.checkStringForLengthError(Street, _
                        "MailToStreet", 250, logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Mail-to cities are limited to 250 characters. Empty input keeps the earlier value.
    ''' </summary>
    Public Sub setMailToCity(ByVal City As String, _
                            ByVal logMessage As Boolean, _
                             ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(City) Then
            sMailToCity = ValidatorUtilities.checkStringForLengthError(City, _
                                "MailToCity", 250, logMessage, logs, logTemplate)
        End If
    End Sub

    Public Sub setMailToState(ByVal sState As String, _
                              ByVal con As SqlClient.SqlConnection, _
                              ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(sState) Then
            ' Nothing or empty input leaves the previous ID.
            iMailToState = GlobalMethods.GetStateID(con, Cleaner.cleanText(sState, logs, logTemplate))
        End If
    End Sub

    ''' <summary>
    ''' The mail-to zip follows the same 20-character text rule as the residence zip.
    ''' </summary>
    Public Sub setMailToZip(ByVal Zip As String, _
                            ByVal logMessage As Boolean, _
                             ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Zip) Then
            sMailToZip = ValidatorUtilities.checkStringForLengthError(Zip, "MailToZip", 20, _
                       logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' The officiant's name is kept as text limited to 150 characters. Unlike the issued-by,
    ''' returned-by and recorded-by names, it is not resolved to a user ID.
    ''' </summary>
    Public Sub setCeremonyPerformedBy(ByVal PerformedBy As String, _
                                        ByVal logMessage As Boolean, _
                             ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(PerformedBy) Then
            sCeremonyPerformedBy = ValidatorUtilities.checkStringForLengthError(PerformedBy, _
                        "PerformedBy", 150, logMessage, logs, logTemplate)
        End If
    End Sub

    ''' <summary>
    ''' The marriage type is stored as text limited to 50 characters. Empty input keeps the earlier
    ''' value.
    ''' </summary>
    Public Sub setMarriageType(ByVal Type As String, _
                            ByVal logMessage As Boolean, _
                             ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Type) Then
            sMarriageType = ValidatorUtilities.checkStringForLengthError(Type, _
                        "MarrType", 50, logMessage, logs, logTemplate)
        End If
    End Sub

    Public Sub setFiveDayWaiver(ByVal Value As String,
                                ByRef logs As List(Of ConversionStorage.Domain.ConversionLog),
                            ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        ' Value goes to cleanText without a null or empty guard, so every call decides the flag
        ' again from the start.
        Dim waiver As String = Cleaner.cleanText(Value, logs, logTemplate)
        ' Same rules as setAreApplicantsRelated: exact "Yes", "True", or a number equal to 1 gives
        ' 1. Anything else, including lowercase text, gives 0.
        If waiver = "Yes" OrElse waiver = "True" OrElse (IsNumeric(waiver) AndAlso waiver = 1) Then
            iFiveDayWaiver = 1
        Else
            ' For example, "2" is numeric but not equal to 1, so it falls through to here and
            ' gives 0.
            iFiveDayWaiver = 0
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Validate does no checks and throws nothing. Fields never set come back as String.Empty, 0,
    ''' False, or Nothing for dates.
    ''' </summary>
    Public Function Validate() As ConversionStorage.Domain.MarriageLicense
        ' Validate builds a new MarriageLicense on each call. Calling it twice gives two separate
        ' objects with the same values, and the validator's fields are not reset.
        Dim marr As New ConversionStorage.Domain.MarriageLicense
        marr.LicenseNumber = sLicenseNumber
        marr.DocID = iDocID
        marr.RecordedDocID = iRecordedDocID
        ' The nullable dates are copied as they are, so a date that was never set stays Nothing on
        ' the license.
        marr.ApplicationDate = dtApplicationDate
        marr.MarriageDate = dtMarriageDate
        ' IssuedBy, ReturnedBy and RecordedBy receive user IDs, and CeremonyState receives a state
        ' ID. Each is 0 when no name was resolved.
        marr.IssuedBy = iIssuedBy
        marr.IssuedByTitle = sIssuedByTitle
        marr.IssuedByCounty = sIssuedByCounty
        marr.CeremonyType = sCeremonyType
        ' Integer flags become Booleans through <> 0, so both 1 and -1 map to True.
        marr.AreApplicantsRelated = iAreApplicantsRelated <> 0
        marr.MaritalStatus = sMaritalStatus
        marr.HowRelated = sHowRelated
        marr.CeremonyCity = sCeremonyCity
        marr.CeremonyCounty = sCeremonyCounty
        marr.CeremonyState = iCeremonyState
        marr.ReturnedDate = dtReturnedDate
        marr.ReturnedBy = iReturnedBy
        marr.ReturnedByTitle = sReturnedByTitle
        marr.ResidenceStreet = sResidenceStreet
        marr.ResidenceCity = sResidenceCity
        marr.ResidenceZip = sResidenceZip
        ' iHadCounceling is -1 when GetBool returned True, so it is the <> 0 test, not a test for
        ' 1, that makes it read back as True.
        marr.HadCounciling = iHadCounceling <> 0
        marr.IssueDate = dtIssueDate
        marr.MarriageLocation = sMarriageLocation
        marr.RecordedDate = dtRecordedDate
        marr.RecordedBy = iRecordedBy
        marr.RecordeByTitle = sRecordedByTitle
        ' The license is returned without being saved anywhere; the caller decides what to do with
        ' it.
        Return marr
    End Function

End Class
