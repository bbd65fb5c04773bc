Imports TALMEBEX.Services.SystemAdministration.BusinessObjects

Namespace SystemAdminProxyService

    ''' <summary>
    ''' The system administration proxy of the shell: saves the logs of the messages exchanged
    ''' with the EBT host.
    ''' </summary>
    Public Interface ISystemAdminProxyService

        ''' <summary>Saves the given EBT message logs with their host responses.</summary>
        Sub SaveEBTMessageLogs(ByVal logs As EBTMessageLogDatasetEntity)

    End Interface

End Namespace
