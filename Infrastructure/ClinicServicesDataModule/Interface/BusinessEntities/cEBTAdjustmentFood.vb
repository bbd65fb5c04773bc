Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>One food of a manual balance adjustment on an EBT card.</summary>
    Public Class cEBTAdjustmentFood

        Public Property Category As Integer
        Public Property Ctg_ID As Guid
        Public Property FirstUseDt As DateTimeOffset?
        Public Property IssueDt As DateTimeOffset?
        Public Property LastUseDt As DateTimeOffset?
        Public Property PCon_ID As Guid?
        Public Property Prod_ID As Guid
        Public Property Quantity As Decimal?
        Public Property SubCategory As Integer

    End Class

End Namespace
