Imports ConversionStorage.Domain

''' <summary>
''' Builds one file or folder entry of the historical index tree. Validate copies the values without
''' checks, so an unset name stays empty, ParentID stays 0 and Restricted stays False.
''' </summary>
Public Class HistoricalIndexListingValidator

#Region "Fields"

    Private sName As String = String.Empty
    Private iParentId As Integer = 0
    Private bRestricted As Boolean

#End Region

#Region "Setters"

    ''' <summary>
    ''' Sets the name of this file or folder.
    ''' Throws ArgumentOutOfRangeException if the length of the value is greater than 100.
    ''' </summary>
    ''' <param name="Name"></param>
    Public Sub setName(ByVal Name As String)

        ' A null name throws NullReferenceException. Exactly 100 characters is accepted.
        If Name.Length > 100 Then
            Throw New ArgumentOutOfRangeException("Listing", "Historical Index Listing Name must be 100 characters or fewer")
        Else
            sName = Name
        End If
    End Sub

    ''' <summary>
    ''' Sets the ID of this file's or folder's parent folder.
    ''' </summary>
    ''' <param name="parentID"></param>
    Public Sub setParentID(ByVal parentID As Integer)
        iParentId = parentID
    End Sub

    ''' <summary>
    ''' Sets whether or not this folder is restricted (for files, whether or not its parent is restricted)
    ''' </summary>
    ''' <param name="restricted"></param>
    Public Sub setRestricted(ByVal restricted As Boolean)
        bRestricted = restricted
    End Sub

#End Region

#Region "Validation"

    ''' <summary>
    ''' Validate the current set of values.
    ''' </summary>
    ''' <returns>Returns a HistoricalIndexListing object from the set values.</returns>
    Public Function Validate() As HistoricalIndexListing
        Dim listing As New HistoricalIndexListing

        listing.Name = sName
        listing.ParentID = iParentId
        listing.Restricted = bRestricted

        Return listing
    End Function

#End Region

End Class
