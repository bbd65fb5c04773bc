Namespace EBTHostController.Interface.BusinessEntities

    ''' <summary>A CDP household's benefit balances, one per benefit month.</summary>
    Public Class cHouseholdBenefitBalance

        Public Property BenefitBalances As New List(Of CDP.cBenefitBalance)

    End Class

End Namespace
