' Collects one marriage party's values through setters, then builds a new MarriageParty from them
' in Validate. Each setter takes raw input, cleans or parses it and keeps the result in a private
' field. String setters skip null or empty input and store what
' ValidatorUtilities.checkStringForLengthError returns for a per-field limit. Numeric and date
' setters parse strings through GlobalMethods and then ignore a zero or DateTime.MinValue result,
' and state lookups go through GlobalMethods.GetStateID on a SqlConnection the caller supplies.
' Setters append ConversionLog entries to the caller's list, and a nonzero setLicenseID must come
' before Validate, which throws otherwise.
Imports System.Data.SqlClient
Imports ConversionStorage.Domain
''' <summary>
''' Every field starts at the default written beside it and keeps its value until a setter replaces
''' it, so values from earlier calls carry into every later Validate.
''' </summary>
Public Class MarriagePartiesValidator

#Region "Variables"
#Region "Document Level"
    ''' <summary>
    ''' Zero means unset here. setLicenseID refuses zero and Validate throws while the ID is still
    ''' zero, so a license must be assigned before the party is built.
    ''' </summary>
    Private LicenseID As Integer = 0
    ''' <summary>
    ''' Holds the Type enum as its Integer value, 1 or 2 once setType has run; it stays zero
    ''' otherwise, and Validate copies that zero without complaint.
    ''' </summary>
    Private PartyType As Integer = 0

    Private FirstName As String = ""
    Private MiddleName As String = ""
    Private LastName As String = ""
    Private MaidenName As String = ""
    Private SSN As String = ""
    Private Street As String = ""
    Private City As String = ""
    ''' <summary>
    ''' Holds the ID returned by GetStateID, not the state text, and stays zero until setState
    ''' receives non-empty input.
    ''' </summary>
    Private State As Integer = 0
    Private Zip As String = ""
    Private POB As Integer = 0
    Private POBText As String = String.Empty
    ''' <summary>
    ''' Nothing for a DateTime is DateTime.MinValue. That is the same value setDOB and setDateEnded
    ''' ignore, so a date that is never set reaches the MarriageParty as MinValue.
    ''' </summary>
    Private DOB As DateTime = Nothing
    Private DateEnded As DateTime = Nothing
    Private Education As Integer = 0
    Private ProofTypeID As Integer = 0
    Private College As Integer = 0
    Private Birthplace As String = ""
    Private CourtType As String = ""
    Private EndReasonID As Integer = 0
    Private PrevMarriageLocation As String = ""
    Private ProofDescription As String = ""
    Private BirthName As String = ""
    Private ResidenceCounty As String = ""
    Private RaceID As Integer = 0
    Private MarriageCount As Integer = 0
    Private AltFirstName As String = ""
    Private AltMiddleName As String = ""
    Private AltLastName As String = ""
    Private HasFelonyConviction As Boolean = False
    Private FelonyLocation As String = ""
    Private ApproximateEndDate As String = ""
    Private Suffix As String = ""
    ''' <summary>
    ''' Defaults to True, so a party for which setIsFirstMarriage is never called is reported as a
    ''' first marriage; every other Boolean flag here defaults to False.
    ''' </summary>
    Private isFirstMarriage As Boolean = True
    Private previousPartner As String = String.Empty
    Private classification As Integer = 0
    Private gender As Integer = 0
    Private proofAge As Integer = 0
    Private relatedToApplicant As Boolean = False
    Private delinquentSupport As Boolean = False
    Private divorcedLast30 As Boolean = False
    Private emailAddress As String = String.Empty
    Private telephone As String = String.Empty
    Private birthCounty As String = String.Empty
    Private birthCity As String = String.Empty
    ''' <summary>
    ''' Like relatedToApplicant, delinquentSupport and divorcedLast30 above, these flags are set
    ''' only through setters that add a log entry whenever the value passed is False.
    ''' </summary>
    Private eitherMarried As Boolean = False
    Private otherNotMarried As Boolean = False
    Private voluntaryContribution As Boolean = False
#End Region
#Region "Document Level Set Methods"
    ''' <summary>
    ''' In VB, comparing an Integer to Nothing compares it to 0, so only zero is rejected and
    ''' negative IDs pass.
    ''' </summary>
    Public Sub setLicenseID(ByVal iLicenseID As Integer)
        If iLicenseID = Nothing Then Throw New ArgumentNullException
        Me.LicenseID = iLicenseID
    End Sub

    ''' <summary>
    ''' Nothing for an enum is its zero value, and Type has no member at zero, so this rejects an
    ''' uninitialised argument. Groom stores 1 and Bride stores 2 in PartyType.
    ''' </summary>
    Public Sub setType(ByVal type As Type)
        If type = Nothing Then Throw New ArgumentNullException
        Me.PartyType = type
    End Sub

    Public Sub setFirstName(ByVal sFirstName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Null or empty input leaves the current value, empty by default, so a blank column never
        ' erases a name set earlier. Otherwise the field takes whatever checkStringForLengthError
        ' returns for the 250 limit, with "FirstName" passed as the label together with the logs
        ' and template.
        If Not String.IsNullOrEmpty(sFirstName) Then Me.FirstName = ValidatorUtilities.checkStringForLengthError(sFirstName, "FirstName", 250, logMessage, logs, logTemplate)
    End Sub

    Public Sub setMiddleName(ByVal sMiddleName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sMiddleName) Then Me.MiddleName = ValidatorUtilities.checkStringForLengthError(sMiddleName, "MiddleName", 150, logMessage, logs, logTemplate)
    End Sub

    Public Sub setLastName(ByVal sLastName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sLastName) Then Me.LastName = ValidatorUtilities.checkStringForLengthError(sLastName, "LastName", 250, logMessage, logs, logTemplate)
    End Sub

    Public Sub setMaidenName(ByVal sMaidenName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sMaidenName) Then Me.MaidenName = ValidatorUtilities.checkStringForLengthError(sMaidenName, "MaidenName", 250, logMessage, logs, logTemplate)
    End Sub

    Public Sub setSSN(ByVal sSSN As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sSSN) Then Me.SSN = ValidatorUtilities.checkStringForLengthError(sSSN, "SSN", 50, logMessage, logs, logTemplate)
    End Sub

    Public Sub setStreet(ByVal sStreet As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sStreet) Then Me.Street = ValidatorUtilities.checkStringForLengthError(sStreet, "Street", 150, logMessage, logs, logTemplate)
    End Sub

    Public Sub setCity(ByVal sCity As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sCity) Then Me.City = ValidatorUtilities.checkStringForLengthError(sCity, "City", 150, logMessage, logs, logTemplate)
    End Sub

    Public Sub setState(ByVal sState As String, ByVal con As SqlConnection, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Unlike most string setters, this one runs no length check. The text goes through
        ' Cleaner.cleanText, which also receives the logs and template, and the cleaned text is
        ' looked up with GetStateID on the caller's connection.
        If Not String.IsNullOrEmpty(sState) Then Me.State = GlobalMethods.GetStateID(con, Cleaner.cleanText(sState, logs, logTemplate))
    End Sub

    Public Sub setZip(ByVal sZip As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sZip) Then Me.Zip = ValidatorUtilities.checkStringForLengthError(sZip, "Zip", 50, logMessage, logs, logTemplate)
    End Sub

    Public Sub setPOB(ByVal sPOB As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' This overload takes a Boolean as its second argument, and the other takes a
        ' SqlConnection. The value set here goes to POBText with a 10-character limit, not to POB;
        ' Validate copies both.
        If Not String.IsNullOrEmpty(sPOB) Then POBText = ValidatorUtilities.checkStringForLengthError(sPOB, "POBText", 10, logMessage, logs, logTemplate)
    End Sub

    Public Sub setPOB(ByVal sPOB As String, ByVal con As SqlConnection, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Unlike setState, this overload has no empty check. A null or empty sPOB still goes
        ' through cleanText and GetStateID, and whatever ID comes back replaces POB.
        Me.POB = GlobalMethods.GetStateID(con, Cleaner.cleanText(sPOB, logs, logTemplate))
    End Sub

    ''' <summary>
    ''' A DateTime compared to Nothing is compared to DateTime.MinValue, so a MinValue argument is
    ''' ignored and any date set earlier stays.
    ''' </summary>
    Public Sub setDOB(ByVal dDOB As DateTime)
        If dDOB <> Nothing Then Me.DOB = dDOB
    End Sub

    Public Sub setDOB(ByVal sDOB As String, ByVal sDateFormat As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Routing through the DateTime overload means a MinValue parse result cannot overwrite an
        ' earlier DOB.
        Me.setDOB(GlobalMethods.ParseDateTime(sDOB, sDateFormat, "DOB", logMessage, Nothing, logs, logTemplate))
    End Sub

    ''' <summary>
    ''' A zero count is ignored rather than stored. For example, setMarriageCount(2) followed by
    ''' setMarriageCount(0) leaves MarriageCount at 2.
    ''' </summary>
    Public Sub setMarriageCount(ByVal iMarriageCount As Integer)
        If iMarriageCount <> Nothing Then Me.MarriageCount = iMarriageCount
    End Sub

    ''' <summary>
    ''' ParseInteger receives the label "MarrCount", and its result goes through the Integer
    ''' overload, so a result of zero changes nothing.
    ''' </summary>
    Public Sub setMarriageCount(ByVal sMarriageCount As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        Me.setMarriageCount(GlobalMethods.ParseInteger(sMarriageCount, "MarrCount", logMessage, Nothing, logs, logTemplate))
    End Sub

    Public Sub setDateEnded(ByVal dDateEnded As DateTime)
        If dDateEnded <> Nothing Then Me.DateEnded = dDateEnded
    End Sub

    ''' <summary>
    ''' Parsing uses the caller's sDateFormat. The result goes through the DateTime overload above,
    ''' so a MinValue result leaves DateEnded as it was.
    ''' </summary>
    Public Sub setDateEnded(ByVal sDateEnded As String, ByVal sDateFormat As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        Me.setDateEnded(GlobalMethods.ParseDateTime(sDateEnded, sDateFormat, "DateEnded", logMessage, Nothing, logs, logTemplate))
    End Sub

    ''' <summary>
    ''' The zero rule is the same as in setMarriageCount, so an Education code of 0 cannot be stored
    ''' and reads the same as unset.
    ''' </summary>
    Public Sub setEducation(ByVal iEducation As Integer)
        If iEducation <> Nothing Then Me.Education = iEducation
    End Sub

    Public Sub setEducation(ByVal sEducation As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        Me.setEducation(GlobalMethods.ParseInteger(sEducation, "Education", logMessage, Nothing, logs, logTemplate))
    End Sub

    Public Sub setCollege(ByVal iCollege As Integer)
        If iCollege <> Nothing Then Me.College = iCollege
    End Sub

    Public Sub setCollege(ByVal sCollege As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        Me.setCollege(GlobalMethods.ParseInteger(sCollege, "College", logMessage, Nothing, logs, logTemplate))
    End Sub

    Public Sub setEndReasonID(ByVal iEndReasonID As Integer)
        If iEndReasonID <> Nothing Then Me.EndReasonID = iEndReasonID
    End Sub

    ''' <summary>
    ''' The String overloads for Education, College, EndReasonID, RaceID and ProofTypeID all follow
    ''' this pattern: parse with a field label, then defer to the Integer overload's zero check.
    ''' </summary>
    Public Sub setEndReasonID(ByVal sEndReasonID As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        Me.setEndReasonID(GlobalMethods.ParseInteger(sEndReasonID, "EndReasonID", logMessage, Nothing, logs, logTemplate))
    End Sub

    Public Sub setRaceID(ByVal iRaceID As Integer)
        If iRaceID <> Nothing Then Me.RaceID = iRaceID
    End Sub

    Public Sub setRaceID(ByVal sRaceID As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        Me.setRaceID(GlobalMethods.ParseInteger(sRaceID, "RaceID", logMessage, Nothing, logs, logTemplate))
    End Sub

    ''' <summary>
    ''' This overload is declared before its Integer overload, but overload resolution picks the
    ''' target by argument type, so the call below reaches setProofTypeID(Integer).
    ''' </summary>
    Public Sub setProofTypeID(ByVal sProofTypeID As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        Me.setProofTypeID(GlobalMethods.ParseInteger(sProofTypeID, "ProofTypeID", logMessage, Nothing, logs, logTemplate))
    End Sub

    Public Sub setProofTypeID(ByVal iProofTypeID As Integer)
        If iProofTypeID <> Nothing Then Me.ProofTypeID = iProofTypeID
    End Sub

    Public Sub setBirthplace(ByVal sBirthplace As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sBirthplace) Then Me.Birthplace = ValidatorUtilities.checkStringForLengthError(sBirthplace, "Birthplace", 150, logMessage, logs, logTemplate)
    End Sub

    Public Sub setCourtType(ByVal sCourtType As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sCourtType) Then Me.CourtType = ValidatorUtilities.checkStringForLengthError(sCourtType, "CourtType", 50, logMessage, logs, logTemplate)
    End Sub

    Public Sub setPrevMarriageLocation(ByVal sPrevMarriageLocation As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sPrevMarriageLocation) Then Me.PrevMarriageLocation = ValidatorUtilities.checkStringForLengthError(sPrevMarriageLocation, "PrevMarriageLocation", 150, logMessage, logs, logTemplate)
    End Sub

    Public Sub setResidenceCounty(ByVal sCounty As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' The label passed here, "ResCounty", differs from the field name. The same holds for
        ' "ApproxEndDate" and for the spaced labels used by the birth, email, telephone and
        ' partner setters.
        If Not String.IsNullOrEmpty(sCounty) Then Me.ResidenceCounty = ValidatorUtilities.checkStringForLengthError(sCounty, "ResCounty", 100, logMessage, logs, logTemplate)
    End Sub

    Public Sub setProofDescription(ByVal sProofDescription As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sProofDescription) Then Me.ProofDescription = ValidatorUtilities.checkStringForLengthError(sProofDescription, "ProofDescription", 250, logMessage, logs, logTemplate)
    End Sub

    Public Sub setBirthName(ByVal sBirthName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sBirthName) Then Me.BirthName = ValidatorUtilities.checkStringForLengthError(sBirthName, "BirthName", 50, logMessage, logs, logTemplate)
    End Sub

    'set for either alt first names.
    Public Sub setAltFirstName(ByVal sAltFirstName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Alternate names have their own fields and limits, 250 for the first name and 150 for the
        ' middle and last names, matching the primary names.
        If Not String.IsNullOrEmpty(sAltFirstName) Then Me.AltFirstName = ValidatorUtilities.checkStringForLengthError(sAltFirstName, "AltFirstName", 250, logMessage, logs, logTemplate)
    End Sub

    'set for either AltMiddleName
    Public Sub setAltMiddleName(ByVal sAltMiddleName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sAltMiddleName) Then Me.AltMiddleName = ValidatorUtilities.checkStringForLengthError(sAltMiddleName, "AltMiddleName", 150, logMessage, logs, logTemplate)
    End Sub

    'set for either AltLastName
    Public Sub setAltLastName(ByVal sAltLastName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sAltLastName) Then Me.AltLastName = ValidatorUtilities.checkStringForLengthError(sAltLastName, "AltLastName", 150, logMessage, logs, logTemplate)
    End Sub

    ''' <summary>
    ''' This is the only flag setter with no log and no extra parameters; False is stored silently,
    ''' unlike in the flag setters further down.
    ''' </summary>
    Public Sub setHasFelonyConviction(ByVal bHasFelonyConviction As Boolean)
        Me.HasFelonyConviction = bHasFelonyConviction
    End Sub

    Public Sub setFelonyLocation(ByVal sFelonyLocation As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sFelonyLocation) Then Me.FelonyLocation = ValidatorUtilities.checkStringForLengthError(sFelonyLocation, "FelonyLocation", 250, logMessage, logs, logTemplate)
    End Sub

    Public Sub setApproximateEndDate(ByVal sApproximateEndDate As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' The approximate end date stays a free-text string capped at 50, separate from the parsed
        ' DateEnded; neither setter reads the other's field.
        If Not String.IsNullOrEmpty(sApproximateEndDate) Then Me.ApproximateEndDate = ValidatorUtilities.checkStringForLengthError(sApproximateEndDate, "ApproxEndDate", 50, logMessage, logs, logTemplate)
    End Sub
    Public Sub setSuffix(ByVal sSuffix As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sSuffix) Then Me.Suffix = ValidatorUtilities.checkStringForLengthError(sSuffix, "Suffix", 25, logMessage, logs, logTemplate)
    End Sub

    ''' <summary>
    ''' A False argument is still stored, after a log entry is added; True adds nothing. logTemplate
    ''' must not be Nothing when b is False, since its ConversionSection is read, and logs must be
    ''' an existing list.
    ''' </summary>
    Public Sub setIsFirstMarriage(ByVal b As Boolean, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If b = False Then
            Dim newLog As New ConversionLog
            ' The entry carries no document ID or values. Only the comment text, the section taken
            ' from the template and the type identify it.
            newLog.DocID = 0
            newLog.NewValue = String.Empty
            newLog.OriginalValue = String.Empty
            newLog.Exception = String.Empty
            newLog.InnerException = String.Empty
            newLog.Comment = "No value for isFirstMarriage"
            newLog.ConversionSection = logTemplate.ConversionSection
            ' This is the enum member name with underscores turned into spaces, so Invalid_Entry
            ' becomes "Invalid Entry".
            newLog.Type = GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " ")
            logs.Add(newLog)
        End If
        ' The assignment comes after the If block, so the flag is updated whether or not an entry
        ' was written.
        isFirstMarriage = b
    End Sub
    ''' <summary>
    ''' Same pattern as setIsFirstMarriage, differing only in the comment text and the field set;
    ''' the five setters below repeat it as well.
    ''' </summary>
    Public Sub setOtherNotMarried(ByVal b As Boolean, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If b = False Then
            Dim newLog As New ConversionLog
            newLog.DocID = 0
            newLog.NewValue = String.Empty
            newLog.OriginalValue = String.Empty
            newLog.Exception = String.Empty
            newLog.InnerException = String.Empty
            newLog.Comment = "No value for OtherNotMarried"
            newLog.ConversionSection = logTemplate.ConversionSection
            newLog.Type = GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " ")
            logs.Add(newLog)
        End If
        otherNotMarried = b
    End Sub
    Public Sub setVoluntaryContribution(ByVal b As Boolean, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If b = False Then
            Dim newLog As New ConversionLog
            newLog.DocID = 0
            newLog.NewValue = String.Empty
            newLog.OriginalValue = String.Empty
            newLog.Exception = String.Empty
            newLog.InnerException = String.Empty
            newLog.Comment = "No value for VoluntaryContribution"
            newLog.ConversionSection = logTemplate.ConversionSection
            newLog.Type = GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " ")
            logs.Add(newLog)
        End If
        voluntaryContribution = b
    End Sub
    Public Sub setEitherMarried(ByVal b As Boolean, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If b = False Then
            Dim newLog As New ConversionLog
            newLog.DocID = 0
            newLog.NewValue = String.Empty
            newLog.OriginalValue = String.Empty
            newLog.Exception = String.Empty
            newLog.InnerException = String.Empty
            newLog.Comment = "No value for EitherMarried"
            newLog.ConversionSection = logTemplate.ConversionSection
            newLog.Type = GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " ")
            logs.Add(newLog)
        End If
        eitherMarried = b
    End Sub
    Public Sub setRelatedToApplicant(ByVal b As Boolean, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If b = False Then
            Dim newLog As New ConversionLog
            newLog.DocID = 0
            newLog.NewValue = String.Empty
            newLog.OriginalValue = String.Empty
            newLog.Exception = String.Empty
            newLog.InnerException = String.Empty
            newLog.Comment = "No value for RelatedToApplicant"
            newLog.ConversionSection = logTemplate.ConversionSection
            newLog.Type = GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " ")
            logs.Add(newLog)
        End If
        relatedToApplicant = b
    End Sub
    Public Sub setDelinquentSupport(ByVal b As Boolean, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If b = False Then
            Dim newLog As New ConversionLog
            newLog.DocID = 0
            newLog.NewValue = String.Empty
            newLog.OriginalValue = String.Empty
            newLog.Exception = String.Empty
            newLog.InnerException = String.Empty
            newLog.Comment = "No value for DelinquentSupport"
            newLog.ConversionSection = logTemplate.ConversionSection
            newLog.Type = GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " ")
            logs.Add(newLog)
        End If
        delinquentSupport = b
    End Sub
    ''' <summary>
    ''' Each of the seven logging flag setters builds its own ConversionLog, so a change to the
    ''' entry format has to be made in all seven copies.
    ''' </summary>
    Public Sub setDivorcedLast30(ByVal b As Boolean, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If b = False Then
            Dim newLog As New ConversionLog
            newLog.DocID = 0
            newLog.NewValue = String.Empty
            newLog.OriginalValue = String.Empty
            newLog.Exception = String.Empty
            newLog.InnerException = String.Empty
            newLog.Comment = "No value for DivorcedLast30"
            newLog.ConversionSection = logTemplate.ConversionSection
            newLog.Type = GlobalMethods.EventType.Invalid_Entry.ToString.Replace("_", " ")
            logs.Add(newLog)
        End If
        divorcedLast30 = b
    End Sub

    Public Sub setBirthCounty(ByVal county As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' birthCounty is separate from ResidenceCounty and from Birthplace; each one has its own
        ' setter and limit.
        If Not String.IsNullOrEmpty(county) Then Me.birthCounty = ValidatorUtilities.checkStringForLengthError(county, "Birth County", 150, logMessage, logs, logTemplate)
    End Sub

    Public Sub setBirthCity(ByVal city As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(city) Then Me.birthCity = ValidatorUtilities.checkStringForLengthError(city, "Birth City", 150, logMessage, logs, logTemplate)
    End Sub

    Public Sub setEmailAddress(ByVal email As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Only the length is checked, against 100; nothing here tests the address format.
        If Not String.IsNullOrEmpty(email) Then Me.emailAddress = ValidatorUtilities.checkStringForLengthError(email, "Email Address", 100, logMessage, logs, logTemplate)
    End Sub

    Public Sub setTelephoneNumber(ByVal phone As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' At 20 characters this is one of the tightest limits here, so a phone number that carries
        ' formatting or an extension may fail the check.
        If Not String.IsNullOrEmpty(phone) Then Me.telephone = ValidatorUtilities.checkStringForLengthError(phone, "Telephone Number", 20, logMessage, logs, logTemplate)
    End Sub

    Public Sub setPreviousPartner(ByVal partner As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' previousPartner starts as String.Empty and keeps that value when input is blank, so
        ' Validate passes an empty string, not Nothing.
        If Not String.IsNullOrEmpty(partner) Then Me.previousPartner = ValidatorUtilities.checkStringForLengthError(partner, "Previous Partner", 250, logMessage, logs, logTemplate)
    End Sub

    Public Sub setGender(ByVal num As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(num) Then
        End If
    End Sub

    Public Sub setClassification(ByVal num As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(num) Then
        End If
    End Sub

    Public Sub setProofAge(ByVal num As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(num) Then
        End If
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Builds a fresh MarriageParty on every call from the current fields. It reads the fields but
    ''' never changes them, so two calls give two objects with equal values, and setters called in
    ''' between affect only the later object.
    ''' </summary>
    Public Function Validate() As MarriageParty
        ' Only LicenseID is checked. Every other field may still hold its default, such as an
        ' empty FirstName or a zero PartyType.
        If Me.LicenseID = Nothing Then Throw New NullReferenceException("The LicenseID cannot be null")

        ' From here on, MarriageParty names this local, not the type, because the local shadows
        ' the type name inside this method.
        Dim MarriageParty As New MarriageParty

        MarriageParty.LicenseID = Me.LicenseID
        MarriageParty.Type = Me.PartyType
        MarriageParty.FirstName = Me.FirstName
        MarriageParty.MiddleName = Me.MiddleName
        MarriageParty.LastName = Me.LastName
        MarriageParty.MaidenName = Me.MaidenName
        MarriageParty.SSN = Me.SSN
        MarriageParty.Street = Me.Street
        MarriageParty.City = Me.City
        MarriageParty.State = Me.State
        MarriageParty.Zip = Me.Zip
        ' POB holds the state ID set through the connection overload of setPOB, POBText the text
        ' set through the Boolean overload.
        MarriageParty.POB = Me.POB
        MarriageParty.POBText = Me.POBText
        MarriageParty.DOB = Me.DOB
        ' The domain property is spelled MarrigeCount; this is where MarriageCount reaches it.
        MarriageParty.MarrigeCount = Me.MarriageCount
        MarriageParty.DateEnded = Me.DateEnded
        MarriageParty.Education = Me.Education
        MarriageParty.College = Me.College
        MarriageParty.EndReasonID = Me.EndReasonID
        MarriageParty.RaceID = Me.RaceID
        MarriageParty.ProofTypeID = Me.ProofTypeID
        MarriageParty.BirthPlace = Me.Birthplace
        MarriageParty.CourtType = Me.CourtType
        MarriageParty.PreviousMarriageLocation = Me.PrevMarriageLocation
        MarriageParty.ResidenceCounty = Me.ResidenceCounty
        MarriageParty.ProofDescription = Me.ProofDescription
        MarriageParty.BirthName = Me.BirthName
        MarriageParty.AltFirstName = Me.AltFirstName
        MarriageParty.AltMiddleName = Me.AltMiddleName
        MarriageParty.AltLastName = Me.AltLastName
        MarriageParty.HasFelonyConviction = Me.HasFelonyConviction
        MarriageParty.FelonyLocation = Me.FelonyLocation
        MarriageParty.ApproximateEndDate = Me.ApproximateEndDate
        ' isFirstMarriage reaches the domain object as True unless setIsFirstMarriage was given
        ' False.
        MarriageParty.IsFirstMarriage = Me.isFirstMarriage
        MarriageParty.PreviousPartner = Me.previousPartner
        MarriageParty.Classification = Me.classification
        MarriageParty.Gender = Me.gender
        MarriageParty.ProofAge = Me.proofAge
        MarriageParty.RelatedToApplicant = Me.relatedToApplicant
        MarriageParty.DelinquentSupport = Me.delinquentSupport
        MarriageParty.DivorcedLast30 = Me.divorcedLast30
        MarriageParty.EmailAddress = Me.emailAddress
        MarriageParty.Telephone = Me.telephone
        MarriageParty.BirthCounty = Me.birthCounty
        MarriageParty.BirthCity = Me.birthCity
        MarriageParty.EitherMarried = Me.eitherMarried
        MarriageParty.OtherNotMarried = Me.otherNotMarried
        MarriageParty.VoluntaryContribution = Me.voluntaryContribution
        MarriageParty.Suffix = Me.Suffix

        Return MarriageParty
    End Function
    ''' <summary>
    ''' Values start at 1, so 0, which is VB's Nothing for this enum, marks an unset party type in
    ''' setType. PartyType stores the number, not the name.
    ''' </summary>
    Public Enum Type
        Groom = 1
        Bride = 2
    End Enum


End Class
