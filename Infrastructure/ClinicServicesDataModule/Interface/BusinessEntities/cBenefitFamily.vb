Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>
    ''' A benefit family: its members and their participant records, its income families,
    ''' addresses and clinics. Addresses, clinics and participant records are current while their
    ''' EndDt is Nothing or in the future.
    ''' </summary>
    Public Class cBenefitFamily
        Inherits cWICBusinessObject

#Region "Properties"

        Public Property AltPhoneAreaCd As String
        Public Property AltPhoneNr As String
        Public Property cFamilyAddressDeletedList As New ClientList(Of cFamilyAddress)
        Public Property cFamilyAddressList As New ClientList(Of cFamilyAddress)
        Public Property cFamilyClinicList As New ClientList(Of cFamilyClinic)
        Public Property cFamilyMemberList As New ClientList(Of cFamilyMember)
        Public Property cIncomeFamilyList As New ClientList(Of cIncomeFamily)
        Public Property cSignatureImageList As New ClientList(Of cSignatureImage)
        Public Property DoNotCallAlternateIn As Boolean?
        Public Property DoNotCallIn As Boolean?
        Public Property DoNotMailIn As Boolean?
        Public Property EmailAddress As String
        Public Property FamilyFloatingDayToUse As Integer
        Public Property FFFamilyID As Long
        Public Property HomePhoneAreaCd As String
        Public Property HomePhoneNr As String
        Public Property ID As Guid
        Public Property InvestigatorCd As String
        Public Property LAClinicId As String
        Public Property OutputLanguageCd As String

#End Region

#Region "Current data"

        ''' <summary>The family's current addresses.</summary>
        Public ReadOnly Property CurrentAddresses As ClientList(Of cFamilyAddress)
            Get
                Return New ClientList(Of cFamilyAddress)(cFamilyAddressList.Where(Function(address) IsCurrent(address.EndDt)))
            End Get
        End Property

        ''' <summary>The family's current clinic, or Nothing.</summary>
        Public ReadOnly Property CurrentFamilyClinic As cFamilyClinic
            Get
                Return cFamilyClinicList.FirstOrDefault(Function(clinic) IsCurrent(clinic.EndDt))
            End Get
        End Property

        ''' <summary>The current participant records of all the family's members.</summary>
        Public ReadOnly Property CurrentParticipants As ClientList(Of cParticipant)
            Get
                Return New ClientList(Of cParticipant)(From member In cFamilyMemberList
                                                       From participant In member.cParticipantList
                                                       Where IsCurrent(participant.EndDt)
                                                       Select participant)
            End Get
        End Property

        ''' <summary>The family member who endorses for the family (EndorserIn), or Nothing.</summary>
        Public ReadOnly Property Endorser As cFamilyMember
            Get
                Return cFamilyMemberList.FirstOrDefault(Function(member) member.EndorserIn)
            End Get
        End Property

        ''' <summary>The current participants who belong to the given income family.</summary>
        Public Function GetCurrentParticipantsWithinEconmicUnit(ByVal incomeFamily As cIncomeFamily) As ClientList(Of cParticipant)
            Return New ClientList(Of cParticipant)(CurrentParticipants.Where(Function(participant) participant.CINIncmFmlyID.Equals(incomeFamily.ID)))
        End Function

        ''' <summary>The family's income family with the given ID, or Nothing.</summary>
        Public Function GetIncomeFamily(ByVal incFID As Guid) As cIncomeFamily
            Return cIncomeFamilyList.FirstOrDefault(Function(incomeFamily) incomeFamily.ID = incFID)
        End Function

        Private Shared Function IsCurrent(ByVal endDt As DateTimeOffset?) As Boolean
            Return Not endDt.HasValue OrElse endDt.Value > DateTimeOffset.Now
        End Function

#End Region

    End Class

End Namespace
