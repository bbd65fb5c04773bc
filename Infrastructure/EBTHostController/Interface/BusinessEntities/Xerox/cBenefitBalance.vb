Namespace EBTHostController.Interface.BusinessEntities.Xerox

    ''' <summary>
    ''' Balance of one Xerox benefit month: the host's return code, the dates ("yyyy-MM-dd"),
    ''' the latest issuance number and the foods left. An error answers with one balance that
    ''' holds only the return code.
    ''' </summary>
    Public Class cBenefitBalance

        Public Property FunctionReturnCode As String
        Public Property BenefitStartDate As String
        Public Property BenefitEndDate As String
        Public Property UniqueBenefitID As Long
        Public Property FoodBenefitBalances As List(Of cFoodBenefitBalance)

    End Class

End Namespace
