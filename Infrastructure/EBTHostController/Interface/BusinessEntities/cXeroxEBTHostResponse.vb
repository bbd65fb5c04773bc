Namespace EBTHostController.Interface.BusinessEntities

    ''' <summary>
    ''' Reply of the Xerox host: the result (a host return code such as "0000", or the data
    ''' asked for) and the security token to send with the next request.
    ''' </summary>
    Public Class cXeroxEBTHostResponse(Of T)

        Public Property Result As T
        Public Property SecurityToken As String

    End Class

End Namespace
