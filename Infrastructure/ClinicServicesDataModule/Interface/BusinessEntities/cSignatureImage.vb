Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>A signature image kept with a benefit family.</summary>
    Public Class cSignatureImage
    End Class

End Namespace
