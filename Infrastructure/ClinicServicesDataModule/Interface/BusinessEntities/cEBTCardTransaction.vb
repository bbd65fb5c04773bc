Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>
    ''' A transaction recorded on an EBT card: SETP (setup), REPL (replacement) and REIN (reinstate)
    ''' make the card active, HOTC makes it hot; CPIN, FPIN, UNLK and the others are audit records.
    ''' </summary>
    Public Class cEBTCardTransaction

        Public Property Cln_ID As Guid?
        Public Property EBTC_ID As Guid
        Public Property EBTTransactionTypeCd As String
        Public Property HotCardEffectiveDt As DateTimeOffset?
        Public Property HotCardReasonCd As String
        Public Property ID As Guid
        Public Property LA_ID As Guid?
        Public Property SendDt As DateTimeOffset?
        Public Property SendFileNm As String
        Public Property TransactionDt As DateTimeOffset?

        ''' <summary>True for a SETP, REPL or REIN transaction, which makes its card active.</summary>
        Friend ReadOnly Property MakesCardActive As Boolean
            Get
                Return {"SETP", "REPL", "REIN"}.Contains(Trim(EBTTransactionTypeCd))
            End Get
        End Property

        ''' <summary>True for a HOTC transaction, which makes its card hot.</summary>
        Friend ReadOnly Property MakesCardHot As Boolean
            Get
                Return Trim(EBTTransactionTypeCd) = "HOTC"
            End Get
        End Property

    End Class

End Namespace
