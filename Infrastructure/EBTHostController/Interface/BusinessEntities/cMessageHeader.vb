Namespace EBTHostController.Interface.BusinessEntities

    ''' <summary>
    ''' Header of a CDP host request: sender, agency and clinic, message type and the system-wide
    ''' sign-on password.
    ''' </summary>
    Public Class cMessageHeader

        Public Property ICDVersion As String
        Public Property WICEBTSystemID As String
        Public Property WICStateAgencyID As String
        Public Property WICMISSystemID As String
        Public Property LocalAgencyID As String
        Public Property ClinicID As String
        Public Property MessageType As String
        Public Property UniqueTransactionID As String
        Public Property FunctionReturnCode As String
        Public Property StaffPersonID As Guid
        Public Property WorkstationID As String
        Public Property Username As String
        Public Property Password As String
        Public Property TransmissionDateTime As Date

    End Class

End Namespace
