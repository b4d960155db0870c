Imports ConversionStorage
Imports ConversionStorage.Domain

''' <summary>
''' Use the methods to clean bad data from the input fields
''' </summary>
''' <remarks></remarks>
Public Class Cleaner
    '
    ' Use this function to clean text of bad control characters etc
    '
    Public Shared Function cleanText(ByVal sourceText As String, ByVal logs As List(Of ConversionLog), ByVal errorMessageTemplate As ConversionLog) As String
        Dim cleanedText As String = String.Empty

        ' A null source yields an empty string, so callers always get a string back.
        If sourceText Is Nothing Then
            Return cleanedText
        End If

        cleanedText = System.Text.RegularExpressions.Regex.Replace(sourceText, "\p{C}+", "")

        ' Only a change in the text produces a log entry, which carries both the replaced text and
        ' the original as a Data_Correction.
        If Not (cleanedText.Equals(sourceText)) Then
            logs.Add(ConversionLogWriter.CreateLogEntry(errorMessageTemplate, "Replaced the control characters", Nothing, cleanedText, sourceText, GlobalMethods.EventType.Data_Correction))
        End If

        Return cleanedText

    End Function
    '
    ' Clean the text and output the errors to our log writer
    '
    Public Shared Function cleanText(ByVal sourceText As String, ByVal logEntries As ConversionLogWriter, ByVal DocNumber As String) As String
        Dim cleanedText As String = String.Empty

        ' Same null rule as the overload above, which returns an empty string.
        If sourceText Is Nothing Then
            Return cleanedText
        End If

        cleanedText = System.Text.RegularExpressions.Regex.Replace(sourceText, "\p{C}+", "")
        ' This overload logs against the document number as Invalid_Entry and does not record the
        ' text itself.
        If Not (cleanedText.Equals(sourceText)) Then
            logEntries.LogError(DocNumber, "Replaced the control characters", GlobalMethods.EventType.Invalid_Entry)
        End If
        Return cleanedText

    End Function
End Class
