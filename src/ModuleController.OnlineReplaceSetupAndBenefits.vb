' Handles the module controller's UI-thread event subscriptions for online card and benefit work:
' replacing a family's card, updating the EBA, resending messages, and reading or adjusting
' benefit balances on the host. Most handlers lock the mouse and show a status while the host is
' called, then unlock and set the status back to "Ready". Host results are strings judged by
' IsValidHostResponse and IsTimeout. GetHostErrorMessage supplies the text to show, along with an
' eligibility flag that the handlers read afterwards. Card numbers come from a modal PAN popup,
' and its input is checked for length, the Luhn digit rule and, outside card operations,
' membership among the loaded benefit family's cards.
Imports TALMEBEX.EBTHostController.Interface.Services
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.Infrastructure.Library.Presentation
Imports TALMEBEX.Infrastructure.Library.UI
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.Commands
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.Utility
Imports Microsoft.Practices.CompositeUI.WinForms
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController
Imports TALMEBEX.ErrorMessageController.Interface
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports System.Windows.Forms
Imports EDISDataDefinitions

Partial Public Class ModuleController : Inherits WorkItemController
    Implements IDisposable

#Region "On Module Initialization"

#Region "Exception Handler"

#End Region

#End Region

#Region "Private Methods"


#Region "Card Replace Setup fix for bug # 5907"

    ''' <summary>
    ''' Replaces the current income family's card with a newly entered PAN. It first confirms that
    ''' the host answers a card-status query. It then works out whether the family holds a card that
    ''' must be hot-carded: an active card, or a hot card that is not permanent. Next it takes the
    ''' new PAN from the popup and checks it against the old number, the BIN, the type character and
    ''' the local agency. The family's card fields are changed before the host calls and are put
    ''' back if a call fails for any reason other than a timeout.
    ''' </summary>
    <EventSubscription("CardReplaceSetupOnline", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnCardReplaceSetupOnline(ByVal sender As Object, ByVal e As Infrastructure.Interface.EventArgs(Of cIncomeFamily, cFamilyClinic, Integer, String))
        Try
            DisplayStatus("Replace Setup transaction in progress ...")
            LockMouse()

            'get AppCode and args from event args
            _currentIncomeFamily = e.First
            _familyClinic = e.Second
            Dim replaceReasonCd As String = e.Fourth

            Dim activeCard As Boolean = False
            Dim cardDate As DateTimeOffset = DateTimeOffset.Now
            Dim isReplaceCardEligible As Boolean = True

            'replace card only if we have a current cardHotCardTfr
            Dim cardStatus = GetCardholdersCardsObj(_clinicServicesDataService.BenefitFamily, _currentIncomeFamily.ID, String.Empty)

            ' The message is built before the validity check so it is ready for the early exit
            ' below.
            Dim displayMessage = GetHostErrorMessage(cardStatus, isReplaceCardEligible)

            ' Returning here still runs the outer Finally, which unlocks the mouse and resets the
            ' status again.
            If Not IsValidHostResponse(cardStatus) Then
                MessageBox.Show(displayMessage, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                DisplayStatus("Ready")
                UnLockMouse()
                Return
            End If

            Dim ErrorService As IErrorMessageService

            ' In online delivery mode, if either number is missing, both are reassigned from the
            ' most recent active and hot cards. Each is assigned only when that card passes its
            ' IsAnActiveCard or IsAHotCard test.
            If EBTDeliveryMode.IsEqual("Online") Then

                If Not _currentIncomeFamily.ActiveCardNr.HasValue OrElse _
                    Not _currentIncomeFamily.HotCardNr.HasValue Then

                    Dim mrCard = _currentIncomeFamily.MostRecentActiveCard
                    If mrCard IsNot Nothing AndAlso mrCard.IsAnActiveCard Then
                        _currentIncomeFamily.ActiveCardNr = mrCard.CardNr
                    End If


                    mrCard = _currentIncomeFamily.MostRecentHotCard
                    If (mrCard IsNot Nothing AndAlso mrCard.IsAHotCard) Then
                        _currentIncomeFamily.HotCardNr = mrCard.CardNr
                    End If

                End If

            End If


            ' activeCard decides which replacement path runs. Example: no active number and hot
            ' number 123 with PermanantHotCard False gives True; PermanantHotCard True gives
            ' False; neither number gives False.
            If _currentIncomeFamily.ActiveCardNr.HasValue Then

                activeCard = True

            Else
                If _currentIncomeFamily.HotCardNr.HasValue Then

                    If Not _currentIncomeFamily.PermanantHotCard Then
                        activeCard = True
                    End If


                End If
            End If

            ErrorService = WorkItem.Services.Get(Of IErrorMessageService)(True)

            Try

                'Begin Change for Task #1644
                Dim activeHotCardNr As String = String.Empty
                ' The old number, which is sent to the host and compared with the new PAN, prefers
                ' the active card, falls back to the hot card, and stays empty when the family has
                ' neither.
                If _currentIncomeFamily.ActiveCardNr.HasValue Then
                    activeHotCardNr = _currentIncomeFamily.ActiveCardNr.Value.ToString()
                Else
                    If _currentIncomeFamily.HotCardNr.HasValue Then
                        activeHotCardNr = _currentIncomeFamily.HotCardNr.Value.ToString()
                    End If

                End If


                ' Updated the logic on how the PAN is obtained for task #2618
                Dim replacementPAN As String = GetOnlinePAN(False, True)

                If Not String.IsNullOrWhiteSpace(replacementPAN) AndAlso replacementPAN.Length = 16 Then

                    Dim benefitFamily As cBenefitFamily
                    benefitFamily = _clinicServicesDataService.BenefitFamily

                    '3. a. Check if new PAN is same as the original old PAN. If yes , display 10121. If no then proceed
                    If Not String.IsNullOrWhiteSpace(replacementPAN) Then
                        ' Reusing the card being replaced is refused with error 10121, whose text
                        ' takes the PAN as its placeholder.
                        If replacementPAN.Length > 0 AndAlso replacementPAN = activeHotCardNr Then
                            'error case - replace card
                            DisplayStatus("Attempting to re-initialize a previously issued card ...")

                            Dim cardError As cErrorMessage = ErrorService.GetErrorMessage(10121)

                            cardError.PublicErrorDc = String.Format(cardError.PublicErrorDc, replacementPAN)
                            MessageBox.Show(cardError.PublicErrorCd.ToString + " " + cardError.PublicErrorDc, "Replace Setup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Else


                            '5b. If BIN validation fails, display error and exit
                            If replacementPAN.Substring(0, 6) = ValidPANBIN Then
                                '6. Validate TYPE - Borrow logic from TYPE validation from OnGetMagStripePAN from SSP/OC
                                If ValidPANType.Trim() = String.Empty OrElse (ValidPANType <> String.Empty And replacementPAN.Substring(7, 1) = ValidPANType) Then

                                    '7. Perform the agency and clinic check, Borrow logic from "Check if Local Agency and clinic info is correct" from SSP/OC. If yes, then proceed. 
                                    If checkIfCardIsSameLA(replacementPAN) Then

                                        ' This timestamp, taken once validation has passed, is the
                                        ' card date handed to HotCard.
                                        cardDate = DateTimeOffset.Now

                                        '9. Assume IsActivateCard=TRUE
                                        Dim activeCardNr As Nullable(Of Decimal) = Nothing
                                        ' The previous active and hot numbers are kept so they can
                                        ' be restored if the host rejects the replacement.
                                        Dim hotCardNr As Nullable(Of Decimal) = Nothing

                                        If _currentIncomeFamily.ActiveCardNr.HasValue Then
                                            activeCardNr = _currentIncomeFamily.ActiveCardNr
                                        End If

                                        If _currentIncomeFamily.HotCardNr.HasValue Then
                                            hotCardNr = _currentIncomeFamily.HotCardNr
                                        End If

                                        'Add Active or Hot card
                                        If _currentIncomeFamily.ActiveCardNr.HasValue Then
                                            ' Example: with active 111 and new PAN 222, HotCardNr
                                            ' becomes 111 and both CardNr and ActiveCardNr become
                                            ' 222. Without an active number, HotCardNr keeps its
                                            ' old value.
                                            _currentIncomeFamily.HotCardNr = _currentIncomeFamily.ActiveCardNr
                                            _currentIncomeFamily.CardNr = Convert.ToDecimal(replacementPAN)
                                            _currentIncomeFamily.ActiveCardNr = Convert.ToDecimal(replacementPAN)

                                        Else
                                            _currentIncomeFamily.CardNr = Convert.ToDecimal(replacementPAN)
                                            _currentIncomeFamily.ActiveCardNr = Convert.ToDecimal(replacementPAN)
                                        End If

                                        Dim retValue As Boolean = True

                                        Dim isHotCardSuccessful As Boolean = False

                                        ' The hot-card path calls ReplaceCard with its last
                                        ' argument True and then calls HotCard. The path below
                                        ' uses False. isHotCardSuccessful is set whenever this
                                        ' path gets past its failure check, so only one of the two
                                        ' ReplaceCard calls runs.
                                        If (activeCard) Then

                                            'Perform Hot Card first and then activate the new card
                                            cardStatus = ReplaceCard(benefitFamily, _currentIncomeFamily.EconomicUnitNr.ToString(), _currentIncomeFamily.ID, activeHotCardNr, replacementPAN, replaceReasonCd, True)

                                            isReplaceCardEligible = True
                                            displayMessage = GetHostErrorMessage(cardStatus, isReplaceCardEligible)

                                            ' A timeout is not treated as failure: the new numbers
                                            ' stay, and the timeout flag is passed on to HotCard
                                            ' and ReplaceCardTrans.
                                            If Not IsValidHostResponse(cardStatus) AndAlso Not IsTimeout(cardStatus) Then

                                                'Restore original card if not found
                                                _currentIncomeFamily.ActiveCardNr = activeCardNr
                                                _currentIncomeFamily.CardNr = activeCardNr
                                                _currentIncomeFamily.HotCardNr = hotCardNr

                                                MessageBox.Show(displayMessage, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                ' The flag is reset to True before
                                                ' GetHostErrorMessage and read afterwards. Only when
                                                ' it ends False does the method stop; otherwise it
                                                ' goes on to HotCard even after showing the error.
                                                If Not isReplaceCardEligible Then
                                                    UnLockMouse()
                                                    DisplayStatus("Ready")
                                                    Return
                                                End If
                                            End If

                                            isHotCardSuccessful = True

                                            'call to Hot Card Status change
                                            DisplayStatus("Hot Card transaction in process ...")

                                            ' A False result from HotCard skips ReplaceCardTrans
                                            ' and the save request through the Exit Try below.
                                            retValue = HotCard(True, replaceReasonCd, cardDate, IsTimeout(cardStatus))

                                        End If

                                        If Not retValue Then
                                            Exit Try
                                        End If

                                        If Not isHotCardSuccessful Then

                                            'Perform Replacement logic
                                            cardStatus = ReplaceCard(benefitFamily, _currentIncomeFamily.EconomicUnitNr.ToString(), _currentIncomeFamily.ID, activeHotCardNr, replacementPAN, replaceReasonCd, False)

                                            If Not IsValidHostResponse(cardStatus) AndAlso Not IsTimeout(cardStatus) Then

                                                'Restore original card if not found
                                                _currentIncomeFamily.ActiveCardNr = activeCardNr
                                                _currentIncomeFamily.CardNr = activeCardNr
                                                _currentIncomeFamily.HotCardNr = hotCardNr

                                                isReplaceCardEligible = True
                                                MessageBox.Show(GetHostErrorMessage(cardStatus, isReplaceCardEligible), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                If Not isReplaceCardEligible Then
                                                    UnLockMouse()
                                                    DisplayStatus("Ready")
                                                    Return
                                                End If

                                            End If

                                        End If
                                        '8. Setting vCARDDATE is being done in ReplaceCardTrans
                                        ReplaceCardTrans("REPL", _currentIncomeFamily.ActiveCardNr, False, activeCard, replaceReasonCd, IsTimeout(cardStatus))
                                        ' ReplaceCardTrans records the replacement with code
                                        ' "REPL" and the new active number, and SaveFamilyRequest
                                        ' then asks subscribers to save the family. Both run after
                                        ' a timeout, and after a host error that leaves the
                                        ' eligibility flag True.
                                        RaiseEvent SaveFamilyRequest(Me, New EventArgs())

                                    Else
                                        'Case for message at Step 7a
                                        DisplayStatus("Local agency and clinic check failed")
                                        ' Error 10106 is shown when checkIfCardIsSameLA rejects
                                        ' the PAN.
                                        Dim cardError = ErrorService.GetErrorMessage(10106)
                                        MessageBox.Show(cardError.PublicErrorCd.ToString + " " + cardError.PublicErrorDc, "Card Setup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    End If
                                    ' Once BIN and type pass, this leaves the Try whether or not
                                    ' the agency check passed, so the invalid-PAN message is
                                    ' skipped.
                                    Exit Try
                                End If

                            End If
                            ' Reached only when the BIN check fails (first six characters not
                            ' equal to ValidPANBIN) or the type check fails. The type check passes
                            ' when ValidPANType is blank or when the eighth character equals it.
                            DisplayStatus("Invalid PAN")

                            MessageBox.Show("Card has and invalid BIN or Type, Valid BIN - " & ValidPANBIN & ", Valid Type - " & ValidPANType & " for the system " & SystemName, "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    End If

                End If
            Catch ex As Exception
                ' ErrorService is assigned before this inner Try, so the handler can use it.
                ' Message 10120 takes the exception text and the ErrorMessage field as its two
                ' placeholders.
                Dim cardError As cErrorMessage = ErrorService.GetErrorMessage(10120)
                cardError.PublicErrorDc = String.Format(cardError.PublicErrorDc, ex.Message, ErrorMessage)
                MessageBox.Show(cardError.PublicErrorCd.ToString + " " + cardError.PublicErrorDc, "Replace Card Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' Both this Finally and the outer one unlock and reset the status, so every exit
                ' path leaves the screen ready.
                UnLockMouse()
                DisplayStatus("Ready")
            End Try
        Catch ex As Exception
            ' Covers failures before the inner Try, such as the card-status query or the filling
            ' of card numbers. It fetches the error service itself because ErrorService may not be
            ' set yet.
            DisplayStatus("Card data update failed")
            Dim cardError As cErrorMessage
            cardError = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10120)
            cardError.PublicErrorDc = String.Format(cardError.PublicErrorDc, ex.Message, ErrorMessage)
            MessageBox.Show(cardError.PublicErrorCd.ToString + " " + cardError.PublicErrorDc, "Replace Card Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            UnLockMouse()
            DisplayStatus("Ready")
        End Try
    End Sub


#End Region


#End Region

    ''' <summary>
    ''' Sends the family's EBA update to the host only when the family is present, the ID is
    ''' non-empty and _emulatorSubDir is "CDP"; any other value does nothing. A timeout shows no
    ''' message, while other invalid responses show the host error text.
    ''' </summary>
    <EventSubscription("UpdateEBA", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnUpdateEBA(ByVal sender As Object, ByVal e As Infrastructure.Interface.EventArgs(Of cBenefitFamily, Guid))
        Dim benefitFamily As cBenefitFamily = e.First
        Dim IncomeFamilyId As Nullable(Of Guid) = e.Second

        LockMouse()


        If Not benefitFamily Is Nothing AndAlso IncomeFamilyId.HasValue AndAlso IncomeFamilyId <> Guid.Empty Then
            Dim isEBARetryEligible As Boolean = True

            Select Case _emulatorSubDir

                Case "CDP"
                    Dim result = UpdateEBA(benefitFamily, IncomeFamilyId.Value)

                    If Not IsValidHostResponse(result) AndAlso Not IsTimeout(result) Then
                        MessageBox.Show(GetHostErrorMessage(result, isEBARetryEligible), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
            End Select

        End If

        UnLockMouse()
        DisplayStatus("Ready")
    End Sub

    ''' <summary>
    ''' Writes its result back into e.Second for the publisher to read. That result is a fixed 1000
    ''' when the emulator is in use, and otherwise the value ResendMessages returns for the ID in
    ''' e.First.
    ''' </summary>
    <EventSubscription("ResendBenefits", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnResendBenefits(ByVal sender As Object, ByVal e As Infrastructure.Interface.EventArgs(Of Guid, Long))

        If _useEmulator Then
            e.Second = 1000
        Else
            e.Second = _ebtHostController.ResendMessages(e.First, _emulatorSubDir)
        End If
    End Sub

    ''' <summary>
    ''' Queries the host balance for the household and reports through events. After an error it
    ''' raises CardReaderTransactionSuccess with False. On success it raises True, followed by
    ''' either the single benefit for the current period (when e.Fourth is True) or the whole
    ''' most-recent list.
    ''' </summary>
    <EventSubscription("ReadBenefits", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnReadBenefits(ByVal sender As Object, ByVal e As Infrastructure.Interface.EventArgs(Of Long, cIncomeFamily, String, Boolean))
        Dim householdID As String = e.First.ToString()
        Dim eWICCardNr = e.Third
        Dim incomeFamily As cIncomeFamily = e.Second
        Dim incomeFamilyId As Guid = incomeFamily.ID
        Dim getCurrentBenefits As Boolean = e.Fourth

        DisplayStatus("Querying EBT Host")

        LockMouse()

        If Not String.IsNullOrWhiteSpace(householdID) Then

            Dim isBalanceEBARetryEligible As Boolean = True
            Dim result = GetBenefitBalance(householdID, incomeFamilyId, eWICCardNr, String.Empty, String.Empty)
            ' Here a timeout counts as failure, and any invalid response clears the flag whatever
            ' GetHostErrorMessage leaves in it.
            If Not IsValidHostResponse(result) Then

                MessageBox.Show(GetHostErrorMessage(result, isBalanceEBARetryEligible), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                isBalanceEBARetryEligible = False
            End If

            If Not isBalanceEBARetryEligible Then
                RaiseEvent CardReaderTransactionSuccess(Me, New Infrastructure.Interface.EventArgs(Of Boolean)(False))
            Else

                RaiseEvent CardReaderTransactionSuccess(Me, New Infrastructure.Interface.EventArgs(Of Boolean)(True))
                Dim mostRecentBenefits As List(Of BenefitsData) = GetMostRecentBenefits(incomeFamily)

                If getCurrentBenefits Then
                    ' This uses the current year and month with day PeriodStartDay at
                    ' midnight. Only a benefit whose StartDate is that day is returned,
                    ' otherwise Nothing. A PeriodStartDay past the month's last day makes the
                    ' DateTime constructor throw.
                    Dim periodStart As DateTime = New DateTime(Date.Now.Year, Date.Now.Month, PeriodStartDay)
                    Dim cardReadbenefits = (From m In mostRecentBenefits _
                                    Where Date.Parse(m.StartDate) = periodStart _
                                    Select m).FirstOrDefault()

                    ' cardReadbenefits is Nothing when no benefit starts on periodStart, and
                    ' subscribers receive that Nothing.
                    RaiseEvent GetCardReadBenefits(Me, New Infrastructure.Interface.EventArgs(Of BenefitsData)(cardReadbenefits))

                Else
                    RaiseEvent GetCardReadBenefitList(Me, New Infrastructure.Interface.EventArgs(Of List(Of BenefitsData))(mostRecentBenefits))
                End If
            End If

        Else

            MessageBox.Show("There was a problem retrieving benefits. Please reload the family and try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            RaiseEvent CardReaderTransactionSuccess(Me, New Infrastructure.Interface.EventArgs(Of Boolean)(False))

        End If

        UnLockMouse()

        DisplayStatus("Ready")

    End Sub

    ''' <summary>
    ''' Sends adjusted benefits to the host and reports the outcome as a one-letter
    ''' OnlineCardTransactionResult. "S" means a valid response, "T" a timeout that the host message
    ''' leaves eligible for retry, and "A" any outcome after which the flag is False. Other timeouts
    ''' and all other errors show the host message instead.
    ''' </summary>
    <EventSubscription("UpdateBenefits", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnUpdateBenefits(ByVal sender As Object, ByVal e As Infrastructure.Interface.EventArgs(Of Long, cBenefitFamily, String, List(Of BenefitsData), String))


        Dim householdID As String = e.First.ToString()
        Dim eWICCardNr As String = e.Third
        Dim incomeFamilyId As Guid = Guid.Empty
        Dim benefitFamily As cBenefitFamily = e.Second
        Dim updatedBenefits As List(Of BenefitsData) = e.Fourth
        Dim localAgencyID As String = String.Empty
        Dim clinicID As String = String.Empty
        'Task #1263
        Dim selectInstrument As String = e.Fifth

        LockMouse()

        ' LAClinicId is split on "-", e.g. "12-34" gives agency "12" and clinic "34".
        ' Without a dash the clinic stays empty.
        Dim idArray = benefitFamily.LAClinicId.Split("-")
        ' The agency and clinic parts are trimmed, so "12 - 34" gives "12" and "34".
        localAgencyID = idArray(0).Trim()

        If idArray.Count > 1 Then
            clinicID = idArray(1).Trim()
        End If

        For Each incomeFamily As cIncomeFamily In benefitFamily.cIncomeFamilyList

            ' The household ID is matched against EconomicUnitNr. When no income family
            ' matches, incomeFamilyId stays Guid.Empty.
            If incomeFamily.EconomicUnitNr = householdID Then

                incomeFamilyId = incomeFamily.ID
                Exit For

            End If
        Next

        'Task #1263
        Dim results As String = String.Empty

        Dim isEBARetryEligible As Boolean = True

        If Not String.IsNullOrWhiteSpace(householdID) Then
            ' AdjustBenefitBalance receives the parsed agency and clinic, the matched income
            ' family ID and the instrument selection from e.Fifth.
            results = AdjustBenefitBalance(householdID, incomeFamilyId, eWICCardNr, localAgencyID, clinicID, selectInstrument, updatedBenefits)

            Dim displayMessage = GetHostErrorMessage(results, isEBARetryEligible)
            If IsValidHostResponse(results) Then

                RaiseEvent OnlineCardTransactionResult(Me, New Infrastructure.Interface.EventArgs(Of String)("S"))

                ' A valid response can still carry text, which is shown as information.
                If Not String.IsNullOrWhiteSpace(displayMessage) Then

                    MessageBox.Show(displayMessage, "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)

                End If
            Else
                ' Example: a timeout with the flag still True raises "T" and shows nothing. A
                ' timeout with the flag False shows the error and then raises "A" below. A
                ' non-timeout error always shows the error.
                If Not (IsTimeout(results) AndAlso isEBARetryEligible) AndAlso Not IsValidHostResponse(results) Then

                    MessageBox.Show(displayMessage, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

                ElseIf IsTimeout(results) Then
                    RaiseEvent OnlineCardTransactionResult(Me, New Infrastructure.Interface.EventArgs(Of String)("T"))
                End If
            End If

            ' "A" is raised only after unlocking, and the method then exits before the shared
            ' unlock below. A valid response can therefore produce "S" followed by "A".
            If Not isEBARetryEligible Then
                UnLockMouse()
                DisplayStatus("Ready")
                RaiseEvent OnlineCardTransactionResult(Me, New Infrastructure.Interface.EventArgs(Of String)("A"))
                Exit Sub
            End If
        End If

        UnLockMouse()
        DisplayStatus("Ready")
    End Sub

    <EventSubscription("GetMagStripePAN", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnGetMagStripePAN(ByVal sender As Object, ByVal e As EventArgs)

        ' The returned PAN is not used, because GetOnlinePAN itself raises OnMagStripePANRead or
        ' SendMessages.
        GetOnlinePAN()

    End Sub

    ''' <summary>
    ''' Shows the modal PAN popup and returns the entered PAN when it passes validation, otherwise
    ''' an empty string. swipeOnly sets the popup's readOnlyPAN, and cardOperationsInit skips the
    ''' check that the PAN belongs to a card of the loaded family. A valid PAN is also raised as a
    ''' Decimal through OnMagStripePANRead, and validation errors go out through SendMessages.
    ''' </summary>
    Private Function GetOnlinePAN(Optional ByVal swipeOnly As Boolean = False, Optional ByVal cardOperationsInit As Boolean = False) As String
        Dim sPan As String
        Dim dialog As Microsoft.Practices.CompositeUI.WinForms.WindowSmartPartInfo
        Dim selectPAN As SelectPANPopup
        Dim errorMessageService As IErrorMessageService
        Dim messageClient As ClientList(Of cErrorMessage)

        ' An empty message list is sent before the popup opens, ahead of any validation errors
        ' sent at the end.
        RaiseEvent SendMessages(Me, New Infrastructure.Interface.EventArgs(Of ClientList(Of cErrorMessage))(New ClientList(Of cErrorMessage)))

        dialog = New TALMEBEX.Infrastructure.Library.UI.DialogSmartPartInfo()
        dialog.Title = "Select PAN"

        selectPAN = WorkItem.SmartParts.AddNew(Of SelectPANPopup)()

        selectPAN.TopMost = False

        selectPAN.readOnlyPAN = swipeOnly

        ' The mouse lock is lifted only while the popup is shown. The PAN is read from the popup
        ' after Show returns and the smart part is removed.
        TempUnLockMouse()
        WorkItem.Workspaces("ModalWindows").Show(selectPAN, dialog)
        WorkItem.SmartParts.Remove(selectPAN)
        TempReLockMouse()

        sPan = selectPAN.PAN

        errorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)
        messageClient = New ClientList(Of cErrorMessage)

        ' An empty or blank entry skips every check and event and is returned as entered.
        If Not String.IsNullOrWhiteSpace(sPan) Then
            ' Length is checked on the trimmed PAN, but CheckNumber sees the raw string, so
            ' surrounding spaces pass here and fail there. Both failures give error 9033 with
            ' "PAN" in its text.
            If sPan.Trim().Length <> 16 Then
                'Error Message needs to be displayed for this case because bug # 8001
                Dim validationError As cErrorMessage = errorMessageService.GetErrorMessage(9033)
                validationError.PublicErrorDc = String.Format(validationError.PublicErrorDc, "PAN")
                messageClient.Add(validationError)
            ElseIf Not CheckNumber(sPan) Then

                Dim validationError As cErrorMessage = errorMessageService.GetErrorMessage(9033)
                validationError.PublicErrorDc = String.Format(validationError.PublicErrorDc, "PAN")
                messageClient.Add(validationError)
            End If

            ' The family check runs only when there are no format errors and a benefit family is
            ' loaded. With no family loaded, any well-formed PAN is accepted.
            If Not cardOperationsInit AndAlso messageClient.Count = 0 AndAlso IsAnyBFLoaded() AndAlso Not IsSameEU(sPan) Then
                Dim validationError As cErrorMessage = errorMessageService.GetErrorMessage(10137)
                validationError.PublicErrorDc = String.Format(validationError.PublicErrorDc, sPan)
                messageClient.Add(validationError)
                sPan = String.Empty
            End If

            If messageClient.Count = 0 Then
                RaiseEvent OnMagStripePANRead(Me, New Infrastructure.Interface.EventArgs(Of Decimal)(Convert.ToDecimal(sPan)))
            Else
                sPan = String.Empty
                RaiseEvent SendMessages(Me, New Infrastructure.Interface.EventArgs(Of ClientList(Of cErrorMessage))(messageClient))
            End If
        End If

        Return sPan

    End Function

    ''' <summary>
    ''' Applies the Luhn mod-10 check to a string of digits. Example "79927398713": from the right,
    ''' every second digit is doubled (minus 9 when above 9), giving 3+2+7+7+9+6+7+4+9+9+7 = 70, so
    ''' the result is True. An empty string gives a total of 0 and returns True.
    ''' </summary>
    Public Function CheckNumber(ByVal BeginCardNumber As String) As Boolean

        Dim total As Integer = 0
        Dim digits(BeginCardNumber.Length - 1) As Integer

        For i As Integer = 0 To BeginCardNumber.Length - 1

            ' A character that is not a digit, such as a space left in the mask, fails the check.
            If Not Integer.TryParse(BeginCardNumber(i), digits(i)) Then Return False

        Next

        Try

            Dim doubledNext As Boolean = False

            ' doubledNext starts False, so the rightmost digit is added as is and doubling starts
            ' with the second digit from the right.
            For i As Integer = digits.Length - 1 To 0 Step -1

                If doubledNext Then
                    Dim digit As Integer = digits(i)
                    digit *= 2

                    If digit > 9 Then
                        digit -= 9
                    End If

                    digits(i) = digit
                End If

                total += digits(i)

                doubledNext = Not doubledNext

            Next

        Catch ex As Exception

        End Try

        Return total Mod 10 = 0

    End Function

    ''' <summary>
    ''' Returns True when the PAN matches the number of any card on any income family of the first
    ''' loaded benefit family; later benefit families are not searched. Both values are compared as
    ''' numbers, so leading zeros in the PAN do not matter.
    ''' </summary>
    Private Function IsSameEU(ByVal pan As String) As Boolean

        Dim isThesameEU As Boolean = False

        If IsAnyBFLoaded() Then

            'Check if its the same Economic Unit 
            For Each iFamily As cIncomeFamily In _clinicServicesDataService.BenefitFamilyDatasetEntity.cBenefitFamilyList(0).cIncomeFamilyList

                For Each ebtCard As cEBTCard In iFamily.cEBTCardList

                    If Convert.ToDecimal(pan) = ebtCard.CardNr Then

                        isThesameEU = True
                        Exit For

                    End If

                Next

                ' The inner Exit For leaves only the card loop, so this ends the family loop too.
                If isThesameEU Then

                    Exit For

                End If

            Next

        End If

        Return isThesameEU

    End Function

    ''' <summary>
    ''' Returns True only when the dataset entity, its benefit-family list, at least one family and
    ''' that first family's income-family list all exist. IsSameEU relies on this before indexing
    ''' cBenefitFamilyList(0).
    ''' </summary>
    Private Function IsAnyBFLoaded() As Boolean
        Dim flag As Boolean = False

        If _clinicServicesDataService.BenefitFamilyDatasetEntity IsNot Nothing AndAlso _
            _clinicServicesDataService.BenefitFamilyDatasetEntity.cBenefitFamilyList IsNot Nothing AndAlso _
            _clinicServicesDataService.BenefitFamilyDatasetEntity.cBenefitFamilyList.Count > 0 AndAlso _
            _clinicServicesDataService.BenefitFamilyDatasetEntity.cBenefitFamilyList(0).cIncomeFamilyList IsNot Nothing Then
            flag = True
        End If

        Return flag
    End Function

End Class
