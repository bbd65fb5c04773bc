Imports TALMEBEX.LAClinicCountiesController.Interface.BusinessEntities

Namespace LAClinicCountiesController.Interface.Services

    ''' <summary>The local agencies and their clinics. A lookup that finds nothing returns Nothing.</summary>
    Public Interface ILocalAgencyService

        ''' <summary>The clinic of that ID.</summary>
        Function GetClinic(ByVal clinicID As Guid) As cClinicList

        ''' <summary>The clinic of that clinic number.</summary>
        Function GetClinic(ByVal ffClinicID As Integer) As cClinicList

        ''' <summary>
        ''' The clinic as "agency-clinic name", agency number in two digits and clinic number in
        ''' three, e.g. "01-101 Northside WIC Clinic"; empty when there is no such clinic.
        ''' </summary>
        Function GetClinicIDLAIDClinicName(ByVal clinicID As Guid) As String

        ''' <summary>The local agency of that ID.</summary>
        Function GetLocalAgency(ByVal laID As Guid) As cLocalAgency

        ''' <summary>The local agency of that agency number.</summary>
        Function GetLocalAgencyByFFID(ByVal ffID As Integer?) As cLocalAgency
    End Interface

End Namespace
