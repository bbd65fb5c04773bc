' Stand-in for the card reader text module's service: reads the texts from readertexts.xml in
' the host data folder.
Imports TALMEBEX.CardReaderTextController.Interface.BusinessEntities
Imports TALMEBEX.CardReaderTextController.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace Host

    ''' <summary>The card reader texts of readertexts.xml, one text element each.</summary>
    Public Class CardReaderTextService
        Implements ICardReaderTextService

        Public Function GetCardReaderTexts() As ClientList(Of cCardReaderTextReadOnly) Implements ICardReaderTextService.GetCardReaderTexts
            Return ToClientList(HostData.Load(Of cCardReaderTextReadOnly)("readertexts.xml", "text"))
        End Function

    End Class

End Namespace
