Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>
    ''' An EBT card. Its state comes from its transactions: it is active when the most recent of
    ''' its SETP, REPL, REIN and HOTC transactions is not a HOTC, and hot when it is.
    ''' </summary>
    Public Class cEBTCard

#Region "Properties"

        Public Property CardNr As Decimal
        Public Property cEBTAdjustmentTransactionList As New ClientList(Of cEBTAdjustmentTransaction)
        Public Property cEBTCardTransactionDeletedList As New ClientList(Of cEBTCardTransaction)
        Public Property cEBTCardTransactionList As New ClientList(Of cEBTCardTransaction)
        Public Property cEBTIssuanceList As New ClientList(Of cEBTIssuance)
        Public Property ID As Guid
        Public Property IncF_ID As Guid?

#End Region

#Region "State"

        ''' <summary>True when the card's most recent active or hot transaction is a HOTC.</summary>
        Public ReadOnly Property IsAHotCard As Boolean
            Get
                Dim trans As cEBTCardTransaction = MostRecentActiveOrHotTransaction
                Return trans IsNot Nothing AndAlso trans.MakesCardHot
            End Get
        End Property

        ''' <summary>True when the card's most recent active or hot transaction is a SETP, REPL or REIN.</summary>
        Public ReadOnly Property IsAnActiveCard As Boolean
            Get
                Dim trans As cEBTCardTransaction = MostRecentActiveOrHotTransaction
                Return trans IsNot Nothing AndAlso trans.MakesCardActive
            End Get
        End Property

        ''' <summary>
        ''' The latest (by TransactionDt) of the card's SETP, REPL, REIN and HOTC transactions, or
        ''' Nothing.
        ''' </summary>
        Public ReadOnly Property MostRecentActiveOrHotTransaction As cEBTCardTransaction
            Get
                Return MostRecent(cEBTCardTransactionList.Where(Function(trans) trans.MakesCardActive OrElse trans.MakesCardHot))
            End Get
        End Property

        ''' <summary>The latest (by TransactionDt) of the card's transactions, or Nothing.</summary>
        Public ReadOnly Property MostRecentCardTransaction As cEBTCardTransaction
            Get
                Return MostRecent(cEBTCardTransactionList)
            End Get
        End Property

        ''' <summary>
        ''' The transaction with the latest TransactionDt; of equal dates the first in the list.
        ''' </summary>
        Private Shared Function MostRecent(ByVal transactions As IEnumerable(Of cEBTCardTransaction)) As cEBTCardTransaction
            Return transactions.OrderByDescending(Function(trans) trans.TransactionDt).FirstOrDefault()
        End Function

#End Region

        ''' <summary>
        ''' A copy of the card with lists of its own, holding the same transactions, issuances and
        ''' adjustments.
        ''' </summary>
        Public Function CloneMe() As cEBTCard
            Dim clone As cEBTCard = CType(MemberwiseClone(), cEBTCard)
            clone.cEBTAdjustmentTransactionList = New ClientList(Of cEBTAdjustmentTransaction)(cEBTAdjustmentTransactionList)
            clone.cEBTCardTransactionDeletedList = New ClientList(Of cEBTCardTransaction)(cEBTCardTransactionDeletedList)
            clone.cEBTCardTransactionList = New ClientList(Of cEBTCardTransaction)(cEBTCardTransactionList)
            clone.cEBTIssuanceList = New ClientList(Of cEBTIssuance)(cEBTIssuanceList)
            Return clone
        End Function

    End Class

End Namespace
