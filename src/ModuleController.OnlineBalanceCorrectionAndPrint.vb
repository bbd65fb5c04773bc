' Handles three online EBT actions raised through the event broker on the UI thread: correcting a
' card's benefit balance, printing the current balance, and printing benefits that were just
' issued. Each handler takes a 16-character PAN, finds the household with IsSameEU and
' SearchForPAN, and fills a Demographics from the SelectPANData. Each one ends with
' EDISBenefitsToTALMEBEX and PrintCardBenefitsReceipt. The correction queries the host, reads the
' shared _onlineBenefits list, and shows a modal popup for editing the current period. It then
' records the adjustment locally, debits the old balance, credits the edited one, and completes
' the record only when both host calls succeed. Every handler restores mouse input and the "Ready"
' status in its Finally block.
Imports EBTCardReader.ModuleConstants
Imports EDIS
Imports EDISDataDefinitions
Imports ClinicServices.Shared
Imports ClinicServices.Shared.ModuleConstants
Imports SystemAdmin.Shared.ModuleConstants

Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.EventController
Imports System.Threading
Imports EBTCardReader.Interface
Imports LoginController.Interface
Imports LoginController.Interface.Services
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports Infrastructure.Control
Imports ClinicServices.Shared.BusinessEntities
Imports TALMEBEX.MessageBoardModule.BusinessEntities
Imports SystemAdmin.Shared
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.LAClinicCountiesController.Interface
Imports TALMEBEX.LAClinicCountiesController.Interface.BusinessEntities
Imports TALMEBEX.LAClinicCountiesController.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.Events
Imports TALMEBEX.Infrastructure.Interface.ErrorController
Imports TALMEBEX.Infrastructure.Interface.ErrorController.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services.ClinicServices
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services.BaseData

Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.SmartParts
Imports Microsoft.Practices.CompositeUI.WinForms
Imports System.Security.Principal
Imports SystemAdmin.Shared.Common
Imports EBTHostController.Interface
Imports System.Xml
Imports System.Xml.Serialization

Partial Public Class ModuleController
    Inherits WorkItemController

#Region "Private Member Variables"
#End Region

    ''' <summary>
    ''' The correction runs in this order: resolve the card, check for unsent benefits, query the
    ''' host balance, pick the current period, edit it in the popup, record the adjustment, send the
    ''' debit and then the credit, complete the record, and print.
    ''' </summary>
    <EventSubscription("CardBalanceCorrectionOnline", Thread:=ThreadOption.UserInterface)>
    Public Sub OnCardBalanceCorrectionOnline(sender As Object, e As EventArgs)

        ' Reused for the balance query, the debit and the credit; each value is passed to
        ' GetHostErrorMessage and IsValidHostResponse.
        Dim hostReturnCode As String
        ' Stays empty unless SearchForPAN returns a household, income family and card together.
        ' While it is empty, message 10134 is shown instead of a correction.
        Dim houseHoldID As String = String.Empty
        Dim cardNumber As String = String.Empty

        Dim incFamId As Guid? = Nothing
        Dim selPan As New SelectPANData
        Dim dgs As New Demographics
        ' Holds the periods printed on the receipt. It is filled only when the user confirms an
        ' overwrite in the popup.
        Dim benefitEntity As List(Of BenefitsData) = New List(Of BenefitsData)

        Dim errService As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)

        ' Set only when the debit or credit returns an invalid response that is not a timeout. It
        ' triggers a second unsent-benefits check near the end.
        Dim errorOccured As Boolean = False

        LockMouse()

        Try
            Dim PAN As String = GetOnlinePAN(False, False)
            ' A PAN that is blank or of any other length skips every branch and falls to Done.
            If Not String.IsNullOrWhiteSpace(PAN) AndAlso PAN.Length = 16 Then
                ' Starts True and is handed to every GetHostErrorMessage call in this method.
                Dim doNotRollback As Boolean = True
                Dim sameEU As Boolean = IsSameEU(PAN)

                ' CType to Decimal throws on a non-numeric PAN; the exception leaves through
                ' Finally.
                selPan = SearchForPAN(CType(PAN, Decimal), Not sameEU)

                If selPan.incFID.HasValue Then
                    If selPan.householdID.HasValue AndAlso selPan.incomeFamily IsNot Nothing AndAlso selPan.EBTCard IsNot Nothing Then
                        ' UnLockMouse is called before each message so the user can dismiss it;
                        ' Finally unlocks again on the way out.
                        If Not selPan.IsIncFamActive Then
                            UnLockMouse()
                            ShowInactiveEUMessage()
                            Return
                        ElseIf CheckForInactiveHotCard(selPan.EBTCard) Then
                            UnLockMouse()
                            ShowHotCardMessage("Account Balance Correction")
                            Return
                        End If


                        cardNumber = selPan.eWICCardNr.Value

                        ' A non-empty houseHoldID is what the next branch uses to mean the card
                        ' was resolved.
                        houseHoldID = selPan.householdID.Value.ToString
                        incFamId = selPan.incFID.Value
                    End If
                End If

                If Not String.IsNullOrWhiteSpace(houseHoldID) Then
                    ' This numeric form of the card number is used both by the unsent-benefits
                    ' checks and by GetEBTCardByCardNumber.
                    Dim ccNr As Decimal = Convert.ToDecimal(cardNumber)

                    If selPan.EBTCard IsNot Nothing Then
                        ' When unsent benefits exist, the whole correction is skipped. No host
                        ' call is made and no popup is shown.
                        If DoesEUHaveUnsentBenefits(ccNr, selPan.BenefitFamilyDatasetEntity) Then
                            GoTo Done
                        End If

                        ' The flag is cleared before the search is repeated, so one request causes
                        ' exactly one refresh.
                        If _readCardAgain Then
                            _readCardAgain = False
                            selPan = SearchForPAN(CType(PAN, Decimal), Not sameEU)
                        End If

                        DisplayStatus("Querying EBT Host")

                        ' The query result decides whether to go on; the period data are then read
                        ' from _onlineBenefits.
                        hostReturnCode = GetBenefitBalance(houseHoldID, incFamId, cardNumber, selPan.Agency, selPan.Clinic)

                        Dim hostErrorMessage As String = GetHostErrorMessage(hostReturnCode, doNotRollback)
                        ' An invalid response stops the correction here. A valid response that
                        ' still carries a message only shows it and goes on.
                        If Not IsValidHostResponse(hostReturnCode) Then
                            MessageBox.Show(hostErrorMessage, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        ElseIf Not String.IsNullOrWhiteSpace(hostErrorMessage) Then
                            MessageBox.Show(hostErrorMessage, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If

                        Dim issuedBenefits As BenefitsData = Nothing

                        ' Example: with PeriodStartDay 1, any day of a month gives the first day
                        ' of that month as the period start.
                        Dim curBenefitDate As DateTime = New Date(Date.Today.Year, Date.Today.Month, PeriodStartDay)
                        dgs.FamilyID = selPan.householdID.Value
                        dgs.HeadOfHouseholdFirstName = selPan.hohFirstName
                        dgs.HeadOfHouseholdLastName = selPan.hohLastName
                        ' Only the first character of the middle name is kept, and the initial is
                        ' left unset when the name is blank. The print handlers copy the full
                        ' middle name instead.
                        If Not String.IsNullOrWhiteSpace(selPan.hohMiddleName) Then
                            dgs.HeadOfHouseholdMiddleInitial = selPan.hohMiddleName.Substring(0, 1)
                        End If

                        ' With "CDP", a period must also match the unique benefit ID (IssuingSiteID),
                        ' and the highest IssuingSiteID wins. Otherwise the first matching entry in
                        ' list order is used. The host sends no issue date, so none is compared.
                        If _emulatorSubDir = "CDP" Then
                            Dim siteIds = GetUniqueBenefitID(curBenefitDate.Date, selPan.incomeFamily)
                            issuedBenefits = (From hc In _onlineBenefits
                                              Where DateValue(hc.StartDate) = curBenefitDate.Date AndAlso
                                              siteIds.Contains(Convert.ToInt64(hc.IssuingSiteID))
                                              Order By hc.IssuingSiteID Descending
                                              ).FirstOrDefault
                        Else
                            issuedBenefits = (From hc In _onlineBenefits
                                              Where DateValue(hc.StartDate) = curBenefitDate.Date
                                              ).FirstOrDefault
                        End If

                        ' When the host has no period for this start, an empty one is built. Its
                        ' end date is one month later minus one day, so with a start on day 1 it
                        ' is the month's last day.
                        If issuedBenefits Is Nothing Then
                            Dim curDate As DateTime = Today

                            issuedBenefits = New BenefitsData
                            issuedBenefits.StartDate = curBenefitDate.ToShortDateString
                            issuedBenefits.EndDate = curBenefitDate.AddMonths(1).AddDays(-1).ToShortDateString
                            issuedBenefits.IssueDate = curDate.Date.ToShortDateString
                            ' IssueTime is hours and minutes in 24-hour form, so 14:05 becomes
                            ' "1405".
                            issuedBenefits.IssueTime = String.Format("{0:HHmm}", curDate)
                            ' Empty item and unit lists make the later debit be skipped.
                            issuedBenefits.ItemCode = New List(Of String)
                            issuedBenefits.AvailableUnits = New List(Of String)
                        End If

                        ' Copy of the pre-edit balance, used as the debit. The item and unit lists
                        ' are new lists filled by index, so later edits to issuedBenefits' lists
                        ' do not reach this copy.
                        Dim adjustmentEDIS As New BenefitsData
                        With adjustmentEDIS
                            .StartDate = issuedBenefits.StartDate
                            .EndDate = issuedBenefits.EndDate
                            .IssueDate = issuedBenefits.IssueDate
                            .IssueTime = issuedBenefits.IssueTime
                            .IssuingSiteID = issuedBenefits.IssuingSiteID
                            .ItemCode = New List(Of String)
                            For j As Integer = 0 To issuedBenefits.ItemCode.Count - 1
                                .ItemCode.Insert(j, issuedBenefits.ItemCode(j))
                            Next
                            .AvailableUnits = New List(Of String)
                            For j As Integer = 0 To issuedBenefits.AvailableUnits.Count - 1
                                .AvailableUnits.Insert(j, issuedBenefits.AvailableUnits(j))
                            Next
                        End With

                        If issuedBenefits IsNot Nothing Then

                            Dim balanceCorrectionPopUpSettings As WindowSmartPartInfo = New TALMEBEX.Infrastructure.Library.UI.DialogSmartPartInfo
                            balanceCorrectionPopUpSettings.Title = "Account Balance Correction"

                            ' Created as a smart part of this WorkItem and removed again after
                            ' Show returns. Its properties are still read after removal.
                            Dim balanceCorrectionPopUp As CardBalanceCorrectionPopup = WorkItem.SmartParts.AddNew(Of CardBalanceCorrectionPopup)()
                            balanceCorrectionPopUp.DemographicsOnCard = dgs
                            balanceCorrectionPopUp.BenefitsOnCard = issuedBenefits
                            balanceCorrectionPopUp.CardNumber = cardNumber

                            ' Starts empty and is given to the popup. The same list is later
                            ' passed to WriteFoodAdjustmentTransaction, so whatever the popup adds
                            ' is what gets recorded.
                            Dim foodAdjustments As ClientList(Of cEBTAdjustmentFood) = New ClientList(Of cEBTAdjustmentFood)()
                            balanceCorrectionPopUp.FoodAdjustments = foodAdjustments

                            ' The popup's Overwrite value, read after Show returns, is the only
                            ' signal to apply the correction. When it is False, nothing is sent to
                            ' the host and nothing is printed.
                            Dim overwrite As Boolean = False
                            balanceCorrectionPopUp.Overwrite = overwrite
                            balanceCorrectionPopUp.IncomeFamily = selPan.incomeFamily

                            ' Mouse input is let through only while the modal popup is open; it is
                            ' locked again by TempReLockMouse once it closes.
                            TempUnLockMouse()
                            ' Taken before the popup opens, so the XML reflects the balance as it
                            ' was before any edit; it is stored with the adjustment.
                            Dim oldFile As XmlDocument = CreateAdjustmentXML(issuedBenefits)

                            WorkItem.Workspaces("ModalWindows").Show(balanceCorrectionPopUp, balanceCorrectionPopUpSettings)

                            overwrite = balanceCorrectionPopUp.Overwrite

                            Dim reason As String = String.Empty
                            Dim comment As String = String.Empty
                            If overwrite Then
                                Dim currentCred As BenefitsData = balanceCorrectionPopUp.BenefitsOnCard

                                reason = balanceCorrectionPopUp.Reason
                                comment = balanceCorrectionPopUp.Comment

                                ' The receipt list is built from the edited period plus one entry
                                ' for each other start date in _onlineBenefits, keeping the first
                                ' in list order. Example: with online periods A (edited), B, B2
                                ' and B3 where all three Bs share one date, the list holds the
                                ' edited A and B.
                                If benefitEntity.Contains(issuedBenefits) Then
                                    benefitEntity.Remove(issuedBenefits)
                                End If
                                benefitEntity.Add(currentCred)

                                Dim onlineAddArray As New List(Of DateTime)
                                For Each balEntity As BenefitsData In _onlineBenefits
                                    ' DateTime.Parse reads the stored short-date strings with the
                                    ' current culture, the same way ToShortDateString wrote them.
                                    If DateTime.Parse(balEntity.StartDate).Date <> DateTime.Parse(issuedBenefits.StartDate).Date Then
                                        If Not onlineAddArray.Contains(DateTime.Parse(balEntity.StartDate).Date) Then
                                            onlineAddArray.Add(DateTime.Parse(balEntity.StartDate).Date)
                                            benefitEntity.Add(balEntity)
                                        End If
                                    End If
                                Next
                                ' OrderBy compares StartDate as text; the final order comes from
                                ' the comparer sort below.
                                benefitEntity = benefitEntity.OrderBy(Function(Item) Item.StartDate).ToList
                            End If

                            TempReLockMouse()
                            ' The smart part is removed here, but its BenefitsOnCard is still used
                            ' later for the site ID and the credit.
                            WorkItem.SmartParts.Remove(balanceCorrectionPopUp)
                            Dim response As String = String.Empty

                            If overwrite Then

                                ' This sort decides the final order (oldest first). The edited period
                                ' gets the transaction ID and is sent as the credit.
                                benefitEntity.Sort(New BenefitsDateComparer)

                                DisplayStatus("Saving Benefit Data and writing xml...")

                                ' The lookup loads the card into EBTCardDataSetEntity, which the
                                ' next line reads.
                                _clinicServicesDataService.GetEBTCardByCardNumber(ccNr)
                                Dim ebtCard As cEBTCardDataSetEntity = _clinicServicesDataService.EBTCardDataSetEntity
                                ' The adjustment is recorded before any host call. It is completed by
                                ' UpdateFoodAdjustmentTransaction only when the host updates succeed.
                                Dim adjustmentUniqueNr As Integer = WriteFoodAdjustmentTransaction(cardNumber, dgs.FamilyID, foodAdjustments, ebtCard, oldFile, reason, comment)

                                ' Example: adjustmentUniqueNr 1234 becomes "0000001234", and without "CDP" the
                                ' debit's site ID becomes "990000001234".
                                Dim paddedSiteId As String = adjustmentUniqueNr.ToString.PadLeft(10, "0"c)

                                If _emulatorSubDir <> "CDP" Then
                                    adjustmentEDIS.IssuingSiteID = "99" & paddedSiteId
                                End If

                                ' The credit carries the unpadded number, for example "1234",
                                ' while the debit keeps the copied or "99"-prefixed ID.
                                balanceCorrectionPopUp.BenefitsOnCard.IssuingSiteID = adjustmentUniqueNr.ToString

                                Dim benefitSuccess As Boolean = True

                                ' The debit is skipped when the old balance has no items or units, as
                                ' with the empty period made above when the host has none.
                                If adjustmentEDIS.AvailableUnits.Count > 0 AndAlso adjustmentEDIS.ItemCode.Count > 0 Then
                                    DisplayStatus("Debiting Benefit Balance")

                                    ' The debit uses code "003" and sends the pre-edit copy rather
                                    ' than the popup's object.
                                    hostReturnCode = AdjustBenefitBalance(houseHoldID, incFamId, cardNumber, selPan.Agency, selPan.Clinic, "003", adjustmentEDIS)

                                    hostErrorMessage = GetHostErrorMessage(hostReturnCode, doNotRollback)

                                    ' A timeout does not count as a failure here. If it comes with
                                    ' a message, the ElseIf branch sets benefitSuccess to False
                                    ' but leaves errorOccured False, so the end check is not
                                    ' repeated.
                                    If Not IsValidHostResponse(hostReturnCode) AndAlso Not IsTimeout(hostReturnCode) Then
                                        MessageBox.Show(hostErrorMessage, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                        ' When doNotRollback comes back False, the correction stops
                                        ' before the credit, the transaction update and the
                                        ' unsent-benefits check.
                                        If Not doNotRollback Then
                                            Return
                                        End If
                                        ' A failed debit blocks the credit and the transaction
                                        ' update, but the receipt step still shows 10113.
                                        benefitSuccess = False
                                        errorOccured = True
                                    ElseIf Not String.IsNullOrWhiteSpace(hostErrorMessage) Then
                                        benefitSuccess = False
                                        MessageBox.Show(hostErrorMessage, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    End If
                                End If

                                Dim newIssuedInfo As BenefitsData = balanceCorrectionPopUp.BenefitsOnCard
                                ' The credit is sent only if at least one unit parses to a
                                ' positive number. Example: "0", "" and "2.5" count as non-empty,
                                ' while all "0" does not, and then no credit is sent yet the
                                ' update and receipt still follow.
                                Dim emptyBenefits As Boolean = True
                                Dim units As Decimal
                                For Each abu As String In newIssuedInfo.AvailableUnits
                                    If Not String.IsNullOrWhiteSpace(abu) AndAlso Decimal.TryParse(abu, units) AndAlso units > 0 Then
                                        emptyBenefits = False
                                        Exit For
                                    End If
                                Next

                                If emptyBenefits = False And benefitSuccess Then
                                    DisplayStatus("Crediting Benefit Balance")

                                    ' The credit uses code "001" with the popup's edited period.
                                    hostReturnCode = AdjustBenefitBalance(houseHoldID, incFamId, cardNumber, selPan.Agency, selPan.Clinic, "001", newIssuedInfo)

                                    hostErrorMessage = GetHostErrorMessage(hostReturnCode, doNotRollback)

                                    If Not IsValidHostResponse(hostReturnCode) AndAlso Not IsTimeout(hostReturnCode) Then
                                        MessageBox.Show(hostErrorMessage, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                        benefitSuccess = False
                                        errorOccured = True
                                    ElseIf Not String.IsNullOrWhiteSpace(hostErrorMessage) Then
                                        MessageBox.Show(hostErrorMessage, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                        benefitSuccess = False
                                    End If
                                End If

                                ' Without this call the adjustment written before the host calls
                                ' stays as first recorded.
                                If benefitSuccess Then
                                    UpdateFoodAdjustmentTransaction(cardNumber, dgs.FamilyID, adjustmentUniqueNr)
                                End If


                                ' The receipt is printed only when neither the debit nor the credit
                                ' failed; otherwise 10113 is shown.
                                If String.IsNullOrWhiteSpace(response) Then
                                    If benefitSuccess Then
                                        ' The receipt is built from benefitEntity after the
                                        ' comparer sort, not from the host's raw list.
                                        Dim cardData As cEBTCardBenefits = EDISBenefitsToTALMEBEX(benefitEntity, dgs, cardNumber)
                                        PrintCardBenefitsReceipt(cardData, selPan)
                                    Else
                                        Dim errMsg As cErrorMessage = errService.GetErrorMessage(10113)
                                        ' The description of 10113 is formatted with ErrorMessage
                                        ' before it is shown.
                                        errMsg.PublicErrorDc = String.Format(errMsg.PublicErrorDc, ErrorMessage)
                                        MessageBox.Show(errMsg.PublicErrorCd.ToString & " " & errMsg.PublicErrorDc, "Account Balance Correction", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    End If
                                Else
                                    Dim errMsg As cErrorMessage = errService.GetErrorMessage(10113)
                                    errMsg.PublicErrorDc = String.Format(errMsg.PublicErrorDc, ErrorMessage)
                                    MessageBox.Show(errMsg.PublicErrorCd.ToString & " " & errMsg.PublicErrorDc, "Account Balance Correction", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If
                            End If
                        End If

                        ' The result of this second check is not used; it runs only after a
                        ' non-timeout host failure.
                        If errorOccured AndAlso selPan.EBTCard IsNot Nothing Then
                            DoesEUHaveUnsentBenefits(ccNr, selPan.BenefitFamilyDatasetEntity)
                        End If

                    Else
                        DisplayStatus("Card does not exist to do Account Balance Correction")
                        Application.DoEvents()
                        MessageBox.Show("Card does not exist to do Account Balance Correction", "Account Balance Correction", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        GoTo Done
                    End If
                Else
                    ' Reached when SearchForPAN did not return all of household, income family and
                    ' card, including inactive-free cases with missing data.
                    Dim errMsg As cErrorMessage = errService.GetErrorMessage(10134)
                    errMsg.PublicErrorDc = String.Format(errMsg.PublicErrorDc)
                    MessageBox.Show(errMsg.PublicErrorCd.ToString & " " & errMsg.PublicErrorDc, "Account Balance Correction", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    GoTo Done
                End If
            End If

' All paths end here; a PAN that is not 16 characters comes straight here with no message.
Done:
        Finally
            ' Runs on every exit, the early Returns and an exception included, so the mouse is
            ' never left locked.
            UnLockMouse()
            DisplayStatus("Ready")
        End Try

    End Sub

    ''' <summary>
    ''' Prints the current benefits without changing the balance. The card is resolved as in the
    ''' correction, but there is no hot-card or unsent-benefits check, and a valid host response
    ''' with a message is printed without showing that message.
    ''' </summary>
    <EventSubscription("CardPrintBenefitsOnline", Thread:=ThreadOption.UserInterface)>
    Public Sub OnCardPrintBenefitsOnline(sender As Object, e As EventArgs)

        Dim hostReturnCode As String
        Dim houseHoldID As String = String.Empty
        Dim cardNumber As String = String.Empty
        Dim incFamId As Guid? = Nothing
        Dim selPan As New SelectPANData

        ' The status is set before the mouse is locked and before the PAN is read.
        DisplayStatus("Querying EBT Host")

        LockMouse()

        Try
            Dim PAN As String = GetOnlinePAN(False, False)

            If Not String.IsNullOrWhiteSpace(PAN) AndAlso PAN.Length = 16 Then

                Dim sameEU As Boolean = IsSameEU(PAN)

                selPan = SearchForPAN(CType(PAN, Decimal), Not sameEU)

                ' And evaluates both HasValue checks; neither one has side effects.
                If selPan.incFID.HasValue And selPan.householdID.HasValue Then
                    If Not selPan.IsIncFamActive Then
                        UnLockMouse()
                        ShowInactiveEUMessage()
                        ' Exit Try still runs Finally, so the status returns to "Ready".
                        Exit Try
                    End If

                    cardNumber = selPan.eWICCardNr.Value

                    houseHoldID = selPan.householdID.Value.ToString
                    incFamId = selPan.incFID.Value
                End If
            End If


            If Not String.IsNullOrWhiteSpace(houseHoldID) Then
                hostReturnCode = GetBenefitBalance(houseHoldID, incFamId, cardNumber, selPan.Agency, selPan.Clinic)
                ' Declared only to satisfy GetHostErrorMessage; its value is not read afterwards
                ' here.
                Dim doNotRollback As Boolean = True
                Dim hostErrorMessage As String = GetHostErrorMessage(hostReturnCode, doNotRollback)

                If IsValidHostResponse(hostReturnCode) Then

                    ' The receipt data come from GetMostRecentBenefits on the income family; the
                    ' host query only decides whether printing happens.
                    Dim associatedBenefits As List(Of BenefitsData) = GetMostRecentBenefits(selPan.incomeFamily)
                    Dim dgs As New Demographics
                    dgs.FamilyID = selPan.householdID.Value
                    dgs.HeadOfHouseholdFirstName = selPan.hohFirstName
                    dgs.HeadOfHouseholdLastName = selPan.hohLastName
                    dgs.HeadOfHouseholdMiddleInitial = selPan.hohMiddleName


                    ' The first two characters of Clinic are matched against FIPSCode and the last
                    ' eight against TALMEBEXId.
                    Dim selClinicData As cClinicList = (From cl In _laService.GetLocalAgencyByFFID(selPan.Agency).cClinicListList.Where(Function(cl) cl.FIPSCode.ToString() = Left(selPan.Clinic, 2) And cl.TALMEBEXId = Right(selPan.Clinic, 8)) Select cl).FirstOrDefault()

                    ' Printing needs a clinic that matches the card's Agency and Clinic codes.
                    dgs.ClinicName = selClinicData.Name.Trim

                    Dim cardData As cEBTCardBenefits = EDISBenefitsToTALMEBEX(associatedBenefits, dgs, cardNumber)
                    PrintCardBenefitsReceipt(cardData, selPan)
                Else
                    MessageBox.Show(hostErrorMessage, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        Finally
            UnLockMouse()
            DisplayStatus("Ready")
        End Try
    End Sub

    ''' <summary>
    ''' Prints the benefit list passed in the event, for example just after an issue. No host query
    ''' is made and the card is not checked for inactive or hot status.
    ''' </summary>
    <EventSubscription("PrintJustIssuedBenefitsOnline", Thread:=ThreadOption.UserInterface)>
    Public Sub OnPrintJustIssuedBenefitsOnline(sender As Object, e As EventArgs(Of String, List(Of BenefitsData)))

        Dim houseHoldID As String = String.Empty
        Dim cardNumber As String = String.Empty
        Dim selPan As New SelectPANData

        Try
            DisplayStatus("Printing receipt")
            ' Exit Sub inside Try still runs Finally, which unlocks the mouse and sets "Ready"
            ' even though no lock was taken yet.
            If Not EBTDeliveryMode.IsEqual("Online") Then Exit Sub

            ' The event carries the PAN first and the benefit list to print second.
            Dim PAN As String = e.First
            Dim selBenefits As List(Of BenefitsData) = e.Second
            If Not String.IsNullOrWhiteSpace(PAN) AndAlso PAN.Length = 16 Then

                Dim sameEU As Boolean = IsSameEU(PAN)

                selPan = SearchForPAN(CType(PAN, Decimal), Not sameEU)

                ' When either value is missing, houseHoldID stays empty and nothing is printed.
                If selPan.incFID.HasValue And selPan.householdID.HasValue Then
                    cardNumber = selPan.eWICCardNr.Value
                    houseHoldID = selPan.householdID.Value.ToString
                End If
            End If


            If Not String.IsNullOrWhiteSpace(houseHoldID) Then
                ' The mouse is locked only once a household is found; Finally unlocks it on every
                ' path.
                LockMouse()
                Dim dgs As New Demographics
                dgs.FamilyID = selPan.householdID.Value
                dgs.HeadOfHouseholdFirstName = selPan.hohFirstName
                dgs.HeadOfHouseholdLastName = selPan.hohLastName
                dgs.HeadOfHouseholdMiddleInitial = selPan.hohMiddleName

                Dim selClinicData As cClinicList = (From cl In _laService.GetLocalAgencyByFFID(selPan.Agency).cClinicListList.Where(Function(cl) cl.FIPSCode.ToString() = Left(selPan.Clinic, 2) And cl.TALMEBEXId = Right(selPan.Clinic, 8)) Select cl).FirstOrDefault()

                dgs.ClinicName = selClinicData.Name.Trim

                ' The receipt uses the supplied list as given, with no ordering or filtering here.
                Dim cardData As cEBTCardBenefits = EDISBenefitsToTALMEBEX(selBenefits, dgs, cardNumber)
                PrintCardBenefitsReceipt(cardData, selPan)
            End If
        Finally
            UnLockMouse()
            DisplayStatus("Ready")
        End Try
    End Sub

End Class
