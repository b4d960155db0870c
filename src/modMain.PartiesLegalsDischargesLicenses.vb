' Moves parties, legal descriptions, military discharge images and marriage licenses from OleDb
' and ODBC sources into the SQL Server destination. Each Convert routine gets a row total for
' progress, opens a reader and hands each row to a Process routine. That routine fills a
' validator, calls Validate, stores the result through DataController and reads the new identity
' back with GetNewRecordID. Each store must stay directly before its GetNewRecordID call, because
' the id is fetched by a separate query. Conversion logs are gathered in lists and flushed to
' ConversionLogProvider during processing.
Imports ConversionStorage
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.IO

Partial Module modMain


    ''' <summary>
    ''' Stores the document, then reads the new Documents id with a second query, so the two calls
    ''' must stay in this order. Any exception from either call is caught here and turned into a
    ''' return value of 0.
    ''' </summary>
    Function InsertDocRecord(ByVal con As SqlConnection, ByVal d As Domain.Document) As Int32
        Try
            DataController.Documents.StoreDocument(d)
            Return GetNewRecordID(con, "Documents")
        Catch ex As Exception
            ' The log row has no document id yet, so 0 is written. The full inner exception text
            ' is kept when one exists; otherwise that field is left empty.
            WriteConversionLog(0, d.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred writing document record", ConversionSections.Documents.ToString, EventType.Exception.ToString)
            Return 0
        End Try
    End Function

#Region "Party Conversion"
    ''' <summary>
    ''' Runs two passes over dbo.Object. The first pass takes rows whose A5 is Grantor, Issued
    ''' Against or Debtor and converts them as Grantor. The second pass takes Grantee, Lienholder
    ''' and Secured Party rows as Grantee. Rows with an empty A6 are skipped in both passes. Both
    ''' passes share one logs list, which ProcessParties flushes after every row.
    ''' </summary>
    Sub ConvertParties(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdGetData As New OleDbCommand
        Dim sql As String
        Dim count As Integer
        Dim logs As New List(Of Domain.ConversionLog)
        Dim dr As OleDbDataReader
        Dim totalCount As Integer

        cmdGetData.Connection = conSrc

        sql = "SELECT COUNT(*) FROM dbo.Object where A5 IN('Grantor','Issued Against','Debtor') AND A6 <> ''"

        Using cmdGetData
            cmdGetData.CommandText = sql

            ' Appending "" turns a null scalar into an empty string, and Val of that is 0. An
            ' empty result therefore gives a total of 0 instead of an exception, and Val("57")
            ' gives 57.
            totalCount = Val(cmdGetData.ExecuteScalar & "")
        End Using
        cmdGetData.Connection = conSrc

        ' ProcessParties reads PartyName, Address1, Address2, City, State and Zip by these alias
        ' names, so renaming an alias breaks the lookup. The document number is read through
        ' sDocNumberField, not through a fixed alias.
        sql = "SELECT A6 AS InstNo, Key1 AS PartyName, Key2 AS Address1, Key3 AS Address2, A1 AS City, A2 AS State, A3 AS Zip FROM dbo.Object where A5 IN('Grantor','Issued Against','Debtor') AND A6 <> '' ORDER BY A6"
        cmdGetData.CommandText = sql

        count = 0
        dr = cmdGetData.ExecuteReader
        Do While dr.Read
            count += 1

            ProcessParties(dr, conDest, PartiesValidator.PartyType.Grantor, count, totalCount, 1, logs)
        Loop

        ' The reader is closed before the same connection runs the next query, because an OleDb
        ' connection cannot run another command while a reader is open on it.
        dr.Close()

        sql = "SELECT COUNT(*) FROM dbo.Object where A5 IN('Grantee','Lienholder','Secured Party') AND A6 <> ''"

        Using cmdGetData
            cmdGetData.CommandText = sql

            totalCount = Val(cmdGetData.ExecuteScalar & "")
        End Using
        cmdGetData.Connection = conSrc

        sql = "SELECT A6 AS InstNo, Key1 AS PartyName, Key2 AS Address1, Key3 AS Address2, A1 AS City, A2 AS State, A3 AS Zip FROM dbo.Object where A5 IN('Grantee','Lienholder','Secured Party') and A6 <> '' ORDER BY A6"
        cmdGetData.CommandText = sql

        count = 0
        dr = cmdGetData.ExecuteReader
        Do While dr.Read
            count += 1

            ProcessParties(dr, conDest, PartiesValidator.PartyType.Grantee, count, totalCount, 2, logs)
        Loop

        dr.Close()

        cmdGetData.Dispose()

    End Sub

    ''' <summary>
    ''' Converts one source row into a party and an optional address. If GetPartySort returns 2 for
    ''' this document and party type, the new party gets sort 3. Exceptions are caught and logged so
    ''' that one bad row does not stop the caller's loop. The shared logs list is flushed and
    ''' cleared at the end of each row.
    ''' </summary>
    Sub ProcessParties(ByVal dr As OleDbDataReader, ByVal conDest As SqlConnection, ByVal typ As PartiesValidator.PartyType, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal type As Integer, ByVal logs As List(Of Domain.ConversionLog))
        Dim party As New PartiesValidator
        Dim sDocNumber As String
        Dim iDocId As Integer
        Dim sAddress1, sAddress2, sCity, sState, sZip As String
        Dim iSort As Integer
        Dim iPartyId As Integer
        Dim log As New Domain.ConversionLog With {.ConversionSection = ConversionSections.Parties.ToString}
        Try
            sDocNumber = String.Empty

            ' When sDocNumberField is empty, no lookup happens: iDocId stays 0 and the log carries
            ' no document number.
            If Not String.IsNullOrEmpty(sDocNumberField) Then
                sDocNumber = Trim(dr(sDocNumberField))
                iDocId = GetKeyId(conDest, sDocNumber)

                log.DocNumber = sDocNumber
            End If


            'set party name
            party.setPartyName(GetDataField(dr, "PartyName"), True, logs, log)

            ' The sort order is counted per document and per party type, so grantors and grantees
            ' keep separate sequences.
            iSort = GetPartySort(conDest, iDocId, typ) + 1

            party.setSortOrder(iSort)

            party.setPartyType(typ)

            party.setDocID(iDocId)

            Dim toInsert As Domain.Party = party.Validate()

            'update user
            UpdateStatus("Converting parties for doc " & sDocNumber, currentCount, totalCount, False)

            ' Validate can return Nothing. In that case no party row is written for this source
            ' row.
            If Not toInsert Is Nothing Then
                'insert a party record
                DataController.Parties.StoreParty(toInsert)
            End If


            ' The address is linked to the party through the id read here, so this call must come
            ' after StoreParty.
            iPartyId = GetNewRecordID(conDest, "Parties")

            'address fields
            sAddress1 = String.Empty
            sAddress2 = String.Empty
            sCity = String.Empty
            sState = String.Empty
            sZip = String.Empty
            ' A DBNull column leaves its field as an empty string. GetDataField is only called for
            ' columns that hold a value.
            If Not IsDBNull(dr("Address1")) Then
                sAddress1 = GetDataField(dr, "Address1")
            End If

            If Not IsDBNull(dr("Address2")) Then
                sAddress2 = GetDataField(dr, "Address2")
            End If

            If Not IsDBNull(dr("City")) Then
                sCity = GetDataField(dr, "City")
            End If

            If Not IsDBNull(dr("State")) Then
                sState = GetDataField(dr, "State")
            End If

            If Not IsDBNull(dr("Zip")) Then
                sZip = GetDataField(dr, "Zip")
            End If

            ' One non-empty field is enough to build an address. For example, a row with only Zip
            ' "12345" still produces an address record with the other fields empty.
            If Not String.IsNullOrEmpty(sAddress1) Or Not String.IsNullOrEmpty(sAddress2) Or Not String.IsNullOrEmpty(sCity) Or Not String.IsNullOrEmpty(sState) Or Not String.IsNullOrEmpty(sZip) Then
                Dim partyAddrValidator As New PartyAddressValidator
                partyAddrValidator.setPartyID(iPartyId)
                partyAddrValidator.setAddress1(sAddress1)
                partyAddrValidator.setAddress2(sAddress2)
                partyAddrValidator.setCity(sCity)
                partyAddrValidator.setState(sState)
                partyAddrValidator.setZip(sZip)

                Dim addr As Domain.PartyAddress
                addr = partyAddrValidator.Validate(iDocId, sDocNumber)

                'insert address only if address data is available
                If Not IsNothing(addr) Then
                    'insert a party address record
                    DataController.PartyAddresses.StorePartyAddress(addr)
                End If

            End If

        Catch ex As Exception
            ' A fresh log object is built, so nothing set on the row's template carries over.
            ' iDocId is 0 if the failure happened before the document lookup.
            Dim exLog As New Domain.ConversionLog()
            exLog.DocID = iDocId
            exLog.DocNumber = log.DocNumber
            exLog.OriginalValue = String.Empty
            exLog.NewValue = String.Empty
            exLog.Exception = ex.Message
            exLog.InnerException = String.Empty
            exLog.Comment = "Exception occurred writing party record"
            exLog.ConversionSection = ConversionSections.Parties.ToString
            exLog.Type = EventType.Exception.ToString()

            logs.Add(exLog)
        End Try

        ' The list belongs to ConvertParties and lives across rows. Clearing it after the store
        ' stops entries from being written again for later rows.
        If logs.Any Then
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub
#End Region

#Region "Legals Conversion"
    ''' <summary>
    ''' Reads distinct Typ 13 rows ordered by A9. The same query runs twice: once into a DataTable
    ''' only to get the row total for progress, and once as a reader for the actual conversion.
    ''' </summary>
    Sub ConvertLegals(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdGetData As New OleDbCommand
        Dim sql As String
        Dim count As Integer
        Dim adp As New OleDbDataAdapter
        Dim dr As OleDbDataReader
        Dim dt As New DataTable
        Dim totalCount As Integer = 0

        count = 0

        cmdGetData.Connection = conSrc

        sql = "SELECT DISTINCT A9 AS DocNumber, D1 AS Notes, C8 AS Section, C9 AS Township, C10 AS Range, C1 AS TR, Key2 AS Subdivision, A2 AS Block, A3 AS Lot FROM dbo.Object WHERE Typ = 13 Order by A9"
        cmdGetData.CommandText = sql

        adp.SelectCommand = cmdGetData

        adp.Fill(dt)

        totalCount = dt.Rows.Count

        dr = cmdGetData.ExecuteReader
        Do While dr.Read
            count += 1

            ProcessLegalRecords(dr, conDest, count, totalCount)
        Loop

        dr.Close()


        cmdGetData.Dispose()

    End Sub

    ''' <summary>
    ''' Converts one legal row. It looks up the document id by number and the subdivision id by
    ''' name. Block, lot, township, range and section are trimmed, with DBNull read as empty. The
    ''' sort order is the current legal sort for the document plus 1. Validation logs go to a list
    ''' local to this call and are stored at the end. Exceptions go straight to the
    ''' ConversionLogWriter instead of that list, under the Legals section.
    ''' </summary>
    Sub ProcessLegalRecords(ByVal dr As OleDbDataReader, ByVal conDest As SqlConnection, ByVal currentCount As Integer, ByVal totalCount As Integer)
        Dim legalValidator As New LegalsValidator
        Dim iDocId As Integer = 0
        Dim sDocNumber As String = String.Empty
        Dim sBlock As String
        Dim sLot As String
        Dim sSection As String
        Dim sTownship As String
        Dim sRange As String
        Dim iSort As Integer
        Dim log As New Domain.ConversionLog With {.ConversionSection = ConversionSections.Legals.ToString}
        Dim logs As New List(Of Domain.ConversionLog)
        Dim conLogWriter As New ConversionLogWriter(ConversionSections.Documents)
        Try
            sDocNumber = GetDataField(dr, "DocNumber")
            iDocId = GetDocID(conDest, sDocNumber)
            log.DocNumber = sDocNumber

            legalValidator.setDocID(iDocId)

            'get legal notes
            legalValidator.setNotes(GetDataField(dr, "Notes"))

            'get subdivision
            legalValidator.setSubdivisionID(GetSubID(conDest, GetDataField(dr, "Subdivision")))

            'get block
            sBlock = String.Empty
            If Not IsDBNull(dr("Block")) Then
                sBlock = Trim(dr("Block"))
            End If
            legalValidator.setBlock(sBlock, True, logs, log)

            'get lot
            sLot = String.Empty
            If Not IsDBNull(dr("Lot")) Then
                sLot = Trim(dr("Lot"))
            End If
            legalValidator.setLot(sLot, True, logs, log)

            'get township
            sTownship = String.Empty
            If Not IsDBNull(dr("Township")) Then
                sTownship = Trim(dr("Township"))
            End If

            'trying to work around the township issue by putting the township values into notes field.
            If sTownship.Length < 8 Then
                legalValidator.setTwp(sTownship, True, logs, log)
            Else
                legalValidator.setNotes(sTownship)
            End If

            'get range
            sRange = String.Empty
            If Not IsDBNull(dr("Range")) Then
                sRange = Trim(dr("Range"))
            End If
            ' The range uses the same 8-character rule as the township: shorter values go to
            ' setRge, and longer ones go through setNotes.
            If sRange.Length < 8 Then
                legalValidator.setRge(sRange, True, logs, log)
            Else
                legalValidator.setNotes(sRange)
            End If

            'get section
            sSection = String.Empty
            If Not IsDBNull(dr("Section")) Then
                sSection = Trim(dr("Section"))
            End If
            legalValidator.setSec(sSection, True, logs, log)

            ' If GetLegalSort returns 0 for a document with no legals yet, this legal gets sort 1.
            iSort = GetLegalSort(conDest, iDocId) + 1

            legalValidator.setLegalSort(iSort)

            'do the leg
            Dim leg As Domain.Legal = legalValidator.Validate

            'update user
            UpdateStatus("Converting legals for doc " & sDocNumber, currentCount, totalCount, False)

            'insert a legal record
            DataController.legals.StoreLegal(leg)
        Catch ex As Exception
            conLogWriter.LogException(iDocId, sDocNumber, ConversionSections.Legals, "Exception occurred while writing legal record", ex, EventType.Exception)
        End Try

        ' The list is local to this call, so it is stored without being cleared.
        If logs.Any Then
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Reads image index rows whose Book starts with DIS, ordered by Page. Each row is matched to
    ''' an existing document by book and page, or a new document is created with the DD214
    ''' instrument and the Military Discharge department. ProcessMilitaryDischargeImages then
    ''' handles the image, but only when the source file exists. The copy or move rule is taken from
    ''' the main form before the loop starts.
    ''' </summary>
    Sub ConvertMilitaryDischarge(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdGetData As New OdbcCommand
        Dim cmdSel As New SqlCommand
        Dim sql As String
        Dim sDestFolder As String
        Dim copyType As CopyOrMoveImage
        Dim count As Integer
        Dim adp As New OdbcDataAdapter
        Dim dr As OdbcDataReader
        Dim dt As New DataTable
        Dim totalCount As Integer
        Dim docId As Integer
        Dim instrTypeId As Integer
        Dim logs As New List(Of Domain.ConversionLog)
        Dim iDepartmentID As Integer

        cmdGetData.Connection = conSrc
        cmdSel.Connection = conDest

        'set copy or move rule
        If frmMain.radMove.Checked Then
            copyType = CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            copyType = CopyOrMoveImage.CopySkip
        Else
            copyType = CopyOrMoveImage.CopyOverwrite
        End If

        sql = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdSel.CommandText = sql
        ' The resource_path option is joined with "\Images\", so "D:\Res" becomes
        ' "D:\Res\Images\". A missing option leaves only "\Images\".
        sDestFolder = cmdSel.ExecuteScalar & "\Images\"


        sql = "SELECT * FROM KPImages.txt WHERE Book LIKE 'DIS%' ORDER BY Page"
        cmdGetData.CommandText = sql
        adp.SelectCommand = cmdGetData
        adp.Fill(dt)
        totalCount = dt.Rows.Count

        count = 0

        dr = cmdGetData.ExecuteReader

        ' Both lookups give the same value for every row, so they run once before the loop.
        instrTypeId = GetInstIDByCode(conDest, "DD214")
        iDepartmentID = GetDepartmentID(conDest, "Military Discharge")

        Do While dr.Read
            count += 1
            Dim docNum As String = String.Empty
            Dim sBook As String = String.Empty
            Dim sImageFileName As String = String.Empty
            Dim sPath As String
            Dim docKey As String = String.Empty

            docId = 0

            docNum = dr("Page")

            'strip off the suffix after underscore for DNs to associate the image to its original DN if the data is aleady migrted.
            If docNum.Contains("_") Then
                ' For example, "1234_2" becomes "1234". A page with no underscore is kept as it
                ' is.
                docNum = docNum.Substring(0, docNum.IndexOf("_"))
            End If

            sBook = dr("Book")
            sImageFileName = dr("ImageFileName")

            sPath = frmMain.txtSrcImages.Text & String.Empty
            ' An empty path stays empty, and a path already ending in a backslash is kept.
            ' Otherwise a backslash is added, so "C:\img" becomes "C:\img\" and then
            ' "C:\img\DIS1\" once the book folder is appended.
            If String.IsNullOrEmpty(sPath) OrElse sPath.EndsWith("\") Then
            Else
                sPath = sPath + "\"
            End If
            ' The key is the book followed by the page, for example "DIS1" and "1234" give
            ' "DIS11234". A new document gets the same value as its number.
            docKey = sBook & docNum


            'build source path
            sPath = sPath & sBook & "\"

            'get the doc id
            docId = GetRelatedDocID(conDest, sBook, docNum)

            ' A new document has no recording date in the source, so defaultRecordDate is used.
            ' Its id is read back to link the instrument row, holding the book and the stripped
            ' page, and the event logs.
            If docId = 0 Then 'insert new document and then set doc id
                Dim doc As New Domain.Document

                doc.DocNumber = sBook & docNum
                doc.RecordDateTime = defaultRecordDate
                doc.DepartmentID = iDepartmentID

                'insert the doc
                DataController.Documents.StoreDocument(doc)

                docId = GetNewRecordID(conDest, "Documents")

                Dim docinst As New Domain.DocumentInstrument()

                docinst.DocumentId = docId
                docinst.InstrumentId = instrTypeId
                docinst.Book = sBook
                docinst.Page = docNum

                DataController.DocumentInstruments.StoreDocumentInstrument(docinst)
                InsertEventLogs(conDest, docId, docKey, 1, 0)
                ' The document and instrument rows are written even when the image file is
                ' missing. Only the image step is skipped in that case.
                If File.Exists(sPath & sImageFileName) Then

                    ProcessMilitaryDischargeImages(dr, conDest, cmdSel, sPath, sImageFileName, sDestFolder, copyType, count, totalCount, logs, docId, 1, 1)
                End If
            Else
                If File.Exists(sPath & sImageFileName) Then

                    ProcessMilitaryDischargeImages(dr, conDest, cmdSel, sPath, sImageFileName, sDestFolder, copyType, count, totalCount, logs, docId, 1, 1)


                End If
            End If
        Loop
        dr.Close()

        cmdGetData.Dispose()
        cmdSel.Dispose()
    End Sub
#Region "Marriage License Conversion"
    ''' <summary>
    ''' Reads every row of the table named in marriageLicensesTable. The query runs once into a
    ''' DataTable only to count rows, then again as a reader for conversion. The shared logs list is
    ''' flushed and cleared inside ProcessMarriageLicense.
    ''' </summary>
    Sub ConvertMarriageLicenses(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdGetData As New OdbcCommand
        Dim sql As String
        Dim count As Integer
        Dim adp As New OdbcDataAdapter
        Dim dr As OdbcDataReader
        Dim dt As New DataTable
        Dim totalCount As Integer
        Dim logs As New List(Of Domain.ConversionLog)

        cmdGetData.Connection = conSrc

        sql = "SELECT * FROM " & marriageLicensesTable
        cmdGetData.CommandText = sql


        adp.SelectCommand = cmdGetData

        adp.Fill(dt)

        totalCount = dt.Rows.Count

        count = 0

        dr = cmdGetData.ExecuteReader
        Do While dr.Read
            count += 1

            ProcessMarriageLicense(dr, conDest, count, totalCount, logs)
        Loop

        dr.Close()


        cmdGetData.Dispose()

    End Sub

    ''' <summary>
    ''' Order matters here: the document is stored first so its id can stamp the logs and the
    ''' license, then the license, then the parties. The result is Nothing if the document is not
    ''' stored or processing fails before the license is stored.
    ''' </summary>
    Function ProcessMarriageLicense(ByVal dr As OdbcDataReader, ByVal conDest As SqlConnection, ByVal count As Integer, ByVal total As Integer, ByVal logs As List(Of Domain.ConversionLog)) As String
        Dim marriageLicenseValidator As New MarriageLicensesValidator()
        Dim iDocID As Integer = 0
        Dim docNumToLog As String = String.Empty
        Dim marriageLicenseID As Int32?
        Dim documentsValidator As DocumentsValidator
        Dim docNum As String
        Dim recordedDate As String
        Dim currentDoc As Domain.Document
        Dim marriageLicenseValidatorMain As MarriageLicensesValidator
        Dim iDepartmentID As Integer

        Dim logtmpl As New Domain.ConversionLog With {.ConversionSection = ConversionSections.Marriage.ToString}

        Try

            documentsValidator = New DocumentsValidator()

            ' The number field is read as an integer and turned into text, for example 42 becomes
            ' "42". After cleaning, the same value serves as the license number, the document
            ' number and the log's document number.
            docNum = getDataFieldAsInteger(dr, marriageLicenseNumberField).ToString()


            docNum = Cleaner.cleanText(docNum, logs, logtmpl)

            marriageLicenseValidator.setLicenseNumber(docNum)
            logtmpl.DocNumber = docNum

            documentsValidator.setDocNumber(docNum)

            docNumToLog = docNum

            'set the recorded date
            recordedDate = GetDataField(dr, marriageRecordedDateField)
            ' The same raw date is parsed with DATE_FORMAT_TIME and DEFAULT_DATE for both the
            ' license and the document, so the two records agree.
            marriageLicenseValidator.setRecordedDate(recordedDate, DATE_FORMAT_TIME, DEFAULT_DATE, True, logs, logtmpl)
            documentsValidator.setRecordingDateTime(recordedDate, DATE_FORMAT_TIME, DEFAULT_DATE, True, logs, logtmpl)

            'set department
            iDepartmentID = GetDepartmentID(conDest, "Marriage")
            documentsValidator.setDepartmentID(iDepartmentID)

            'set instrument
            documentsValidator.setInstrumentName(conDest, "Marriage License", True, logs, logtmpl)

            'set Book
            documentsValidator.setBook(GetDataField(dr, marriageDocBookField), logs, logtmpl)

            'set Page
            documentsValidator.setPage(GetDataField(dr, marriageDocPageField), logs, logtmpl)

            documentsValidator.setVolume(GetDataField(dr, marriageDocVolField), logs, logtmpl)

            currentDoc = documentsValidator.Validate(logs)

            UpdateStatus("Converting Marriage License" & currentDoc.DocNumber, count, total, False)

            ' InsertDocRecord logs its own failure and returns 0 rather than throwing; with doc id 0
            ' the license and parties below are not stored.
            iDocID = InsertDocRecord(conDest, currentDoc)
            ' The instrument row needs a real document id, so it is only stored when the insert
            ' succeeded.
            If iDocID > 0 Then
                DataController.DocumentInstruments.StoreDocumentInstrument(documentsValidator.ValidateDocInstrument(iDocID))
            End If

            ' Logs gathered so far are stamped with the document id, which is 0 after a failed
            ' insert, then stored and cleared, so later steps start with an empty list.
            If logs.Any Then
                'update log
                For Each log As Domain.ConversionLog In logs
                    log.DocID = iDocID
                Next
                DataController.ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If
            If iDocID = 0 Then Return Nothing

            marriageLicenseValidatorMain = ProcessMainMarriageValidator(marriageLicenseValidator, dr, iDocID, conDest, logtmpl, logs)

            Dim marriageLicense As Domain.MarriageLicense = marriageLicenseValidatorMain.Validate

            DataController.MarriageLicense.StoreLicenses(marriageLicense)

            ' This id is the function's return value and is passed to every party routine. It must
            ' be read straight after StoreLicenses.
            marriageLicenseID = GetNewRecordID(conDest, "MarriageLicenses")

            'Process marriage parties from main data table
            ProcessMarriagePartiesFromMainData(dr, conDest, iDocID, docNumToLog, logtmpl, logs, marriageLicenseID)

        Catch ex As Exception
            ' The template is replaced, so the exception row keeps only the document id and number
            ' known at the time of failure. Both are still empty or 0 if the failure came before
            ' they were set.
            logtmpl = New Domain.ConversionLog()
            logtmpl.DocID = iDocID
            logtmpl.DocNumber = docNumToLog
            logtmpl.OriginalValue = String.Empty
            logtmpl.NewValue = String.Empty
            logtmpl.Exception = ex.Message
            logtmpl.InnerException = String.Empty
            logtmpl.Comment = "Exception occurred writing marriage license record"
            logtmpl.ConversionSection = ConversionSections.Marriage.ToString
            logtmpl.Type = EventType.Exception.ToString()

            logs.Add(logtmpl)
        End Try

        If logs.Any Then
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

        ' The null-conditional operator returns Nothing when no license id was read; otherwise it
        ' returns the id as text.
        Return marriageLicenseID?.ToString()
    End Function

    ''' <summary>
    ''' Sets both the document id and the recorded document id to the same value, then copies each
    ''' remaining license column through its setter. Some setters take the destination connection.
    ''' The application, marriage and issue dates use DATE_FORMAT with no default, while the
    ''' returned date falls back to DEFAULT_DATE. Logs are stamped with the document id and stored
    ''' before the validator is returned, so the caller starts its next step with an empty list.
    ''' </summary>
    Function ProcessMainMarriageValidator(ByVal marriageLicenseValidator As MarriageLicensesValidator, ByVal dr As OdbcDataReader, ByVal iDocID As Integer, ByVal conDest As SqlConnection, ByVal logTemplate As Domain.ConversionLog, ByVal logs As List(Of Domain.ConversionLog)) As MarriageLicensesValidator
        marriageLicenseValidator.setDocID(iDocID)
        marriageLicenseValidator.setRecordedDocID(iDocID)

        marriageLicenseValidator.setRecordedBy(GetDataField(dr, marriageRecordedByField), conDest, logs, logTemplate)
        marriageLicenseValidator.setRecordedByTitle(GetDataField(dr, marriageRecordedByTitleField), logs, logTemplate)
        marriageLicenseValidator.setApplicationDate(GetDataField(dr, marriageAppDateField), DATE_FORMAT, Nothing, True, logs, logTemplate)
        marriageLicenseValidator.setMarriageDate(GetDataField(dr, marriageDateField), DATE_FORMAT, Nothing, True, logs, logTemplate)
        marriageLicenseValidator.setCeremonyPerformedBy(GetDataField(dr, marriagePerformedByField), True, logs, logTemplate)
        marriageLicenseValidator.setCeremonyType(GetDataField(dr, marriageCeremonyTypeField), True, logs, logTemplate)
        marriageLicenseValidator.setCeremonyCounty(GetDataField(dr, marriageCeremonyCountyField), True, logs, logTemplate)
        marriageLicenseValidator.setCeremonyCity(GetDataField(dr, marriageCeremonyCityField), True, logs, logTemplate)
        marriageLicenseValidator.setCeremonyState(GetDataField(dr, marriageCeremonyStateField), conDest, logs, logTemplate)
        marriageLicenseValidator.setMarriageType(GetDataField(dr, marriageTypeField), True, logs, logTemplate)
        marriageLicenseValidator.setMarriageLocation(GetDataField(dr, marriageLocationField), True, logs, logTemplate)
        marriageLicenseValidator.setIssueDate(GetDataField(dr, marriageIssuedDateField), DATE_FORMAT, Nothing, True, logs, logTemplate)
        marriageLicenseValidator.setIssuedBy(GetDataField(dr, marriageIssuedByField), conDest, logs, logTemplate)
        marriageLicenseValidator.setIssuedByCounty(GetDataField(dr, marriageIssuedByCountyField), True, logs, logTemplate)
        marriageLicenseValidator.setIssuedByTitle(GetDataField(dr, marriageIssuedByTitleField), True, logs, logTemplate)
        marriageLicenseValidator.setResidenceStreet(GetDataField(dr, marriageResidenceStreetField), True, logs, logTemplate)
        marriageLicenseValidator.setResidenceCity(GetDataField(dr, marriageResidenceCityField), True, logs, logTemplate)
        marriageLicenseValidator.setResidenceState(GetDataField(dr, marriageResidenceStateField), conDest, logs, logTemplate)
        marriageLicenseValidator.setResidenceZip(GetDataField(dr, marriageResidenceZipField), True, logs, logTemplate)
        marriageLicenseValidator.setMailToStreet(GetDataField(dr, marriageMailtoStreetField), True, logs, logTemplate)
        marriageLicenseValidator.setMailToCity(GetDataField(dr, marriageMailToCityField), True, logs, logTemplate)
        marriageLicenseValidator.setMailToState(GetDataField(dr, marriageMailToStateField), conDest, logs, logTemplate)
        marriageLicenseValidator.setMailToZip(GetDataField(dr, marriageMailToZipField), True, logs, logTemplate)
        marriageLicenseValidator.setReturnedDate(GetDataField(dr, marriageReturnedDateField), DATE_FORMAT, DEFAULT_DATE, True, logs, logTemplate)
        marriageLicenseValidator.setReturnedBy(GetDataField(dr, marriageRetunedByField), conDest, logs, logTemplate)
        marriageLicenseValidator.setReturnedByTitle(GetDataField(dr, marriageRetunedByTitleField), True, logs, logTemplate)
        marriageLicenseValidator.setMaritalStatus(GetDataField(dr, marriageStatusField), True, logs, logTemplate)
        marriageLicenseValidator.setFiveDayWaiver(GetDataField(dr, marriageFiveDayWaiverField), logs, logTemplate)
        marriageLicenseValidator.setHadCounceling(GetDataField(dr, marriageHadCouncelingField))
        marriageLicenseValidator.setAreApplicantsRelated(GetDataField(dr, marriageAreApplicantsRelatedField), logs, logTemplate)
        marriageLicenseValidator.setHowRelated(GetDataField(dr, marriageHowRelatedField), True, logs, logTemplate)

        If logs.Any Then
            'update log
            For Each log As Domain.ConversionLog In logs
                log.DocID = iDocID
            Next
            DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

        Return marriageLicenseValidator
    End Function

    ''' <summary>
    ''' Bride, groom and witnesses are processed in that order, all sharing the same document id,
    ''' license id, log template and logs list.
    ''' </summary>
    Sub ProcessMarriagePartiesFromMainData(ByVal dr As OdbcDataReader, ByVal conDest As SqlConnection, ByVal iDocID As Integer, ByVal docNumToLog As String, ByVal logTemplate As Domain.ConversionLog, ByVal logs As List(Of Domain.ConversionLog), ByVal licenseId As Int32?)
        processBridePartyOneData(dr, conDest, iDocID, docNumToLog, logTemplate, logs, licenseId)
        processGroomPartyTwoData(dr, conDest, iDocID, docNumToLog, logTemplate, logs, licenseId)
        processWitnessData(dr, conDest, iDocID, docNumToLog, logTemplate, logs, licenseId)
    End Sub
#End Region
End Module
