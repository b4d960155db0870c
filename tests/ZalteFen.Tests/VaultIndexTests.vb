''' <summary>
''' The book vault and historical index jobs on tests/data/source/vault.sql and a copy of tests/data/images,
''' whose tiny .tif files hold their own relative path as text (the jobs only copy them).
''' </summary>
Public Class VaultIndexTests
    ''' <summary>
    ''' Each xUnit test gets a fresh instance, so every test starts from its own database and image
    ''' copy.
    ''' </summary>
    Private ReadOnly db As New TestDb
    ''' <summary>
    ''' Copies only these four source folders and returns the root of the copy, which the
    ''' missing-image test deletes a file from.
    ''' </summary>
    Private ReadOnly images As String = db.CopyImages("Vault Deeds", "Vault Plats", "Index Grantor", "Index Grantee")
    ''' <summary>
    ''' Names the source database built from vault.sql; the row-insertion test writes straight into
    ''' it.
    ''' </summary>
    Private ReadOnly source As String = TestDb.Source("source/vault.sql")

    Public Sub New()
        ' Plain copy mode is the default for every test; the skip-existing test switches to the
        ' other option before clicking.
        TestDb.Window.radCopy.Checked = True
    End Sub

    Private Function Resource(ParamArray parts() As String) As String
        ' Builds paths under the Images folder of the resources directory, where the jobs create
        ' their "Book Vault" and "Historical Index" trees.
        Return Path.Combine({db.Resources, "Images"}.Concat(parts).ToArray())
    End Function

    <Fact>
    Public Sub BookVaultButtonBuildsFolderTreeAndCopiesEachPage()
        TestDb.Window.btnBookVault.PerformClick()
        Assert.Equal("Book vault: finished", TestDb.Log())
        ' Rows read as ID|Name|ParentID, with a NULL parent shown as empty: both top-level folders
        ' have no parent, and the second Book 1 hangs under Vault Plats (4), not Vault Deeds (1).
        Assert.Equal({"1|Vault Deeds|", "2|Book 1|1", "3|Book 2|1", "4|Vault Plats|", "5|Book 1|4"},
                     db.Rows("SELECT BookVaultID, Name, ParentID FROM BookVault ORDER BY BookVaultID").Select(Function(r) r(0) & "|" & r(1) & "|" & If(IsDBNull(r(2)), "", r(2))).ToArray())
        ' PageNumber restarts at 1 in each listing, while the four-digit file names keep counting
        ' across the whole job: 0003.tif is page 1 of Book 2.
        Assert.Equal({"2|Book Vault\Vault Deeds\Book 1|0001.tif|1", "2|Book Vault\Vault Deeds\Book 1|0002.tif|2",
                      "3|Book Vault\Vault Deeds\Book 2|0003.tif|1", "5|Book Vault\Vault Plats\Book 1|0004.tif|1"},
                     db.Rows("SELECT BookVaultListingID, RelativePath, FileName, PageNumber FROM BookVaultImages ORDER BY FileName").Select(Function(r) String.Join("|", r)).ToArray())
        ' The copied file's text names its source page, proving that 0002.tif came from page2 and
        ' not from another page.
        Assert.Equal("Vault Deeds/Book 1/page2", File.ReadAllText(Resource("Book Vault", "Vault Deeds", "Book 1", "0002.tif")))
        Assert.Equal("Vault Plats/Book 1/page1", File.ReadAllText(Resource("Book Vault", "Vault Plats", "Book 1", "0004.tif")))
    End Sub

    <Fact>
    Public Sub HistoricalIndexButtonBuildsListingsAndCopiesEachPage()
        TestDb.Window.btnHistoricalIndex.PerformClick()
        Assert.Equal("Historical index: finished", TestDb.Log())
        Assert.Equal({"1|Index Grantor|", "2|1900-1909|1", "3|1910-1919|1", "4|Index Grantee|", "5|1900-1909|4"},
                     db.Rows("SELECT HistoricalIndexListingID, Name, ParentID FROM HistoricalIndexListings ORDER BY HistoricalIndexListingID").Select(Function(r) r(0) & "|" & r(1) & "|" & If(IsDBNull(r(2)), "", r(2))).ToArray())
        Assert.Equal({"2|Historical Index\Index Grantor\1900-1909|0001.tif|1", "2|Historical Index\Index Grantor\1900-1909|0002.tif|2",
                      "3|Historical Index\Index Grantor\1910-1919|0003.tif|1", "5|Historical Index\Index Grantee\1900-1909|0004.tif|1"},
                     db.Rows("SELECT HistoricalIndexListingID, RelativePath, FileName, PageNumber FROM HistoricalIndexImages ORDER BY FileName").Select(Function(r) String.Join("|", r)).ToArray())
        Assert.Equal("Index Grantor/1910-1919/p1", File.ReadAllText(Resource("Historical Index", "Index Grantor", "1910-1919", "0003.tif")))
    End Sub

    ' Row 1000 gets file 1000.tif, not the 0001.tif of row 1 in the same folder.
    <Fact>
    Public Sub BookVaultGivesEveryRowAFileOfItsOwn()
        ' The 995 rows point at a file that does not exist and the last row points at page2. With
        ' the four rows from vault.sql, that last row is row 4 + 995 + 1 = 1000.
        Dim rows = Enumerable.Repeat("INSERT INTO tblBookVault (ImagePath, FileName, PageNumber) VALUES ('Vault Deeds\Book 1', 'missing.tif', 3)", 995).
            Concat({"INSERT INTO tblBookVault (ImagePath, FileName, PageNumber) VALUES ('Vault Deeds\Book 1', 'page2.tif', 3)"})
        ' The connection string's placeholders are filled in to reach the source database on
        ' localhost.
        Using con As New SqlConnection(SQLCLIENT_CONSTR.Replace("[server]", "localhost").Replace("[database]", source)), cmd As New SqlCommand(String.Join(vbLf, rows), con)
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
        TestDb.Window.btnBookVault.PerformClick()
        ' 0001.tif still holds page1, so row 1000 did not overwrite the file of row 1.
        Assert.Equal("Vault Deeds/Book 1/page1", File.ReadAllText(Resource("Book Vault", "Vault Deeds", "Book 1", "0001.tif")))
        Assert.Equal("Vault Deeds/Book 1/page2", File.ReadAllText(Resource("Book Vault", "Vault Deeds", "Book 1", "1000.tif")))
    End Sub

    ' The image copy never overwrites: a file already at the destination stays, and the page is still recorded.
    <Fact>
    Public Sub BookVaultCopySkipKeepsAnExistingFile()
        Directory.CreateDirectory(Resource("Book Vault", "Vault Deeds", "Book 1"))
        File.WriteAllText(Resource("Book Vault", "Vault Deeds", "Book 1", "0001.tif"), "earlier")
        ' Set before clicking, so the job runs in skip-existing mode.
        TestDb.Window.radCopySkip.Checked = True
        TestDb.Window.btnBookVault.PerformClick()
        Assert.Equal("earlier", File.ReadAllText(Resource("Book Vault", "Vault Deeds", "Book 1", "0001.tif")))
        Assert.Equal("Vault Deeds/Book 1/page2", File.ReadAllText(Resource("Book Vault", "Vault Deeds", "Book 1", "0002.tif")))
        ' All four pages are still counted, including the one whose file was kept.
        Assert.Equal(4, CInt(db.Scalar("SELECT COUNT(*) FROM BookVaultImages")))
    End Sub

    ' A row whose image is missing still gets its folders, but no image row and no file; the job goes on.
    <Fact>
    Public Sub HistoricalIndexSkipsARowWhoseImageIsMissing()
        ' Removes the source image behind destination 0003.tif.
        File.Delete(Path.Combine(images, "Index Grantor", "1910-1919", "p1.tif"))
        TestDb.Window.btnHistoricalIndex.PerformClick()
        Assert.Equal("Historical index: finished", TestDb.Log())
        ' The folder of the missing page still gets its listing, with the same ID 3 as in a full
        ' run.
        Assert.Equal(3, CInt(db.Scalar("SELECT HistoricalIndexListingID FROM HistoricalIndexListings WHERE Name = '1910-1919'")))
        ' The numbering is not compacted: 0003 is absent and Grantee's page keeps 0004.
        Assert.Equal({"0001.tif", "0002.tif", "0004.tif"}, db.Rows("SELECT FileName FROM HistoricalIndexImages ORDER BY FileName").Select(Function(r) r(0).ToString).ToArray())
        Assert.False(File.Exists(Resource("Historical Index", "Index Grantor", "1910-1919", "0003.tif")))
        Assert.True(Directory.Exists(Resource("Historical Index", "Index Grantor", "1910-1919")))
    End Sub
End Class
