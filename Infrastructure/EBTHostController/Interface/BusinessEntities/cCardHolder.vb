Namespace EBTHostController.Interface.BusinessEntities

    ''' <summary>A CDP cardholder: the card, its household and the person it is issued to.</summary>
    Public Class cCardHolder

        Public Property HouseholdID As String
        Public Property CardNumber As String
        ''' <summary>"P" for the primary cardholder.</summary>
        Public Property TypeCode As String
        ''' <summary>Why the card's status changes (hot card or replacement reason).</summary>
        Public Property ReasonCode As String
        Public Property PhoneNumber As String
        Public Property CardholderPerson As cHouseholdPerson
        Public Property CardholderMailingAddress As cMailingAddress

    End Class

End Namespace
