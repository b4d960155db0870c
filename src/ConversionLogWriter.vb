Imports ConversionStorage
Imports ConversionStorage.Domain

''' <summary>
''' Builds ConversionLog entries. The Shared members add to the caller's list, which the caller
''' stores later; an instance stores each entry at once, since its callers never flush it.
''' </summary>
Public Class ConversionLogWriter
    Private ReadOnly section As GlobalMethods.ConversionSections

    Public Sub New(ByVal section As GlobalMethods.ConversionSections)
        Me.section = section
    End Sub

    ''' <summary>
    ''' A new entry carrying the template's DocID, DocNumber and section; the template itself is
    ''' left unchanged, since callers reuse it. The type is stored with spaces ("Invalid Entry").
    ''' </summary>
    Public Shared Function CreateLogEntry(ByVal template As ConversionLog, ByVal comment As String, ByVal ex As Exception, ByVal originalValue As String, ByVal newValue As String, ByVal eventType As GlobalMethods.EventType) As ConversionLog
        Return New ConversionLog With {.DocID = template.DocID, .DocNumber = template.DocNumber, .ConversionSection = template.ConversionSection,
            .Comment = comment, .Exception = If(ex Is Nothing, String.Empty, ex.Message),
            .InnerException = If(ex Is Nothing OrElse ex.InnerException Is Nothing, String.Empty, ex.InnerException.Message),
            .OriginalValue = originalValue, .NewValue = newValue, .Type = eventType.ToString.Replace("_", " ")}
    End Function

    ''' <summary>
    ''' Adds one entry to logs; eventType is already the stored text and message goes to Exception.
    ''' </summary>
    Public Shared Sub logErrorMessages(ByVal fieldName As String, ByVal eventType As String, ByVal comment As String, ByVal message As String, ByVal originalValue As String, ByVal newValue As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        logs.Add(New ConversionLog With {.DocID = logTemplate.DocID, .DocNumber = logTemplate.DocNumber, .ConversionSection = logTemplate.ConversionSection,
            .Type = eventType, .Comment = comment, .Exception = message, .InnerException = String.Empty, .OriginalValue = originalValue, .NewValue = newValue})
    End Sub

    ''' <summary>
    ''' Stores an entry against a document number, in the section given to the constructor.
    ''' </summary>
    Public Sub LogError(ByVal docNumber As String, ByVal comment As String, ByVal eventType As GlobalMethods.EventType, Optional ByVal ex As Exception = Nothing)
        LogException(0, docNumber, section, comment, ex, eventType)
    End Sub

    Public Sub LogException(ByVal docID As Integer, ByVal docNumber As String, ByVal section As GlobalMethods.ConversionSections, ByVal comment As String, ByVal ex As Exception, ByVal eventType As GlobalMethods.EventType)
        Dim template As New ConversionLog With {.DocID = docID, .DocNumber = docNumber, .ConversionSection = section.ToString}
        DataController.ConversionLogProvider.StoreConversionLog(CreateLogEntry(template, comment, ex, String.Empty, String.Empty, eventType))
    End Sub
End Class
