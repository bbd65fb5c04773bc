Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities

Namespace ErrorMessageController.Interface.Services

    ''' <summary>The system's message table.</summary>
    Public Interface IErrorMessageService

        ''' <summary>
        ''' A new copy of the message of that number, which the caller may format in place; Nothing
        ''' when there is none.
        ''' </summary>
        Function GetErrorMessage(ByVal errorNumber As Integer) As cErrorMessage
    End Interface

End Namespace
