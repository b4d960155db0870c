' Gathers the fields of one document's legal description, passes string fields through
' ValidatorUtilities with a per-field length limit, and builds a Legal from the result. Callers
' use the set methods in any order and then call Validate; DocID is the only required value and
' must be positive. Every length-checked setter takes the same log flag, logs list and log
' template, so any entries made while checking go into one list the caller owns. A null or empty
' string leaves a field's earlier value in place. Notes differ, because each call adds to the text
' stored so far.
Imports ConversionStorage.Domain
Public Class LegalsValidator

    'Constructor....empty
    Public Sub New()
    End Sub

    ''' <summary>
    ''' iDocID stays 0 until setDocID accepts a value; Validate uses that 0 to detect a missing
    ''' document ID.
    ''' </summary>
    Private iDocID As Integer = 0
    Private iAbstractNumber As Integer = 0
    Private sBlock As String = String.Empty
    Private iCityID As Integer = 0
    Private sCustom1 As String = String.Empty
    Private sCustom2 As String = String.Empty
    Private sCustom3 As String = String.Empty
    Private sLegal As String = String.Empty
    Private lLegalCompare As Long = 0
    Private iLegalSort As Integer = 0
    Private sLot As String = String.Empty
    Private sNotes As String = String.Empty
    Private iPage As Integer = 0
    Private sRange As String = String.Empty
    Private sSection As String = String.Empty
    Private iSubdivisionID As Integer = 0
    Private sSurveyName As String = String.Empty
    Private sTownship As String = String.Empty

    Public Sub setDocID(ByVal DocID As Integer)
        ' Zero and negative IDs are rejected at once, so the stored ID is either the initial 0 or
        ' a positive value.
        If DocID <= 0 Then
            Throw New ArgumentOutOfRangeException("DocID", "DocID must be greater than zero")
        End If
        iDocID = DocID
    End Sub

    Public Sub setAbstractNumber(ByVal AbstractNumber As Integer)
        iAbstractNumber = AbstractNumber
    End Sub

    ''' <summary>
    ''' Each string setter of this shape skips null or empty input and keeps the current value.
    ''' Otherwise it stores whatever checkStringForLengthError returns for the given label and
    ''' limit; the limit for Block is 4.
    ''' </summary>
    Public Sub setBlock(ByVal Block As String, _
                        ByVal logMessage As Boolean, _
                        ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                        ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Block) Then
            sBlock = ValidatorUtilities.checkStringForLengthError(Block, "Legal Block", 4, logMessage, logs, logTemplate)
        End If
    End Sub

    Public Sub setCityID(ByVal CityID As Integer)
        iCityID = CityID
    End Sub

    Public Sub setCustom1(ByVal Custom1 As String, _
                        ByVal logMessage As Boolean, _
                        ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                        ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Custom1) Then
            sCustom1 = ValidatorUtilities.checkStringForLengthError(Custom1, "Legal Custom1", 20, logMessage, logs, logTemplate)
        End If
    End Sub

    Public Sub setCustom2(ByVal Custom2 As String, _
                        ByVal logMessage As Boolean, _
                        ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                        ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Custom2) Then
            sCustom2 = ValidatorUtilities.checkStringForLengthError(Custom2, "Legal Custom2", 20, logMessage, logs, logTemplate)
        End If
    End Sub

    Public Sub setCustom3(ByVal Custom3 As String, _
                        ByVal logMessage As Boolean, _
                        ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                        ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Custom3) Then
            sCustom3 = ValidatorUtilities.checkStringForLengthError(Custom3, "Legal Custom3", 20, logMessage, logs, logTemplate)
        End If
    End Sub

    Public Sub setLegal(ByVal Legal As String, _
                        ByVal logMessage As Boolean, _
                        ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                        ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Legal) Then
            ' Legal text gets the largest limit in this class, 1024 characters, against 20 for the
            ' custom fields and 256 for the survey name.
            sLegal = ValidatorUtilities.checkStringForLengthError(Legal, "Legal", 1024, logMessage, logs, logTemplate)
        End If
    End Sub

    Public Sub setLegalCompare(ByVal LegalCompare As Long)
        lLegalCompare = LegalCompare
    End Sub

    Public Sub setLegalSort(ByVal LegalSort As Integer)
        iLegalSort = LegalSort
    End Sub

    Public Sub setLot(ByVal Lot As String, _
                        ByVal logMessage As Boolean, _
                        ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                        ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Lot) Then
            sLot = ValidatorUtilities.checkStringForLengthError(Lot, "Legal Lot", 10, logMessage, logs, logTemplate)
        End If
    End Sub

    Public Sub setNotes(ByVal Notes As String)
        ' The test is on the notes already stored, not on the new text. The first call stores
        ' Notes as given, and later calls put a line break before it, so "a" then "b" gives "a", a
        ' newline, then "b".
        If Not String.IsNullOrEmpty(sNotes) Then
            sNotes &= Environment.NewLine & Notes
        Else
            sNotes &= Notes
        End If
    End Sub

    Public Sub setPage(ByVal Page As Integer)
        iPage = Page
    End Sub

    Public Sub setRge(ByVal Range As String, _
                ByVal logMessage As Boolean, _
                ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Range) Then
            ' Range and township share a 7-character limit, and lot has 10.
            sRange = ValidatorUtilities.checkStringForLengthError(Range, "Legal Range", 7, logMessage, logs, logTemplate)
        End If
    End Sub

    Public Sub setSec(ByVal Section As String, _
                        ByVal logMessage As Boolean, _
                         ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                        ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Section) Then
            sSection = ValidatorUtilities.checkStringForLengthError(Section, "Legal Section", 2, logMessage, logs, logTemplate)
            ' Padding depends on the length of the original input, not on the stored result. A
            ' one-character section such as "7" is stored as "07"; inputs of two or more
            ' characters stay as checkStringForLengthError returned them.
            If Section.Length < 2 Then
                sSection = sSection.PadLeft(2, "0"c)
            End If
        End If
    End Sub

    Public Sub setSubdivisionID(ByVal SubdivisionID As Integer)
        iSubdivisionID = SubdivisionID
    End Sub

    Public Sub setSurveyName(ByVal SurveyName As String, _
                        ByVal logMessage As Boolean, _
                         ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                        ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(SurveyName) Then
            sSurveyName = ValidatorUtilities.checkStringForLengthError(SurveyName, "Legal SurveyName", 256, logMessage, logs, logTemplate)
        End If
    End Sub

    Public Sub setTwp(ByVal Township As String, _
                ByVal logMessage As Boolean, _
                 ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), _
                ByVal logTemplate As ConversionStorage.Domain.ConversionLog)
        If Not String.IsNullOrEmpty(Township) Then
            sTownship = ValidatorUtilities.checkStringForLengthError(Township, "Legal Towhship", 7, logMessage, logs, logTemplate)
        End If
    End Sub

    Public Function Validate() As ConversionStorage.Domain.Legal
        ' Validate refuses to build a Legal without a document ID, while every other field may
        ' keep its default. It throws ArgumentException here, unlike the
        ' ArgumentOutOfRangeException from setDocID.
        If iDocID = 0 Then
            Throw New ArgumentException("DocID needs to be set!")
        End If
        ' Fields are copied as stored, including empty strings and zeros for any setter never
        ' called. Validate can be called more than once, and each call returns a new Legal holding
        ' the current values.
        Dim c As Legal = New Legal
        c.DocID = iDocID
        c.AbstractNumber = iAbstractNumber
        c.Block = sBlock
        c.CityID = iCityID
        c.Custom1 = sCustom1
        c.Custom2 = sCustom2
        c.Custom3 = sCustom3
        c.LegalCompare = lLegalCompare
        c.LegalSort = iLegalSort
        c.Lot = sLot
        c.Notes = sNotes
        c.Page = iPage
        c.Rge = sRange
        c.Sec = sSection
        c.SubdivisionID = iSubdivisionID
        c.SurveyName = sSurveyName
        c.Twp = sTownship
        c.Legal = sLegal
        Return c
    End Function

End Class
