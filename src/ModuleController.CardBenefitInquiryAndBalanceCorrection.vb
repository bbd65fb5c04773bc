' Handles two UI-thread commands published through the CompositeUI event broker: a read-only card
' benefit inquiry and a card balance correction that edits the current period's benefits and
' writes them back to the card. Both follow the same path: the reader check is cached in
' _readerVerified, the mouse is locked, _edis is created from _edisService on first use, and the
' PAN is read and checked against ValidPANBIN and ValidPANType. The card is then looked up with
' SearchForPAN, and its state, benefits and demographics are read from the card. The inquiry ends
' by raising events that load and fill the benefits board. The correction shows a modal popup,
' then updates the card state, records the adjustment transaction, writes the benefits and prints
' them. Failures are shown as IErrorMessageService messages with ErrorMessage attached, and each
' Finally releases the mouse and restores the default prompt.
Imports System.Xml
Imports System.Windows.Forms
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports System.Linq
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.Infrastructure.Library.UI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.WinForms
Imports Microsoft.Practices.CompositeUI.SmartParts
Imports TALMEBEX.MessageBoardModule.BusinessEntities
Imports EDISDataDefinitions
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ErrorMessageController.Interface
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.EDISController.Interface
Imports TALMEBEX.EBTCardReader.ModuleController
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

Partial Public Class ModuleController
    Inherits WorkItemController

#Region "Private member variables"
#End Region

#Region "Commands"
    ''' <summary>
    ''' Runs on the UI thread when "CardBenefitInquiry" is published; this path only reads the card
    ''' and raises events, and never writes to it.
    ''' </summary>
    <EventSubscription("CardBenefitInquiry", Thread:=ThreadOption.UserInterface)>
    Public Sub OnCardBenefitInquiry(ByVal sender As Object, ByVal e As EventArgs)
        ' The reader check runs only until it first succeeds, because _readerVerified then stays
        ' True; while it returns False, the whole handler is skipped without a message from this
        ' method.
        If Not _readerVerified Then
            _readerVerified = CardReaderIsReady()
        End If
        If _readerVerified Then
            Try
                ' The mouse is locked before any reader call; the Finally block unlocks it on
                ' every exit from the Try, including each Exit Sub below.
                LockMouse()
                ' Runs before the _edis Nothing test, so that test sees whatever state the reset
                ' check leaves behind.
                CheckForEDISReset()
                ' The error service is fetched with True, so the container insists it exists; any
                ' exception raised here is caught by the general Catch below.
                Dim errHandler As TALMEBEX.ErrorMessageController.Interface.Services.IErrorMessageService = Me.WorkItem.Services.Get(Of TALMEBEX.ErrorMessageController.Interface.Services.IErrorMessageService)(True)
                If IsNothing(_edis) Then
                    ' InitializeEDIS returns an error text, and blank means success; only then is
                    ' the EDIS object taken, so a failed start leaves _edis Nothing and leads to
                    ' message 4844 below.
                    If String.IsNullOrWhiteSpace(_edisService.InitializeEDIS) Then
                        _edis = _edisService.EDIS
                    End If
                    ' Runs whether or not initialization succeeded, so the reader label is
                    ' refreshed even after a failed start.
                    SetCardReaderText()
                End If
                If Not IsNothing(_edis) Then
                    DisplayMessage("Insert_Card")
                    ' An empty PAN, or one that does not parse as a number, goes to the Else
                    ' branch further down; there InvalidCardForSystem separates a card rejected
                    ' for BIN or type from a failed read.
                    Dim PAN As String = _edisService.ReadPAN("ENGL", ValidPANBIN, ValidPANType)
                    Dim ReadCardNumber As Decimal = Nothing
                    ' Both tests are needed: a non-empty PAN containing letters fails TryParse and
                    ' is treated as unreadable.
                    If PAN.Length > 0 AndAlso Decimal.TryParse(PAN, ReadCardNumber) Then
                        ' The second argument to SearchForPAN is the negation of IsSameEU for this
                        ' PAN.
                        Dim sameEU As Boolean = IsSameEU(PAN)
                        Dim cardData As SelectPANData = SearchForPAN(PAN, Not sameEU)

                        ' An inactive hot card stops the inquiry before any card data is read;
                        ' Finally still unlocks the mouse.
                        If CheckForInactiveHotCard(cardData.EBTCard) Then
                            ShowHotCardMessage("Benefit Inquiry")
                            Exit Sub
                        End If
                        DisplayMessage("Read_Data")
                        ' A missing card state, or a StatusChangeReason of "1" or "12", skips the
                        ' benefit read and shows message 4844.
                        Dim cardStateData As CardState = _edis.ReadCardState
                        If Not IsNothing(cardStateData) AndAlso cardStateData.StatusChangeReason <> "1" AndAlso cardStateData.StatusChangeReason <> "12" Then
                            DisplayMessage("Read_Data")
                            ' A Nothing or empty benefit list raises ClearCardBenefits and shows
                            ' warning 10108 instead of loading the board.
                            Dim foodData As List(Of BenefitsData) = _edis.ReadBenefits
                            If Not foodData Is Nothing AndAlso foodData.Count > 0 Then
                                DisplayMessage("Read_Data")
                                Dim demographicData As Demographics = _edis.ReadDemographics
                                If Not IsNothing(demographicData) Then
                                    ' Benefits, demographics and the PAN are combined into one
                                    ' cEBTCardBenefits object for the board.
                                    Dim ebtCardBenefit As cEBTCardBenefits = EDISBenefitsToTALMEBEX(foodData, demographicData, PAN)
                                    DisplayMessage("Oper_Suc_Ready ")
                                    Dim err As cErrorMessage = errHandler.GetErrorMessage(10105)
                                    MessageBox.Show(err.PublicErrorCd.ToString & " " & err.PublicErrorDc, "Benefit Inquiry", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    ' LoadCardBenefitsBoard is raised before ShowCardBenefits, so
                                    ' the board is loaded before it receives the data; both pass
                                    ' False.
                                    RaiseEvent LoadCardBenefitsBoard(Me, New EventArgs(Of Boolean)(False))
                                    RaiseEvent ShowCardBenefits(Me, New EventArgs(Of cEBTCardBenefits, Boolean)(ebtCardBenefit, False))
                                Else
                                    ' Unreadable demographics reuse message 10104, the same
                                    ' message used for an unreadable card number.
                                    Dim err As cErrorMessage = errHandler.GetErrorMessage(10104)
                                    err.PublicErrorDc &= ErrorMessage
                                    MessageBox.Show(err.PublicErrorCd.ToString & " " & err.PublicErrorDc, "Benefit Inquiry", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    Exit Sub
                                End If
                            Else
                                Dim err As cErrorMessage = errHandler.GetErrorMessage(10108)
                                err.PublicErrorDc &= ErrorMessage
                                RaiseEvent ClearCardBenefits(Me, New EventArgs)
                                MessageBox.Show(err.PublicErrorCd.ToString & " " & err.PublicErrorDc, "Benefit Inquiry", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                Exit Sub
                            End If
                        Else
                            Dim errCardType As cErrorMessage = errHandler.GetErrorMessage(4844)
                            errCardType.PublicErrorDc &= ErrorMessage
                            MessageBox.Show(errCardType.PublicErrorCd.ToString & " " & errCardType.PublicErrorDc, "Benefit Inquiry", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If
                    Else
                        If _edisService.InvalidCardForSystem Then
                            ' The message lists the BIN, type and SystemName the system accepts,
                            ' so the operator can see why the card was refused.
                            MessageBox.Show("Card has invalid BIN or Type, Valid BIN - " & ValidPANBIN & ", Valid Type - " & ValidPANType & " for the system " & SystemName, "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Else
                            Dim err As cErrorMessage = errHandler.GetErrorMessage(10104)
                            err.PublicErrorDc &= ErrorMessage
                            MessageBox.Show(err.PublicErrorCd.ToString & " " & err.PublicErrorDc, "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                        Exit Sub
                    End If
                Else
                    Dim err As cErrorMessage = errHandler.GetErrorMessage(4844)
                    err.PublicErrorDc &= ErrorMessage
                    MessageBox.Show(err.PublicErrorCd.ToString & " " & err.PublicErrorDc, "Benefit Inquiry", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    DisplayMessage("Default")
                End If
            Catch exp As FoodStructureException
                ' errHandler is declared inside the Try and is out of scope here, so the service
                ' is fetched again.
                Dim err As cErrorMessage = Me.WorkItem.Services.Get(Of TALMEBEX.ErrorMessageController.Interface.Services.IErrorMessageService)(True).GetErrorMessage(10135)
                Dim args As New List(Of String)
                If String.IsNullOrWhiteSpace(exp.Message) Then
                    args.Add(_defaultErrorMsg)
                Else
                    args.Add(exp.Message)
                End If
                err.PublicErrorDc = String.Format(err.PublicErrorDc, args.ToArray)
                MessageBox.Show(err.PublicErrorCd.ToString & " " & err.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            Catch ex As Exception
                Dim err As cErrorMessage = Me.WorkItem.Services.Get(Of TALMEBEX.ErrorMessageController.Interface.Services.IErrorMessageService)(True).GetErrorMessage(10120)
                Dim args As New List(Of String)
                ' Message 10120 takes the exception text as {0} and ErrorMessage as {1}.
                args.Add(ex.Message)
                args.Add(ErrorMessage)
                err.PublicErrorDc = String.Format(err.PublicErrorDc, args.ToArray)
                MessageBox.Show(err.PublicErrorCd.ToString & " " & err.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            Finally
                ' Unlocks the mouse and resets the reader prompt on every path, after success,
                ' after an early Exit Sub, or after an exception.
                UnLockMouse()
                DisplayMessage("Default")
            End Try
        End If
    End Sub

#Region "Card Balance Correction"
    ''' <summary>
    ''' Runs on the UI thread when "CardBalanceCorrection" is published; the preparation steps match
    ''' OnCardBenefitInquiry, up to the card lookup.
    ''' </summary>
    <EventSubscription("CardBalanceCorrection", Thread:=ThreadOption.UserInterface)>
    Public Sub OnCardBalanceCorrection(ByVal sender As Object, ByVal e As EventArgs)
        ' Declared outside the Try so the read demographics stay available to the transaction and
        ' print calls in the later nested branches.
        Dim demographicData As Demographics = Nothing
        If Not _readerVerified Then
            _readerVerified = CardReaderIsReady()
        End If
        If _readerVerified Then
            Try
                LockMouse()
                CheckForEDISReset()
                Dim errHandler As TALMEBEX.ErrorMessageController.Interface.Services.IErrorMessageService = Me.WorkItem.Services.Get(Of TALMEBEX.ErrorMessageController.Interface.Services.IErrorMessageService)(True)
                If IsNothing(_edis) Then
                    If String.IsNullOrWhiteSpace(_edisService.InitializeEDIS) Then
                        _edis = _edisService.EDIS
                    End If
                    SetCardReaderText()
                End If
                If Not IsNothing(_edis) Then
                    DisplayMessage("Insert_Card")
                    Dim PAN As String = _edisService.ReadPAN("ENGL", ValidPANBIN, ValidPANType)
                    Dim ReadCardNumber As Decimal = Nothing
                    ' Here the parsed ReadCardNumber is used later, both for the unsent-benefits
                    ' check and for the GetEBTCardByCardNumber lookup.
                    If PAN.Length > 0 AndAlso Decimal.TryParse(PAN, ReadCardNumber) Then
                        Dim sameEU As Boolean = IsSameEU(PAN)
                        Dim cardData As SelectPANData = SearchForPAN(PAN, Not sameEU)
                        ' Unlike the inquiry, a correction needs a stored card record; without
                        ' one, the operator is told the card does not exist.
                        If Not IsNothing(cardData) AndAlso Not IsNothing(cardData.EBTCard) Then
                            DisplayStatus("Checking for hot card...")
                            ' A correction is refused when the card is hot or the EU has
                            ' unsent benefits; the hot-card message below is for a hot card
                            ' only, as the unsent-benefits check shows its own.
                            If Not cardData.EBTCard.IsAHotCard AndAlso Not DoesEUHaveUnsentBenefits(ReadCardNumber, cardData.BenefitFamilyDatasetEntity) Then
                                ' When _readCardAgain is set, it is cleared and the card is looked
                                ' up again, so the cardData used below, including incomeFamily,
                                ' comes from the fresh lookup.
                                If _readCardAgain Then
                                    _readCardAgain = False
                                    cardData = SearchForPAN(PAN, Not sameEU)
                                End If
                                DisplayMessage("Read_Data")
                                Dim cardStateData As CardState = _edis.ReadCardState
                                ' Uses the same StatusChangeReason filter as the inquiry; a
                                ' rejected state shows message 4844 with ErrorMessage appended.
                                If Not IsNothing(cardStateData) AndAlso cardStateData.StatusChangeReason <> "1" AndAlso cardStateData.StatusChangeReason <> "12" Then
                                    DisplayMessage("Read_Data")
                                    demographicData = _edis.ReadDemographics
                                    ' Unreadable demographics or a FamilyID of zero or less
                                    ' stop the correction with error 10134, formatted with the
                                    ' EDIS service's own error text.
                                    If demographicData IsNot Nothing AndAlso demographicData.FamilyID > 0 Then
                                        Dim dateOfBenefits As Date
                                        DisplayMessage("Read_Data")
                                        Dim foodData As List(Of BenefitsData) = _edis.ReadBenefits
                                        ' The list read from the card is passed to
                                        ' ReplicateBenefits before any period is picked out of it.
                                        ReplicateBenefits(foodData)
                                        Dim CurrentMonthBenefits As BenefitsData = Nothing
                                        ' Builds the start of the current period from today's year
                                        ' and month with PeriodStartDay as the day; for example,
                                        ' PeriodStartDay 15 gives the 15th of this month.
                                        Dim FilterDate As Date = New DateTime(Date.Today.Year, Date.Today.Month, PeriodStartDay)
                                        ' One timestamp is taken here and reused for a synthesized
                                        ' period, for the adjusted entry and for the transaction,
                                        ' so all three carry the same issue time.
                                        dateOfBenefits = Date.Now
                                        ' Only month and year are compared, so the day in
                                        ' StartDate does not matter; if several entries share the
                                        ' month, the first in card order is taken.
                                        CurrentMonthBenefits = foodData.Where(Function(f) CDate(f.StartDate).Month = FilterDate.Month AndAlso CDate(f.StartDate).Year = FilterDate.Year).FirstOrDefault
                                        ' When the card holds nothing for this period, a blank
                                        ' entry is built. With PeriodStartDay 15 it runs from the
                                        ' 15th to the 14th of next month, and with day 1 to the
                                        ' month's last day. It has empty item lists, and IssueTime
                                        ' is in HHmm form, so 14:05 becomes "1405".
                                        If CurrentMonthBenefits Is Nothing Then
                                            CurrentMonthBenefits = New BenefitsData
                                            CurrentMonthBenefits.StartDate = FilterDate.ToShortDateString
                                            CurrentMonthBenefits.EndDate = FilterDate.AddMonths(1).AddDays(-1).ToShortDateString
                                            CurrentMonthBenefits.IssueDate = dateOfBenefits.ToShortDateString
                                            CurrentMonthBenefits.IssueTime = dateOfBenefits.ToString("HHmm")
                                            CurrentMonthBenefits.ItemCode = New List(Of String)
                                            CurrentMonthBenefits.AvailableUnits = New List(Of String)
                                        End If
                                        If Not CurrentMonthBenefits Is Nothing Then
                                            ' The popup is shown in the "ModalWindows" workspace,
                                            ' and its Overwrite, BenefitsOnCard, Reason and
                                            ' Comment are read right after Show returns.
                                            Dim smartPartInfo As ISmartPartInfo = New DialogSmartPartInfo
                                            smartPartInfo.Title = "Card Balance Correction"
                                            Dim viewObject As CardBalanceCorrectionPopup = WorkItem.SmartParts.AddNew(Of CardBalanceCorrectionPopup)()
                                            viewObject.DemographicsOnCard = demographicData
                                            viewObject.BenefitsOnCard = CurrentMonthBenefits
                                            viewObject.CardNumber = PAN
                                            ' The same fAdjusts object is handed to the popup and
                                            ' later to WriteFoodAdjustmentTransaction.
                                            Dim fAdjusts As New ClientList(Of cEBTAdjustmentFood)
                                            viewObject.FoodAdjustments = fAdjusts
                                            ' Overwrite starts False and is read back after the
                                            ' dialog; only True leads to any change in the list,
                                            ' on the card or in the transaction record.
                                            Dim overwrite As Boolean = False
                                            viewObject.Overwrite = overwrite
                                            If Not IsNothing(cardData.EBTCard) Then
                                                viewObject.IncomeFamily = cardData.incomeFamily
                                            End If
                                            ' The mouse lock is lifted only while the dialog is
                                            ' open; TempReLockMouse restores it before any write.
                                            TempUnLockMouse()
                                            ' The adjustment XML is built before the dialog opens,
                                            ' from the same object the popup receives as
                                            ' BenefitsOnCard.
                                            Dim AdjustmentXMLDoc As XmlDocument = CreateAdjustmentXML(CurrentMonthBenefits)
                                            Me.WorkItem.Workspaces("ModalWindows").Show(viewObject, smartPartInfo)
                                            overwrite = viewObject.Overwrite
                                            Dim aReason As String = String.Empty
                                            Dim aComment As String = String.Empty
                                            If overwrite Then
                                                ' The edited entry is stamped with the timestamp
                                                ' taken before the dialog, not with the time the
                                                ' dialog closed.
                                                Dim AdjustedBenefits As BenefitsData = viewObject.BenefitsOnCard
                                                aReason = viewObject.Reason
                                                aComment = viewObject.Comment
                                                If Not AdjustedBenefits Is Nothing Then
                                                    AdjustedBenefits.IssueDate = dateOfBenefits.ToShortDateString
                                                    AdjustedBenefits.IssueTime = dateOfBenefits.ToString("HHmm")
                                                End If
                                                ' The entry for the period is removed only if it
                                                ' came from the card; a blank entry built above is
                                                ' not in the list.
                                                If foodData.Contains(CurrentMonthBenefits) Then
                                                    foodData.Remove(CurrentMonthBenefits)
                                                End If
                                                ' Units are summed with Val, so "3" and "2" give 5,
                                                ' and empty lists or all zeros give 0. A zero total
                                                ' replaces both lists with one unit "0" under item
                                                ' code "1", so the card never receives an entry with
                                                ' empty lists.
                                                If CLng(AdjustedBenefits.AvailableUnits.Select(Function(s) Val(s)).Sum) = 0 Then
                                                    AdjustedBenefits.AvailableUnits.Clear()
                                                    AdjustedBenefits.ItemCode.Clear()
                                                    AdjustedBenefits.AvailableUnits.Add("0")
                                                    AdjustedBenefits.ItemCode.Add("1")
                                                End If
                                                foodData.Add(AdjustedBenefits)
                                                ' Entries are ordered by the date of StartDate before
                                                ' the list is written back to the card.
                                                foodData = foodData.OrderBy(Function(Item) CDate(Item.StartDate)).ToList
                                            End If
                                            TempReLockMouse()
                                            ' The popup is removed from SmartParts whether or not
                                            ' the user chose to overwrite.
                                            Me.WorkItem.SmartParts.Remove(viewObject)
                                            If overwrite Then
                                                ' Writes follow a fixed order: card state first,
                                                ' then the transaction, then the benefits. Blank
                                                ' return texts mean success, and a card-state
                                                ' failure shows 10106 with ErrorMessage appended.
                                                Dim returnValue As String = _edis.UpdateCardState
                                                If String.IsNullOrWhiteSpace(returnValue) Then
                                                    DisplayStatus("Saving Card Data and writing xml...")
                                                    ' The lookup fills the service, and the result is
                                                    ' read through EBTCardDataSetEntity afterwards, so
                                                    ' these two lines must stay in this order.
                                                    _clinicServicesDataService.GetEBTCardByCardNumber(ReadCardNumber)
                                                    Dim EBTCardDatasetEntity As cEBTCardDataSetEntity = _clinicServicesDataService.EBTCardDataSetEntity
                                                    ' Benefits are written to the card only after the
                                                    ' transaction returns ReturnCode.Success; otherwise
                                                    ' message 10113 is shown and the card keeps its old
                                                    ' benefits.
                                                    If WriteFoodAdjustmentTransaction(PAN, demographicData.FamilyID, fAdjusts, EBTCardDatasetEntity, AdjustmentXMLDoc, aReason, aComment, dateOfBenefits) = ReturnCode.Success Then
                                                        DisplayMessage("Write_Data")
                                                        Dim returnStringValue As String = _edis.WriteBenefits(foodData)
                                                        If String.IsNullOrWhiteSpace(returnStringValue) Then
                                                            ' The corrected benefits are printed only after the
                                                            ' card write succeeded, and success is then
                                                            ' confirmed with message 10105.
                                                            PrintSmartCardBenefits(PAN, Nothing, demographicData)
                                                            Dim err As cErrorMessage = errHandler.GetErrorMessage(10105)
                                                            MessageBox.Show(err.PublicErrorCd.ToString & " " & err.PublicErrorDc, "Card Balance Correction", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                        Else
                                                            Dim err As cErrorMessage = errHandler.GetErrorMessage(10113)
                                                            ' Message 10113 takes ErrorMessage as {0}, for both
                                                            ' a failed card write and a failed transaction.
                                                            err.PublicErrorDc = String.Format(err.PublicErrorDc, ErrorMessage)
                                                            MessageBox.Show(err.PublicErrorCd.ToString & " " & err.PublicErrorDc, "Card Balance Correction", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                        End If
                                                    Else
                                                        Dim err As cErrorMessage = errHandler.GetErrorMessage(10113)
                                                        err.PublicErrorDc = String.Format(err.PublicErrorDc, ErrorMessage)
                                                        MessageBox.Show(err.PublicErrorCd.ToString & " " & err.PublicErrorDc, "Card Balance Correction", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                    End If
                                                Else
                                                    Dim err As cErrorMessage = errHandler.GetErrorMessage(10106)
                                                    MessageBox.Show(err.PublicErrorCd.ToString & " " & err.PublicErrorDc & " " & ErrorMessage, "Card Balance Correction", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                End If
                                            End If
                                        End If
                                    Else
                                        Dim err As cErrorMessage = errHandler.GetErrorMessage(10134)
                                        ' The text comes from the EDIS service's ErrorMessage, not
                                        ' from the controller's own ErrorMessage used elsewhere.
                                        err.PublicErrorDc = String.Format(err.PublicErrorDc, _edisService.ErrorMessage)
                                        MessageBox.Show(err.PublicErrorCd.ToString & " " & err.PublicErrorDc, "Card Balance Correction", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    End If
                                Else
                                    Dim errCardType As cErrorMessage = errHandler.GetErrorMessage(4844)
                                    errCardType.PublicErrorDc &= ErrorMessage
                                    MessageBox.Show(errCardType.PublicErrorCd.ToString & " " & errCardType.PublicErrorDc, "Card Balance Correction", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If
                            ElseIf cardData.EBTCard.IsAHotCard Then
                                DisplayStatus("Card is a hot card. Correction not allowed")
                                ' DoEvents lets the status bar repaint before the modal MessageBox
                                ' blocks the UI thread.
                                Application.DoEvents()
                                MessageBox.Show("Card is a hot card. Correction not allowed", "Card Balance Correction", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End If
                        Else
                            DisplayStatus("Card does not exist to do Card Balance Correction")
                            ' Same repaint step as above, so the status text is visible behind the
                            ' message box.
                            Application.DoEvents()
                            MessageBox.Show("Card does not exist to do Card Balance Correction", "Card Balance Correction", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Else
                        ' Same split as in the inquiry between a card refused for BIN or type and
                        ' a card number that could not be read.
                        If _edisService.InvalidCardForSystem Then
                            MessageBox.Show("Card has invalid BIN or Type, Valid BIN - " & ValidPANBIN & ", Valid Type - " & ValidPANType & " for the system " & SystemName, "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Else
                            Dim err As cErrorMessage = errHandler.GetErrorMessage(10104)
                            err.PublicErrorDc &= ErrorMessage
                            MessageBox.Show(err.PublicErrorCd.ToString & " " & err.PublicErrorDc, "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    End If
                Else
                    Dim err As cErrorMessage = errHandler.GetErrorMessage(4844)
                    err.PublicErrorDc &= ErrorMessage
                    MessageBox.Show(err.PublicErrorCd.ToString & " " & err.PublicErrorDc, "Benefit Inquiry", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    DisplayMessage("Default")
                End If
            Catch exp As FoodStructureException
                Dim err As cErrorMessage = Me.WorkItem.Services.Get(Of TALMEBEX.ErrorMessageController.Interface.Services.IErrorMessageService)(True).GetErrorMessage(10135)
                Dim args As New List(Of String)
                If String.IsNullOrWhiteSpace(exp.Message) Then
                    args.Add(_defaultErrorMsg)
                Else
                    args.Add(exp.Message)
                End If
                err.PublicErrorDc = String.Format(err.PublicErrorDc, args.ToArray)
                MessageBox.Show(err.PublicErrorCd.ToString & " " & err.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch ex As Exception
                ' The status text is set before the dialog, because MessageBox blocks until the
                ' operator closes it.
                DisplayStatus("Card data update failed")
                Dim err As cErrorMessage = Me.WorkItem.Services.Get(Of TALMEBEX.ErrorMessageController.Interface.Services.IErrorMessageService)(True).GetErrorMessage(10120)
                Dim args As New List(Of String)
                args.Add(ex.Message)
                args.Add(ErrorMessage)
                err.PublicErrorDc = String.Format(err.PublicErrorDc, args.ToArray)
                MessageBox.Show(err.PublicErrorCd.ToString & " " & err.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' Releases the mouse and restores the prompt on every path, including after the
                ' modal popup and after failed writes.
                UnLockMouse()
                DisplayMessage("Default")
            End Try
        End If
    End Sub
#End Region
#End Region

End Class
