Imports TALMEBEX.EBTCardReader.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.Services.SystemAdministration.BusinessObjects

Namespace EntityTranslators

    ''' <summary>
    ''' Translates the EBT host's response to a logged message into the system administration
    ''' service's message log response.
    ''' </summary>
    Public Class EBTMessageLogResponseTranslator
        Inherits EntityTranslator(Of cEBTMessageLogResponse, EBTMessageLogResponse)

        ''' <summary>
        ''' The service calls this when EBTMessageLogTranslator asks for an EBTMessageLogResponse.
        ''' The service argument goes unused because a response holds no nested entities.
        ''' </summary>
        Protected Overrides Function Translate(ByVal service As IEntityTranslatorService, ByVal source As cEBTMessageLogResponse) As EBTMessageLogResponse
            Dim target As New EBTMessageLogResponse
            ' Copies all six fields of the target unchanged, nullable dates included, so a field
            ' added to either class must be added here or it is dropped before the save.
            With target
                .ID = source.ID
                .EBTML_ID = source.EBTML_ID
                .EBTHostReturnCd = source.EBTHostReturnCd
                .DispositionCd = source.DispositionCd
                .DispositionDt = source.DispositionDt
                .ResendDt = source.ResendDt
            End With
            Return target
        End Function

    End Class

End Namespace
