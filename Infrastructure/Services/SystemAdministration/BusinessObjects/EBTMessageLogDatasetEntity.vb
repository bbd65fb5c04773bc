Namespace Services.SystemAdministration.BusinessObjects

    ''' <summary>The EBT message logs sent to the system administration service to be saved.</summary>
    Public Class EBTMessageLogDatasetEntity

        Public Property EBTMessageLogList As New List(Of EBTMessageLog)

    End Class

End Namespace
