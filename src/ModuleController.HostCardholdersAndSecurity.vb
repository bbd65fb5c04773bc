' Queries an EBT host for a household's card records and, when the newest record with a given
' status matches the family's current active card, passes that record's reason and date to
' HotCard. GetCardholdersCardsObj has three paths. When _useEmulator is set it always takes the
' XML emulator path. Otherwise _emulatorSubDir picks a XEROX card search or a CDP card-history
' request, and each path uses its own header builder below. Shared state links the calls:
' _currentIncomeFamily is set first and checked before hot-carding, and _securityToken is stored
' from XEROX responses and copied into every security object. CreateCardHolderPersonObject picks
' the person and fields that describe a cardholder.
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.EBTHostController.Interface
Imports TALMEBEX.EBTHostController.Interface.BusinessEntities
Imports TALMEBEX.EBTHostController.Interface.Services
Imports TALMEBEX.LAClinicCountiesController.Interface.BusinessEntities
Imports TALMEBEX.LAClinicCountiesController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports System.Windows.Forms
Imports System.Xml.Linq

Partial Public Class ModuleController
    Inherits TALMEBEX.Infrastructure.Interface.WorkItemController

    'Private controller level objects

#Region "Public Methods"

    ' Queries the EBT host for the household's cards and hot-cards the active card if it was reported lost
    Public Function GetCardholdersCardsObj(ByVal household As cBenefitFamily, ByVal incF_ID As Guid, ByVal eWICCardNr As String) As String

        ' messageType starts as the code for the emulator and XEROX paths and is overwritten on
        ' the CDP path. hostErrorCode stays empty when no branch assigns it, and IsTimeout below
        ' treats an empty code as a timeout.
        Dim messageType As String = "3600"
        Dim HouseholdID As String = String.Empty
        Dim hostErrorCode As String = String.Empty

        ' The search window is the ten days ending now. Run on the 15th, the start is the 5th.
        Dim endDate As DateTime = DateTime.Now
        Dim startDate As DateTime = endDate.AddDays(-10)

        ' Caches the income family whose ID matches so the hot-card checks later compare against
        ' its active card. If no ID matches, the field keeps whatever it held before this call.
        For Each incomeFamily In household.cIncomeFamilyList
            If incomeFamily.ID = incF_ID Then
                _currentIncomeFamily = incomeFamily
                Exit For
            End If
        Next

        ' _useEmulator is tested first, so it wins over any _emulatorSubDir value.
        If _useEmulator Then

            ' Sets up SecurityAuthorization var for security authorization header values

            Dim securityAuth As SecurityAuthorizationObject = CreateSecurityObject(messageType, incF_ID)

            ' A Nothing security object means sign-on failed and the user was already shown a
            ' message box. No message is sent and the method returns an empty code.
            If securityAuth IsNot Nothing Then

                DisplayStatus("Querying EBT Host for PANs and Statuses")

                HouseholdID = household.GetIncomeFamily(incF_ID).EconomicUnitNr

                ' Card number and status code are sent empty, so the search is by household only.
                ' Dates use yyyy-MM-dd, at most 2 results are requested, and the security XML is
                ' the last child element.
                Dim msg As XElement = _
                                <GetCardholdersCards>
                                    <HouseholdID><%= HouseholdID %></HouseholdID>
                                    <eWICCardNumber></eWICCardNumber>
                                    <SearchStartDate><%= startDate.ToString("yyyy-MM-dd") %></SearchStartDate>
                                    <SearchEndDate><%= endDate.ToString("yyyy-MM-dd") %></SearchEndDate>
                                    <CardStatusCode></CardStatusCode>
                                    <CardholderTypeCode>P</CardholderTypeCode>
                                    <MaximumRequestedCount><%= 2 %></MaximumRequestedCount>
                                    <%= securityAuth.XmlValue %>
                                </GetCardholdersCards>

                hostErrorCode = SendReceiveEBTHostMessage(messageType, incF_ID, msg)

            End If

        ElseIf _emulatorSubDir = "XEROX" Then
            DisplayStatus("Querying EBT Host for PANs and Statuses")

            HouseholdID = household.GetIncomeFamily(incF_ID).EconomicUnitNr

#Region "Security Obj"
            ' Outside the emulator no sign-on happens, so the authorization carries whatever
            ' _securityToken currently holds.
            Dim securityAuth As cSecurityAuthorization = CreateXeroxSecurityObject(messageType, incF_ID)

#End Region

            Dim eWICCardNumber As String = String.Empty
            Dim cardStatusReasonCode As String = String.Empty

            ' Sends the same criteria as the emulator message: no card number, no status filter,
            ' type "P" and a maximum of 2.
            Dim response As cXeroxEBTHostResponse(Of List(Of cCardholderSearchResult)) = _ebtHostController.GetCardHoldersCards(incF_ID, HouseholdID, String.Empty, startDate, endDate, String.Empty, "P", 2, securityAuth)
            If response Is Nothing Then
                hostErrorCode = "9999"
            Else
                ' Keeps the token the host returned so the next security object built by this
                ' class carries it.
                _securityToken = response.SecurityToken
                Dim searchResults = response.Result
                If searchResults.Count > 0 Then
                    ' The return code is read from the first result only. An empty result list
                    ' leaves hostErrorCode empty.
                    hostErrorCode = searchResults(0).FunctionReturnCode
                    If IsValidHostResponse(hostErrorCode) Then
                        ' Keeps only records with status "A002", newest status date first, so
                        ' linqResults(0) is the latest such record.
                        Dim linqResults = From x In searchResults
                                          Where x.CardStatusCode = "A002"
                                          Order By x.CardStatusDate Descending
                                          Select x
                        If linqResults IsNot Nothing AndAlso linqResults.Count > 0 Then
                            eWICCardNumber = linqResults(0).eWICCardNumber
                            ' Hot-carding needs a cached family whose current card is active.
                            ' Convert.ToDecimal throws a FormatException if the host's card number
                            ' is not numeric.
                            If _currentIncomeFamily IsNot Nothing AndAlso _currentIncomeFamily.CurrentActiveCard IsNot Nothing AndAlso _currentIncomeFamily.CurrentActiveCard.IsAnActiveCard Then
                                If _currentIncomeFamily.CurrentActiveCard.CardNr = Convert.ToDecimal(eWICCardNumber) Then
                                    cardStatusReasonCode = linqResults(0).CardStatusReasonCode
                                    Dim lostDate As DateTimeOffset = linqResults(0).CardStatusDate
                                    ' HotCard receives the host's reason code and status date,
                                    ' with False for both flags.
                                    HotCard(False, cardStatusReasonCode, lostDate, False)
                                End If
                            End If
                        End If

                    End If
                End If
            End If
        ElseIf _emulatorSubDir = "CDP" Then

            DisplayStatus("Querying EBT Host for PANs and Statuses")

            ' This path reads the family again from the household, but the hot-card check below
            ' still uses _currentIncomeFamily.
            Dim currentFamily As cIncomeFamily = household.GetIncomeFamily(incF_ID)
            HouseholdID = currentFamily.EconomicUnitNr

            ' Without a card number from the caller the family's current active card is queried.
            ' A family with neither ends the CDP path here. It shows "Ready" and returns success
            ' code "0000" without contacting the host.
            If String.IsNullOrWhiteSpace(eWICCardNr) AndAlso currentFamily.CurrentActiveCard IsNot Nothing Then
                eWICCardNr = currentFamily.CurrentActiveCard.CardNr.ToString()
            ElseIf String.IsNullOrWhiteSpace(eWICCardNr) Then
                DisplayStatus("Ready")
                Return "0000"
            End If

            messageType = "3700" ' 3700 is Get Card History

#Region "Security Obj"

            ' Agency and clinic are passed empty. CreateCDPMessageHeader uses them only when Data
            ' is Nothing.
            Dim messageHeader As cMessageHeader = Me.CreateCDPMessageHeader(messageType, incF_ID, "", "")

#End Region

            Dim eWICCardNumber As String = String.Empty
            Dim cardStatusReasonCode As String = String.Empty

            Dim response As cCDPEBTHostResponse(Of List(Of cCardHistoryResult)) = Nothing

            Try
                ' The upper bound is moved one day past now, so a run on the 15th searches the 5th
                ' through the 16th. Any exception is logged and becomes a Nothing response, which
                ' maps to "9999".
                response = _ebtHostController.GetCardHistory(incF_ID, eWICCardNr, startDate, endDate.AddDays(1), "P", HouseholdID, messageHeader)
            Catch ex As Exception
                response = Nothing
                HandleCDPExceptions(ex, "Get Card History")
            End Try

            If response Is Nothing Then
                hostErrorCode = "9999"
            Else
                ' Unlike XEROX, the code comes from the response itself, so an empty history still
                ' returns the host's code.
                hostErrorCode = response.ReturnCode
                Dim historyResults = response.Result
                ' Keeps history entries with action "003", newest effective date first, and uses
                ' only the first.
                If historyResults.Count > 0 AndAlso IsValidHostResponse(hostErrorCode) Then
                    Dim linqResults = From x In historyResults
                                      Where x.ActionCode = "003"
                                      Order By x.EffectiveDate Descending
                                      Select x
                    If linqResults IsNot Nothing AndAlso linqResults.Count > 0 Then
                        eWICCardNumber = linqResults(0).CardNumber
                        If _currentIncomeFamily IsNot Nothing AndAlso _currentIncomeFamily.CurrentActiveCard IsNot Nothing AndAlso _currentIncomeFamily.CurrentActiveCard.IsAnActiveCard Then
                            If _currentIncomeFamily.CurrentActiveCard.CardNr = Convert.ToDecimal(eWICCardNumber) Then
                                cardStatusReasonCode = linqResults(0).ReasonCode
                                ' Adds the local offset to EffectiveDate and stamps it with that
                                ' same offset. An effective time of 10:00 with offset -08:00
                                ' becomes 02:00-08:00, the same instant as 10:00 UTC.
                                Dim timeOffset As TimeSpan = DateTimeOffset.Now.Offset
                                Dim lostDate As DateTimeOffset = New DateTimeOffset(linqResults(0).EffectiveDate.Add(timeOffset), timeOffset)
                                HotCard(False, cardStatusReasonCode, lostDate, False)
                            End If
                        End If
                    End If
                End If
            End If

        End If

        ' Every path except the CDP early return reaches this reset. The early return shows Ready
        ' itself.
        DisplayStatus("Ready")

        Return hostErrorCode

    End Function


#End Region

#Region "LogZeroUniqueBenefitID"
    Private Sub LogZeroUniqueBenefitID(ByVal location As String, ByVal linenumber As Integer, ByVal bd As EDISDataDefinitions.BenefitsData, ByVal transactionType As String)

    End Sub
#End Region

#Region "HandleCDPExceptions"
    ''' <summary>
    ''' Logs a CDP failure through the work item's error log service instead of rethrowing, so the
    ''' caller continues with a Nothing response.
    ''' </summary>
    Private Sub HandleCDPExceptions(ByVal ex As Exception, ByVal area As String)

        Dim svcLog As ErrorLogController.Interface.Services.IErrorLogService = Me.WorkItem.Services.Get(Of ErrorLogController.Interface.Services.IErrorLogService)(True)
        Dim errorid As Integer = 0

        ' If the exception carries a positive ErrorID in Data, that ID is passed to SaveErrorLog.
        ' A missing, zero or negative ID makes SaveErrorLog start a new entry. Convert.ToInt32
        ' throws if the stored value is not numeric.
        If ex.Data IsNot Nothing AndAlso ex.Data.Contains("ErrorID") Then
            errorid = Convert.ToInt32(ex.Data("ErrorID"))
        End If

        If errorid <= 0 Then
            errorid = svcLog.SaveErrorLog(ex, ex.StackTrace)
        Else
            errorid = svcLog.SaveErrorLog(errorid, ex, ex.StackTrace)
        End If

    End Sub
#End Region

#Region "IsValidHostResponse"
    ''' <summary>
    ''' Both host types accept the same four codes: "0000", "0018" and their minus-prefixed forms.
    ''' For example, "-0018" gives True and "0019" gives False. Any other _emulatorSubDir value
    ''' always gives False.
    ''' </summary>
    Private Function IsValidHostResponse(ByVal code As String) As Boolean

        Dim result As Boolean = False

        If _emulatorSubDir = "XEROX" Then
            result = code = "0000" Or code = "0018" Or code = "-0000" Or code = "-0018"
        ElseIf _emulatorSubDir = "CDP" Then
            result = (code = "0000" Or code = "0018" Or code = "-0000" Or code = "-0018")
        End If
        Return result

    End Function
#End Region

#Region "IsTimeout"
    Private Function IsTimeout(ByVal code As String) As Boolean

        ' OrElse keeps Trim from running on Nothing. Empty, whitespace and a lone "-" count as
        ' timeouts, so " - " gives True and "0000" gives False.
        Return String.IsNullOrWhiteSpace(code) OrElse code.Trim = "-"

    End Function
#End Region

#Region "CreateXeroxSecurityObject"
    ''' <summary>
    ''' Builds the XEROX authorization from three system parameters, the logged-in staff person and
    ''' the current token. When an integer parameter has no value its string stays empty, and the
    ''' CShort conversions further down throw on it.
    ''' </summary>
    Private Function CreateXeroxSecurityObject(ByVal messageType As String, ByVal incFID As Guid) As cSecurityAuthorization

        Dim SecurityAuth As New cSecurityAuthorization

        Dim EbtHostID As String = String.Empty
        Dim sysParam As cSystemParameter = _sysParamService.GetSystemParameter("System.EBT.EBTHostID")
        If sysParam.IntegerValue.HasValue Then
            EbtHostID = sysParam.IntegerValue.Value.ToString
        End If

        Dim eWICStateAgencyID As String = String.Empty
        sysParam = _sysParamService.GetSystemParameter("System.EBT.WICAuthorityID")
        eWICStateAgencyID = sysParam.CharacterValue

        Dim eWICMISID As String = String.Empty
        sysParam = _sysParamService.GetSystemParameter("System.EBT.WICMISID")
        If sysParam.IntegerValue.HasValue Then
            eWICMISID = sysParam.IntegerValue.Value.ToString
        End If

        ' Sign-on runs only under _useEmulator. GetCardholdersCardsObj calls this builder only
        ' when _useEmulator is False, so this block is skipped on that path.
        If _useEmulator Then
            SignOn(incFID)
            If String.IsNullOrWhiteSpace(_securityToken) Then
                MessageBox.Show("Unable to sign on to EBT Host and obtain security token.  Please try again or report this error to the Help Desk.", "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End If
        End If

        Dim stfpID As Guid = Me.WorkItem.Services.Get(Of LoginController.Interface.Services.ILoginService)(True).GetStfpID()
        Dim user As UserController.Interface.BusinessEntities.cStaffPerson = Me.WorkItem.Services.Get(Of UserController.Interface.Services.IUserService)(True).GetUser(stfpID)

        ' The assembled staff name is capped at 50 characters; longer names are cut, not rejected.
        Dim UserName As String = (user.FirstName.Trim + " " + (user.MiddleInitial + " ").Trim() + user.LastName.Trim() + (" " + user.LastNameSuffix).Trim())
        If UserName.Length > 50 Then
            UserName = UserName.Substring(0, 50)
        End If

        'not meant to be a double here
        SecurityAuth.StaffPersonID = stfpID
        SecurityAuth.eWICSystemID = CShort(EbtHostID)
        SecurityAuth.MessageType = messageType
        ' CStr(1.0) turns the Double 1 into the string "1".
        SecurityAuth.MessageVersion = CStr(1.0)
        SecurityAuth.WICStateAgencyID = eWICStateAgencyID
        SecurityAuth.WICMISSystemID = CShort(eWICMISID)
        SecurityAuth.WorkstationID = Environment.MachineName
        SecurityAuth.Username = UserName
        SecurityAuth.MessageDateAndTime = DateTime.Now
        ' The token is whatever SignOn or the last XEROX response left in _securityToken.
        SecurityAuth.SecurityToken = _securityToken

        Return SecurityAuth

    End Function
#End Region

#Region "CreateCDPMessageHeader"
    ''' <summary>
    ''' Builds the CDP header. Agency and clinic come from Data's current family clinic when Data
    ''' exists, and from the arguments otherwise. The password is read from a system parameter.
    ''' </summary>
    Private Function CreateCDPMessageHeader(ByVal messageType As String, ByVal incFID As Guid, Optional ByVal agency As String = "", Optional ByVal clinic As String = "") As cMessageHeader

        Dim MessageHeader As New cMessageHeader

        Dim ICDVersion As String = String.Empty
        Dim WICEBTSystemID As String = String.Empty

        If Data IsNot Nothing Then
            Dim clinicData As cClinicList = _laService.GetClinic(Data.CurrentFamilyClinic.Cln_ID)
            ' The local agency is looked up through the clinic's LA_ID, so both IDs in the header
            ' come from one clinic record.
            Dim agencyData As cLocalAgency = _laService.GetLocalAgency(clinicData.LA_ID)

            MessageHeader.LocalAgencyID = agencyData.FFLocalAgencyID.ToString
            MessageHeader.ClinicID = clinicData.FFClinicID

        Else
            MessageHeader.LocalAgencyID = agency
            ' An empty clinic argument becomes 1; any other value is used as given.
            MessageHeader.ClinicID = IIf(clinic = String.Empty, 1, clinic)
        End If

        Dim sysParam As cSystemParameter = _sysParamService.GetSystemParameter("System.EBT.EBTHostID")
        If sysParam.IntegerValue.HasValue Then
            WICEBTSystemID = sysParam.IntegerValue.Value.ToString
        End If
        ' ICDVersion is copied as stored, so a missing parameter value goes into the header
        ' unchanged.
        sysParam = _sysParamService.GetSystemParameter("System.EBT.Online.Header.ICDVersion")
        ICDVersion = sysParam.CharacterValue

        sysParam = _sysParamService.GetSystemParameter("System.EBT.Online.SystemwideSignOnPassword")
        Dim password As String = sysParam.CharacterValue

        sysParam = _sysParamService.GetSystemParameter("System.EBT.EBTHostID")

        Dim eWICStateAgencyID As String = String.Empty
        sysParam = _sysParamService.GetSystemParameter("System.EBT.WICAuthorityID")
        eWICStateAgencyID = sysParam.CharacterValue

        Dim eWICMISID As String = String.Empty
        sysParam = _sysParamService.GetSystemParameter("System.EBT.WICMISID")
        If sysParam.IntegerValue.HasValue Then
            eWICMISID = sysParam.IntegerValue.Value.ToString
        End If

        ' Same sign-on guard as the XEROX builder. On failure the caller receives Nothing after
        ' the message box.
        If _useEmulator Then
            SignOn(incFID)
            If String.IsNullOrWhiteSpace(_securityToken) Then
                MessageBox.Show("Unable to sign on to EBT Host and obtain security token.  Please try again or report this error to the Help Desk.", "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End If
        End If

        Dim stfpID As Guid = Me.WorkItem.Services.Get(Of LoginController.Interface.Services.ILoginService)(True).GetStfpID()
        Dim user As UserController.Interface.BusinessEntities.cStaffPerson = Me.WorkItem.Services.Get(Of UserController.Interface.Services.IUserService)(True).GetUser(stfpID)

        Dim UserName As String = (user.FirstName.Trim + " " + (user.MiddleInitial + " ").Trim() + user.LastName.Trim() + (" " + user.LastNameSuffix).Trim())
        If UserName.Length > 50 Then
            UserName = UserName.Substring(0, 50)
        End If

        MessageHeader.StaffPersonID = stfpID
        MessageHeader.ICDVersion = ICDVersion
        MessageHeader.FunctionReturnCode = String.Empty

        MessageHeader.WICEBTSystemID = WICEBTSystemID
        MessageHeader.MessageType = messageType
        'not meant to be a double here
        MessageHeader.UniqueTransactionID = CStr(1.0)
        MessageHeader.WICStateAgencyID = eWICStateAgencyID
        MessageHeader.WICMISSystemID = eWICMISID
        MessageHeader.WorkstationID = Environment.MachineName
        MessageHeader.Username = UserName
        MessageHeader.TransmissionDateTime = DateTime.Now
        MessageHeader.Password = password

        Return MessageHeader

    End Function
#End Region

#Region "CreateSecurityObject"
    ''' <summary>
    ''' Emulator-path builder with the same fields as the XEROX variant except StaffPersonID.
    ''' GetCardholdersCardsObj calls it only under _useEmulator, so sign-on always runs first there.
    ''' </summary>
    Private Function CreateSecurityObject(ByVal messageType As String, ByVal incFID As Guid) As SecurityAuthorizationObject

        Dim SecurityAuth As New SecurityAuthorizationObject

        Dim EbtHostID As String = String.Empty
        Dim sysParam As cSystemParameter = _sysParamService.GetSystemParameter("System.EBT.EBTHostID")
        If sysParam.IntegerValue.HasValue Then
            EbtHostID = sysParam.IntegerValue.Value.ToString
        End If

        Dim eWICStateAgencyID As String = String.Empty
        sysParam = _sysParamService.GetSystemParameter("System.EBT.WICAuthorityID")
        eWICStateAgencyID = sysParam.CharacterValue

        Dim eWICMISID As String = String.Empty
        sysParam = _sysParamService.GetSystemParameter("System.EBT.WICMISID")
        If sysParam.IntegerValue.HasValue Then
            eWICMISID = sysParam.IntegerValue.Value.ToString
        End If

        If _useEmulator Then
            SignOn(incFID)
            If String.IsNullOrWhiteSpace(_securityToken) Then
                MessageBox.Show("Unable to sign on to EBT Host and obtain security token.  Please try again or report this error to the Help Desk.", "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End If
        End If

        Dim stfpID As Guid = Me.WorkItem.Services.Get(Of LoginController.Interface.Services.ILoginService)(True).GetStfpID()
        Dim user As UserController.Interface.BusinessEntities.cStaffPerson = Me.WorkItem.Services.Get(Of UserController.Interface.Services.IUserService)(True).GetUser(stfpID)
        Dim UserName As String = (user.FirstName.Trim + " " + (user.MiddleInitial + " ").Trim() + user.LastName.Trim() + (" " + user.LastNameSuffix).Trim())
        If UserName.Length > 50 Then
            UserName = UserName.Substring(0, 50)
        End If

        'not meant to be a double here
        SecurityAuth.eWICSystemID = CShort(EbtHostID)
        SecurityAuth.MessageType = messageType
        SecurityAuth.MessageVersion = CStr(1.0)
        SecurityAuth.WICStateAgencyID = eWICStateAgencyID
        SecurityAuth.WICMISSystemID = CShort(eWICMISID)
        SecurityAuth.WorkstationID = Environment.MachineName
        SecurityAuth.Username = UserName
        SecurityAuth.MessageDateAndTime = DateTime.Now
        SecurityAuth.SecurityToken = _securityToken

        Return SecurityAuth

    End Function
#End Region

#Region "CreateCardHolderPersonObject"
    Private Function CreateCardHolderPersonObject(ByVal benefitFam As cBenefitFamily, ByVal incomeFam As cIncomeFamily) As CardholderPersonObject

        ' Chooses the first foster child among the current participants in the income family's
        ' economic unit. If there is none, it uses the benefit family's endorser.
        Dim cardholder = New CardholderPersonObject

        Dim firstName As String = String.Empty
        Dim lastName As String = String.Empty
        Dim middleInitial As String = String.Empty
        Dim dateOfBirth As DateTime = DateTime.MinValue

        Dim familyMember As cFamilyMember = Nothing

        Dim activeParticipantList = benefitFam.GetCurrentParticipantsWithinEconmicUnit(incomeFam)

        For Each ptpt As cParticipant In activeParticipantList
            If ptpt.IsFosterChild Then
                familyMember = ptpt.FamilyMember
                Exit For
            End If
        Next

        If familyMember Is Nothing Then
            familyMember = benefitFam.Endorser
        End If

        firstName = familyMember.FirstName.Trim
        lastName = familyMember.LastName.Trim
        middleInitial = familyMember.MiddleName

        ' Without a BirthDt the date stays DateTime.MinValue. CDP prefers BirthDtAsSaved and keeps
        ' its time part; other hosts prefer BirthDtDate, or else BirthDt's date part.
        If familyMember.BirthDt.HasValue Then
            If _emulatorSubDir = "CDP" Then
                If familyMember.BirthDtAsSaved.HasValue Then
                    dateOfBirth = familyMember.BirthDtAsSaved.Value.DateTime
                Else
                    dateOfBirth = familyMember.BirthDt.Value.DateTime
                End If
            Else
                If familyMember.BirthDtDate.HasValue Then
                    dateOfBirth = familyMember.BirthDtDate.Value
                Else
                    dateOfBirth = familyMember.BirthDt.Value.Date
                End If
            End If
        End If

        ' A suffix is joined to the last name with a comma, so "A" with suffix "Jr" becomes "A,
        ' Jr".
        If Not String.IsNullOrWhiteSpace(familyMember.LastNameSuffix) Then
            lastName &= ", " & familyMember.LastNameSuffix
        End If

        ' The middle name is cut to its first character. A blank middle name is left as it is.
        If Not String.IsNullOrWhiteSpace(middleInitial) Then
            middleInitial = middleInitial.Substring(0, 1)
        End If

        Dim emailAddr As String = String.Empty
        ' A Nothing email address becomes an empty string; any other value is trimmed.
        If benefitFam.EmailAddress IsNot Nothing Then
            emailAddr = benefitFam.EmailAddress.Trim
        End If

        ' CDP receives the full DateTime including any time of day, and other hosts receive only
        ' the date.
        If _emulatorSubDir = "CDP" Then
            cardholder.DateOfBirth = dateOfBirth
        Else
            cardholder.DateOfBirth = dateOfBirth.Date
        End If

        cardholder.EmailAddress = emailAddr
        cardholder.FirstName = firstName
        cardholder.LastName = lastName
        cardholder.MiddleInitial = middleInitial

        Return cardholder

    End Function

#End Region

End Class
