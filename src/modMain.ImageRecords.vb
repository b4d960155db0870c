' Converts scanned page images for documents into a dated folder tree and records each page in the
' destination database. Each Process entry point looks up the document's number and department
' through cmdDest and builds a relative path from the department name and the record date. It then
' fills a ConversionStorage.Domain.Image, either directly or through ImagesValidator, reports
' progress, and passes the image and its source file to SetAndMoveImages. SetAndMoveImages copies
' or moves the file according to cpymv and stores an image row only when GlobalMethods.ImageExists
' finds none for that document and page. Every Process method overwrites the shared
' cmdDest.CommandText and catches its own exceptions, writing one conversion log entry per failed
' document instead of rethrowing.
Partial Module modMain
    ''' <summary>
    ''' Converts one image as the next page of document doc. The new page number is the count from
    ''' GetDocPages plus one. For example, if GetDocPages returns 3, the file is stored as page 4
    ''' under the name "&lt;DocNumber&gt;-0004.tif".
    ''' </summary>
    Public Sub ProcessMilitaryDischargeImages(ByVal dr As Odbc.OdbcDataReader, ByVal conDest As SqlClient.SqlConnection, ByVal cmdDest As SqlClient.SqlCommand, ByVal srcPath As String, ByVal imgFile As String, ByVal destPath As String, ByVal cpymv As GlobalMethods.CopyOrMoveImage, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog), ByVal doc As Integer, ByVal page As Integer, ByVal pageCount As Integer)


        Dim sSQL As String = String.Empty
        ' The Catch logs whatever cLog holds. If a failure comes before its fields are set below,
        ' the log entry carries default DocID and DocNumber values.
        Dim cLog As New ConversionStorage.Domain.ConversionLog
        Dim img As New ConversionStorage.Domain.Image

        ' Any exception from the lookups or the file work ends this document and is logged.
        Try

            Dim RecDate As Date
            Dim yrPath As String
            Dim imageFileName As String
            Dim docName As String
            Dim sFolder As String
            Dim DocID As Integer
            Dim DeptID As Integer
            Dim docPageCount As Integer



            DocID = 0
            DocID = doc
            docName = dr.Item("Book")

            ' The DocNumber from Documents replaces the Book value read from dr. This number is
            ' used in the destination file name and in the status text.
            sSQL = "SELECT DocNumber FROM Documents WHERE DocID = " & DocID
            cmdDest.CommandText = sSQL
            ' If no row matches DocID, ExecuteScalar returns Nothing. The & operator then treats
            ' docName as an empty string when building the file name.
            docName = cmdDest.ExecuteScalar

            cLog.DocID = DocID
            cLog.DocNumber = docName
            cLog.ConversionSection = ConversionSections.Images.ToString

            sSQL = "SELECT DepartmentID FROM Documents WHERE DocID = " & DocID
            cmdDest.CommandText = sSQL
            ' Appending "" turns a Nothing or DBNull result into a string, so Val gives 0 instead
            ' of throwing.
            DeptID = Val(cmdDest.ExecuteScalar & "")

            sFolder = GetDeptName(conDest, DeptID)

            RecDate = GetRecordDate(conDest, DocID)

            ' In the .NET format string each "\\" becomes a literal backslash, and MMM becomes the
            ' culture's abbreviated month. For example, department "Land" and 7 March 2015 give
            ' "Land\2015\Mar\07".
            yrPath = sFolder & "\" & Format(RecDate, "yyyy\\MMM\\dd")


            imageFileName = srcPath & imgFile

            ' docPageCount starts at 0, so after this line it holds exactly the count returned by
            ' GetDocPages.
            docPageCount += GetDocPages(conDest, DocID)

            docPageCount += 1


            ' The page number is padded to at least four digits: page 12 gives "0012.tif". Numbers
            ' above 9999 are not cut, so page 12345 gives "12345.tif".
            imageFileName = docPageCount.ToString.PadLeft(4, "0") & ".tif"

            img.DocID = DocID
            ' The stored name joins DocNumber and the padded page, for example "D100-0004.tif".
            ' SetAndMoveImages also uses this as the destination file name.
            img.FileName = docName & "-" & imageFileName
            img.RelativePath = yrPath
            img.PageNumber = docPageCount


            Call GlobalMethods.UpdateStatus("Converting images for doc " & docName, currentCount, totalCount, False)


            ' The source path is srcPath & imgFile exactly as passed. The destination folder is
            ' destPath plus the dated relative path, and SetAndMoveImages creates it if it is
            ' missing.
            SetAndMoveImages(img, srcPath & imgFile, destPath & yrPath, conDest, cpymv)

        Catch ex As Exception
            ' The inner exception is logged in full through ToString, or as an empty string when
            ' there is none.
            WriteConversionLog(cLog.DocID, cLog.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred converting images", ConversionSections.Images.ToString, EventType.Exception.ToString)
        End Try

    End Sub


    ''' <summary>
    ''' Converts images for one document whose source folder comes from the row's Book column. When
    ''' page is 1, two pages are stored. Any other page maps one file to one page.
    ''' </summary>
    Public Sub ProcessImagesFromFile(ByVal dr As Odbc.OdbcDataReader, ByVal conDest As SqlClient.SqlConnection, ByVal cmdDest As SqlClient.SqlCommand, ByVal srcPath As String, ByVal imgFile As String, ByVal destPath As String, ByVal cpymv As GlobalMethods.CopyOrMoveImage, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog), ByVal doc As Integer, ByVal page As Integer, ByVal pageCount As Integer)


        Dim sSQL As String = String.Empty
        Dim cLog As New ConversionStorage.Domain.ConversionLog

        Try

            Dim RecDate As Date
            Dim fileName As String
            Dim yrPath As String
            Dim imageFileName As String
            Dim docNAme As String
            Dim sFolder As String
            Dim DocID As Integer
            Dim DeptID As Integer
            Dim mstrBookFolder As String = String.Empty
            Dim i As Integer
            Dim serverImgPath As String = String.Empty


            docNAme = String.Empty
            DocID = doc
            docNAme = dr.Item("Book")
            fileName = String.Empty
            sSQL = "SELECT DocNumber FROM Documents WHERE DocID = " & DocID

            cmdDest.CommandText = sSQL
            docNAme = cmdDest.ExecuteScalar

            cLog.DocID = DocID
            cLog.DocNumber = docNAme
            cLog.ConversionSection = ConversionSections.Images.ToString

            sSQL = "SELECT DepartmentID FROM Documents WHERE DocID = " & DocID
            cmdDest.CommandText = sSQL

            DeptID = Val(cmdDest.ExecuteScalar & "")

            sFolder = GetDeptName(conDest, DeptID)

            RecDate = GetRecordDate(conDest, DocID)

            yrPath = sFolder & "\" & Format(RecDate, "yyyy\\MMM\\dd")

            mstrBookFolder = String.Empty


            ' GetDataField reads Book, and Cleaner.cleanText receives logs and cLog along with the
            ' text. The result is then cut back to the folder part.
            mstrBookFolder = GetDataField(dr, "Book")

            mstrBookFolder = Cleaner.cleanText(mstrBookFolder, logs, cLog)

            If mstrBookFolder.Contains("\") Then
                ' Keeps everything up to and including the last backslash: "Vol12\0003B.tif" gives
                ' "Vol12\". A value without a backslash is kept whole.
                mstrBookFolder = mstrBookFolder.Substring(0, mstrBookFolder.LastIndexOf("\") + 1)
                ' A length of 1 means only a leading "\" survived. Clearing it makes the source
                ' path plain srcPath & "\" & file.
                If mstrBookFolder.Length = 1 Then
                    mstrBookFolder = String.Empty
                End If

            End If

            If pageCount = 0 Then

                If page = 1 Then
                    ' Page 1 yields two stored pages. Page 1 comes from a name derived from
                    ' imgFile, and page 2 comes from imgFile itself, named DocNumber-0001 and
                    ' DocNumber-0002.
                    For i = 1 To 2

                        If i = 1 Then
                            Dim firstImgValidator As New ImagesValidator
                            firstImgValidator.setDocID(DocID)
                            ' Page 1 is read from the first four characters of imgFile plus
                            ' ".TIF", e.g. "0003B.tif" gives "0003.TIF". An imgFile shorter than
                            ' four characters throws here, and the document ends in the Catch, which
                            ' logs it, with nothing copied.
                            imageFileName = imgFile.Substring(0, 4) & ".TIF"

                            ' The name passed to the validator has no extension here, for example
                            ' "D100-0001".
                            fileName = docNAme & "-" & i.ToString.PadLeft(4, "0")
                            firstImgValidator.setFileName(fileName)
                            firstImgValidator.setPageNumber(i)
                            firstImgValidator.setRelativePath(yrPath)

                            ' Validate returns the Image assembled from the four setters above.
                            ' That Image, not this method, is what SetAndMoveImages stores.
                            Dim firstImage As ConversionStorage.Domain.Image = firstImgValidator.Validate
                            Call GlobalMethods.UpdateStatus("Converting images for doc " & docNAme, currentCount, totalCount, False)

                            serverImgPath = srcPath & mstrBookFolder

                            ' Source is srcPath, the book folder, a backslash and the derived
                            ' page-1 file name. The target folder is destPath plus the dated path.
                            SetAndMoveImages(firstImage, serverImgPath & "\" & imageFileName, destPath & yrPath, conDest, cpymv)
                        Else

                            Dim secondImgValidator As New ImagesValidator
                            secondImgValidator.setDocID(DocID)
                            imageFileName = imgFile
                            fileName = docNAme & "-" & i.ToString.PadLeft(4, "0")
                            secondImgValidator.setFileName(fileName)
                            secondImgValidator.setPageNumber(i)
                            secondImgValidator.setRelativePath(yrPath)

                            Dim secondImage As ConversionStorage.Domain.Image = secondImgValidator.Validate
                            Call GlobalMethods.UpdateStatus("Converting images for doc " & docNAme, currentCount, totalCount, False)
                            serverImgPath = srcPath & mstrBookFolder

                            SetAndMoveImages(secondImage, serverImgPath & "\" & imageFileName, destPath & yrPath, conDest, cpymv)
                        End If


                    Next
                Else
                    ' For any page other than 1, imgFile is taken as given and stored under that
                    ' page number, for example page 5 becomes "D100-0005".
                    Dim firstImgValidator As New ImagesValidator
                    firstImgValidator.setDocID(DocID)
                    imageFileName = imgFile
                    fileName = docNAme & "-" & page.ToString.PadLeft(4, "0")
                    firstImgValidator.setFileName(fileName)
                    firstImgValidator.setPageNumber(page)
                    firstImgValidator.setRelativePath(yrPath)

                    Dim firstImage As ConversionStorage.Domain.Image = firstImgValidator.Validate
                    Call GlobalMethods.UpdateStatus("Converting images for doc " & docNAme, currentCount, totalCount, False)
                    serverImgPath = srcPath & mstrBookFolder
                    SetAndMoveImages(firstImage, serverImgPath & "\" & imageFileName, destPath & yrPath, conDest, cpymv)
                End If

            Else
                For i = 1 To pageCount
                Next

            End If

        Catch ex As Exception
            WriteConversionLog(cLog.DocID, cLog.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred converting images", ConversionSections.Images.ToString, EventType.Exception.ToString)
        End Try

    End Sub

    Public Sub ProcessImages(ByVal dr As Odbc.OdbcDataReader, ByVal conDest As SqlClient.SqlConnection, ByVal cmdDest As SqlClient.SqlCommand, ByVal srcPath As String, ByVal destPath As String, ByVal cpymv As GlobalMethods.CopyOrMoveImage, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog), ByVal doc As Integer, ByVal page As Integer)

    End Sub

    ''' <summary>
    ''' Converts one page per call. The source file name comes from the row's ImageFileName column,
    ''' and the stored name is DocNumber plus the padded page argument.
    ''' </summary>
    Public Sub ProcessImages(ByVal dr As Odbc.OdbcDataReader, ByVal conDest As SqlClient.SqlConnection, ByVal cmdDest As SqlClient.SqlCommand, ByVal srcPath As String, ByVal destPath As String, ByVal cpymv As GlobalMethods.CopyOrMoveImage, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog), ByVal fileCount As Integer, ByVal doc As Integer, ByVal page As Integer)
        Dim sSQL As String = String.Empty
        Dim cLog As New ConversionStorage.Domain.ConversionLog

        Try

            Dim RecDate As Date
            Dim fileName As String
            Dim yrPath As String
            Dim imageFileName As String
            Dim docNAme As String
            Dim pageStr As String
            Dim sFolder As String
            Dim DocID As Integer
            Dim DeptID As Integer
            Dim sbPath As String
            Dim mstrBookFolder As String


            docNAme = String.Empty
            DocID = doc
            docNAme = dr.Item("Book")

            ' Assigning a DBNull column to a String throws InvalidCastException. A null Page or
            ' ImageFileName therefore ends this document in the Catch with nothing copied.
            pageStr = dr.Item("Page")
            fileName = dr.Item("ImageFileName")
            sSQL = "SELECT DocNumber FROM Documents WHERE DocID = " & DocID

            cmdDest.CommandText = sSQL
            docNAme = cmdDest.ExecuteScalar

            cLog.DocID = DocID
            cLog.DocNumber = docNAme
            cLog.ConversionSection = ConversionSections.Images.ToString

            sSQL = "SELECT DepartmentID FROM Documents WHERE DocID = " & DocID
            cmdDest.CommandText = sSQL

            DeptID = Val(cmdDest.ExecuteScalar & "")

            sFolder = GetDeptName(conDest, DeptID)

            RecDate = GetRecordDate(conDest, DocID)

            yrPath = sFolder & "\" & Format(RecDate, "yyyy\\MMM\\dd")


            Dim imageValidator As New ImagesValidator
            imageValidator.setDocID(DocID)
            ' The name is built from the page argument, not from the Page column: page 7 gives
            ' "D100-0007".
            imageFileName = docNAme & "-" & page.ToString.PadLeft(4, "0")
            imageValidator.setFileName(imageFileName)
            imageValidator.setPageNumber(page)
            imageValidator.setRelativePath(yrPath)
            Dim img As ConversionStorage.Domain.Image = imageValidator.Validate

            mstrBookFolder = String.Empty


            mstrBookFolder = GetDataField(dr, "Book")


            mstrBookFolder = Cleaner.cleanText(mstrBookFolder, logs, cLog)

            ' Same folder trimming as in ProcessImagesFromFile. A Book value of "Vol12\x.tif"
            ' leaves "Vol12\".
            If mstrBookFolder.Contains("\") Then
                mstrBookFolder = mstrBookFolder.Substring(0, mstrBookFolder.LastIndexOf("\") + 1)
                If mstrBookFolder.Length = 1 Then
                    mstrBookFolder = String.Empty
                End If

            End If

            Call GlobalMethods.UpdateStatus("Converting images for doc " & docNAme, currentCount, totalCount, False)


            sbPath = srcPath & mstrBookFolder

            ' Source is srcPath, the book folder, a backslash and the ImageFileName value. The
            ' destination name is the validator's file name.
            SetAndMoveImages(img, sbPath & "\" & fileName, destPath & yrPath, conDest, cpymv)

        Catch ex As Exception
            WriteConversionLog(cLog.DocID, cLog.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred converting images", ConversionSections.Images.ToString, EventType.Exception.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Converts every page of a document described by an OleDb row. DocID, DocNumber and Pages are
    ''' read from the row itself, and only DepartmentID is looked up. Source files are numbered from
    ''' fileCount, while stored pages are numbered from 1. For example, with fileCount 10 and Pages
    ''' 3, files 0011.tif, 0012.tif and 0013.tif become pages 1 to 3, named D100-0001.tif to
    ''' D100-0003.tif.
    ''' </summary>
    Public Sub ProcessImages(ByVal dr As OleDb.OleDbDataReader, ByVal conDest As SqlClient.SqlConnection, ByVal cmdDest As SqlClient.SqlCommand, ByVal srcPath As String, ByVal destPath As String, ByVal cpymv As GlobalMethods.CopyOrMoveImage, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog), ByVal fileCount As Integer)
        Dim sSQL As String = String.Empty
        Dim cLog As New ConversionStorage.Domain.ConversionLog

        Try

            Dim RecDate As Date
            Dim yrPath As String
            Dim docNAme As String
            Dim sFolder As String
            Dim DocID As Integer
            Dim DeptID As Integer
            Dim sbPath As String
            Dim mstrImageFileName As String


            docNAme = String.Empty
            DocID = 0
            docNAme = GetDataField(dr, "DocNumber")

            ' Val with "" appended gives 0 for a null or non-numeric DocID instead of throwing.
            DocID = Val(dr.Item("DocID") & "")
            cLog.DocID = DocID
            cLog.DocNumber = docNAme
            cLog.ConversionSection = ConversionSections.Images.ToString

            sSQL = "SELECT DepartmentID FROM Documents WHERE DocID = " & DocID
            cmdDest.CommandText = sSQL

            DeptID = Val(cmdDest.ExecuteScalar & "")

            sFolder = GetDeptName(conDest, DeptID)

            RecDate = GetRecordDate(conDest, DocID)

            yrPath = sFolder & "\" & Format(RecDate, "yyyy\\MMM\\dd")

            ' A null or non-numeric Pages value gives 0, so the loop below does not run. Nothing
            ' is copied and no log entry is written.
            Dim HowManyPages As Integer = Val(dr.Item("Pages") & "")
            Dim pageStr As String

            pageStr = String.Empty

            pageStr = GetDataField(dr, "Page")


            For a As Integer = 1 To HowManyPages

                Dim imageValidator As New ImagesValidator
                imageValidator.setDocID(DocID)
                ' fileCount is passed ByVal, so these increments number the source files only
                ' within this call and are not seen by the caller.
                fileCount += 1
                pageStr = fileCount.ToString.PadLeft(4, "0")
                If Not String.IsNullOrEmpty(pageStr) Then pageStr += ".tif"

                ' The destination name uses the loop index, so pages are always numbered 1 to
                ' Pages whatever fileCount started at.
                mstrImageFileName = docNAme & "-" & a.ToString.PadLeft(4, "0") & ".tif"
                imageValidator.setFileName(mstrImageFileName)
                imageValidator.setPageNumber(a)
                imageValidator.setRelativePath(yrPath)
                Dim img As ConversionStorage.Domain.Image = imageValidator.Validate

                Dim mstrBookFolder As String = String.Empty


                ' The book folder is recomputed from the same row on every pass, so it is the same
                ' for every page. cleanText also receives logs and cLog on each pass.
                mstrBookFolder = GetDataField(dr, "Book")


                mstrBookFolder = Cleaner.cleanText(mstrBookFolder, logs, cLog)

                If mstrBookFolder.Contains("\") Then
                    mstrBookFolder = mstrBookFolder.Substring(0, mstrBookFolder.LastIndexOf("\") + 1)
                    If mstrBookFolder.Length = 1 Then
                        mstrBookFolder = String.Empty
                    End If

                End If

                Call GlobalMethods.UpdateStatus("Converting images for doc " & docNAme, currentCount, totalCount, False)


                sbPath = srcPath & mstrBookFolder

                ' The source is srcPath, the book folder, a backslash and the padded fileCount
                ' file, for example "...\Vol12\\0011.tif".
                SetAndMoveImages(img, sbPath & "\" & pageStr, destPath & yrPath, conDest, cpymv)
            Next


        Catch ex As Exception
            WriteConversionLog(cLog.DocID, cLog.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred converting images", ConversionSections.Images.ToString, EventType.Exception.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Performs the same steps as the single-image SetAndMoveImages. The image is placed as
    ''' dest\img.FileName, and its row is stored if that document page is not yet recorded. When src
    ''' does not exist, nothing is copied, logged or stored.
    ''' </summary>
    Public Sub SetAndMoveImagesMIL(ByVal img As ConversionStorage.Domain.Image, ByVal src As String, ByVal dest As String, ByVal con As SqlClient.SqlConnection, ByVal cpymv As GlobalMethods.CopyOrMoveImage)
        Dim DocID As Integer
        Dim pageNumber As Integer
        Dim mstrFileName As String

        DocID = img.DocID
        pageNumber = img.PageNumber
        mstrFileName = img.FileName

        ' CreateDirectory also creates any missing parent folders of the dated path.
        If Not IO.Directory.Exists(dest) Then
            IO.Directory.CreateDirectory(dest)
        End If

        If IO.File.Exists(src) Then
            If cpymv = GlobalMethods.CopyOrMoveImage.Move Then

                Try
                    ' The source folder is captured before the move. If the move leaves it without
                    ' files, it is deleted, so moving the last page of a book folder removes that
                    ' folder.
                    Dim origDir As New IO.DirectoryInfo(src.Substring(0, src.LastIndexOf("\")))
                    IO.File.Move(src, dest & "\" & mstrFileName)
                    If origDir.GetFiles.Count = 0 Then
                        origDir.Delete()
                    End If
                Catch ex As Exception
                    ' Any exception from the move or the folder delete is logged with this text
                    ' and not rethrown. The database step below still runs.
                    frmMain.WriteLogEntry(mstrFileName & " image file already exists")
                End Try
            ElseIf cpymv = GlobalMethods.CopyOrMoveImage.CopySkip Then
                Try
                    ' With overwrite False, File.Copy throws when the target exists. The existing
                    ' file is kept and the exception is only logged.
                    IO.File.Copy(src, dest & "\" & mstrFileName, False)
                Catch ex As Exception
                    frmMain.WriteLogEntry(mstrFileName & " image file already exists")
                End Try
            Else
                ' In the overwrite mode, a failed copy onto an existing file is logged. A failed
                ' copy to a new name is not caught here and propagates to the caller, whose Catch
                ' logs it.
                If IO.File.Exists(dest & "\" & mstrFileName) Then
                    Try
                        IO.File.Copy(src, dest & "\" & mstrFileName, True)
                    Catch ex As Exception
                        frmMain.WriteLogEntry("Overwriting file " & mstrFileName)
                    End Try
                Else
                    IO.File.Copy(src, dest & "\" & mstrFileName, True)
                End If
            End If

            ' This check runs whenever the source file existed, even if the copy or move failed.
            ' Re-running a document does not add a second row for the same DocID and page.
            If Not GlobalMethods.ImageExists(con, DocID, pageNumber) Then
                ConversionStorage.DataController.Images.StoreImage(img)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Used by all the Process methods. It has the same move, copy-skip and overwrite behaviour as
    ''' SetAndMoveImagesMIL, including deleting an emptied source folder after a move and storing
    ''' the row only when ImageExists finds none.
    ''' </summary>
    Public Sub SetAndMoveImages(ByVal img As ConversionStorage.Domain.Image, ByVal src As String, ByVal dest As String, ByVal con As SqlClient.SqlConnection, ByVal cpymv As GlobalMethods.CopyOrMoveImage)
        Dim DocID As Integer
        Dim pageNumber As Integer
        Dim mstrFileName As String

        DocID = img.DocID
        pageNumber = img.PageNumber
        mstrFileName = img.FileName

        If Not IO.Directory.Exists(dest) Then
            IO.Directory.CreateDirectory(dest)
        End If

        If IO.File.Exists(src) Then
            If cpymv = GlobalMethods.CopyOrMoveImage.Move Then

                Try
                    Dim origDir As New IO.DirectoryInfo(src.Substring(0, src.LastIndexOf("\")))
                    IO.File.Move(src, dest & "\" & mstrFileName)
                    If origDir.GetFiles.Count = 0 Then
                        origDir.Delete()
                    End If
                Catch ex As Exception
                    frmMain.WriteLogEntry(mstrFileName & " image file already exists")
                End Try
            ElseIf cpymv = GlobalMethods.CopyOrMoveImage.CopySkip Then
                Try
                    IO.File.Copy(src, dest & "\" & mstrFileName, False)
                Catch ex As Exception
                    frmMain.WriteLogEntry(mstrFileName & " image file already exists")
                End Try
            Else
                If IO.File.Exists(dest & "\" & mstrFileName) Then
                    Try
                        IO.File.Copy(src, dest & "\" & mstrFileName, True)
                    Catch ex As Exception
                        frmMain.WriteLogEntry("Overwriting file " & mstrFileName)
                    End Try
                Else
                    IO.File.Copy(src, dest & "\" & mstrFileName, True)
                End If
            End If

            If Not GlobalMethods.ImageExists(con, DocID, pageNumber) Then
                ConversionStorage.DataController.Images.StoreImage(img)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Copies a list of images whose source files are numbered consecutively from srcFileVal and
    ''' padded to eight digits. For example, srcFileVal 120 with three images reads 00000120.tif,
    ''' 00000121.tif and 00000122.tif. src is joined to the file name without a separator, so it
    ''' must end in a backslash.
    ''' </summary>
    Public Sub SetAndMoveImages(ByVal images As List(Of ConversionStorage.Domain.Image), ByVal srcFileVal As Integer, ByVal src As String, ByVal dest As String, ByVal con As SqlClient.SqlConnection, ByVal cpymv As GlobalMethods.CopyOrMoveImage)
        Dim mstrImageFileName As String
        Dim DocID As Integer
        Dim pageNumber As Integer
        Dim mstrFileName As String

        ' Decrementing once before the loop lets the increment at the top of each pass give the
        ' first image srcFileVal itself.
        srcFileVal -= 1

        For Each img In images
            ' The counter advances for every image, even when its source file is missing, so later
            ' images keep their positional numbers.
            srcFileVal += 1
            mstrImageFileName = srcFileVal.ToString.PadLeft(8, "0") & ".tif"

            DocID = img.DocID
            pageNumber = img.PageNumber
            mstrFileName = img.FileName

            If Not IO.Directory.Exists(dest) Then
                IO.Directory.CreateDirectory(dest)
            End If

            If IO.File.Exists(src & mstrImageFileName) Then
                If cpymv = GlobalMethods.CopyOrMoveImage.Move Then

                    Try
                        ' Unlike the single-image version, a move here does not delete the emptied
                        ' source folder.
                        IO.File.Move(src & mstrImageFileName, dest & "\" & mstrFileName)
                    Catch ex As Exception
                        frmMain.WriteLogEntry(mstrFileName & " image file already exists")
                    End Try
                ElseIf cpymv = GlobalMethods.CopyOrMoveImage.CopySkip Then
                    Try
                        IO.File.Copy(src & mstrImageFileName, dest & "\" & mstrFileName, False)
                    Catch ex As Exception
                        frmMain.WriteLogEntry(mstrFileName & " image file already exists")
                    End Try
                Else
                    If IO.File.Exists(dest & "\" & mstrFileName) Then
                        Try
                            IO.File.Copy(src & mstrImageFileName, dest & "\" & mstrFileName, True)
                        Catch ex As Exception
                            frmMain.WriteLogEntry("Overwriting file " & mstrFileName)
                        End Try
                    Else
                        IO.File.Copy(src & mstrImageFileName, dest & "\" & mstrFileName, True)
                    End If
                End If

                If Not GlobalMethods.ImageExists(con, DocID, pageNumber) Then
                    ConversionStorage.DataController.Images.StoreImage(img)
                    ' After a new row is stored, the document's page count is refreshed from
                    ' GetDocPages. The count is updated only when a row was actually added.
                    UpdateDocPages(con, DocID, GetDocPages(con, DocID))
                End If
            End If

        Next

    End Sub

End Module
