' Stand-in for the card reader library (EDIS): how the reader's last call went.
Namespace EDIS

    ''' <summary>
    ''' The outcome of the card reader's last call: LastSuccess, and on failure the reader's
    ''' message and, when the failure came from an exception, that exception.
    ''' </summary>
    Public Class CardResult

        Public Property LastSuccess As Boolean
        Public Property LastErrorMessage As String
        Public Property LastException As Exception

    End Class

End Namespace
