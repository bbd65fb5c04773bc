Namespace EBTHostController.Interface.BusinessEntities

    ''' <summary>
    ''' A CDP benefit adjustment: the months of food benefits to credit or debit on a household's
    ''' account.
    ''' </summary>
    Public Class cHouseholdBenefit

        Public Property HouseholdID As String
        Public Property CardNumber As String
        ''' <summary>"001" credits the quantities, "003" debits them.</summary>
        Public Property ActionCode As String
        Public Property MonthlyFoodBenefits As New List(Of CDP.cMonthlyFoodBenefit)

    End Class

End Namespace
