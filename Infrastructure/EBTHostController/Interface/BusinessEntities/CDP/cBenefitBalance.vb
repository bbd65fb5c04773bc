Namespace EBTHostController.Interface.BusinessEntities.CDP

    ''' <summary>
    ''' Balance of one CDP benefit month: its dates ("yyyy-MM-dd"), the latest issuance number,
    ''' every issuance and adjustment number applied to it, and the foods left.
    ''' </summary>
    Public Class cBenefitBalance

        Public Property BenefitStartDate As String
        Public Property BenefitEndDate As String
        Public Property UniqueBenefitID As Long?
        Public Property AllUniqueBenefitIDs As List(Of Long)
        Public Property FoodBenefitBalances As List(Of cFoodBenefitBalance)

    End Class

End Namespace
