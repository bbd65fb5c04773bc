Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>A manual balance adjustment made on an EBT card.</summary>
    Public Class cEBTAdjustmentTransaction

        ''' <summary>
        ''' Each new adjustment starts with its own empty food list, so callers can add foods
        ''' without creating the list first.
        ''' </summary>
        Public Property cEBTAdjustmentFoodList As New ClientList(Of cEBTAdjustmentFood)
        Public Property EBTC_ID As Guid
        Public Property ID As Guid
        Public Property ManAdjReason As String
        Public Property ManAdjReasonCd As String
        Public Property ReadCardContentsXML As String
        Public Property Recipient_ID As Guid?
        Public Property SendDt As DateTimeOffset?
        Public Property SendDtDate As Date?
        Public Property SendFileNm As String
        ''' <summary>
        ''' TransactionDt is not nullable, so until it is assigned it holds DateTimeOffset's default
        ''' of MinValue. The AsSaved and Date companions are nullable and can be Nothing.
        ''' </summary>
        Public Property TransactionDt As DateTimeOffset
        Public Property TransactionDtAsSaved As DateTimeOffset?
        Public Property TransactionDtDate As Date?
        Public Property TransTypeCd As String
        ''' <summary>
        ''' UniqueNr is a plain Integer and starts at 0 until it is set.
        ''' </summary>
        Public Property UniqueNr As Integer

    End Class

End Namespace
