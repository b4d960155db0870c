' Builds a grantor or grantee Party for a document from values passed to setters, and Validate
' requires a nonzero document ID.
Imports System.ArgumentException
Imports ConversionStorage.Domain

Public Class PartiesValidator
    Dim iDocID As Integer = 0
    Dim sPartyName As String = String.Empty
    Dim tPartyType As PartyType? = Nothing
    Dim iSortOrder As Integer? = Nothing

    Enum PartyType
        Grantor = 1
        Grantee = 2
    End Enum

    Public Sub setDocID(ByVal DocID As Integer)
        iDocID = DocID
    End Sub

    Public Sub setPartyName(ByVal PartyName As String, ByVal logMessage As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' The name is cleaned here and again inside checkStringForLengthError before the
        ' 70-character check. logs is passed by value, but entries added to that list are still
        ' visible to the caller.
        sPartyName = ValidatorUtilities.checkStringForLengthError(Cleaner.cleanText(PartyName, logs, logTemplate), "PartyName", 70, logMessage, logs, logTemplate)
    End Sub

    Public Sub setPartyType(ByVal PartyType As PartyType)
        tPartyType = PartyType
    End Sub

    Public Sub setSortOrder(ByVal SortOrder As Integer)
        ' Zero and negative values throw, so SortOrder stays Nothing only if this setter is never
        ' called.
        If SortOrder > 0 Then
            iSortOrder = SortOrder
        Else
            Throw New ArgumentException("SortOrder needs to be positive: " & SortOrder)
        End If
    End Sub

    Public Function Validate() As ConversionStorage.Domain.Party
        If iDocID = 0 Then
            Throw New ArgumentException("DocID needs to be set to a value")
        Else
            ' PartyType and SortOrder are passed on as Nothing when their setters were not called.
            Return New ConversionStorage.Domain.Party With {
                .DocumentID = iDocID,
                .PartyName = sPartyName,
                .PartyType = tPartyType,
                .SortOrder = iSortOrder}
        End If
    End Function
End Class
