Namespace EBTHostController.Interface.BusinessEntities.CDP

    ''' <summary>What is left of one food in a CDP benefit month.</summary>
    Public Class cFoodBenefitBalance

        Public Property CategoryCode As String
        Public Property SubcategoryCode As String
        Public Property AvailableBenefitQuantity As Decimal

    End Class

End Namespace
