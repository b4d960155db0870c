Imports ConversionStorage.Domain

''' <summary>
''' Holds one page image of the historical index. Validate applies no checks of its own, so any
''' setter not called leaves its default in the result: listing 0, page 0, and empty path and file
''' name.
''' </summary>
Public Class HistoricalIndexImageValidator

#Region "Fields"

    Private iHistoricalIndexListingID As Integer = 0
    Private sRelativePath As String = String.Empty
    Private sFileName As String = String.Empty
    Private iPageNumber As Integer = 0

#End Region

#Region "Setters"

    ''' <summary>
    ''' Sets the listing ID for this image.
    ''' Throws ArgumentOutOfRangeException if the value is less than zero.
    ''' </summary>
    ''' <param name="listingID"></param>
    Public Sub setIndexListingID(ByVal listingID As Integer)

        ' Zero is accepted; only negative IDs throw.
        If listingID < 0 Then
            Throw New ArgumentOutOfRangeException("HistoricalIndexListingID", "Historical Index Listing ID must be greater than zero")
        Else
            iHistoricalIndexListingID = listingID
        End If

    End Sub

    ''' <summary>
    ''' Sets the relative path for this image.
    ''' Throws ArgumentOutOfRangeException if the length is greater than 255 characters.
    ''' </summary>
    ''' <param name="path"></param>
    Public Sub setRelativePath(ByVal path As String)

        ' A null path throws NullReferenceException from .Length. A path of exactly 255 characters
        ' is accepted.
        If path.Length > 255 Then
            Throw New ArgumentOutOfRangeException("Relative Path", "Historical Index Image relative path must be 255 characters or fewer")
        Else
            sRelativePath = path
        End If

    End Sub

    ''' <summary>
    ''' Sets the file name for this image.
    ''' Throws ArgumentOutOfRangeException if the length is greater than 30 characters.
    ''' </summary>
    ''' <param name="fileName"></param>
    Public Sub setFileName(ByVal fileName As String)

        If fileName.Length > 30 Then
            Throw New ArgumentOutOfRangeException("File Name", "Historical Index Image file name must be 30 characters or fewer")
        Else
            sFileName = fileName
        End If

    End Sub

    ''' <summary>
    ''' Sets the page number for this image.
    ''' Throws ArgumentOutOfRangeException if the value is less than 1.
    ''' </summary>
    ''' <param name="page"></param>
    Public Sub setPageNumber(ByVal page As Integer)

        ' The page must be 1 or more, so 0 throws here even though 0 is the field's default.
        If page <= 0 Then
            Throw New ArgumentOutOfRangeException("PageNumber", "Historical Index Image page number must be greater than zero")

        Else
            iPageNumber = page
        End If

    End Sub

#End Region

#Region "Validation"

    ''' <summary>
    ''' Validates the image.
    ''' </summary>
    ''' <returns></returns>
    Public Function Validate() As HistoricalIndexImage

        Dim newHistoricalIndexImage As New HistoricalIndexImage
        newHistoricalIndexImage.HistoricalIndexListingID = iHistoricalIndexListingID
        newHistoricalIndexImage.RelativePath = sRelativePath
        newHistoricalIndexImage.FileName = sFileName
        newHistoricalIndexImage.PageNumber = iPageNumber

        Return newHistoricalIndexImage

    End Function

#End Region

End Class
