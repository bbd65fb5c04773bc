Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace MessageBoardModule.BusinessEntities

    ''' <summary>A benefit period of an EBT card and its foods.</summary>
    Public Class cEBTCardBenefitsBenefit

        Public Property cEBTCardBenefitsFoodList As New ClientList(Of cEBTCardBenefitsFood)
        Public Property ClinicFFID As Integer
        Public Property EndDate As Date
        Public Property StartDate As Date

    End Class

End Namespace
