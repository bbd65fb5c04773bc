' Stand-in for the error message module's service: reads the message table from messages.xml in
' the host data folder.
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services

Namespace Host

    ''' <summary>
    ''' The messages of messages.xml, one message element each. The file is read on every call,
    ''' so each caller gets a copy it may format in place.
    ''' </summary>
    Public Class ErrorMessageService
        Implements IErrorMessageService

        Public Function GetErrorMessage(ByVal errorNumber As Integer) As cErrorMessage Implements IErrorMessageService.GetErrorMessage
            Return HostData.Load(Of cErrorMessage)("messages.xml", "message").FirstOrDefault(Function(message) message.PublicErrorCd = errorNumber)
        End Function

    End Class

End Namespace
