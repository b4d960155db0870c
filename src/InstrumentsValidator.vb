''' <summary>
''' Collects an instrument's name and code, shortens each to a fixed maximum length (50 and 15
''' characters), and builds an Instrument from them. Callers first set the name and code, passing
''' one shared list that receives a truncation ConversionLog entry whenever a value is cut. Validate
''' then copies the stored name and code into a new Instrument. Both values start as empty strings,
''' so calling Validate before either setter gives an Instrument with an empty name and code.
''' </summary>
Public Class InstrumentsValidator

    'Constructor....empty
    Public Sub New()
    End Sub

    Private iBookTypeID As Integer = 0
    Private iFeeStructureID As Integer = 0
    Private sName As String = String.Empty
    Private sCode As String = String.Empty
    Private bIsDocumentType As Boolean = True
    Private sParty1 As String = String.Empty
    Private sParty2 As String = String.Empty
    Private bActive As Boolean = True
    Private bCanRelease As Boolean = False
    Private bRestricted As Boolean = False
    Private iFieldGroupID As Integer = 0
    Private bShowMainTab As Boolean = True
    Private bShowFeeTab As Boolean = True
    Private bShowRelatingTab As Boolean = True
    Private bShowLegalsTab As Boolean = True
    Private bShowExtendedTab As Boolean = True
    Private bShowAssessorTab As Boolean = True
    Private bShowCollateralTab As Boolean = True
    Private sDocLabel As String = String.Empty
    Private bLienSearch As Boolean = False
    Private iWorkflowSchemaID As Integer = 0
    Private sDocLabel2 As String = String.Empty
    Private bSalesReport As Boolean = False
    Private beRecord As Boolean = False
    Private bMortgageRegistration As Boolean = False
    Private bPT55 As Boolean = False
    Private iFileNumberGroupID As Integer = 0
    Private bHasLabelsDefined As Boolean = False
    Private ieRecordingSchemaID As Integer = 0
    Private bExportToiDoc As Boolean = False

    'Routine to set the instrument name, truncated if necessary.
    Public Sub setInstrumentName(ByVal Name As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        ' Names of up to 50 characters are kept whole. A 62-character name keeps its first 50
        ' characters, and both the full original and the shortened value go into the log entry.
        If Name.Length > 50 Then
            sName = Name.Substring(0, 50)
            Dim log As New ConversionStorage.Domain.ConversionLog
            ' The entry is not tied to a document, so the document number is blank and the ID is
            ' zero; the comment, the Instruments section and the Truncation type identify it as a
            ' cut instrument name.
            log.DocNumber = ""
            log.DocID = 0
            log.OriginalValue = Name
            log.NewValue = sName
            log.Exception = ""
            log.InnerException = ""
            log.Comment = "Truncating instrument name"
            log.ConversionSection = GlobalMethods.ConversionSections.Instruments.ToString
            log.Type = GlobalMethods.EventType.Truncation.ToString
            l.Add(log)
        Else
            sName = Name
        End If
    End Sub

    'Routine to truncate the code
    Public Sub setCode(ByVal Code As String, ByVal n As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        ' Same pattern as the name but with a 15-character limit. n is used only in the log
        ' comment, to show which instrument the cut code belonged to; an 18-character code keeps
        ' its first 15 characters.
        If Code.Length > 15 Then
            sCode = Code.Substring(0, 15)
            Dim log As New ConversionStorage.Domain.ConversionLog
            log.DocNumber = ""
            log.DocID = 0
            log.OriginalValue = Code
            log.NewValue = sCode
            log.Exception = ""
            log.InnerException = ""
            log.Comment = "Truncating instrument code for " & n
            log.ConversionSection = GlobalMethods.ConversionSections.Instruments.ToString
            log.Type = GlobalMethods.EventType.Truncation.ToString
            l.Add(log)
        Else
            sCode = Code
        End If
    End Sub

    ''' <summary>
    ''' Only the name and code reach the Instrument; the other private settings keep their declared
    ''' defaults and are not read here.
    ''' </summary>
    Public Function Validate() As ConversionStorage.Domain.Instrument
        Dim instr As New ConversionStorage.Domain.Instrument
        instr.Name = sName
        instr.Code = sCode
        Return instr
    End Function

End Class
