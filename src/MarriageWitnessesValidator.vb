' Gathers the details of one marriage witness or officiant through setter calls and returns a
' MarriageWitness from Validate, or Nothing when the record has no identifying text. Text setters
' ignore null or empty input and pass anything else through
' ValidatorUtilities.checkStringForLengthError for cleaning and a length check. State is cleaned
' and mapped to an ID through GlobalMethods.GetStateID on the given connection. setLicenseID must
' receive a nonzero value before Validate is called, and setWitnessType rejects the None member.
Imports ConversionStorage.Domain

Public Class MarriageWitnessesValidator

#Region "Fields"
    Dim WitnessID As Integer? = Nothing
    Dim LicenseID As Integer = 0
    Dim Name As String = ""
    Dim FirstName As String = ""
    Dim LastName As String = ""
    ''' <summary>
    ''' WitnessType stays at None until setWitnessType succeeds, so a witness built without that
    ''' call carries Type None.
    ''' </summary>
    Dim WitnessType As Type = Type.None
    Dim Title As String = ""
    Dim County As String = ""
    Dim Street As String = ""
    Dim City As String = ""
    Dim State As Integer = 0
    Dim Zip As String = ""
    Dim Credentials As String = ""
    Dim TelephoneNumber As String = ""
#End Region

    Enum Type
        ''' <summary>
        ''' None is the unset marker: setWitnessType refuses it and the field defaults to it.
        ''' </summary>
        None = 0
        Witness = 1
        Bride = 2
        [Default] = 3
        Officient = 4
    End Enum

    Sub setLicenseID(ByVal iLicenseID As Integer)
        ' Comparing an Integer with Nothing compares it with 0, so a license ID of 0 throws
        ' ArgumentNullException.
        If iLicenseID = Nothing Then
            Throw New ArgumentNullException
        Else
            LicenseID = iLicenseID
        End If
    End Sub

    Sub setWitnessType(ByVal typeValue As Type)
        If typeValue = Type.None Then
            Throw New ArgumentNullException
        Else
            WitnessType = typeValue
        End If
    End Sub

    Sub setFirstName(ByVal sFirstName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sFirstName) Then FirstName = ValidatorUtilities.checkStringForLengthError(sFirstName, "WitnessFirstName", 100, logMessage, logs, logTemplate)
    End Sub

    Sub setLastName(ByVal sLastName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sLastName) Then LastName = ValidatorUtilities.checkStringForLengthError(sLastName, "WitnessLastName", 100, logMessage, logs, logTemplate)
    End Sub

    Sub setFullName(ByVal sName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' This setter fills the Name field and logs under the field name WitnessName; there is no
        ' FullName field.
        If Not String.IsNullOrEmpty(sName) Then Name = ValidatorUtilities.checkStringForLengthError(sName, "WitnessName", 100, logMessage, logs, logTemplate)
    End Sub

    Sub setCounty(ByVal sCounty As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' County is limited to 50 characters, while first name, last name, name, title, street and
        ' city allow 100 and the ZIP code 20.
        If Not String.IsNullOrEmpty(sCounty) Then County = ValidatorUtilities.checkStringForLengthError(sCounty, "WitnessCounty", 50, logMessage, logs, logTemplate)
    End Sub

    Sub setTitle(ByVal sTitle As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sTitle) Then Title = ValidatorUtilities.checkStringForLengthError(sTitle, "WitnessTitle", 100, logMessage, logs, logTemplate)
    End Sub

    Sub setStreet(ByVal sStreet As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sStreet) Then Street = ValidatorUtilities.checkStringForLengthError(sStreet, "WitnessStreet", 100, logMessage, logs, logTemplate)
    End Sub

    Sub setCity(ByVal sCity As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sCity) Then City = ValidatorUtilities.checkStringForLengthError(sCity, "WitnessCity", 100, logMessage, logs, logTemplate)
    End Sub

    Sub setState(ByVal sState As String, ByVal con As SqlClient.SqlConnection, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sState) Then State = GlobalMethods.GetStateID(con, Cleaner.cleanText(sState, logs, logTemplate))
    End Sub

    Sub setZip(ByVal sZip As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sZip) Then Zip = ValidatorUtilities.checkStringForLengthError(sZip, "WitnessZip", 20, logMessage, logs, logTemplate)
    End Sub

    Function Validate() As MarriageWitness
        ' LicenseID can only be 0 here if setLicenseID was never called, since that setter rejects
        ' 0.
        If LicenseID = Nothing Then
            Throw New NullReferenceException("The LicenseID cannot be null")
        Else
            ' A witness is returned only when at least one of Name, FirstName, LastName or Title
            ' is non-empty. For example, a record with only County and Zip set falls through and
            ' Validate returns Nothing, so callers must handle a missing result. Or evaluates all
            ' four tests, which is harmless because none has side effects.
            If Not String.IsNullOrEmpty(Name) Or
                Not String.IsNullOrEmpty(FirstName) Or
                Not String.IsNullOrEmpty(LastName) Or
                Not String.IsNullOrEmpty(Title) Then
                Return New MarriageWitness With {
                    .LicenseID = LicenseID,
                    .Type = WitnessType,
                    .FirstName = FirstName,
                    .LastName = LastName,
                    .Name = Name,
                    .CredentialsRecorded = Credentials,
                    .Street = Street,
                    .City = City,
                    .State = State,
                    .Zip = Zip,
                    .Title = Title,
                    .County = County,
                    .TelephoneNumber = TelephoneNumber
                }
            End If
        End If

        Return Nothing
    End Function

End Class
