Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace ClinicServices.SimpleSearch.Interface.BusinessEntities

    ''' <summary>The families found by a simple search.</summary>
    Public Class cFamilySearchDatasetEntity

        Public Property cFamilySearchResultList As New ClientList(Of cFamilySearchResult)

    End Class

End Namespace
