Namespace ClinicServices.InvestigatorFamily.Interface.BusinessEntities

    ''' <summary>An investigator family found by a search.</summary>
    Public Class cInvestigatorFamilySearch

        Public Property FFClinicID As Integer?
        Public Property FFFamilyId As Long
        Public Property FFLocalAgencyID As Integer?

    End Class

End Namespace
