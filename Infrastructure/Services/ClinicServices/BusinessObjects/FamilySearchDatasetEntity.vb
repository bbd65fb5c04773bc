Namespace Services.ClinicServices.BusinessObjects

    ''' <summary>The families found by the clinic proxy service's simple search.</summary>
    Public Class FamilySearchDatasetEntity

        Public Property FamilySearchResultList As New List(Of FamilySearchResult)

    End Class

End Namespace
