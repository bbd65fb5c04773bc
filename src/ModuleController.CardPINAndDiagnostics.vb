' These handlers run on the UI thread when the event broker raises the card change-PIN, card
' diagnostics and forgotten-PIN topics, and each drives the card reader through the shared _edis
' object and _edisService. Each one checks the reader once (cached in _readerVerified), locks the
' mouse, creates _edis on first use, reads the card number, then runs its card steps in a fixed
' order. Every outcome is reported in a message box whose text comes from the error message
' service. Both PIN handlers refuse hot-carded cards and write an audit record only after the card
' update succeeds, while diagnostics only reads the card and reports what it finds.
Imports System.Text
Imports System.Linq
Imports System.Windows.Forms
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker

Imports TALMEBEX.EDISController.Interface
Imports TALMEBEX.EDISController.Interface.Services
Imports TALMEBEX.Infrastructure.Layout
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.LoginController.Interface
Imports TALMEBEX.LoginController.Interface.BusinessEntities
Imports TALMEBEX.UserController.Interface
Imports TALMEBEX.UserController.Interface.BusinessEntities
Imports TALMEBEX.ClinicProxyService
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Common
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.InvestigatorFamily.Interface
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.SimpleSearch.Interface
Imports TALMEBEX.SimpleSearch.Interface.BusinessEntities
Imports System.Collections.Generic
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.CodeController.Interface
Imports TALMEBEX.CodeController.Interface.BusinessEntities

Imports TALMEBEX.Infrastructure.Library.Services


Partial Public Class ModuleController
    Inherits WorkItemController
    Implements IDisposable

#Region "Variables and other Declarations"

#End Region

#Region "Change PIN Handler"

    ''' <summary>
    ''' Handles the change pin menu option. Legacy change pin
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">An EventArgs containing event data.</param>
    ''' ----------------------------------------------------------------------------
    <EventSubscription("CardChangePIN", Thread:=ThreadOption.UserInterface)>
    Public Sub OnCardChangePIN(ByVal sender As Object, ByVal e As EventArgs)
        ' Holds the card number as text from ReadPAN; it is parsed only to check it is numeric,
        ' and the string itself is passed on.
        Dim _PAN_String As String

        ' The readiness result is kept in the shared _readerVerified field, so once it is True
        ' these handlers skip CardReaderIsReady. A False result leaves the handler without any
        ' message, and the next call checks again.
        If Not _readerVerified Then
            _readerVerified = CardReaderIsReady()
        End If
        If _readerVerified Then
            Try
                ' Paired with UnLockMouse in Finally, so the mouse is released on every exit from
                ' the Try, including Exit Try and caught exceptions.
                LockMouse()

                ' Runs before _edis is tested below, so any change it makes to the reader state is
                ' in place when that test runs.
                CheckForEDISReset()
                ' Declared inside the Try, so the Catch blocks cannot see this variable and fetch
                ' the service again themselves.
                Dim errMsgSvc As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)

                If _edis Is Nothing Then
                    ' InitializeEDIS reports success as an empty or whitespace string. Only then
                    ' is _edis taken from the service; on failure _edis stays Nothing and the Else
                    ' branch at the bottom shows message 10106.
                    If String.IsNullOrWhiteSpace(_edisService.InitializeEDIS) Then
                        _edis = _edisService.EDIS
                    End If
                    ' Runs after every initialization attempt, whether it succeeded or not.
                    SetCardReaderText()

                End If

                If _edis IsNot Nothing Then
                    DisplayMessage("Insert_Card")
                    ' An empty or non-numeric result goes to the Else branch, where
                    ' InvalidCardForSystem decides between the BIN/type message and the generic
                    ' read-failure message.
                    _PAN_String = _edisService.ReadPAN("ENGL", ValidPANBIN, ValidPANType)
                    ' Used only as the TryParse target; the number handed to SearchForPAN is
                    ' converted again from the string by CDec.
                    Dim _PAN_Decimal As Decimal = Nothing
                    ' The length test comes first and AndAlso short-circuits, so an empty string
                    ' never reaches TryParse. For example, "" fails the length test, "60012A"
                    ' fails TryParse, and an all-digit string passes both.
                    If _PAN_String.Length > 0 AndAlso Decimal.TryParse(_PAN_String, _PAN_Decimal) Then
                        ' isIncomeFam is the negation of IsSameEU, so it is True when IsSameEU
                        ' returns False for this PAN.
                        Dim isIncomeFam As Boolean = Not IsSameEU(_PAN_String)
                        ' The database lookup uses the decimal PAN and the isIncomeFam flag; only
                        ' the EBTCard of the result is used here.
                        Dim _searchResult As SelectPANData = SearchForPAN(CDec(_PAN_String), isIncomeFam)
                        ' The hot-card test comes before any write to the card. On a hot card,
                        ' Exit Try skips every card step, and Finally still unlocks the mouse.
                        If CheckForInactiveHotCard(_searchResult.EBTCard) Then
                            ShowHotCardMessage("Change PIN")
                            Exit Try
                        End If

                        ' Read Benefit Data
                        DisplayMessage("Read_Data")
                        ' The returned benefits are not used here; the call keeps benefit reading
                        ' ahead of PIN entry.
                        _edis.ReadBenefits()

                        DisplayMessage("Enter_PIN")
                        ' VerifyPIN, ChangePIN and UpdateCardState all return empty or whitespace
                        ' text on success. Each step runs only if the one before it succeeded. A
                        ' failed verify shows 10106 with the caption "Verify PIN", a failed change
                        ' shows 10106 with "Change PIN", and a failed state update or missing
                        ' demographics shows 10104.
                        If String.IsNullOrWhiteSpace(_edis.VerifyPIN(PINAttemptsAllowed)) Then
                            DisplayMessage("New_PIN")
                            If String.IsNullOrWhiteSpace(_edis.ChangePIN(PINAttemptsAllowed)) Then
                                DisplayMessage("Write_Data")
                                ' In this handler the card state is written before demographics
                                ' are read, so a Nothing result from ReadDemographics comes after
                                ' the card has already been updated.
                                If String.IsNullOrWhiteSpace(_edis.UpdateCardState) Then
                                    Dim _demographics As EDISDataDefinitions.Demographics = Nothing
                                    DisplayMessage("Read_Data")
                                    _demographics = _edis.ReadDemographics
                                    If _demographics IsNot Nothing Then
                                        DisplayStatus("Write Card Data")
                                        ' The audit record uses the FamilyID read from the card.
                                        ' The "CPIN" code here separates it from the "FPIN" record
                                        ' written by the forgotten-PIN handler.
                                        WriteAuditTransaction(_PAN_String, _demographics.FamilyID, "CPIN")
                                        ' The key ends with a trailing space and is passed exactly
                                        ' as written, the same as in the diagnostics handler.
                                        DisplayMessage("Oper_Suc_Ready ")
                                        ' Message 10105 is the success message for both PIN
                                        ' handlers and is shown with the Information icon.
                                        Dim _errMsgUpdate As cErrorMessage = errMsgSvc.GetErrorMessage(10105)
                                        MessageBox.Show(_errMsgUpdate.PublicErrorCd.ToString & " " & _errMsgUpdate.PublicErrorDc, "Change PIN", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    Else
                                        Dim _errMsgFail As cErrorMessage = errMsgSvc.GetErrorMessage(10104)
                                        ' The service's ErrorMessage text is appended to the
                                        ' description so the operator sees the detail behind the
                                        ' failure.
                                        _errMsgFail.PublicErrorDc += ErrorMessage
                                        MessageBox.Show(_errMsgFail.PublicErrorCd.ToString & " " & _errMsgFail.PublicErrorDc, "Change PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    End If
                                Else '' error occured during Update Card State, show the appropriate error message 
                                    Dim _errMsgFail As cErrorMessage = errMsgSvc.GetErrorMessage(10104)
                                    _errMsgFail.PublicErrorDc += ErrorMessage
                                    MessageBox.Show(_errMsgFail.PublicErrorCd.ToString & " " & _errMsgFail.PublicErrorDc, "Change PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If
                            Else
                                Dim _errMsgFail As cErrorMessage = errMsgSvc.GetErrorMessage(10106)
                                _errMsgFail.PublicErrorDc += ErrorMessage
                                MessageBox.Show(_errMsgFail.PublicErrorCd.ToString & " " & _errMsgFail.PublicErrorDc, "Change PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End If
                        Else
                            Dim _errMsgFail As cErrorMessage = errMsgSvc.GetErrorMessage(10106)
                            _errMsgFail.PublicErrorDc += ErrorMessage
                            MessageBox.Show(_errMsgFail.PublicErrorCd.ToString & " " & _errMsgFail.PublicErrorDc, "Verify PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Else
                        ' InvalidCardForSystem is checked only after a failed PAN read. The
                        ' message lists ValidPANBIN, ValidPANType and SystemName so the operator
                        ' sees the expected values, and Exit Try skips the generic message below.
                        If _edisService.InvalidCardForSystem Then
                            MessageBox.Show("Card has invalid BIN or Type, Valid BIN - " & ValidPANBIN & ", Valid Type - " & ValidPANType & " for the system " & SystemName, "Change PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Try
                        End If

                        Dim _errMsgFail As cErrorMessage = errMsgSvc.GetErrorMessage(10104)
                        _errMsgFail.PublicErrorDc += ErrorMessage
                        MessageBox.Show(_errMsgFail.PublicErrorCd.ToString & " " & _errMsgFail.PublicErrorDc, "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Else
                    ' Reached only when _edis is still Nothing after initialization. The Default
                    ' message shown here is shown again by Finally.
                    Dim _errMsgFail As cErrorMessage = errMsgSvc.GetErrorMessage(10106)
                    _errMsgFail.PublicErrorDc += ErrorMessage
                    MessageBox.Show(_errMsgFail.PublicErrorCd.ToString & " " & _errMsgFail.PublicErrorDc, "Verify PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    DisplayMessage("Default")
                End If
            Catch ex2 As EDISDataDefinitions.FoodStructureException
                Dim _errMsg2 As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10135)
                Dim _args2 As New List(Of String)
                ' The description of 10135 is used as a String.Format template with one argument.
                ' A blank exception message is replaced by _defaultErrorMsg, so the placeholder is
                ' never filled with blank text.
                If String.IsNullOrWhiteSpace(ex2.Message) Then
                    _args2.Add(_defaultErrorMsg)
                Else
                    _args2.Add(ex2.Message)
                End If
                _errMsg2.PublicErrorDc = String.Format(_errMsg2.PublicErrorDc, _args2.ToArray())

                MessageBox.Show(_errMsg2.PublicErrorCd.ToString & " " & _errMsg2.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex As Exception
                ' In this handler the status line shows the failure before the message box
                ' appears.
                DisplayStatus("Card data update failed")
                Dim _errMsg As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10120)
                Dim _args As New List(Of String)
                ' The order of arguments matters: the exception message fills placeholder {0} and
                ' the service ErrorMessage fills {1} in the 10120 template.
                _args.Add(ex.Message)
                _args.Add(ErrorMessage)
                _errMsg.PublicErrorDc = String.Format(_errMsg.PublicErrorDc, _args.ToArray())

                MessageBox.Show(_errMsg.PublicErrorCd.ToString & " " & _errMsg.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' Runs on every exit from the Try, so the mouse lock is always released and the
                ' reader prompt goes back to Default.
                UnLockMouse()
                DisplayMessage("Default")
            End Try
        End If

    End Sub
#End Region

#Region "Card Diagnostics Handler"
    ''' <summary>
    ''' Handles the card diagnostics menu option.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">An EventArgs containing event data.</param>
    ''' ----------------------------------------------------------------------------
    <EventSubscription("CardDiagnostics", Thread:=ThreadOption.UserInterface)>
    Public Sub OnCardDiagnostics(ByVal sender As Object, ByVal e As EventArgs)
        ' Same PAN text as in the PIN handlers, but here it only controls whether the card is read
        ' further.
        Dim _PAN_String As String

        If Not _readerVerified Then
            _readerVerified = CardReaderIsReady()
        End If
        If _readerVerified Then
            Try
                LockMouse()
                ' Same order as the PIN handlers: the reset check runs before _edis is tested and
                ' created if needed.
                CheckForEDISReset()
                Dim errMsgSvc As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)

                If _edis Is Nothing Then
                    If String.IsNullOrWhiteSpace(_edisService.InitializeEDIS) Then
                        _edis = _edisService.EDIS
                    End If
                    SetCardReaderText()
                End If

                If _edis IsNot Nothing Then
                    DisplayMessage("Insert_Card")
                    _PAN_String = _edisService.ReadPAN("ENGL", ValidPANBIN, ValidPANType)
                    Dim _PAN_Decimal As Decimal = Nothing
                    ' Unlike the PIN handlers, this one skips SearchForPAN and the hot-card test,
                    ' and it never writes to the card.
                    If _PAN_String.Length > 0 AndAlso Decimal.TryParse(_PAN_String, _PAN_Decimal) Then

                        Dim l_CardState As EDISDataDefinitions.CardState = Nothing
                        DisplayMessage("Read_Data")
                        ' A Nothing card state goes to the 10104 message, and benefits are not
                        ' read in that case.
                        l_CardState = _edis.ReadCardState
                        If l_CardState IsNot Nothing Then
                            Dim l_benefitsList = _edis.ReadBenefits
                            DisplayStatus("Checking Benefit Data...")
                            ' CheckBenefitData returns the problems as text; empty or whitespace
                            ' text means the benefits are valid.
                            Dim l_lstIssues As String = CheckBenefitData(l_benefitsList)

                            Dim l_HotCardReasonDescription As String = String.Empty
                            Dim l_StatusChangeReasonDescription As String = String.Empty
                            Dim l_HotCardCode As TALMEBEX.CodeController.Interface.BusinessEntities.cCode
                            ' Finds the hot-list code whose trimmed AssignedCd, converted to an
                            ' integer, equals RevocationReason. For example, " 3 " trims to "3",
                            ' becomes 3, and matches a reason of 3, giving "3 " followed by
                            ' LongDc. The Where is lazy, so FirstOrDefault stops at the first
                            ' match. A non-numeric AssignedCd met before that match makes
                            ' Convert.ToInt32 throw, and the general Catch reports 10120.
                            l_HotCardCode = HotCardListByte.Where(Function(l_code) Convert.ToInt32(l_code.AssignedCd.Trim) = l_CardState.RevocationReason).FirstOrDefault()
                            If l_HotCardCode IsNot Nothing Then
                                l_HotCardReasonDescription = l_HotCardCode.AssignedCd.Trim & " " & l_HotCardCode.LongDc
                            Else
                                ' When no code matches, the raw reason value is shown, converted
                                ' to text.
                                l_HotCardReasonDescription = l_CardState.RevocationReason
                            End If
                            Dim l_EBTStatusChangeReasonCode As TALMEBEX.CodeController.Interface.BusinessEntities.cCode
                            ' Same lookup and same conversion rule as above, applied to the
                            ' status-change code list and StatusChangeReason.
                            l_EBTStatusChangeReasonCode = EBTStatusChangeReason.Where(Function(l_code) Convert.ToInt32(l_code.AssignedCd.Trim) = l_CardState.StatusChangeReason).FirstOrDefault()
                            If l_EBTStatusChangeReasonCode IsNot Nothing Then
                                l_StatusChangeReasonDescription = l_EBTStatusChangeReasonCode.AssignedCd.Trim & " " & l_EBTStatusChangeReasonCode.LongDc
                            Else
                                ' When no code matches, the raw status-change reason is shown as
                                ' text.
                                l_StatusChangeReasonDescription = l_CardState.StatusChangeReason
                            End If

                            Dim l_sb As New System.Text.StringBuilder
                            ' ToShortDateString formats with the current culture, so the date
                            ' layout follows the workstation settings.
                            l_sb.AppendLine("Authorization Date = " & l_CardState.AuthorizationDate.ToShortDateString)
                            l_sb.AppendLine("Hot List Lock Byte = " & l_HotCardReasonDescription)
                            l_sb.AppendLine("Hot List Lock Date = " & l_CardState.HotListLockDate.ToShortDateString)
                            l_sb.AppendLine("Status Change Reason = " & l_StatusChangeReasonDescription)
                            l_sb.AppendLine("Status Change Reason Date = " & l_CardState.StatusChangeDate.ToShortDateString)

                            DisplayMessage("Oper_Suc_Ready ")

                            ' The report is shown either way; only the closing line and the icon
                            ' change with the result of the benefit check.
                            If String.IsNullOrWhiteSpace(l_lstIssues) Then
                                l_sb.AppendLine("Benefit Data is Valid")
                                MessageBox.Show(l_sb.ToString, "Diagnostics Check", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Else
                                l_sb.AppendLine("Invalid Benefit Data: ")
                                ' The issue text from CheckBenefitData is appended unchanged below
                                ' the heading.
                                l_sb.AppendLine(l_lstIssues)
                                MessageBox.Show(l_sb.ToString, "Diagnostics Check", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End If
                        Else
                            ' Reached when ReadCardState returned Nothing.
                            Dim _errMsgFail As cErrorMessage = errMsgSvc.GetErrorMessage(10104)
                            _errMsgFail.PublicErrorDc += ErrorMessage
                            MessageBox.Show(_errMsgFail.PublicErrorCd.ToString & " " & _errMsgFail.PublicErrorDc, "Diagnostics Check", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Else
                        If _edisService.InvalidCardForSystem Then
                            MessageBox.Show("Card has invalid BIN or Type, Valid BIN - " & ValidPANBIN & ", Valid Type - " & ValidPANType & " for the system " & SystemName, "Change PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Try
                        End If

                        Dim _errMsgFail As cErrorMessage = errMsgSvc.GetErrorMessage(10104)
                        _errMsgFail.PublicErrorDc += ErrorMessage
                        MessageBox.Show(_errMsgFail.PublicErrorCd.ToString & " " & _errMsgFail.PublicErrorDc, "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Else
                    ' Reached when initialization left _edis as Nothing.
                    Dim _errMsgFail As cErrorMessage = errMsgSvc.GetErrorMessage(10106)
                    _errMsgFail.PublicErrorDc += ErrorMessage
                    MessageBox.Show(_errMsgFail.PublicErrorCd.ToString & " " & _errMsgFail.PublicErrorDc, "Diagnostics Check", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    DisplayMessage("Default")
                End If
            Catch ex2 As EDISDataDefinitions.FoodStructureException
                Dim _errMsg2 As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10135)
                Dim _args2 As New List(Of String)
                If String.IsNullOrWhiteSpace(ex2.Message) Then
                    _args2.Add(_defaultErrorMsg)
                Else
                    _args2.Add(ex2.Message)
                End If
                _errMsg2.PublicErrorDc = String.Format(_errMsg2.PublicErrorDc, _args2.ToArray())

                MessageBox.Show(_errMsg2.PublicErrorCd.ToString & " " & _errMsg2.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex As Exception
                Dim _errMsg As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10120)
                Dim _args As New List(Of String)
                _args.Add(ex.Message)
                _args.Add(ErrorMessage)
                _errMsg.PublicErrorDc = String.Format(_errMsg.PublicErrorDc, _args.ToArray())

                MessageBox.Show(_errMsg.PublicErrorCd.ToString & " " & _errMsg.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' Releases the mouse and resets the reader prompt on every exit from the Try.
                UnLockMouse()
                DisplayMessage("Default")
            End Try
        End If
    End Sub
#End Region

#Region "Forgot PIN handler"
    ''' <summary>
    ''' Sets a new PIN without first asking for the current one. The hot-card test, demographics
    ''' read, card state update and "FPIN" audit record each run only if the step before succeeded.
    ''' </summary>
    <EventSubscription("CardForgottenPIN", Thread:=ThreadOption.UserInterface)>
    Public Sub OnCardForgottenPIN(ByVal sender As Object, ByVal e As EventArgs)
        Dim _PAN_String As String

        If Not _readerVerified Then
            _readerVerified = CardReaderIsReady()
        End If
        If _readerVerified Then
            Try
                LockMouse()

                CheckForEDISReset()
                Dim errMsgSvc As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)

                If _edis Is Nothing Then
                    If String.IsNullOrWhiteSpace(_edisService.InitializeEDIS) Then
                        _edis = _edisService.EDIS
                    End If
                    SetCardReaderText()

                End If

                If _edis IsNot Nothing Then
                    DisplayMessage("Insert_Card")
                    _PAN_String = _edisService.ReadPAN("ENGL", ValidPANBIN, ValidPANType)
                    Dim _PAN_Decimal As Decimal = Nothing
                    If _PAN_String.Length > 0 AndAlso Decimal.TryParse(_PAN_String, _PAN_Decimal) Then
                        ' Same flag as in the change-PIN handler: True when IsSameEU returns False
                        ' for this PAN.
                        Dim isIncomeFam As Boolean = Not IsSameEU(_PAN_String)
                        Dim _searchResult As SelectPANData = SearchForPAN(CDec(_PAN_String), isIncomeFam)


                        ' Uses the same hot-card test as change PIN, with the caption "Reset PIN".
                        ' Exit Try skips every card step.
                        If CheckForInactiveHotCard(_searchResult.EBTCard) Then
                            ShowHotCardMessage("Reset PIN")
                            Exit Try
                        End If

                        ' Read Benefit Data
                        DisplayMessage("Read_Data")
                        ' As in change PIN, the returned benefits are not used here; the read
                        ' stays ahead of the PIN change.
                        _edis.ReadBenefits()


                        DisplayMessage("New_PIN")

                        ' There is no VerifyPIN step here, so ChangePIN is the first PIN
                        ' operation. A failure shows 10106.
                        If String.IsNullOrWhiteSpace(_edis.ChangePIN(PINAttemptsAllowed)) Then
                            Dim _demographics As EDISDataDefinitions.Demographics = Nothing
                            DisplayMessage("Read_Data")
                            ' Here demographics are read before the card state is written, the
                            ' reverse of the change-PIN handler. If demographics come back
                            ' Nothing, UpdateCardState is never called.
                            _demographics = _edis.ReadDemographics
                            If _demographics IsNot Nothing Then
                                DisplayMessage("Write_Data")
                                ' The audit record and the success message 10105 depend on this
                                ' update succeeding; a failure shows 10104 instead.
                                If String.IsNullOrWhiteSpace(_edis.UpdateCardState) Then
                                    ' The "FPIN" code separates this record from the change-PIN
                                    ' record.
                                    WriteAuditTransaction(_PAN_String, _demographics.FamilyID, "FPIN")
                                    Dim _errMsgUpdate As cErrorMessage = errMsgSvc.GetErrorMessage(10105)
                                    ' Unlike change PIN, no Oper_Suc_Ready prompt is shown first;
                                    ' Finally sets the prompt back to Default.
                                    MessageBox.Show(_errMsgUpdate.PublicErrorCd.ToString & " " & _errMsgUpdate.PublicErrorDc, "Reset PIN", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Else
                                    Dim _errMsgFail As cErrorMessage = errMsgSvc.GetErrorMessage(10104)
                                    _errMsgFail.PublicErrorDc += ErrorMessage
                                    MessageBox.Show(_errMsgFail.PublicErrorCd.ToString & " " & _errMsgFail.PublicErrorDc, "Reset PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If
                            Else
                                Dim _errMsgFail As cErrorMessage = errMsgSvc.GetErrorMessage(10104)
                                _errMsgFail.PublicErrorDc += ErrorMessage
                                MessageBox.Show(_errMsgFail.PublicErrorCd.ToString & " " & _errMsgFail.PublicErrorDc, "Reset PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End If
                        Else
                            Dim _errMsgFail As cErrorMessage = errMsgSvc.GetErrorMessage(10106)
                            _errMsgFail.PublicErrorDc += ErrorMessage
                            MessageBox.Show(_errMsgFail.PublicErrorCd.ToString & " " & _errMsgFail.PublicErrorDc, "Reset PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Else
                        ' The BIN/type message here uses the caption "Reset PIN", and Exit Try
                        ' skips the generic read-failure message.
                        If _edisService.InvalidCardForSystem Then
                            MessageBox.Show("Card has invalid BIN or Type, Valid BIN - " & ValidPANBIN & ", Valid Type - " & ValidPANType & " for the system " & SystemName, "Reset PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Try
                        End If

                        Dim _errMsgFail As cErrorMessage = errMsgSvc.GetErrorMessage(10104)
                        _errMsgFail.PublicErrorDc += ErrorMessage
                        MessageBox.Show(_errMsgFail.PublicErrorCd.ToString & " " & _errMsgFail.PublicErrorDc, "Reset PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Else
                    ' Reached when initialization left _edis as Nothing. The Default prompt is set
                    ' here and again in Finally.
                    Dim _errMsgFail As cErrorMessage = errMsgSvc.GetErrorMessage(10106)
                    _errMsgFail.PublicErrorDc += ErrorMessage
                    MessageBox.Show(_errMsgFail.PublicErrorCd.ToString & " " & _errMsgFail.PublicErrorDc, "Reset PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    DisplayMessage("Default")
                End If
            Catch ex2 As EDISDataDefinitions.FoodStructureException
                Dim _errMsg2 As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10135)
                Dim _args2 As New List(Of String)
                If String.IsNullOrWhiteSpace(ex2.Message) Then
                    _args2.Add(_defaultErrorMsg)
                Else
                    _args2.Add(ex2.Message)
                End If
                _errMsg2.PublicErrorDc = String.Format(_errMsg2.PublicErrorDc, _args2.ToArray())

                MessageBox.Show(_errMsg2.PublicErrorCd.ToString & " " & _errMsg2.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex As Exception
                ' As in change PIN, the status line shows the failure before message 10120 is
                ' filled with the exception message and ErrorMessage.
                DisplayStatus("Card data update failed")
                Dim _errMsg As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10120)
                Dim _args As New List(Of String)
                _args.Add(ex.Message)
                _args.Add(ErrorMessage)
                _errMsg.PublicErrorDc = String.Format(_errMsg.PublicErrorDc, _args.ToArray())

                MessageBox.Show(_errMsg.PublicErrorCd.ToString & " " & _errMsg.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' Runs on every exit from the Try, including Exit Try and both Catch blocks.
                UnLockMouse()
                DisplayMessage("Default")
            End Try
        End If

    End Sub

#End Region

End Class
