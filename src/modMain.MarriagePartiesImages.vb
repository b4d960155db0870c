' Converts marriage party records, their parents and document images from the source systems into
' the destination SQL database. The party and parent routines read one reader row each, feed every
' field through a validator's setters, and store the validated result. Conversion logs are shared
' through the caller's list and flushed to storage at the end of a call. ConvertImages and
' ConvertImagesFromFile read the image destination root from the destination Options table and
' pass each source row to a per-row image routine. CreateImageDataFile writes the KPImages.txt
' list through the shared mDataFile and mDataWriter, and ConvertImagesFromFile then queries a file
' by that name as a table.
Imports System.Data.OleDb
Imports System.IO
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports ZalteFen.ConvertDatabase
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports System.Linq
Imports System.Drawing.Imaging

Partial Module modMain

#Region "Marriage Licenses"


    ''' <summary>
    ''' Builds one party from the current row of dr and returns the ID of the new destination row,
    ''' or 0 if any step throws. The licenseId and type are set before any field so the validator
    ''' knows which license and party role the values belong to.
    ''' </summary>
    Function ProcessMarriageParties(dr As Odbc.OdbcDataReader, conDest As SqlConnection, count As Integer, total As Integer, logs As List(Of ConversionLog), licenseId? As Integer, type As MarriagePartiesValidator.Type) As Integer

        Dim m As New MarriagePartiesValidator
        Dim docID As Integer = 0
        Dim docNumber As String = String.Empty
        ' One log template is shared by every setter in this call and tagged with the Marriage
        ' section; setters that take it can add entries to logs.
        Dim conversionLog As New ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.Marriage.ToString()}
        Try
            m.setLicenseID(licenseId)
            m.setType(type)

            m.setFirstName(GetDataField(dr, ""), True, logs, conversionLog)
            m.setMiddleName(GetDataField(dr, ""), True, logs, conversionLog)
            m.setLastName(GetDataField(dr, ""), True, logs, conversionLog)
            m.setSuffix(GetDataField(dr, ""), True, logs, conversionLog)
            m.setAltFirstName(GetDataField(dr, ""), True, logs, conversionLog)
            m.setAltMiddleName(GetDataField(dr, ""), True, logs, conversionLog)
            m.setAltLastName(GetDataField(dr, ""), True, logs, conversionLog)
            m.setSSN(GetDataField(dr, ""), True, logs, conversionLog)
            m.setBirthName(GetDataField(dr, ""), True, logs, conversionLog)
            m.setMaidenName(GetDataField(dr, ""), True, logs, conversionLog)
            m.setPOB(GetDataField(dr, ""), True, logs, conversionLog)
            m.setBirthplace(GetDataField(dr, ""), True, logs, conversionLog)
            m.setStreet(GetDataField(dr, ""), True, logs, conversionLog)
            m.setCity(GetDataField(dr, ""), True, logs, conversionLog)
            ' Unlike the other text setters, the state setter also takes the destination
            ' connection, so it can consult destination data while setting the value.
            m.setState(GetDataField(dr, ""), conDest, True, logs, conversionLog)
            m.setZip(GetDataField(dr, ""), True, logs, conversionLog)
            m.setResidenceCounty(GetDataField(dr, ""), True, logs, conversionLog)
            m.setPrevMarriageLocation(GetDataField(dr, ""), True, logs, conversionLog)
            m.setApproximateEndDate(GetDataField(dr, ""), True, logs, conversionLog)
            m.setFelonyLocation(GetDataField(dr, ""), True, logs, conversionLog)
            m.setCourtType(GetDataField(dr, ""), True, logs, conversionLog)
            m.setProofDescription(GetDataField(dr, ""), True, logs, conversionLog)
            m.setBirthCounty(GetDataField(dr, ""), True, logs, conversionLog)
            m.setBirthCity(GetDataField(dr, ""), True, logs, conversionLog)
            m.setTelephoneNumber(GetDataField(dr, ""), True, logs, conversionLog)
            m.setEmailAddress(GetDataField(dr, ""), True, logs, conversionLog)
            m.setPreviousPartner(GetDataField(dr, ""), True, logs, conversionLog)

            ' These six setters take only the raw field value, with no logging flag, log list or
            ' log template.
            m.setProofTypeID(GetDataField(dr, ""))
            m.setRaceID(GetDataField(dr, ""))
            m.setEndReasonID(GetDataField(dr, ""))
            m.setMarriageCount(GetDataField(dr, ""))
            m.setCollege(GetDataField(dr, ""))
            m.setEducation(GetDataField(dr, ""))

            m.setGender(GetDataField(dr, ""), True, logs, conversionLog)
            m.setProofAge(GetDataField(dr, ""), True, logs, conversionLog)
            m.setClassification(GetDataField(dr, ""), True, logs, conversionLog)
            m.setDOB(GetDataField(dr, ""))
            m.setDateEnded(GetDataField(dr, ""))
            Dim hasFelonyConviction As Boolean
            ' Each flag is cleaned first and then counts as True only for the four exact values
            ' below; anything else, including an empty value or "N", gives False.
            Dim val = Cleaner.cleanText(GetDataField(dr, ""), logs, conversionLog)
            hasFelonyConviction = val = "Y" Or val = "Yes" Or val = "T" Or val = "True"
            m.setHasFelonyConviction(hasFelonyConviction)


            Dim isFirstMarriage As Boolean
            val = Cleaner.cleanText(GetDataField(dr, ""), logs, conversionLog)
            isFirstMarriage = val = "Y" Or val = "Yes" Or val = "T" Or val = "True"
            ' The remaining yes/no flags repeat the same clean-and-compare pattern, and unlike the
            ' felony flag their setters also receive the logging arguments.
            m.setIsFirstMarriage(isFirstMarriage, True, logs, conversionLog)

            Dim otherNotMarried As Boolean
            val = Cleaner.cleanText(GetDataField(dr, ""), logs, conversionLog)
            otherNotMarried = val = "Y" Or val = "Yes" Or val = "T" Or val = "True"
            m.setOtherNotMarried(otherNotMarried, True, logs, conversionLog)

            Dim voluntaryContribution As Boolean
            val = Cleaner.cleanText(GetDataField(dr, ""), logs, conversionLog)
            voluntaryContribution = val = "Y" Or val = "Yes" Or val = "T" Or val = "True"
            m.setVoluntaryContribution(voluntaryContribution, True, logs, conversionLog)

            Dim eitherMarried As Boolean
            val = Cleaner.cleanText(GetDataField(dr, ""), logs, conversionLog)
            eitherMarried = val = "Y" Or val = "Yes" Or val = "T" Or val = "True"
            m.setEitherMarried(eitherMarried, True, logs, conversionLog)

            Dim isRelatedToApplicant As Boolean
            val = Cleaner.cleanText(GetDataField(dr, ""), logs, conversionLog)
            isRelatedToApplicant = val = "Y" Or val = "Yes" Or val = "T" Or val = "True"
            m.setRelatedToApplicant(isRelatedToApplicant, True, logs, conversionLog)

            Dim overdueSupport As Boolean
            val = Cleaner.cleanText(GetDataField(dr, ""), logs, conversionLog)
            overdueSupport = val = "Y" Or val = "Yes" Or val = "T" Or val = "True"
            m.setDelinquentSupport(overdueSupport, True, logs, conversionLog)

            Dim isDivorced30Days As Boolean
            val = Cleaner.cleanText(GetDataField(dr, ""), logs, conversionLog)
            isDivorced30Days = val = "Y" Or val = "Yes" Or val = "T" Or val = "True"
            m.setDivorcedLast30(isDivorced30Days, True, logs, conversionLog)

            Dim mar As New ConversionStorage.Domain.MarriageParty

            ' Validate builds the domain party from everything set above, replacing the empty
            ' instance created on the previous line.
            mar = m.Validate()

            ' The party is stored as a one-item list, and the new row's ID is then read back from
            ' the destination by table name.
            ConversionStorage.DataController.MarriageParty.StoreMarriageParties(New List(Of ConversionStorage.Domain.MarriageParty) From {mar})
            ' Returning here skips the flush below, so logs added during a successful row stay in
            ' the list until a later call flushes them.
            Return GetNewRecordID(conDest, "MarrageParties")
        Catch ex As Exception
            ' The exception entry replaces the shared template; docID and docNumber never change
            ' from 0 and empty in this method, and the entry is filed under the Parties section
            ' rather than Marriage.
            conversionLog = New ConversionLog With {
                    .DocID = docID,
                    .DocNumber = docNumber,
                    .OriginalValue = String.Empty,
                    .NewValue = String.Empty,
                    .Exception = ex.Message,
                    .InnerException = String.Empty,
                    .Comment = "Exception occurred writing party record",
                    .ConversionSection = GlobalMethods.ConversionSections.Parties.ToString(),
                    .Type = GlobalMethods.EventType.Exception.ToString()
                }
            ' The message is kept but the stack trace is dropped, and the exception does not reach
            ' the caller.
            logs.Add(conversionLog)
        End Try

        If logs.Any Then
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
        ' For an Integer result Nothing becomes 0, so the caller sees 0 whenever the party could
        ' not be stored.
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the mother's fields and then the father's from the same reader row, validates both
    ''' against partyID, and stores them together in one call.
    ''' </summary>
    Public Sub ProcessMarriagePartiesParents(dr As Odbc.OdbcDataReader, conDest As SqlConnection, count As Integer, total As Integer, logs As List(Of ConversionLog), partyID As Integer)
        Dim docID As Integer = 0
        Dim docNumber As String = String.Empty
        Dim conversionLog As New ConversionLog With {.ConversionSection = GlobalMethods.ConversionSections.Marriage.ToString()}
        Dim mParents As New List(Of ConversionStorage.Domain.MarriagePartyParent)

        Try
            Dim mother As New MarriagePartyParentsValidator
            mother.setPartyID(partyID)
            mother.setType(MarriagePartyParentsValidator.Type.Mother)

            ' The mother block and the father block read the same kinds of fields in the same
            ' order.
            mother.setFullName(GetDataField(dr, ""), True, logs, conversionLog)
            mother.setFirstName(GetDataField(dr, ""), True, logs, conversionLog)
            mother.setMiddleName(GetDataField(dr, ""), True, logs, conversionLog)
            mother.setLastName(GetDataField(dr, ""), True, logs, conversionLog)
            mother.setMaidenName(GetDataField(dr, ""), True, logs, conversionLog)
            ' The place-of-birth setter takes the destination connection and the logs but no
            ' logging flag, unlike its neighbours.
            mother.setPOB(GetDataField(dr, ""), conDest, logs, conversionLog)
            mother.setLocation(GetDataField(dr, ""), True, logs, conversionLog)
            mother.setAddress(GetDataField(dr, ""), True, logs, conversionLog)
            mother.setCity(GetDataField(dr, ""), True, logs, conversionLog)

            mother.setState(GetDataField(dr, ""), conDest, True, logs, conversionLog)
            mother.setZip(GetDataField(dr, ""), True, logs, conversionLog)

            ' Validated parents are only collected here; nothing is stored until both are built.
            mParents.Add(mother.Validate)

            Dim father As New MarriagePartyParentsValidator
            father.setPartyID(partyID)
            father.setType(MarriagePartyParentsValidator.Type.Father)

            father.setFullName(GetDataField(dr, ""), True, logs, conversionLog)
            father.setFirstName(GetDataField(dr, ""), True, logs, conversionLog)
            father.setMiddleName(GetDataField(dr, ""), True, logs, conversionLog)
            father.setLastName(GetDataField(dr, ""), True, logs, conversionLog)
            father.setMaidenName(GetDataField(dr, ""), True, logs, conversionLog)
            father.setPOB(GetDataField(dr, ""), conDest, logs, conversionLog)
            father.setLocation(GetDataField(dr, ""), True, logs, conversionLog)
            father.setAddress(GetDataField(dr, ""), True, logs, conversionLog)
            father.setCity(GetDataField(dr, ""), True, logs, conversionLog)

            father.setState(GetDataField(dr, ""), conDest, True, logs, conversionLog)
            father.setZip(GetDataField(dr, ""), True, logs, conversionLog)

            mParents.Add(father.Validate)

            ' Both parents are stored in one call, so an exception while building the father also
            ' keeps the mother from being stored.
            ConversionStorage.DataController.MarriagePartyParent.StoreMarriagePartyParents(mParents)

        Catch ex As Exception
            ' The failure is logged under the Parties section with an empty DocID and DocNumber,
            ' and processing continues with the caller's next row.
            conversionLog = New ConversionLog With {
                    .DocID = docID,
                    .DocNumber = docNumber,
                    .OriginalValue = String.Empty,
                    .NewValue = String.Empty,
                    .Exception = ex.Message,
                    .InnerException = String.Empty,
                    .Comment = "Exception occurred writing party parent record",
                    .ConversionSection = GlobalMethods.ConversionSections.Parties.ToString(),
                    .Type = GlobalMethods.EventType.Exception.ToString()
                }
            logs.Add(conversionLog)
        End Try

        ' Unlike the party method, this flush is reached on both paths, so the shared list is
        ' always cleared before returning.
        If logs.Any Then
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Walks every source document with its instrument in Book, Page and DocID order and hands each
    ''' one to ProcessImages. It passes a running page offset that restarts at 0 for each new book.
    ''' </summary>
    Public Sub ConvertImages(conSrc As OleDbConnection, conDest As SqlConnection)
        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New SqlCommand

        Dim daImages As New OleDbDataAdapter
        Dim drImages As OleDbDataReader
        Dim dtImages As New DataTable

        Dim strSQL As String

        Dim numImagesProcessed As Integer

        Dim logs = New List(Of ConversionLog)

        Dim strBook As String

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        mWarning = False  'm_Warning is set in DB_Connect(), so we have to reset it

        ' Appending String.Empty makes sure a string value is used for the root.
        Dim strSrcRoot As String = frmMain.txtSrcImages.Text & String.Empty

        ' Ensures a non-empty root ends with a backslash so file names can be appended directly;
        ' an empty root is left empty.
        If Not (String.IsNullOrEmpty(strSrcRoot) OrElse strSrcRoot.EndsWith("\")) Then
            strSrcRoot += "\"
        End If

        Dim fileAction As CopyOrMoveImage

        ' Move wins over CopySkip, and CopyOverwrite is the fallback when neither of those radio
        ' buttons is checked.
        If frmMain.radMove.Checked Then
            fileAction = CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            fileAction = CopyOrMoveImage.CopySkip
        Else
            fileAction = CopyOrMoveImage.CopyOverwrite
        End If

        strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strSQL
        ' The image destination is the resource_path option from the destination Options table
        ' with \Images\ appended.
        Dim path As String = cmdDest.ExecuteScalar & "\Images\"

        strSQL = "SELECT DocNumber, Pages, Book, [Page], Documents.DocID FROM Documents INNER JOIN DocInstruments ON Documents.DocID = DocInstruments.DocID ORDER BY Book, [Page], Documents.DocID"

        cmdSrc.CommandText = strSQL
        daImages.SelectCommand = cmdSrc

        ' The data table is filled only to get the row count used for progress; the rows
        ' themselves are then read again through a reader on the same command.
        daImages.Fill(dtImages)
        Dim total = dtImages.Rows.Count
        numImagesProcessed = 0

        strBook = String.Empty
        Dim prevBook = String.Empty
        drImages = cmdSrc.ExecuteReader

        Dim nextPage As Integer
        While drImages.Read
            numImagesProcessed += 1
            strBook = drImages.Item("Book")
            ' A null Pages value becomes an empty string and Val returns 0, so such a document
            ' adds nothing to the running offset.
            Dim pages As Integer = Val(drImages("Pages") & "")
            ' The ORDER BY keeps each book's rows together, so this reset happens once per book.
            ' Example: two documents in one book with Pages 3 and 2 get offsets 0 and 3, and the
            ' next book starts again at 0.
            If strBook <> prevBook Then
                nextPage = 0
            End If
            ProcessImages(drImages, conDest, cmdDest, strSrcRoot, path, fileAction, numImagesProcessed, total, logs, nextPage)

            prevBook = strBook
            ' The offset grows only after the call, so each document receives the page count of
            ' the documents before it in the same book.
            nextPage += pages
        End While
        drImages.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Each line is flushed at once, so the file is complete even though only the underlying stream
    ''' is closed later.
    ''' </summary>
    Public Sub WriteDataFileLine(s As String)
        If mDataFile.CanWrite Then
            mDataWriter.WriteLine(s)
            mDataWriter.Flush()
        Else
            Debug.WriteLine("Can't write to data file")
        End If
    End Sub

    ''' <summary>
    ''' Scans the image root and all its subfolders for .TIF files and writes one line per
    ''' qualifying file to KPImages.txt in the root. Each line holds the padded file key, the folder
    ''' relative to the root, and the file name.
    ''' </summary>
    Public Sub CreateImageDataFile()
        Dim strSrcRoot As String = frmMain.txtSrcImages.Text
        Dim strFolder As String = String.Empty
        Dim strFolderRelated As String = String.Empty
        Dim strPathSoFar As String = String.Empty

        ' FileMode.Create replaces any existing KPImages.txt, and because the list is a .txt file
        ' it is never picked up by the .TIF filter below.
        mDataFile = New FileStream(strSrcRoot & "\KPImages.txt", FileMode.Create)
        mDataWriter = New StreamWriter(mDataFile)

        Dim dSrc As New DirectoryInfo(strSrcRoot)

        Dim fileIndex = 0
        ' Cycle through each file in the directory and its subdirectories.

        For Each subFile As FileInfo In dSrc.GetFiles("*.*", SearchOption.AllDirectories)
            Dim fullName = subFile.FullName

            ' The extension check is done on the upper-cased name, so .tif and .TIF both match,
            ' while .tiff does not.
            If fullName.ToUpper.EndsWith(".TIF") Then

                Dim strOther As String = String.Empty
                Dim filename = fullName.Substring(fullName.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1, fullName.Length - (fullName.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1))
                ' The +1 skips the separator after the root, so the root text is expected to have
                ' no trailing backslash. Example: root C:\Img and file C:\Img\B1\0001.TIF give
                ' fileFolder "B1" and filename "0001.TIF".
                Dim fileFolder = fullName.Substring(strSrcRoot.Length + 1, fullName.LastIndexOf(IO.Path.DirectorySeparatorChar) - (strSrcRoot.Length + 1))

                ' For nested folders, only the last folder name is used for the status label and
                ' for the reset check below.
                If fileFolder.Contains("\") Then
                    strFolder = fileFolder.Substring(fileFolder.LastIndexOf("\") + 1, fileFolder.Length - (fileFolder.LastIndexOf("\") + 1))
                    strOther = fileFolder.Substring(0, CInt(fileFolder.Length = strFolder.Length))

                Else
                    strFolder = fileFolder
                    strOther = String.Empty
                End If

                ' The index restarts when the folder name differs from the previous file's folder
                ' while the recorded outer path matches.
                If strFolder.Equals(strFolderRelated) = False AndAlso strOther.Equals(strPathSoFar) Then
                    fileIndex = 0
                End If

                fileIndex += 1
                ' The key is the name without its extension, left-padded with zeros to at least
                ' four characters. Example: "12.TIF" gives "0012", and "00120001.TIF" stays
                ' "00120001".
                Dim fileKey As String = filename.Substring(0, filename.LastIndexOf(".")).PadLeft(4, "0"c)
                Dim line As String

                If frmMain.chkRelated.Checked Then
                    ' With chkRelated checked, names of eight or more characters are written, so
                    ' "0001.TIF" is included. Without it, below, the name must be longer than
                    ' eight characters, so that same file is skipped.
                    If filename.Length >= 8 Then
                        frmMain.lblStatus.Text = "Creating file KPImages.txt. Current folder: " & strFolder

                        line = fileKey & ", " & fileFolder & ", " & filename

                        WriteDataFileLine(line)

                    End If
                Else

                    If filename.Length > 8 Then
                        frmMain.lblStatus.Text = "Creating file KPImages.txt. Current folder: " & strFolder

                        Dim line2 = fileKey & ", " & fileFolder & ", " & filename

                        WriteDataFileLine(line2)

                    End If
                End If
                ' The folder values are kept after every .TIF file, including skipped ones, so the
                ' next file's reset check compares against this file.
                strFolderRelated = strFolder
                strPathSoFar = strOther
            End If
        Next

        ' Close and and then release streamwriter resource to avoid memory leakage.
        mDataFile.Close()
        ' The writer needs no Close here because every line was already flushed and its stream has
        ' just been closed.
        mDataWriter = Nothing

    End Sub

    ''' <summary>
    ''' Reads the list file through ODBC in two passes: first every row matched on the first four
    ''' characters of Page, then only rows whose Page is exactly four characters, for documents the
    ''' first pass gave no images.
    ''' </summary>
    Public Sub ConvertImagesFromFile(conText As Odbc.OdbcConnection, conDest As SqlConnection)
        Dim cmdSrc As New Odbc.OdbcCommand
        Dim cmdDest As New SqlCommand

        Dim daImages As New Odbc.OdbcDataAdapter
        Dim drImages As Odbc.OdbcDataReader
        Dim dtImages As New DataTable

        Dim strSQL As String

        Dim numImagesProcessed As Integer

        Dim logs = New List(Of ConversionLog)

        Dim strBook As String
        Dim strPage As String

        Dim strImageFileName As String

        cmdSrc.Connection = conText
        cmdDest.Connection = conDest

        mWarning = False  'm_Warning is set in DB_Connect(), so we have to reset it

        Dim strSrcRoot As String = frmMain.txtSrcImages.Text & String.Empty

        If Not (String.IsNullOrEmpty(strSrcRoot) OrElse strSrcRoot.EndsWith("\")) Then
            strSrcRoot += "\"
        End If

        Dim fileAction As CopyOrMoveImage

        If frmMain.radMove.Checked Then
            fileAction = CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            fileAction = CopyOrMoveImage.CopySkip
        Else
            fileAction = CopyOrMoveImage.CopyOverwrite
        End If

        Dim path As String

        strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strSQL
        ' Same resource_path lookup as ConvertImages, giving the base folder the images are
        ' written under.
        path = cmdDest.ExecuteScalar & "\Images\"

        ' KPImages.txt in the text connection's folder is queried as a table, and ordering by Book
        ' then Page keeps each page's images together for the sequence counter.
        strSQL = "SELECT * FROM [KPImages.txt] ORDER BY Book, Page"

        cmdSrc.CommandText = strSQL
        daImages.SelectCommand = cmdSrc

        daImages.Fill(dtImages)
        Dim numImages = dtImages.Rows.Count
        numImagesProcessed = 0

        strBook = String.Empty
        strPage = String.Empty
        strImageFileName = String.Empty
        Dim previousBook = String.Empty
        Dim previousPage = String.Empty
        drImages = cmdSrc.ExecuteReader

        Dim docID As Integer

        Dim fileSequence As Integer
        While drImages.Read
            ' cycle through each page and upload to database
            numImagesProcessed += 1
            docID = 0
            strBook = drImages.Item("Book")
            strPage = drImages.Item("Page")
            ' Get 4 digit page
            Dim strTIF = strPage.Substring(0, 4)
            strImageFileName = drImages.Item("ImageFileName")

            ' Find the corresponding document
            cmdDest.CommandText = "SELECT DocID FROM DocInstruments WHERE Book = '" & SqlSafe(strBook) & "' AND Page = '" & SqlSafe(strTIF) & "'"
            ' No matching instrument gives a null result, which becomes 0, and such a row is
            ' skipped without changing the previous book or page.
            docID = Val(cmdDest.ExecuteScalar & "")
            If docID > 0 Then
                ' The file sequence restarts for a new book or a new four-character page, so
                ' images of one document are numbered from the start.
                If strBook <> previousBook Then
                    fileSequence = 0
                Else
                    If strTIF <> previousPage Then
                        fileSequence = 0
                    End If
                End If
                fileSequence += 1

                ProcessImagesFromFile(drImages, conDest, cmdDest, strSrcRoot, strImageFileName, path, fileAction, numImagesProcessed, numImages, logs, docID, fileSequence, 0)

                previousBook = strBook
                previousPage = strTIF
                If fileSequence = 1 Then
                    fileSequence += 1
                End If
            End If
        End While

        drImages.Close()

        ' The second query is filled into a fresh table only to count its rows, and the processed
        ' counter restarts so progress is reported for this pass alone.
        dtImages = New DataTable
        numImagesProcessed = 0

        strSQL = "SELECT * FROM [KPImages.txt] WHERE LEN([Page]) = 4 ORDER BY Book, Page"

        cmdSrc.CommandText = strSQL
        daImages.SelectCommand = cmdSrc

        daImages.Fill(dtImages)
        numImages = dtImages.Rows.Count

        strBook = String.Empty
        strPage = String.Empty
        strImageFileName = String.Empty
        previousBook = String.Empty
        previousPage = String.Empty
        drImages = cmdSrc.ExecuteReader

        While drImages.Read
            ' cycle through each page and upload to database
            numImagesProcessed += 1
            docID = 0
            strBook = drImages.Item("Book")
            strPage = drImages.Item("Page")
            strImageFileName = drImages.Item("ImageFileName")

            ' Find the corresponding document
            cmdDest.CommandText = "SELECT DocID FROM DocInstruments WHERE Book = '" & SqlSafe(strBook) & "' AND Page = '" & SqlSafe(strPage) & "'"
            ' Here the whole page value is used, since this query returns only four-character
            ' pages.
            docID = Val(cmdDest.ExecuteScalar & "")

            Dim pages = 0

            ' The Pages value comes from the document found above; with docID 0 the query finds no
            ' document, and the empty result makes pages 0.
            cmdDest.CommandText = "SELECT Pages FROM Documents WHERE DocID = " & docID

            pages = Val(cmdDest.ExecuteScalar & "")

            ' Only documents with a positive Pages value get their images processed; a null Pages
            ' reads as 0. A document that the first pass gave images is not taken again.
            If pages > 0 AndAlso GetDocPages(conDest, docID) = 0 Then
                ' Each image taken in this pass is passed as file sequence 1.
                ProcessImagesFromFile(drImages, conDest, cmdDest, strSrcRoot, strImageFileName, path, fileAction, numImagesProcessed, numImages, logs, docID, 1, 0)
            End If

        End While

        drImages.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub


End Module
