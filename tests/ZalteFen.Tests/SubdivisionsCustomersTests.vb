''' <summary>
''' Runs the Subdivisions job against a source database and the Customers job against the text
''' folder, and checks what each stores and logs. It then drives the customer validator directly to
''' check its flag rules and length limits.
''' </summary>
Public Class SubdivisionsCustomersTests
    <Fact>
    Public Sub SubdivisionsButtonStoresEachNamedSubdivisionOnceAndSkipsNumberedNames()
        Dim db As New TestDb
        TestDb.Source("source/subdivisions.sql")
        TestDb.Window.btnSubdivisions.PerformClick()
        Assert.Equal("Subdivisions: finished", TestDb.Window.lstLog.Items.Cast(Of Object).Last())
        Dim rows = db.Rows("SELECT SubdivisionName, SubCode FROM Subdivisions ORDER BY SubdivisionID")
        ' Each named subdivision is stored once with no SubCode, and numbered names are left out.
        Assert.Equal({"BRIARWOOD ADDITION|", "OAK HILL|"}, rows.Select(Function(r) r(0) & "|" & r(1)).ToArray())
    End Sub

    <Fact>
    Public Sub CustomersButtonStoresCustomersWithTheirFlagsAndLogsOverlongOnes()
        Dim db As New TestDb
        TestDb.Window.txtSrcText.Text = Path.Combine(TestDb.Data, "text")
        TestDb.Window.btnCustomers.PerformClick()
        Assert.Equal("Customers: finished", TestDb.Window.lstLog.Items.Cast(Of Object).Last())
        Dim rows = db.Rows("SELECT Name, City, State, Zip, Contact, ExternalID, Credit, Debit FROM Customers ORDER BY CustomerID")
        ' Credit and Debit read back as Booleans, and a customer without a contact prints an empty
        ' field.
        Assert.Equal({"Abstract Title Co|Austin|TX|78701|Ann Lee|ATC|True|False",
                      "Smith Law Office|Round Rock|TX|78664|Bob Smith|SLO|False|True",
                      "Lone Star Surveyors|Tulsa|OK|74103||LSS|False|True"},
                     rows.Select(Function(r) String.Join("|", r)).ToArray())
        ' The overlong name appears only in this log comment; it is not among the three stored
        ' customers.
        Assert.Equal("Exception occurred processing customer record for A Customer Name Far Too Long For The Fifty Character Limit",
                     db.Scalar("SELECT Comment FROM ConversionLog WHERE ConversionSection = 'Customers'"))
    End Sub

    <Theory>
    <InlineData("1", True)>
    <InlineData("Y", True)>
    <InlineData("y", False)>
    <InlineData("N", False)>
    <InlineData("0", False)>
    <InlineData("", False)>
    Public Sub CustomerCreditAndDebitAreTrueOnlyForOneAndCapitalY(code As String, flag As Boolean)
        Dim v As New CustomersValidator
        v.setName("Title Co")
        v.setCredit(code)
        v.setDebit(code)
        ' Credit and debit follow the same rule, so both must equal the expected flag.
        Dim c = v.Validate(Nothing, Nothing)
        Assert.Equal({flag, flag}, {c.CustCredit, c.CustDebit})
    End Sub

    <Fact>
    Public Sub CustomerFieldsOverTheirLimitsThrowExceptEMailWhichMovesToNotes()
        Dim v As New CustomersValidator
        ' Each over-limit value throws at its setter, so none of them is kept.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() v.setName(New String("n"c, 51)))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() v.setState("TEX"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() v.setExternalID(New String("1"c, 21)))
        ' No name was accepted, so Validate returns Nothing.
        Assert.Null(v.Validate(Nothing, Nothing))
        Dim mail = New String("m"c, 101) & "@example.com"
        v.setName("Title Co")
        v.setEMail(mail)
        Dim c = v.Validate(Nothing, Nothing)
        ' An address over its limit does not throw: it is blanked and moved into Notes with an
        ' EMAIL: prefix.
        Assert.Equal("", c.CustEmail)
        Assert.Equal("EMAIL: " & mail, c.Notes)
    End Sub
End Class
