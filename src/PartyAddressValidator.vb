' Holds the address of one party, checks each text part against a fixed length as it is set, and
' produces a PartyAddress in Validate. Over-long values throw ArgumentOutOfRangeException at once
' instead of being truncated or logged. A Nothing argument is stored as an empty string.
Imports System.ArgumentException
Imports System.ArgumentNullException

Public Class PartyAddressValidator
    Dim iPartyID As Integer = 0
    Dim sAddress1 As String = ""
    Dim sAddress2 As String = ""
    Dim sCity As String = ""
    Dim sState As String = ""
    Dim sZip As String = ""

    Enum Field
        PartyID = 0
        Address1 = 1
        Address2 = 2
        City = 3
        State = 4
        Zip = 5
    End Enum

    Public Sub setPartyID(ByVal PartyID As Integer)
        ' IsNothing on an Integer argument sees a boxed value, which is never Nothing, so any
        ' integer is stored here; Validate screens out zero and negatives later.
        If IsNothing(PartyID) Then
            Throw New ArgumentNullException
        End If

        iPartyID = PartyID
    End Sub

    Public Sub setAddress1(ByVal Address1 As String)
        If Address1 Is Nothing Then
            sAddress1 = String.Empty
        Else
            If Address1.Length > 50 Then
                Throw New System.ArgumentOutOfRangeException("Address1", "The Address1 has to be 50 characters or less")
            Else
                sAddress1 = Address1
            End If
        End If
    End Sub

    Public Sub setAddress2(ByVal Address2 As String)
        If Address2 Is Nothing Then
            sAddress2 = String.Empty
        Else
            If Address2.Length > 50 Then
                Throw New System.ArgumentOutOfRangeException("Address2", "The Address2 has to be 50 characters or less")
            Else
                sAddress2 = Address2
            End If
        End If
    End Sub

    Public Sub setCity(ByVal City As String)
        If City Is Nothing Then
            sCity = String.Empty
        Else
            If City.Length > 50 Then
                Throw New System.ArgumentOutOfRangeException("City", "The City has to be 50 characters or less")
            Else
                sCity = City
            End If
        End If
    End Sub

    Public Sub setState(ByVal State As String)
        If State Is Nothing Then
            sState = String.Empty
        Else
            ' State must be exactly two characters: "TX" is stored, while "Texas" or an empty
            ' string throws, even though passing Nothing is accepted and becomes an empty string.
            If State.Length <> 2 Then
                Throw New System.ArgumentOutOfRangeException("State", "The State has to be 2 characters")
            Else
                sState = State
            End If
        End If
    End Sub

    Public Sub setZip(ByVal Zip As String)
        If Zip Is Nothing Then
            sZip = String.Empty
        Else
            ' ZIP codes may be up to 10 characters, enough for the ZIP+4 form such as 12345-6789.
            If Zip.Length > 10 Then
                Throw New System.ArgumentOutOfRangeException("Zip", "The Zip has to be 10 characters or less")
            Else
                sZip = Zip
            End If
        End If
    End Sub

    Function Validate(ByVal docID As Integer, ByVal docNum As String) As ConversionStorage.Domain.PartyAddress
        ' A party ID of zero or less makes Validate return Nothing instead of throwing, so callers
        ' must check the result before using it.
        If iPartyID > 0 Then
            Return New ConversionStorage.Domain.PartyAddress With {
                    .PartyID = iPartyID,
                    .Address1 = sAddress1,
                    .Address2 = sAddress2,
                    .City = sCity,
                    .State = sState,
                    .Zip = sZip}
        Else
            Return Nothing
        End If
    End Function
End Class
