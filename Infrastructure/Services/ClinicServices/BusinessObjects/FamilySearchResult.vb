Namespace Services.ClinicServices.BusinessObjects

    ''' <summary>A family found by the simple search: its family number, local agency and clinic.</summary>
    Public Class FamilySearchResult

        Public Property FFClinicID As Integer?
        Public Property FFFamilyID As Long
        Public Property FFLocalAgencyID As Integer?

    End Class

End Namespace
