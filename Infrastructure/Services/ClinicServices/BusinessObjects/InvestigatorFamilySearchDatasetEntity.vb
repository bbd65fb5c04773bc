Namespace Services.ClinicServices.BusinessObjects

    ''' <summary>The investigator families found by the clinic proxy service's investigator family search.</summary>
    Public Class InvestigatorFamilySearchDatasetEntity

        Public Property InvestigatorFamilySearchList As New List(Of InvestigatorFamilySearch)

    End Class

End Namespace
