Namespace ClinicServicesDataModule.Interface.BusinessEntities.Custom

    ''' <summary>A food item and its quantity as shown and edited for a benefit period.</summary>
    Public Class FIFoodQty

        Public Property CategoryNr As Byte
        Public Property ContainerID As Guid
        Public Property DirectShipInd As Boolean
        Public Property FIndex As Integer
        Public Property ItemQuantityDecimal As Decimal
        Public Property SIndex As Integer
        Public Property SubCategoryNr As Short

    End Class

End Namespace
