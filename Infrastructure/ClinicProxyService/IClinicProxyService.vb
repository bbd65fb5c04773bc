Imports TALMEBEX.Services.ClinicServices.BusinessObjects

Namespace ClinicProxyService

    ''' <summary>
    ''' The clinic services proxy of the shell: the family searches of the WIC database.
    ''' </summary>
    Public Interface IClinicProxyService

        ''' <summary>The investigator families with the given investigator code ("STAT" or "LCL").</summary>
        Function InvestigatorFamilySearch(ByVal a1 As Object, ByVal investigatorCd As String) As InvestigatorFamilySearchDatasetEntity

        ''' <summary>
        ''' The families matching the given criteria. This module passes only the card number
        ''' (eWICCardNr); the other arguments are Nothing or empty.
        ''' </summary>
        Function SimpleSearch(ByVal a1 As Object, ByVal a2 As Object, ByVal a3 As String, ByVal a4 As String, ByVal a5 As String, ByVal a6 As Object, ByVal eWICCardNr As Decimal?, ByVal a8 As Object) As FamilySearchDatasetEntity

    End Interface

End Namespace
