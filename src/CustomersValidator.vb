' Builds a Customer from raw import fields gathered one setter at a time. Most string setters
' throw ArgumentOutOfRangeException, named after a Field member, when the input exceeds its column
' limit. An oversized e-mail address is moved into the notes instead, and the credit and debit
' setters turn code letters into Booleans. Notes accumulate, so the order of setNotes and setEMail
' calls decides the order of lines in the notes. Validate returns Nothing when no name was set,
' and otherwise returns a Customer carrying the collected values.
Imports ConversionStorage
Imports ConversionStorage.DAO
Imports ConversionStorage.Domain

Public Class CustomersValidator
    Private sName As String = String.Empty
    Private sAddress1 As String = String.Empty
    Private sAddress2 As String = String.Empty
    Private sCity As String = String.Empty
    Private sState As String = String.Empty
    Private sZip As String = String.Empty
    Private sPhone As String = String.Empty
    Private sFax As String = String.Empty
    Private sEmail As String = String.Empty
    Private bCredit As Boolean = False
    Private bDebit As Boolean = False
    Private iLimit As Integer = 0
    Private bActive As Boolean = True
    Private iAccountType As Integer = 0
    Private bPrintReturnLabels As Boolean = False
    Private sExternalID As String = String.Empty
    Private sContact As String = String.Empty
    ''' <summary>
    ''' Notes build up across calls and are never cleared, so one validator instance should serve
    ''' one customer.
    ''' </summary>
    Private sNotes As String = String.Empty

    ''' <summary>
    ''' Reading Length on Nothing throws NullReferenceException, which holds for every
    ''' length-checked setter here. The exception's parameter name is the Field member's text, for
    ''' example "Name".
    ''' </summary>
    Public Sub setName(ByVal Name As String)
        If Name.Length > 50 Then
            Throw New ArgumentOutOfRangeException(Field.Name.ToString, "Name must be 50 characters or fewer")
        End If
        sName = Name
    End Sub

    Public Sub setAddress1(ByVal Address1 As String)
        If Address1.Length > 50 Then
            Throw New ArgumentOutOfRangeException(Field.Address1.ToString, "Address 1 must be 50 characters or fewer")
        End If
        sAddress1 = Address1
    End Sub

    Public Sub setAddress2(ByVal Address2 As String)
        If Address2.Length > 50 Then
            Throw New ArgumentOutOfRangeException(Field.Address2.ToString, "Address 2 must be 50 characters or fewer")
        End If
        sAddress2 = Address2
    End Sub

    Public Sub setCity(ByVal City As String)
        If City.Length > 50 Then
            Throw New ArgumentOutOfRangeException(Field.City.ToString, "City must be 50 characters or fewer")
        End If
        sCity = City
    End Sub

    Public Sub setState(ByVal State As String)
        ' Only the upper bound is enforced, so an empty or one-letter state is accepted.
        If State.Length > 2 Then
            Throw New ArgumentOutOfRangeException(Field.State.ToString, "State must be 2 charaters")
        End If
        sState = State
    End Sub

    ''' <summary>
    ''' Zip allows 10 characters, enough for a hyphenated nine-digit form such as "12345-6789".
    ''' </summary>
    Public Sub setZip(ByVal Zip As String)
        If Zip.Length > 10 Then
            Throw New ArgumentOutOfRangeException(Field.Zip.ToString, "Zip must be 10 characters or fewer")
        End If
        sZip = Zip
    End Sub

    Public Sub setPhone(ByVal Phone As String)
        If Phone.Length > 50 Then
            Throw New ArgumentOutOfRangeException(Field.Phone.ToString, "Phone must be 50 characters or fewer")
        End If
        sPhone = Phone
    End Sub

    Public Sub setFax(ByVal Fax As String)
        If Fax.Length > 50 Then
            Throw New ArgumentOutOfRangeException(Field.Fax.ToString, "Fax must me 50 characters or fewer")
        End If
        sFax = Fax
    End Sub

    ''' <summary>
    ''' An address over 100 characters never reaches sEmail, which keeps its earlier value. A
    ''' 120-character address is appended to the notes as "EMAIL: " plus the address, a
    ''' 127-character entry.
    ''' </summary>
    Public Sub setEMail(ByVal EMail As String)
        If EMail.Length > 100 Then
            ' we decided to move large email addresses to the notes
            setNotes("EMAIL" & ": " & EMail)
        Else
            sEmail = EMail
        End If
    End Sub

    ''' <summary>
    ''' The match is exact and case-sensitive: only "1" and "Y" give True. "y", "yes", "2", an empty
    ''' string and Nothing all give False.
    ''' </summary>
    Public Sub setCredit(ByVal Credit As String)
        Dim access As Boolean = False
        If Not String.IsNullOrEmpty(Credit) Then
            Select Case Credit
                Case "1"
                    access = True
                Case "0"
                    access = False
                Case "Y"
                    access = True
                Case "N"
                    access = False
                Case Else
                    access = False
            End Select
        Else
            access = False
        End If
        bCredit = access
    End Sub

    ''' <summary>
    ''' This uses the same mapping as setCredit: "1" or "Y" give True and everything else gives
    ''' False.
    ''' </summary>
    Public Sub setDebit(ByVal Debit As String)
        Dim access As Boolean = False
        If Not String.IsNullOrEmpty(Debit) Then
            Select Case Debit
                Case "1"
                    access = True
                Case "0"
                    access = False
                Case "Y"
                    access = True
                Case "N"
                    access = False
                Case Else
                    access = False
            End Select
        Else
            access = False
        End If
        bDebit = access
    End Sub

    Public Sub setLimit(ByVal Limit As Integer)

    End Sub

    Public Sub setActive(ByVal Active As Boolean)

    End Sub

    Public Sub setAccountType(ByVal AccountType As Integer)

    End Sub

    Public Sub setPrintReturnLabels(ByVal PrintReturnLabels As Boolean)

    End Sub

    ''' <summary>
    ''' External IDs are limited to 20 characters.
    ''' </summary>
    Public Sub setExternalID(ByVal ExternalID As String)
        If ExternalID.Length > 20 Then
            Throw New ArgumentOutOfRangeException(Field.ExternalID.ToString, "External ID must be 20 characters or fewer")
        End If
        sExternalID = ExternalID
    End Sub

    Public Sub setContact(ByVal Contact As String)
        If Contact.Length > 50 Then
            Throw (New ArgumentOutOfRangeException(Field.Contact.ToString, "Contact must be 50 characters or fewer"))
        End If
        sContact = Contact
    End Sub

    ''' <summary>
    ''' A newline is inserted only when notes already exist. Setting "a" and then "b" gives "a", a
    ''' newline, and then "b", with no leading blank line.
    ''' </summary>
    Public Sub setNotes(ByVal Notes As String)
        If Not String.IsNullOrEmpty(sNotes) Then
            sNotes = sNotes + Environment.NewLine
            sNotes = sNotes + Notes
        Else
            sNotes = sNotes + Notes
        End If
    End Sub
    '
    ' Make sure the account has a valid name
    '
    Public Function Validate(con As SqlClient.SqlConnection, l As List(Of ConversionLog)) As Customer

        ' can't add a customer with no name, we don't check if you have another field
        ' filled out because a customer has to be so important.  if you have a name and something
        ' else that can represent you, then maybe you should at least be considered an account of the store
        ' that we want to keep track of.
        If Not String.IsNullOrEmpty(sName) Then
            '
            ' create the customer domain object
            '
            Return New Customer() With {.CustName = sName, .CustAddress1 = sAddress1, _
                                        .CustAddress2 = sAddress2, .CustCity = sCity, _
                                        .CustState = sState, .CustZip = sZip, _
                                        .CustPhone = sPhone, .CustFax = sFax, _
                                        .CustEmail = sEmail, .CustCredit = bCredit, _
                                        .CustDebit = bDebit, .CustPrintReturnLabels = bPrintReturnLabels, _
                                        .ExternalID = sExternalID, .Contact = sContact, _
                                        .Notes = sNotes}
        Else

            ' A nameless record produces Nothing rather than an exception, and nothing is added to
            ' the passed log list, so callers must test the result before storing it.
            Return Nothing

        End If

    End Function
    ''' <summary>
    ''' Members are turned into text for the exception parameter names, so renaming a member changes
    ''' the name that callers see in those exceptions.
    ''' </summary>
    Public Enum Field
        Name
        Address1
        Address2
        City
        State
        Zip
        Phone
        Fax
        EMail
        Credit
        Debit
        Limit
        Active
        AccountType
        PrintReturnLabels
        ExternalID
        Contact
        Notes
    End Enum

End Class
