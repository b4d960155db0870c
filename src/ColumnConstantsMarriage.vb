Namespace Global.ConversionTableWrappers
    ''' <summary>
    ''' Source columns of the bride in the marriage licenses table. They follow the groom columns of
    ''' modMain (GROOMFIRST, GROOMSSN, ...).
    ''' </summary>
    Public Class ColumnConstantsMarriage
        Public Const brideFirstNameField As String = "BRIDEFIRST"
        Public Const brideMiddleNameField As String = "BRIDEMIDDLE"
        Public Const brideLastNameField As String = "BRIDELAST"
        Public Const brideSSNField As String = "BRIDESSN"
        Public Const brideMaidenNameField As String = "BRIDEMAIDEN"
        Public Const brideStreetField As String = "BRIDEADDRESS"
        Public Const brideCityField As String = "BRIDECITY"
        Public Const brideStateField As String = "BRIDESTATE"
        Public Const brideResidenceCountyField As String = "BRIDECOUNTY"
        Public Const brideDOBField As String = "BRIDEDOB"
        Public Const brideDateEndedField As String = "BRIDEPMEDATE"
        ''' <summary>The license number column, as marriageLicenseNumberField in modMain.</summary>
        Public Const marriageNumberField As String = "LicenseNumber"
    End Class
End Namespace
