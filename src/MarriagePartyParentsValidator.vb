' Collects the fields of one parent of a marriage party through separate setter calls and turns
' them into a MarriagePartyParent in Validate. Text setters skip null or empty input. Other input
' goes through ValidatorUtilities.checkStringForLengthError, which cleans it and then either
' truncates it with a log entry or throws when it is over the column limit. Place of birth and
' state are cleaned and then looked up as numeric IDs on the supplied database connection. Call
' setPartyID with a nonzero value before Validate, because Validate refuses a zero party ID.
Imports ConversionStorage.Domain

Public Class MarriagePartyParentsValidator

#Region "Fields"
    ''' <summary>
    ''' Every field starts at zero or an empty string, and Validate copies these defaults unchanged
    ''' for any setter that was not called or got empty input.
    ''' </summary>
    Dim ParentID As Integer = 0
    Dim PartyID As Integer = 0
    Dim partyParentType As Integer = 0
    Dim FirstName As String = ""
    Dim MiddleName As String = ""
    Dim LastName As String = ""
    Dim FullName As String = ""
    Dim MaidenName As String = ""
    Dim POB As Integer = 0
    Dim POBText As String = String.Empty
    Dim Location As String = ""
    Dim Address As String = ""
    Dim City As String = ""
    Dim State As Integer = 0
    Dim Zip As String = ""
#End Region

    Enum Type
        'This number correspond to the TypeID in the table MarriagePartyParents
        Mother = 2
        Father = 1
        Guardian = 3
    End Enum

    Sub setPartyID(ByVal iPartyID As Integer)
        ' For an Integer, comparing with Nothing compares with zero, so a PartyID of 0 throws
        ' ArgumentNullException instead of being stored.
        If iPartyID = Nothing Then
            Throw New ArgumentNullException
        Else
            PartyID = iPartyID
        End If
    End Sub

    Sub setType(ByVal typeValue As Type)
        ' Nothing converts to 0 for this enum, and no member has that value, so only a cast such
        ' as CType(0, Type) reaches the throw.
        If typeValue = Nothing Then
            Throw New ArgumentNullException
        Else
            partyParentType = CInt(typeValue)
        End If
    End Sub

    Sub setFirstName(ByVal sFirstName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Null or empty input leaves FirstName at its previous value. A cleaned value over 50
        ' characters is truncated and logged when logMessage is true and logs and logTemplate are
        ' set, and throws otherwise.
        If Not String.IsNullOrEmpty(sFirstName) Then FirstName = ValidatorUtilities.checkStringForLengthError(sFirstName, "ParentFirstName", 50, logMessage, logs, logTemplate)
    End Sub

    Sub setMiddleName(ByVal sMiddleName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sMiddleName) Then MiddleName = ValidatorUtilities.checkStringForLengthError(sMiddleName, "ParentMiddeName", 50, logMessage, logs, logTemplate)
    End Sub

    Sub setLastName(ByVal sLastName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sLastName) Then LastName = ValidatorUtilities.checkStringForLengthError(sLastName, "ParentLastName", 50, logMessage, logs, logTemplate)
    End Sub

    Sub setFullName(ByVal sFullName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Full name allows only 20 characters, fewer than the 50 allowed for each name part, so
        ' with logging on a 25-character full name is cut to its first 20.
        If Not String.IsNullOrEmpty(sFullName) Then FullName = ValidatorUtilities.checkStringForLengthError(sFullName, "ParentFullName", 20, logMessage, logs, logTemplate)
    End Sub

    Sub setMaidenName(ByVal sMaidenName As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sMaidenName) Then MaidenName = ValidatorUtilities.checkStringForLengthError(sMaidenName, "ParentMaidenName", 20, logMessage, logs, logTemplate)
    End Sub

    Sub setPOB(ByVal sPOB As String, ByVal con As SqlClient.SqlConnection, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Unlike setState, this setter has no empty check: the input is always cleaned and looked
        ' up, and POB takes whatever ID GetStateID returns.
        POB = GlobalMethods.GetStateID(con, Cleaner.cleanText(sPOB, logs, logTemplate))
    End Sub

    Sub setLocation(ByVal sLocation As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sLocation) Then Location = ValidatorUtilities.checkStringForLengthError(sLocation, "ParentLocation", 50, logMessage, logs, logTemplate)
    End Sub

    Sub setAddress(ByVal sAddress As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sAddress) Then Address = ValidatorUtilities.checkStringForLengthError(sAddress, "ParentAddress", 150, logMessage, logs, logTemplate)
    End Sub

    Sub setCity(ByVal sCity As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sCity) Then City = ValidatorUtilities.checkStringForLengthError(sCity, "ParentCity", 50, logMessage, logs, logTemplate)
    End Sub

    Sub setState(ByVal sState As String, ByVal con As SqlClient.SqlConnection, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sState) Then State = GlobalMethods.GetStateID(con, Cleaner.cleanText(sState, logs, logTemplate))
    End Sub

    Sub setZip(ByVal sZip As String, ByVal logMessage As Boolean, ByRef logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        If Not String.IsNullOrEmpty(sZip) Then Zip = ValidatorUtilities.checkStringForLengthError(sZip, "ParentZip", 20, logMessage, logs, logTemplate)
    End Sub

    Function Validate() As MarriagePartyParent
        ' The same Nothing-means-zero comparison applies here, so an instance whose setPartyID was
        ' never called still has PartyID 0 and fails with NullReferenceException.
        If PartyID = Nothing Then
            Throw New NullReferenceException("The PartyID cannot be null")
        Else
            Return New MarriagePartyParent With {
                .PartyID = PartyID,
                .Type = partyParentType,
                .FirstName = FirstName,
                .MiddleName = MiddleName,
                .LastName = LastName,
                .FullName = FullName,
                .MaidenName = MaidenName,
                .POB = POB,
                .Location = Location,
                .Address = Address,
                .City = City,
                .State = State,
                .Zip = Zip}
        End If
    End Function

End Class
