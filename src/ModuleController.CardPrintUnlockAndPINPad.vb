' Runs the card reader and PIN pad operations raised as UI events: printing benefits from a smart
' card, a reader terminal check, card unlock, online PIN unlock and change, and a cardholder
' lookup. The reader handlers share one pattern. They check the reader through the cached
' _readerVerified flag, lock the mouse, and create the _edis connection from _edisService if it
' does not exist yet. They then read the PAN, look it up with SearchForPAN, refuse hot cards, and
' unlock the mouse and reset the display in Finally. The online PIN paths take the PAN from
' GetOnlinePAN and send PIN pad data to the host through PinPadOps. Every result is shown as a
' catalogued message fetched by number from IErrorMessageService.
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.EDISController.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.EBTHostController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports EDISDataDefinitions

Partial Public Class ModuleController
    Inherits WorkItemController

    ''' <summary>
    ''' Reads the card's PAN and its card state, then prints the benefits stored on the card. Each
    ''' outcome, success or any failure branch, ends in a message box titled "Print Benefits" or
    ''' "Read Card Number".
    ''' </summary>
    <EventSubscription("CardPrintBenefits", Thread:=ThreadOption.UserInterface)>
    Public Sub OnCardPrintBenefits(ByVal sender As Object, ByVal e As System.EventArgs)
        'make sure card reader is online
        If Not _readerVerified Then
            ' Once the reader is verified the flag stays true, so CardReaderIsReady is not called
            ' again on later events. While it is false, every event checks the reader again, and
            ' nothing happens if the reader is still not ready.
            _readerVerified = CardReaderIsReady()
        End If

        'process food instrument only if reader is online
        If _readerVerified Then
            Try
                ' The mouse stays locked for the whole operation. The Finally block unlocks it on
                ' every path, including the early Return after a hot card and any exception.
                LockMouse()
                CheckForEDISReset()
                Dim errorService = WorkItem.Services.Get(Of IErrorMessageService)(True)
                ' _edis is created once and reused by later handlers. InitializeEDIS returning a
                ' blank string counts as success. Any other text leaves _edis Nothing, which leads
                ' to the error 10106 branch below.
                If _edis Is Nothing Then
                    If String.IsNullOrWhiteSpace(_edisService.InitializeEDIS) Then
                        'This needs to be added so that we return the peer edis connection to the service
                        _edis = _edisService.EDIS
                    End If
                    SetCardReaderText()
                End If
                If _edis IsNot Nothing Then

                    DisplayMessage("Insert_Card")
                    ' The read is limited to the configured ValidPANBIN and ValidPANType. An empty
                    ' result means no usable PAN was read.
                    Dim strPAN As String = _edisService.ReadPAN("ENGL", ValidPANBIN, ValidPANType)

                    Dim decPAN As Decimal = 0
                    ' The PAN must be non-empty and parse as a Decimal. For example, a read
                    ' returning "" skips the lookup and goes to the invalid BIN/type or read-error
                    ' branch.
                    If strPAN.Length > 0 AndAlso Decimal.TryParse(strPAN, decPAN) Then
                        ' The income family flag passed to SearchForPAN is simply the negation of
                        ' IsSameEU for this PAN.
                        Dim isIncomeFam As Boolean = (Not IsSameEU(strPAN))
                        'do a search for the PAN so both PAN and 
                        Dim panData = SearchForPAN(CDec(strPAN), isIncomeFam)

                        ' A hot card is rejected before any data is read from the card. The Return
                        ' still runs the Finally block, so the mouse is unlocked and the display
                        ' reset.
                        If CheckForInactiveHotCard(panData.EBTCard) Then          ' Jira-EDIS-979
                            ShowHotCardMessage("Print Receipt")
                            Return
                        End If

                        DisplayMessage("Read_Data")
                        Dim edisCardState = _edis.ReadCardState()

                        ' Benefits are read only when the card state was read and its
                        ' StatusChangeReason is neither "1" nor "12". Any other case shows error
                        ' 4844 with the current ErrorMessage appended.
                        If edisCardState IsNot Nothing AndAlso edisCardState.StatusChangeReason <> "1" AndAlso edisCardState.StatusChangeReason <> "12" Then
                            Dim edisBenefits = _edis.ReadBenefits()

                            If edisBenefits IsNot Nothing AndAlso edisBenefits.Count > 0 Then
                                ' PrintSmartCardBenefits signals success with a blank result. Any
                                ' text it returns is treated as a print failure and shown as error
                                ' 10104.
                                If String.IsNullOrWhiteSpace(CStr(PrintSmartCardBenefits(strPAN, edisBenefits, Nothing))) Then
                                    DisplayMessage("Oper_Suc_Ready ")

                                    Dim errMsg = errorService.GetErrorMessage(10105)
                                    MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "Print Benefits", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Else
                                    Dim errMsg = errorService.GetErrorMessage(10104)
                                    ' On each failure path the catalogued description is extended
                                    ' with the module's ErrorMessage text before it is shown.
                                    errMsg.PublicErrorDc += ErrorMessage
                                    MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "Print Benefits", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If
                            Else
                                Dim errMsg = errorService.GetErrorMessage(10108)
                                errMsg.PublicErrorDc += ErrorMessage
                                MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "Print Benefits", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            End If
                        Else
                            Dim errMsg = errorService.GetErrorMessage(4844)
                            errMsg.PublicErrorDc += ErrorMessage
                            MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "Print Benefits", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Else
                        ' This separates a card rejected for its BIN or type from other read
                        ' failures. Only the rejected-card case names the expected BIN, type and
                        ' system.
                        If _edisService.InvalidCardForSystem Then
                            MessageBox.Show($"Card has invalid BIN or Type, Valid BIN - {ValidPANBIN}, Valid Type - {ValidPANType} for the system {SystemName}", "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Else
                            Dim errMsg = errorService.GetErrorMessage(10104)
                            errMsg.PublicErrorDc += ErrorMessage
                            MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    End If
                Else
                    Dim errMsg = errorService.GetErrorMessage(10106)
                    errMsg.PublicErrorDc += ErrorMessage
                    MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "Print Benefits", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    DisplayMessage("Default")
                End If
            Catch ex As FoodStructureException
                ' FoodStructureException is caught before the general handler so it gets message
                ' 10135. Its template is filled with one argument: the exception text, or
                ' _defaultErrorMsg when that text is blank.
                Dim errMsg As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10135)
                Dim strMsg As New List(Of String)
                If String.IsNullOrWhiteSpace(ex.Message) Then
                    strMsg.Add(_defaultErrorMsg)
                Else
                    strMsg.Add(ex.Message)
                End If
                errMsg.PublicErrorDc = String.Format(errMsg.PublicErrorDc, strMsg.ToArray)
                MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex As Exception
                ' Other exceptions fill message 10120 with two format arguments, the exception
                ' text and ErrorMessage. The _edisService error text is also appended to the shown
                ' message.
                Dim errMsg As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10120)
                Dim strMsg As New List(Of String)
                strMsg.Add(ex.Message)
                strMsg.Add(ErrorMessage)
                errMsg.PublicErrorDc = String.Format(errMsg.PublicErrorDc, strMsg.ToArray)
                MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc} {_edisService.ErrorMessage}", "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                UnLockMouse()
                DisplayMessage("Default")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Asks _edisService whether the terminal works. It uses the same reader gate and mouse locking
    ''' as the other handlers, but it needs no _edis connection and reads no card.
    ''' </summary>
    <EventSubscription("CardTerminalCheck", Thread:=ThreadOption.UserInterface)>
    Public Sub OnCardTerminalCheck(ByVal sender As Object, ByVal e As System.EventArgs)
        'make sure card reader is online
        If Not _readerVerified Then
            _readerVerified = CardReaderIsReady()
        End If

        'process terminal check only if reader is online
        If _readerVerified Then
            Try
                LockMouse()
                DisplayStatus("Checking that card reader is operational")
                CheckForEDISReset()
                Dim errorService = WorkItem.Services.Get(Of IErrorMessageService)(True)
                If _edisService.TerminalCheck Then
                    Dim errMsg = errorService.GetErrorMessage(10102)
                    MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "Terminal Check", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    Dim errMsg = errorService.GetErrorMessage(10103)
                    errMsg.PublicErrorDc += ErrorMessage
                    ' The failure message shows only the description with ErrorMessage appended,
                    ' without the public error code that the success message includes.
                    MessageBox.Show($"{errMsg.PublicErrorDc}", "Terminal Check", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If

            Catch ex As Exception
                DisplayStatus("Terminal Check failed")
                Dim errMsg As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10120)
                Dim strMsg As New List(Of String)
                strMsg.Add(ex.Message)
                strMsg.Add(ErrorMessage)
                errMsg.PublicErrorDc = String.Format(errMsg.PublicErrorDc, strMsg.ToArray)
                MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "Terminal Check Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                UnLockMouse()
                DisplayMessage("Default")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Unlocks the card's state on the reader. It reads the PAN, rejects hot cards, writes the card
    ''' state, then reads the demographics back so the unlock can be audited against the card's
    ''' FamilyID.
    ''' </summary>
    <EventSubscription("CardUnlock", Thread:=ThreadOption.UserInterface)>
    Public Sub OnCardUnlock(ByVal sender As Object, ByVal e As System.EventArgs)
        'make sure card reader is online
        If Not _readerVerified Then
            _readerVerified = CardReaderIsReady()
        End If
        'process card unlock only if reader is online
        If _readerVerified Then
            Try
                LockMouse()
                CheckForEDISReset()
                Dim errorService = WorkItem.Services.Get(Of IErrorMessageService)(True)
                ' Same lazy creation of _edis as in the print handler: a blank InitializeEDIS
                ' result means the connection can be taken from the service.
                If _edis Is Nothing Then
                    If String.IsNullOrWhiteSpace(_edisService.InitializeEDIS) Then
                        'This needs to be added so that we return the peer edis connection to the service
                        _edis = _edisService.EDIS
                    End If
                    SetCardReaderText()
                End If
                If _edis IsNot Nothing Then

                    'Read Card
                    DisplayMessage("Insert_Card")
                    Dim strPAN As String = _edisService.ReadPAN("ENGL", ValidPANBIN, ValidPANType)

                    Dim decPAN As Decimal = 0
                    ' A PAN that is empty or not numeric skips the unlock and goes to the invalid
                    ' BIN/type or read-error messages below.
                    If strPAN.Length > 0 AndAlso Decimal.TryParse(strPAN, decPAN) Then
                        Dim isIncomeFam As Boolean = (Not IsSameEU(strPAN))
                        'do a search for the PAN so both PAN and 
                        Dim panData = SearchForPAN(CDec(strPAN), isIncomeFam)

                        If CheckForInactiveHotCard(panData.EBTCard) Then          ' Jira-EDIS-006
                            ShowHotCardMessage("Unlock")
                            Return
                        End If

                        DisplayMessage("Read_Data")
                        ' The benefits are read before the card state is written, but the returned
                        ' value is not used.
                        _edis.ReadBenefits()

                        DisplayMessage("Write_Data")
                        ' UpdateCardState reports success with a blank string. Any text means the
                        ' write failed, and error 10106 is shown with the service's error text.
                        If String.IsNullOrWhiteSpace(_edis.UpdateCardState) Then
                            'read back demo state.
                            Dim edisDemo As EDISDataDefinitions.Demographics = Nothing
                            DisplayMessage("Read_Data")
                            ' The demographics are read back after the write. If they come back
                            ' Nothing, error 10106 is shown and no audit record is written, even
                            ' though UpdateCardState succeeded.
                            edisDemo = _edis.ReadDemographics
                            If edisDemo IsNot Nothing Then
                                ' The audit row uses the PAN read from the card and the FamilyID
                                ' from the card's demographics, with action "UNLK".
                                WriteAuditTransaction(strPAN, edisDemo.FamilyID, "UNLK")

                                DisplayMessage("Oper_Suc_Ready ")
                                Dim errMsg = errorService.GetErrorMessage(10105)
                                MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "Unlock Card", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Else
                                Dim errMsg = errorService.GetErrorMessage(10106)
                                MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc} {_edisService.ErrorMessage}", "Unlock Card", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End If

                        Else
                            Dim errMsg = errorService.GetErrorMessage(10106)
                            MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc} {_edisService.ErrorMessage}", "Unlock Card", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Else
                        If _edisService.InvalidCardForSystem Then
                            MessageBox.Show($"Card has invalid BIN or Type, Valid BIN - {ValidPANBIN}, Valid Type - {ValidPANType} for the system {SystemName}", "Reset PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Else
                            Dim errMsg = errorService.GetErrorMessage(10104)
                            ' This branch appends _edisService.ErrorMessage, while the matching
                            ' branch in the print handler appends the module's ErrorMessage.
                            errMsg.PublicErrorDc += _edisService.ErrorMessage
                            MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "Reset PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    End If
                Else
                    Dim errMsg = errorService.GetErrorMessage(10106)
                    errMsg.PublicErrorDc += ErrorMessage
                    MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "Reset PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    DisplayMessage("Default")
                End If
            Catch ex As FoodStructureException
                Dim errMsg As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10135)
                Dim strMsg As New List(Of String)
                If String.IsNullOrWhiteSpace(ex.Message) Then
                    strMsg.Add(_defaultErrorMsg)
                Else
                    strMsg.Add(ex.Message)
                End If
                errMsg.PublicErrorDc = String.Format(errMsg.PublicErrorDc, strMsg.ToArray)
                MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex As Exception
                Dim errMsg As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10120)
                Dim strMsg As New List(Of String)
                strMsg.Add(ex.Message)
                strMsg.Add(ErrorMessage)
                errMsg.PublicErrorDc = String.Format(errMsg.PublicErrorDc, strMsg.ToArray)
                MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                UnLockMouse()
                DisplayMessage("Default")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Unlocks the PIN on the host for a card identified online rather than through the reader, so
    ''' the _readerVerified gate is not used. It runs without a Try block, so each early exit
    ''' unlocks the mouse itself.
    ''' </summary>
    <EventSubscription("CardUnlockOnline", Thread:=ThreadOption.UserInterface)>
    Public Sub OnCardUnlockOnline(sender As Object, ByVal e As EventArgs)

        Dim hhid As String = String.Empty
        Dim eWICId As String = String.Empty

        Dim panData As New SelectPANData
        DisplayStatus("Unlocking PIN")
        LockMouse()
        Dim panNumber As String = GetOnlinePAN(False, False)
        ' Only a non-blank PAN of exactly 16 characters is processed. Anything else skips to the
        ' end without a message, only unlocking the mouse and setting the status to "Ready".
        If Not String.IsNullOrWhiteSpace(panNumber) AndAlso panNumber.Length = 16 Then
            Dim isIncomeFam As Boolean = (Not IsSameEU(panNumber))
            panData = SearchForPAN(CDec(panNumber), isIncomeFam)
            ' The lookup must return both an income family id and a household id, plus an EBT
            ' card. Otherwise nothing is unlocked and no message is shown.
            If panData.incFID.HasValue And panData.householdID.HasValue AndAlso Not panData.EBTCard Is Nothing Then
                ' An inactive economic unit and a hot card each stop the unlock with their own
                ' message, before any host call is made.
                If Not panData.IsIncFamActive Then
                    UnLockMouse()
                    ShowInactiveEUMessage()
                    Return
                End If
                If CheckForInactiveHotCard(panData.EBTCard) Then          ' Jira-EDIS-006
                    UnLockMouse()
                    ShowHotCardMessage("Unlock PIN")
                    Return
                End If
                ' The audit record uses the card number from the lookup as its PAN and the
                ' household id as its number. That is why both are captured as strings here.
                eWICId = CStr(panData.eWICCardNr.Value)
                hhid = CStr(panData.householdID.Value)

                'Start : Retrieve the error message from host for an inactive hhid and display it to the end user.
                If Not String.IsNullOrWhiteSpace(hhid) Then
                    ' The host return code decides the outcome. An invalid response shows the
                    ' mapped host message as an error and stops. A valid response still shows any
                    ' non-blank host message as information, then continues to the audit and the
                    ' success message.
                    Dim hostReturnCode As String = UnlockPIN(panData)
                    Dim doNotRollback As Boolean = True
                    Dim hostErrorMessage As String = GetHostErrorMessage(hostReturnCode, doNotRollback)
                    If Not IsValidHostResponse(hostReturnCode) Then
                        MessageBox.Show(hostErrorMessage, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        UnLockMouse()
                        DisplayStatus("Ready")
                        Exit Sub
                    Else
                        'T2015 start : If a non-blocking error code is retrieved from the host then consider the transaction success and display the error message if present.
                        If Not String.IsNullOrWhiteSpace(hostErrorMessage) Then
                            MessageBox.Show(hostErrorMessage, "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                        'T2015 end
                    End If
                    'End : Retrieve the error message from host for an inactive hhid and display it to the end user.

                    WriteAuditTransaction(eWICId, CLng(hhid), "UNLK")

                    Dim errMsg As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10105)
                    MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "Unlock PIN", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        End If
        UnLockMouse()
        DisplayStatus("Ready")
    End Sub

    <EventSubscription("GetCardHoldersAndCards", Thread:=ThreadOption.UserInterface)>
    Public Sub OnGetCardHoldersAndCards(ByVal sender As Object, ByVal e As EventArgs(Of Guid))
        ' Passes the current benefit family and the Guid carried by the event to
        ' GetCardholdersCardsObj, with an empty third argument.
        Dim fam As cBenefitFamily = _clinicServicesDataService.BenefitFamily
        GetCardholdersCardsObj(fam, e.Data, "")
    End Sub

    ''' <summary>
    ''' Changes the PIN through the PIN pad and the host. ChangePIN fills strPAN and eUnitNr by
    ''' reference for the audit record written after a valid host response.
    ''' </summary>
    <EventSubscription("CardChangePINOnline", Thread:=ThreadOption.UserInterface)>
    Public Sub OnCardChangePINOnline(sender As Object, ByVal e As EventArgs)

        Dim strPAN As String = String.Empty
        ' This starts at Int64.MinValue and is overwritten only when ChangePIN finds an EBT card
        ' for the PAN.
        Dim eUnitNr As Int64 = Int64.MinValue

        Dim errCode As String = ChangePIN(strPAN, eUnitNr)
        ' A Nothing result means no usable 16-character PAN was obtained, so no message is shown
        ' at all.
        If errCode IsNot Nothing Then
            If IsValidHostResponse(errCode) Then
                WriteAuditTransaction(strPAN, eUnitNr, "CPIN")

                Dim errMsg As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10105)
                MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "Change PIN", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ' ChangePINSkipError marks cases where ChangePIN already dealt with the user or
                ' chose silence: a hot card, a cancelled retry, or familyID -1. Any other invalid
                ' code shows error 10140.
                If Not errCode = ChangePINSkipError Then
                    Dim errMsg As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10140)
                    errMsg.PublicErrorDc = String.Format(errMsg.PublicErrorDc, ErrorMessage)
                    MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "Change PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        End If
        DisplayStatus("Ready")
    End Sub

    ''' <summary>
    ''' Collects an encrypted PIN from the PIN pad and sends it to the host for the card in panData.
    ''' It returns the host's code, the PIN pad's exception text, "0000" in emulator mode, or "9999"
    ''' after an exception.
    ''' </summary>
    Private Function PinPadOps(area As String, panData As SelectPANData) As String
        Dim errCode As String = String.Empty
        Dim pinData As String = String.Empty

        Try
            Dim strChallengeID As String = Guid.NewGuid.ToString
            ' Each request uses a fresh Guid as its challenge id. The card number is shown with
            ' the prompt, and both length arguments are 4.
            Dim pinInfo = _pinPadsvc.GetPinInformation(strChallengeID, "ENTER PIN", panData.eWICCardNr.ToString, 4, 4, True)
            ' The PIN is rejected if the pad reports an exception or returns a blank KSN or PIN
            ' block. The returned code is then the Exception text, which is blank when only the
            ' KSN or block was missing.
            If Not String.IsNullOrWhiteSpace(pinInfo.Exception) OrElse String.IsNullOrWhiteSpace(pinInfo.Ksn) OrElse String.IsNullOrWhiteSpace(pinInfo.PinBlock) Then
                errCode = pinInfo.Exception
            Else
                ' The host receives the KSN and PIN block joined as one string, KSN first.
                pinData = pinInfo.Ksn & pinInfo.PinBlock

                ' In emulator mode no host call is made and the result is fixed at "0000".
                If _useEmulator Then
                    errCode = "0000"
                Else

                    ' The host message header is built from the income family id and the Agency
                    ' and Clinic values of the lookup. These Nullable values must be set, or
                    ' .Value throws and the Catch returns "9999".
                    Dim ebtH = CreateCDPMessageHeader("1700", panData.incFID.Value, CStr(panData.Agency.Value), CStr(panData.Clinic.Value))

                    errCode = _ebtHostController.AddUpdatePIN(panData.incFID.Value, "002", panData.eWICCardNr.ToString, pinData, ebtH)
                End If
            End If

        Catch ex As Exception
            ' Any exception is passed to HandleCDPExceptions with the caller's area label, and
            ' "9999" is returned in place of a host code.
            HandleCDPExceptions(ex, area)
            Return "9999"
        Finally
            ' Every call unlocks the mouse and sets the status to "Ready", so callers that lock
            ' the mouse beforehand find it already unlocked when this returns.
            UnLockMouse()
            DisplayStatus("Ready")
        End Try

        Return errCode
    End Function

    ''' <summary>
    ''' Reads the PAN online, looks it up, and runs the PIN pad with the host until it gets a final
    ''' code. It returns Nothing when no valid PAN was read, so the caller can tell that case apart
    ''' from every host or skip code.
    ''' </summary>
    Private Function ChangePIN(ByRef strPAN As String, ByRef economicUnitNr As Int64) As String
        Dim errCode As String = String.Empty

        DisplayStatus("Follow instructions on PIN pad to enter a new PIN")
        LockMouse()
        strPAN = GetOnlinePAN(False, False)
        ' The PIN pad instruction is set again after GetOnlinePAN and after the lookup, so it is
        ' the status shown when the pad prompts.
        DisplayStatus("Follow instructions on PIN pad to enter a new PIN")
        If Not String.IsNullOrWhiteSpace(strPAN) AndAlso strPAN.Length = 16 Then
            Dim isIncomeFam As Boolean = (Not IsSameEU(strPAN))
            Dim panData = SearchForPAN(CDec(strPAN), isIncomeFam)
            DisplayStatus("Follow instructions on PIN pad to enter a new PIN")

            If Not panData.EBTCard Is Nothing Then
                If CheckForInactiveHotCard(panData.EBTCard) Then          ' Jira-EDIS-006
                    UnLockMouse()
                    ShowHotCardMessage("Change PIN")
                    Return ChangePINSkipError
                End If
                ' The household id is handed back to the caller for the audit record. It is set
                ' only after the hot card check has passed.
                economicUnitNr = panData.householdID.Value

                ' Only code "1604" offers Retry/Cancel. Retry prompts the PIN pad again with the
                ' same panData, Cancel turns the result into ChangePINSkipError, and any other
                ' code ends the loop at once.
                Do While True
                    errCode = PinPadOps("Change PIN", panData)

                    If errCode = "1604" Then
                        Dim cErr = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10141)
                        cErr.PublicErrorDc = String.Format(cErr.PublicErrorDc, ErrorMessage)

                        If MessageBox.Show($"{cErr.PublicErrorCd.ToString} {cErr.PublicErrorDc}", "Setup New PIN", MessageBoxButtons.RetryCancel, MessageBoxIcon.Stop) = DialogResult.Cancel Then
                            errCode = ChangePINSkipError
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Loop

            ElseIf panData.familyID = -1 Then
                ' When no card is found and familyID is -1, the skip code is returned so the
                ' caller shows nothing further.
                errCode = ChangePINSkipError
            Else
                ' When no card is found for any other familyID, "1401" is returned. The caller
                ' shows that as error 10140 unless IsValidHostResponse accepts it.
                errCode = "1401"
            End If
        Else
            UnLockMouse()
            DisplayStatus("Ready")
            ' No usable PAN: the lock and status are reset here and Nothing is returned, before
            ' any lookup.
            Return Nothing
        End If

        UnLockMouse()
        DisplayStatus("Ready")
        Return errCode
    End Function

    ''' <summary>
    ''' Sets up a new PIN for a given PAN through PinPadOps under the "Setup New PIN" label. The
    ''' mouse locked here is unlocked by PinPadOps' Finally block.
    ''' </summary>
    Private Function CreatePIN(strPAN As String, Optional isChange As Boolean = False) As String
        Dim errCode As String = String.Empty

        LockMouse()
        DisplayStatus("Follow instructions on PIN pad to enter a new PIN")
        ' strPAN must be numeric, because CDec throws otherwise and this function catches nothing.
        ' The lookup always passes False for the income family flag.
        Dim panData = SearchForPAN(CDec(strPAN), False)
        DisplayStatus("Follow instructions on PIN pad to enter a new PIN")

        errCode = PinPadOps("Setup New PIN", panData)

        ' A timeout from the PIN pad or host is reported to the caller as "0000", the same code
        ' the emulator returns.
        If IsTimeout(errCode) Then          'TimedOut
            errCode = "0000"
        End If

        Return errCode
    End Function

    ''' <summary>
    ''' Checks whether the PIN pad answers a device information request. It returns False when the
    ''' result is Nothing, carries a non-blank Exception, or the call throws.
    ''' </summary>
    Private Function CheckForPINpad() As Boolean
        Dim pinPadOnline As Boolean = True
        Dim deviceInfo As BB.Core.Libraries.Services.DeviceInformation
        Try
            deviceInfo = _pinPadsvc.GetDeviceInformation(System.Guid.NewGuid.ToString)
            If deviceInfo Is Nothing OrElse Not String.IsNullOrWhiteSpace(deviceInfo.Exception) Then
                pinPadOnline = False
            End If
        Catch ex As Exception
            pinPadOnline = False
        Finally
            If Not pinPadOnline Then
                ' The mouse is unlocked only while the error box is shown and then locked again,
                ' so a caller holding the lock keeps it.
                TempUnLockMouse()
                Dim errMsg As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10140)
                errMsg.PublicErrorDc = String.Format(errMsg.PublicErrorDc, ErrorMessage)
                MessageBox.Show($"{errMsg.PublicErrorCd.ToString} {errMsg.PublicErrorDc}", "Check For PIN Pad", MessageBoxButtons.OK, MessageBoxIcon.Error)
                TempReLockMouse()
            End If
        End Try
        Return pinPadOnline
    End Function

End Class
