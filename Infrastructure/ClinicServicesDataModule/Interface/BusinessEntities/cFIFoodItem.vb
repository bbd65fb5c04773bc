Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>A food item of a food instrument.</summary>
    Public Class cFIFoodItem
    End Class

End Namespace
