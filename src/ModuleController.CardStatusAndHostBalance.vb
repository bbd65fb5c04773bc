' Reads an eWIC card through the EDIS reader to check it against a card number typed on screen and
' report its status number, and sends online commands (sign-on, benefit balance, PIN unlock) to
' the EBT host or its emulator. Balance and PIN commands each take one of three routes: with
' _useEmulator set, XML goes through SendReceiveEBTHostMessage; otherwise _emulatorSubDir picks
' one of two _ebtHostController call shapes, and the CDP one builds a message header in place of a
' security object. Host replies keep _securityToken current, and GetBenefitBalance rebuilds
' _onlineBenefits for later use. Results come back as host return-code strings, with "9999" when
' the host gave no response.
Imports System.Linq
Imports System.Windows.Forms
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.EBTHostController.Interface.BusinessEntities

Imports TALMEBEX.EDISController.Interface
Imports TALMEBEX.EDISController.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.Infrastructure.Interface
Imports EDISDataDefinitions
Imports TALMEBEX.UserController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.CardReaderTextController.Interface.Services
Imports TALMEBEX.CardReaderTextController.Interface.BusinessEntities
Imports TALMEBEX.EBTHostController.Interface.Services
Imports TALMEBEX.FoodRuleController.Interface.Services


Partial Public Class ModuleController
    Inherits WorkItemController

#Region " Variables "

    ' EDIS Module Variables

    ' EBT Host Controller

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' Runs on the UI thread for the GetCardStatus broker topic, where e.Data is the card number
    ''' entered on screen. The outcome goes out through CardReaderTransactionSuccess, which is True
    ''' only when the card is read and matches, and on that path also through OnCardStatusNumber.
    ''' </summary>
    <EventSubscription("GetCardStatus", Thread:=ThreadOption.UserInterface)>
    Public Sub OnGetCardStatus(ByVal sender As Object, ByVal e As TALMEBEX.Infrastructure.Interface.EventArgs(Of String))
        Dim panValue As String = e.Data.Trim
        ' _readerVerified caches a successful reader check, so CardReaderIsReady is called again
        ' only until it first returns True.
        If Not _readerVerified Then
            _readerVerified = CardReaderIsReady()
        End If
        If _readerVerified Then
            Try
                ' The mouse stays locked for the whole exchange, and the Finally block unlocks it
                ' and resets the message on every exit from the Try, errors included.
                LockMouse()
                CheckForEDISReset()
                Dim errorMessageService As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)
                'Check EDIS
                If _edis Is Nothing Then
                    Dim ErrorString As String = _edisService.InitializeEDIS
                    If String.IsNullOrWhiteSpace(ErrorString) Then
                        _edis = _edisService.EDIS
                    End If
                    SetCardReaderText()
                End If
                If _edis IsNot Nothing Then
                    DisplayMessage("Insert_Card")
                    ' When the returned data is empty or not numeric, the Else branch asks
                    ' InvalidCardForSystem to choose between the BIN/type message and error 10104.
                    Dim panData As String = _edisService.ReadPAN(LanguageCd, ValidPANBIN, ValidPANType)
                    Dim validPN As Decimal = 0
                    ' TryParse serves only as a numeric check, because validPN is not read
                    ' afterwards.
                    If panData.Length > 0 AndAlso Decimal.TryParse(panData, validPN) Then
                        ' Compare PANs
                        If panData.Trim = panValue Then
                            DisplayMessage("Read_Data")
                            Dim cardStateData As CardState = _edis.ReadCardState
                            Dim cardStatusNr As Integer = 0
                            ' A blank StatusChangeReason reports status 0. A non-numeric one makes
                            ' Convert.ToInt32 throw, which lands in the Catch and reports error
                            ' 10120 with success False.
                            If Not String.IsNullOrWhiteSpace(cardStateData.StatusChangeReason) Then
                                cardStatusNr = Convert.ToInt32(cardStateData.StatusChangeReason)
                            End If
                            RaiseEvent CardReaderTransactionSuccess(Me, New TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean)(True))
                            RaiseEvent OnCardStatusNumber(Me, New TALMEBEX.Infrastructure.Interface.EventArgs(Of Integer)(cardStatusNr))
                            DisplayMessage("Oper_Suc_Ready ")
                        Else
                            ' PAN does not match with the entry on the screen
                            Dim errorInfo As cErrorMessage = errorMessageService.GetErrorMessage(10111)
                            ' Error 10111 means the card was read but its number differs from the
                            ' screen entry, and the status bar is then set to show the failure.
                            MessageBox.Show(errorInfo.PublicErrorCd.ToString + " " + errorInfo.PublicErrorDc, "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            RaiseEvent CardReaderTransactionSuccess(Me, New TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean)(False))
                            DisplayStatus("Reading card failed")
                        End If
                    Else
                        If _edisService.InvalidCardForSystem Then
                            MessageBox.Show("Card has invalid BIN or Type, Valid BIN - " + ValidPANBIN +
                                            ", Valid Type - " + ValidPANType + " for the system " + SystemName,
                                            "Read Card Number",
                                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Else
                            Dim errorInfo As cErrorMessage = errorMessageService.GetErrorMessage(10104)
                            ' ErrorMessage is appended to the service's description before
                            ' display, and the 10106 case below does the same.
                            errorInfo.PublicErrorDc += ErrorMessage
                            MessageBox.Show(errorInfo.PublicErrorCd.ToString + " " + errorInfo.PublicErrorDc, "Read Card Number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                        RaiseEvent CardReaderTransactionSuccess(Me, New TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean)(False))
                    End If
                Else
                    Dim errorInfo As cErrorMessage = errorMessageService.GetErrorMessage(10106)
                    errorInfo.PublicErrorDc += ErrorMessage
                    MessageBox.Show(errorInfo.PublicErrorCd.ToString + " " + errorInfo.PublicErrorDc, "Reading Card Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    DisplayMessage("Default")
                End If
            Catch ex As Exception
                RaiseEvent CardReaderTransactionSuccess(Me, New TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean)(False))
                ' The service is fetched again because errorMessageService is declared inside the
                ' Try. The 10120 description is used as a format string, with {0} taking the
                ' exception message and {1} taking ErrorMessage.
                Dim errorInfo = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10120)
                Dim replacementList As New List(Of String) From {ex.Message, ErrorMessage}
                errorInfo.PublicErrorDc = String.Format(errorInfo.PublicErrorDc, replacementList.ToArray)
                MessageBox.Show(errorInfo.PublicErrorCd.ToString + " " + errorInfo.PublicErrorDc, "EBT Card Reader Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                'Make sure that the Status is set back
                DisplayStatus("Reading card failed")
            Finally
                UnLockMouse()
                DisplayMessage("Default")
            End Try
        Else
            ' When the reader is not ready, failure is reported at once, without locking the mouse
            ' or touching EDIS.
            RaiseEvent CardReaderTransactionSuccess(Me, New TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean)(False))
            DisplayStatus("Reading card failed")
        End If
    End Sub

#End Region

#Region " Online Commands "

    ''' <summary>
    ''' Sets _securityToken from the system-wide sign-on user ID and password parameters. incFID is
    ''' used only on the emulator route.
    ''' </summary>
    Private Sub SignOn(ByVal incFID As Guid)
        Dim UserIDParameter = _sysParamService.GetSystemParameter("System.EBT.Online.SystemwideSignOnUserID")
        Dim PasswordParameter = _sysParamService.GetSystemParameter("System.EBT.Online.SystemwideSignOnPassword")
        ' If either parameter is missing, the token is cleared, so later host commands run without
        ' one.
        If UserIDParameter Is Nothing Or PasswordParameter Is Nothing Then
            _securityToken = Nothing
        Else
            Dim UserID = UserIDParameter.CharacterValue
            Dim Password = PasswordParameter.CharacterValue
            If _useEmulator Then
                ' On the emulator route, a "0000" sign-on message is sent only when no token is
                ' held yet, and this method does not assign the token itself here.
                If String.IsNullOrWhiteSpace(_securityToken) Then
                    Dim signOnObject As New XElement("SignOn",
                                                     New XElement("UserId", UserID),
                                                     New XElement("Password", Password))
                    SendReceiveEBTHostMessage("0000", incFID, signOnObject)
                End If
            Else
                Dim loginService As TALMEBEX.LoginController.Interface.Services.ILoginService = WorkItem.Services.Get(Of TALMEBEX.LoginController.Interface.Services.ILoginService)(True)
                ' For a disconnected login or ConnecetdNDT, no host call is made. A local token of
                ' 25 random digits, each 0 to 9, is built instead.
                If loginService.GetUserApplicationSetting.IsDisconnectedLogin Or loginService.GetUserApplicationSetting.ConnecetdNDT Then
                    Dim tokenRandom As New Random()
                    _securityToken = String.Concat(Enumerable.Range(1, 25).Select(Function(position As Integer) tokenRandom.Next(0, 10)))
                Else
                    ' The token is replaced only when the host returns a response, so a Nothing
                    ' response keeps whatever token was held before.
                    Dim ebtHostResponse As cXeroxEBTHostResponse(Of String) = _ebtHostController.SignOn(UserID, Password)
                    If ebtHostResponse IsNot Nothing Then
                        _securityToken = ebtHostResponse.SecurityToken
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the host return code as a string and, on the host routes, refills _onlineBenefits
    ''' with one BenefitsData per benefit period. incFID is read through .Value on every route.
    ''' agency and clinic feed only the CDP message header. An unmatched _emulatorSubDir, or a
    ''' Nothing security object on the emulator route, returns "".
    ''' </summary>
    Public Function GetBenefitBalance(householdID As String, incFID As Guid?,
                                      eWICCardNr As String,
                                      Optional agency As String = "",
                                      Optional clinic As String = "") As String
        Dim messageID = "3200"
        Dim responseString As String = ""
        ' _onlineBenefits is replaced at the start of every call, so a failed call leaves it empty
        ' rather than holding an earlier call's balances.
        _onlineBenefits = New List(Of BenefitsData)
        If _useEmulator Then
            Dim secAuth = CreateSecurityObject(messageID, incFID.Value)
            If secAuth IsNot Nothing Then
                Dim getBenefitBalanceObject As New XElement("GetBenefitBalance",
                                                            New XElement("HouseholdID", householdID),
                                                            New XElement("eWICCardNumber", eWICCardNr),
                                                            New XElement("SearchStartDate", String.Empty),
                                                            New XElement("SearchEndDate", String.Empty),
                                                            New XElement("MaximumRequestedCount", 1000),
                                                            secAuth.XmlValue)
                responseString = SendReceiveEBTHostMessage(messageID, incFID.Value, getBenefitBalanceObject)
            End If
        Else
            If _emulatorSubDir = "XEROX" Then
                Dim secAuth = CreateXeroxSecurityObject(messageID, incFID.Value)
                Dim ebtHostResponse As cXeroxEBTHostResponse(Of List(Of Xerox.cBenefitBalance)) = Nothing
                ' Exceptions are passed to HandleCDPExceptions. ebtHostResponse then stays Nothing
                ' and the call returns "9999".
                Try
                    ebtHostResponse = _ebtHostController.GetBenefitBalance(incFID.Value, householdID, eWICCardNr, Date.MinValue, Date.MinValue, 1000, secAuth)
                Catch ex As Exception
                    HandleCDPExceptions(ex, "Get Benefit Balance")
                End Try
                If ebtHostResponse Is Nothing Then
                    responseString = "9999"
                Else
                    ' The token is taken from the response even when the return codes below are
                    ' rejected.
                    _securityToken = ebtHostResponse.SecurityToken
                    Dim response = ebtHostResponse.Result
                    Dim hasRejectedCode As Boolean = False
                    ' The first loop only checks codes. responseString ends as the first code
                    ' IsValidHostResponse rejects, or as the last code when all pass, and only
                    ' then are balances built. An empty result list returns "" with no balances.
                    If response.Count > 0 Then
                        For Each benefits In response
                            responseString = benefits.FunctionReturnCode
                            If Not IsValidHostResponse(responseString) Then
                                hasRejectedCode = True
                                Exit For
                            End If
                        Next
                        If Not hasRejectedCode Then
                            For Each benefitBalance In response
                                Dim newBenefitBalance As New BenefitsData
                                ' Dates are parsed with Date.Parse and rewritten as yyyy-MM-dd,
                                ' keeping only the date part.
                                Dim benefitBalanceDate = Date.Parse(benefitBalance.BenefitStartDate)
                                newBenefitBalance.StartDate = benefitBalanceDate.Date.ToString("yyyy-MM-dd")
                                benefitBalanceDate = Date.Parse(benefitBalance.BenefitEndDate)
                                Dim noItemCodesMapped As Boolean = True
                                newBenefitBalance.EndDate = benefitBalanceDate.Date.ToString("yyyy-MM-dd")
                                newBenefitBalance.IssuingSiteID = CStr(benefitBalance.UniqueBenefitID)
                                newBenefitBalance.AllUniqueBenefitIDs.Add(Convert.ToInt64(benefitBalance.UniqueBenefitID))
                                newBenefitBalance.ItemCode.Clear()
                                newBenefitBalance.AvailableUnits.Clear()
                                ' A period with no food balance list stops the loop, and periods
                                ' added before it stay in _onlineBenefits.
                                If benefitBalance.FoodBenefitBalances Is Nothing Then
                                    Exit For
                                End If
                                For Each foodBenefitBalance In benefitBalance.FoodBenefitBalances
                                    If Not String.IsNullOrWhiteSpace(foodBenefitBalance.CategoryCode) AndAlso Not String.IsNullOrWhiteSpace(foodBenefitBalance.SubcategoryCode) Then
                                        ' Each item code joins a 2-digit category and a 3-digit
                                        ' subcategory, each trimmed and left-padded with zeros:
                                        ' category "2" and subcategory "15" give "02015". Entries
                                        ' missing either code are skipped, which keeps
                                        ' AvailableUnits index-aligned with ItemCode.
                                        newBenefitBalance.ItemCode.Add(foodBenefitBalance.CategoryCode.Trim.PadLeft(2, "0"c) & foodBenefitBalance.SubcategoryCode.Trim.PadLeft(3, "0"c))
                                        newBenefitBalance.AvailableUnits.Add(CStr(foodBenefitBalance.AvailableBenefitQuantity))
                                        noItemCodesMapped = False
                                    End If
                                Next
                                ' A period in which no entry yields an item code discards every
                                ' period gathered so far and stops. The caller then gets no
                                ' balances, while responseString still holds the host code.
                                If noItemCodesMapped Then
                                    _onlineBenefits.Clear()
                                    Exit For
                                End If
                                _onlineBenefits.Add(newBenefitBalance)
                            Next
                        End If
                    End If
                End If
            ElseIf _emulatorSubDir = "CDP" Then
                Dim messageHeader = CreateCDPMessageHeader(messageID, incFID.Value, agency, clinic)
                Dim ebtHostResponse As cCDPEBTHostResponse(Of cHouseholdBenefitBalance) = Nothing
                ' The query window starts on PeriodStartDay of the current month and spans five
                ' months: with PeriodStartDay 1, it runs from the 1st of this month through the
                ' last day of the fourth month after it.
                Dim startDate = New Date(Date.Now.Year, Date.Now.Month, PeriodStartDay)
                Dim endDate = startDate.AddMonths(5).AddDays(-1)
                Dim participantID As Long? = 999999999999
                Try
                    ebtHostResponse = _ebtHostController.GetBenefitBalance(incFID.Value, participantID, householdID, eWICCardNr, startDate, endDate, messageHeader)
                Catch ex As Exception
                    HandleCDPExceptions(ex, "Get Benefit Balance")
                End Try
                If ebtHostResponse Is Nothing Then
                    responseString = "9999"
                Else
                    ' On this route the return code comes from the response as a whole. Balances
                    ' are built whenever the result has entries, without checking that code.
                    responseString = ebtHostResponse.ReturnCode
                    Dim response = ebtHostResponse.Result
                    If response IsNot Nothing AndAlso response.BenefitBalances.Count > 0 Then
                        ' Periods are processed by ascending start date, and by descending
                        ' UniqueBenefitID within the same start date, so _onlineBenefits follows
                        ' that order.
                        For Each benefitBalance In (From c In response.BenefitBalances Order By Date.Parse(c.BenefitStartDate), c.UniqueBenefitID Descending Select c).ToList()
                            Dim newBenefitBalance As New BenefitsData
                            Dim benefitBalanceDate = Date.Parse(benefitBalance.BenefitStartDate)
                            newBenefitBalance.StartDate = benefitBalanceDate.Date.ToString("yyyy-MM-dd")
                            newBenefitBalance.IssuingSiteID = CStr(benefitBalance.UniqueBenefitID.Value)
                            ' This route copies every ID in AllUniqueBenefitIDs, while the other
                            ' host route adds only the single UniqueBenefitID.
                            newBenefitBalance.AllUniqueBenefitIDs.AddRange(benefitBalance.AllUniqueBenefitIDs)
                            benefitBalanceDate = Date.Parse(benefitBalance.BenefitEndDate)
                            Dim noItemCodesMapped As Boolean = True
                            newBenefitBalance.EndDate = benefitBalanceDate.Date.ToString("yyyy-MM-dd")
                            newBenefitBalance.ItemCode.Clear()
                            newBenefitBalance.AvailableUnits.Clear()
                            If benefitBalance.FoodBenefitBalances Is Nothing Then
                                Exit For
                            End If
                            For Each foodBenefitBalance In benefitBalance.FoodBenefitBalances
                                If Not String.IsNullOrWhiteSpace(foodBenefitBalance.CategoryCode) AndAlso Not String.IsNullOrWhiteSpace(foodBenefitBalance.SubcategoryCode) Then
                                    newBenefitBalance.ItemCode.Add(foodBenefitBalance.CategoryCode.Trim.PadLeft(2, "0"c) & foodBenefitBalance.SubcategoryCode.Trim.PadLeft(3, "0"c))
                                    newBenefitBalance.AvailableUnits.Add(CStr(foodBenefitBalance.AvailableBenefitQuantity))
                                    noItemCodesMapped = False
                                End If
                            Next
                            If noItemCodesMapped Then
                                _onlineBenefits.Clear()
                                Exit For
                            End If
                            _onlineBenefits.Add(newBenefitBalance)
                        Next
                    End If
                End If
            End If
        End If
        Return responseString
    End Function
#End Region

    ''' <summary>
    ''' Unlocks the PIN of panData's card and returns the host code, with "9999" when the host
    ''' returned Nothing. The status bar shows "Unlocking PIN" until "Ready" is set at the end.
    ''' householdID, eWICCardNr, Agency and Clinic are read through .Value on the routes that use
    ''' them.
    ''' </summary>
    Private Function UnlockPIN(ByVal panData As SelectPANData) As String
        Dim messageID As String = "3500"
        Dim responseString As String = ""
        DisplayStatus("Unlocking PIN")
        If _useEmulator Then
            Dim secAuth = CreateSecurityObject(messageID, panData.incFID.Value)
            If secAuth IsNot Nothing Then
                Dim unlockPinObject As New XElement("UnlockPIN",
                                                    New XElement("HouseholdID", panData.householdID),
                                                    New XElement("eWICCardNumber", panData.eWICCardNr),
                                                    secAuth.XmlValue)
                responseString = SendReceiveEBTHostMessage(messageID, panData.incFID.Value, unlockPinObject)
            End If
        Else
            If _emulatorSubDir = "XEROX" Then
                Dim secAuth = CreateXeroxSecurityObject(messageID, panData.incFID.Value)
                Dim ebtHostResponse = _ebtHostController.UnlockPIN(panData.incFID.Value, CStr(panData.householdID.Value), CStr(panData.eWICCardNr.Value), secAuth)
                If ebtHostResponse Is Nothing Then
                    responseString = "9999"
                Else
                    responseString = ebtHostResponse.Result
                    _securityToken = ebtHostResponse.SecurityToken
                End If
            ElseIf _emulatorSubDir = "CDP" Then
                ' The CDP route sends message "1700" through AddUpdatePIN, passing "005" and
                ' String.Empty as arguments, rather than calling UnlockPIN.
                messageID = "1700"
                Dim messageHeader = CreateCDPMessageHeader(messageID, panData.incFID.Value, CStr(panData.Agency.Value), CStr(panData.Clinic.Value))
                Dim ebtHostResponse As String = _ebtHostController.AddUpdatePIN(panData.incFID.Value, "005", CStr(panData.eWICCardNr.Value), String.Empty, messageHeader)
                If ebtHostResponse Is Nothing Then
                    responseString = "9999"
                Else
                    ' A "1314" reply is rewritten to "0000", so callers treat it the same as a
                    ' "0000" reply.
                    If ebtHostResponse = "1314" Then
                        ebtHostResponse = "0000"
                    End If
                    responseString = ebtHostResponse
                End If
            End If
        End If
        DisplayStatus("Ready")
        Return responseString
    End Function


#Region " Adjust Benefits "

    ''' <summary>
    ''' Single-period form of the call. It wraps benefitData in a one-item list, passes every other
    ''' argument unchanged to the overload taking a List(Of BenefitsData), and returns that
    ''' overload's string.
    ''' </summary>
    Public Function AdjustBenefitBalance(householdID As String,
                                         incFID As Guid,
                                         eWICCardNumber As String,
                                         localAgencyID As String,
                                         clinicID As String,
                                         benefitActionCode As String,
                                         benefitData As BenefitsData) As String

        Dim benefitStateData As New List(Of BenefitsData)
        benefitStateData.Add(benefitData)
        Return AdjustBenefitBalance(householdID, incFID, eWICCardNumber, localAgencyID, clinicID, benefitActionCode, benefitStateData)
    End Function

#End Region

End Class
