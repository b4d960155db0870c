Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports ConversionStorage

''' <summary>
''' The main window. Each job button opens the destination (SQLCLIENT_CONSTR) and the source its
''' routine reads, runs the routine and closes them again; a failure goes to the log list and the
''' status line. Nothing here touches a database until a button is pressed.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' Scrolls the list so the entry just added is the last one in view. With 5 items, TopIndex is
    ''' set to 4.
    ''' </summary>
    Public Sub WriteLogEntry(ByVal msg As String)
        lstLog.Items.Add(msg)
        lstLog.TopIndex = lstLog.Items.Count - 1
    End Sub

    ' The jobs let window messages through (UpdateStatus calls DoEvents), so the buttons are off
    ' while one runs.
    Private Sub Run(ByVal name As String, ByVal job As Action)
        ' btnLoadDepartments is switched off separately from grpJobs, so it also cannot start a
        ' second job while one runs.
        grpJobs.Enabled = False
        btnLoadDepartments.Enabled = False
        lblStatus.Text = name & ": running"
        Try
            ' Any exception from the job lands in the Catch below. That includes a connection that
            ' fails to open in RunDest, RunSql or RunText, so a job stops at its first uncaught
            ' exception.
            job()
            WriteLogEntry(name & ": finished")
            lblStatus.Text = name & ": finished"
        Catch ex As Exception
            ' The inner message is added in parentheses when there is one, e.g. "Births: outer
            ' (inner)". The status line shows only the outer message.
            WriteLogEntry(name & ": " & ex.Message & If(ex.InnerException Is Nothing, "", " (" & ex.InnerException.Message & ")"))
            lblStatus.Text = name & " failed: " & ex.Message
        Finally
            ' Running this in Finally brings the buttons back after a failure too, so a failed job
            ' never leaves the window locked.
            grpJobs.Enabled = True
            btnLoadDepartments.Enabled = True
        End Try
    End Sub

    Private Sub RunDest(ByVal name As String, ByVal job As Action(Of SqlConnection))
        Run(name, Sub()
                      ' The [server] and [database] placeholders in SQLCLIENT_CONSTR are filled
                      ' from the text boxes. With server "S1" and database "D1", each placeholder
                      ' becomes that text. VB Replace compares case-sensitively by default, so the
                      ' placeholders must appear in that exact case.
                      Using dest As New SqlConnection(Replace(Replace(SQLCLIENT_CONSTR, "[server]", txtDestSql.Text), "[database]", txtDestDatabase.Text))
                          dest.Open()
                          ' DataController is given the same server and database before job
                          ' starts. The routines' DataController calls, such as
                          ' ConversionLogProvider and StoreConversionKey, therefore come after it.
                          DataController.CreateConnectionString(txtDestSql.Text, txtDestDatabase.Text)
                          ' dest is disposed by the Using when job returns or throws.
                          job(dest)
                      End Using
                  End Sub)
    End Sub

    ' The source database through OLE DB (SQL_CONSTR).
    Private Sub RunSql(ByVal name As String, ByVal job As Action(Of OleDbConnection, SqlConnection))
        RunDest(name, Sub(dest)
                          ' The source is opened inside the destination's Using, so a destination
                          ' that fails to open means the source is never opened. The source is
                          ' closed before the destination.
                          Using src As New OleDbConnection(Replace(Replace(SQL_CONSTR, "[server]", txtSrcServer.Text), "[database]", txtSrcDatabase.Text))
                              src.Open()
                              job(src, dest)
                          End Using
                      End Sub)
    End Sub

    ' A folder of text files through the ODBC text driver (TEXT_CONSTR).
    Private Sub RunText(ByVal name As String, ByVal folder As String, ByVal job As Action(Of OdbcConnection, SqlConnection))
        RunDest(name, Sub(dest)
                          ' The folder is appended directly to the end of TEXT_CONSTR, with
                          ' nothing added between them.
                          Using src As New OdbcConnection(TEXT_CONSTR & folder)
                              src.Open()
                              job(src, dest)
                          End Using
                      End Sub)
    End Sub

    Private Sub btnLoadDepartments_Click(sender As Object, e As EventArgs) Handles btnLoadDepartments.Click
        RunDest("Load departments", Sub(dest)
                                        ' Clearing first keeps repeated presses from listing each
                                        ' department twice.
                                        cboDepartments.Items.Clear()
                                        ' The command and reader share one Using and are disposed
                                        ' together before dest closes.
                                        Using cmd As New SqlCommand("SELECT DeptName FROM Departments ORDER BY DeptName", dest), rdr As SqlDataReader = cmd.ExecuteReader()
                                            While rdr.Read()
                                                cboDepartments.Items.Add(rdr(0).ToString)
                                            End While
                                        End Using
                                    End Sub)
    End Sub

    Private Sub btnInstruments_Click(sender As Object, e As EventArgs) Handles btnInstruments.Click
        ' Like Customers, Marriage licenses, Births and Deaths, this reads its text tables (such
        ' as BIRTH.txt in ConvertBirth) from the txtSrcText folder.
        RunText("Instruments", txtSrcText.Text, AddressOf ConvertInstruments)
    End Sub

    Private Sub btnSubdivisions_Click(sender As Object, e As EventArgs) Handles btnSubdivisions.Click
        RunSql("Subdivisions", AddressOf ConvertSubdivisions)
    End Sub

    Private Sub btnCustomers_Click(sender As Object, e As EventArgs) Handles btnCustomers.Click
        RunText("Customers", txtSrcText.Text, AddressOf ConvertCustomers)
    End Sub

    Private Sub btnDocuments_Click(sender As Object, e As EventArgs) Handles btnDocuments.Click
        RunSql("Documents", Sub(src, dest)
                                ' Documents needs three connections: OLE DB source, text folder
                                ' and destination. The text connection opens last and closes
                                ' first.
                                Using text As New OdbcConnection(TEXT_CONSTR & txtSrcText.Text)
                                    text.Open()
                                    ConvertDocuments(src, text, dest)
                                End Using
                            End Sub)
    End Sub

    Private Sub btnParties_Click(sender As Object, e As EventArgs) Handles btnParties.Click
        RunSql("Parties", AddressOf ConvertParties)
    End Sub

    Private Sub btnLegals_Click(sender As Object, e As EventArgs) Handles btnLegals.Click
        RunSql("Legals", AddressOf ConvertLegals)
    End Sub

    ' KPImages.txt, which these two read, is written into the image folder.
    Private Sub btnMilitaryDischarges_Click(sender As Object, e As EventArgs) Handles btnMilitaryDischarges.Click
        RunText("Military discharges", txtSrcImages.Text, AddressOf ConvertMilitaryDischarge)
    End Sub

    Private Sub btnImagesFromFile_Click(sender As Object, e As EventArgs) Handles btnImagesFromFile.Click
        RunText("Images from file", txtSrcImages.Text, AddressOf ConvertImagesFromFile)
    End Sub

    Private Sub btnMarriageLicenses_Click(sender As Object, e As EventArgs) Handles btnMarriageLicenses.Click
        RunText("Marriage licenses", txtSrcText.Text, AddressOf ConvertMarriageLicenses)
    End Sub

    ' ConvertImages reads the destination's documents through SharedConnection.
    Private Sub btnImages_Click(sender As Object, e As EventArgs) Handles btnImages.Click
        RunDest("Images", Sub(dest)
                              Dim src As OleDbConnection = SharedConnection
                              ConvertImages(src, dest)
                              ' This source is closed here after ConvertImages returns, rather
                              ' than by a Using as in RunSql and RunText.
                              src.Close()
                          End Sub)
    End Sub

    Private Sub btnImageDataFile_Click(sender As Object, e As EventArgs) Handles btnImageDataFile.Click
        ' This job gets no connection from Run. Only the buttons and status handling apply.
        Run("Image data file", AddressOf CreateImageDataFile)
    End Sub

    Private Sub btnBookVault_Click(sender As Object, e As EventArgs) Handles btnBookVault.Click
        RunSql("Book vault", AddressOf ConvertBookVault)
    End Sub

    Private Sub btnHistoricalIndex_Click(sender As Object, e As EventArgs) Handles btnHistoricalIndex.Click
        RunSql("Historical index", AddressOf ConvertHistoricalIndex)
    End Sub

    Private Sub btnBirths_Click(sender As Object, e As EventArgs) Handles btnBirths.Click
        RunText("Births", txtSrcText.Text, AddressOf ConvertBirth)
    End Sub

    Private Sub btnDeaths_Click(sender As Object, e As EventArgs) Handles btnDeaths.Click
        RunText("Deaths", txtSrcText.Text, AddressOf ConvertDeath)
    End Sub

    Private Sub btnBirthsAndDeaths_Click(sender As Object, e As EventArgs) Handles btnBirthsAndDeaths.Click
        ' ConvertBirthAndDeath runs the birth and death passes within this one job and one
        ' destination connection.
        RunText("Births and deaths", txtSrcText.Text, AddressOf ConvertBirthAndDeath)
    End Sub

    Private Sub btnBalancingReport_Click(sender As Object, e As EventArgs) Handles btnBalancingReport.Click
        ' All four reports take their path from txtReportPath and read through dest only.
        RunDest("Balancing report", Sub(dest) DoConversionReport(dest, txtReportPath.Text))
    End Sub

    Private Sub btnTitlesReport_Click(sender As Object, e As EventArgs) Handles btnTitlesReport.Click
        RunDest("Titles report", Sub(dest) DoTitlesBalancingReport(dest, txtReportPath.Text))
    End Sub

    Private Sub btnMarriageLicenseReport_Click(sender As Object, e As EventArgs) Handles btnMarriageLicenseReport.Click
        RunDest("Marriage license report", Sub(dest) DoMarriageLicenseBalanceReport(dest, txtReportPath.Text))
    End Sub

    Private Sub btnDocCountsReport_Click(sender As Object, e As EventArgs) Handles btnDocCountsReport.Click
        RunDest("Document counts report", Sub(dest) DoDocCountsReport(dest, txtReportPath.Text))
    End Sub

    Private Sub btnDocsWithoutImages_Click(sender As Object, e As EventArgs) Handles btnDocsWithoutImages.Click
        ' FindDocumentsWithoutImages needs only the destination, so RunDest passes it dest and no
        ' source.
        RunDest("Documents without images", AddressOf FindDocumentsWithoutImages)
    End Sub
End Class
