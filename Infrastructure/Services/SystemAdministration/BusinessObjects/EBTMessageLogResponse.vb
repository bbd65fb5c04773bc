Namespace Services.SystemAdministration.BusinessObjects

    ''' <summary>The EBT host's response to a logged message as the system administration service saves it.</summary>
    Public Class EBTMessageLogResponse

        Public Property DispositionCd As String
        Public Property DispositionDt As DateTimeOffset?
        Public Property EBTHostReturnCd As String
        Public Property EBTML_ID As Guid
        Public Property ID As Guid
        Public Property ResendDt As DateTimeOffset?

    End Class

End Namespace
