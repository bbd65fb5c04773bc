Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>A food issued on an EBT card by an issuance.</summary>
    Public Class cEBTIssuedFood

        ''' <summary>
        ''' DirectShipIn defaults to False.
        ''' </summary>
        Public Property DirectShipIn As Boolean
        Public Property EBTI_ID As Guid
        ''' <summary>
        ''' Unlike the nullable dates of cEBTUndistributedFood, these use dates are never Nothing
        ''' and default to MinValue.
        ''' </summary>
        Public Property FirstUseDt As DateTimeOffset
        Public Property FirstUseDtAsSaved As DateTimeOffset
        Public Property FirstUseDtDate As Date
        Public Property ID As Guid
        Public Property IssueDt As DateTimeOffset
        Public Property LastUseDt As DateTimeOffset
        Public Property LastUseDtAsSaved As DateTimeOffset
        Public Property LastUseDtDate As Date
        Public Property PCon_ID As Guid?
        ''' <summary>
        ''' Quantity is a non-nullable Decimal that starts at 0, whereas cEBTAdjustmentFood's
        ''' Quantity may be Nothing.
        ''' </summary>
        Public Property Quantity As Decimal

    End Class

End Namespace
