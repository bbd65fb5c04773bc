Namespace EBTHostController.Interface.BusinessEntities.CDP

    ''' <summary>One benefit month of a CDP benefit adjustment.</summary>
    Public Class cMonthlyFoodBenefit

        Public Property BenefitBeginDate As Date
        Public Property BenefitEndDate As Date
        ''' <summary>The unique issuance number; none on a debit.</summary>
        Public Property BenefitIsuuanceID As Double?
        Public Property Foodbenefits As List(Of cFoodBenefit)

    End Class

End Namespace
