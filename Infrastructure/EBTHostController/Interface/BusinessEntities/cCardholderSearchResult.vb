Namespace EBTHostController.Interface.BusinessEntities

    ''' <summary>
    ''' One card found by a Xerox cardholder search. FunctionReturnCode carries the host's
    ''' result; a search that finds no card answers with one row that holds only the code.
    ''' </summary>
    Public Class cCardholderSearchResult

        Public Property FunctionReturnCode As String
        Public Property eWICCardNumber As String
        ''' <summary>"A001" active, "A002" deactivated (hot).</summary>
        Public Property CardStatusCode As String
        Public Property CardStatusReasonCode As String
        Public Property CardStatusDate As DateTimeOffset

    End Class

End Namespace
