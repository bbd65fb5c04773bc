Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>The unique issuance number given to the benefits of one issuance.</summary>
    Public Class cEBTUniqueIssuance

        Public Property EBTI_ID As Guid
        Public Property FirstUseDt As DateTimeOffset
        Public Property FirstUseDtAsSaved As DateTimeOffset
        Public Property FirstUseDtDate As Date
        Public Property ID As Guid
        Public Property IssueDt As DateTimeOffset
        Public Property RecipientID As Guid
        Public Property UniqueIssuanceNr As Long

    End Class

End Namespace
