Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>A member of a benefit family; a participant member has its participant records in cParticipantList.</summary>
    Public Class cFamilyMember

        Public Property BirthDt As DateTimeOffset?
        Public Property BirthDtAsSaved As DateTimeOffset?
        Public Property BirthDtDate As Date?
        Public Property cParticipantList As New ClientList(Of cParticipant)
        Public Property FFMemberID As Long
        Public Property FirstName As String
        Public Property ID As Guid
        Public Property IsParticipant As Boolean
        Public Property LastName As String
        Public Property LastNameSuffix As String
        Public Property MiddleName As String
        Public Property ParentGuardianIn As Boolean

        ''' <summary>True for the member who endorses for the family (the benefit family's Endorser).</summary>
        Public Property EndorserIn As Boolean

    End Class

End Namespace
