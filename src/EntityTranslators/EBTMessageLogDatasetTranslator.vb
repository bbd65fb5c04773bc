Imports TALMEBEX.EBTCardReader.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.Services.SystemAdministration.BusinessObjects

Namespace EntityTranslators

    ''' <summary>
    ''' Translates the module's EBT message logs into the dataset the system administration
    ''' service saves; each log is translated by the EBTMessageLogTranslator.
    ''' </summary>
    Public Class EBTMessageLogDatasetTranslator
        Inherits EntityTranslator(Of cEBTMessageLogDatasetEntity, EBTMessageLogDatasetEntity)

        Protected Overrides Function Translate(ByVal service As IEntityTranslatorService, ByVal source As cEBTMessageLogDatasetEntity) As EBTMessageLogDatasetEntity
            Dim target As New EBTMessageLogDatasetEntity
            For Each msgLog As cEBTMessageLog In source.cEBTMessageLogList
                target.EBTMessageLogList.Add(service.Translate(Of EBTMessageLog)(msgLog))
            Next
            Return target
        End Function

    End Class

End Namespace
