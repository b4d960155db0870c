' Converts three kinds of source data into the destination SQL Server database: Book Vault and
' Historical Index image rows from an OLE DB source, and birth and death records from ODBC text
' files. Each Convert routine runs its query twice, first filling a DataTable only to learn the
' row count for progress, then streaming the same rows through a data reader and handing each one
' to its Process routine with a 1-based position and that total. The Book Vault and Historical
' Index routines turn a row's image path into a parent/child chain of folder listings, copy or
' move the image into a numbered .tif under the resource path, and record it against the deepest
' folder. Birth processing inserts a document with its key, instrument and event log, then the
' person record and its images. Conversion logs collect in a list shared across rows, which is
' stamped with the row's document ID, stored and cleared for each row.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.IO
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController

Partial Module modMain


#Region "Book Vault"
    ''' <summary>
    ''' Converts every row of the table named by bookVaultTable. Fill loads the table into dtIN only
    ''' so its row count can serve as the progress total, then ExecuteReader reads the same rows
    ''' again one at a time for ProcessBookVault. The destination command is created once here and
    ''' reused by every row for its lookups.
    ''' </summary>
    Public Sub ConvertBookVault(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim icount As Integer
        Dim daIN As New OleDbDataAdapter
        Dim drIN As OleDbDataReader
        Dim dtIN As New DataTable
        Dim rowcountIN As Integer
        Dim strSQL As String
        Dim imagesCount As Integer
        Dim logs As New List(Of ConversionLog)
        imagesCount = 0

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        strSQL = "SELECT * FROM " & bookVaultTable
        cmdSrc.CommandText = strSQL

        daIN.SelectCommand = cmdSrc
        daIN.Fill(dtIN)
        rowcountIN = dtIN.Rows.Count

        icount = 0
        ' The reader stays open while each row is processed, and all destination work for the row
        ' goes through conDest and cmdDest rather than the source connection.
        drIN = cmdSrc.ExecuteReader()
        While drIN.Read()
            icount = icount + 1
            ' Each row gets the next file number, so no two rows share a file name: row 1000 gets
            ' 1000 and row 10000 gets 10000.
            imagesCount = imagesCount + 1
            ' icount is the row's 1-based position, rowcountIN the total from the fill, and
            ' imagesCount the number that names the row's image file. The same logs list is passed
            ' to every row of the run.
            ProcessBookVault(drIN, conDest, cmdDest, icount, rowcountIN, imagesCount, logs)
        End While
        drIN.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' Handles one Book Vault source row. It splits the row's image path into folder levels, finds
    ''' each level in the destination or creates it under the level above, then copies or moves the
    ''' row's image into the resource folder under a numbered name and stores an image record linked
    ''' to the deepest folder. The folder rows and the destination directory are created even when
    ''' the source image is missing; only the copy and the image record depend on the file existing.
    ''' </summary>
    Public Sub ProcessBookVault(ByVal dr As OleDbDataReader, ByVal conDest As SqlConnection, ByVal cmdDest As SqlCommand, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal file As Integer, ByVal logs As List(Of ConversionLog))
        'BOOK VAULT
        Dim bvValidator As New BookVaultValidator
        Dim bvListings As List(Of String)
        Dim bookFolderID, folderCount, parentID As Integer
        Dim strImageDestination, strImageSource, strDocName, strRelativePath, strFileName, strSQL, strFileNumberTo, strFileNumberFrom As String
        Dim strFileNumberDisplay, strAttribute, strAppend, strPath, strChild As String
        Dim imagesValidator As BookVaultImageValidator
        Dim pageNum As Integer
        Dim output As GlobalMethods.CopyOrMoveImage
        Dim parentListing, subfolders As ConversionStorage.Domain.BookVaultListing
        Dim bookImageListings As BookVaultImage

        strFileNumberDisplay = String.Empty
        ' The file parameter becomes a name of at least four digits, so 7 gives "0007.tif" and 42
        ' gives "0042.tif".
        strFileName = file.ToString.PadLeft(4, "0"c) & ".tif"
        strFileNumberTo = String.Empty
        If Not String.IsNullOrEmpty("") Then
            If Not IsDBNull(dr("")) Then
                strFileNumberTo = Trim(dr(""))
            End If
        End If
        strFileNumberFrom = String.Empty
        If Not String.IsNullOrEmpty("") Then
            If Not IsDBNull(dr("")) Then
                strFileNumberFrom = Trim(dr(""))
            End If
        End If
        ' Two empty values count as equal, so with neither number present the display value stays
        ' empty. With only one present, neither branch matches and it also stays empty. Two
        ' different values give "To - From", for example "12 - 15".
        If strFileNumberTo = strFileNumberFrom Then
            strFileNumberDisplay = strFileNumberTo
        ElseIf Not String.IsNullOrEmpty(strFileNumberTo) AndAlso Not String.IsNullOrEmpty(strFileNumberFrom) Then
            strFileNumberDisplay = strFileNumberTo & " - " & strFileNumberFrom
        End If
        strRelativePath = String.Empty
        ' A null path field is treated as an empty path.
        If Not IsDBNull(dr(bookVaultImagePathField)) Then
            strRelativePath = Trim(dr(bookVaultImagePathField))
        End If
        ' strPath keeps the path as read, without the trailing backslash added next. It names the
        ' folder under Images and is the relative path stored on the image record. strRelativePath
        ' is used for the source file lookup and for the folder split. For example, "Deeds\1990"
        ' gives strPath "Book Vault\Deeds\1990" and strRelativePath "Deeds\1990\".
        strPath = "Book Vault\" & strRelativePath
        If Not strRelativePath.EndsWith("\") Then
            strRelativePath = strRelativePath & "\"
        End If

        'build listing of sub folders
        bvListings = New List(Of String)
        ' A backslash was appended just above, so the path here is never empty and always contains
        ' one.
        If Not String.IsNullOrEmpty(strRelativePath) Then
            strAttribute = strRelativePath
            If strAttribute.Contains("\") Then
                ' Each pass cuts off the text up to and including the next backslash and adds that
                ' piece without the backslash. "Deeds\1990\" yields "Deeds", then "1990", and
                ' leaves nothing. An empty source path arrives as "\" and yields one empty
                ' segment.
                While strAttribute.Contains("\")
                    strAppend = strAttribute.Substring(0, strAttribute.IndexOf("\") + 1)
                    strAttribute = strAttribute.Substring(strAppend.Length, strAttribute.Length - strAppend.Length)
                    If strAppend.EndsWith("\") Then
                        strAppend = strAppend.Substring(0, strAppend.Length - 1)
                    End If
                    bvListings.Add(strAppend)
                End While

                If Not String.IsNullOrEmpty(strAttribute) Then
                    bvListings.Add(strAttribute)
                End If
            End If
        End If

        bookFolderID = 0
        parentID = 0
        folderCount = 0

        GlobalMethods.UpdateStatus("Converting Book Vault records from " & strRelativePath, False)
        ' Walks the segments from the top down, carrying bookFolderID as the ID of the last level
        ' found or created, so each later level is looked up and created under it. For
        ' "Deeds\1990", "Deeds" is looked up with no parent. If that returns 0, a top-level
        ' listing is stored and its ID is read back, and "1990" is then looked up with that ID as
        ' its parent.
        For Each strChild In bvListings
            folderCount = folderCount + 1
            If folderCount = 1 Then
                ' A result of 0 means no top-level folder with this name was found.
                bookFolderID = GlobalMethods.GetBookVaultFolderID(conDest, strChild)
                If bookFolderID = 0 Then
                    bvValidator.setName(strChild)

                    'validate and insert folder
                    parentListing = bvValidator.Validate()

                    If Not IsNothing(parentListing) Then
                        ConversionStorage.DataController.BookVaultListing.StoreBookVaultListing(parentListing)
                    End If
                    ' The next level's parent ID is read back from the BookVault table after the
                    ' store, not taken from the validated listing, so the store has to come first.
                    bookFolderID = GlobalMethods.GetNewRecordID(conDest, "BookVault")
                End If
            Else
                ' The parent for this level is the folder resolved on the previous pass.
                parentID = bookFolderID
                bookFolderID = GlobalMethods.GetBookVaultFolderID(conDest, strChild, parentID)
                If bookFolderID = 0 Then
                    bvValidator.setName(strChild)
                    bvValidator.setParentID(parentID)

                    'validate and insert folder
                    subFolders = bvValidator.Validate()

                    If Not IsNothing(subFolders) Then
                        ConversionStorage.DataController.BookVaultListing.StoreBookVaultListings(subFolders)
                    End If
                    bookFolderID = GlobalMethods.GetNewRecordID(conDest, "BookVault")
                End If
            End If
        Next

        'copy and collate image files
        strImageSource = frmMain.txtSrcImages.Text
        ' The trailing separator lets the relative path and file name be appended directly.
        If Not strImageSource.EndsWith("\") Then
            strImageSource = strImageSource & "\"
        End If

        'need to validate image file before processing
        imagesValidator = New BookVaultImageValidator

        ' The transfer mode is read from the main form on every row. radCopy gives an overwriting
        ' copy and radCopySkip a skipping copy; move is used when neither is checked.
        If frmMain.radCopy.Checked Then
            output = GlobalMethods.CopyOrMoveImage.CopyOverwrite
        ElseIf frmMain.radCopySkip.Checked Then
            output = GlobalMethods.CopyOrMoveImage.CopySkip
        Else
            output = GlobalMethods.CopyOrMoveImage.Move
        End If

        'retrieving destination folder from options table
        strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strSQL
        ' The resource path is queried from the Options table for each row. If no row matches,
        ' ExecuteScalar returns Nothing, and the concatenation yields just "\Images\".
        strImageDestination = cmdDest.ExecuteScalar() & "\Images\"

        strDocName = String.Empty
        If Not IsDBNull(dr(bookVaultFileNameField)) Then
            strDocName = Trim(dr(bookVaultFileNameField))
        End If
        pageNum = 0
        If Not IsDBNull(dr(bookVaultPageNumberField)) Then
            ' Val reads the leading numeric part of the text, so "12a" gives 12 and a value with
            ' no leading digits gives 0. The & "" turns the field into a string first.
            pageNum = Val(dr(bookVaultPageNumberField) & "")
        End If

        ' A resource path of "R:\Res" with the path "Deeds\1990" gives the folder
        ' "R:\Res\Images\Book Vault\Deeds\1990". CreateDirectory also creates any missing parent
        ' folders.
        strImageDestination = strImageDestination & strPath
        If Not Directory.Exists(strImageDestination) Then
            Directory.CreateDirectory(strImageDestination)
        End If

        ' The source file is the image root plus the relative path plus the row's file name, for
        ' example "S:\Img\Deeds\1990\page1.tif". When that file is absent, nothing is copied or
        ' recorded for the row.
        If System.IO.File.Exists(strImageSource & strRelativePath & strDocName) Then
            ' The destination file takes the numbered name, not the source name, inside the folder
            ' built above.
            GlobalMethods.StoreBookVaultImage(strImageSource & strRelativePath & strDocName, strImageDestination & "\" & strFileName, output)

            ' The record links to bookFolderID, the deepest folder resolved in the loop, and
            ' stores the relative path with its "Book Vault\" prefix.
            imagesValidator.setBookVaultListingID(bookFolderID)
            imagesValidator.setFileName(strFileName)
            imagesValidator.setRelativePath(strPath)
            imagesValidator.setPageNumber(pageNum)
            bookImageListings = imagesValidator.Validate()

            BookVaultImages.StoreBookVaultImages(bookImageListings)
        End If
    End Sub
#End Region

#Region "Historical Index"
    ''' <summary>
    ''' Converts the rows of tblNewIndex in the same two-pass way as ConvertBookVault. A fill counts
    ''' the rows, then a reader feeds ProcessHistoricalIndex one row at a time, with a destination
    ''' command shared by all rows.
    ''' </summary>
    Public Sub ConvertHistoricalIndex(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim icount As Integer
        Dim daIN As New OleDbDataAdapter
        Dim drIN As OleDbDataReader
        Dim dtIN As New DataTable
        Dim rowcountIN As Integer
        Dim strSQL As String
        Dim imagesCount As Integer
        Dim logs As New List(Of ConversionLog)
        imagesCount = 0

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        strSQL = "SELECT * FROM tblNewIndex"
        cmdSrc.CommandText = strSQL

        daIN.SelectCommand = cmdSrc
        daIN.Fill(dtIN)
        rowcountIN = dtIN.Rows.Count

        icount = 0
        drIN = cmdSrc.ExecuteReader()
        While drIN.Read()
            icount = icount + 1
            ' This uses the same file numbering as the Book Vault loop: one number per row.
            imagesCount = imagesCount + 1
            ProcessHistoricalIndex(drIN, conDest, cmdDest, icount, rowcountIN, imagesCount, logs)
        End While
        drIN.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' Mirrors ProcessBookVault for a Historical Index row. It uses the sHI fields, the "Historical
    ''' Index\" folder prefix and the HistoricalIndexListings table. The folder chain, numbered file
    ''' name, transfer mode and file existence check work the same way.
    ''' </summary>
    Public Sub ProcessHistoricalIndex(ByVal dr As OleDbDataReader, ByVal conDest As SqlConnection, ByVal cmdDest As SqlCommand, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal file As Integer, ByVal logs As List(Of ConversionLog))
        'HISTORICAL INDEX
        Dim histValidator As New HistoricalIndexListingValidator
        Dim histListings As List(Of String)
        Dim histFolderID, folderCount, parentID As Integer
        Dim strImageDestination, strImageSource, strDocName, strRelativePath, strFileName, strSQL, strFileNumberTo, strFileNumberFrom As String
        Dim strFileNumberDisplay, strAttribute, strAppend, strPath, strChild As String
        Dim imagesValidator As HistoricalIndexImageValidator
        Dim pageNum As Integer
        Dim output As GlobalMethods.CopyOrMoveImage
        Dim parentListing, subfolders As HistoricalIndexListing
        Dim indexListings As HistoricalIndexImage

        strFileNumberDisplay = String.Empty
        strFileName = file.ToString.PadLeft(4, "0"c) & ".tif"
        strFileNumberTo = String.Empty
        If Not String.IsNullOrEmpty("") Then
            If Not IsDBNull(dr("")) Then
                strFileNumberTo = Trim(dr(""))
            End If
        End If
        strFileNumberFrom = String.Empty
        If Not String.IsNullOrEmpty("") Then
            If Not IsDBNull(dr("")) Then
                strFileNumberFrom = Trim(dr(""))
            End If
        End If
        If strFileNumberTo = strFileNumberFrom Then
            strFileNumberDisplay = strFileNumberTo
        ElseIf Not String.IsNullOrEmpty(strFileNumberTo) AndAlso Not String.IsNullOrEmpty(strFileNumberFrom) Then
            strFileNumberDisplay = strFileNumberTo & " - " & strFileNumberFrom
        End If
        strRelativePath = String.Empty
        If Not IsDBNull(dr(sHIImagePathField)) Then
            strRelativePath = Trim(dr(sHIImagePathField))
        End If
        ' "Vol2\A" gives strPath "Historical Index\Vol2\A" and strRelativePath "Vol2\A\".
        strPath = "Historical Index\" & strRelativePath
        If Not strRelativePath.EndsWith("\") Then
            strRelativePath = strRelativePath & "\"
        End If

        'build listing of sub folders
        histListings = New List(Of String)
        If Not String.IsNullOrEmpty(strRelativePath) Then
            strAttribute = strRelativePath
            If strAttribute.Contains("\") Then
                ' Each backslash-ended piece becomes one folder level, so "Vol2\A\" yields "Vol2"
                ' and then "A".
                While strAttribute.Contains("\")
                    strAppend = strAttribute.Substring(0, strAttribute.IndexOf("\") + 1)
                    strAttribute = strAttribute.Substring(strAppend.Length, strAttribute.Length - strAppend.Length)
                    If strAppend.EndsWith("\") Then
                        strAppend = strAppend.Substring(0, strAppend.Length - 1)
                    End If
                    histListings.Add(strAppend)
                End While

                If Not String.IsNullOrEmpty(strAttribute) Then
                    histListings.Add(strAttribute)
                End If
            End If
        End If

        histFolderID = 0
        parentID = 0
        folderCount = 0

        GlobalMethods.UpdateStatus("Converting Historical Index records from " & strRelativePath, False)
        ' Each level is resolved under the previous one's ID. A missing level is created in
        ' HistoricalIndexListings, and its new ID is read back to serve as the parent of the next
        ' level.
        For Each strChild In histListings
            folderCount = folderCount + 1
            If folderCount = 1 Then
                histFolderID = GlobalMethods.GetHistoricalFolderID(conDest, strChild)
                If histFolderID = 0 Then
                    histValidator.setName(strChild)

                    'validate and insert folder
                    parentListing = histValidator.Validate()

                    If Not IsNothing(parentListing) Then
                        HistoricalIndexListings.StoreHistoricalIndexListing(parentListing)
                    End If
                    histFolderID = GlobalMethods.GetNewRecordID(conDest, "HistoricalIndexListings")
                End If
            Else
                parentID = histFolderID
                histFolderID = GlobalMethods.GetHistoricalFolderID(conDest, strChild, parentID)
                If histFolderID = 0 Then
                    histValidator.setName(strChild)
                    histValidator.setParentID(parentID)

                    'validate and insert folder
                    subFolders = histValidator.Validate()

                    If Not IsNothing(subFolders) Then
                        HistoricalIndexListings.StoreHistoricalIndexListing(subFolders)
                    End If
                    histFolderID = GlobalMethods.GetNewRecordID(conDest, "HistoricalIndexListings")
                End If
            End If
        Next

        'copy and collate image files
        strImageSource = frmMain.txtSrcImages.Text
        If Not strImageSource.EndsWith("\") Then
            strImageSource = strImageSource & "\"
        End If

        'need to validate image file before processing
        imagesValidator = New HistoricalIndexImageValidator

        If frmMain.radCopy.Checked Then
            output = GlobalMethods.CopyOrMoveImage.CopyOverwrite
        ElseIf frmMain.radCopySkip.Checked Then
            output = GlobalMethods.CopyOrMoveImage.CopySkip
        Else
            output = GlobalMethods.CopyOrMoveImage.Move
        End If

        'retrieving destination folder from options table
        strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strSQL
        ' As in Book Vault, the resource path is read from Options for each row and extended with
        ' "\Images\".
        strImageDestination = cmdDest.ExecuteScalar() & "\Images\"

        strDocName = String.Empty
        If Not IsDBNull(dr(sHIFileNameField)) Then
            strDocName = Trim(dr(sHIFileNameField))
        End If
        pageNum = 0
        If Not IsDBNull(dr(sHIPageNumberField)) Then
            ' Val keeps only the leading numeric part of the page field, so non-numeric text gives
            ' page 0.
            pageNum = Val(dr(sHIPageNumberField) & "")
        End If

        strImageDestination = strImageDestination & strPath
        'surrounding current index image folder with if then because source data appears to be incorrect (references nonexistent directory structure)
        If Not Directory.Exists(strImageDestination) Then
            Directory.CreateDirectory(strImageDestination)
        End If

        'surrounding current index image file with if then because source data appears to be incorrect (references nonexistent file)
        If System.IO.File.Exists(strImageSource & strRelativePath & strDocName) Then
            ' The image is stored under the numbered file name in the "Historical Index" folder
            ' that mirrors the source path.
            GlobalMethods.StoreHistoricalIndexImage(strImageSource & strRelativePath & strDocName, strImageDestination & "\" & strFileName, output)

            ' histFolderID holds the deepest folder resolved in the loop, so the image links to
            ' the last path segment.
            imagesValidator.setIndexListingID(histFolderID)
            imagesValidator.setFileName(strFileName)
            imagesValidator.setRelativePath(strPath)
            imagesValidator.setPageNumber(pageNum)
            indexListings = imagesValidator.Validate()

            HistoricalIndexImages.StoreHistoricalIndexImage(indexListings)
        End If
    End Sub
#End Region

#Region "Birth and Death"
    ''' <summary>
    ''' Converts the rows of BIRTH.txt through ODBC. As with the other converters, the query runs
    ''' once into dtIN for the progress total and once through a reader. Each row goes to
    ''' ProcessBirth with its 1-based position, that total and the shared log list.
    ''' </summary>
    Public Sub ConvertBirth(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim icount As Integer
        Dim daIN As New OdbcDataAdapter
        Dim drIN As OdbcDataReader
        Dim dtIN As New DataTable
        Dim strSQL As String
        Dim logs As New List(Of ConversionLog)

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        icount = 0
        Dim rowcount As Integer = 0
        ' Rows whose Key value is the text KEY are excluded, so such a row is neither counted nor
        ' converted.
        strSQL = "SELECT * FROM BIRTH.txt WHERE Key <> 'KEY'"
        cmdSrc.CommandText = strSQL

        daIN.SelectCommand = cmdSrc
        daIN.Fill(dtIN)
        rowcount = dtIN.Rows.Count

        drIN = cmdSrc.ExecuteReader()
        While drIN.Read()
            icount = icount + 1
            ProcessBirth(drIN, conDest, icount, rowcount, logs)
        End While
        drIN.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' Converts Death.txt the same way ConvertBirth converts the birth file, handing each row to
    ''' ProcessDeath.
    ''' </summary>
    Public Sub ConvertDeath(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim icount As Integer
        Dim daIN As New OdbcDataAdapter
        Dim drIN As OdbcDataReader
        Dim dtIN As New DataTable
        Dim strSQL As String
        Dim logs As New List(Of ConversionLog)

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        icount = 0
        Dim rowcount As Integer = 0
        strSQL = "SELECT * FROM Death.txt WHERE Key <> 'KEY'"
        cmdSrc.CommandText = strSQL

        daIN.SelectCommand = cmdSrc
        daIN.Fill(dtIN)
        rowcount = dtIN.Rows.Count

        drIN = cmdSrc.ExecuteReader()
        While drIN.Read()
            icount = icount + 1
            ProcessDeath(drIN, conDest, icount, rowcount, logs)
        End While
        drIN.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' Runs the birth pass and then the death pass, reusing one source command, adapter and table.
    ''' The first reader is closed before the second query starts.
    ''' </summary>
    Public Sub ConvertBirthAndDeath(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim icount As Integer
        Dim daIN As New OdbcDataAdapter
        Dim drIN As OdbcDataReader
        Dim dtIN As New DataTable
        Dim strSQL As String
        Dim logs As New List(Of ConversionLog)

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        icount = 0
        Dim rowcount As Integer = 0
        strSQL = "SELECT * FROM BIRTH.txt WHERE Key <> 'KEY'"
        cmdSrc.CommandText = strSQL

        daIN.SelectCommand = cmdSrc
        daIN.Fill(dtIN)
        rowcount = dtIN.Rows.Count

        drIN = cmdSrc.ExecuteReader()
        While drIN.Read()
            icount = icount + 1
            ProcessBirth(drIN, conDest, icount, rowcount, logs)
        End While
        drIN.Close()
        ' Fill adds rows to whatever the table already holds, and keeps its columns and their types,
        ' so the reset drops the birth rows and columns before DEATH.txt is read.
        dtIN.Reset()

        ' Counters and the log list restart, so the death pass reports its own progress and begins
        ' with no leftover birth log entries.
        rowcount = 0
        icount = 0
        logs.Clear()
        strSQL = "SELECT * FROM DEATH.txt WHERE Key <> 'KEY'"
        cmdSrc.CommandText = strSQL

        daIN.SelectCommand = cmdSrc
        daIN.Fill(dtIN)
        rowcount = dtIN.Rows.Count

        drIN = cmdSrc.ExecuteReader()
        While drIN.Read()
            icount = icount + 1
            ProcessDeath(drIN, conDest, icount, rowcount, logs)
        End While
        drIN.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' Converts one birth row into a document and a person record. It inserts the document first.
    ''' When the insert returns an ID, it stores a conversion key, the document instrument and an
    ''' event log against that ID. It then flushes the logs collected so far, builds and stores the
    ''' birth record, and passes any image keys to ProcessBDImages. Any exception ends the row's
    ''' work and is written as a separate log entry.
    ''' </summary>
    Public Sub ProcessBirth(ByVal dr As OdbcDataReader, ByVal conDest As SqlConnection, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal logs As List(Of ConversionLog))
        'BIRTH RECORDS
        Dim docValidator As New DocumentsValidator
        Dim bdValidator As New BirthAndDeathValidator
        Dim docID As Integer = 0
        Dim departmentId As Integer
        Dim attachmentList() As String
        Dim returnValue, docNumber As String
        Dim output As ConversionStorage.Domain.BirthAndDeath
        Dim currentDoc As Document
        Dim outputInstrument As DocumentInstrument
        Dim keyRecord As ConversionKey
        Dim tmpLog As New ConversionLog
        Dim tmpLog2 As ConversionLog
        ' "Unknown" remains the logged document number if reading the key field fails.
        tmpLog.DocNumber = "Unknown"
        tmpLog.ConversionSection = GlobalMethods.ConversionSections.Birth.ToString

        departmentId = 0
        Try
            departmentId = GlobalMethods.GetDepartmentID(conDest, "Birth")
            docValidator.setDepartmentID(departmentId)
            ' docNumber keeps the key as read, before cleaning, and names the image folder below.
            ' The cleaned value is the one stored on the document and used for the key record and
            ' logs.
            returnValue = GlobalMethods.GetDataField(dr, birthKeyField)
            docNumber = returnValue
            tmpLog.DocNumber = returnValue
            returnValue = Cleaner.cleanText(returnValue, logs, tmpLog)
            docValidator.setDocNumber(returnValue)
            tmpLog.DocNumber = returnValue   'the doc number was modified when it was saved in the documents table, 
            'so any additional conversion information needs to be associated with the doc number as it was stored

            docValidator.setRecordingDateTime(GlobalMethods.GetDataField(dr, birthDateEnteredField), DATE_FORMAT_TIME, DEFAULT_DATE, True, logs, tmpLog)
            docValidator.setFileNumber(GlobalMethods.GetDataField(dr, birthRecNumField), logs, tmpLog)
            docValidator.setExempt(False, True, logs, tmpLog)
            docValidator.setCharged(False, True, logs, tmpLog)
            docValidator.setNotes(GlobalMethods.GetDataField(dr, birthCommentsField), logs, tmpLog)
            ' The document type and certificate number are passed as labelled notes, for example
            ' "CERTIFICATE NUMBER: 1234".
            docValidator.setNotes("DOCUMENT: " & GlobalMethods.GetDataField(dr, birthDocTypeField), logs, tmpLog)
            docValidator.setNotes("CERTIFICATE NUMBER: " & GlobalMethods.GetDataField(dr, birthCertNumField), logs, tmpLog)

            docValidator.setInstrumentName(conDest, "BIRTH CERTIFICATE", True, logs, tmpLog)
            docValidator.setBook(GlobalMethods.GetDataField(dr, birthBookField), logs, tmpLog)
            docValidator.setPage(GlobalMethods.GetDataField(dr, birthPageField), logs, tmpLog)
            docValidator.setVolume(GlobalMethods.GetDataField(dr, birthVolCertField), logs, tmpLog)

            ' Validate also receives logs. The returned document supplies the status text and is
            ' what InsertDocRecord inserts.
            currentDoc = docValidator.Validate(logs)
            GlobalMethods.UpdateStatus("Converting Birth Cerificates " & currentDoc.DocNumber, currentCount, totalCount, False)

            ' The key record, instrument and event log are written only when the insert returns a
            ' document ID. Otherwise docID stays 0, and the logs, birth record and images below
            ' are stored against 0.
            If InsertDocRecord(conDest, currentDoc) > 0 Then
                ' The new ID is read back from the Documents table after the insert and becomes
                ' the docID for every record written below.
                docID = GlobalMethods.GetNewRecordID(conDest, "Documents")

                keyRecord = New ConversionKey
                keyRecord.DocID = docID
                ' The key record pairs the new document ID with the cleaned doc number and an
                ' empty attachment ID.
                keyRecord.DocumentID = tmpLog.DocNumber
                keyRecord.Department = "Birth"
                keyRecord.AttachmentID = String.Empty

                ConversionKeyProvider.StoreConversionKey(keyRecord)

                outputInstrument = docValidator.ValidateDocInstrument(docID)
                DocumentInstruments.StoreDocumentInstrument(outputInstrument)

                GlobalMethods.InsertEventLogs(conDest, docID, tmpLog.DocNumber, 1, 0)
            End If

            ' Entries gathered while building the document are stamped with docID and stored now.
            ' The list is then cleared so the birth-record stage collects into an empty list, and
            ' no entry is stored twice.
            If logs.Any Then
                For Each tmpLog2 In logs
                    tmpLog2.DocID = docID
                Next

                ConversionLogProvider.StoreConversionLogs(logs)

                logs.Clear()
            End If

            ' The birth record is built and stored whether or not the insert returned an ID.
            bdValidator.setDocID(docID)
            bdValidator.setRecordType("Birth", True, logs, tmpLog)
            bdValidator.setLastName(GlobalMethods.GetDataField(dr, birthLastNameField), True, logs, tmpLog)
            bdValidator.setFirstName(GlobalMethods.GetDataField(dr, birthFirstNameField), True, logs, tmpLog)
            bdValidator.setMiddleName(GlobalMethods.GetDataField(dr, birthMiddleNameField), True, logs, tmpLog)
            bdValidator.setFatherName(GlobalMethods.GetDataField(dr, birthFatherNameField), True, logs, tmpLog)
            bdValidator.setMotherName(GlobalMethods.GetDataField(dr, birthMotherNameField), True, logs, tmpLog)
            bdValidator.setGender(GlobalMethods.GetDataField(dr, birthSexField), True, logs, tmpLog)

            ' The birth and death dates use DATE_FORMAT with Nothing as their default, unlike the
            ' recording date, which uses DATE_FORMAT_TIME and DEFAULT_DATE.
            bdValidator.setBirthDate(GlobalMethods.GetDataField(dr, birthDOBField), DATE_FORMAT, Nothing, True, logs, tmpLog)
            bdValidator.setDeathDate(GlobalMethods.GetDataField(dr, birthDODField), DATE_FORMAT, Nothing, True, logs, tmpLog)

            bdValidator.setCity(GlobalMethods.GetDataField(dr, birthCityField), True, logs, tmpLog)
            bdValidator.setCounty(GlobalMethods.GetDataField(dr, birthCountyField), True, logs, tmpLog)

            output = bdValidator.Validate

            ConversionStorage.DataController.BirthAndDeath.StoreBirthAndDeath(output)

            ' The image key field can hold several attachment keys separated by character 253, so
            ' "A1" & Chr(253) & "A2" gives two entries. They are processed under "Birth\" plus the
            ' raw key. An empty field skips image processing.
            returnValue = GlobalMethods.GetDataField(dr, birthImageKeyField)
            If Not String.IsNullOrEmpty(returnValue) Then
                attachmentList = returnValue.Split(Chr(253))
                ProcessBDImages(conDest, docID, "Birth\" & docNumber, attachmentList)
            End If
        Catch ex As Exception
            ' The exception is logged with document ID 0 and the last doc number set on tmpLog:
            ' "Unknown" before the key is read, the raw key before cleaning, and the cleaned key
            ' after. Inner exception details are added when present.
            GlobalMethods.WriteConversionLog(0, tmpLog.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred creating birth record", GlobalMethods.ConversionSections.Birth.ToString, GlobalMethods.EventType.Exception.ToString)
        End Try

        ' This runs after the Try whether or not it threw. Entries from the birth-record stage, or
        ' collected before an exception, are stored with the current docID, which is 0 if no
        ' document was inserted.
        If logs.Any Then
            For Each tmpLog2 In logs
                tmpLog2.DocID = docID
            Next

            ConversionLogProvider.StoreConversionLogs(logs)

            logs.Clear()
        End If
    End Sub

#End Region

End Module
