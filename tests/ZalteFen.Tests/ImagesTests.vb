Imports System.Windows.Forms

''' <summary>
''' The image jobs, on a copy of tests/data/images (page files of a few bytes that hold their own
''' names, schema.ini, and the KPImages.txt that the image data file job writes there) and the
''' documents of tests/data/images.sql.
''' </summary>
Public Class ImagesTests
    Private Const ImagesSql As String = "SELECT d.DocNumber, i.PageNumber, i.RelativePath, i.FileName FROM Images i JOIN Documents d ON d.DocID = i.DocID ORDER BY d.DocNumber, i.PageNumber"

    ''' <summary>A copy of the list file, schema.ini and book folders that these jobs read, and the window's image fields.</summary>
    Private Shared Function ImageFolder(db As TestDb, choice As RadioButton) As String
        TestDb.Window.chkRelated.Checked = False
        choice.Checked = True
        Return db.CopyImages("B12", "DIS1", "V1")
    End Function

    ''' <summary>Each Images row as "DocNumber page RelativePath\FileName: what that file under resource_path\Images holds".</summary>
    Private Shared Function Landed(rows As List(Of Object()), resources As String) As String()
        Return rows.Select(Function(r) $"{r(0)} {r(1)} {r(2)}\{r(3)}: " &
                               File.ReadAllText(Path.Combine(resources, "Images", CStr(r(2)).Replace("\", "/"), CStr(r(3))))).ToArray()
    End Function

    ''' <summary>Puts a file where the named folder under resource_path\Images would go, so that it cannot be made.</summary>
    Private Shared Sub Blocked(db As TestDb, ParamArray folders() As String)
        Dim blocker = Path.Combine({db.Resources, "Images"}.Concat(folders).ToArray())
        Directory.CreateDirectory(Path.GetDirectoryName(blocker))
        File.WriteAllText(blocker, "")
    End Sub

    ''' <summary>The log entries of the image jobs as "DocNumber|Comment".</summary>
    Private Shared Function Logged(db As TestDb) As String()
        Return db.Rows("SELECT DocNumber, Comment FROM ConversionLog ORDER BY ConversionLogID").Select(Function(r) $"{r(0)}|{r(1)}").ToArray()
    End Function

    Private Shared Function DataFileLines(folder As String) As String()
        Return File.ReadAllLines(Path.Combine(folder, "KPImages.txt")).OrderBy(Function(l) l).ToArray()
    End Function

    <Fact>
    Public Sub ImageDataFileButtonListsEachTifWithAKeyedNameAndItsFolder()
        Dim db As New TestDb
        Dim folder = ImageFolder(db, TestDb.Window.radCopy)
        File.Delete(Path.Combine(folder, "KPImages.txt"))
        TestDb.Window.btnImageDataFile.PerformClick()
        Assert.Equal("Image data file: finished", TestDb.Log())
        ' The sample KPImages.txt that the next jobs read is this job's output.
        Assert.Equal(DataFileLines(Path.Combine(TestDb.Data, "images")), DataFileLines(folder))
        Assert.Contains("0031A, B12, 0031A.TIF", DataFileLines(folder))
    End Sub

    <Fact>
    Public Sub RelatedListsEightCharacterNamesToo()
        Dim db As New TestDb
        Dim folder = ImageFolder(db, TestDb.Window.radCopy)
        TestDb.Window.chkRelated.Checked = True
        TestDb.Window.btnImageDataFile.PerformClick()
        Assert.Equal({"0001, V1, 0001.tif", "0002, V1, 0002.tif", "0003, V1, 0003.tif", "0031, B12, 0031.TIF", "0035, B12, 0035.TIF"},
                     DataFileLines(folder).Except(DataFileLines(Path.Combine(TestDb.Data, "images"))).ToArray())
    End Sub

    <Fact>
    Public Sub MilitaryDischargesButtonMakesADocumentPerPageNumberAndCopiesItsImages()
        Dim db As New TestDb
        db.RunFile("images.sql")
        Dim folder = ImageFolder(db, TestDb.Window.radCopy)
        Dim status As New List(Of String)
        Dim seen As EventHandler = Sub() status.Add(TestDb.Window.lblStatus.Text)
        AddHandler TestDb.Window.lblStatus.TextChanged, seen
        Threading.Thread.Sleep(1000) ' progress shows at most once a second
        TestDb.Window.btnMilitaryDischarges.PerformClick()
        RemoveHandler TestDb.Window.lblStatus.TextChanged, seen
        Assert.Equal("Military discharges: finished", TestDb.Log())
        Assert.Contains("Converting images for doc DIS10007 Percent: 33% Count: 1 (", status.FirstOrDefault(Function(s) s.StartsWith("Converting")))
        Dim docs = db.Rows("SELECT d.DocNumber, p.DeptName, d.RecordDateTime, n.Code, i.Book, i.Page FROM Documents d JOIN Departments p ON p.DeptID = d.DepartmentID JOIN DocInstruments i ON i.DocID = d.DocID JOIN Instruments n ON n.InstrumentID = i.InstrumentID WHERE p.DeptName = 'Military Discharge' ORDER BY d.DocNumber")
        Assert.Equal({"DIS10007|Military Discharge|1/1/1800|DD214|DIS1|0007", "DIS10008|Military Discharge|1/1/1800|DD214|DIS1|0008"},
                     docs.Select(Function(r) $"{r(0)}|{r(1)}|{CDate(r(2)):M/d/yyyy}|{r(3)}|{r(4)}|{r(5)}").ToArray())
        Assert.Equal({"DIS10007 1 Military Discharge\1800\Jan\01\DIS10007-0001.tif: DIS1/0007_1.tif",
                      "DIS10007 2 Military Discharge\1800\Jan\01\DIS10007-0002.tif: DIS1/0007_2.tif",
                      "DIS10008 1 Military Discharge\1800\Jan\01\DIS10008-0001.tif: DIS1/0008_1.tif"}, Landed(db.Rows(ImagesSql), db.Resources))
        Assert.True(File.Exists(Path.Combine(folder, "DIS1", "0007_1.tif")))
    End Sub

    <Fact>
    Public Sub ImagesFromFileButtonCopiesEachListedDocumentsPagesStartingFromItsFourDigitFile()
        Dim db As New TestDb
        db.RunFile("images.sql")
        ImageFolder(db, TestDb.Window.radCopy)
        TestDb.Window.btnImagesFromFile.PerformClick()
        Assert.Equal("Images from file: finished", TestDb.Log())
        Assert.Equal({"2011-31 1 Recording\2011\Mar\07\2011-31-0001: B12/0031.TIF",
                      "2011-31 2 Recording\2011\Mar\07\2011-31-0002: B12/0031A.TIF",
                      "2011-31 3 Recording\2011\Mar\07\2011-31-0003: B12/0031B.TIF",
                      "2011-35 1 Recording\2011\Mar\08\2011-35-0001: B12/0035.TIF",
                      "2011-35 2 Recording\2011\Mar\08\2011-35-0002: B12/0035A.TIF"}, Landed(db.Rows(ImagesSql), db.Resources))
    End Sub

    <Fact>
    Public Sub SecondPassLeavesTheDocumentsOfTheFirstPassAlone()
        Dim db As New TestDb
        db.RunFile("images.sql")
        Dim folder = ImageFolder(db, TestDb.Window.radCopySkip)
        ' A list made with Related checked also holds the four-digit files; the first pass takes them,
        ' so the second pass copies nothing again and each third page keeps its own file.
        File.WriteAllLines(Path.Combine(folder, "KPImages.txt"), {"0031, B12, 0031.TIF", "0031A, B12, 0031A.TIF", "0031B, B12, 0031B.TIF", "0035, B12, 0035.TIF", "0035A, B12, 0035A.TIF"})
        TestDb.Window.btnImagesFromFile.PerformClick()
        Assert.Equal("Images from file: finished", TestDb.Log())
        Dim day = Path.Combine(db.Resources, "Images", "Recording", "2011", "Mar")
        Assert.Equal("B12/0031A.TIF", File.ReadAllText(Path.Combine(day, "07", "2011-31-0003")))
        Assert.Equal("B12/0035A.TIF", File.ReadAllText(Path.Combine(day, "08", "2011-35-0003")))
    End Sub

    ' GlobalMethods takes SharedConnection's server and database from the window once, at its first
    ' use in the program (documented behaviour). The job runs in an application domain of its own, as
    ' in a program started afresh, so that the database read is this test's.
    <Fact>
    Public Sub ImagesButtonCopiesEachDocumentsPagesNumberedOnThroughItsBook()
        Dim program = AppDomain.CreateDomain("ZalteFen", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            program.DoCallBack(AddressOf ImagesButtonInAFreshProgram)
            ' The B12 documents' numbered files (0001.tif to 0005.tif) are missing: no rows. 2011-40, of B12
            ' but stored after the V1 documents, is numbered on after 2011-31 and 2011-35; 2011-31's folder
            ' cannot be made, which is logged.
            Assert.Equal({"Images: finished", "2011-31|Exception occurred converting images",
                          "1999-1 1 Recording\1999\Jun\01\1999-1-0001.tif: V1/0001.tif",
                          "1999-1 2 Recording\1999\Jun\01\1999-1-0002.tif: V1/0002.tif",
                          "1999-2 1 Recording\1999\Jun\02\1999-2-0001.tif: V1/0003.tif",
                          "2011-40 1 Recording\2011\Mar\09\2011-40-0001.tif: B12/0006.tif"}, program.GetData("result"))
        Finally
            AppDomain.Unload(program)
        End Try
    End Sub

    Private Shared Sub ImagesButtonInAFreshProgram()
        Dim db As New TestDb
        db.RunFile("images.sql")
        db.Execute("INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime, Pages) SELECT '2011-40', DeptID, '2011-03-09', 1 FROM Departments WHERE DeptName = 'Recording'")
        db.Execute("INSERT INTO DocInstruments (DocID, Book, Page) SELECT DocID, 'B12', '0040' FROM Documents WHERE DocNumber = '2011-40'")
        File.WriteAllText(Path.Combine(ImageFolder(db, TestDb.Window.radCopy), "B12", "0006.tif"), "B12/0006.tif")
        Blocked(db, "Recording", "2011", "Mar", "07")
        TestDb.Window.btnImages.PerformClick()
        AppDomain.CurrentDomain.SetData("result", {TestDb.Log()}.Concat(Logged(db)).Concat(Landed(db.Rows(ImagesSql), db.Resources)).ToArray())
    End Sub

    <Fact>
    Public Sub CopySkipKeepsAnExistingFileAndLogsItCopyReplacesIt()
        Dim db As New TestDb
        db.RunFile("images.sql")
        ImageFolder(db, TestDb.Window.radCopySkip)
        Dim existing = Path.Combine(db.Resources, "Images", "Recording", "2011", "Mar", "07", "2011-31-0001")
        Directory.CreateDirectory(Path.GetDirectoryName(existing))
        File.WriteAllText(existing, "earlier")
        TestDb.Window.btnImagesFromFile.PerformClick()
        Assert.Equal("2011-31-0001 image file already exists;Images from file: finished", TestDb.Log())
        Assert.Equal("earlier", File.ReadAllText(existing))
        Assert.Equal(5, db.Scalar("SELECT COUNT(*) FROM Images")) ' the skipped page's row is stored all the same
        TestDb.Window.radCopy.Checked = True
        TestDb.Window.btnImagesFromFile.PerformClick()
        Assert.Equal("B12/0031.TIF", File.ReadAllText(existing))
        Assert.Equal(5, db.Scalar("SELECT COUNT(*) FROM Images"))
    End Sub

    <Fact>
    Public Sub ImageJobsLogADocumentWhoseImagesCannotBeStored()
        Dim db As New TestDb
        db.RunFile("images.sql")
        ImageFolder(db, TestDb.Window.radCopy)
        ' A document without a record date has no date folder for its images.
        db.Execute("UPDATE Documents SET RecordDateTime = NULL WHERE DocNumber = '2011-35'")
        Using con = db.Connect()
            Assert.Null(GetRecordDate(con, CInt(db.Scalar("SELECT DocID FROM Documents WHERE DocNumber = '2011-35'"))))
        End Using
        Blocked(db, "Recording", "2011", "Mar", "07")
        Blocked(db, "Military Discharge")
        TestDb.Window.btnImagesFromFile.PerformClick()
        TestDb.Window.btnMilitaryDischarges.PerformClick()
        Assert.Equal({"2011-31|Exception occurred converting images", "2011-31|Exception occurred converting images", "2011-35|Exception occurred converting images",
                      "DIS10007|Exception occurred converting images", "DIS10007|Exception occurred converting images",
                      "DIS10008|Exception occurred converting images"}, Logged(db))
        Assert.Equal(0, db.Scalar("SELECT COUNT(*) FROM Images"))
    End Sub

    <Fact>
    Public Sub MoveEmptiesTheBookFolderAndAMissingFileLeavesItsDocumentWithoutImages()
        Dim db As New TestDb
        db.RunFile("images.sql")
        Dim folder = ImageFolder(db, TestDb.Window.radMove)
        File.Delete(Path.Combine(folder, "DIS1", "0008_1.tif"))
        TestDb.Window.btnMilitaryDischarges.PerformClick()
        Assert.Equal("Military discharges: finished", TestDb.Log())
        Assert.Equal({"DIS10007 1 Military Discharge\1800\Jan\01\DIS10007-0001.tif: DIS1/0007_1.tif",
                      "DIS10007 2 Military Discharge\1800\Jan\01\DIS10007-0002.tif: DIS1/0007_2.tif"}, Landed(db.Rows(ImagesSql), db.Resources))
        Assert.Equal(1, db.Scalar("SELECT COUNT(*) FROM Documents WHERE DocNumber = 'DIS10008'"))
        Assert.False(Directory.Exists(Path.Combine(folder, "DIS1")))
    End Sub
End Class
