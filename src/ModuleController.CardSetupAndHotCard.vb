Imports System.Windows.Forms
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.WinForms
Imports Microsoft.Practices.CompositeUI.Commands

Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.CardReaderTextController.Interface.BusinessEntities.Enums
Imports TALMEBEX.ClinicProxyService
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.ClinicServices
Imports TALMEBEX.EBTHostController.Interface.BusinessEntities.Enums
Imports TALMEBEX.EBTHostController.Interface.Services
Imports TALMEBEX.EDISController.Interface.BusinessEntities.Enums
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.Services

Partial Public Class ModuleController
    Inherits WorkItemController

#Region "Fields"

#End Region

#Region "Properties"

#End Region

#Region "methods"
    ''' <summary>
    ''' Returns True if any one check fires and never resets to False. A household of Nothing
    ''' returns False. Every check compares the current value with the OriginalValues snapshot
    ''' taken through cWICBusinessObject.
    ''' </summary>
    Private Function IsFamilySaveNeeded(ByVal household As cBenefitFamily) As Boolean
        'This function checks to see if the IncomeFamily object needs
        'to be save, based on changes to home address and
        'email address (changes to these do NOT result in a new card)

        Dim bDoSave As Boolean = False

        'Now we have both values. Compare and see what changed
        If Not (household Is Nothing) Then
            With household
                If .DoNotMailIn <> household.OriginalValues("DoNotMailIn") Then
                    bDoSave = True
                End If

                If .EmailAddress <> household.OriginalValues("EmailAddress") Then
                    ' With _emulatorSubDir set to "CDP", an email change alone does not cause
                    ' a save.
                    If Not Me._emulatorSubDir = "CDP" Then
                        'EmailAddress changes do NOT result in a Card Reader Setup Event
                        'so always save the IncomeFamily object.
                        bDoSave = True
                    End If
                End If
            End With

            For Each theFamilyAddress As cFamilyAddress In household.cFamilyAddressList
                'We want to know if any of the following home address fields
                'have changed: StreetAddr1, StreetAddr2, State, City and ZipCode
                'since any change requires a save of the IncomeFamily object
                With theFamilyAddress
                    ' Only new or changed addresses are inspected. The field comparison below
                    ' applies to every address type, not only mailing.
                    If .isChanged Or .isNew Then
                        ' Plain And/Or do not short-circuit, so every OriginalValues lookup is
                        ' made. The last clause catches a mailing address ("M", case and
                        ' spaces ignored) that has just been given an EndDt.
                        If Not (.StreetAddrLine1 = theFamilyAddress.OriginalValues("StreetAddrLine1") And _
                                .StreetAddrLine2 = theFamilyAddress.OriginalValues("StreetAddrLine2") And _
                                .State = theFamilyAddress.OriginalValues("State") And _
                                .City = theFamilyAddress.OriginalValues("City") And _
                                .ZipCode = theFamilyAddress.OriginalValues("ZipCode") And _
                                .ZipPlus4 = theFamilyAddress.OriginalValues("ZipPlus4") And _
                                .POBox = theFamilyAddress.OriginalValues("POBox") And _
                                .Apartment = theFamilyAddress.OriginalValues("Apartment")) Or _
                           (.AddressTypeCd.Trim.ToUpper = "M" And .EndDt.HasValue AndAlso IsNothing(theFamilyAddress.OriginalValues("EndDt"))) Then
                            'MailingAddress changes do NOT result in a Card Reader Setup Event
                            'so always save the IncomeFamily object.
                            bDoSave = True
                        End If

                    End If
                End With
            Next

            ' Deleted addresses count only when they are of the mailing type.
            For Each theFamilyAddress As cFamilyAddress In household.cFamilyAddressDeletedList
                If theFamilyAddress.AddressTypeCd.Trim.ToUpper = "M" Then
                    'MailingAddress deletions do NOT result in a Card Reader Setup Event
                    'so always save the IncomeFamily object.
                    bDoSave = True
                End If
            Next
        End If

        Return bDoSave

    End Function

    <EventSubscription("CardSetup", Thread:=ThreadOption.UserInterface)>
    Public Sub OnCardSetup(ByVal sender As Object, ByVal e As EventArgs(Of cIncomeFamily, cFamilyClinic))

        Dim errMessageService As IErrorMessageService
        Dim errMessage As cErrorMessage
        Dim errMessageCd As Integer

        ' Readiness is cached. Once the reader is verified it is not checked again, and while
        ' it is not ready the event does nothing.
        If Not (Me._readerVerified) Then
            Me._readerVerified = CardReaderIsReady()
        End If

        If (Me._readerVerified) Then
            Try
                LockMouse()

                ' Kept in fields because HotCard and the other members read the family from
                ' here, not from event arguments.
                Me._currentIncomeFamily = e.First
                Me._familyClinic = e.Second

                Dim bAllCardsDefunct As Boolean = SetNewCard(String.Empty)

                errMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)

                If bAllCardsDefunct Then
                    'If all the cards in the IncomeFamily are defunct (cancelled or terminated) or the
                    '5 card limit has been reached, then inform user to contact the help desk
                    'because there is no card available to setup.

                    errMessage = errMessageService.GetErrorMessage(10105)  '10105 = There are no available cards to setup. Contact the help desk.
                    errMessageCd = errMessage.PublicErrorCd

                    MessageBox.Show(errMessageCd.ToString & " " & errMessage.PublicErrorDc, "Initial Setup", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' A SETP transaction with no reason or date is recorded even though no
                    ' card was set up.
                    CreateNewEBTCardTrans("SETP", Nothing, Nothing, False)

                    RaiseEvent SaveFamilyRequest(Me, New EventArgs)

                End If

            Catch ex As Exception

                '10120 = An unexpected error occurred: {0} {1}, the exception message and ErrorMessage.
                Dim unexpectedError As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10120)

                Dim lstParms As New List(Of String)

                lstParms.Add(ex.Message)
                lstParms.Add(ErrorMessage)

                unexpectedError.PublicErrorDc = String.Format(unexpectedError.PublicErrorDc, lstParms.ToArray())
                errMessageCd = unexpectedError.PublicErrorCd

                MessageBox.Show(errMessageCd.ToString & " " & unexpectedError.PublicErrorDc, _
                                "EBT Card Reader Error", _
                                MessageBoxButtons.OK, _
                                MessageBoxIcon.Error)

            Finally
                ' Pairs with LockMouse so the mouse is released on the error path as well.
                UnLockMouse()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Declared without a return type, so it returns Object; the value is always a
    ''' DateTimeOffset, and OnHotCard converts it back. Date.MinValue means no transfer date.
    ''' </summary>
    Private Function CalculateTransferAvailDate(ByVal HotCardEffectiveDate As DateTimeOffset)
        Dim TransferAvailDate As DateTimeOffset = DateTimeOffset.MinValue
        Dim partBeneThisMonth As cParticipantEBTIssuance
        Dim LastDayofTransferMonth As Date
        Dim LastDayofCurrentMonth As Date

        ' WaitPeriod is added as hours. For example, an effective date of today at 09:00 with
        ' WaitPeriod 48 gives 09:00 two days later.
        If HotCardEffectiveDate.Date <= Date.Now.Date Then
            'If  Hot Card EffectiveDate is today's date or in the past
            'then set transfer available date to hot card effective date
            'plus Wait Period (number of days before NEW benefit balance will be available)
            TransferAvailDate = HotCardEffectiveDate.AddHours(WaitPeriod)
        Else
            'If  Hot Card EffectiveDate is a future date, then set TransferAvailDt 
            'to today's date plus wat period but only if that date is before the effective date. 
            'If not, then set TransferAvailDt to the effective date 

            Dim TransferAvailDtFromToday As DateTimeOffset = DateTime.Now.AddHours(WaitPeriod)

            ' Only dates are compared here, and the later of the two dates wins. For example,
            ' with today the 1st, an effective date of the 10th and WaitPeriod 48, the 3rd is
            ' before the 10th, so the result is the 10th.
            If TransferAvailDtFromToday.Date >= HotCardEffectiveDate.Date Then
                TransferAvailDate = TransferAvailDtFromToday
            Else
                ' This takes midnight of the effective date and drops its offset. The new
                ' value gets the local offset.
                TransferAvailDate = New DateTimeOffset(HotCardEffectiveDate.Date)
            End If
        End If

        With TransferAvailDate
            ' DaysInMonth handles leap years. For example, February 2024 gives the 29th.
            LastDayofTransferMonth = New Date(.Year, .Month, DateTime.DaysInMonth(.Year, .Month))
        End With

        LastDayofCurrentMonth = New Date(Date.Now.Year, Date.Now.Month, DateTime.DaysInMonth(Date.Now.Year, Date.Now.Month))

        'Check to see if there are any EBT issuances for the current month
        'and for the month of the transfer available date.
        partBeneThisMonth = Data.CurrentParticipants.SelectMany(Function(part) part.cParticipantEBTIssuanceList, _
                                                                Function(part, partBene) New With {.part = part, .partBene = partBene}) _
                                                   .Where(Function(p) p.partBene.IssuanceDt.HasValue AndAlso _
                                                                      p.partBene.IssuanceDt.Value.Year = LastDayofCurrentMonth.Year AndAlso _
                                                                      p.partBene.IssuanceDt.Value.Month = LastDayofCurrentMonth.Month) _
                                                   .Select(Function(a) a.partBene) _
                                                   .FirstOrDefault

        ' Applies only when the transfer date falls in a later month than today. If that month
        ' already has an issuance, the calculated date is kept.
        If LastDayofTransferMonth.Date > LastDayofCurrentMonth.Date Then
            If Data.CurrentParticipants.SelectMany(Function(part) part.cParticipantEBTIssuanceList, _
                                                   Function(part, partBene) New With {.part = part, .partBene = partBene}) _
                                                  .Where(Function(p) p.partBene.IssuanceDt.HasValue AndAlso _
                                                                     p.partBene.IssuanceDt.Value.Year = LastDayofTransferMonth.Year AndAlso _
                                                                     p.partBene.IssuanceDt.Value.Month = LastDayofTransferMonth.Month) _
                                                  .Select(Function(a) a.partBene) _
                                                  .FirstOrDefault Is Nothing Then
                'Nothing has been issued for the month of the transfer date
                If partBeneThisMonth IsNot Nothing Then
                    'Benefits were issued this month: transfer at the end of the current month
                    TransferAvailDate = LastDayofCurrentMonth.AddDays(1).AddMinutes(-1)
                Else
                    ' Nothing has been issued for either month, so there is no transfer date.
                    TransferAvailDate = Date.MinValue
                End If
            End If
        ElseIf partBeneThisMonth Is Nothing Then
            'Nothing has been issued this month
            TransferAvailDate = Date.MinValue
        End If

        Return TransferAvailDate
    End Function

    ''' <summary>
    ''' Returns True only when a card number was found and the HOTC transaction was created
    ''' without an exception. Errors are shown to the user and not rethrown.
    ''' </summary>
    Private Function HotCard(ByVal ReplaceSetup As Boolean, ByVal codeHotCardReason As String, ByVal hotCardEffectiveDate As DateTimeOffset, Optional ByVal IsTimeout As Boolean = False) As Boolean
        Dim hotcarded As Boolean = False

        Try

            DisplayStatus("Hot Card transaction in process ...")

            'Determine if a card is active. No active card results in a return.
            Dim errMessageService As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)

            Dim strCardNo As String = String.Empty

            'If current card is hot, i.e. we want to hot card a hot card,
            'then the new hot card number will come from the color envelope
            'after entry of the replacement setup card.
            'Otherwise, the new hot card number will come from the CardNr
            'field of the EBTCard for the target benefit row.

            'If a card setup had been done on the card.
            If Me._currentIncomeFamily.ActiveCardNr.HasValue AndAlso Not ReplaceSetup Then
                strCardNo = CStr(Me._currentIncomeFamily.ActiveCardNr.Value)
            Else
                'Hot Card the HotCardNr
                If Me._currentIncomeFamily.HotCardNr.HasValue Then
                    'Hot Card the HotCardNr
                    strCardNo = CStr(Me._currentIncomeFamily.HotCardNr.Value)
                End If
            End If

            If Not String.IsNullOrEmpty(strCardNo) Then

                'Now update the current active card's card state: 
                ' cardstatus = H, hotcarddt = current date-time in EBT Card row
                'Also update the benefit state: benefitstat = 1
                With Me._currentIncomeFamily
                    ' The family fields change before the transaction is created. If
                    ' CreateNewEBTCardTrans throws, the card number has already moved to
                    ' HotCardNr and the function still returns False.
                    If Not (.ActiveCardNr Is Nothing) AndAlso Not (ReplaceSetup) Then

                        .HotCardNr = .ActiveCardNr
                        .CardNr = Nothing
                        .ActiveCardNr = Nothing

                    End If

                End With

                CreateNewEBTCardTrans("HOTC", codeHotCardReason, hotCardEffectiveDate, IsTimeout)

                hotcarded = True

            Else

                MessageBox.Show("There is no active card for this income family", "Initiate Hot Card", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End If

        Catch ex As Exception

            DisplayStatus("Hot Card transaction failed")

            hotcarded = False

            '10120 = An unexpected error occurred: {0} {1}, the exception message and ErrorMessage.
            Dim unexpectedError As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10120)

            Dim lstParms As New List(Of String)

            lstParms.Add(ex.Message)
            lstParms.Add(ErrorMessage)

            unexpectedError.PublicErrorDc = String.Format(unexpectedError.PublicErrorDc, lstParms.ToArray())

            MessageBox.Show(unexpectedError.PublicErrorCd.ToString & " " & unexpectedError.PublicErrorDc, _
                            "EBT Card Reader Error", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error)

        Finally
            ' Runs on success and on failure, so the status line never stays on "in process".
            DisplayStatus("Ready")
        End Try
        Return hotcarded
    End Function

    <EventSubscription("HotCard", Thread:=ThreadOption.UserInterface)>
    Public Sub OnHotCard(ByVal sender As Object, ByVal e As EventArgs(Of Boolean, Integer, DateTimeOffset, cIncomeFamily))

        LockMouse()

        Dim blnReplaceSetup As Boolean = e.First
        ' The integer reason code is passed on as text.
        Dim codeHotCardReason As String = CStr(e.Second)
        Dim datHotCardEffectiveDate As DateTimeOffset = e.Third
        Dim addTimeout As Boolean = False

        Me._currentIncomeFamily = e.Fourth

        'Hot Card and update elements in the cIncomeFamily object
        Dim bIsHotCarded As Boolean = HotCard(blnReplaceSetup, codeHotCardReason, datHotCardEffectiveDate, addTimeout)

        ' The transfer date is calculated and the family fields are updated even when the hot
        ' card failed. Only the save request below depends on bIsHotCarded.
        Dim TransferAvailDate As DateTimeOffset = CType(CalculateTransferAvailDate(datHotCardEffectiveDate), DateTimeOffset)
        Dim FirstTransferProrateDt As DateTimeOffset = DateTimeOffset.MinValue
        Dim FirstDayofNextMonth As Date
        Dim LastDayofNextMonth As Date

        If _currentIncomeFamily.HotCardEffectiveDate.HasValue And _currentIncomeFamily.TransferAvailDtTm.HasValue Then
            FirstTransferProrateDt = _currentIncomeFamily.TransferAvailDtTm.Value
        End If

        ' A transfer date before today leaves all transfer fields unchanged.
        If TransferAvailDate > Date.MinValue Then
            If TransferAvailDate.Date >= Date.Now.Date Then 'TransferAvailDt date is in the future or today
                With TransferAvailDate
                    ' The use period starts in the transfer date's own month on PeriodStartDay
                    ' and runs one month less a day. For example, 15 March with PeriodStartDay
                    ' 10 gives 10 March to 9 April. PeriodStartDay must exist in every month,
                    ' or New Date throws.
                    FirstDayofNextMonth = New Date(.Year, .Month, PeriodStartDay)
                    LastDayofNextMonth = FirstDayofNextMonth.AddMonths(1).AddDays(-1)
                End With

                ' Each date is kept in three forms (value, AsSaved, Date only), and all three
                ' are set together.
                _currentIncomeFamily.TransferAvailDtTm = TransferAvailDate
                _currentIncomeFamily.TransferAvailDtTmAsSaved = TransferAvailDate
                _currentIncomeFamily.TransferAvailDtTmDate = TransferAvailDate.Date

                _currentIncomeFamily.TransferFirstUseDt = FirstDayofNextMonth
                _currentIncomeFamily.TransferFirstUseDtAsSaved = FirstDayofNextMonth
                _currentIncomeFamily.TransferFirstUseDtDate = FirstDayofNextMonth.Date

                _currentIncomeFamily.TransferLastUseDt = LastDayofNextMonth
                _currentIncomeFamily.TransferLastUseDtAsSaved = LastDayofNextMonth
                _currentIncomeFamily.TransferLastUseDtDate = LastDayofNextMonth.Date
            End If
        Else

            ' With no transfer date, all nine transfer fields are cleared together.
            _currentIncomeFamily.TransferAvailDtTm = Nothing
            _currentIncomeFamily.TransferAvailDtTmAsSaved = Nothing
            _currentIncomeFamily.TransferAvailDtTmDate = Nothing

            _currentIncomeFamily.TransferFirstUseDt = Nothing
            _currentIncomeFamily.TransferFirstUseDtAsSaved = Nothing
            _currentIncomeFamily.TransferFirstUseDtDate = Nothing

            _currentIncomeFamily.TransferLastUseDt = Nothing
            _currentIncomeFamily.TransferLastUseDtAsSaved = Nothing
            _currentIncomeFamily.TransferLastUseDtDate = Nothing

        End If

        If bIsHotCarded Then
            'Save the changes
            RaiseEvent SaveFamilyRequest(Me, New EventArgs)
        End If

        UnLockMouse()

    End Sub
#End Region

End Class
