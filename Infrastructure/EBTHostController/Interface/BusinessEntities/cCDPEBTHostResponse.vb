Namespace EBTHostController.Interface.BusinessEntities

    ''' <summary>Reply of the CDP host: its return code and the data asked for.</summary>
    Public Class cCDPEBTHostResponse(Of T)

        Public Property ReturnCode As String
        Public Property Result As T

    End Class

End Namespace
