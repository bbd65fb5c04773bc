Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>An address of a benefit family; current while EndDt is Nothing or in the future.</summary>
    Public Class cFamilyAddress
        Inherits cWICBusinessObject

        Public Property AddressTypeCd As String
        Public Property Apartment As String
        Public Property City As String
        Public Property EndDt As DateTimeOffset?
        Public Property POBox As String
        Public Property State As String
        Public Property StreetAddrLine1 As String
        Public Property StreetAddrLine2 As String
        Public Property ZipCode As String
        Public Property ZipPlus4 As String

    End Class

End Namespace
