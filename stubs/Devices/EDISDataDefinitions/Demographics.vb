' Stand-in for the card reader library's data definitions (EDISDataDefinitions): the household
' data a smart card holds.
Namespace EDISDataDefinitions

    ''' <summary>
    ''' The household on a card: its family (economic unit) number, clinic, head of household and
    ''' six participant slots.
    ''' </summary>
    Public Class Demographics

        Private Const ParticipantSlots As Integer = 6

        Public Property FamilyID As Long
        Public Property ClinicID As String
        Public Property ClinicName As String
        Public Property HeadOfHouseholdFirstName As String
        Public Property HeadOfHouseholdMiddleInitial As String
        Public Property HeadOfHouseholdLastName As String
        ''' <summary>The participant slots of the card; an empty slot has ParticipantID 0.</summary>
        Public Property Participants As Participant()

        Public Sub New()
            Participants = New Participant(ParticipantSlots - 1) {}
            For i As Integer = 0 To ParticipantSlots - 1
                Participants(i) = New Participant
            Next
        End Sub

    End Class

End Namespace
