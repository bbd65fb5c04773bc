Namespace EBTHostController.Interface.BusinessEntities.Xerox

    ''' <summary>A Xerox benefit adjustment: one benefit month to credit or debit.</summary>
    Public Class cMonthlyFoodBenefit

        Public Property HouseholdID As String
        Public Property eWICCardNumber As String
        Public Property UniqueBenefitID As Double?
        Public Property LocalAgencyID As String
        Public Property ClinicID As String
        Public Property BenefitBeginDate As Date
        Public Property BenefitEndDate As Date
        ''' <summary>"001" credits the quantities, "003" debits them.</summary>
        Public Property BenefitActionCode As String
        Public Property FoodBenefits As List(Of cFoodBenefit)

    End Class

End Namespace
