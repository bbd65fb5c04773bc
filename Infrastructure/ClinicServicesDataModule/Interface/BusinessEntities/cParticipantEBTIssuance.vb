Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>An EBT issuance made for a participant.</summary>
    Public Class cParticipantEBTIssuance

        Public Property IssuanceDt As DateTimeOffset?

    End Class

End Namespace
