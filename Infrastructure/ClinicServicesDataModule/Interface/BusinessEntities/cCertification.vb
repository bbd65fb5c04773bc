Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>A certification period of a participant.</summary>
    Public Class cCertification

        Public Property CertificationEndDt As DateTimeOffset
        Public Property CertificationEndDtAsSaved As DateTimeOffset
        Public Property StartDt As DateTimeOffset

        ''' <summary>The terminations entered against this certification.</summary>
        Public Property cCertificationTerminationList As New ClientList(Of cCertificationTermination)

    End Class

End Namespace
