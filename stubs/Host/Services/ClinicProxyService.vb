' Stand-in for the shell's clinic services proxy, the web service client that searches the WIC
' database for families: it searches the benefit families of families.xml.
Imports TALMEBEX.ClinicProxyService
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Services.ClinicServices.BusinessObjects

Namespace Host

    ''' <summary>
    ''' The family searches over families.xml, read on every search. A family's local agency and
    ''' clinic numbers come from its LAClinicId ("agency-clinic").
    ''' </summary>
    Public Class ClinicProxyService
        Implements IClinicProxyService

        Private Const DataFile As String = "families.xml"

        ''' <summary>The investigator families with this investigator code (STAT or LCL).</summary>
        Public Function InvestigatorFamilySearch(ByVal a1 As Object, ByVal investigatorCd As String) As InvestigatorFamilySearchDatasetEntity Implements IClinicProxyService.InvestigatorFamilySearch
            Dim result As New InvestigatorFamilySearchDatasetEntity
            For Each family As cBenefitFamily In Families().Where(Function(f) f.InvestigatorCd = investigatorCd)
                Dim numbers() As Integer = AgencyAndClinic(family)
                result.InvestigatorFamilySearchList.Add(New InvestigatorFamilySearch With {.FFFamilyId = family.FFFamilyID, .FFLocalAgencyID = numbers(0), .FFClinicID = numbers(1)})
            Next
            Return result
        End Function

        ''' <summary>
        ''' The families, other than investigator families, with an income family holding the card
        ''' eWICCardNr; the module passes no other criterion.
        ''' </summary>
        Public Function SimpleSearch(ByVal a1 As Object, ByVal a2 As Object, ByVal a3 As String, ByVal a4 As String, ByVal a5 As String, ByVal a6 As Object, ByVal eWICCardNr As Decimal?, ByVal a8 As Object) As FamilySearchDatasetEntity Implements IClinicProxyService.SimpleSearch
            Dim result As New FamilySearchDatasetEntity
            For Each family As cBenefitFamily In Families().Where(Function(f) String.IsNullOrEmpty(f.InvestigatorCd) AndAlso HoldsCard(f, eWICCardNr))
                Dim numbers() As Integer = AgencyAndClinic(family)
                result.FamilySearchResultList.Add(New FamilySearchResult With {.FFFamilyID = family.FFFamilyID, .FFLocalAgencyID = numbers(0), .FFClinicID = numbers(1)})
            Next
            Return result
        End Function

        ''' <summary>The local agency and clinic numbers of the family's LAClinicId.</summary>
        Private Shared Function AgencyAndClinic(ByVal family As cBenefitFamily) As Integer()
            Return family.LAClinicId.Split("-"c).Select(Function(number) CInt(number)).ToArray()
        End Function

        Private Shared Function Families() As List(Of cBenefitFamily)
            Return HostData.Load(Of cBenefitFamily)(DataFile, "cBenefitFamily")
        End Function

        Private Shared Function HoldsCard(ByVal family As cBenefitFamily, ByVal cardNr As Decimal?) As Boolean
            Return family.cIncomeFamilyList.Any(Function(incomeFamily) incomeFamily.cEBTCardList.Any(Function(card) card.CardNr = cardNr))
        End Function

    End Class

End Namespace
