Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>A food quantity of an income family that could not be written to its card.</summary>
    Public Class cEBTUndistributedFood

        Public Property FirstUseDt As DateTimeOffset?
        Public Property FirstUseDtAsSaved As DateTimeOffset?
        Public Property FirstUseDtDate As Date?
        Public Property ID As Guid
        Public Property IncF_ID As Guid
        Public Property PCon_ID As Guid
        Public Property Quantity As Decimal

    End Class

End Namespace
