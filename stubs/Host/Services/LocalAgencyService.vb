' Stand-in for the local agency, clinic and county module's service: reads the local agencies
' and their clinics from agencies.xml in the host data folder.
Imports TALMEBEX.LAClinicCountiesController.Interface.BusinessEntities
Imports TALMEBEX.LAClinicCountiesController.Interface.Services

Namespace Host

    ''' <summary>
    ''' The local agencies of agencies.xml, agency elements with their clinics in
    ''' cClinicListList; a clinic takes LA_ID and FFLocalAgencyID from its agency.
    ''' </summary>
    Public Class LocalAgencyService
        Implements ILocalAgencyService

        Public Function GetClinic(ByVal clinicID As Guid) As cClinicList Implements ILocalAgencyService.GetClinic
            Return Clinics().FirstOrDefault(Function(clinic) clinic.ID = clinicID)
        End Function

        Public Function GetClinic(ByVal ffClinicID As Integer) As cClinicList Implements ILocalAgencyService.GetClinic
            Return Clinics().FirstOrDefault(Function(clinic) clinic.FFClinicID = ffClinicID)
        End Function

        Public Function GetClinicIDLAIDClinicName(ByVal clinicID As Guid) As String Implements ILocalAgencyService.GetClinicIDLAIDClinicName
            Dim clinic As cClinicList = GetClinic(clinicID)
            If clinic Is Nothing Then
                Return String.Empty
            End If
            Return clinic.FFLocalAgencyID.ToString("00") & "-" & clinic.FFClinicID.ToString("000") & " " & clinic.Name
        End Function

        Public Function GetLocalAgency(ByVal laID As Guid) As cLocalAgency Implements ILocalAgencyService.GetLocalAgency
            Return Agencies().FirstOrDefault(Function(agency) agency.ID = laID)
        End Function

        Public Function GetLocalAgencyByFFID(ByVal ffID As Integer?) As cLocalAgency Implements ILocalAgencyService.GetLocalAgencyByFFID
            Return Agencies().FirstOrDefault(Function(agency) ffID.HasValue AndAlso agency.FFLocalAgencyID = ffID.Value)
        End Function

        Private Function Agencies() As List(Of cLocalAgency)
            Dim agencyList As List(Of cLocalAgency) = HostData.Load(Of cLocalAgency)("agencies.xml", "agency")
            For Each agency As cLocalAgency In agencyList
                For Each clinic As cClinicList In agency.cClinicListList
                    clinic.LA_ID = agency.ID
                    clinic.FFLocalAgencyID = agency.FFLocalAgencyID
                Next
            Next
            Return agencyList
        End Function

        Private Function Clinics() As IEnumerable(Of cClinicList)
            Return Agencies().SelectMany(Function(agency) agency.cClinicListList)
        End Function

    End Class

End Namespace
