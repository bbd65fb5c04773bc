Imports TALMEBEX.EDISDataDefinitions
Imports TALMEBEX.ErrorMessageController.Interface
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.StaticDataEnum
Imports TALMEBEX.EDIS
Imports TALMEBEX.EDIS.SmartCardWriter
Imports TALMEBEX.EDISController.Interface.Services
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.EBTHostController.Interface.Services
Imports TALMEBEX.EBTHostController.Interface.BusinessEntities
Imports TALMEBEX.EDISController.Interface.BusinessEntities
Imports TALMEBEX.ErrorLogController.Interface.BusinessEntities
Imports EDISDataDefinitions
Imports EDISDataDefinitions.ItemCodes.FoodItem
Imports EDISDataDefinitions.ItemCodes

Partial Public Class ModuleController
    Inherits WorkItemController
    Implements IDisposable

#Region "variables"

#End Region

#Region "Event Subscriptions"

    ''' <summary>
    ''' Event is raised when user selects card in Family card clinic and click 'Reinstate' button,
    ''' </summary>
    <EventSubscription("CardReinstate", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnCardReinstate(ByVal sender As Object, ByVal e As Infrastructure.Interface.EventArgs(Of cIncomeFamily, cFamilyClinic))
        Dim errorService As IErrorMessageService
        Try
            LockMouse()
            DisplayStatus("Card is being reinstated ...")
            errorService = WorkItem.Services.Get(Of IErrorMessageService)(True)
            _currentIncomeFamily = e.First
            _familyClinic = e.Second
            'Change Mar 20, 2018 - Active Card Changes
            If (Not _currentIncomeFamily Is Nothing) AndAlso (_currentIncomeFamily.HotCardNr IsNot Nothing) Then
                Dim hotCardNo As String = _currentIncomeFamily.HotCardNr
                ' CType from String to Decimal throws for an empty or non-numeric value.
                ' Because that happens before HotCardNr is cleared, a failed conversion leaves
                ' the hot card in place and goes to the Catch.
                _currentIncomeFamily.ActiveCardNr = CType(hotCardNo, Decimal)
                _currentIncomeFamily.CardNr = _currentIncomeFamily.ActiveCardNr
                _currentIncomeFamily.HotCardNr = Nothing
                CreateNewEBTCardTrans("REIN", Nothing, Nothing, False)
                'Change Mar 20, 2018 - Active Card Changes
                CurrentIncomeFamily.TransferAvailDtTm = Nothing
                CurrentIncomeFamily.TransferAvailDtTmAsSaved = Nothing
                CurrentIncomeFamily.TransferAvailDtTmDate = Nothing

                CurrentIncomeFamily.TransferFirstUseDt = Nothing
                CurrentIncomeFamily.TransferFirstUseDtAsSaved = Nothing
                CurrentIncomeFamily.TransferFirstUseDtDate = Nothing

                CurrentIncomeFamily.TransferLastUseDt = Nothing
                CurrentIncomeFamily.TransferLastUseDtAsSaved = Nothing
                CurrentIncomeFamily.TransferLastUseDtDate = Nothing
                ' The save request is raised only after every change above succeeds. If an
                ' earlier step throws, no save is raised, but the changes already made to the
                ' family object stay in memory.
                RaiseEvent SaveFamilyRequest(Me, New EventArgs())
            Else
                ' This branch is also reached when no family was passed; nothing is changed
                ' and no save is raised.
                MessageBox.Show("There is no Hotcarded card for this income family to Reinstate", "Reinstate Card", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            'encounters problems re-instatingc ard
            DisplayStatus("Card reinstated failed")
            ' Error 10120 text is a format string: {0} receives the exception message and {1}
            ' receives ErrorMessage.
            Dim error1 = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10120)
            'adds a message to the UI
            Dim strError As New List(Of String)
            strError.Add(ex.Message)
            strError.Add(ErrorMessage)
            error1.PublicErrorDc = String.Format(error1.PublicErrorDc, strError.ToArray())
            MessageBox.Show(error1.PublicErrorCd.ToString & " " & error1.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The mouse and the status bar are restored on every path, including after an
            ' error message.
            UnLockMouse()
            ' To Clear the status message on Status Bar
            DisplayStatus("Ready")
        End Try
    End Sub

    ''' <summary>
    ''' This event is used to read existing benefits from the EBT card into the system.
    ''' </summary>
    <EventSubscription("ReadBenefitsFromCard", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnReadBenefitsFromCard(ByVal sender As Object, ByVal e As Infrastructure.Interface.EventArgs(Of String, Boolean))
        ' The requested number is trimmed here and compared with the trimmed PAN read from the
        ' card.
        Dim requestedPAN As String = e.First.Trim()
        Dim intializeSessionCardReader As Boolean = e.Second
        Dim benefitData As BenefitsData = Nothing
        Dim isValidCard As Boolean = False
        'Is the current card reader File is verified?     
        If Not _readerVerified Then
            ' Once the reader is verified the result is cached, so CardReaderIsReady is not
            ' called again.
            _readerVerified = CardReaderIsReady()
        End If
        If (_readerVerified) Then
            Try
                'Locks Mouse and display status Message.
                LockMouse()
                DisplayStatus("Reading existing benefits from card ...")
                ' Check for the state of the DataClient. If the datacleint can't connect
                CheckForEDISReset()

                'gets Error Service
                Dim errorService As IErrorMessageService
                errorService = WorkItem.Services.Get(Of IErrorMessageService)(True)
                ' A blank message from InitializeEDIS means success. On failure _edis stays
                ' Nothing, the error path below is shown, and initialisation is tried again on
                ' the next call.
                If _edis Is Nothing Then
                    Dim initMsg As String = _edisService.InitializeEDIS()
                    If String.IsNullOrWhiteSpace(initMsg) Then
                        _edis = _edisService.EDIS
                    End If
                    ' This runs whether or not initialisation succeeded.
                    SetCardReaderText()

                End If

                'If EDIS is not Nothing
                If Not _edis Is Nothing Then
                    'Products MessageBox "Insert Card."
                    DisplayMessage("Insert_Card")
                    ' wait & read the PAN number from card
                    Dim PANNumber As String = _edisService.ReadPAN(LanguageCd, ValidPANBIN, ValidPANType)
                    Dim cardNumber As Decimal = Nothing
                    'if pan number is not empty and not zero
                    'is valid pan number decimal?
                    If (Not String.IsNullOrWhiteSpace(PANNumber)) AndAlso Decimal.TryParse(PANNumber, cardNumber) Then
                        'If PANNumner From Card = PANNumber Then Proceed Else ErrorMessage
                        If PANNumber.Trim = requestedPAN Then
                            DisplayMessage("Read_Data")
                            ' The card is rejected when its state is Nothing or its
                            ' StatusChangeReason is "1" or "12".
                            Dim cardState As CardState = _edis.ReadCardState()
                            'If StatusChange is not equal to '1' or '12', error
                            If (Not cardState Is Nothing) AndAlso cardState.StatusChangeReason <> "1" _
                                                        AndAlso cardState.StatusChangeReason <> "12" Then
                                ' A Nothing or empty result gets error 10108.
                                Dim benefitdata1 As List(Of BenefitsData) = _edis.ReadBenefits()
                                'Is benefitdata1 Is not EOF Or benefitdata1 Is not RecordCount = 0
                                If (Not benefitdata1 Is Nothing) AndAlso benefitdata1.Count > 0 Then
                                    ' In session mode only the record for the current period
                                    ' is sent; otherwise every record on the card is sent.
                                    If intializeSessionCardReader Then 'If intialize card reader
                                        ' PeriodStartDay must be a valid day in every month;
                                        ' otherwise the New Date call throws and the generic
                                        ' error handler runs. With PeriodStartDay 1, any day
                                        ' of a month selects the record dated the 1st of that
                                        ' month.
                                        Dim currentMonth As Date = New Date(Date.Today.Year, Date.Today.Month, PeriodStartDay)
                                        isValidCard = True
                                        ' If several records match the current period, the
                                        ' first in card order is used.
                                        benefitData = (From benefit As BenefitsData In benefitdata1 _
                                            Where benefit.FiscalYearMonth = currentMonth).FirstOrDefault()
                                        ' If no record matches the current period, no benefit
                                        ' event is raised, but isValidCard is already True, so
                                        ' success is still reported after the Try.
                                        If Not benefitData Is Nothing Then
                                            'display success message
                                            DisplayMessage("Oper_Suc_Ready ")
                                            'filter out food items without balance amt
                                            benefitData.ItemCode.RemoveAll(AddressOf String.IsNullOrWhiteSpace)
                                            benefitData.AvailableUnits.RemoveAll(AddressOf String.IsNullOrWhiteSpace)
                                            ' Success is raised before the benefit data event.
                                            RaiseEvent CardReaderTransactionSuccess(Me, New Infrastructure.Interface.EventArgs(Of Boolean)(isValidCard))
                                            'Sends the first element from the Benefit data list
                                            RaiseEvent GetCardReadBenefits(Me, New Infrastructure.Interface.EventArgs(Of BenefitsData)(benefitData))
                                        End If
                                    Else
                                        isValidCard = True
                                        Dim benefitDetailsList As New List(Of BenefitsData)
                                        For Each benefitDetails As BenefitsData In benefitdata1
                                            'this fn filters out the food items without any balance amt
                                            benefitDetails.ItemCode.RemoveAll(AddressOf String.IsNullOrWhiteSpace)
                                            ' Both lists are compacted in place on the objects
                                            ' returned by ReadBenefits, as in session mode.
                                            benefitDetails.AvailableUnits.RemoveAll(AddressOf String.IsNullOrWhiteSpace)
                                            benefitDetailsList.Add(benefitDetails)
                                        Next
                                        RaiseEvent CardReaderTransactionSuccess(Me, New Infrastructure.Interface.EventArgs(Of Boolean)(isValidCard))
                                        RaiseEvent GetCardReadBenefitList(Me, New Infrastructure.Interface.EventArgs(Of List(Of BenefitsData))(benefitDetailsList))
                                    End If
                                Else
                                    'genreates error message to show and returns null from card reader for benefit data
                                    Dim _error As cErrorMessage = errorService.GetErrorMessage(10108)
                                    _error.PublicErrorDc &= ErrorMessage
                                    MessageBox.Show(_error.PublicErrorCd.ToString & " " & _error.PublicErrorDc, "Benefit Inquiry", MessageBoxButtons.OK, MessageBoxIcon.Warning)  ' Cannot read benefits from card.
                                End If
                            Else
                                'generates error message to show and returns the card state as '1' (no status change reason)
                                Dim _error As cErrorMessage = errorService.GetErrorMessage(4844)
                                _error.PublicErrorDc &= ErrorMessage
                                MessageBox.Show(_error.PublicErrorCd.ToString & " " & _error.PublicErrorDc, "Read Card State", MessageBoxButtons.OK, MessageBoxIcon.Error) 'Cannot read Card state from card.
                            End If
                        Else
                            'If the PANNumner from card is not equal to PANNumber, display an error message
                            Dim _error As cErrorMessage = errorService.GetErrorMessage(10111) 'PAN Numbers do not match
                            MessageBox.Show(_error.PublicErrorCd.ToString & " " & _error.PublicErrorDc, "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            DisplayStatus("Reading card benefits failed")
                        End If
                    Else
                        'is InvalidCardForSystem?
                        If _edisService.InvalidCardForSystem Then
                            'displays the error message to show the inserted card is inValid card#
                            MessageBox.Show("Card has an invalid BIN or Type, Valid BIN - " & _
                                            ValidPANBIN & ", Valid Type - " & ValidPANType & " for the system " & SystemName, _
                                            "Read Card Number", _
                                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Else
                            '(PANNumber/Dataclient)=Null
                            Dim _error As cErrorMessage = errorService.GetErrorMessage(10104)
                            _error.PublicErrorDc &= ErrorMessage
                            MessageBox.Show(_error.PublicErrorCd.ToString & " " & _error.PublicErrorDc, "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error) ' No PAN Number Read from Card.
                        End If
                    End If
                Else
                    '(_Dataclient=Null)
                    Dim _error As cErrorMessage = errorService.GetErrorMessage(4844)
                    _error.PublicErrorDc &= ErrorMessage
                    MessageBox.Show(_error.PublicErrorCd.ToString & " " & _error.PublicErrorDc, "Read Card State", MessageBoxButtons.OK, MessageBoxIcon.Error)  ' Cannot read Card state from card.
                End If
            Catch fs As FoodStructureException
                ' FoodStructureException goes on to the caller instead of being shown here.
                ' Finally still unlocks the mouse, but the closing
                ' CardReaderTransactionSuccess after the Try is not raised.
                Throw fs
            Catch ex As Exception
                ' False is raised here, and the event is raised again after the Try with
                ' isValidCard. That value may already be True if the exception came after it
                ' was set, for example from RemoveAll or from a handler of the benefit events.
                RaiseEvent CardReaderTransactionSuccess(Me, New Infrastructure.Interface.EventArgs(Of Boolean)(False))
                Dim _error As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10120)
                Dim strError As New List(Of String)
                strError.Add(ex.Message)
                strError.Add(ErrorMessage)
                _error.PublicErrorDc = String.Format(_error.PublicErrorDc, strError.ToArray())
                MessageBox.Show(_error.PublicErrorCd.ToString & " " & _error.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                DisplayStatus("Reading card benefits failed")
            Finally
                UnLockMouse()
                DisplayMessage("Default")
            End Try
        End If
        ' This runs on every path that does not throw out of the method, including when the
        ' reader is not ready. Listeners can therefore get this event more than once for a
        ' single read, and with different values.
        RaiseEvent CardReaderTransactionSuccess(Me, New Infrastructure.Interface.EventArgs(Of Boolean)(isValidCard))
    End Sub

    ''' <summary>
    ''' This event is used to write benefits to the EBT card from the system. It also checks if the card number & readCardState matches from 
    ''' card reader with the application
    ''' </summary>
    <EventSubscription("WriteBenefitsToCard", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnWriteBenefitsToCard(ByVal sender As Object, ByVal e As Infrastructure.Interface.EventArgs(Of String, List(Of Boolean), List(Of BenefitsData), cIncomeFamily, cFamilyClinic))
        Dim isValid As Boolean = False
        Dim requestedPAN As String = e.First.Trim()
        ' e.Second must hold at least two entries. It is read before the Try, so a shorter
        ' list throws back to the publisher of the event.
        Dim processPin As Boolean = e.Second(0)
        Dim translateValues As Boolean = e.Second(1)
        Dim benefitDataList As List(Of BenefitsData) = e.Third
        _currentIncomeFamily = e.Fourth
        _familyClinic = e.Fifth
        If Not _readerVerified Then
            _readerVerified = CardReaderIsReady()
        End If

        If _readerVerified Then
            Try
                LockMouse()
                'Check for the state of the DataClient. If the datacleint can't connect
                CheckForEDISReset()
                'gets  Error Service
                Dim errorService As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)
                If _edis Is Nothing Then
                    Dim initMsg As String = _edisService.InitializeEDIS()
                    If String.IsNullOrWhiteSpace(initMsg) Then
                        _edis = _edisService.EDIS
                    End If
                    SetCardReaderText()
                End If
                'If EDIS is not Nothing
                If Not _edis Is Nothing Then
                    'Display 'Insert Card.' 
                    DisplayMessage("Insert_Card")
                    ' wait & read the PAN number from card
                    Dim PANNumber As String = _edisService.ReadPAN(LanguageCd, ValidPANBIN, ValidPANType)
                    ' PANNumber is used as read, without trimming, unlike the read handler.
                    ' Surrounding spaces make it a mismatch, and a Nothing result throws on
                    ' Length and is shown by the generic error handler.
                    Dim cardNumber As Decimal = Nothing
                    'if PAN number is not empty, is a valid decimal and matches the card number
                    If PANNumber.Length > 0 AndAlso _
                        Decimal.TryParse(PANNumber, cardNumber) AndAlso _
                        PANNumber = requestedPAN Then
                        'Display 'Reading card.  Do Not Remove Card.'
                        DisplayMessage("Read_Data")
                        Dim cardstate As CardState = _edis.ReadCardState()
                        If Not cardstate Is Nothing AndAlso _
                            cardstate.StatusChangeReason <> "1" AndAlso _
                            cardstate.StatusChangeReason <> "12" Then
                            'Display 'Writing to card.  Do Not Remove Card.'
                            DisplayMessage("Write_Data")
                            ' The same Demographics object is written to the card and passed
                            ' to printing, so the card and the printout come from the same
                            ' values.
                            Dim demographic As New Demographics()
                            ' From here each step runs only if the previous one returned a
                            ' blank string: demographics, then benefits, then card state, then
                            ' printing. Nothing here reverses what earlier steps already wrote
                            ' to the card when a later one fails.
                            BuildDemographics(demographic)
                            'write demographic info to the Card
                            If String.IsNullOrWhiteSpace(_edis.WriteDemographics(demographic)) Then
                                'write benefits data to the card
                                If String.IsNullOrWhiteSpace(_edis.WriteBenefits(benefitDataList)) Then
                                    'sets the Card State to _issued
                                    If String.IsNullOrWhiteSpace(_edis.UpdateCardState()) Then
                                        ' Printing is the last step, and a blank result from
                                        ' it is the only way isValid becomes True.
                                        If String.IsNullOrWhiteSpace(CStr(PrintSmartCardBenefits(PANNumber, Nothing, demographic))) Then
                                            isValid = True
                                        Else
                                            ' At this point the card has already been written
                                            ' and its state updated; only printing failed.
                                            Dim _error As cErrorMessage = errorService.GetErrorMessage(10104)
                                            _error.PublicErrorDc &= ErrorMessage
                                            MessageBox.Show(_error.PublicErrorCd.ToString & " " & _error.PublicErrorDc, "Benefit Inquiry", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                        End If
                                    Else
                                        'Reset PIN Fails
                                        Dim _error As cErrorMessage = errorService.GetErrorMessage(10104)
                                        _error.PublicErrorDc &= ErrorMessage
                                        MessageBox.Show(_error.PublicErrorCd.ToString & " " & _error.PublicErrorDc, "Reset PIN", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    End If
                                Else
                                    'If the return code from writebenefits() is not equals to empty then Error
                                    Dim _error As cErrorMessage = errorService.GetErrorMessage(10104)
                                    _error.PublicErrorDc &= ErrorMessage
                                    MessageBox.Show(_error.PublicErrorCd.ToString & " " & _error.PublicErrorDc, "Benefit Inquiry", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If
                            Else
                                'If the return code from writeDemographics() is not equals to empty then Error
                                Dim _error As cErrorMessage = errorService.GetErrorMessage(10104)
                                _error.PublicErrorDc &= ErrorMessage
                                MessageBox.Show(_error.PublicErrorCd.ToString & " " & _error.PublicErrorDc, "Benefit Inquiry", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End If
                        Else
                            'If ReadCardState() gets invalid Status Change Reason
                            Dim _error As cErrorMessage = errorService.GetErrorMessage(4844)
                            _error.PublicErrorDc &= ErrorMessage
                            MessageBox.Show(_error.PublicErrorCd.ToString & " " & _error.PublicErrorDc, "Benefit Inquiry", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Else
                        If _edisService.InvalidCardForSystem Then
                            'displays the error message to show the inserted card is inValid card#
                            MessageBox.Show("Card has invalid BIN or Type, " & _
                                            "Valid BIN - " & ValidPANBIN & ", Valid Type - " & ValidPANType & " for the system " & _
                                             SystemName, "Read Card Number", _
                                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                        ElseIf Not PANNumber = requestedPAN Then
                            MessageBox.Show("Card in the card reader does not match the active card number of the economic unit", "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Else
                            ' This branch is reached only when the PAN equals the requested
                            ' number but is empty or not numeric; an empty PAN that differs
                            ' from a non-empty card number gets the mismatch message instead.
                            Dim _error As cErrorMessage = errorService.GetErrorMessage(10104)
                            _error.PublicErrorDc &= ErrorMessage
                            MessageBox.Show(_error.PublicErrorCd.ToString & " " & _error.PublicErrorDc, "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error) ' No PAN Number Read from Card.
                        End If
                    End If
                Else
                    '(_Dataclient=Null)
                    Dim _error As cErrorMessage = errorService.GetErrorMessage(4844)
                    _error.PublicErrorDc &= ErrorMessage
                    MessageBox.Show(_error.PublicErrorCd.ToString & " " & _error.PublicErrorDc, "Benefit Inquiry", MessageBoxButtons.OK, MessageBoxIcon.Error)  ' Cannot read Card state from card.
                End If
            Catch ex As Exception
                ' The exception text fills {0} of message 10120 and ErrorMessage fills {1}.
                Dim _error As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10120)
                Dim strError As New List(Of String)
                strError.Add(ex.Message)
                strError.Add(ErrorMessage)
                _error.PublicErrorDc = String.Format(_error.PublicErrorDc, strError.ToArray())
                MessageBox.Show(_error.PublicErrorCd.ToString & " " & _error.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                UnLockMouse()
                DisplayMessage("Default")
            End Try
        Else
            ' When the reader is not ready nothing is written, and isValid stays False.
            UnLockMouse()
            DisplayMessage("Default")
        End If

        ' This is raised on every path that does not throw out of the method, and it is True
        ' only when all four card steps succeeded.
        RaiseEvent CardReaderTransactionSuccess(Me, New Infrastructure.Interface.EventArgs(Of Boolean)(isValid))
    End Sub

#End Region


End Class
