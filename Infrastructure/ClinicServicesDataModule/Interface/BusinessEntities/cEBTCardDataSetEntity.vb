Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>The EBT cards loaded by the clinic services data service.</summary>
    Public Class cEBTCardDataSetEntity

        Public Property cEBTCardList As New ClientList(Of cEBTCard)

    End Class

End Namespace
