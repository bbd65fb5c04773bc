Namespace EBTHostController.Interface.BusinessEntities.Xerox

    ''' <summary>What is left of one food in a Xerox benefit month.</summary>
    Public Class cFoodBenefitBalance

        Public Property CategoryCode As String
        Public Property SubcategoryCode As String
        Public Property AvailableBenefitQuantity As Decimal

    End Class

End Namespace
