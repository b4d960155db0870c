' Collects one link from a document to a related document and returns it as a RelatedDocument from
' Validate. Setters check ranges and lengths as values arrive and throw
' ArgumentOutOfRangeException when a check fails. Validate returns Nothing when no document ID has
' been set.
Imports System.ArgumentException
Imports ConversionStorage.Domain

Public Class RelatedDocsValidator
    Dim iRelatedDocID As Integer = 0
    Dim iDocID As Integer = 0
    Dim iRelationID As Integer = 0
    Dim sRelatedDocNumber As String = String.Empty
    Dim sRelatedBook As String = String.Empty
    Dim sRelatedPage As String = String.Empty
    Dim bPartialRelease As Boolean = False
    Dim bFullRelease As Boolean = False
    Dim bReleased As Boolean = False
    Dim iSortOrder As Integer = 0
    Dim sRelatedVolCert As String = String.Empty

    Enum Fields
        RelatedDocID = 0
        DocID = 1
        RelationID = 2
        RelatedDocNumber = 3
        RelatedBook = 4
        RelatedPage = 5
        PartialRelease = 6
        FullRelease = 7
        Released = 8
        SortOrder = 9
        RelatedVolCert = 10
    End Enum

    Public Sub setDocID(ByVal docID As Integer)
        ' Only positive IDs are accepted, so when Validate runs iDocID is either still 0 or a
        ' positive value.
        If docID > 0 Then
            iDocID = docID
        Else
            Throw New ArgumentOutOfRangeException("DocID", "DocID must be a positive integer")
        End If
    End Sub

    Public Sub setRelatedDocID(ByVal relDoc As Integer)
        iRelatedDocID = relDoc
    End Sub

    Public Sub setRelatedDocNumber(ByVal RelatedDoc As String)
        ' A Nothing argument fails at .Length with NullReferenceException; it is not replaced with
        ' an empty string as in the address validator.
        If RelatedDoc.Length > 20 Then
            Throw New ArgumentOutOfRangeException("RelatedDocNumber", "RelatedDocNumber must be 20 characters or fewer")
        Else
            sRelatedDocNumber = RelatedDoc
        End If
    End Sub

    Public Sub setRelatedBook(ByVal Book As String)
        ' The limits are 30 characters for the book and 10 for the page, and longer values throw
        ' instead of being truncated.
        If Book.Length > 30 Then
            Throw New ArgumentOutOfRangeException("RelatedBook", "RelatedBook must be 30 characters or fewer")
        Else
            sRelatedBook = Book
        End If
    End Sub

    Public Sub setRelatedPage(ByVal Page As String)
        If Page.Length > 10 Then
            Throw New ArgumentOutOfRangeException("RelatedPage", "RelatedPage must be 10 characters or fewer")
        Else
            sRelatedPage = Page
        End If
    End Sub

    Public Function Validate() As RelatedDocument
        ' Only DocID, RelatedDocID and the three text fields are copied into the result.
        If iDocID > 0 Then
            Return New RelatedDocument With {
                .DocID = iDocID,
                .RelatedDocID = iRelatedDocID,
                .RelatedDocNumber = sRelatedDocNumber,
                .RelatedBook = sRelatedBook,
                .RelatedPage = sRelatedPage}
        Else
            Return Nothing
        End If
    End Function
End Class
