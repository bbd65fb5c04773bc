Namespace EBTHostController.Interface.BusinessEntities.Xerox

    ''' <summary>Quantity of one food (category and subcategory) in a Xerox benefit adjustment.</summary>
    Public Class cFoodBenefit

        Public Property CategoryCode As String
        Public Property SubCategoryCode As String
        Public Property BenefitQuantity As Decimal

    End Class

End Namespace
