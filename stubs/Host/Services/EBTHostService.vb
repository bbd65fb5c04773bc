' Stand-in for the EBT host server (Xerox and CDP forms) behind the shell's EBT host controller:
' keeps the households' EBT accounts, cards, PINs and benefit balances read from ebthost.xml in
' the data folder, answers from them and applies every request it is sent for the rest of the run.
Imports TALMEBEX.EBTHostController.Interface.BusinessEntities
Imports TALMEBEX.EBTHostController.Interface.Services

Namespace Host

    ''' <summary>
    ''' The EBT host. Each request that changes an account, card, PIN or balance prints one line
    ''' and is kept in <see cref="Changes"/>; errors come back as host return codes.
    ''' </summary>
    Public Class EBTHostService
        Implements IEBTHostService

#Region " Return codes and status codes "

        Private Const Success As String = "0000"
        Private Const SignOnRefused As String = "0101"
        Private Const AccountExists As String = "1003"
        Private Const HouseholdNotFound As String = "1004"
        Private Const PINNotLocked As String = "1314"
        Private Const CardNotFound As String = "1401"
        Private Const CardOfAnotherHousehold As String = "1403"
        Private Const BenefitMonthNotFound As String = "2002"
        Private Const BalanceTooLow As String = "2003"

        Private Const ActiveCard As String = "A001"
        Private Const HotCard As String = "A002"

#End Region

        Private _signOn As EBTHostSignOn
        Private _households As List(Of EBTHostHousehold)
        Private _unsentMessages As List(Of EBTHostUnsentMessage)
        Private _securityToken As String
        Private _changes As New List(Of String)

        ''' <summary>Reads the host's accounts from ebthost.xml in the data folder.</summary>
        Public Sub New()
            _signOn = HostData.Load(Of EBTHostSignOn)("ebthost.xml", "SignOn").FirstOrDefault()
            _households = HostData.Load(Of EBTHostHousehold)("ebthost.xml", "Household")
            _unsentMessages = HostData.Load(Of EBTHostUnsentMessage)("ebthost.xml", "UnsentMessage")
        End Sub

        ''' <summary>One line for each change the host applied, in order.</summary>
        Public ReadOnly Property Changes() As List(Of String)
            Get
                Return _changes
            End Get
        End Property

#Region " Sign-on and accounts "

        Public Function SignOn(ByVal userID As String, ByVal password As String) As cXeroxEBTHostResponse(Of String) Implements IEBTHostService.SignOn
            If _signOn Is Nothing OrElse userID <> _signOn.UserID OrElse password <> _signOn.Password Then
                Return New cXeroxEBTHostResponse(Of String) With {.Result = SignOnRefused}
            End If
            _securityToken = Guid.NewGuid.ToString("N")
            Return XeroxReply(Success)
        End Function

        Public Function CreateEBA(ByVal incFID As Guid, ByVal household As Xerox.cHousehold, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String) Implements IEBTHostService.CreateEBA
            Return XeroxReply(AddAccount("XEROX", household.HouseholdID, household.HouseholdStatusCode, household.HouseholdTypeCode, ToHouseholdPerson(household.HeadOfHouseholdPerson), household.HouseholdMailingAddress))
        End Function

        Public Function AddEBA(ByVal incFID As Guid, ByVal household As CDP.cHousehold, ByVal header As cMessageHeader) As String Implements IEBTHostService.AddEBA
            Return AddAccount("CDP", household.HouseholdID, household.HouseholdStatusCode, household.HouseholdTypeCode, household.HeadOfHouseholdPerson, household.HouseholdMailingAddress)
        End Function

        Public Function UpdateEBA(ByVal incFID As Guid, ByVal household As Xerox.cHousehold, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String) Implements IEBTHostService.UpdateEBA
            Return XeroxReply(UpdateAccount("XEROX", household.HouseholdID, household.HouseholdStatusCode, household.HouseholdTypeCode, ToHouseholdPerson(household.HeadOfHouseholdPerson), household.HouseholdMailingAddress))
        End Function

        Public Function UpdateEBA(ByVal incFID As Guid, ByVal actionCode As String, ByVal effectiveDate As Date, ByVal household As CDP.cHousehold, ByVal cardTypeCode As String, ByVal statusReasonCode As String, ByVal header As cMessageHeader) As String Implements IEBTHostService.UpdateEBA
            Return UpdateAccount("CDP", household.HouseholdID, household.HouseholdStatusCode, household.HouseholdTypeCode, household.HeadOfHouseholdPerson, household.HouseholdMailingAddress)
        End Function

        Private Function AddAccount(ByVal host As String, ByVal householdID As String, ByVal statusCode As String, ByVal typeCode As String, ByVal headOfHousehold As cHouseholdPerson, ByVal address As cMailingAddress) As String
            If FindHousehold(householdID) IsNot Nothing Then Return AccountExists
            Dim account As New EBTHostHousehold With {.HouseholdID = householdID.Trim}
            _households.Add(account)
            SetAccount(account, statusCode, typeCode, headOfHousehold, address)
            Report(host, "created EBT account for household {0} ({1})", account.HouseholdID, PersonName(headOfHousehold))
            Return Success
        End Function

        Private Function UpdateAccount(ByVal host As String, ByVal householdID As String, ByVal statusCode As String, ByVal typeCode As String, ByVal headOfHousehold As cHouseholdPerson, ByVal address As cMailingAddress) As String
            Dim account As EBTHostHousehold = FindHousehold(householdID)
            If account Is Nothing Then Return HouseholdNotFound
            SetAccount(account, statusCode, typeCode, headOfHousehold, address)
            Report(host, "updated EBT account of household {0} ({1})", account.HouseholdID, PersonName(headOfHousehold))
            Return Success
        End Function

        Private Sub SetAccount(ByVal account As EBTHostHousehold, ByVal statusCode As String, ByVal typeCode As String, ByVal headOfHousehold As cHouseholdPerson, ByVal address As cMailingAddress)
            account.HouseholdStatusCode = statusCode
            account.HouseholdTypeCode = typeCode
            account.HeadOfHouseholdPerson = headOfHousehold
            account.HouseholdMailingAddress = address
        End Sub

#End Region

#Region " Cards and cardholders "

        Public Function AddCardHolder(ByVal incFID As Guid, ByVal householdID As String, ByVal eWICCardNr As String, ByVal cardholderTypeCode As String, ByVal cardholderPerson As cCardholderPerson, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String) Implements IEBTHostService.AddCardHolder
            Dim household As EBTHostHousehold = FindHousehold(householdID)
            If household Is Nothing Then Return XeroxReply(HouseholdNotFound)
            Return XeroxReply(AddCard("XEROX", household, eWICCardNr, cardholderTypeCode, ToHouseholdPerson(cardholderPerson), Nothing, Nothing))
        End Function

        Public Function AddCardHolder(ByVal incFID As Guid, ByVal cardHolder As cCardHolder, ByVal header As cMessageHeader) As String Implements IEBTHostService.AddCardHolder
            Dim household As EBTHostHousehold = FindHousehold(cardHolder.HouseholdID)
            If household Is Nothing Then Return HouseholdNotFound
            Return AddCard("CDP", household, cardHolder.CardNumber, cardHolder.TypeCode, cardHolder.CardholderPerson, cardHolder.PhoneNumber, cardHolder.CardholderMailingAddress)
        End Function

        Public Function UpdateCardHolder(ByVal incFID As Guid, ByVal householdID As String, ByVal eWICCardNr As String, ByVal cardStatusCode As String, ByVal cardStatusReasonCode As String, ByVal cardStatusDate As Date, ByVal replacementCardNr As String, ByVal cardholderTypeCode As String, ByVal cardholderPerson As cCardholderPerson, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String) Implements IEBTHostService.UpdateCardHolder
            Dim household As EBTHostHousehold = FindHousehold(householdID)
            If household Is Nothing Then Return XeroxReply(HouseholdNotFound)
            ' Without a card number a replacement card is only added: the old card was made hot before.
            If String.IsNullOrWhiteSpace(eWICCardNr) AndAlso Not String.IsNullOrWhiteSpace(replacementCardNr) Then
                Return XeroxReply(AddCard("XEROX", household, replacementCardNr, cardholderTypeCode, ToHouseholdPerson(cardholderPerson), Nothing, Nothing))
            End If
            Dim card As EBTHostCard = FindCard(household, eWICCardNr)
            If card Is Nothing Then Return XeroxReply(CardNotFound)
            Return XeroxReply(UpdateCard("XEROX", household, card, cardStatusCode, cardStatusReasonCode, cardStatusDate, replacementCardNr, cardholderTypeCode, ToHouseholdPerson(cardholderPerson), Nothing, Nothing))
        End Function

        Public Function UpdateCardholderCard(ByVal incFID As Guid, ByVal actionCode As String, ByVal cardHolder As cCardHolder, ByVal replacementCardNr As String, ByVal effectiveDate As Date, ByVal header As cMessageHeader) As String Implements IEBTHostService.UpdateCardholderCard
            Dim household As EBTHostHousehold = FindHousehold(cardHolder.HouseholdID)
            If household Is Nothing Then Return HouseholdNotFound
            Dim card As EBTHostCard = FindCard(household, cardHolder.CardNumber)
            If card Is Nothing Then Return CardNotFound
            ' "003" deactivates the card; "002" with a replacement card replaces it, which also
            ' takes it out of use, and without one only updates the cardholder.
            Dim statusCode As String = String.Empty
            If actionCode = "003" OrElse Not String.IsNullOrWhiteSpace(replacementCardNr) Then statusCode = HotCard
            Return UpdateCard("CDP", household, card, statusCode, cardHolder.ReasonCode, effectiveDate, replacementCardNr, cardHolder.TypeCode, cardHolder.CardholderPerson, cardHolder.PhoneNumber, cardHolder.CardholderMailingAddress)
        End Function

        Public Function GetCardHoldersCards(ByVal incFID As Guid, ByVal householdID As String, ByVal eWICCardNr As String, ByVal startDate As Date, ByVal endDate As Date, ByVal cardStatusCode As String, ByVal cardholderTypeCode As String, ByVal maximumRequestedCount As Integer, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of List(Of cCardholderSearchResult)) Implements IEBTHostService.GetCardHoldersCards
            Dim results As New List(Of cCardholderSearchResult)
            Dim returnCode As String = Success
            Dim household As EBTHostHousehold = FindHousehold(householdID)
            If household Is Nothing Then
                returnCode = HouseholdNotFound
            ElseIf Not String.IsNullOrWhiteSpace(eWICCardNr) AndAlso FindCard(household, eWICCardNr) Is Nothing Then
                returnCode = CardNotFound
            Else
                ' Cards whose status changed within the search dates, newest first.
                Dim cards = From c In household.Cards
                            Where (String.IsNullOrWhiteSpace(eWICCardNr) OrElse c.CardNumber = eWICCardNr.Trim) AndAlso
                                  (String.IsNullOrWhiteSpace(cardStatusCode) OrElse c.StatusCode = cardStatusCode) AndAlso
                                  (String.IsNullOrWhiteSpace(cardholderTypeCode) OrElse c.CardholderTypeCode = cardholderTypeCode) AndAlso
                                  (startDate = Date.MinValue OrElse c.StatusDate >= New DateTimeOffset(startDate)) AndAlso
                                  (endDate = Date.MinValue OrElse c.StatusDate <= New DateTimeOffset(endDate))
                            Order By c.StatusDate Descending
                            Select c
                For Each card As EBTHostCard In cards.Take(If(maximumRequestedCount > 0, maximumRequestedCount, Integer.MaxValue))
                    results.Add(New cCardholderSearchResult With {.FunctionReturnCode = Success,
                                                                  .eWICCardNumber = card.CardNumber,
                                                                  .CardStatusCode = card.StatusCode,
                                                                  .CardStatusReasonCode = card.StatusReasonCode,
                                                                  .CardStatusDate = card.StatusDate})
                Next
            End If
            ' An error, or a search that finds no card, answers with one row holding the code.
            If results.Count = 0 Then results.Add(New cCardholderSearchResult With {.FunctionReturnCode = returnCode})
            Return XeroxReply(results)
        End Function

        Public Function GetCardHistory(ByVal incFID As Guid, ByVal eWICCardNr As String, ByVal startDate As Date, ByVal endDate As Date, ByVal cardholderTypeCode As String, ByVal householdID As String, ByVal header As cMessageHeader) As cCDPEBTHostResponse(Of List(Of cCardHistoryResult)) Implements IEBTHostService.GetCardHistory
            Dim response As New cCDPEBTHostResponse(Of List(Of cCardHistoryResult)) With {.ReturnCode = Success, .Result = New List(Of cCardHistoryResult)}
            Dim household As EBTHostHousehold = FindHousehold(householdID)
            Dim card As EBTHostCard = Nothing
            If household IsNot Nothing Then card = FindCard(household, eWICCardNr)
            If household Is Nothing Then
                response.ReturnCode = HouseholdNotFound
            ElseIf card Is Nothing Then
                response.ReturnCode = CardNotFound
            Else
                ' The host keeps its history in UTC.
                For Each change As cCardHistoryResult In card.History
                    If change.EffectiveDate >= startDate.ToUniversalTime AndAlso change.EffectiveDate <= endDate.ToUniversalTime Then
                        response.Result.Add(New cCardHistoryResult With {.CardNumber = card.CardNumber,
                                                                         .ActionCode = change.ActionCode,
                                                                         .ReasonCode = change.ReasonCode,
                                                                         .EffectiveDate = change.EffectiveDate})
                    End If
                Next
            End If
            Return response
        End Function

        ''' <summary>Adds a card to the household (or takes it back into use) with its cardholder.</summary>
        Private Function AddCard(ByVal host As String, ByVal household As EBTHostHousehold, ByVal cardNumber As String, ByVal typeCode As String, ByVal person As cHouseholdPerson, ByVal phoneNumber As String, ByVal address As cMailingAddress) As String
            If CardOwner(cardNumber) IsNot Nothing AndAlso CardOwner(cardNumber) IsNot household Then Return CardOfAnotherHousehold
            Dim card As EBTHostCard = FindCard(household, cardNumber)
            If card Is Nothing Then
                card = New EBTHostCard With {.CardNumber = cardNumber.Trim}
                household.Cards.Add(card)
            End If
            SetCardholder(card, typeCode, person, phoneNumber, address)
            SetStatus(card, ActiveCard, String.Empty, Date.Now, "001")
            Report(host, "added card {0} of household {1} for cardholder {2}", card.CardNumber, household.HouseholdID, PersonName(person))
            Return Success
        End Function

        ''' <summary>
        ''' Updates the card's cardholder and, when a status code is given, its status; a
        ''' replacement card is added to the household with the same cardholder.
        ''' </summary>
        Private Function UpdateCard(ByVal host As String, ByVal household As EBTHostHousehold, ByVal card As EBTHostCard, ByVal statusCode As String, ByVal reasonCode As String, ByVal statusDate As Date, ByVal replacementCardNr As String, ByVal typeCode As String, ByVal person As cHouseholdPerson, ByVal phoneNumber As String, ByVal address As cMailingAddress) As String
            Dim replacing As Boolean = Not String.IsNullOrWhiteSpace(replacementCardNr)
            If replacing AndAlso CardOwner(replacementCardNr) IsNot Nothing AndAlso CardOwner(replacementCardNr) IsNot household Then Return CardOfAnotherHousehold
            SetCardholder(card, typeCode, person, phoneNumber, address)
            If replacing Then
                card.ReplacementCardNumber = replacementCardNr.Trim
                SetStatus(card, statusCode, reasonCode, statusDate, "002")
                Report(host, "replaced card {0} of household {1} by card {2}, reason {3}", card.CardNumber, household.HouseholdID, card.ReplacementCardNumber, reasonCode)
                Return AddCard(host, household, replacementCardNr, card.CardholderTypeCode, card.Cardholder, card.PhoneNumber, card.CardholderMailingAddress)
            ElseIf statusCode = HotCard Then
                SetStatus(card, statusCode, reasonCode, statusDate, "003")
                Report(host, "deactivated card {0} of household {1}, reason {2}", card.CardNumber, household.HouseholdID, reasonCode)
            Else
                If Not String.IsNullOrWhiteSpace(statusCode) Then SetStatus(card, statusCode, reasonCode, statusDate, "002")
                Report(host, "updated cardholder {0} of card {1}", PersonName(card.Cardholder), card.CardNumber)
            End If
            Return Success
        End Function

        Private Sub SetCardholder(ByVal card As EBTHostCard, ByVal typeCode As String, ByVal person As cHouseholdPerson, ByVal phoneNumber As String, ByVal address As cMailingAddress)
            card.CardholderTypeCode = typeCode
            card.Cardholder = person
            If phoneNumber IsNot Nothing Then card.PhoneNumber = phoneNumber
            If address IsNot Nothing Then card.CardholderMailingAddress = address
        End Sub

        ''' <summary>Sets the card's status and keeps the change in its history under the action code.</summary>
        Private Sub SetStatus(ByVal card As EBTHostCard, ByVal statusCode As String, ByVal reasonCode As String, ByVal statusDate As Date, ByVal actionCode As String)
            card.StatusCode = statusCode
            card.StatusReasonCode = reasonCode
            card.StatusDate = New DateTimeOffset(statusDate)
            card.History.Add(New cCardHistoryResult With {.ActionCode = actionCode, .ReasonCode = reasonCode, .EffectiveDate = statusDate.ToUniversalTime})
        End Sub

#End Region

#Region " PIN "

        Public Function UnlockPIN(ByVal incFID As Guid, ByVal householdID As String, ByVal eWICCardNr As String, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String) Implements IEBTHostService.UnlockPIN
            Dim household As EBTHostHousehold = FindHousehold(householdID)
            If household Is Nothing Then Return XeroxReply(HouseholdNotFound)
            Return XeroxReply(Unlock("XEROX", FindCard(household, eWICCardNr)))
        End Function

        Public Function AddUpdatePIN(ByVal incFID As Guid, ByVal actionCode As String, ByVal eWICCardNr As String, ByVal pinData As String, ByVal header As cMessageHeader) As String Implements IEBTHostService.AddUpdatePIN
            Dim household As EBTHostHousehold = CardOwner(eWICCardNr)
            If household Is Nothing Then Return CardNotFound
            Dim card As EBTHostCard = FindCard(household, eWICCardNr)
            If actionCode = "005" Then Return Unlock("CDP", card)
            card.PinData = pinData
            card.PinLocked = False
            Report("CDP", "changed the PIN of card {0}", card.CardNumber)
            Return Success
        End Function

        Private Function Unlock(ByVal host As String, ByVal card As EBTHostCard) As String
            If card Is Nothing Then Return CardNotFound
            If Not card.PinLocked Then Return PINNotLocked
            card.PinLocked = False
            Report(host, "unlocked the PIN of card {0}", card.CardNumber)
            Return Success
        End Function

#End Region

#Region " Benefits "

        Public Function GetBenefitBalance(ByVal incFID As Guid, ByVal householdID As String, ByVal eWICCardNr As String, ByVal startDate As Date, ByVal endDate As Date, ByVal maximumRequestedCount As Integer, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of List(Of Xerox.cBenefitBalance)) Implements IEBTHostService.GetBenefitBalance
            Dim balances As New List(Of Xerox.cBenefitBalance)
            Dim household As EBTHostHousehold = Nothing
            Dim returnCode As String = FindAccount(householdID, eWICCardNr, household)
            If returnCode <> Success Then
                ' An error answers with one balance holding the code.
                balances.Add(New Xerox.cBenefitBalance With {.FunctionReturnCode = returnCode})
            Else
                For Each month As EBTHostBenefit In Months(household, startDate, endDate).Take(If(maximumRequestedCount > 0, maximumRequestedCount, Integer.MaxValue))
                    balances.Add(New Xerox.cBenefitBalance With {
                                 .FunctionReturnCode = Success,
                                 .BenefitStartDate = month.BenefitStartDate.ToString("yyyy-MM-dd"),
                                 .BenefitEndDate = month.BenefitEndDate.ToString("yyyy-MM-dd"),
                                 .UniqueBenefitID = month.UniqueBenefitIDs.LastOrDefault(),
                                 .FoodBenefitBalances = month.Foods.Select(Function(f) New Xerox.cFoodBenefitBalance With {.CategoryCode = f.CategoryCode, .SubcategoryCode = f.SubcategoryCode, .AvailableBenefitQuantity = f.AvailableBenefitQuantity}).ToList()})
                Next
            End If
            Return XeroxReply(balances)
        End Function

        Public Function GetBenefitBalance(ByVal incFID As Guid, ByVal participantID As Long?, ByVal householdID As String, ByVal eWICCardNr As String, ByVal startDate As Date, ByVal endDate As Date, ByVal header As cMessageHeader) As cCDPEBTHostResponse(Of cHouseholdBenefitBalance) Implements IEBTHostService.GetBenefitBalance
            Dim household As EBTHostHousehold = Nothing
            Dim response As New cCDPEBTHostResponse(Of cHouseholdBenefitBalance) With {.ReturnCode = FindAccount(householdID, eWICCardNr, household)}
            If response.ReturnCode = Success Then
                response.Result = New cHouseholdBenefitBalance
                For Each month As EBTHostBenefit In Months(household, startDate, endDate)
                    response.Result.BenefitBalances.Add(New CDP.cBenefitBalance With {
                                                        .BenefitStartDate = month.BenefitStartDate.ToString("yyyy-MM-dd"),
                                                        .BenefitEndDate = month.BenefitEndDate.ToString("yyyy-MM-dd"),
                                                        .UniqueBenefitID = month.UniqueBenefitIDs.LastOrDefault(),
                                                        .AllUniqueBenefitIDs = month.UniqueBenefitIDs.ToList(),
                                                        .FoodBenefitBalances = month.Foods.Select(Function(f) New CDP.cFoodBenefitBalance With {.CategoryCode = f.CategoryCode, .SubcategoryCode = f.SubcategoryCode, .AvailableBenefitQuantity = f.AvailableBenefitQuantity}).ToList()})
                Next
            End If
            Return response
        End Function

        Public Function AdjustBenefits(ByVal incFID As Guid, ByVal monthlyFoodBenefit As Xerox.cMonthlyFoodBenefit, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String) Implements IEBTHostService.AdjustBenefits
            Dim household As EBTHostHousehold = Nothing
            Dim returnCode As String = FindAccount(monthlyFoodBenefit.HouseholdID, monthlyFoodBenefit.eWICCardNumber, household)
            If returnCode = Success Then
                Dim foods As List(Of CDP.cFoodBenefit) = monthlyFoodBenefit.FoodBenefits.Select(Function(f) New CDP.cFoodBenefit With {.CategoryCode = f.CategoryCode, .SubCategoryCode = f.SubCategoryCode, .BenefitQuantity = f.BenefitQuantity}).ToList()
                returnCode = Adjust("XEROX", household, monthlyFoodBenefit.BenefitActionCode, monthlyFoodBenefit.BenefitBeginDate, monthlyFoodBenefit.BenefitEndDate, monthlyFoodBenefit.UniqueBenefitID, foods)
            End If
            Return XeroxReply(returnCode)
        End Function

        Public Function AdjustBenefits(ByVal incFID As Guid, ByVal householdBenefit As cHouseholdBenefit, ByVal header As cMessageHeader) As String Implements IEBTHostService.AdjustBenefits
            Dim household As EBTHostHousehold = Nothing
            Dim returnCode As String = FindAccount(householdBenefit.HouseholdID, householdBenefit.CardNumber, household)
            ' The months are applied in order; the first one refused stops the rest.
            For Each month As CDP.cMonthlyFoodBenefit In householdBenefit.MonthlyFoodBenefits
                If returnCode <> Success Then Exit For
                returnCode = Adjust("CDP", household, householdBenefit.ActionCode, month.BenefitBeginDate, month.BenefitEndDate, month.BenefitIsuuanceID, month.Foodbenefits)
            Next
            Return returnCode
        End Function

        ''' <summary>
        ''' Debits ("003") or credits (any other action) the foods of one benefit month. A credit
        ''' opens the month when the household has none yet; a debit needs the month and enough of
        ''' every food, or nothing is taken.
        ''' </summary>
        Private Function Adjust(ByVal host As String, ByVal household As EBTHostHousehold, ByVal actionCode As String, ByVal beginDate As Date, ByVal endDate As Date, ByVal uniqueBenefitID As Double?, ByVal foods As List(Of CDP.cFoodBenefit)) As String
            Dim debit As Boolean = actionCode = "003"
            Dim month As EBTHostBenefit = household.Benefits.FirstOrDefault(Function(b) b.BenefitStartDate = beginDate.Date)
            If month Is Nothing Then
                If debit Then Return BenefitMonthNotFound
                month = New EBTHostBenefit With {.BenefitStartDate = beginDate.Date, .BenefitEndDate = endDate.Date}
                household.Benefits.Add(month)
            End If
            If debit Then
                For Each food As CDP.cFoodBenefit In foods
                    Dim balance As CDP.cFoodBenefitBalance = FindFood(month, food.CategoryCode, food.SubCategoryCode)
                    If If(balance Is Nothing, 0D, balance.AvailableBenefitQuantity) < food.BenefitQuantity Then Return BalanceTooLow
                Next
            End If
            Dim items As New List(Of String)
            For Each food As CDP.cFoodBenefit In foods
                Dim balance As CDP.cFoodBenefitBalance = FindFood(month, food.CategoryCode, food.SubCategoryCode)
                If balance Is Nothing Then
                    balance = New CDP.cFoodBenefitBalance With {.CategoryCode = food.CategoryCode.Trim.PadLeft(2, "0"c), .SubcategoryCode = food.SubCategoryCode.Trim.PadLeft(3, "0"c)}
                    month.Foods.Add(balance)
                End If
                balance.AvailableBenefitQuantity += If(debit, -food.BenefitQuantity, food.BenefitQuantity)
                items.Add(balance.CategoryCode & balance.SubcategoryCode & " " & If(debit, "-", "+") & food.BenefitQuantity.ToString)
            Next
            If uniqueBenefitID.HasValue AndAlso uniqueBenefitID.Value <> 0 Then month.UniqueBenefitIDs.Add(CLng(uniqueBenefitID.Value))
            Report(host, "{0} household {1}, month {2:yyyy-MM-dd} to {3:yyyy-MM-dd}: {4}", If(debit, "debited", "credited"), household.HouseholdID, month.BenefitStartDate, month.BenefitEndDate, String.Join(", ", items))
            Return Success
        End Function

        ''' <summary>The household's benefit months that overlap the dates (all of them for two Date.MinValue), by start date.</summary>
        Private Function Months(ByVal household As EBTHostHousehold, ByVal startDate As Date, ByVal endDate As Date) As IEnumerable(Of EBTHostBenefit)
            Return From b In household.Benefits
                   Where (startDate = Date.MinValue OrElse b.BenefitEndDate >= startDate.Date) AndAlso
                         (endDate = Date.MinValue OrElse b.BenefitStartDate <= endDate)
                   Order By b.BenefitStartDate
                   Select b
        End Function

        Private Function FindFood(ByVal month As EBTHostBenefit, ByVal categoryCode As String, ByVal subcategoryCode As String) As CDP.cFoodBenefitBalance
            Return month.Foods.FirstOrDefault(Function(f) f.CategoryCode.Trim.PadLeft(2, "0"c) = categoryCode.Trim.PadLeft(2, "0"c) AndAlso
                                                          f.SubcategoryCode.Trim.PadLeft(3, "0"c) = subcategoryCode.Trim.PadLeft(3, "0"c))
        End Function

        Public Function ResendMessages(ByVal incFID As Guid, ByVal hostName As String) As Long Implements IEBTHostService.ResendMessages
            Dim resent As List(Of EBTHostUnsentMessage) = _unsentMessages.Where(Function(m) m.IncomeFamilyID = incFID).ToList()
            For Each message As EBTHostUnsentMessage In resent
                _unsentMessages.Remove(message)
                Report(hostName, "received resent message {0} of income family {1}: {2}", message.MessageType, incFID, message.Description)
            Next
            Return resent.Count
        End Function

#End Region

#Region " Lookups and replies "

        Private Function FindHousehold(ByVal householdID As String) As EBTHostHousehold
            If householdID Is Nothing Then Return Nothing
            Return _households.FirstOrDefault(Function(h) h.HouseholdID = householdID.Trim)
        End Function

        Private Function FindCard(ByVal household As EBTHostHousehold, ByVal cardNumber As String) As EBTHostCard
            If cardNumber Is Nothing Then Return Nothing
            Return household.Cards.FirstOrDefault(Function(c) c.CardNumber = cardNumber.Trim)
        End Function

        ''' <summary>The household that holds the card, or Nothing.</summary>
        Private Function CardOwner(ByVal cardNumber As String) As EBTHostHousehold
            Return _households.FirstOrDefault(Function(h) FindCard(h, cardNumber) IsNot Nothing)
        End Function

        ''' <summary>Finds the household, whose card the number must be; returns the host's return code.</summary>
        Private Function FindAccount(ByVal householdID As String, ByVal cardNumber As String, ByRef household As EBTHostHousehold) As String
            household = FindHousehold(householdID)
            If household Is Nothing Then Return HouseholdNotFound
            If FindCard(household, cardNumber) Is Nothing Then Return CardNotFound
            Return Success
        End Function

        ''' <summary>A Xerox reply with the session's security token (a session opens on the first request).</summary>
        Private Function XeroxReply(Of T)(ByVal result As T) As cXeroxEBTHostResponse(Of T)
            If _securityToken Is Nothing Then _securityToken = Guid.NewGuid.ToString("N")
            Return New cXeroxEBTHostResponse(Of T) With {.Result = result, .SecurityToken = _securityToken}
        End Function

        ''' <summary>Both Xerox person types carry these five fields.</summary>
        Private Function ToHouseholdPerson(ByVal person As Object) As cHouseholdPerson
            If person Is Nothing Then Return Nothing
            Return New cHouseholdPerson With {.FirstName = person.FirstName,
                                              .MiddleInitial = person.MiddleInitial,
                                              .LastName = person.LastName,
                                              .DateOfBirth = person.DateOfBirth,
                                              .EmailAddress = person.EmailAddress}
        End Function

        Private Function PersonName(ByVal person As cHouseholdPerson) As String
            If person Is Nothing Then Return String.Empty
            Return person.LastName & ", " & person.FirstName
        End Function

        Private Sub Report(ByVal host As String, ByVal format As String, ByVal ParamArray args() As Object)
            Dim line As String = "EBT host " & host & ": " & String.Format(format, args)
            Console.WriteLine(line)
            _changes.Add(line)
        End Sub

#End Region

    End Class

#Region " Host records (read from ebthost.xml) "

    ''' <summary>The system-wide user and password the host accepts at sign-on.</summary>
    Public Class EBTHostSignOn
        Public Property UserID As String
        Public Property Password As String
    End Class

    ''' <summary>A household's EBT account with its cards and benefit months.</summary>
    Public Class EBTHostHousehold
        Inherits CDP.cHousehold

        Public Property Cards As New List(Of EBTHostCard)
        Public Property Benefits As New List(Of EBTHostBenefit)
    End Class

    ''' <summary>A card: its status ("A001" active, "A002" hot), PIN state, cardholder and history (UTC).</summary>
    Public Class EBTHostCard
        Public Property CardNumber As String
        Public Property CardholderTypeCode As String
        Public Property StatusCode As String
        Public Property StatusReasonCode As String
        Public Property StatusDate As DateTimeOffset
        Public Property ReplacementCardNumber As String
        Public Property PinLocked As Boolean
        ''' <summary>KSN and PIN block of the PIN last set on the PIN pad.</summary>
        Public Property PinData As String
        Public Property PhoneNumber As String
        Public Property Cardholder As cHouseholdPerson
        Public Property CardholderMailingAddress As cMailingAddress
        Public Property History As New List(Of cCardHistoryResult)
    End Class

    ''' <summary>
    ''' A benefit month: its dates, the issuance and adjustment numbers applied to it (the last
    ''' is the month's unique benefit ID) and the food balances.
    ''' </summary>
    Public Class EBTHostBenefit
        Public Property BenefitStartDate As Date
        Public Property BenefitEndDate As Date
        Public Property UniqueBenefitIDs As New List(Of Long)
        Public Property Foods As New List(Of CDP.cFoodBenefitBalance)
    End Class

    ''' <summary>A message of an income family that has not reached the host yet.</summary>
    Public Class EBTHostUnsentMessage
        Public Property IncomeFamilyID As Guid
        Public Property MessageType As String
        Public Property Description As String
    End Class

#End Region

End Namespace
