' Three UI-thread event handlers run online card work against the EBT host: a benefit inquiry that
' finds a card and shows its benefits, a card setup that records a setup transaction and registers
' the card, and a hot-card deactivation. Each handler locks the mouse and calls a host routine
' that returns a result string. That string goes to GetHostErrorMessage for display text and to
' IsValidHostResponse, and sometimes IsTimeout, to decide whether to stop. Setup and hot card both
' overwrite the shared _currentIncomeFamily field from their event arguments and end by raising
' SaveFamilyRequest to persist the family.
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.LAClinicCountiesController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.MessageBoardModule.BusinessEntities
Imports EDISDataDefinitions

Partial Public Class ModuleController
    Inherits TALMEBEX.Infrastructure.Interface.WorkItemController
    Implements IDisposable

#Region "Private Members"

#End Region

#Region "OnlineCommandHandlers"

    ''' <summary>
    ''' Handles Online EBT Card Benefit Inquiry
    ''' </summary>
    ''' <remarks>T139</remarks>
    <EventSubscription("CardBenefitInquiryOnine", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnCardBenefitInquiryOnline(ByVal sender As Object, ByVal e As System.EventArgs)

        ' These defaults stay in place when any check below fails, and in that case the handler
        ' ends without showing benefits.
        Dim economicUnit As String = String.Empty
        Dim ewicCardNo As String = String.Empty
        Dim incomeFamilyID As Guid? = Nothing
        Dim elegibilityCheck As Boolean = False
        Dim decEwicCardNo As Decimal = 0.0
        Dim selPanData As New SelectPANData

        DisplayStatus("Querying EBT Host")
        ' The mouse stays locked during the host call; the Finally block unlocks it on every path
        ' out of the Try, including the early Returns.
        Me.LockMouse()

        ' Only a 16-character result goes on to the lookup; an empty or shorter value falls
        ' through to "Ready" with no message.
        Dim sCardNo As String = GetOnlinePAN(False, False)

        Dim serRef As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)
        Try
            If Not (String.IsNullOrWhiteSpace(sCardNo)) AndAlso (sCardNo.Length = 16) Then

                ' The same flag is passed inverted to SearchForPAN and later decides which family
                ' ID goes into the demographics.
                Dim isSameEconomicUnit As Boolean = IsSameEU(sCardNo)
                ' A 16-character value that is not numeric makes CDec throw, and the Catch block
                ' below reports it.
                selPanData = SearchForPAN(CDec(sCardNo), Not isSameEconomicUnit)

                ' The benefit display needs an income family ID, a household ID and the income
                ' family object; if any is absent the handler ends silently.
                If selPanData.incFID.HasValue Then
                    If (selPanData.householdID.HasValue AndAlso Not (selPanData.incomeFamily Is Nothing)) Then
                        If Not selPanData.IsIncFamActive Then
                            UnLockMouse()
                            ShowInactiveEUMessage()
                            ' Returning here skips the closing DisplayStatus, so the status text
                            ' stays "Querying EBT Host".
                            Return
                        Else
                            ewicCardNo = selPanData.eWICCardNr.ToString
                            economicUnit = selPanData.householdID.Value.ToString
                            incomeFamilyID = selPanData.incFID.Value

                            elegibilityCheck = True
                            If Not ewicCardNo.Length = 0 Then
                                If Decimal.TryParse(ewicCardNo, decEwicCardNo) Then
                                    Dim rslt As String
                                    Dim errMsg As Object

                                    If Not String.IsNullOrWhiteSpace(economicUnit) Then
                                        ' The balance request runs only when a household number
                                        ' exists; GetHostErrorMessage builds its text first so it
                                        ' is ready if the response fails validation.
                                        rslt = GetBenefitBalance(economicUnit, incomeFamilyID, ewicCardNo, CStr(selPanData.Agency), CStr(selPanData.Clinic))
                                        errMsg = GetHostErrorMessage(rslt, elegibilityCheck)
                                        If Not IsValidHostResponse(rslt) Then
                                            UnLockMouse()
                                            MessageBox.Show(errMsg, "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                                            DisplayStatus("Ready")
                                            Return
                                        End If
                                    End If
                                    ' A Nothing result becomes an empty list so that the
                                    ' conversion below always gets a list.
                                    Dim mostRecentBens As List(Of BenefitsData) = GetMostRecentBenefits(selPanData.incomeFamily)
                                    If mostRecentBens Is Nothing Then
                                        mostRecentBens = New List(Of BenefitsData)
                                    End If

                                    Dim demo As New EDISDataDefinitions.Demographics
                                    ' The card's household ID is used when it belongs to a
                                    ' different economic unit; for the same unit the search
                                    ' result's familyID is used.
                                    If selPanData.householdID.HasValue AndAlso Not isSameEconomicUnit Then
                                        demo.FamilyID = selPanData.householdID.Value
                                    Else
                                        demo.FamilyID = selPanData.familyID
                                    End If

                                    demo.HeadOfHouseholdFirstName = selPanData.hohFirstName
                                    demo.HeadOfHouseholdLastName = selPanData.hohLastName
                                    demo.HeadOfHouseholdMiddleInitial = selPanData.hohMiddleName
                                    ' The agency number is narrowed to Short to fetch the local
                                    ' agency; the clinic is the first entry whose LocalAgencyNr
                                    ' equals the card's clinic. An agency number above 32767 makes
                                    ' CShort throw, which is caught below.
                                    Dim cl As cClinicList = _laService.GetLocalAgencyByFFID(CShort(selPanData.Agency.Value)).cClinicListList.Where(Function(cl1) cl1.LocalAgencyNr = selPanData.Clinic).Select(Function(cl2) cl2).FirstOrDefault

                                    demo.ClinicName = cl.Name.Trim

                                    Dim bens As cEBTCardBenefits = EDISBenefitsToTALMEBEX(mostRecentBens, demo, ewicCardNo)
                                    'Show Card Benefits in Message Board Control
                                    RaiseEvent LoadCardBenefitsBoard(Me, New EventArgs(Of Boolean)(True))
                                    ' The board is loaded before the benefits are sent to it, so
                                    ' the show event reaches a board that is already prepared.
                                    RaiseEvent ShowCardBenefits(Me, New EventArgs(Of cEBTCardBenefits, Boolean)(bens, True))
                                End If
                            End If
                        End If

                    End If
                End If
            End If
        Catch ex As Exception

            ' Any exception in the lookup or host path ends up here, and its message plus
            ' ErrorMessage fills the placeholders of error message 9526.
            Dim _biErrMsg As cErrorMessage = serRef.GetErrorMessage(9526)

            Dim _params As New List(Of String)
            _params.Add(ex.Message + " " + ErrorMessage)

            _biErrMsg.PublicErrorDc = String.Format(_biErrMsg.PublicErrorDc, _params.ToArray)

            MessageBox.Show(_biErrMsg.PublicErrorCd.ToString + " " + _biErrMsg.PublicErrorDc, "Benefit Inquiry Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            UnLockMouse()
        End Try
        DisplayStatus("Ready")

    End Sub

    ''' <summary>
    ''' Handles Online EBT Card Setup
    ''' </summary>
    ''' <remarks>T104</remarks>
    <EventSubscription("CardSetupOnline", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnCardSetupOnline(ByVal sender As Object, ByVal e As EventArgs(Of cIncomeFamily, cFamilyClinic))

        DisplayStatus("Creating EBA and Assigning Card ...")
        ' Later steps in this method read and may replace these fields, so they are set before any
        ' card work.
        _currentIncomeFamily = e.First
        _familyClinic = e.Second

        Dim benefitFamily As cBenefitFamily
        LockMouse()

        Dim sCardNo As String = GetOnlinePAN(False, True)

        ' A value that is not 16 characters ends the handler with only the status reset.
        If ((Not String.IsNullOrWhiteSpace(sCardNo)) AndAlso (sCardNo.Length = 16)) Then
            benefitFamily = _clinicServicesDataService.BenefitFamily

            If (Not String.IsNullOrWhiteSpace(sCardNo)) Then

                ' For card "1234567890123456" the BIN is Substring(0,6) = "123456" and the type
                ' digit is Substring(7,1) = "8", the eighth character; a blank ValidPANType
                ' accepts any type digit.
                If ((sCardNo.Substring(0, 6) = ValidPANBIN) AndAlso ((ValidPANType.Trim = String.Empty) OrElse ((ValidPANType <> String.Empty) And (sCardNo.Substring(7, 1) = ValidPANType)))) Then

                    If checkIfCardIsSameLA(sCardNo) Then

                        ' The SETP transaction is created and saved before the host call, and the
                        ' benefit family is then reloaded by BFam_ID so the code below works on
                        ' the saved records.
                        CreateNewEBTCardTrans("SETP", Nothing, Nothing, False)

                        _clinicServicesDataService.SaveBenefitFamily()
                        _clinicServicesDataService.GetBenefitFamily(_currentIncomeFamily.BFam_ID)
                        benefitFamily = _clinicServicesDataService.BenefitFamilyDatasetEntity.cBenefitFamilyList.Item(0)

                        Dim activeCard As cEBTCard = _currentIncomeFamily.CurrentActiveCard

                        ' If the income family has no active card yet, the reloaded family is
                        ' searched for the income family that holds this card number. Exit For
                        ' leaves only the card loop, and the outer loop stops once the adopted
                        ' income family reports an active card.
                        If (_currentIncomeFamily.CurrentActiveCard Is Nothing) Then
                            For Each incfam As cIncomeFamily In benefitFamily.cIncomeFamilyList
                                For Each ebtCrd As cEBTCard In incfam.cEBTCardList
                                    If (ebtCrd.CardNr = Convert.ToDecimal(sCardNo)) Then
                                        _currentIncomeFamily = incfam
                                        Exit For
                                    End If
                                Next
                                If (Not _currentIncomeFamily.CurrentActiveCard Is Nothing) Then
                                    activeCard = _currentIncomeFamily.CurrentActiveCard
                                    Exit For
                                End If
                            Next
                        End If

                        ' This SETP transaction is the one that is rolled back if the host rejects
                        ' the setup and that gets the send stamp if it accepts.
                        Dim cardSetupTrans As cEBTCardTransaction = _
                                        (From ct As cEBTCardTransaction In activeCard.cEBTCardTransactionList _
                                        Where ct.EBTTransactionTypeCd = "SETP" _
                                        Select ct).FirstOrDefault

                        Dim rslt As String = SetupCard(benefitFamily, _currentIncomeFamily.ID, sCardNo)
                        Dim elegibilityCheck As Boolean = True
                        Dim errMsg As Object = GetHostErrorMessage(rslt, elegibilityCheck)

                        ' A timeout is not rolled back: it skips the send stamping below but still
                        ' reaches the PIN step and the final save.
                        If Not IsValidHostResponse(rslt) AndAlso Not IsTimeout(rslt) Then
                            If Not (cardSetupTrans Is Nothing) Then
                                ' Clearing IncF_ID detaches the card, and moving the transaction
                                ' to the deleted list lets the save request remove it.
                                activeCard.IncF_ID = Nothing
                                activeCard.cEBTCardTransactionList.Remove(cardSetupTrans)
                                activeCard.cEBTCardTransactionDeletedList.Add(cardSetupTrans)

                            End If
                            RaiseEvent SaveFamilyRequest(Me, New EventArgs)
                            MessageBox.Show(errMsg, "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                            UnLockMouse()
                            ' Leaving here skips the closing DisplayStatus, so the "Creating EBA"
                            ' status text remains.
                            Exit Sub
                        End If

                        If IsValidHostResponse(rslt) Then
                            ' The send file name and time are stamped only in Online delivery mode
                            ' and only for the XEROX or CDP emulator; other emulators leave them
                            ' unset.
                            If (EBTDeliveryMode.IsEqual("Online")) Then 'SA-101

                                If (_emulatorSubDir = "XEROX") Then
                                    cardSetupTrans.SendFileNm = "Xerox"
                                    cardSetupTrans.SendDt = DateTimeOffset.Now
                                ElseIf (_emulatorSubDir = "CDP") Then
                                    cardSetupTrans.SendFileNm = "CDP"
                                    cardSetupTrans.SendDt = DateTimeOffset.Now
                                End If
                            End If
                        End If

                        ' The host message is shown whenever it has text, even after an accepted
                        ' setup.
                        If Not String.IsNullOrWhiteSpace(errMsg) Then
                            MessageBox.Show(errMsg, "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If

                        If (_emulatorSubDir = "CDP") Then
                            If (_canChangePIN) Then
                                ' The PIN loop ends on a valid response (message 10105) or on any
                                ' code other than "1604" (message 10140). "1604" shows message
                                ' 10141 with Retry/Cancel, and Retry calls CreatePIN again.
                                Do While True
                                    rslt = CreatePIN(sCardNo, False)
                                    If Not rslt Is Nothing Then 'they want to change pin
                                        If (IsValidHostResponse(rslt)) Then
                                            Dim serRef As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)
                                            Dim bcErrMsg As cErrorMessage = serRef.GetErrorMessage(10105)
                                            MessageBox.Show(bcErrMsg.PublicErrorCd.ToString + " " + bcErrMsg.PublicErrorDc, "Setup New PIN", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                            Exit Do
                                        ElseIf (rslt = "1604") Then
                                            Dim serRef As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)
                                            Dim bcErrMsg As cErrorMessage = serRef.GetErrorMessage(10141)
                                            ' The ErrorMessage property fills the message's
                                            ' placeholder.
                                            bcErrMsg.PublicErrorDc = String.Format(bcErrMsg.PublicErrorDc, ErrorMessage)
                                            If MessageBox.Show(bcErrMsg.PublicErrorCd.ToString + " " + bcErrMsg.PublicErrorDc, "Setup New PIN", MessageBoxButtons.RetryCancel, MessageBoxIcon.Error) = Windows.Forms.DialogResult.Cancel Then
                                                Exit Do
                                            End If
                                        Else
                                            Dim serRef As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)
                                            Dim bcErrMsg As cErrorMessage = serRef.GetErrorMessage(10140)
                                            bcErrMsg.PublicErrorDc = String.Format(bcErrMsg.PublicErrorDc, ErrorMessage)
                                            MessageBox.Show(bcErrMsg.PublicErrorCd.ToString + " " + bcErrMsg.PublicErrorDc, "Setup New PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                            Exit Do
                                        End If
                                    End If
                                Loop
                            End If
                        End If


                        ' This runs after an accepted setup or a timeout, so either outcome is
                        ' persisted together with any send stamp.
                        RaiseEvent SaveFamilyRequest(Me, New EventArgs)
                    Else
                        DisplayStatus("Local agency and clinic check failed")
                        ' A failed local agency check stops before any transaction is created.
                        Dim WICErrMsg As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10106)
                        MessageBox.Show(WICErrMsg.PublicErrorCd.ToString + " " + WICErrMsg.PublicErrorDc, "Card Setup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If

                Else
                    DisplayStatus("Invalid PAN")
                    ' The message shows the configured BIN, the configured type and SystemName so
                    ' the user can compare them with the card.
                    MessageBox.Show("Card has an invalid BIN or Type, Valid BIN - " + ValidPANBIN + ", Valid Type - " + ValidPANType + " for the system " + SystemName, "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        End If

        DisplayStatus("Ready")
        UnLockMouse()

    End Sub


    ''' <summary>
    ''' Handles Online EBT Card Hot Card
    ''' </summary>
    <EventSubscription("HotCardOnline", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnHotCardOnline(ByVal sender As Object, ByVal e As EventArgs(Of Boolean, String, DateTimeOffset, cIncomeFamily))

        LockMouse()

        ' The reason and effective date go both to the host request and to the local HotCard step.
        Dim hotCardReason As String = e.Second
        Dim hotCardEffectiveDate As DateTimeOffset = e.Third
        _currentIncomeFamily = e.Fourth

        Dim cardNr As Decimal? = Nothing

        ' The active card number takes precedence; a family whose card is already hot is
        ' deactivated by its hot card number.
        If Not _currentIncomeFamily.ActiveCardNr Is Nothing Then
            cardNr = _currentIncomeFamily.ActiveCardNr
        ElseIf Not _currentIncomeFamily.HotCardNr Is Nothing Then
            cardNr = _currentIncomeFamily.HotCardNr
        End If

        Dim rslt As String = DeactivateCard(_clinicServicesDataService.BenefitFamily, _currentIncomeFamily.EconomicUnitNr.ToString, _currentIncomeFamily.ID, CStr(cardNr.Value), hotCardReason)
        Dim elegibilityCheck As Boolean = True
        ' elegibilityCheck starts True and is passed to GetHostErrorMessage with the result before
        ' the bypass test reads it.
        Dim errMsg As String = GetHostErrorMessage(rslt, elegibilityCheck)

        ' An invalid response stops the handler unless it is a timeout with elegibilityCheck still
        ' True; in that case the local hot-card step still runs.
        If Not IsValidHostResponse(rslt) Then
            'Bypass when HOT is returned or TIMEOUT occurs
            If Not IsTimeout(rslt) OrElse Not elegibilityCheck Then
                'Bypass only when user ID is disabled
                MessageBox.Show(errMsg, "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                UnLockMouse()
                DisplayStatus("Ready")
                Exit Sub
            End If
        End If

        ' HotCard is told whether the host timed out, and the family is saved only when HotCard
        ' returns True.
        If HotCard(False, hotCardReason, hotCardEffectiveDate, IsTimeout(rslt)) Then

            RaiseEvent SaveFamilyRequest(Me, New EventArgs)

        End If

        UnLockMouse()
    End Sub

#End Region

End Class
