Imports TALMEBEX.ClinicServices.InvestigatorFamily.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.Services.ClinicServices.BusinessObjects

Namespace ClinicServices.InvestigatorFamily.EntityTranslators

    ''' <summary>
    ''' Translates the clinic proxy service's investigator family search results into the
    ''' client's investigator family entities.
    ''' </summary>
    Public Class InvestigatorFamilySearchDatasetTranslator
        Inherits EntityTranslator(Of InvestigatorFamilySearchDatasetEntity, cInvestigatorFamilySearchDatasetEntity)

        ''' <summary>
        ''' Translate creates a fresh client entity and copies each investigator family search
        ''' result into a new cInvestigatorFamilySearch, carrying over only FFFamilyId,
        ''' FFLocalAgencyID and FFClinicID. The service and translator arguments go unused, so no
        ''' nested translation takes place.
        ''' </summary>
        Protected Overrides Function Translate(ByVal service As IEntityTranslatorService, ByVal source As InvestigatorFamilySearchDatasetEntity) As cInvestigatorFamilySearchDatasetEntity
            Dim target As New cInvestigatorFamilySearchDatasetEntity
            ' Results keep their source order. An empty source list yields an entity whose list is
            ' empty, not Nothing.
            For Each result As InvestigatorFamilySearch In source.InvestigatorFamilySearchList
                Dim family As New cInvestigatorFamilySearch
                family.FFFamilyId = result.FFFamilyId
                family.FFLocalAgencyID = result.FFLocalAgencyID
                family.FFClinicID = result.FFClinicID
                ' The target list already exists because of the property initializer on
                ' cInvestigatorFamilySearchDatasetEntity, so Add needs no check for Nothing.
                target.cInvestigatorFamilySearchList.Add(family)
            Next
            Return target
        End Function

    End Class

End Namespace
