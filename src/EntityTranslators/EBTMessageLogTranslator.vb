Imports TALMEBEX.EBTCardReader.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.Services.SystemAdministration.BusinessObjects

Namespace EntityTranslators

    ''' <summary>
    ''' Translates an EBT message log into the system administration service's message log; each
    ''' response is translated by the EBTMessageLogResponseTranslator.
    ''' </summary>
    Public Class EBTMessageLogTranslator
        Inherits EntityTranslator(Of cEBTMessageLog, EBTMessageLog)

        ''' <summary>
        ''' Reached through service.Translate from EBTMessageLogDatasetTranslator, once for each log
        ''' in the dataset.
        ''' </summary>
        Protected Overrides Function Translate(ByVal service As IEntityTranslatorService, ByVal source As cEBTMessageLog) As EBTMessageLog
            Dim target As New EBTMessageLog
            ' Copies the five scalar fields unchanged; the response list is filled separately
            ' below.
            With target
                .ID = source.ID
                .Incf_ID = source.Incf_ID
                .EBTMessageTypeCd = source.EBTMessageTypeCd
                .EBTMessageDt = source.EBTMessageDt
                .EBTMessageContentsXML = source.EBTMessageContentsXML
            End With
            ' Each response goes back through the service, which throws InvalidOperationException
            ' unless an EBTMessageLogResponseTranslator is registered. An empty list gives a log
            ' with no responses.
            For Each response As cEBTMessageLogResponse In source.cEBTMessageLogResponseList
                target.EBTMessageLogResponseList.Add(service.Translate(Of EBTMessageLogResponse)(response))
            Next
            ' The responses keep their source order.
            Return target
        End Function

    End Class

End Namespace
