' Stand-in for the card reader library's data definitions (EDISDataDefinitions): the state
' record of a smart card.
Namespace EDISDataDefinitions

    ''' <summary>
    ''' The state record of a card. StatusChangeReason is a code of the EBT status change reasons
    ''' (code table 191) and RevocationReason a code of the hot list lock byte (code table 192),
    ''' both as numeric text.
    ''' </summary>
    Public Class CardState

        Public Property AuthorizationDate As Date
        Public Property StatusChangeReason As String
        Public Property StatusChangeDate As Date
        Public Property RevocationReason As String
        Public Property HotListLockDate As Date

    End Class

End Namespace
