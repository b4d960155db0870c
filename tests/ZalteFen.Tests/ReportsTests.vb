Imports System.Windows.Forms

''' <summary>
''' The four reports and the documents-without-images check, run from their buttons on the rows of
''' tests/data/reports.sql; the message box each one ends in is answered as a user would.
''' </summary>
Public Class ReportsTests
    ''' <summary>
    ''' xUnit makes a new instance per test, so each report test gets its own database, reports.sql
    ''' rows and folder.
    ''' </summary>
    Private ReadOnly db As New TestDb
    ''' <summary>
    ''' VB runs field initializers in declaration order, so db must be declared above this line for
    ''' db.Name to be set.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), db.Name, "reports")
    ''' <summary>
    ''' Report headers print this setting in upper case, so the expected titles are built from the
    ''' same setting.
    ''' </summary>
    Private ReadOnly county As String = ZalteFen.My.MySettings.Default.ProjectCounty.ToUpper()

    Public Sub New()
        db.RunFile("reports.sql")
        Directory.CreateDirectory(folder)
        TestDb.Window.txtReportPath.Text = folder
    End Sub

    ''' <summary>Presses the button, pressing in turn the named buttons of the message boxes it shows.</summary>
    Private Shared Sub Click(button As Button, ParamArray answers() As String)
        ' Answers are used in order, and each tick looks for a button whose text matches the next
        ' one.
        Dim pending As New Queue(Of String)(answers)
        ' A Windows Forms timer ticks on the UI thread, so it still fires while a modal message
        ' box runs its own message loop inside PerformClick.
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       ' The first modal open form is taken as the box. If none is
                                       ' showing yet, or it lacks the button, the tick returns and
                                       ' tries again 50 ms later.
                                       Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal)
                                       Dim choice = box?.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text = pending.Peek())
                                       If choice Is Nothing Then Return
                                       pending.Dequeue()
                                       ' The timer stops before the last click, so no later tick
                                       ' calls Peek on an empty queue, which would throw.
                                       If pending.Count = 0 Then timer.Stop()
                                       choice.PerformClick()
                                   End Sub
            timer.Start()
            ' The assertions below rely on this call returning only after the job's last message
            ' box has been answered.
            button.PerformClick()
        End Using
        ' An answer still queued means a message box the caller expected never appeared.
        Assert.Empty(pending)
        Assert.EndsWith(": finished", TestDb.Window.lstLog.Items(TestDb.Window.lstLog.Items.Count - 1).ToString)
    End Sub

    ''' <summary>The lines of a report file, without the blank ones.</summary>
    Private Function Report(name As String) As String()
        ' Blank lines are dropped, so the expected arrays list only lines with text.
        Return File.ReadAllLines(Path.Combine(folder, name)).Where(Function(l) l <> "").ToArray()
    End Function

    <Fact>
    Public Sub BalancingReportCountsTheRowsAndListsTheGapsPerDepartment()
        ' Stale balancing rows are seeded to show that the report removes earlier results before
        ' writing its own.
        db.Execute("INSERT INTO ConversionLog (Type, Comment) VALUES ('Record Balancing', 'stale')")
        db.Execute("INSERT INTO ConvReviewMissingDocsDB (DocNumber) VALUES ('stale')")
        Click(TestDb.Window.btnBalancingReport, "OK")
        Dim lines = Report("BalancingReport.txt")
        ' Each line is looked for anywhere in the report, so order and extra lines go unchecked.
        ' For example, 2 records with receipts plus 3 without make the 5 converted.
        For Each line In {"-------------- CONVERSION STATS FOR " & county & " ----------------", "Number of Index Records Converted: 5",
                          "First Recorded document date and time: 3/4/2019 9:15:00 AM", "Last Recorded document date and time:  8/7/2020 4:45:00 PM",
                          "Instrument types converted: 4", "Total Receipts: 2", "Records with no receipts: 3", "Total Legals: 3",
                          "Records with no Legals: 3", "Number of Subdivisions converted: 1", "Number of Cities converted: 2",
                          "Total Related Docs: 1", "Total Grantors: 3", "Total Grantees: 3", "Records with no parties: 2",
                          "Records with no grantors: 2", "Records with no grantees: 3", "Total Images: 4",
                          "Number of Records without Images: 2", "103       Release of Lien", "2019           3", "2020           2",
                          "2019                 3                  1                   2                 2",
                          "2020                 2                  2                   0                 2",
                          "Marriage               2                    1                 1              1",
                          "Recording               3                    2                 1              3",
                          "       1       Marriage", "       3       Recording"}
            Assert.Contains(line, lines)
        Next
        ' Scalar returns the COUNT boxed as an Integer, so it equals the literal 0.
        Assert.Equal(0, db.Scalar("SELECT COUNT(*) FROM ConversionLog WHERE Comment = 'stale'"))
        ' Each stat is also logged as a Record Balancing row, with its value as text in NewValue.
        Assert.Equal("5", db.Scalar("SELECT NewValue FROM ConversionLog WHERE Type = 'Record Balancing' AND Comment = 'Number of Index Records Converted'"))
        ' A gap row holds the number before the gap, the next expected number and the number
        ' actually found, plus the document's ID, department and recording date. For example, 1002
        ' followed by 1005 means 1003 was expected.
        Assert.Equal({"1002|1003|1005|2|1|2019-11-20 14:30", "9|10|11|4|4|2019-05-06 11:00"},
                     db.Rows("SELECT DocNumber, ExpectedNextDocNumber, NextDocNumber, DocID, DepartmentID, RecordingDate FROM ConvReviewMissingDocsDB ORDER BY DocID").
                         Select(Function(r) String.Join("|", r.Take(5)) & "|" & CDate(r(5)).ToString("yyyy-MM-dd HH:mm")).ToArray())
    End Sub

    <Fact>
    Public Sub BalancingReportLeavesOutADocumentWithoutDateOrPaddedNumber()
        ' A document with neither a recording date nor a padded number must leave the first and
        ' last dates unchanged.
        db.Execute("INSERT INTO Documents (DocNumber, DepartmentID) VALUES ('1003', 1)")
        Click(TestDb.Window.btnBalancingReport, "OK")
        Dim lines = Report("BalancingReport.txt")
        Assert.Contains("First Recorded document date and time: 3/4/2019 9:15:00 AM", lines)
        Assert.Contains("Last Recorded document date and time:  8/7/2020 4:45:00 PM", lines)
        Assert.Contains("           1", lines)
        ' The gap count stays at 2 even though a document numbered 1003 now exists.
        Assert.Equal(2, db.Scalar("SELECT COUNT(*) FROM ConvReviewMissingDocsDB"))
    End Sub

    <Fact>
    Public Sub TitlesReportCountsTitlesAndLiens()
        Click(TestDb.Window.btnTitlesReport, "OK")
        ' Equal on the whole array means the report must have exactly these lines, in this order.
        Assert.Equal({"------------------- TITLES AND LIENS COUNTS FOR " & county & " ------------------", "Number of Titles: 3",
                      "Earliest issued title date and time: 2/1/2018 9:00:00 AM", "Latest issued title date and time: 12/31/2021 5:30:00 PM",
                      "Number of cancelled titles: 1", "Number of liens for titles: 2"}, Report("TitlesBalancingReport.txt"))
    End Sub

    <Fact>
    Public Sub MarriageLicenseReportCountsLicensesWithBothParties()
        Click(TestDb.Window.btnMarriageLicenseReport, "OK")
        ' Two licenses, each counted with both a party 1 and a party 2.
        Assert.Equal({"------------------- MARRIAGE LICENSE COUNTS FOR " & county & "  ------------------", "Marriage License totals",
                      "Licenses         Party 1 Count   Party 2 Count", "--------------   --------------- -------------",
                      "             2                 2             2"}, Report("MarriageLicenseBalancingReport.txt"))
    End Sub

    <Fact>
    Public Sub DocCountsReportCountsDocumentsPerInstrument()
        Click(TestDb.Window.btnDocCountsReport, "OK")
        ' There is one row per instrument code, with its earliest and latest recording times and
        ' its count. The counts add up to the 5 converted records.
        Assert.Equal({"------------------- DOC COUNTS FOR " & county & " ------------------", "Doc counts by instrument code:",
                      "TYPE                      MINRECDATE               MAXRECDATE                     COUNT",
                      "------------------------- ------------------------ ------------------------ -----------",
                      "101                       3/4/2019 9:15:00 AM       1/15/2020 10:00:00 AM              2",
                      "102                       11/20/2019 2:30:00 PM     11/20/2019 2:30:00 PM              1",
                      "200                       5/6/2019 11:00:00 AM      8/7/2020 4:45:00 PM                2"}, Report("DocCountsReport.txt"))
    End Sub

    <Fact>
    Public Sub DocumentsWithoutImagesAreLoggedOnOkOnly()
        ' Cancel on the first box must log nothing; the second press answers OK to both boxes.
        Click(TestDb.Window.btnDocsWithoutImages, "Cancel", "OK")
        Assert.Equal(0, db.Scalar("SELECT COUNT(*) FROM ConversionLog"))
        Click(TestDb.Window.btnDocsWithoutImages, "OK", "OK")
        ' Only the two documents without images, 1002 and 9, are logged.
        Assert.Equal({"2|1002", "4|9"}, db.Rows("SELECT DocID, DocNumber FROM ConversionLog WHERE Type = 'No Image Converted' ORDER BY DocID").Select(Function(r) r(0) & "|" & r(1)).ToArray())
    End Sub
End Class
