' Stand-in for the card reader library's data definitions (EDISDataDefinitions): a participant
' slot of a smart card.
Namespace EDISDataDefinitions

    ''' <summary>A participant of the household on a card; ParticipantID 0 marks an empty slot.</summary>
    Public Class Participant

        Public Property ParticipantID As Long
        Public Property FirstName As String
        Public Property MiddleInitial As String
        Public Property LastName As String
        Public Property DateOfBirth As Date
        ''' <summary>The start of the participant's certification.</summary>
        Public Property CertificationDate As Date
        ''' <summary>The end of the participant's certification.</summary>
        Public Property EndDate As Date

    End Class

End Namespace
