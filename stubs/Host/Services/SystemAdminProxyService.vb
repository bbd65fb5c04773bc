' Stand-in for the shell's system administration proxy, the web service client that saves EBT
' host message logs in the WIC database: it prints and keeps the logs it is given.
Imports TALMEBEX.Services.SystemAdministration.BusinessObjects
Imports TALMEBEX.SystemAdminProxyService

Namespace Host

    ''' <summary>The EBT message logs saved during the run.</summary>
    Public Class SystemAdminProxyService
        Implements ISystemAdminProxyService

        Private _savedMessageLogs As New List(Of EBTMessageLog)

        ''' <summary>Every message log saved, in order.</summary>
        Public ReadOnly Property SavedMessageLogs() As List(Of EBTMessageLog)
            Get
                Return _savedMessageLogs
            End Get
        End Property

        ''' <summary>Keeps each log and prints one line for it: its message type, income family and host return codes.</summary>
        Public Sub SaveEBTMessageLogs(ByVal logs As EBTMessageLogDatasetEntity) Implements ISystemAdminProxyService.SaveEBTMessageLogs
            For Each log As EBTMessageLog In logs.EBTMessageLogList
                _savedMessageLogs.Add(log)
                Console.WriteLine("Saved EBT message log {0} of income family {1}: host return code {2}", log.EBTMessageTypeCd, log.Incf_ID,
                                  String.Join(", ", log.EBTMessageLogResponseList.Select(Function(response) response.EBTHostReturnCd & " (disposition " & response.DispositionCd & ")")))
            Next
        End Sub

    End Class

End Namespace
