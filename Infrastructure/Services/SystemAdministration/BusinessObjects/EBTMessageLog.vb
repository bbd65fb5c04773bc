Namespace Services.SystemAdministration.BusinessObjects

    ''' <summary>A logged EBT host message as the system administration service saves it.</summary>
    Public Class EBTMessageLog

        Public Property EBTMessageContentsXML As String
        Public Property EBTMessageDt As DateTimeOffset
        Public Property EBTMessageLogResponseList As New List(Of EBTMessageLogResponse)
        Public Property EBTMessageTypeCd As String
        Public Property ID As Guid
        Public Property Incf_ID As Guid

    End Class

End Namespace
