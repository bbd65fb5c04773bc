Namespace Services.ClinicServices.BusinessObjects

    ''' <summary>An investigator family found by the search: its family number, local agency and clinic.</summary>
    Public Class InvestigatorFamilySearch

        Public Property FFClinicID As Integer?
        Public Property FFFamilyId As Long
        Public Property FFLocalAgencyID As Integer?

    End Class

End Namespace
