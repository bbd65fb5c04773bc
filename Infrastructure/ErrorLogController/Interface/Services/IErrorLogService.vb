Namespace ErrorLogController.Interface.Services

    ''' <summary>The system's error log.</summary>
    Public Interface IErrorLogService

        ''' <summary>Logs an error under the ID an earlier entry got, and returns that ID.</summary>
        Function SaveErrorLog(ByVal errorID As Integer, ByVal ex As Exception, ByVal stackTrace As String) As Integer

        ''' <summary>Logs an error under a new ID and returns the ID.</summary>
        Function SaveErrorLog(ByVal ex As Exception, ByVal stackTrace As String) As Integer
    End Interface

End Namespace
