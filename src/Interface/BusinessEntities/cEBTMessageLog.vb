Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace [Interface].BusinessEntities

    ''' <summary>A message exchanged with the EBT host, logged with its responses.</summary>
    Public Class cEBTMessageLog

        Public Property cEBTMessageLogResponseList As New ClientList(Of cEBTMessageLogResponse)
        Public Property EBTMessageContentsXML As String
        Public Property EBTMessageDt As DateTimeOffset
        Public Property EBTMessageTypeCd As String
        Public Property ID As Guid
        Public Property Incf_ID As Guid

    End Class

End Namespace
