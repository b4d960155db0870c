' Gathers a subdivision's name, code and description and returns them as a Subdivision from
' Validate. Each text field has two setter overloads. The short one forwards with logging off, so
' an over-long value throws ArgumentException. The long one truncates the value and adds a
' ConversionLog entry of type "3" when logging is on and both logs and logTemplate are non-null.
' Values are stored as given, without going through Cleaner.cleanText.
Imports System.ArgumentException
Imports System.ArgumentNullException
Imports ConversionStorage.Domain

Public Class SubdivisionsValidator
    Dim iCityID As Integer = 0
    Dim sSubdivisionName As String = String.Empty
    Dim sSubCode As String = String.Empty
    Dim sTwp As String = ""
    Dim sRge As String = ""
    Dim sSec As String = ""
    Dim bCondo As Boolean = False
    Dim iJurisdictionId As Integer = 0
    Dim sDescription As String = String.Empty

    Public Enum Field
        CityID = 0
        SubdivisionName = 1
        SubCode = 2
        Twp = 3
        Rge = 4
        Sec = 5
        Condo = 6
        JurisdictionID = 7
        Description = 8
    End Enum

    Public Sub setCityID(ByVal CityID As Integer)
        iCityID = CityID
    End Sub

    Public Sub setSubdivisionName(ByVal SubdivisionName As String)
        ' Passing False and Nothing here means the logging branch never applies, so any name over
        ' 70 characters throws.
        setSubdivisionName(SubdivisionName, False, Nothing, Nothing)
    End Sub

    Public Sub setSubdivisionName(ByVal SubdivisionName As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' A Nothing argument fails at .Length with NullReferenceException before either branch is
        ' taken.
        If SubdivisionName.Length > 70 Then
            ' VB's And evaluates all three operands, which is harmless here because the null
            ' checks only compare references.
            If logMessage And Not logs Is Nothing And Not logTemplate Is Nothing Then
                ' For example, a 75-character name becomes its first 70 characters, and the log
                ' entry keeps the full 75-character original next to the truncated value.
                sSubdivisionName = SubdivisionName.Substring(0, 70)
                logs.Add(New ConversionLog With {.DocNumber = logTemplate.DocNumber, .ConversionSection = logTemplate.ConversionSection, .Type = CStr(3), .Comment = "Truncating Subdivision Name", .Exception = "Subdivision Name value is longer than 70 characters, truncating this value", .OriginalValue = SubdivisionName, .NewValue = sSubdivisionName})

            Else
                Throw New ArgumentException("Subdivision Name value is longer than 70 characters", SubdivisionName)
            End If
        Else
            sSubdivisionName = SubdivisionName
        End If
    End Sub

    Public Sub setSubdivisionCode(ByVal SubdivisionCode As String)
        setSubdivisionCode(SubdivisionCode, False, Nothing, Nothing)
    End Sub

    Public Sub setSubdivisionCode(ByVal SubdivisionCode As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Codes follow the same pattern as names with a 10-character limit: a 12-character code is
        ' cut to 10 and logged, or throws when logging is off.
        If SubdivisionCode.Length > 10 Then
            If logMessage And Not logs Is Nothing And Not logTemplate Is Nothing Then
                sSubCode = SubdivisionCode.Substring(0, 10)
                logs.Add(New ConversionLog With {.DocNumber = logTemplate.DocNumber, .ConversionSection = logTemplate.ConversionSection, .Type = CStr(3), .Comment = "Truncating Subdivision Code", .Exception = "Subdivision Code value is longer than 10 characters, truncating this value", .OriginalValue = SubdivisionCode, .NewValue = sSubCode})
            Else
                Throw New ArgumentException("Subdivision Code value is longer than 10 characters", SubdivisionCode)
            End If
        Else
            sSubCode = SubdivisionCode
        End If
    End Sub

    Public Sub setTwp(ByVal Twp As String)

    End Sub

    Public Sub setRge(ByVal Rge As String)

    End Sub

    Public Sub setSec(ByVal Sec As String)

    End Sub

    Public Sub setCondo(ByVal Condo As Boolean)

    End Sub

    Public Sub setJurisdictionID(ByVal JurisdictionID As Integer)

    End Sub

    Public Sub setSubdivisionDescription(ByVal SubdivisionDescription As String)
        setSubdivisionDescription(SubdivisionDescription, False, Nothing, Nothing)
    End Sub

    Public Sub setSubdivisionDescription(ByVal SubdivisionDescription As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Descriptions are limited to 50 characters and are handled the same way as names and
        ' codes.
        If SubdivisionDescription.Length > 50 Then
            If logMessage And Not logs Is Nothing And Not logTemplate Is Nothing Then
                sDescription = SubdivisionDescription.Substring(0, 50)
                logs.Add(New ConversionLog With {.DocNumber = logTemplate.DocNumber, .ConversionSection = logTemplate.ConversionSection, .Type = CStr(3), .Comment = "Truncating Subdivision Description", .Exception = "Subdivision Description value is longer than 50 characters, truncating this value", .OriginalValue = SubdivisionDescription, .NewValue = sDescription})
            Else
                Throw New ArgumentException("Subdivision Description value is longer than 50 characters", SubdivisionDescription)
            End If
        Else
            sDescription = SubdivisionDescription
        End If
    End Sub

    Public Function Validate() As Subdivision
        ' Only the name, code and description reach the returned Subdivision. No field is
        ' required, so an instance with no setters called yields empty strings.
        Return New Subdivision With {
                    .Name = sSubdivisionName,
                    .Code = sSubCode,
                    .Description = sDescription}
    End Function
End Class
