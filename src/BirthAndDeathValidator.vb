' Collects the fields of one birth or death record through setters and turns them into a
' BirthAndDeath with Validate. Each string setter passes its value through
' ValidatorUtilities.checkStringForLengthError with a column label and a maximum length, and keeps
' whatever value that call returns. Each date setter passes its value through
' GlobalMethods.ParseDateTime. Both helpers receive the caller's log list and template, so
' problems are written to that list rather than thrown. Calling a setter again replaces the
' earlier value. setDocID must be given a nonzero value before Validate, and any field never set
' stays an empty string or a Nothing date.
Imports ConversionStorage
Imports ConversionStorage.DAO
Imports ConversionStorage.Domain

''' <summary>
''' Validator for the Birth and Death Records
''' </summary>
''' <remarks></remarks>
Public Class BirthAndDeathValidator
    ''' <summary>
    ''' Zero means the ID has not been set; Validate refuses to build a record while it is still
    ''' zero.
    ''' </summary>
    Private iDocID As Integer = 0
    Private sMotherName As String = String.Empty
    Private sFatherName As String = String.Empty
    Private gender As String = String.Empty
    Private socSecNum As String = String.Empty
    ''' <summary>
    ''' Both dates stay Nothing until their setter runs, and they then hold whatever ParseDateTime
    ''' returns.
    ''' </summary>
    Private birthDate As Nullable(Of Date) = Nothing
    Private deathDate As Nullable(Of Date) = Nothing
    Private cityOfBirth As String = String.Empty
    Private countyOfBirth As String = String.Empty
    Private recordType As String = String.Empty
    Private sFirstName As String = String.Empty
    Private sMiddleName As String = String.Empty
    Private sLastName As String = String.Empty
    Private sCemetery As String = String.Empty
    Private sInformant As String = String.Empty
    Private sPlaceOfDeath As String = String.Empty
    Private sPlot As String = String.Empty

    Public Sub setDocID(ByVal doc As Integer)
        iDocID = doc
    End Sub
    Public Sub setMotherName(ByVal motherName As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        sMotherName = ValidatorUtilities.checkStringForLengthError(motherName, "MotherName", 100, logMessage, logs, logTemplate)
    End Sub
    Public Sub setFatherName(ByVal fatherName As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        sFatherName = ValidatorUtilities.checkStringForLengthError(fatherName, "FatherName", 100, logMessage, logs, logTemplate)
    End Sub
    Public Sub setGender(ByVal inputGender As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        Dim stringToUse As String = inputGender
        ' Only the exact uppercase codes are expanded. "F" becomes "female" and "M" becomes
        ' "male", while "f", "Male" or any other text passes through unchanged.
        Select Case (inputGender)
            Case "M"
                stringToUse = "male"
            Case "F"
                stringToUse = "female"
        End Select

        ' Both expansions, "female" at 6 characters and "male" at 4, fit the 7-character limit, so
        ' only raw values longer than 7 characters reach the length check's error path.
        gender = ValidatorUtilities.checkStringForLengthError(stringToUse, "Gender", 7, logMessage, logs, logTemplate)
    End Sub

    Public Sub setSSN(ByVal ssn As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Dashes are removed before the length check, so "123-45-6789" is stored as "123456789"
        ' and checked as 9 characters. ssn must not be Nothing, because Replace is called on it
        ' directly.
        ssn = ssn.Replace("-", "")
        socSecNum = ValidatorUtilities.checkStringForLengthError(ssn, "SSN", 50, logMessage, logs, logTemplate)
    End Sub

    Public Sub setBirthDate(ByVal inputBirthDate As String, ByVal sDateFormat As String, ByVal defaultDate As Date?, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' The label "Birth Date", True, the caller's default date, the logs and the template all
        ' go to ParseDateTime, and its result, which may be Nothing, is stored as given.
        birthDate = GlobalMethods.ParseDateTime(inputBirthDate, sDateFormat, "Birth Date", True, defaultDate, logs, logTemplate)
    End Sub
    Public Sub setDeathDate(ByVal inputDeathDate As String, ByVal sDateFormat As String, ByVal defaultDate As Date?, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' This follows the same path as setBirthDate with the label "Death Date", so the two dates
        ' may be parsed with different format strings.
        deathDate = GlobalMethods.ParseDateTime(inputDeathDate, sDateFormat, "Death Date", True, defaultDate, logs, logTemplate)
    End Sub

    Public Sub setCity(ByVal cty As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' The value is labelled "City" for logging but is kept in the birth-city field, which
        ' Validate copies to BirthAndDeath.City.
        cityOfBirth = ValidatorUtilities.checkStringForLengthError(cty, "City", 50, logMessage, logs, logTemplate)
    End Sub

    Public Sub setCounty(ByVal cnty As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        countyOfBirth = ValidatorUtilities.checkStringForLengthError(cnty, "County", 50, logMessage, logs, logTemplate)
    End Sub
    Public Sub setRecordType(ByVal typ As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Record types are limited to 10 characters and logged under the label "RecType".
        recordType = ValidatorUtilities.checkStringForLengthError(typ, "RecType", 10, logMessage, logs, logTemplate)
    End Sub

    Public Sub setInformant(ByVal informant As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        sInformant = ValidatorUtilities.checkStringForLengthError(informant, "Informant", 125, logMessage, logs, logTemplate)
    End Sub

    Public Sub setCemetery(ByVal cemetery As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        sCemetery = ValidatorUtilities.checkStringForLengthError(cemetery, "Cemetery", 100, logMessage, logs, logTemplate)
    End Sub

    Public Sub setPlaceOfDeath(ByVal PlaceOfDeath As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        sPlaceOfDeath = ValidatorUtilities.checkStringForLengthError(PlaceOfDeath, "PlaceOfDeath", 200, logMessage, logs, logTemplate)
    End Sub
    Public Sub setPlot(ByVal Plot As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        sPlot = ValidatorUtilities.checkStringForLengthError(Plot, "Plot", 200, logMessage, logs, logTemplate)
    End Sub

    Public Sub setFirstName(ByVal FirstName As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        sFirstName = ValidatorUtilities.checkStringForLengthError(FirstName, "FirstName", 50, logMessage, logs, logTemplate)
    End Sub

    Public Sub setMiddleName(ByVal MiddleName As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        sMiddleName = ValidatorUtilities.checkStringForLengthError(MiddleName, "MiddleName", 50, logMessage, logs, logTemplate)
    End Sub

    Public Sub setLastName(ByVal LastName As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        sLastName = ValidatorUtilities.checkStringForLengthError(LastName, "LastName", 50, logMessage, logs, logTemplate)
    End Sub

    ''' <summary>
    ''' Throws ArgumentException when no nonzero DocID has been set. Otherwise it builds a new
    ''' BirthAndDeath from the current field values on each call, without checking the other fields
    ''' again. Fields map across under different names, such as the mother's name to Mother and the
    ''' SSN to SSN.
    ''' </summary>
    Public Function Validate() As BirthAndDeath
        If (iDocID = 0) Then
            Throw New ArgumentException("DocID needs to be set to a value")
        Else
            Return New BirthAndDeath() With {.BirthDate = birthDate, .Cemetery = sCemetery, .City = cityOfBirth, .County = countyOfBirth, .DeathDate = deathDate, .DocID = iDocID, .Father = sFatherName, .FirstName = sFirstName, _
                                             .Gender = gender, .Informant = sInformant, .LastName = sLastName, .MiddleName = sMiddleName, .Mother = sMotherName, .PlaceOfDeath = sPlaceOfDeath, .Plot = sPlot, .RecordType = recordType, .SSN = socSecNum}
        End If
    End Function
End Class
