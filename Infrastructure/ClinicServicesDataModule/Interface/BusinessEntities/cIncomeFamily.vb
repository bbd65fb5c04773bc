Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>
    ''' An income family (economic unit) of a benefit family, with its EBT cards. ActiveCardNr and
    ''' HotCardNr name its current active and hot cards.
    ''' </summary>
    Public Class cIncomeFamily

#Region "Properties"

        Public Property ActiveCardNr As Decimal?
        Public Property BFam_ID As Guid
        Public Property CardNr As Decimal?
        Public Property cEBTCardList As New ClientList(Of cEBTCard)
        Public Property cEBTUndistributedFoodList As New ClientList(Of cEBTUndistributedFood)
        Public Property EconomicUnitNr As Long
        Public Property EndDt As DateTimeOffset?
        Public Property HotCardEffectiveDate As DateTimeOffset?
        Public Property HotCardNr As Decimal?
        Public Property ID As Guid
        Public Property PermanantHotCard As Boolean
        Public Property TransferAvailDtTm As DateTimeOffset?
        Public Property TransferAvailDtTmAsSaved As DateTimeOffset?
        Public Property TransferAvailDtTmDate As Date?
        Public Property TransferFirstUseDt As DateTimeOffset?
        Public Property TransferFirstUseDtAsSaved As DateTimeOffset?
        Public Property TransferFirstUseDtDate As Date?
        Public Property TransferLastUseDt As DateTimeOffset?
        Public Property TransferLastUseDtAsSaved As DateTimeOffset?
        Public Property TransferLastUseDtDate As Date?

#End Region

#Region "Cards"

        ''' <summary>The card in cEBTCardList numbered ActiveCardNr, or Nothing.</summary>
        Public ReadOnly Property CurrentActiveCard As cEBTCard
            Get
                Return CardNumbered(ActiveCardNr)
            End Get
        End Property

        ''' <summary>The card in cEBTCardList numbered HotCardNr, or Nothing.</summary>
        Public ReadOnly Property CurrentHotCard As cEBTCard
            Get
                Return CardNumbered(HotCardNr)
            End Get
        End Property

        ''' <summary>
        ''' The card with the latest SETP, REPL or REIN transaction, i.e. the card made active
        ''' last (it may have been made hot since), or Nothing.
        ''' </summary>
        Public ReadOnly Property MostRecentActiveCard As cEBTCard
            Get
                Return CardWithLatest(Function(trans) trans.MakesCardActive)
            End Get
        End Property

        ''' <summary>
        ''' The card with the latest HOTC transaction, i.e. the card made hot last (it may have
        ''' been reinstated since), or Nothing.
        ''' </summary>
        Public ReadOnly Property MostRecentHotCard As cEBTCard
            Get
                Return CardWithLatest(Function(trans) trans.MakesCardHot)
            End Get
        End Property

        Private Function CardNumbered(ByVal cardNr As Decimal?) As cEBTCard
            If Not cardNr.HasValue Then Return Nothing
            Return cEBTCardList.FirstOrDefault(Function(card) card.CardNr = cardNr.Value)
        End Function

        Private Function CardWithLatest(ByVal kind As Func(Of cEBTCardTransaction, Boolean)) As cEBTCard
            Return (From card In cEBTCardList
                    From trans In card.cEBTCardTransactionList
                    Where kind(trans)
                    Order By trans.TransactionDt Descending
                    Select card).FirstOrDefault()
        End Function

#End Region

        ''' <summary>
        ''' A copy of the income family with lists of its own: copies of its cards and its
        ''' undistributed foods.
        ''' </summary>
        Public Function CloneMe() As cIncomeFamily
            Dim clone As cIncomeFamily = CType(MemberwiseClone(), cIncomeFamily)
            clone.cEBTCardList = New ClientList(Of cEBTCard)(cEBTCardList.Select(Function(card) card.CloneMe()))
            clone.cEBTUndistributedFoodList = New ClientList(Of cEBTUndistributedFood)(cEBTUndistributedFoodList)
            Return clone
        End Function

    End Class

End Namespace
