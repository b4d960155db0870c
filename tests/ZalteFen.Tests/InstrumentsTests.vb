''' <summary>
''' Runs the Instruments job from its button over the tests/data text folder, then checks the stored
''' name and code rows and the truncation logged for the long name.
''' </summary>
Public Class InstrumentsTests
    <Fact>
    Public Sub InstrumentsButtonStoresEachNamedInstrumentOnce()
        Dim db As New TestDb
        TestDb.Window.txtSrcText.Text = Path.Combine(TestDb.Data, "text")
        TestDb.Window.btnInstruments.PerformClick()
        Assert.Equal("Instruments: finished", TestDb.Log())
        Dim rows = db.Rows("SELECT Name, Code FROM Instruments ORDER BY Code")
        ' The last name is stored cut to exactly fifty characters, and no row with code 104 is
        ' expected.
        Assert.Equal({"Warranty Deed|101", "Mortgage, Real Estate|102", "Release of Lien|103", "A Very Long Instrument Name That Runs Past Fifty C|105"},
                     rows.Select(Function(r) r(0) & "|" & r(1)).ToArray())
        Assert.Equal("Truncation", db.Scalar("SELECT Type FROM ConversionLog WHERE OriginalValue LIKE 'A Very Long%'"))
    End Sub
End Class
