Namespace EBTHostController.Interface.BusinessEntities

    ''' <summary>
    ''' Security header of a Xerox host request: who sends it, from where, and the token of the
    ''' host session.
    ''' </summary>
    Public Class cSecurityAuthorization

        Public Property eWICSystemID As Short
        Public Property MessageType As String
        Public Property MessageVersion As String
        Public Property WICStateAgencyID As String
        Public Property WICMISSystemID As Short
        Public Property WorkstationID As String
        Public Property StaffPersonID As Guid
        Public Property Username As String
        Public Property MessageDateAndTime As Date
        ''' <summary>The token the host gave at sign-on or with its last reply.</summary>
        Public Property SecurityToken As String

    End Class

End Namespace
