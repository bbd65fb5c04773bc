Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace [Interface].BusinessEntities

    ''' <summary>The EBT message logs to be saved.</summary>
    Public Class cEBTMessageLogDatasetEntity

        Public Property cEBTMessageLogList As New ClientList(Of cEBTMessageLog)

    End Class

End Namespace
