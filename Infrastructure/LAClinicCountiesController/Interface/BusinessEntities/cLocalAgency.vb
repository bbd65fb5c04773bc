Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace LAClinicCountiesController.Interface.BusinessEntities

    ''' <summary>A local agency and its clinics.</summary>
    Public Class cLocalAgency

        Public Property ID() As Guid

        ''' <summary>The agency's number, unique in the state.</summary>
        Public Property FFLocalAgencyID() As Integer

        Public Property cClinicListList() As New ClientList(Of cClinicList)
    End Class

End Namespace
