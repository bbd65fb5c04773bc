Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>
    ''' A participant record of a family member: current while EndDt is Nothing or in the
    ''' future. CINIncmFmlyID is the income family the participant belongs to; FamilyMember and
    ''' FMem_ID name the member whose record it is.
    ''' </summary>
    Public Class cParticipant

#Region "Properties"

        Public Property BirthDt As DateTimeOffset?
        Public Property cCertificationList As New ClientList(Of cCertification)
        Public Property CINIncmFmlyID As Guid?
        Public Property cParticipantEBTIssuanceList As New ClientList(Of cParticipantEBTIssuance)
        Public Property EndDt As DateTimeOffset?
        Public Property FamilyMember As cFamilyMember
        Public Property FirstName As String
        Public Property FMem_ID As Guid
        Public Property IsActiveStatus As Boolean
        Public Property IsFosterChild As Boolean
        Public Property LastName As String
        Public Property LastNameSuffix As String
        Public Property MiddleName As String
        Public Property SexCd As String

#End Region

#Region "Certifications"

        ''' <summary>The certification with the latest StartDt, or Nothing.</summary>
        Public ReadOnly Property LatestCertification As cCertification
            Get
                Return cCertificationList.OrderByDescending(Function(cert) cert.StartDt).FirstOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' Of the terminations of all the participant's certifications, the one with the latest
        ''' EffectiveDt, or Nothing.
        ''' </summary>
        Public ReadOnly Property LatestCertificationTermination As cCertificationTermination
            Get
                Return LatestOf(cCertificationList.SelectMany(Function(cert) cert.cCertificationTerminationList))
            End Get
        End Property

        ''' <summary>
        ''' Of the terminations of the latest certification, the one with the latest EffectiveDt,
        ''' or Nothing.
        ''' </summary>
        Public ReadOnly Property MostCurrentCertificationTermination As cCertificationTermination
            Get
                Dim cert As cCertification = LatestCertification
                If cert Is Nothing Then Return Nothing
                Return LatestOf(cert.cCertificationTerminationList)
            End Get
        End Property

        Private Shared Function LatestOf(ByVal terminations As IEnumerable(Of cCertificationTermination)) As cCertificationTermination
            Return terminations.OrderByDescending(Function(term) term.EffectiveDt).FirstOrDefault()
        End Function

#End Region

    End Class

End Namespace
