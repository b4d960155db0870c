''' <summary>
''' The parsing, cleaning and truncation rules that every job runs its source values through.
''' </summary>
Public Class RulesTests
    ''' <summary>
    ''' A new list per test instance, so each test starts with no log entries.
    ''' </summary>
    Private ReadOnly logs As New List(Of ConversionLog)
    ''' <summary>
    ''' DocNumber and section are copied from this template into each log entry, as the DocNumber
    ''' check shows.
    ''' </summary>
    Private ReadOnly template As New ConversionLog With {.DocNumber = "1001", .ConversionSection = "Documents"}

    <Fact>
    Public Sub CleanTextRemovesControlCharactersAndLogsTheChange()
        ' Chr(1) and the trailing CR LF are removed while the inner space stays.
        Assert.Equal("AB C", Cleaner.cleanText("A" & Chr(1) & "B C" & vbCrLf, logs, template))
        Assert.Equal("Data Correction", logs.Single().Type.Replace("_", " "))
        Assert.Equal("1001", logs.Single().DocNumber)
        ' Clean input comes back unchanged and adds no log entry.
        Assert.Equal("plain text", Cleaner.cleanText("plain text", logs, template))
        Assert.Single(logs)
        ' Nothing comes back as an empty string, not as Nothing.
        Assert.Equal("", Cleaner.cleanText(Nothing, logs, template))
    End Sub

    <Fact>
    Public Sub LengthCheckTruncatesAndLogsOrThrows()
        Dim value As New String("x"c, 62)
        ' 62 characters against a limit of 50 come back as the first 50, with the full value
        ' logged as OriginalValue.
        Assert.Equal(New String("x"c, 50), ValidatorUtilities.checkStringForLengthError(value, "Notes", 50, True, logs, template))
        Assert.Equal(value, logs.Single().OriginalValue)
        Assert.Equal(50, logs.Single().NewValue.Length)
        ' With logging off, the same value throws instead of being cut.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() ValidatorUtilities.checkStringForLengthError(value, "Notes", 50, False, logs, template))
        Assert.Equal("short", ValidatorUtilities.checkStringForLengthError("short", "Notes", 50, False, logs, template))
        ' The limit applies to the cleaned value, which is what comes back.
        Assert.Equal(New String("x"c, 50), ValidatorUtilities.checkStringForLengthError(New String("x"c, 50) & vbCrLf, "Notes", 50, False, logs, template))
    End Sub

    <Fact>
    Public Sub ValidatorTruncatesWithLogsAndThrowsWithout()
        Dim v As New SubdivisionsValidator
        ' 85 characters are cut to the 70-character subdivision limit, with one log entry.
        v.setSubdivisionName(New String("s"c, 85), True, logs, template)
        Assert.Equal(70, v.Validate().Name.Length)
        Assert.Single(logs)
        ' The overload without log arguments throws ArgumentException instead.
        Assert.Throws(Of ArgumentException)(Sub() v.setSubdivisionName(New String("s"c, 85)))
    End Sub

    <Fact>
    Public Sub ParseDateTimeReadsDatesAndLogsOrThrowsOnBadText()
        ' DATE_FORMAT_TIME reads a 12-hour time, and a date given without a time parses to
        ' midnight.
        Assert.Equal(New Date(2001, 3, 7, 16, 5, 9), ParseDateTime("3/7/2001 4:05:09 PM", DATE_FORMAT_TIME, "RecordDate", True, Nothing, logs, template).Value)
        Assert.Equal(New Date(1999, 3, 7), ParseDateTime("3/7/1999", DATE_FORMAT_TIME, "RecordDate", True, Nothing, logs, template).Value)
        Assert.Empty(logs)
        Dim fallback As Date? = New Date(1800, 1, 1)
        ' With logging on, text that does not parse returns the fallback and logs Invalid Date.
        Assert.Equal(fallback, ParseDateTime("not a date", DATE_FORMAT, "RecordDate", True, fallback, logs, template))
        Assert.Equal("Invalid Date", logs.Single().Comment)
        ' Month 13 throws, and the message names the field.
        Dim ex = Assert.Throws(Of ArgumentException)(Function() ParseDateTime("13/45/2001", DATE_FORMAT, "RecordDate"))
        Assert.Contains("RecordDate", ex.Message)
        ' Blank text yields Nothing rather than an error.
        Assert.Null(ParseDateTime("  ", DATE_FORMAT, "RecordDate"))
        ' A yyyyMMdd date is joined with an h:mm time, so 19990307 and 9:30 give 7 March 1999 at
        ' 09:30.
        Assert.Equal(New Date(1999, 3, 7, 9, 30, 0), FormatDateTimeFromString("19990307", "9:30", "A"))
    End Sub

    <Fact>
    Public Sub PreSqlServerDatesAreRejected()
        ' 1753 is the first year SQL Server's datetime can hold, so an earlier year throws when no
        ' fallback is given.
        Assert.Throws(Of ArgumentException)(Function() ParseDateTime("5/1/1700", DATE_FORMAT, "DocumentDate"))
        Dim fallback As Date? = New Date(1800, 1, 1)
        Assert.Equal(fallback.Value, ParseDateTime("5/1/1700", DATE_FORMAT, "DocumentDate", True, fallback, logs, template).Value)
        Assert.Equal("Pre 1/1/1753 Date Value", logs.Single().Comment)
    End Sub

    <Fact>
    Public Sub ParseIntegerAndDecimalFollowTheirRules()
        ' Surrounding spaces are trimmed and the minus sign is kept.
        Assert.Equal(-42, ParseInteger(" -42 ", "Pages"))
        Assert.Throws(Of ArgumentException)(Function() ParseInteger("", "Pages"))
        ' With logging on, text that is not a number gives the default 7 and logs Invalid Integer.
        Assert.Equal(7, ParseInteger("x", "Pages", True, 7, logs, template))
        Assert.Equal("Invalid Integer", logs.Single().Comment)
        Assert.Equal(12.5D, ParseDecimal("12.50", "Fee").Value)
        ' Only positive amounts are parsed; the rest keep the default without a log entry.
        Assert.Equal(3D, ParseDecimal("-5", "Fee", True, 3D, logs, template).Value)
        ' A leading currency sign is not accepted either, so 3 comes back.
        Assert.Equal(3D, ParseDecimal("$12.50", "Fee", True, 3D, logs, template).Value)
        ' Two decimal points throw when no fallback is given.
        Assert.Throws(Of ArgumentException)(Function() ParseDecimal("12.5.0", "Fee"))
        ' The only entry left in the log is the Invalid Integer one.
        Assert.Single(logs)
    End Sub
End Class
