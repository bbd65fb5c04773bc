Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>The benefit families loaded by the clinic services data service.</summary>
    Public Class cBenefitFamilyDatasetEntity

        Public Property cBenefitFamilyList As New ClientList(Of cBenefitFamily)

    End Class

End Namespace
