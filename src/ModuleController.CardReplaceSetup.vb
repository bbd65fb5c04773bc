' Handles the "CardReplaceSetup" broker event, which replaces a family's EBT card either by
' carrying benefits over from the old card or by issuing a new card and leaving the benefits to be
' transferred later. After the card reader is confirmed ready, the operator chooses a path. On
' Yes, the old card's PAN is read and matched to the family's card number. Its unexpired benefits
' are then copied, and the new card is authenticated, set up and loaded, with the old card
' hot-carded. On No, the stored card number is used, and a transfer availability window is
' computed instead. Both paths record the replacement, then raise CollectSignature followed by
' SaveFamilyRequest, working on the shared _currentIncomeFamily, _familyClinic and _edis fields.
Imports System.Windows.Forms
Imports TALMEBEX.EDISController.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface
Imports EDISDataDefinitions


Partial Public Class ModuleController
    Inherits WorkItemController

#Region " Fields "

    ''' <summary>
    ''' The event broker runs this handler on the user-interface thread, which the many MessageBox
    ''' calls and status updates below depend on.
    ''' </summary>
    <EventSubscription("CardReplaceSetup", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnCardReplaceSetup(ByVal sender As Object, ByVal e As EventArgs(Of cIncomeFamily, cFamilyClinic, Integer, Integer))

        ' Once the reader has been found ready, the result is kept in _readerVerified, so later
        ' replacements skip the readiness check. If the reader is not ready, nothing happens at
        ' all, not even the mouse lock.
        If Not _readerVerified Then
            _readerVerified = CardReaderIsReady()
        End If

        If _readerVerified Then
            Try
                ' Paired with UnLockMouse in the outer Finally, so the mouse is released on every
                ' exit path once it has been locked here.
                LockMouse()

                DisplayStatus("Replace Setup transaction in progress ...")

                ' The event arguments carry the family first, the clinic second and the hot-card
                ' reason code fourth. The family and clinic are stored in fields that the helper
                ' methods below share.
                _currentIncomeFamily = e.First
                _familyClinic = e.Second
                Dim hotCardReasonCd As Integer = e.Fourth

                ' prevCardStillActive changes once the old card is hot-carded. hotAsActive keeps
                ' the original state, so the No path can still tell that an active card existed.
                Dim prevCardStillActive As Boolean = False
                Dim hotAsActive As Boolean = False
                Dim oldCardAvailable As DialogResult = Windows.Forms.DialogResult.No
                ' Stays at MinValue until a new card is about to be set. It is then stamped once
                ' and passed to HotCard as the transaction time.
                Dim tranDtTm As DateTimeOffset = DateTimeOffset.MinValue

                If _currentIncomeFamily.ActiveCardNr IsNot Nothing Then
                    prevCardStillActive = True
                    hotAsActive = True
                End If
                ' No is the default button, so pressing Enter takes the path that needs no old
                ' card.
                oldCardAvailable = MessageBox.Show("To avoid the " & WaitPeriod.ToString & " hour wait period, if the old card is available for reading, please insert it and click Yes.  If the old card is not available or cannot be read, please insert a new replacement card in the reader and click No.", "Replace Card", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                ' Lets pending window messages run, so the dialog is repainted away before the
                ' reader work starts.
                Application.DoEvents()

                Dim errorMessageProxy As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)

                If oldCardAvailable = Windows.Forms.DialogResult.Yes Then
                    ' The Yes path needs a card number to compare the read PAN against, either the
                    ' active one or the hot one.
                    If _currentIncomeFamily IsNot Nothing AndAlso (_currentIncomeFamily.ActiveCardNr IsNot Nothing OrElse _currentIncomeFamily.HotCardNr IsNot Nothing) Then
                        ' One timestamp is used for the whole carry-over, set one minute ahead
                        ' of now. Every copied benefit and the issuance record use it.
                        ' IssueDate is "yyyy/MM/dd", the form CheckForCurrentTRANPeriod
                        ' matches, and IssueTime is 24-hour "HHmm", so 2:05 PM becomes "1405".
                        Dim issueDtTm As DateTime = DateTime.Now.AddMinutes(1)

                        ' EDIS is created lazily. A blank string from InitializeEDIS means
                        ' success, and only then is _edis assigned. If it stays Nothing, the
                        ' branch below shows message 4844.
                        If _edis Is Nothing Then
                            If String.IsNullOrWhiteSpace(_edisService.InitializeEDIS()) Then
                                _edis = _edisService.EDIS
                            End If
                            SetCardReaderText()
                        End If

                        If _edis IsNot Nothing Then
                            DisplayMessage("Insert_Card")
                            Dim cardPan As String = _edisService.ReadPAN(LanguageCd, ValidPANBIN, ValidPANType)
                            Dim activeCardText As String = String.Empty
                            Dim hotCardText As String = String.Empty
                            ' Only one of the two texts is ever filled. The hot card number is
                            ' used only when there is no active card, so a family with both is
                            ' matched on the active number alone.
                            If _currentIncomeFamily.ActiveCardNr IsNot Nothing Then
                                activeCardText = _currentIncomeFamily.ActiveCardNr.Value.ToString
                            Else
                                If _currentIncomeFamily.HotCardNr IsNot Nothing Then
                                    hotCardText = _currentIncomeFamily.HotCardNr.Value.ToString
                                End If
                            End If

                            ' And binds tighter than OrElse, so this reads as: a PAN was read
                            ' and equals the active card number, or there is no active card
                            ' and the trimmed PAN equals the hot card number. Only the hot-card
                            ' comparison trims the PAN.
                            If cardPan.Length > 0 AndAlso (cardPan = activeCardText OrElse activeCardText = String.Empty And cardPan.Trim() = hotCardText) Then
                                ' The raw card list is kept apart from the filtered copy. Later
                                ' checks on cardBenefits decide whether anything is written or
                                ' printed at all.
                                Dim cardBenefits As List(Of BenefitsData) = _edis.ReadBenefits()
                                Dim newBenefits As List(Of BenefitsData) = New List(Of BenefitsData)

                                ' A blank LastErrorMessage after ReadBenefits counts as a good
                                ' read. Otherwise the Else branch shows message 10108 with
                                ' ErrorMessage appended.
                                If String.IsNullOrWhiteSpace(_edis.CardResult.LastErrorMessage) Then
                                    If cardBenefits IsNot Nothing AndAlso cardBenefits.Count > 0 Then
                                        ' A benefit counts as active when its EndDate is present
                                        ' and falls today or later, so one that ended yesterday is
                                        ' dropped. A blank EndDate also drops it. An EndDate that
                                        ' cannot be parsed throws, and the general Catch reports
                                        ' it.
                                        Dim activeBenefits As IEnumerable(Of BenefitsData) = cardBenefits.Where(Function(benefits) Not String.IsNullOrWhiteSpace(benefits.EndDate) AndAlso Convert.ToDateTime(benefits.EndDate).Date >= Today.Date)
                                        If activeBenefits IsNot Nothing AndAlso activeBenefits.Count() > 0 Then
                                            For Each benefit As BenefitsData In activeBenefits
                                                ' Each copy gets fresh item lists and the shared
                                                ' issue date and time. Start date, end date and
                                                ' issuing site are carried over unchanged.
                                                Dim copiedBenefit As BenefitsData = New BenefitsData()
                                                copiedBenefit.ItemCode = New List(Of String)
                                                copiedBenefit.AvailableUnits = New List(Of String)
                                                copiedBenefit.StartDate = benefit.StartDate
                                                copiedBenefit.EndDate = benefit.EndDate
                                                copiedBenefit.IssuingSiteID = benefit.IssuingSiteID
                                                copiedBenefit.IssueDate = issueDtTm.ToString("yyyy/MM/dd")
                                                copiedBenefit.IssueTime = issueDtTm.ToString("HHmm")
                                                ' Blank item codes are skipped together with their
                                                ' units, so ItemCode and AvailableUnits stay
                                                ' parallel. For example, codes {"A","","B"} with
                                                ' units {"2","0","5"} become {"A","B"} and
                                                ' {"2","5"}. AvailableUnits must hold at least as
                                                ' many entries as ItemCode.
                                                For index As Integer = 0 To benefit.ItemCode.Count - 1
                                                    If Not String.IsNullOrWhiteSpace(benefit.ItemCode(index)) Then
                                                        copiedBenefit.ItemCode.Add(benefit.ItemCode(index))
                                                        copiedBenefit.AvailableUnits.Add(benefit.AvailableUnits(index))
                                                    End If
                                                Next
                                                newBenefits.Add(copiedBenefit)
                                            Next
                                        End If
                                    End If

                                    ' newBenefits is never Nothing here. A count of zero only
                                    ' warns the operator, and the replacement still goes on with
                                    ' no benefits to carry.
                                    If newBenefits Is Nothing OrElse newBenefits.Count = 0 Then
                                        Dim noBenefitsMsg As cErrorMessage
                                        noBenefitsMsg = errorMessageProxy.GetErrorMessage(10108)
                                        MessageBox.Show(noBenefitsMsg.PublicErrorCd.ToString & " " & noBenefitsMsg.PublicErrorDc & " Replacement will continue.", "Read Card Benefits", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    End If

                                    MessageBox.Show("Please remove the old card and insert the new card. Press OK and you will be prompted to enter a PIN.", "New Card", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    Application.DoEvents()

                                    ' The old card is swapped for the new one between the prompt
                                    ' and this call. A blank result means the new card passed
                                    ' authentication, after the PIN entry announced in the prompt.
                                    If String.IsNullOrWhiteSpace(_edis.AuthenticateCard()) Then
                                        tranDtTm = DateTimeOffset.Now
                                        ' SetNewCard receives the PAN read from the old card. The
                                        ' following steps run only if it reports success.
                                        If SetNewCard(cardPan) Then
                                            DisplayStatus("Hot card the active card ...")
                                            Dim hotCardSucc As Boolean = True
                                            Dim benefitsWritten As Boolean = False

                                            ' Only a family that had an active card is hot-carded.
                                            ' On success prevCardStillActive becomes False, and
                                            ' ReplaceCardTrans is told so below.
                                            If prevCardStillActive Then
                                                hotCardSucc = HotCard(True, CStr(hotCardReasonCd), tranDtTm, False)
                                                prevCardStillActive = Not hotCardSucc
                                            End If

                                            If hotCardSucc Then
                                                ' The test uses the raw list read from the old card.
                                                ' A card whose benefits have all expired still has
                                                ' WriteBenefits called, with the empty filtered
                                                ' list.
                                                If cardBenefits IsNot Nothing AndAlso cardBenefits.Count > 0 Then
                                                    DisplayMessage("Write_Data")
                                                    If String.IsNullOrWhiteSpace(_edis.WriteBenefits(newBenefits)) Then
                                                        benefitsWritten = True
                                                    Else
                                                        Dim writeMsg As cErrorMessage
                                                        writeMsg = errorMessageProxy.GetErrorMessage(10106)
                                                        MessageBox.Show(writeMsg.PublicErrorCd.ToString & " " & writeMsg.PublicErrorDc & ": " & ErrorMessage, "Setup Card", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                    End If
                                                Else
                                                    ' Nothing needed writing, so the replacement counts
                                                    ' as loaded and goes on to record the transaction.
                                                    benefitsWritten = True
                                                End If

                                                If benefitsWritten Then
                                                    ' ReplaceCardTrans runs only after benefits are on
                                                    ' the new card. It takes ActiveCardNr as it stands
                                                    ' after SetNewCard and HotCard.
                                                    ReplaceCardTrans("REPL", _currentIncomeFamily.ActiveCardNr, False, prevCardStillActive, CStr(hotCardReasonCd), False)

                                                    If cardBenefits IsNot Nothing AndAlso cardBenefits.Count > 0 Then
                                                        For Each benefit As BenefitsData In newBenefits
                                                            ' Zero-unit items were already written to the card.
                                                            ' They are only pruned here from the printed receipt
                                                            ' and the issuance record.
                                                            Dim emptyIndexes As List(Of Integer) = New List(Of Integer)
                                                            For index As Integer = 0 To benefit.AvailableUnits.Count - 1
                                                                ' An index is marked only when both code and units
                                                                ' are non-blank and the units parse to zero. A
                                                                ' non-numeric unit value throws from Integer.Parse.
                                                                If Not (String.IsNullOrWhiteSpace(benefit.AvailableUnits(index)) Or String.IsNullOrWhiteSpace(benefit.ItemCode(index))) AndAlso Integer.Parse(benefit.AvailableUnits(index)) = 0 Then
                                                                    emptyIndexes.Add(index)
                                                                End If
                                                            Next
                                                            If emptyIndexes.Count > 0 Then
                                                                ' Removing from the highest index down keeps the
                                                                ' earlier indexes valid. For example, with zeros at
                                                                ' 1 and 3, index 3 goes first, then 1, and the
                                                                ' parallel lists stay aligned.
                                                                emptyIndexes.Sort()
                                                                emptyIndexes.Reverse()
                                                                For Each emptyIndex As Integer In emptyIndexes
                                                                    benefit.AvailableUnits.RemoveAt(emptyIndex)
                                                                    benefit.ItemCode.RemoveAt(emptyIndex)
                                                                Next
                                                            End If
                                                        Next
                                                        ' The receipt and the issuance record share the
                                                        ' issueDtTm stamped on every copied benefit, so the
                                                        ' three agree.
                                                        PrintSmartCardBenefits("", newBenefits, Nothing)
                                                        CreateEBTIssuanceRecord(issueDtTm, newBenefits, EBTCardItem)
                                                    End If

                                                    ' Benefits went straight onto the new card, so no
                                                    ' later transfer is pending. All three forms of each
                                                    ' transfer date (value, as-saved, date part) are
                                                    ' cleared together.
                                                    CurrentIncomeFamily.TransferAvailDtTm = Nothing
                                                    CurrentIncomeFamily.TransferAvailDtTmAsSaved = Nothing
                                                    CurrentIncomeFamily.TransferAvailDtTmDate = Nothing
                                                    CurrentIncomeFamily.TransferFirstUseDt = Nothing
                                                    CurrentIncomeFamily.TransferFirstUseDtAsSaved = Nothing
                                                    CurrentIncomeFamily.TransferFirstUseDtDate = Nothing
                                                    CurrentIncomeFamily.TransferLastUseDt = Nothing
                                                    CurrentIncomeFamily.TransferLastUseDtAsSaved = Nothing
                                                    CurrentIncomeFamily.TransferLastUseDtDate = Nothing

                                                    DisplayMessage("Oper_Suc_Ready ")
                                                    ' The signature is collected before the family save
                                                    ' is requested. The No path raises the two events in
                                                    ' the same order.
                                                    RaiseEvent CollectSignature(Me, New EventArgs)
                                                    RaiseEvent SaveFamilyRequest(Me, New System.EventArgs())

                                                    Dim replaceMsg As cErrorMessage
                                                    replaceMsg = errorMessageProxy.GetErrorMessage(10105)
                                                    MessageBox.Show(replaceMsg.PublicErrorCd.ToString & " " & replaceMsg.PublicErrorDc, "Initiate Replacement Card", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    Dim readMsg As cErrorMessage
                                    readMsg = errorMessageProxy.GetErrorMessage(10108)
                                    readMsg.PublicErrorDc &= ErrorMessage
                                    MessageBox.Show(readMsg.PublicErrorCd.ToString & " " & readMsg.PublicErrorDc, "Benefit Inquiry", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                End If
                            Else
                                ' Select Case True takes the first case that is true. With no
                                ' active card, any mismatch or blank PAN is reported as not
                                ' active. With an active card, a read but different PAN gives
                                ' 10111, and an empty PAN gives 10104 with the service's error.
                                Select Case True
                                    Case activeCardText.Length = 0
                                        MessageBox.Show("Card is not an active card for this family", "Replace Setup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    Case cardPan.Length > 0
                                        Dim wrongCardMsg As cErrorMessage
                                        wrongCardMsg = errorMessageProxy.GetErrorMessage(10111)
                                        MessageBox.Show(wrongCardMsg.PublicErrorCd.ToString & " " & wrongCardMsg.PublicErrorDc, "Replace Setup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    Case Else
                                        Dim readPanMsg As cErrorMessage
                                        readPanMsg = errorMessageProxy.GetErrorMessage(10104)
                                        MessageBox.Show(readPanMsg.PublicErrorCd.ToString & " " & readPanMsg.PublicErrorDc & " " & _edisService.ErrorMessage, "Replace Setup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Select
                            End If
                        Else
                            Dim initMsg As cErrorMessage
                            initMsg = errorMessageProxy.GetErrorMessage(4844)
                            initMsg.PublicErrorDc &= ErrorMessage
                            MessageBox.Show(initMsg.PublicErrorCd.ToString & " " & initMsg.PublicErrorDc, "Replace Setup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            DisplayMessage("Default")
                        End If
                    Else
                        If _currentIncomeFamily.HotCardNr IsNot Nothing Then
                            Dim statusText As String = "Not an active or current hot card"
                            DisplayStatus(statusText)
                            MessageBox.Show(statusText, "Setup Card", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Else
                            ' Reached when the family has neither an active nor a hot card number,
                            ' so a replacement has nothing to replace.
                            Dim statusText As String = "No card is issued, Please use Initial Setup"
                            DisplayStatus(statusText)
                            MessageBox.Show(statusText, "Setup Card", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    End If

                ElseIf oldCardAvailable = Windows.Forms.DialogResult.No Then
                    Try

                        ' The stored active card number is preferred, then the hot one. With
                        ' neither, an empty string is passed to SetNewCard.
                        Dim cardNr As String = String.Empty
                        If _currentIncomeFamily.ActiveCardNr IsNot Nothing Then
                            cardNr = _currentIncomeFamily.ActiveCardNr.Value.ToString
                        Else
                            If _currentIncomeFamily.HotCardNr IsNot Nothing Then
                                cardNr = _currentIncomeFamily.HotCardNr.Value.ToString
                            End If

                        End If
                        ' Stamped just before SetNewCard, so HotCard records the time of this
                        ' replacement.
                        tranDtTm = DateTimeOffset.Now

                        Dim newCardSetSucc As Boolean = SetNewCard(cardNr)
                        If newCardSetSucc Then
                            Dim cardCyleSucc As Boolean = True

                            If prevCardStillActive Then
                                cardCyleSucc = HotCard(True, hotCardReasonCd, tranDtTm, False)
                                prevCardStillActive = Not cardCyleSucc
                            End If

                            If cardCyleSucc Then
                                ReplaceCardTrans("REPL", _currentIncomeFamily.ActiveCardNr, False, prevCardStillActive, hotCardReasonCd.ToString, False)
                                ' hotAsActive is tested rather than prevCardStillActive, because
                                ' the hot-card step above may already have cleared that flag.
                                If hotAsActive Then
                                    ' CDate(Nothing) is the default Date of 1/1/0001. A transfer
                                    ' date that is missing or still at that default is computed
                                    ' fresh, and one that is already set is kept.
                                    If _currentIncomeFamily.TransferAvailDtTm Is Nothing OrElse _currentIncomeFamily.TransferAvailDtTm = CDate(Nothing) Then
                                        Dim tempTransferAvailDt As DateTimeOffset = CalculateTransferAvailDate(DateTimeOffset.Now())
                                        ' A result at the default date clears all transfer fields.
                                        ' A real date earlier than today leaves the fields
                                        ' untouched.
                                        If tempTransferAvailDt > CDate(Nothing) Then
                                            If tempTransferAvailDt.Date >= DateTime.Now.Date Then

                                                ' The use window opens on PeriodStartDay of the
                                                ' availability month and runs one calendar month
                                                ' less a day. For example, a start day of 15 in a
                                                ' 31-day month gives the 15th to the 14th of the
                                                ' next month. A start day past that month's length
                                                ' throws, and the inner Catch handles it.
                                                Dim _firstUseDt As Date = New Date(tempTransferAvailDt.Year, tempTransferAvailDt.Month, PeriodStartDay)
                                                Dim _lastUseDt As DateTime = _firstUseDt.AddDays(DateTime.DaysInMonth(_firstUseDt.Year, _firstUseDt.Month) - 1)

                                                ' Each transfer date is written in its three forms
                                                ' at once, matching the fields cleared on the Yes
                                                ' path.
                                                CurrentIncomeFamily.TransferAvailDtTm = tempTransferAvailDt
                                                CurrentIncomeFamily.TransferAvailDtTmAsSaved = tempTransferAvailDt
                                                CurrentIncomeFamily.TransferAvailDtTmDate = tempTransferAvailDt.Date
                                                CurrentIncomeFamily.TransferFirstUseDt = _firstUseDt
                                                CurrentIncomeFamily.TransferFirstUseDtAsSaved = _firstUseDt
                                                CurrentIncomeFamily.TransferFirstUseDtDate = _firstUseDt.Date
                                                CurrentIncomeFamily.TransferLastUseDt = _lastUseDt
                                                CurrentIncomeFamily.TransferLastUseDtAsSaved = _lastUseDt
                                                CurrentIncomeFamily.TransferLastUseDtDate = _lastUseDt.Date
                                            End If
                                        Else
                                            CurrentIncomeFamily.TransferAvailDtTm = Nothing
                                            CurrentIncomeFamily.TransferAvailDtTmAsSaved = Nothing
                                            CurrentIncomeFamily.TransferAvailDtTmDate = Nothing
                                            CurrentIncomeFamily.TransferFirstUseDt = Nothing
                                            CurrentIncomeFamily.TransferFirstUseDtAsSaved = Nothing
                                            CurrentIncomeFamily.TransferFirstUseDtDate = Nothing
                                            CurrentIncomeFamily.TransferLastUseDt = Nothing
                                            CurrentIncomeFamily.TransferLastUseDtAsSaved = Nothing
                                            CurrentIncomeFamily.TransferLastUseDtDate = Nothing
                                        End If

                                    End If

                                End If

                                DisplayStatus("Signature Capture...")
                                RaiseEvent CollectSignature(Me, New EventArgs)
                                RaiseEvent SaveFamilyRequest(Me, New System.EventArgs())

                                Dim message As cErrorMessage
                                message = errorMessageProxy.GetErrorMessage(10105)
                                ' Unlike the Yes path, this path asks for a manual transfer,
                                ' because no benefits were moved onto the new card.
                                MessageBox.Show(message.PublicErrorCd.ToString & " " & message.PublicErrorDc & " Please go to the Food Benefits panel and Transfer any available benefits.", "Initiate Replacement Card", MessageBoxButtons.OK, MessageBoxIcon.Information)

                            End If ' End If cardCyleSucc Then
                        End If ' End If SetNewCard(cardNr)

                    Catch ex As Exception
                        ' When error occured, let's show error message here:
                        Dim msg As cErrorMessage
                        msg = errorMessageProxy.GetErrorMessage(10120)
                        Dim varList As List(Of String) = New List(Of String)
                        varList.Add(ex.Message)
                        ' The explanation of the error in a non-technical way for the common user 
                        varList.Add(ErrorMessage)

                        ' Message 10120 is a format template. Its first placeholder gets the
                        ' exception text and its second gets ErrorMessage.
                        msg.PublicErrorDc = String.Format(msg.PublicErrorDc, varList.ToArray())
                        MessageBox.Show(msg.PublicErrorCd.ToString & " " & msg.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    Finally
                        DisplayStatus("Ready") ' This should be the end of the replace-card function. It will show the state to "Ready" no matter what.
                    End Try

                End If 'If (oldCardAvailable)

            Catch exp As EDISDataDefinitions.FoodStructureException
                Dim msg As cErrorMessage
                msg = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10135)
                Dim varList As List(Of String) = New List(Of String)
                ' A blank exception message is replaced with _defaultErrorMsg, so the template's
                ' single placeholder always receives text.
                If String.IsNullOrWhiteSpace(exp.Message) Then
                    varList.Add(_defaultErrorMsg)

                Else
                    varList.Add(exp.Message)
                End If

                msg.PublicErrorDc = String.Format(msg.PublicErrorDc, varList.ToArray())

                MessageBox.Show(msg.PublicErrorCd.ToString & " " & msg.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch exp As Exception

                ' Only errors outside the No path's own Try reach here. That covers setup, the Yes
                ' path and the dialog itself.
                DisplayStatus("Card data update failed")

                ' When error occured, let's show error message here:
                Dim msg As cErrorMessage
                msg = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10120)
                Dim varList As List(Of String) = New List(Of String)
                varList.Add(exp.Message)
                ' The explanation of the error in a non-technical way for the common user 
                varList.Add(ErrorMessage)

                msg.PublicErrorDc = String.Format(msg.PublicErrorDc, varList.ToArray())

                MessageBox.Show(msg.PublicErrorCd.ToString & " " & msg.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Finally
                ' Always runs after the reader was verified. It releases the mouse locked at the
                ' start and puts the reader display back to its default message.
                UnLockMouse()
                DisplayMessage("Default")
            End Try
        End If

    End Sub


#End Region
End Class
