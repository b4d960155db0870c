''' <summary>
''' Provides the shared length check used by the validators' setters. checkStringForLengthError
''' first cleans the value with Cleaner.cleanText and then measures the cleaned text. A value within
''' the limit is returned unchanged. A longer value is cut to its first fieldLimit characters and
''' recorded through ConversionLogWriter when logging is on and logs and logTemplate are non-null;
''' otherwise it throws ArgumentOutOfRangeException named after fieldName.
''' </summary>
Public Class ValidatorUtilities
    Public Shared Function checkStringForLengthError(ByVal value As String, ByVal fieldName As String, ByVal fieldLimit As Integer,
                                                     ByVal logMessage As Boolean, ByRef logs As List(Of ConversionStorage.Domain.ConversionLog), ByVal logTemplate As ConversionStorage.Domain.ConversionLog) As String
        value = Cleaner.cleanText(value, logs, logTemplate)
        Dim retValue As String
        If (value.Length > fieldLimit) Then
            If logMessage And Not logs Is Nothing And Not logTemplate Is Nothing Then
                retValue = value.Substring(0, fieldLimit)
                ConversionLogWriter.logErrorMessages(fieldName, GlobalMethods.EventType.Truncation.ToString.Replace("_", " "), "Value Too Long", fieldName & " is longer than " & CStr(fieldLimit) & " characters, truncating it to " & CStr(fieldLimit) & " characters", value, retValue, logs, logTemplate)
            Else
                Throw New ArgumentOutOfRangeException(fieldName, fieldName & " must be " & CStr(fieldLimit) & " characters or fewer")
            End If
        Else
            retValue = value
        End If
        Return retValue
    End Function
End Class
