' Stand-in for the error log module's service: prints each error it is given and keeps it in
' memory for the rest of the run.
Imports TALMEBEX.ErrorLogController.Interface.Services

Namespace Host

    ''' <summary>An error the error log saved.</summary>
    Public Class ErrorLogEntry

        Public Property ErrorID() As Integer
        Public Property Exception() As Exception
        Public Property StackTrace() As String
    End Class

    ''' <summary>The error log: each error saved is printed as one line and kept in SavedErrors.</summary>
    Public Class ErrorLogService
        Implements IErrorLogService

        Private ReadOnly _savedErrors As New List(Of ErrorLogEntry)

        ''' <summary>The errors saved in this run, in the order they came.</summary>
        Public ReadOnly Property SavedErrors() As List(Of ErrorLogEntry)
            Get
                Return _savedErrors
            End Get
        End Property

        Public Function SaveErrorLog(ByVal errorID As Integer, ByVal ex As Exception, ByVal stackTrace As String) As Integer Implements IErrorLogService.SaveErrorLog
            _savedErrors.Add(New ErrorLogEntry With {.ErrorID = errorID, .Exception = ex, .StackTrace = stackTrace})
            Console.WriteLine("Saved error log " & errorID.ToString() & ": " & ex.GetType().Name & ": " & ex.Message)
            Return errorID
        End Function

        ''' <summary>The new ID is one more than the highest saved so far.</summary>
        Public Function SaveErrorLog(ByVal ex As Exception, ByVal stackTrace As String) As Integer Implements IErrorLogService.SaveErrorLog
            Dim errorID As Integer = 1
            If _savedErrors.Count > 0 Then
                errorID = _savedErrors.Max(Function(entry) entry.ErrorID) + 1
            End If
            Return SaveErrorLog(errorID, ex, stackTrace)
        End Function

    End Class

End Namespace
