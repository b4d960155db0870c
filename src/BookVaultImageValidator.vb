''' <summary>
''' Gathers a book vault image's listing ID, relative path, file name and page number, checking each
''' value as it is set. A bad value throws ArgumentOutOfRangeException instead of being logged. The
''' listing ID must be 0 or more, the path at most 255 characters, the file name at most 30
''' characters, and the page number above 0. A Nothing path or file name throws when its Length is
''' read. Validate copies the stored values into a new BookVaultImage with CreatedDocID set to
''' Nothing, and it does not check them again, so a page number that was never set arrives as 0.
''' </summary>
Public Class BookVaultImageValidator
    Private iBookVaultListingID As Integer = 0
    Private sRelativePath As String = String.Empty
    Private sFileName As String = String.Empty
    Private iCreatedDocId As Integer = Nothing
    Private iPageNumber As Integer = 0

    Public Sub setBookVaultListingID(ByVal listingID As Integer)
        If Not (listingID > -1) Then
            Throw New ArgumentOutOfRangeException("BookVaultListingID", "Book Vault Listing ID must be greater than zero")
        End If
        iBookVaultListingID = listingID
    End Sub
    Public Sub setRelativePath(ByVal path As String)
        If path.Length > 255 Then
            Throw New ArgumentOutOfRangeException("Relative Path", "Historical Index Image relative path must be 255 characters or fewer")
        End If
        sRelativePath = path
    End Sub
    Public Sub setFileName(ByVal fileName As String)
        If fileName.Length > 30 Then
            Throw New ArgumentOutOfRangeException("File Name", "Historical Index Image file name must be 30 characters or fewer")
        End If
        sFileName = fileName
    End Sub
    Public Sub setPageNumber(ByVal page As Integer)
        If Not page > 0 Then
            Throw New ArgumentOutOfRangeException("PageNumber", "Historical Index Image page number must be greater than zero")
        End If
        iPageNumber = page
    End Sub
    Public Function Validate() As ConversionStorage.Domain.BookVaultImage
        Return New ConversionStorage.Domain.BookVaultImage() With {.BookVaultListingID = iBookVaultListingID, .RelativePath = sRelativePath, .FileName = sFileName, .PageNumber = iPageNumber, .CreatedDocID = Nothing}
    End Function

End Class
