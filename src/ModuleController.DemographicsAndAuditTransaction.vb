' Prepares data for the EBT host and records card activity for the ModuleController work item.
' BuildDemographics fills an EDIS Demographics record from the current family, clinic and
' participants, and returns how many participant slots it filled. WriteAuditTransaction finds the
' clinic and local agency for an economic unit, adds a transaction to the matching EBT card and
' saves it, then points CurrentIncomeFamily at the family with that unit number. Card lookups go
' through _clinicServicesDataService, which exposes the result as EBTCardDataSetEntity, so each
' method reads that property right after the lookup. DisplayStatus and DisplayMessage publish text
' on the global StatusUpdate event topic, and DisplayMessage also sends some prompts to the EDIS
' device.
#Region "Imports Statements"
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Library.WebUtils
Imports TALMEBEX.Infrastructure.Layout

Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.WinForms
Imports Microsoft.Practices.CompositeUI.SmartParts

Imports System.Xml


Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Library.WorkflowLibrary

Imports TALMEBEX.EBTHostController.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports LogUtils = TALMEBEX.Infrastructure.Library.WebUtils.LogUtils

Imports TALMEBEX.SystemAdministration.Proxy.Services
Imports TALMEBEX.SystemAdministrationController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.Services

Imports TALMEBEX.ClinicArea.Proxy.Services
Imports TALMEBEX.LAClinicCountiesController.Interface.Services
Imports TALMEBEX.LAClinicCountiesController.Interface.BusinessEntities

Imports TALMEBEX.EDISController.Interface.Services

Imports TALMEBEX.CardReaderTextController.Interface.Services
Imports TALMEBEX.CardReaderTextController.Interface.BusinessEntities

Imports System.Reflection.MethodBase
Imports System.Transactions
Imports TALMEBEX.Infrastructure.Interface.WICTransactionScopeExtensions
Imports TALMEBEX.UserController.Interface.Services
Imports TALMEBEX.ErrorLogController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.Services
#End Region

Partial Public Class ModuleController
    Inherits WorkItemController
    Implements IDisposable

    ''' <summary>
    ''' Returns the number of participant entries written into demos.Participants, from 0 to 6.
    ''' Head-of-household names come first from a non-foster parent or guardian, falling back to any
    ''' parent or guardian. They are then overwritten if a parent or guardian matches a foster-child
    ''' participant record.
    ''' </summary>
    Private Function BuildDemographics(ByRef demos As EDISDataDefinitions.Demographics) As Integer
        demos.FamilyID = CurrentIncomeFamily.EconomicUnitNr
        ' Placeholder for both certification dates when a participant has no latest certification.
        Dim noDate As Date = "01/01/2000"

        Dim clinicId As Guid = _familyClinic.Cln_ID

        ' The clinic ID sent to the host is taken through LocalAgencyClinic from the family
        ' clinic's Cln_ID, not the Guid itself.
        demos.ClinicID = LocalAgencyClinic(clinicId)
        demos.ClinicName = _familyClinic.ClinicName

        ' Find the head of household, i.e. the first parent or guardian in the family whose participant record is not a foster child.
        Dim headOfHousehold = (From member In Data.cFamilyMemberList _
                            Join participant In Data.CurrentParticipants _
                            On member.ID Equals participant.FMem_ID _
                            Where member.ParentGuardianIn AndAlso Not participant.IsFosterChild _
                            Select member).FirstOrDefault

        ' If no such household member can be found, go with the first parent or guardian in the family.
        If headOfHousehold Is Nothing Then
            ' This fallback ignores participant records, so it also finds a parent or guardian who
            ' has no participant record or whose record is a foster child.
            headOfHousehold = (From member In Data.cFamilyMemberList _
                            Where member.ParentGuardianIn _
                            Select member).FirstOrDefault
        End If

        If headOfHousehold IsNot Nothing Then

            ' Set the demographics with the matched result: head of household first name, last name and middle initial
            demos.HeadOfHouseholdLastName = headOfHousehold.LastName

            ' A suffix is appended after a space, so LastName "Lee" with suffix "Jr" gives "Lee
            ' Jr". A blank suffix adds nothing.
            If Not String.IsNullOrWhiteSpace(headOfHousehold.LastNameSuffix) Then
                demos.HeadOfHouseholdLastName += " " + headOfHousehold.LastNameSuffix
            End If

            demos.HeadOfHouseholdFirstName = headOfHousehold.FirstName

            If Not String.IsNullOrWhiteSpace(headOfHousehold.MiddleName) Then
                ' Only the first character of the middle name is kept. With a blank middle name
                ' the field is left as it was.
                demos.HeadOfHouseholdMiddleInitial = headOfHousehold.MiddleName.Substring(0, 1)
            End If

            headOfHousehold = New cFamilyMember
        End If

        ' Set the head of household to the first foster care parent or guardian in the family.
        headOfHousehold = (From member In Data.cFamilyMemberList _
                            Join participant In Data.CurrentParticipants _
                            On member.ID Equals participant.FMem_ID _
                            Where member.ParentGuardianIn And participant.IsFosterChild _
                            Select member).FirstOrDefault

        ' This foster-care match runs after the first search and overwrites its names, so a
        ' guardian of a foster child becomes head of household. The earlier match's middle
        ' initial is cleared, so it cannot remain beside these names.
        If headOfHousehold IsNot Nothing Then
            demos.HeadOfHouseholdLastName = headOfHousehold.LastName
            If Not String.IsNullOrWhiteSpace(headOfHousehold.LastNameSuffix) Then
                demos.HeadOfHouseholdLastName += " " + headOfHousehold.LastNameSuffix
            End If

            demos.HeadOfHouseholdFirstName = headOfHousehold.FirstName
            demos.HeadOfHouseholdMiddleInitial = Nothing

            If Not String.IsNullOrWhiteSpace(headOfHousehold.MiddleName) Then
                demos.HeadOfHouseholdMiddleInitial = headOfHousehold.MiddleName.Substring(0, 1)
            End If
        End If

        ' The maximum number of participants is six, so quit once we reach that number if the list of active participants is longer.
        Dim nonFosterParticipants = (From participant In Data.CurrentParticipants
                                     Where Not participant.IsFosterChild).DefaultIfEmpty

        ' The count is capped at six, so with 8 non-foster participants currMax stays 6, and with
        ' 3 it becomes 3. DefaultIfEmpty turns an empty result into one Nothing element, so Count
        ' is never below 1.
        Dim currMax = 6
        If nonFosterParticipants.Count < currMax Then
            currMax = nonFosterParticipants.Count
        End If
        For i As Integer = 0 To currMax - 1
            If i > 5 Then
                Exit For
            End If
            Dim participant As cParticipant = nonFosterParticipants(i)
            Dim pgn As New EDISDataDefinitions.Participant
            ' This is reached when there are no non-foster participants: at i = 0 the single
            ' Nothing element sets currMax to 0, so the function returns 0 and fills no slot.
            If participant Is Nothing Then
                currMax = 0
                Exit For
            End If
            pgn.ParticipantID = participant.FamilyMember.FFMemberID
            pgn.LastName = If(String.IsNullOrWhiteSpace(participant.LastNameSuffix), participant.LastName, participant.LastName + " " + participant.LastNameSuffix)
            pgn.FirstName = participant.FirstName
            pgn.MiddleInitial = If(Not String.IsNullOrWhiteSpace(participant.MiddleName), participant.MiddleName.Substring(0, 1), Nothing)
            ' Both dates come from LatestCertification and fall back to noDate together when there
            ' is none.
            pgn.CertificationDate = If(participant.LatestCertification IsNot Nothing, participant.LatestCertification.StartDt.Date, noDate)
            pgn.EndDate = If(participant.LatestCertification IsNot Nothing, participant.LatestCertification.CertificationEndDt.Date, noDate)
            ' A missing birth date is sent as DateTime.MinValue, not noDate.
            pgn.DateOfBirth = If(participant.BirthDt.HasValue, participant.BirthDt.Value.Date, DateTime.MinValue)

            ' Slots at and above the returned count are not written here.
            demos.Participants(i) = pgn
        Next

        Return currMax

    End Function


    ''' <summary>
    ''' Publishes globally so any StatusUpdate subscriber shows the text. DoEvents then lets the UI
    ''' process pending messages before the caller's next, possibly long, step.
    ''' </summary>
    Private Sub DisplayStatus(ByVal statusMessage As String)
        WorkItem.EventTopics("StatusUpdate").Fire(Me, New EventArgs(Of String)(statusMessage), Nothing, PublicationScope.Global)
        Application.DoEvents()

    End Sub

    Private Sub DisplayMessage(ByVal Type As String)
        ' The entry is chosen by comparing its DisplayText with Type. With no match, nothing is
        ' shown or published.
        Dim display As cCardReaderTextReadOnly = CardReaderTexts.Where(Function(ct) ct.DisplayText = Type).Select(Function(cardReaderItem) cardReaderItem).FirstOrDefault

        If display IsNot Nothing Then
            Dim displayText As String = display.DisplayText
            ' These two prompts go to the EDIS device, with the four lines concatenated and no
            ' separator. The status bar receives "Ready" instead of the prompt text.
            If Type = "Default" OrElse Type = "Enter_PIN" Then

                ' The EDIS handle is fetched from _edisService on first need and kept in _edis. If
                ' it is still Nothing, the device display is skipped but "Ready" is still
                ' published.
                If _edis Is Nothing Then
                    _edis = _edisService.EDIS
                End If
                If _edis IsNot Nothing Then
                    displayText = display.LineOneText + display.LineTwoText + display.LineThreeText + display.LineFourText

                    _edis.Display(displayText)
                End If

                displayText = "Ready"
            Else
                ' Other messages go only to the status bar. Each line is trimmed and blank lines
                ' two to four are skipped, so "  Card  " and " removed" become "Card removed".
                displayText = display.LineOneText.Trim(" "c)

                If Not String.IsNullOrWhiteSpace(display.LineTwoText) Then
                    displayText += " " + display.LineTwoText.Trim(" "c)
                End If
                If Not String.IsNullOrWhiteSpace(display.LineThreeText) Then
                    displayText += " " + display.LineThreeText.Trim(" "c)
                End If
                If Not String.IsNullOrWhiteSpace(display.LineFourText) Then
                    displayText += " " + display.LineFourText.Trim(" "c)
                End If
            End If

            WorkItem.EventTopics("StatusUpdate").Fire(Me, New EventArgs(Of String)(displayText), Nothing, PublicationScope.Global)
            Application.DoEvents()

        End If
    End Sub

    ''' <summary>
    ''' Returns False when no clinic ID comes back for the economic unit or no card matches the
    ''' number. Otherwise it adds one transaction of type transType to the card, saves it and
    ''' returns True. strCardNumber must be numeric, since Convert.ToDecimal raises an exception
    ''' otherwise.
    ''' </summary>
    Private Function WriteAuditTransaction(ByVal strCardNumber As String, ByVal economicUnitNr As Long, ByVal transType As String) As Boolean

        Dim bSuccess As Boolean = True
        'Get the Clinic ID from the Economic Unit Number and for the ClinicID get the LA ID.
        Dim clinicID As Guid?

        clinicID = _clinicServicesDataService.GetClinicIdByEconmicUnitNumber(economicUnitNr)
        Dim laID As Guid? = Nothing
        ' laID stays Nothing when the clinic ID is missing, is Guid.Empty, or names no clinic. An
        ' empty clinic ID still passes the HasValue check below, so the transaction is then
        ' written with no local agency.
        If clinicID.HasValue AndAlso clinicID.Value <> Guid.Empty Then
            Dim clinic As LAClinicCountiesController.Interface.BusinessEntities.cClinicList = _laService.GetClinic(clinicID.Value)
            If clinic IsNot Nothing Then
                laID = clinic.LA_ID
            End If
        End If

        Dim errMsgService As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)

        If clinicID.HasValue Then
            Dim cardNumber As Decimal = Convert.ToDecimal(strCardNumber)

            'Retrieve the card
            _clinicServicesDataService.GetEBTCardByCardNumber(cardNumber)

            ' GetEBTCardByCardNumber fills the shared EBTCardDataSetEntity instead of returning
            ' the card, so it is read right after the call. Only the first card in the list is
            ' used.
            If _clinicServicesDataService.EBTCardDataSetEntity IsNot Nothing AndAlso _clinicServicesDataService.EBTCardDataSetEntity.cEBTCardList.Count > 0 Then
                Dim card As cEBTCard = _clinicServicesDataService.EBTCardDataSetEntity.cEBTCardList.Item(0)
                Dim auditCardTransaction As New cEBTCardTransaction
                With auditCardTransaction
                    .ID = Guid.NewGuid
                    .EBTC_ID = card.ID
                    .EBTTransactionTypeCd = transType
                    .TransactionDt = DateTimeOffset.Now
                    .LA_ID = laID
                    .Cln_ID = clinicID
                    ' In online delivery, the send file name and send date are stamped at once,
                    ' with _emulatorSubDir and the current time.
                    If IsEqual(EBTDeliveryMode, "Online") Then ' Jira WIC-463
                        .SendFileNm = _emulatorSubDir
                        .SendDt = DateTimeOffset.Now
                    End If
                End With
                card.cEBTCardTransactionList.Add(auditCardTransaction)
                ' The save runs once the new row is on the card's list, whether or not a matching
                ' family is found below.
                _clinicServicesDataService.SaveEBTCard()

                Dim bFound As Boolean = False

                If Not Data Is Nothing AndAlso Not Data.cIncomeFamilyList Is Nothing Then
                    For Each incomeFamily As cIncomeFamily In Data.cIncomeFamilyList
                        ' CurrentIncomeFamily is switched to the family with this economic unit
                        ' number. BuildDemographics reads FamilyID from this property.
                        If incomeFamily.EconomicUnitNr = economicUnitNr Then
                            CurrentIncomeFamily = incomeFamily
                            bFound = True
                            Exit For
                        End If
                    Next
                End If
                ' The benefit family is fetched and the success message shown only when a family
                ' matched, although the card was already saved either way.
                If bFound Then
                    'Don't Write the update to the Database.
                    Dim benFamID As Guid = Data.ID
                    _clinicServicesDataService.GetBenefitFamily(benFamID)
                    DisplayStatus("Card data update successful")
                End If

            Else
                bSuccess = False
            End If
        Else
            bSuccess = False
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Handles card1, and card2 when it is not blank. If a card's most recent transaction is dated
    ''' after tranStartTm, the SendDt and SendFileNm of the first entry in its transaction list are
    ''' set to Nothing. Cards not found are skipped, and CDec needs both card strings to be numeric.
    ''' </summary>
    Private Sub UndoSendFileNmAndSendFileDt(ByVal card1 As String, ByVal card2 As String, ByVal tranStartTm As DateTimeOffset)
        Dim card As New cEBTCard
        _clinicServicesDataService.GetEBTCardByCardNumber(CDec(card1))
        If _clinicServicesDataService.EBTCardDataSetEntity IsNot Nothing AndAlso _clinicServicesDataService.EBTCardDataSetEntity.cEBTCardList.Count > 0 Then
            card = _clinicServicesDataService.EBTCardDataSetEntity.cEBTCardList.Item(0)
            Dim lastTransactionTm As DateTimeOffset? = card.MostRecentCardTransaction.TransactionDt
            ' A missing TransactionDt makes this Nullable comparison Nothing, which If treats as
            ' False, so nothing is cleared.
            If lastTransactionTm > tranStartTm Then
                card.cEBTCardTransactionList(0).SendDt = Nothing
                card.cEBTCardTransactionList(0).SendFileNm = Nothing
            End If
        End If

        If Not String.IsNullOrWhiteSpace(card2) Then
            _clinicServicesDataService.GetEBTCardByCardNumber(CDec(card2))
            If _clinicServicesDataService.EBTCardDataSetEntity IsNot Nothing AndAlso _clinicServicesDataService.EBTCardDataSetEntity.cEBTCardList.Count > 0 Then
                card = _clinicServicesDataService.EBTCardDataSetEntity.cEBTCardList.Item(0)
                Dim lastTransactionTm As DateTimeOffset? = card.MostRecentCardTransaction.TransactionDt
                If lastTransactionTm > tranStartTm Then
                    card.cEBTCardTransactionList(0).SendDt = Nothing
                    card.cEBTCardTransactionList(0).SendFileNm = Nothing
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Forwards to the overload that takes a date, passing DateTime.Now. The ByRef arguments are
    ''' passed through, so changes the overload makes to them reach the caller.
    ''' </summary>
    Private Function WriteFoodAdjustmentTransaction(ByVal strCardNumber As String, ByVal economicUnitNr As Long, ByRef adjustments As ClientList(Of cEBTAdjustmentFood), ByRef ebtCardDatasetEntity As cEBTCardDataSetEntity, ByVal Doc As XmlDocument, ByVal Reason As String, ByVal Comment As String) As Integer
        Return WriteFoodAdjustmentTransaction(strCardNumber, economicUnitNr, adjustments, ebtCardDatasetEntity, Doc, Reason, Comment, DateTime.Now)
    End Function

End Class
