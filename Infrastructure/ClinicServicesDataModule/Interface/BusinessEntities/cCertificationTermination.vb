Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>A termination of a certification; cancelled when ReinstateDt is set.</summary>
    Public Class cCertificationTermination

        Public Property EffectiveDt As DateTimeOffset
        Public Property ReinstateDt As DateTimeOffset?

    End Class

End Namespace
