' Collects one image's values through setters that throw ArgumentOutOfRangeException on bad input,
' then Validate builds an Image from them. Every setter the Validate check reads must run first,
' since unset fields keep their defaults and make Validate return Nothing.
Imports ConversionStorage.Domain


Public Class ImagesValidator

#Region "Fields"

    ''' <summary>
    ''' These fields start at 0 or Nothing, and Validate reads those defaults as unset.
    ''' </summary>
    Private iDocID As Integer
    Private sFileName As String
    Private iID As Integer
    Private iPageNumber As Integer
    Private sRelativePath As String

#End Region

#Region "Setters"

    Public Sub setDocID(ByVal DocID As Integer)
        If DocID > 0 Then
            iDocID = DocID
        Else
            Throw New ArgumentOutOfRangeException("Images", "DocID must be greater than zero")
        End If
    End Sub

    Public Sub setFileName(ByVal FileName As String)
        ' A null name fails on Length before this check. An empty name passes here, but Validate
        ' then rejects it.
        If FileName.Length > 30 Then
            Throw New ArgumentOutOfRangeException("FileName", "FileName must be 30 characters or fewer")
        Else
            sFileName = FileName
        End If
    End Sub

    ''' <summary>
    ''' The ID is not checked, so 0 passes straight to the Image.
    ''' </summary>
    Public Sub setID(ByVal ID As Integer)
        iID = ID
    End Sub

    Public Sub setPageNumber(ByVal PageNumber As Integer)
        If PageNumber > 0 Then
            iPageNumber = PageNumber
        Else
            Throw New ArgumentOutOfRangeException("PageNumber", "PageNumber must be greater than zero")
        End If
    End Sub

    Public Sub setRelativePath(ByVal RelativePath As String)
        If RelativePath.Length > 30 Then
            Throw New ArgumentOutOfRangeException("RelativePath", "RelativePath must be 30 characters or fewer")
        Else
            sRelativePath = RelativePath
        End If
    End Sub

#End Region

#Region "Validation"


    Public Function Validate() As ConversionStorage.Domain.Image

        Dim isValid = 0

        ' For example, DocID 5 and page 1 with no relative path set still gives Nothing.
        If iDocID > 0 AndAlso iPageNumber > 0 AndAlso Not String.IsNullOrEmpty(sFileName) AndAlso Not String.IsNullOrEmpty(sRelativePath) Then
            isValid = 1
        Else
            isValid = 0
        End If

        If isValid Then

            Dim newImage As New ConversionStorage.Domain.Image

            newImage.ID = iID
            newImage.DocID = iDocID
            newImage.FileName = sFileName
            newImage.PageNumber = iPageNumber
            newImage.RelativePath = sRelativePath

            Return newImage
        Else
            Return Nothing
        End If

    End Function

#End Region

End Class
