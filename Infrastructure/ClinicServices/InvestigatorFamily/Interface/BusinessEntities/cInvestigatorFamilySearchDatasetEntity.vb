Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace ClinicServices.InvestigatorFamily.Interface.BusinessEntities

    ''' <summary>The investigator families found by an investigator family search.</summary>
    Public Class cInvestigatorFamilySearchDatasetEntity

        Public Property cInvestigatorFamilySearchList As New ClientList(Of cInvestigatorFamilySearch)

    End Class

End Namespace
