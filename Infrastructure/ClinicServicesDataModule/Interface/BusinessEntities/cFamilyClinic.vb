Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>A clinic a benefit family belongs to; current while EndDt is Nothing or in the future.</summary>
    Public Class cFamilyClinic

        Public Property ClinicName As String
        Public Property Cln_ID As Guid
        Public Property EndDt As DateTimeOffset?
        Public Property LAID As Guid?

    End Class

End Namespace
