Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace MessageBoardModule.BusinessEntities

    ''' <summary>The benefits of an EBT card as shown on the benefits board.</summary>
    Public Class cEBTCardBenefits

        Public Property CardNumber As String
        Public Property cEBTCardBenefitsBenefitList As New ClientList(Of cEBTCardBenefitsBenefit)
        Public Property EconomicUnit As String
        Public Property FamilyID As Long
        Public Property LAClinic As String

    End Class

End Namespace
