Namespace EBTHostController.Interface.BusinessEntities

    ''' <summary>One change in a CDP card's history.</summary>
    Public Class cCardHistoryResult

        Public Property CardNumber As String
        ''' <summary>"001" card added, "002" card updated or replaced, "003" card deactivated.</summary>
        Public Property ActionCode As String
        Public Property ReasonCode As String
        ''' <summary>When the change took effect, in UTC.</summary>
        Public Property EffectiveDate As Date

    End Class

End Namespace
