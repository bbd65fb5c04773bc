Imports TALMEBEX.ClinicServices.SimpleSearch.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.Services.ClinicServices.BusinessObjects

Namespace ClinicServices.SimpleSearch.EntityTranslators

    ''' <summary>
    ''' Translates the clinic proxy service's simple search results into the client's family
    ''' search entities.
    ''' </summary>
    Public Class FamilySearchDatasetTranslator
        Inherits EntityTranslator(Of FamilySearchDatasetEntity, cFamilySearchDatasetEntity)

        ''' <summary>
        ''' Translate works like the investigator family translator. Each simple search result
        ''' becomes a new cFamilySearchResult with only its family, local agency and clinic IDs
        ''' copied, and the service argument is never used.
        ''' </summary>
        Protected Overrides Function Translate(ByVal service As IEntityTranslatorService, ByVal source As FamilySearchDatasetEntity) As cFamilySearchDatasetEntity
            Dim target As New cFamilySearchDatasetEntity
            ' The source order is kept. With no results the returned entity still holds an empty
            ' list rather than Nothing.
            For Each result As FamilySearchResult In source.FamilySearchResultList
                Dim family As New cFamilySearchResult
                family.FFFamilyID = result.FFFamilyID
                family.FFLocalAgencyID = result.FFLocalAgencyID
                family.FFClinicID = result.FFClinicID
                ' cFamilySearchDatasetEntity initializes cFamilySearchResultList when it is
                ' constructed, so adding to it is always possible here.
                target.cFamilySearchResultList.Add(family)
            Next
            Return target
        End Function

    End Class

End Namespace
