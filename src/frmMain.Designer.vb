<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents txtDestSql, txtDestDatabase, txtSharedServer, txtSrcServer, txtSrcDatabase, txtSrcText, txtSrcImages, txtReportPath As TextBox
    Friend WithEvents cboDepartments As ComboBox
    Friend WithEvents grpImages, grpDocs, grpJobs As GroupBox
    Friend WithEvents radCopy, radCopySkip, radMove, radAddDocs, radUpdateDocs As RadioButton
    Friend WithEvents chkDataTable, chkRelated As CheckBox
    Friend WithEvents lstLog As ListBox
    Friend WithEvents lblStatus As Label
    Friend WithEvents btnLoadDepartments, btnInstruments, btnSubdivisions, btnCustomers, btnDocuments, btnParties, btnLegals,
        btnMilitaryDischarges, btnMarriageLicenses, btnImages, btnImageDataFile, btnImagesFromFile, btnBookVault,
        btnHistoricalIndex, btnBirths, btnDeaths, btnBirthsAndDeaths, btnBalancingReport, btnTitlesReport,
        btnMarriageLicenseReport, btnDocCountsReport, btnDocsWithoutImages As Button

    ' Plain absolute layout: the fields on the left, the job buttons on the right, the log below.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        txtDestSql = AddField(0, "Destination server", "localhost")
        txtDestDatabase = AddField(1, "Destination database", "")
        txtSharedServer = AddField(2, "Shared server", "localhost")
        txtSrcServer = AddField(3, "Source server", "localhost")
        txtSrcDatabase = AddField(4, "Source database", "")
        txtSrcText = AddField(5, "Source text folder", "")
        txtSrcImages = AddField(6, "Image folder", "")
        txtReportPath = AddField(7, "Report folder", "")
        Me.Controls.Add(New Label With {.Text = "Department", .Location = New Point(12, 231), .AutoSize = True})
        cboDepartments = New ComboBox With {.Location = New Point(160, 228), .Width = 180}
        btnLoadDepartments = New Button With {.Text = "Load departments", .Location = New Point(346, 226), .Size = New Size(124, 25)}
        grpImages = New GroupBox With {.Text = "Images", .Location = New Point(12, 262), .Size = New Size(458, 50)}
        radCopy = AddOption(grpImages, 10, "Copy", True)
        radCopySkip = AddOption(grpImages, 120, "Copy, skip existing", False)
        radMove = AddOption(grpImages, 300, "Move", False)
        grpDocs = New GroupBox With {.Text = "Documents", .Location = New Point(12, 316), .Size = New Size(458, 50)}
        radAddDocs = AddOption(grpDocs, 10, "Add documents", True)
        radUpdateDocs = AddOption(grpDocs, 200, "Update documents", False)
        chkDataTable = New CheckBox With {.Text = "Count source rows through a data table", .Location = New Point(14, 372), .AutoSize = True}
        chkRelated = New CheckBox With {.Text = "Image data file: related images (8-character names)", .Location = New Point(14, 396), .AutoSize = True}
        grpJobs = New GroupBox With {.Text = "Jobs", .Location = New Point(486, 8), .Size = New Size(502, 336)}
        btnInstruments = AddJob(0, "Instruments")
        btnSubdivisions = AddJob(1, "Subdivisions")
        btnCustomers = AddJob(2, "Customers")
        btnDocuments = AddJob(3, "Documents")
        btnParties = AddJob(4, "Parties")
        btnLegals = AddJob(5, "Legals")
        btnMilitaryDischarges = AddJob(6, "Military discharges")
        btnMarriageLicenses = AddJob(7, "Marriage licenses")
        btnImages = AddJob(8, "Images")
        btnImageDataFile = AddJob(9, "Image data file")
        btnImagesFromFile = AddJob(10, "Images from file")
        btnBookVault = AddJob(11, "Book vault")
        btnHistoricalIndex = AddJob(12, "Historical index")
        btnBirths = AddJob(13, "Births")
        btnDeaths = AddJob(14, "Deaths")
        btnBirthsAndDeaths = AddJob(15, "Births and deaths")
        btnBalancingReport = AddJob(16, "Balancing report")
        btnTitlesReport = AddJob(17, "Titles report")
        btnMarriageLicenseReport = AddJob(18, "Marriage license report")
        btnDocCountsReport = AddJob(19, "Document counts report")
        btnDocsWithoutImages = AddJob(20, "Documents without images")
        lstLog = New ListBox With {.Location = New Point(12, 424), .Size = New Size(976, 232), .HorizontalScrollbar = True, .IntegralHeight = False}
        lblStatus = New Label With {.Text = "Ready", .Location = New Point(12, 664), .Size = New Size(976, 20)}
        Me.Controls.AddRange(New Control() {cboDepartments, btnLoadDepartments, grpImages, grpDocs, chkDataTable, chkRelated, grpJobs, lstLog, lblStatus})
        Me.ClientSize = New Size(1000, 692)
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "ZalteFen conversion"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Private Function AddField(ByVal row As Integer, ByVal caption As String, ByVal value As String) As TextBox
        Dim field As New TextBox With {.Text = value, .Location = New Point(160, 12 + row * 27), .Width = 310}
        Me.Controls.Add(New Label With {.Text = caption, .Location = New Point(12, 15 + row * 27), .AutoSize = True})
        Me.Controls.Add(field)
        Return field
    End Function

    Private Function AddOption(ByVal group As GroupBox, ByVal x As Integer, ByVal caption As String, ByVal checked As Boolean) As RadioButton
        Dim choice As New RadioButton With {.Text = caption, .Location = New Point(x, 20), .AutoSize = True, .Checked = checked}
        group.Controls.Add(choice)
        Return choice
    End Function

    Private Function AddJob(ByVal index As Integer, ByVal caption As String) As Button
        Dim job As New Button With {.Text = caption, .Location = New Point(10 + (index Mod 3) * 164, 22 + (index \ 3) * 44), .Size = New Size(158, 40)}
        grpJobs.Controls.Add(job)
        Return job
    End Function
End Class
