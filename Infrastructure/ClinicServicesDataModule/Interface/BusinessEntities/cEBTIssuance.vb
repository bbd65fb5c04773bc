Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>An issuance of benefits on an EBT card.</summary>
    Public Class cEBTIssuance

        ''' <summary>
        ''' Both child lists are created per instance, so a new issuance has empty food and unique
        ''' issuance lists rather than Nothing.
        ''' </summary>
        Public Property cEBTIssuedFoodList As New ClientList(Of cEBTIssuedFood)
        Public Property cEBTUniqueIssuanceList As New ClientList(Of cEBTUniqueIssuance)
        Public Property EBTC_ID As Guid
        Public Property EBTIssueTypeCd As String
        Public Property ID As Guid
        ''' <summary>
        ''' IssueDt and IssueDtAsSaved are not nullable, so an unset date reads as
        ''' DateTimeOffset.MinValue, not Nothing.
        ''' </summary>
        Public Property IssueDt As DateTimeOffset
        Public Property IssueDtAsSaved As DateTimeOffset

    End Class

End Namespace
