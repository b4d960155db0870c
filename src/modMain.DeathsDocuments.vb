' Converts legacy records into the destination SQL Server database. Death certificates are read
' through ODBC and general recorded documents through OLE DB. Each row becomes a Document with its
' DocumentInstrument, a conversion key and event logs, plus birth and death details, receipts,
' fees, legal notes and page images where present. ConvertDocuments loads the instrument code
' mapping, counts the source rows and hands each row to ProcessDocumentRecords, while ProcessDeath
' handles one death row and passes its image names to ProcessBDImages. The record methods push
' validation messages into a shared logs list, stamp them with the new document id, then write and
' clear them once the record is done.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Reflection
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Deployment.Application
Imports ZalteFen.CSAImaging
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController

Partial Module modMain

#Region "Declarations"

#End Region

#Region "Birth and Death Methods"

    ''' <summary>
    ''' Converts one death row: builds and inserts the Document with its conversion key, instrument
    ''' and event log, then stores the BirthAndDeath details and transfers the images. Both
    ''' validators collect their field messages in logs against currentLog. Any exception is written
    ''' straight to the conversion log and the rest of the row is skipped, but the buffered logs are
    ''' still flushed after the Try.
    ''' </summary>
    Public Sub ProcessDeath(dr As OdbcDataReader, _
                            ByVal conDest As SqlConnection, _
                        currentCount As Integer, _
                        totalCount As Integer, _
                        ByVal logs As List(Of ConversionLog))
        Dim docValidator As New DocumentsValidator()
        Dim bdValidator As New BirthAndDeathValidator()

        ' Stays 0 when the document insert does not report a row, and that 0 is then used for the
        ' BirthAndDeath record, the images and the log entries.
        Dim documentId As Integer = 0
        Dim images As String()
        Dim relativeImage As String = String.Empty
        Dim imageString As String = String.Empty

        Dim currentLog As New ConversionLog With {
            .DocNumber = "Unknown",
            .ConversionSection = ConversionSections.Death.ToString()
        }

        Try
            ' The department is looked up by the fixed name Death on every row.
            Dim departmentId As Integer = GetDepartmentID(conDest, "Death")
            docValidator.setDepartmentID(departmentId)
            Dim docNumber As String = GetDataField(dr, deathKeyField)
            ' The image folder uses the raw doc number, read before cleaning.
            relativeImage = docNumber

            ' The log keeps the uncleaned number, so log messages and the conversion key below
            ' carry the source value rather than the cleaned one.
            currentLog.DocNumber = docNumber
            docNumber = Cleaner.cleanText(docNumber, logs, currentLog)
            docValidator.setDocNumber(docNumber)
            docValidator.setRecordingDateTime(GetDataField(dr, deathDateEnteredField), DATE_FORMAT_TIME, DEFAULT_DATE, True, logs, currentLog)
            docValidator.setFileNumber(GetDataField(dr, deathCertNumField), logs, currentLog)

            ' Comments go into the notes first; each non-empty extra field below adds another
            ' setNotes call with its own label, and place, cemetery, plot and informant are also
            ' given to the BirthAndDeath validator.
            docValidator.setNotes(GetDataField(dr, deathCommentsField), logs, currentLog)
            If Not String.IsNullOrEmpty(GetDataField(dr, deathDocTypeField)) Then
                docValidator.setNotes("DOCUMENT: " & GetDataField(dr, deathDocTypeField), logs, currentLog)
            End If
            If Not String.IsNullOrEmpty(GetDataField(dr, deathPlaceField)) Then
                docValidator.setNotes("Place of Death: " & GetDataField(dr, deathPlaceField), logs, currentLog)
                bdValidator.setPlaceOfDeath(GetDataField(dr, deathPlaceField), True, logs, currentLog)
            End If
            If Not String.IsNullOrEmpty(GetDataField(dr, deathCemetaryField)) Then
                docValidator.setNotes("Cemetary: " & GetDataField(dr, deathCemetaryField), logs, currentLog)
                bdValidator.setCemetery(GetDataField(dr, deathCemetaryField), True, logs, currentLog)
            End If
            If Not String.IsNullOrEmpty(GetDataField(dr, deathPlotField)) Then
                docValidator.setNotes("Plot: " & GetDataField(dr, deathPlotField), logs, currentLog)
                bdValidator.setPlot(GetDataField(dr, deathPlotField), True, logs, currentLog)
            End If
            If Not String.IsNullOrEmpty(GetDataField(dr, deathOccupationField)) Then
                docValidator.setNotes("Occupation: " & GetDataField(dr, deathOccupationField), logs, currentLog)
            End If
            If Not String.IsNullOrEmpty(GetDataField(dr, deathAddressField)) Then
                docValidator.setNotes("Address: " & GetDataField(dr, deathAddressField), logs, currentLog)
            End If
            If Not String.IsNullOrEmpty(GetDataField(dr, deathInformantField)) Then
                docValidator.setNotes("Informant: " & GetDataField(dr, deathInformantField), logs, currentLog)
                bdValidator.setInformant(GetDataField(dr, deathInformantField), True, logs, currentLog)
            End If
            If Not String.IsNullOrEmpty(GetDataField(dr, deathMaidenNameField)) Then
                docValidator.setNotes("Maiden Name: " & GetDataField(dr, deathMaidenNameField), logs, currentLog)
            End If

            ' Death rows always use the fixed instrument name DEATH CERTIFICATE instead of the CSV
            ' mapping used for general documents.
            docValidator.setInstrumentName(conDest, "DEATH CERTIFICATE", True, logs, currentLog)
            docValidator.setBook(GetDataField(dr, deathBookField), logs, currentLog)
            docValidator.setPage(GetDataField(dr, deathPageField), logs, currentLog)
            docValidator.setVolume(GetDataField(dr, deathVolCertField), logs, currentLog)

            ' Validate builds the Document from everything set above; in the status text the doc
            ' number is appended directly after the label with no separator.
            Dim currentDoc As Document = docValidator.Validate(logs)
            UpdateStatus("Converting Death Certificates" & currentDoc.DocNumber, currentCount, totalCount, False)

            ' A result above zero is taken as success, and GetNewRecordID is called right away to
            ' read back the id of the new Documents row.
            If InsertDocRecord(conDest, currentDoc) > 0 Then
                documentId = GetNewRecordID(conDest, "Documents")
                'Store the id from the old database alonge with the new one.
                Dim key As New ConversionKey() With {
                                    .DocID = documentId,
                                    .DocumentID = currentLog.DocNumber,
                                    .Department = "Death",
                                    .AttachmentID = String.Empty
                                }
                ConversionKeyProvider.StoreConversionKey(key)

                ' The instrument record needs the new documentId, so it can only be built after
                ' the insert.
                Dim docInstrument As DocumentInstrument = docValidator.ValidateDocInstrument(documentId)
                'store docInstrument
                DocumentInstruments.StoreDocumentInstrument(docInstrument)
                InsertEventLogs(conDest, documentId, currentLog.DocNumber, 1, 0)
            End If
            'death information
            bdValidator.setDocID(documentId)
            ' This part runs whether or not the insert succeeded; after a failed insert the
            ' BirthAndDeath row is linked to DocID 0.
            bdValidator.setRecordType("Death", True, logs, currentLog)
            bdValidator.setLastName(GetDataField(dr, deathLastNameField), True, logs, currentLog)
            bdValidator.setFirstName(GetDataField(dr, deathFirstNameField), True, logs, currentLog)
            bdValidator.setMiddleName(GetDataField(dr, deathMiddleNameField), True, logs, currentLog)
            bdValidator.setFatherName(GetDataField(dr, deathFatherNameField), True, logs, currentLog)
            bdValidator.setMotherName(GetDataField(dr, deathMotherNameField), True, logs, currentLog)
            bdValidator.setGender(GetDataField(dr, deathSexField), True, logs, currentLog)
            bdValidator.setSSN(GetDataField(dr, deathSSNField), True, logs, currentLog)
            ' Birth and death dates pass Nothing as the fallback, unlike the recording date, which
            ' is given DEFAULT_DATE.
            bdValidator.setBirthDate(GetDataField(dr, deathDOBField), DATE_FORMAT, Nothing, True, logs, currentLog)
            bdValidator.setDeathDate(GetDataField(dr, deathDODField), DATE_FORMAT, Nothing, True, logs, currentLog)
            bdValidator.setCity(GetDataField(dr, deathCityField), True, logs, currentLog)
            bdValidator.setCounty(GetDataField(dr, deathCountyField), True, logs, currentLog)

            Dim bd As ConversionStorage.Domain.BirthAndDeath = bdValidator.Validate()
            ConversionStorage.DataController.BirthAndDeath.StoreBirthAndDeath(bd)
            imageString = GetDataField(dr, deathImageKeyField)
            If Not String.IsNullOrEmpty(imageString) Then
                ' The image key field can list several image names separated by the character with
                ' code 253; each becomes one entry in images.
                images = imageString.Split(Chr(253))
                ' Images are looked for under Death\ plus the raw doc number inside the chosen
                ' source folder, e.g. raw number 1234 gives Death\1234.
                ProcessBDImages(conDest, documentId, "Death\" & relativeImage, images)
            End If
        Catch ex As Exception
            ' Exceptions are logged directly rather than added to logs, using the raw doc number
            ' if it had been read, otherwise Unknown.
            WriteConversionLog(0, currentLog.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred creating death record", ConversionSections.Death.ToString(), EventType.Exception.ToString())
        End Try
        ' Buffered messages are flushed after the Try, so they are saved even when the record
        ' failed part way; each one gets the documentId reached, possibly 0.
        If logs.Any() Then
            'add the docId to the logs.
            For Each log As ConversionLog In logs
                log.DocID = documentId
            Next
            'save the logs to the db
            ConversionLogProvider.StoreConversionLogs(logs)
            'clear the logs since they've been writen to the db.
            logs.Clear()
        End If


    End Sub




    ''' <summary>
    ''' Registers and transfers the page images of one document. Each name in srcFile gets .TIF
    ''' appended and is looked for in the source folder plus srcFolder, and missing files are
    ''' skipped. Multi-page TIFFs are split into one file per page and each page is moved, while
    ''' single-page files are copied or moved as the user chose. Page numbers continue from the
    ''' document's page count, which is read again for each file.
    ''' </summary>
    Public Sub ProcessBDImages(con As SqlConnection, doc As Integer, srcFolder As String, srcFile As String())

        Dim cmd As New SqlCommand()
        cmd.Connection = con
        Dim copyOrMove As CopyOrMoveImage
        Dim recDate As Date
        Dim deptId As Integer
        Dim deptName As String

        ' Appending String.Empty turns a Nothing text into an empty string, so the checks below
        ' never see Nothing.
        Dim imageSrc As String = frmMain.txtSrcImages.Text & String.Empty
        Dim needsTrailingBackSlash As Integer
        ' A backslash is added only when the path is non-empty and lacks one, e.g. C:\Img becomes
        ' C:\Img\ while an empty path stays empty.
        If String.IsNullOrEmpty(imageSrc) Or imageSrc.EndsWith("\") Then
            needsTrailingBackSlash = 0
        Else
            needsTrailingBackSlash = 1
        End If
        If needsTrailingBackSlash Then
            imageSrc = imageSrc & "\"
        End If
        ' Move takes precedence over CopySkip; with neither radio checked, files are copied and
        ' overwritten.
        If frmMain.radMove.Checked Then
            copyOrMove = CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            copyOrMove = CopyOrMoveImage.CopySkip
        Else
            copyOrMove = CopyOrMoveImage.CopyOverwrite
        End If


        Dim sql As String = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmd.CommandText = sql
        ' The destination root is the resource_path option plus \Images\; if no row is found, the
        ' & concatenation leaves just \Images\.
        Dim imageDest As String = cmd.ExecuteScalar() & "\Images\"


        sql = "SELECT DepartmentID FROM Documents WHERE DocID = " & doc
        cmd.CommandText = sql
        ' Val of the scalar joined with an empty string gives 0 when no department value comes
        ' back.
        deptId = Val(cmd.ExecuteScalar() & "")
        deptName = GetDeptName(con, deptId)
        recDate = GetRecordDate(con, doc)
        ' Images land under the department name, then the year, abbreviated month and two-digit
        ' day of the recording date as nested folders; the doubled backslashes in the format
        ' string produce literal separators.
        Dim relativeImageDest = deptName & "\" & Format(recDate, "yyyy\\MMM\\dd")

        For Each sf As String In srcFile
            ' The page count is read from the database for every source file, so numbering
            ' continues only as far as earlier pages have already been recorded there.
            Dim docPages = GetDocPages(con, doc)
            '' to process the images after the db entries are made.

            sf &= ".TIF"
            docPages = docPages + 1
            Dim utility As New TIFFUtility()
            Dim sSource As String = imageSrc & srcFolder & "\"

            ' A missing source image skips to the next name without any log entry.
            If Not File.Exists(sSource & sf) Then
                GoTo SkipPage
            End If
            ''end process
            Dim oImage As Bitmap = Bitmap.FromFile((imageSrc & srcFolder & "\" & sf).Replace("\"c, Path.DirectorySeparatorChar))
            Dim iDimCount As Integer = oImage.GetFrameCount(FrameDimension.Page)
            ' Disposing releases the lock GDI+ keeps on a bitmap loaded from a file, which the
            ' split and move below need.
            oImage.Dispose()
            If iDimCount > 1 Then
                ' Splits the file into per-page files in the same source folder, numbered from
                ' docPages onward.
                utility.SplitMultiPageTiff(sSource & sf, srcFolder, docPages, sSource)


                ' Split pages are numbered consecutively, e.g. a three-page file with docPages 5
                ' yields pages 5, 6 and 7.
                For i = docPages To docPages + (iDimCount - 1)
                    ' The base name is srcFolder after its first backslash, e.g. Death\1234 gives
                    ' 1234, so page 5 becomes 1234-0005.tif; without a backslash IndexOf returns
                    ' -1 and the whole folder name is used.
                    Dim pageNo As String = srcFolder.Substring(srcFolder.IndexOf("\") + 1, srcFolder.Length - (srcFolder.IndexOf("\") + 1))
                    Dim pageNoFinal = pageNo & "-" & i.ToString.PadLeft(4, "0") & ".tif"
                    Dim imageValidator = New ImagesValidator()
                    imageValidator.setDocID(doc)
                    imageValidator.setPageNumber(i)
                    imageValidator.setFileName(pageNoFinal)
                    imageValidator.setRelativePath(relativeImageDest)
                    Dim pageImage = imageValidator.Validate()
                    ' Split pages are always moved, whatever the copy or move option, and only
                    ' when the split produced a file with the expected name.
                    If File.Exists(sSource & pageNoFinal) Then
                        SetAndMoveImages(pageImage, sSource & pageNoFinal, imageDest & relativeImageDest, con, CopyOrMoveImage.Move)
                    End If


                Next


            Else
                ''process images
                Dim pageNo As String = srcFolder.Substring(srcFolder.IndexOf("\") + 1, srcFolder.Length - (srcFolder.IndexOf("\") + 1))
                ' A single-page file is recorded under the same naming scheme with the next page
                ' number, e.g. 1234-0003.tif when two pages already exist.
                Dim pageNoFinal = pageNo & "-" & docPages.ToString.PadLeft(4, "0") & ".tif"
                Dim imageValidator = New ImagesValidator()
                imageValidator.setDocID(doc)
                imageValidator.setPageNumber(docPages)
                imageValidator.setFileName(pageNoFinal)
                imageValidator.setRelativePath(relativeImageDest)
                Dim pageImage = imageValidator.Validate()
                ' The user's copy or move choice applies only to this path, where the original
                ' source file itself is transferred.
                SetAndMoveImages(pageImage, sSource & sf, imageDest & relativeImageDest, con, copyOrMove)


            End If


SkipPage:
        Next

    End Sub

#End Region

    ''' <summary>
    ''' Drives the general document conversion. It loads the instrument code mapping from a CSV
    ''' through ODBC and determines the total for progress reporting. It then streams the inst table
    ''' in InstNo order and converts each row, sharing one logs buffer across all rows.
    ''' </summary>
    Public Sub ConvertDocuments(ByVal conSrc As OleDbConnection, ByVal conText As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New System.Data.OleDb.OleDbCommand()
        Dim cmdSrcCount As New System.Data.OleDb.OleDbCommand()
        Dim cmdDest As New SqlClient.SqlCommand()
        Dim cmdText As New OdbcCommand()

        Dim daTextData As New OdbcDataAdapter
        Dim dsDocumentData As New DataTable

        Dim adapter As New OleDbDataAdapter()
        Dim dsSource As New DataTable

        'Collection to hold records to write to table later
        Dim logs As New List(Of ConversionLog)

        cmdSrc.Connection = conSrc
        cmdSrcCount.Connection = conSrc
        cmdDest.Connection = conDest
        cmdText.Connection = conText

        Dim strSql As String
        Dim reader As System.Data.OleDb.OleDbDataReader
        Dim textReader As OdbcDataReader
        Dim instMapping As New Dictionary(Of String, String)
        Dim totalRecords As Integer
        Dim currentCount As Integer
        Dim oldCode As String = ""
        Dim newCode As String = ""

        ' Only rows with an OldCode are mapped; the keys are matched later against the cleaned
        ' instrument name of each document.
        strSql = "SELECT OldCode, NewCode FROM [Instrument Mapping.csv] where OldCode IS NOT NULL"
        cmdText.CommandText = strSql
        daTextData.SelectCommand = cmdText
        daTextData.Fill(dsDocumentData)

        textReader = cmdText.ExecuteReader()
        While textReader.Read()
            oldCode = ""
            newCode = ""

            oldCode = textReader("OldCode")
            newCode = textReader("NewCode")

            ' Dictionary.Add throws on a repeated OldCode, and nothing here catches it, so the
            ' whole conversion stops before any document is read.
            instMapping.Add(oldCode, newCode)

        End While
        textReader.Close()

        strSql = "SELECT * FROM inst ORDER BY InstNo"

        cmdSrc.CommandText = strSql
        ' For network-deployed runs, or when the in-memory option is off, the total comes from
        ' COUNT(*); otherwise the full table is loaded just to count its rows. Either way, the
        ' rows themselves are then read through the reader below.
        If ApplicationDeployment.IsNetworkDeployed Or Not frmMain.chkDataTable.Checked Then
            'This is faster when dealing with incredibly large number of records.
            cmdSrcCount.CommandText = strSql
            strSql = "SELECT COUNT(*) FROM inst"
            cmdSrcCount.CommandText = strSql
            totalRecords = Val(cmdSrcCount.ExecuteScalar() & "")
        Else
            'This is quicker when the dataset is small enough to be stored into a datatable in memory.
            adapter.SelectCommand = cmdSrc
            ' A timeout of 0 lets the fill run with no time limit.
            adapter.SelectCommand.CommandTimeout = 0
            adapter.Fill(dsSource)
            totalRecords = dsSource.Rows.Count
        End If
        currentCount = 0
        reader = cmdSrc.ExecuteReader()
        'Start execute
        While reader.Read()
            ' The running count feeds the progress status shown for each row.
            currentCount = currentCount + 1
            ProcessDocumentRecords(reader, conDest, cmdDest, currentCount, totalRecords, logs, instMapping)
        End While
        reader.Close()
        cmdSrcCount.Dispose()
        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' Converts legacy records, including images
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <param name="conDest"></param>
    ''' <param name="cmdDest"></param>
    ''' <param name="currentCount"></param>
    ''' <param name="totalCount"></param>
    ''' <remarks></remarks>
    Public Sub ProcessDocumentRecords(dr As OleDbDataReader, ByVal conDest As SqlConnection, _
        cmdDest As SqlCommand, currentCount As Integer, totalCount As Integer, logs As List(Of ConversionLog), instMap As Dictionary(Of String, String))
        ' Converts one inst row in one of two ways, depending on the Add or Update option on
        ' frmMain. It either inserts a new document with its receipt, key, instrument, fees and
        ' event log, or merges the row into the document already converted under the same number.
        ' A failure anywhere, such as an unmapped instrument or an empty recording date, is caught
        ' and logged, and the rest of the row is skipped.
        Dim documentId As Integer
        '' Create document validator
        Dim docValidator As New DocumentsValidator()
        Dim currentLog As New ConversionLog With {
        .DocNumber = "Unknown",
        .ConversionSection = ConversionSections.Documents.ToString()
    }
        Dim describer As String = String.Empty
        Dim instrumentId As String = String.Empty
        Dim eventAction As String = String.Empty
        If (frmMain.radAddDocs.Checked) Then
            eventAction = "Add Records"
        Else
            eventAction = "Update Records"
        End If

        Try
            Dim docID As Integer = dr("ID")

            Dim deptName = frmMain.cboDepartments.Text
            ' Department 1 is used when no department is selected in the combo box.
            Dim deptID = 1
            If Not String.IsNullOrEmpty(deptName) Then
                deptID = GetDepartmentID(conDest, deptName)
            End If
            docValidator.setDepartmentID(deptID)

            'docNumber

            Dim docNumber As String = String.Empty
            ' When no doc number field is configured, the document gets no number and the log
            ' keeps Unknown.
            If Not String.IsNullOrEmpty(sDocNumberField) Then
                docNumber = GetDataField(dr, sDocNumberField)
                currentLog.DocNumber = docNumber
                docNumber = Cleaner.cleanText(docNumber, logs, currentLog)
                docValidator.setDocNumber(docNumber)
            End If


            'recording date
            Dim recdate As Integer
            Dim rectime As Integer = 0
            'Integer
            recdate = CInt(GetDataField(dr, recordDateField))
            ' The recording date is a day count from dtSystemStartDate, and CInt throws on an
            ' empty value, failing the row; the time field, when present, is divided by 100 and
            ' added as seconds.
            If Not IsDBNull(dr(recordTimeField)) AndAlso Not String.IsNullOrEmpty(dr(recordTimeField)) Then
                rectime = GetDataField(dr, recordTimeField) / 100
            End If

            ' E.g. a day count of 100 with a time of 360000 gives dtSystemStartDate plus 100 days
            ' plus 3600 seconds, one hour into that day.
            Dim dtRecDate As Date = dtSystemStartDate.AddDays(recdate)
            dtRecDate = dtRecDate.AddSeconds(rectime)
            docValidator.setRecordingDateTime(dtRecDate, DATE_FORMAT_TIME, DEFAULT_DATE, True, logs, currentLog)
            ' The document date uses the same day count from dtSystemStartDate; 0, negative, null
            ' or empty values leave the date unset.
            If Not IsDBNull(dr("A17")) AndAlso Not String.IsNullOrEmpty(dr("A17")) Then
                Dim intDocDate As Integer = GetDataField(dr, "A17")
                If (intDocDate > 0) Then
                    Dim dtDocDate As Date = dtSystemStartDate.AddDays(intDocDate)
                    docValidator.setDocumentDate(dtDocDate, DATE_FORMAT, True, logs, currentLog)
                End If
            End If
            docValidator.setValidationDate(GetDataField(dr, ""), DATE_FORMAT, True, logs, currentLog)
            docValidator.setReceivedFrom(GetDataField(dr, ""), True, logs, currentLog)
            docValidator.setDateReturned(GetDataField(dr, ""), DATE_FORMAT, True, logs, currentLog)
            docValidator.setReturnTo(GetDataField(dr, "B1"), True, logs, currentLog)
            docValidator.setReturnAdd1(GetDataField(dr, "B2"), True, logs, currentLog)
            docValidator.setReturnAdd2(GetDataField(dr, "B3"), True, logs, currentLog)
            docValidator.setReturnCity(GetDataField(dr, "B4"), True, logs, currentLog)

            docValidator.setReturnState(GetDataField(dr, "C6"), True, logs, currentLog)
            docValidator.setReturnZip(GetDataField(dr, "C7"), True, logs, currentLog)

            docValidator.setPages(GetDataField(dr, pagesField), False, logs, currentLog)
            ' The filing fee is the sum of A7 and A8, each counted as 0 when null or empty, e.g.
            ' 10.00 and 5.50 give 15.50.
            Dim dcFilingFee As Decimal = 0
            If Not IsDBNull(dr("A7")) Then
                If Not String.IsNullOrEmpty(dr("A7")) Then
                    dcFilingFee = getDataFieldAsDecimal(dr, "A7")
                End If
            End If
            Dim dcFilingFee2 As Decimal = 0
            If Not IsDBNull(dr("A8")) Then
                If Not String.IsNullOrEmpty(dr("A8")) Then
                    dcFilingFee2 = getDataFieldAsDecimal(dr, "A8")
                End If
            End If
            Dim dcTotalFilingFee As Decimal = dcFilingFee + dcFilingFee2
            docValidator.setFilingFee(dcTotalFilingFee, logs, currentLog)
            If Not IsDBNull(dr("B9")) AndAlso Not String.IsNullOrEmpty(dr("B9")) Then
                docValidator.setConsideration(GetDataField(dr, "B9"), True, logs, currentLog)
            End If
            ' A creation time is set only when adding, so updates do not touch it.
            If eventAction = "Add Records" Then
                docValidator.setCreateDateTime(GetDataField(dr, ""), DATE_FORMAT_TIME, True, logs, currentLog)
            End If
            docValidator.setLastModDateTime(GetDataField(dr, ""), DATE_FORMAT_TIME, True, logs, currentLog)

            ' The cleaned instrument name is the key into the CSV mapping; a name missing from it
            ' makes the indexer throw KeyNotFoundException, so the row is logged as an exception
            ' and not converted.
            describer = Cleaner.cleanText(GetDataField(dr, docInstNameField), logs, currentLog)
            instrumentId = instMap(describer)

            '' Instrument 
            describer = GetDataField(dr, "InstType")
            ' By this point describer holds InstType and is used only in log entries; the
            ' instrument itself is set from the mapped code.
            docValidator.setInstrumentCode(conDest, instrumentId, False, logs, currentLog)

            '' Set Book and Page And Volume

            docValidator.setBook(GetDataField(dr, "A4"), logs, currentLog)
            docValidator.setPage(GetDataField(dr, "A5"), logs, currentLog)
            docValidator.setVolume(GetDataField(dr, ""), logs, currentLog)
            docValidator.setNotes(GetDataField(dr, "E2"), logs, currentLog)
            docValidator.setCustomerID(GetDataField(dr, ""), conDest, logs, currentLog)
            docValidator.setUCCDesc(GetDataField(dr, ""), True, logs, currentLog)
            docValidator.setFileNumber(GetDataField(dr, ""), logs, currentLog)
            docValidator.setTitleNumber(GetDataField(dr, ""), True, logs, currentLog)
            docValidator.setReleasedBy(GetDataField(dr, ""), True, logs, currentLog)
            ' Paid Amount
            Dim currentDoc As Document = docValidator.Validate(logs)
            ' A missing Paid value counts as 0, which skips all receipt and fee work below.
            Dim paidFee As Decimal = currentDoc.Paid.GetValueOrDefault()

            If eventAction = "Update Records" Then

                UpdateStatus("Updating doc " & currentDoc.DocNumber, currentCount, totalCount, False)
                ' The existing document is found by its cleaned number; 0 means no converted
                ' record was found.
                documentId = GetKeyId(conDest, currentDoc.DocNumber)
                If documentId > 0 Then
                    Dim existingDocInstrumentId As Integer = GetDocInstrumentID(conDest, documentId)
                    ' The document is fetched by cleaned number and by the department chosen for
                    ' this run.
                    Dim existingDoc As Document = Documents.GetDocument(docNumber, deptID)

                    ' The merged fields come from the newly validated document; which values win
                    ' is decided in UpdateExistingDocFields.
                    existingDoc = UpdateExistingDocFields(existingDoc, currentDoc)
                    Documents.UpdateDocument(existingDoc)
                    Dim dIns As DocumentInstrument = docValidator.ValidateDocInstrument(documentId)
                    ' Book and page are taken raw from A4 and A5 for the merge, replacing whatever
                    ' the validator produced.
                    dIns.Book = GetDataField(dr, "A4")
                    dIns.Page = GetDataField(dr, "A5")
                    Dim existingDIns As DocumentInstrument = DocumentInstruments.GetDocInstrument(existingDocInstrumentId)
                    existingDIns = UpdateExistingDocInstrumentFields(existingDIns, dIns)
                    DocumentInstruments.UpdateDocumentInstrument(existingDIns)
                    ' Payment updates reuse the receipt already linked to the existing document
                    ' instead of creating a new one.
                    If paidFee > 0 Then
                        UpdateConvertedReceiptItems(conDest, documentId, existingDoc.ReceiptID,
                            dIns.InstrumentId, paidFee)
                        UpdateConvertedTransactions(conDest, documentId, existingDoc.ReceiptID, paidFee)
                    End If


                Else
                    ' Unfound numbers are logged as invalid entries, and documentId stays 0 for
                    ' the log flush and legal notes below.
                    WriteConversionLog(0, currentLog.DocNumber, describer, instrumentId, "Unable to find existing docId", "No DocID found", "Unable to find document docId to do update", ConversionSections.Documents.ToString(), EventType.Invalid_Entry.ToString())
                End If
            Else 'insert documents
                '' Insert Receipts
                Dim nReceiptId As Integer = 0
                Dim strReceiptNo As String = String.Empty
                If paidFee > 0 Then
                    ' The receipt number is CO plus the next count padded to six digits, e.g. 41
                    ' existing receipts give CO000042.
                    Dim nCount As Integer = GetReceiptCount(conDest) + 1
                    strReceiptNo = "CO" & nCount.ToString.PadLeft(6, "0")
                    Dim newReceipt As New ConversionStorage.Domain.Receipt()
                    newReceipt.ReceiptNumber = strReceiptNo
                    newReceipt.ReceiptDateTime = currentDoc.RecordDateTime
                    newReceipt.Amount = paidFee
                    ' The receipt is stored before the document so its id can go on the document;
                    ' it stays stored even if the document insert then fails.
                    ConversionStorage.DataController.receipt.StoreReceipt(newReceipt)
                    nReceiptId = GetNewRecordID(conDest, "Receipts")
                    currentDoc.ReceiptID = nReceiptId

                End If

                UpdateStatus("Converting doc " & currentDoc.DocNumber, currentCount, totalCount, False)
                If InsertDocRecord(conDest, currentDoc) > 0 Then
                    documentId = GetNewRecordID(conDest, "Documents")
                    ' Unlike death records, this key stores the cleaned doc number and no
                    ' department.
                    Dim key As New ConversionKey() With {
                                    .DocID = documentId,
                                    .DocumentID = docNumber,
                                    .Department = String.Empty,
                                    .AttachmentID = String.Empty
                                }
                    ConversionKeyProvider.StoreConversionKey(key)
                    ' insert docInstrument
                    Dim docInstrument As DocumentInstrument = docValidator.ValidateDocInstrument(documentId)

                    DocumentInstruments.StoreDocumentInstrument(docInstrument)
                    InsertEventLogs(conDest, documentId, currentLog.DocNumber, 1, 0)

                    If paidFee > 0 Then
                        ' Fees tie together the receipt created above, the new document and its
                        ' instrument.
                        InsertFees(conDest, nReceiptId, documentId, docInstrument.InstrumentId, paidFee)
                    End If
                End If
            End If

            ' This flush sits inside the Try, so when a row throws, its buffered messages stay in
            ' the list and are written with the next row that reaches here, stamped with that
            ' row's documentId.
            If logs.Any() Then
                'add the docId to the logs.
                For Each log As ConversionLog In logs
                    log.DocID = documentId
                Next
                'save the logs to the db
                ConversionLogProvider.StoreConversionLogs(logs)
                'clear the logs since they've been writen to the db.
                logs.Clear()
            End If


            ' Legal notes from D1 become one record with sort order 1, linked to whatever
            ' documentId holds at this point.
            If Not IsDBNull(dr("D1")) Then
                Dim legalNotes = GetDataField(dr, "D1")
                If Not String.IsNullOrEmpty(legalNotes) Then
                    Dim legalRecord As New Legal()
                    legalRecord.DocID = documentId
                    legalRecord.Notes = legalNotes
                    legalRecord.LegalSort = 1
                    legals.StoreLegal(legalRecord)
                End If
            End If


        Catch ex As Exception
            ' describer and instrumentId carry whatever values were reached before the failure,
            ' possibly still empty.
            WriteConversionLog(0, currentLog.DocNumber, describer, instrumentId, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred creating document record", ConversionSections.Documents.ToString(), EventType.Exception.ToString())
        End Try

    End Sub

End Module
