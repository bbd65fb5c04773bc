Namespace ClinicServices.SimpleSearch.Interface.BusinessEntities

    ''' <summary>A family found by a simple search.</summary>
    Public Class cFamilySearchResult

        Public Property FFClinicID As Integer?
        Public Property FFFamilyID As Long
        Public Property FFLocalAgencyID As Integer?

    End Class

End Namespace
