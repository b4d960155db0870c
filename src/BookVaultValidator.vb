' Collects a name, parent ID and restricted flag for a BookVaultListing. setName throws
' ArgumentOutOfRangeException for names over 100 characters, and Validate always sets Active to
' True.
Imports ConversionStorage
Public Class BookVaultValidator
    Private sName As String = String.Empty
    Private iParentId As Integer = 0
    Private bRestricted As Boolean
    Private active As Boolean = True

    Public Sub setName(ByVal Name As String)
        If Name.Length > 100 Then
            Throw New ArgumentOutOfRangeException("Listing", "Historical Index Listing Name must be 100 characters or fewer")
        End If
        sName = Name
    End Sub

    ''' <summary>
    ''' Any integer is accepted here, including 0, which is also the value kept when this is never
    ''' called.
    ''' </summary>
    Public Sub setParentID(ByVal parentID As Integer)
        iParentId = parentID
    End Sub

    Public Sub setRestricted(ByVal restricted As Boolean)
        bRestricted = restricted
    End Sub

    Public Function Validate() As ConversionStorage.Domain.BookVaultListing
        Return New Domain.BookVaultListing() With {.Name = sName, .ParentID = iParentId, .Restricted = bRestricted, .Active = True}
    End Function
End Class
