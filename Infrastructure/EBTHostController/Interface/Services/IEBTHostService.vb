Imports TALMEBEX.EBTHostController.Interface.BusinessEntities

Namespace EBTHostController.Interface.Services

    ''' <summary>
    ''' The EBT host for online cards. Xerox requests carry a cSecurityAuthorization and answer a
    ''' cXeroxEBTHostResponse; CDP requests carry a cMessageHeader and answer the host's return
    ''' code ("0000" when all went well) or a cCDPEBTHostResponse.
    ''' </summary>
    Public Interface IEBTHostService

#Region " Sign-on and accounts "

        ''' <summary>Xerox: signs on with the system-wide user and password; the reply holds the token.</summary>
        Function SignOn(ByVal userID As String, ByVal password As String) As cXeroxEBTHostResponse(Of String)

        ''' <summary>Xerox: creates the household's EBT account.</summary>
        Function CreateEBA(ByVal incFID As Guid, ByVal household As Xerox.cHousehold, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String)

        ''' <summary>CDP: creates the household's EBT account.</summary>
        Function AddEBA(ByVal incFID As Guid, ByVal household As CDP.cHousehold, ByVal header As cMessageHeader) As String

        ''' <summary>Xerox: updates the household's EBT account.</summary>
        Function UpdateEBA(ByVal incFID As Guid, ByVal household As Xerox.cHousehold, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String)

        ''' <summary>CDP: updates the household's EBT account ("002"); the module sends no status reason.</summary>
        Function UpdateEBA(ByVal incFID As Guid, ByVal actionCode As String, ByVal effectiveDate As Date, ByVal household As CDP.cHousehold, ByVal cardTypeCode As String, ByVal statusReasonCode As String, ByVal header As cMessageHeader) As String

#End Region

#Region " Cards and cardholders "

        ''' <summary>Xerox: adds the card to the household with its cardholder.</summary>
        Function AddCardHolder(ByVal incFID As Guid, ByVal householdID As String, ByVal eWICCardNr As String, ByVal cardholderTypeCode As String, ByVal cardholderPerson As cCardholderPerson, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String)

        ''' <summary>CDP: adds the card to the household with its cardholder.</summary>
        Function AddCardHolder(ByVal incFID As Guid, ByVal cardHolder As cCardHolder, ByVal header As cMessageHeader) As String

        ''' <summary>
        ''' Xerox: updates a card's cardholder and, when given, its status (e.g. "A002" hot) and
        ''' its replacement card.
        ''' </summary>
        Function UpdateCardHolder(ByVal incFID As Guid, ByVal householdID As String, ByVal eWICCardNr As String, ByVal cardStatusCode As String, ByVal cardStatusReasonCode As String, ByVal cardStatusDate As Date, ByVal replacementCardNr As String, ByVal cardholderTypeCode As String, ByVal cardholderPerson As cCardholderPerson, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String)

        ''' <summary>
        ''' CDP: "003" deactivates the cardholder's card; "002" updates the cardholder and, when a
        ''' replacement card is given, replaces the card with it.
        ''' </summary>
        Function UpdateCardholderCard(ByVal incFID As Guid, ByVal actionCode As String, ByVal cardHolder As cCardHolder, ByVal replacementCardNr As String, ByVal effectiveDate As Date, ByVal header As cMessageHeader) As String

        ''' <summary>Xerox: the household's cards, newest status first, at most maximumRequestedCount.</summary>
        Function GetCardHoldersCards(ByVal incFID As Guid, ByVal householdID As String, ByVal eWICCardNr As String, ByVal startDate As Date, ByVal endDate As Date, ByVal cardStatusCode As String, ByVal cardholderTypeCode As String, ByVal maximumRequestedCount As Integer, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of List(Of cCardholderSearchResult))

        ''' <summary>CDP: the card's changes between the two dates.</summary>
        Function GetCardHistory(ByVal incFID As Guid, ByVal eWICCardNr As String, ByVal startDate As Date, ByVal endDate As Date, ByVal cardholderTypeCode As String, ByVal householdID As String, ByVal header As cMessageHeader) As cCDPEBTHostResponse(Of List(Of cCardHistoryResult))

#End Region

#Region " PIN "

        ''' <summary>Xerox: unlocks the card's PIN.</summary>
        Function UnlockPIN(ByVal incFID As Guid, ByVal householdID As String, ByVal eWICCardNr As String, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String)

        ''' <summary>CDP: "005" unlocks the card's PIN; "002" sets it from the PIN pad's KSN and PIN block.</summary>
        Function AddUpdatePIN(ByVal incFID As Guid, ByVal actionCode As String, ByVal eWICCardNr As String, ByVal pinData As String, ByVal header As cMessageHeader) As String

#End Region

#Region " Benefits "

        ''' <summary>Xerox: the household's benefit months (all of them when both dates are Date.MinValue).</summary>
        Function GetBenefitBalance(ByVal incFID As Guid, ByVal householdID As String, ByVal eWICCardNr As String, ByVal startDate As Date, ByVal endDate As Date, ByVal maximumRequestedCount As Integer, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of List(Of Xerox.cBenefitBalance))

        ''' <summary>CDP: the household's benefit months that overlap the two dates.</summary>
        Function GetBenefitBalance(ByVal incFID As Guid, ByVal participantID As Long?, ByVal householdID As String, ByVal eWICCardNr As String, ByVal startDate As Date, ByVal endDate As Date, ByVal header As cMessageHeader) As cCDPEBTHostResponse(Of cHouseholdBenefitBalance)

        ''' <summary>Xerox: credits ("001") or debits ("003") one benefit month.</summary>
        Function AdjustBenefits(ByVal incFID As Guid, ByVal monthlyFoodBenefit As Xerox.cMonthlyFoodBenefit, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String)

        ''' <summary>CDP: credits ("001") or debits ("003") each month of the adjustment.</summary>
        Function AdjustBenefits(ByVal incFID As Guid, ByVal householdBenefit As cHouseholdBenefit, ByVal header As cMessageHeader) As String

        ''' <summary>Sends again the income family's messages the host has not yet received; returns how many.</summary>
        Function ResendMessages(ByVal incFID As Guid, ByVal hostName As String) As Long

#End Region

    End Interface

End Namespace
