Imports TALMEBEX.CardReaderTextController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace CardReaderTextController.Interface.Services

    ''' <summary>The texts the card reader shows.</summary>
    Public Interface ICardReaderTextService

        ''' <summary>Every card reader text, in every language.</summary>
        Function GetCardReaderTexts() As ClientList(Of cCardReaderTextReadOnly)
    End Interface

End Namespace
