' Converts one marriage-license source row, read through ODBC, into validated party, parent and
' witness records, which are stored through the ConversionStorage data controllers. The bride and
' groom routines fill a MarriagePartiesValidator column by column and store the party. They then
' build father and mother records whose party ID is read back from the MarriageParties table after
' that store. Every routine takes the caller's logs list; on an exception it appends one
' Parties-section entry instead of rethrowing. ProcessMarriagePartiesFromDBTable instead queries
' rows for a document, hands each row to ProcessMarriageParties and ProcessMarriagePartiesParents,
' and finally persists and empties logs.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports ConversionTableWrappers
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain


Partial Module modMain

#Region "Party"

#Region "Marriage Parties"
    ''' <summary>
    ''' Builds and stores the bride (party one) for licenseId, then her father and mother. Log
    ''' entries go only into the caller's logs list, which this method never persists, so the caller
    ''' must store them.
    ''' </summary>
    Public Sub processBridePartyOneData(ByVal dr As System.Data.Odbc.OdbcDataReader,
                               ByVal conDest As SqlClient.SqlConnection,
                               ByVal iDocID As Integer,
                               ByVal docNumToLog As String,
                               ByVal logTemplate As ConversionStorage.Domain.ConversionLog,
                               ByVal logs As System.Collections.Generic.List(Of ConversionStorage.Domain.ConversionLog),
                               ByVal licenseId As Integer?)
        ' Both lists only ever hold this row's records; they exist because the store methods take
        ' lists.
        Dim marParties As New System.Collections.Generic.List(Of ConversionStorage.Domain.MarriageParty)
        Dim marPartyParents As New System.Collections.Generic.List(Of ConversionStorage.Domain.MarriagePartyParent)
        Try
            Dim mp As New MarriagePartiesValidator
            mp.setLicenseID(licenseId)
            mp.setType(MarriagePartiesValidator.Type.Bride)
            ' Each text setter receives the raw column value, True, and the shared logs list with
            ' the caller's template. The bride's name columns come from ColumnConstantsMarriage,
            ' while suffix, alternate names and several later fields use unqualified
            ' marriageParty* columns.
            mp.setFirstName(GetDataField(dr, ColumnConstantsMarriage.brideFirstNameField), True, logs, logTemplate)
            mp.setMiddleName(GetDataField(dr, ColumnConstantsMarriage.brideMiddleNameField), True, logs, logTemplate)
            mp.setLastName(GetDataField(dr, ColumnConstantsMarriage.brideLastNameField), True, logs, logTemplate)
            mp.setSuffix(GetDataField(dr, marriagePartySuffixNameField), True, logs, logTemplate)
            mp.setAltFirstName(GetDataField(dr, marriagePartyAltFirstNameField), True, logs, logTemplate)
            mp.setAltMiddleName(GetDataField(dr, marriagePartyAltMiddleNameField), True, logs, logTemplate)
            mp.setAltLastName(GetDataField(dr, marriagePartyAltLastNameField), True, logs, logTemplate)
            mp.setSSN(GetDataField(dr, ColumnConstantsMarriage.brideSSNField), True, logs, logTemplate)
            mp.setBirthName(GetDataField(dr, marriagePartyBirthNameField), True, logs, logTemplate)
            mp.setMaidenName(GetDataField(dr, ColumnConstantsMarriage.brideMaidenNameField), True, logs, logTemplate)
            mp.setPOB(GetDataField(dr, marriagePartyPOBField), True, logs, logTemplate)
            mp.setBirthplace(GetDataField(dr, marriagePartyBirthplaceField), True, logs, logTemplate)
            mp.setStreet(GetDataField(dr, ColumnConstantsMarriage.brideStreetField), True, logs, logTemplate)
            mp.setCity(GetDataField(dr, ColumnConstantsMarriage.brideCityField), True, logs, logTemplate)
            ' setState is the only party setter that also receives the destination connection.
            mp.setState(GetDataField(dr, ColumnConstantsMarriage.brideStateField), conDest, True, logs, logTemplate)
            mp.setZip(GetDataField(dr, marriagePartyZipField), True, logs, logTemplate)
            mp.setResidenceCounty(GetDataField(dr, ColumnConstantsMarriage.brideResidenceCountyField), True, logs, logTemplate)
            mp.setPrevMarriageLocation(GetDataField(dr, marriagePartyPrevMarriageLocationField), True, logs, logTemplate)
            mp.setApproximateEndDate(GetDataField(dr, marriagePartyApproximateEndDateField), True, logs, logTemplate)
            mp.setFelonyLocation(GetDataField(dr, marriagePartyFelonyLocationField), True, logs, logTemplate)
            mp.setCourtType(GetDataField(dr, marriagePartyCourtTypeField), True, logs, logTemplate)
            mp.setProofDescription(GetDataField(dr, marriagePartyProofDescriptionField), True, logs, logTemplate)
            ' setDOB gets the raw value alone, with no flag, logs or template.
            mp.setDOB(GetDataField(dr, ColumnConstantsMarriage.brideDOBField))
            ' The end date is set only when the column holds a value; for DBNull the validator is
            ' left without one. The bride's value is converted with getDataFieldAsDateTime, unlike
            ' the groom's raw value.
            If Not IsDBNull(dr.Item(ColumnConstantsMarriage.brideDateEndedField)) Then
                mp.setDateEnded(getDataFieldAsDateTime(dr, ColumnConstantsMarriage.brideDateEndedField))
            End If
            ' The validated party is added as returned; no Nothing check is made here.
            Dim marParty As ConversionStorage.Domain.MarriageParty = mp.Validate()
            marParties.Add(marParty)

            ' The party is written before any parent is built. An exception after this point
            ' leaves the party stored without its parents, and only the catch entry records that.
            ConversionStorage.DataController.MarriageParty.StoreMarriageParties(marParties)


            ' Read only after StoreMarriageParties has returned; both parent rows below carry this
            ' value as their party ID.
            Dim marPartyID As Integer = GetNewRecordID(conDest, "MarriageParties")
            '' immediately insert father
            Dim mpp As New MarriagePartyParentsValidator
            mpp.setPartyID(marPartyID)
            mpp.setType(MarriagePartyParentsValidator.Type.Father)
            mpp.setFullName(GetDataField(dr, marriagePartyFatherFullNameField), True, logs, logTemplate)
            ' The parent birthplace setter takes the destination connection and logs but no True
            ' flag, a different signature from the party setters.
            mpp.setPOB(GetDataField(dr, marriagePartyFatherPOBField), conDest, logs, logTemplate)
            ' Father and mother each get a fresh validator, so no field set for one carries over
            ' to the other.
            Dim marPartyParent As ConversionStorage.Domain.MarriagePartyParent = mpp.Validate()
            marPartyParents.Add(marPartyParent)

            '' immediately insert mother
            Dim mpm As New MarriagePartyParentsValidator
            mpm.setPartyID(marPartyID)
            mpm.setType(MarriagePartyParentsValidator.Type.Mother)
            mpm.setFullName(GetDataField(dr, marriagePartyMotherFullNameField), True, logs, logTemplate)
            mpm.setPOB(GetDataField(dr, marriagePartyMotherPOBField), conDest, logs, logTemplate)
            Dim marPartyParent2 As ConversionStorage.Domain.MarriagePartyParent = mpm.Validate()
            marPartyParents.Add(marPartyParent2)

            ' The list holds father then mother, and both are written in a single store call.
            If marPartyParents.Any Then
                ConversionStorage.DataController.MarriagePartyParent.StoreMarriagePartyParents(marPartyParents)
            End If
        Catch ex As Exception
            ' Any failure anywhere in the Try ends up here. Only ex.Message is kept;
            ' InnerException is always written as empty and the value fields are blank.
            Dim errorLog As New ConversionStorage.Domain.ConversionLog
            errorLog.DocID = iDocID
            errorLog.DocNumber = docNumToLog
            errorLog.OriginalValue = String.Empty
            errorLog.NewValue = String.Empty
            errorLog.Exception = ex.Message
            errorLog.InnerException = String.Empty
            errorLog.Comment = "Exception occurred writing marriage bride/party one record"
            ' Logged under the Parties section with the Exception event type, regardless of which
            ' step failed.
            errorLog.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString
            errorLog.Type = GlobalMethods.EventType.Exception.ToString
            logs.Add(errorLog)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the bride routine, but for the groom (party two), reading marriageParty2*
    ''' columns. Like the bride routine, it leaves its log entries in the caller's list for the
    ''' caller to persist.
    ''' </summary>
    Public Sub processGroomPartyTwoData(ByVal dr As System.Data.Odbc.OdbcDataReader,
                                        ByVal conDest As SqlClient.SqlConnection,
                                        ByVal iDocID As Integer,
                                        ByVal docNumToLog As String,
                                        ByVal logTemplate As ConversionStorage.Domain.ConversionLog,
                                        ByVal logs As System.Collections.Generic.List(Of ConversionStorage.Domain.ConversionLog),
                                        ByVal licenseId As Integer?)
        Dim marParties As New System.Collections.Generic.List(Of ConversionStorage.Domain.MarriageParty)
        Dim marPartyParents As New System.Collections.Generic.List(Of ConversionStorage.Domain.MarriagePartyParent)
        Try
            Dim mp As New MarriagePartiesValidator
            mp.setLicenseID(licenseId)
            mp.setType(MarriagePartiesValidator.Type.Groom)
            mp.setFirstName(GetDataField(dr, marriageParty2FirstNameField), True, logs, logTemplate)
            mp.setMiddleName(GetDataField(dr, marriageParty2MiddleNameField), True, logs, logTemplate)
            mp.setLastName(GetDataField(dr, marriageParty2LastNameField), True, logs, logTemplate)
            mp.setSuffix(GetDataField(dr, marriageParty2SuffixNameField), True, logs, logTemplate)
            mp.setAltFirstName(GetDataField(dr, marriageParty2AltFirstNameField), True, logs, logTemplate)
            mp.setAltMiddleName(GetDataField(dr, marriageParty2AltMiddleNameField), True, logs, logTemplate)
            mp.setAltLastName(GetDataField(dr, marriageParty2AltLastNameField), True, logs, logTemplate)
            mp.setSSN(GetDataField(dr, marriageParty2SSNField), True, logs, logTemplate)
            mp.setBirthName(GetDataField(dr, marriageParty2BirthNameField), True, logs, logTemplate)
            mp.setMaidenName(GetDataField(dr, marriageParty2MaidenNameField), True, logs, logTemplate)
            ' POB and Birthplace are both filled from the same "GROOMBP" column, so the two fields
            ' always get the same source value.
            mp.setPOB(GetDataField(dr, "GROOMBP"), True, logs, logTemplate)
            mp.setBirthplace(GetDataField(dr, "GROOMBP"), True, logs, logTemplate)
            mp.setStreet(GetDataField(dr, marriageParty2StreetField), True, logs, logTemplate)
            mp.setCity(GetDataField(dr, marriageParty2CityField), True, logs, logTemplate)
            mp.setState(GetDataField(dr, marriageParty2StateField), conDest, True, logs, logTemplate)
            mp.setZip(GetDataField(dr, marriageParty2ZipField), True, logs, logTemplate)
            mp.setResidenceCounty(GetDataField(dr, marriageParty2ResidenceCountyField), True, logs, logTemplate)
            mp.setPrevMarriageLocation(GetDataField(dr, marriageParty2PrevMarriageLocationField), True, logs, logTemplate)
            mp.setApproximateEndDate(GetDataField(dr, marriageParty2ApproximateEndDateField), True, logs, logTemplate)
            mp.setFelonyLocation(GetDataField(dr, marriageParty2FelonyLocationField), True, logs, logTemplate)
            mp.setCourtType(GetDataField(dr, marriageParty2CourtTypeField), True, logs, logTemplate)
            mp.setProofDescription(GetDataField(dr, marriageParty2ProofDescriptionField), True, logs, logTemplate)
            mp.setDOB(GetDataField(dr, marriageParty2DOBField))
            ' dr(...) is the reader's default Item property, the same check the bride routine
            ' makes with dr.Item.
            If Not IsDBNull(dr(marriageParty2DateEndedField)) Then
                ' Unlike the bride routine, the raw field value is passed, not a value converted
                ' with getDataFieldAsDateTime.
                mp.setDateEnded(GetDataField(dr, marriageParty2DateEndedField))
            End If
            Dim marParty As ConversionStorage.Domain.MarriageParty = mp.Validate()
            marParties.Add(marParty)

            ' Stored before the ID lookup on the next line, in the same order the bride routine
            ' needs.
            ConversionStorage.DataController.MarriageParty.StoreMarriageParties(marParties)
            '' immediately insert father
            Dim marPartyID As Integer = GetNewRecordID(conDest, "MarriageParties")
            Dim mpp As New MarriagePartyParentsValidator
            mpp.setPartyID(marPartyID)
            mpp.setType(MarriagePartyParentsValidator.Type.Father)
            mpp.setFullName(GetDataField(dr, marriageParty2FatherFullNameField), True, logs, logTemplate)
            mpp.setPOB(GetDataField(dr, marriageParty2FatherPOBField), conDest, logs, logTemplate)
            Dim marPartyParent As ConversionStorage.Domain.MarriagePartyParent = mpp.Validate()
            marPartyParents.Add(marPartyParent)

            '' immediately insert mother
            Dim mpm As New MarriagePartyParentsValidator
            ' The mother shares marPartyID with the father, linking both to the groom just stored.
            mpm.setPartyID(marPartyID)
            mpm.setType(MarriagePartyParentsValidator.Type.Mother)
            mpm.setFullName(GetDataField(dr, marriageParty2MotherFullNameField), True, logs, logTemplate)
            mpm.setPOB(GetDataField(dr, marriageParty2MotherPOBField), conDest, logs, logTemplate)
            Dim marPartyParent2 As ConversionStorage.Domain.MarriagePartyParent = mpm.Validate()
            marPartyParents.Add(marPartyParent2)

            If marPartyParents.Any Then
                ConversionStorage.DataController.MarriagePartyParent.StoreMarriagePartyParents(marPartyParents)
            End If
        Catch ex As Exception
            ' Identical to the bride catch except for the comment text, which is the only thing
            ' telling the two failures apart in the log.
            Dim errorLog As New ConversionStorage.Domain.ConversionLog
            errorLog.DocID = iDocID
            errorLog.DocNumber = docNumToLog
            errorLog.OriginalValue = String.Empty
            errorLog.NewValue = String.Empty
            errorLog.Exception = ex.Message
            errorLog.InnerException = String.Empty
            errorLog.Comment = "Exception occurred writing marriage groom/party two record"
            errorLog.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString
            errorLog.Type = GlobalMethods.EventType.Exception.ToString
            logs.Add(errorLog)
        End Try
    End Sub

    ''' <summary>
    ''' Builds up to three entries for a license: two witnesses, then the officiant.
    ''' Each is validated separately and only non-Nothing results are kept.
    ''' </summary>
    Public Sub processWitnessData(ByVal dr As System.Data.Odbc.OdbcDataReader,
                                 ByVal conDest As SqlClient.SqlConnection,
                                 ByVal iDocID As Integer,
                                 ByVal docNumToLog As String,
                                 ByVal logTemplate As ConversionStorage.Domain.ConversionLog,
                                 ByVal logs As System.Collections.Generic.List(Of ConversionStorage.Domain.ConversionLog),
                                 ByVal licenseId As Integer?)
        ' The witness list is created inside the Try. An exception on any of the three people
        ' discards all of them, because the store call comes last.
        Try
            Dim marWitnesses As New System.Collections.Generic.List(Of ConversionStorage.Domain.MarriageWitness)

            ' The first witness uses marriageWitness1* columns; setState again is the only setter
            ' given conDest.
            Dim mw As New MarriageWitnessesValidator
            mw.setLicenseID(licenseId)
            mw.setWitnessType(MarriageWitnessesValidator.Type.Witness)
            mw.setFullName(GetDataField(dr, marriageWitness1NameField), True, logs, logTemplate)
            mw.setStreet(GetDataField(dr, marriageWitness1AddressField), True, logs, logTemplate)
            mw.setCity(GetDataField(dr, marriageWitness1CityField), True, logs, logTemplate)
            mw.setState(GetDataField(dr, marriageWitness1StateField), conDest, True, logs, logTemplate)
            mw.setZip(GetDataField(dr, marriageWitness1ZipField), True, logs, logTemplate)

            Dim marWitness As ConversionStorage.Domain.MarriageWitness = mw.Validate()

            If Not IsNothing(marWitness) Then
                marWitnesses.Add(marWitness)
            End If

            ' A new validator is created for each person, so values from the previous witness
            ' cannot leak into the next.
            mw = New MarriageWitnessesValidator
            mw.setLicenseID(licenseId)
            mw.setWitnessType(MarriageWitnessesValidator.Type.Witness)
            mw.setFullName(GetDataField(dr, marriageWitness2NameField), True, logs, logTemplate)
            mw.setStreet(GetDataField(dr, marriageWitness2AddressField), True, logs, logTemplate)
            mw.setCity(GetDataField(dr, marriageWitness2CityField), True, logs, logTemplate)
            mw.setState(GetDataField(dr, marriageWitness2StateField), conDest, True, logs, logTemplate)
            mw.setZip(GetDataField(dr, marriageWitness2ZipField), True, logs, logTemplate)

            marWitness = mw.Validate()

            If Not IsNothing(marWitness) Then
                marWitnesses.Add(marWitness)
            End If

            mw = New MarriageWitnessesValidator
            mw.setLicenseID(licenseId)
            ' The third entry uses the Officient type and is the only one that also sets a title.
            mw.setWitnessType(MarriageWitnessesValidator.Type.Officient)
            mw.setFullName(GetDataField(dr, marriageOfficientNameField), True, logs, logTemplate)
            mw.setStreet(GetDataField(dr, marriageOfficientAddressField), True, logs, logTemplate)
            mw.setCity(GetDataField(dr, marriageOfficientCityField), True, logs, logTemplate)
            mw.setState(GetDataField(dr, marriageOfficientStateField), conDest, True, logs, logTemplate)
            mw.setZip(GetDataField(dr, marriageOfficientZipField), True, logs, logTemplate)
            mw.setTitle(GetDataField(dr, marriageOfficientTitleField), True, logs, logTemplate)

            marWitness = mw.Validate()

            If Not IsNothing(marWitness) Then
                marWitnesses.Add(marWitness)
            End If

            ' The store runs only when at least one of the three validated entries was kept. When
            ' all three are Nothing, nothing is written.
            If marWitnesses.Any Then
                ConversionStorage.DataController.MarriageWitness.StoreMarriageWitnesses(marWitnesses)
            End If
        Catch ex As Exception
            Dim errorLog As New ConversionStorage.Domain.ConversionLog
            errorLog.DocID = iDocID
            errorLog.DocNumber = docNumToLog
            errorLog.OriginalValue = String.Empty
            errorLog.NewValue = String.Empty
            errorLog.Exception = ex.Message
            errorLog.InnerException = String.Empty
            errorLog.Comment = "Exception occurred writing marriage witness data"
            errorLog.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString
            errorLog.Type = GlobalMethods.EventType.Exception.ToString
            logs.Add(errorLog)
        End Try
    End Sub

    ''' <summary>
    ''' Handles source layouts where parties live in separate rows. For each query it counts the
    ''' matching rows, reads them, and stores each party with its parents. Unlike the other
    ''' routines, it persists and empties logs itself before returning.
    ''' </summary>
    Public Sub ProcessMarriagePartiesFromDBTable(ByVal dr As System.Data.Odbc.OdbcDataReader, _
                                ByVal conDest As SqlClient.SqlConnection, _
                                ByVal iDocID As Integer, _
                                ByVal docNumToLog As String, _
                                ByVal logs As System.Collections.Generic.List(Of ConversionStorage.Domain.ConversionLog), _
                                ByVal licenseId As Integer?)
        Try
            Dim cmdTmp As New System.Data.Odbc.OdbcCommand
            Dim counter As Integer
            Dim noRows As New DataTable
            Dim odaTmp As New Odbc.OdbcDataAdapter

            ' This template is used only for cleaning the document number; it tags that work with
            ' the Marriage section, not Parties.
            Dim clogTemplate As New ConversionStorage.Domain.ConversionLog
            clogTemplate.ConversionSection = GlobalMethods.ConversionSections.Marriage.ToString

            ' The integer result is stored in a String by implicit conversion and then cleaned, so
            ' the query parameter is bound as text.
            Dim idocNum As String = getDataFieldAsInteger(dr, ColumnConstantsMarriage.marriageNumberField)
            idocNum = Cleaner.cleanText(idocNum, logs, clogTemplate)

            ' ODBC binds ? placeholders by position, so the "@docNum" name below is not used for
            ' matching; only the order of parameters matters.
            Dim querycount As String = "SELECT * FROM  WHERE  = ?"
            cmdTmp.CommandText = querycount
            cmdTmp.Parameters.AddWithValue("@docNum", idocNum)

            odaTmp.SelectCommand = cmdTmp
            ' The adapter fill exists only to learn the row count up front. The same command is
            ' then executed again as a reader.
            odaTmp.Fill(noRows)

            Dim total As Integer = noRows.Rows.Count

            Dim marPartyListRecordID As Integer
            Dim parentMarPartyListRecordID As Integer

            '' BRIDE
            counter = 0
            ' The reader re-runs the query, so total and the rows read come from separate
            ' executions. counter runs 1..total alongside it, and both are passed on for each row.
            Dim drMarriages As Odbc.OdbcDataReader = cmdTmp.ExecuteReader()
            While drMarriages.Read()
                counter += 1
                ' The ID returned for this bride row is passed straight to the parents call, tying
                ' the parents to the party just stored.
                parentMarPartyListRecordID = ProcessMarriageParties(drMarriages, conDest, counter, total, logs, licenseId, MarriagePartiesValidator.Type.Bride)
                ProcessMarriagePartiesParents(drMarriages, conDest, counter, total, logs, parentMarPartyListRecordID)
            End While
            ' The first reader is closed before the command is executed again, because an ODBC
            ' connection does not allow a second open reader on it.
            drMarriages.Close()

            ' Only the text changes; the document-number parameter added earlier stays in
            ' Parameters and is reused for this query.
            querycount = "SELECT * FROM  WHERE  = ?"
            cmdTmp.CommandText = querycount

            odaTmp.SelectCommand = cmdTmp
            ' DataAdapter.Fill appends rows, so the table is cleared first. For example, with 2
            ' bride rows and 1 groom row, total would otherwise be 3 instead of 1.
            noRows.Clear()
            odaTmp.Fill(noRows)

            total = noRows.Rows.Count

            counter = 0
            Dim drMar As Odbc.OdbcDataReader = cmdTmp.ExecuteReader()
            While drMar.Read()
                counter += 1
                ' Groom rows follow the same per-row pattern as the brides, with the Groom type
                ' passed to ProcessMarriageParties.
                marPartyListRecordID = ProcessMarriageParties(drMar, conDest, counter, total, logs, licenseId, MarriagePartiesValidator.Type.Groom)
                ProcessMarriagePartiesParents(drMar, conDest, counter, total, logs, marPartyListRecordID)
            End While

            drMar.Close()
            cmdTmp.Dispose()

        Catch ex As Exception
            Dim errorLog As New ConversionStorage.Domain.ConversionLog
            errorLog.DocID = iDocID
            errorLog.DocNumber = docNumToLog
            errorLog.OriginalValue = String.Empty
            errorLog.NewValue = String.Empty
            errorLog.Exception = ex.Message
            errorLog.InnerException = String.Empty
            errorLog.Comment = "Exception occurred writing marraige party record"
            errorLog.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString
            errorLog.Type = GlobalMethods.EventType.Exception.ToString
            logs.Add(errorLog)
        End Try
        ' Runs whether or not an exception occurred. It persists every entry in the list,
        ' including any appended by other routines that shared it, then empties it so the next
        ' call does not store them twice.
        If logs.Any Then
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub

#End Region

#End Region

End Module
