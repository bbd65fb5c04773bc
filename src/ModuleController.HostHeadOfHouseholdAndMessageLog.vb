' Builds the household, head-of-household and mailing-address records sent to the EBT host from a
' benefit family and its income family, and logs each host message exchange. The head-of-household
' builders pick the first foster-child participant in the economic unit, or the endorser if there
' is none. They then trim the names, take a middle initial, and choose a birth date based on
' _emulatorSubDir. The address builders fold a family address into two lines of at most 30
' characters, a city of at most 25, and a ZIP with an optional plus-four. CreateHouseholdObject
' combines one of each builder. GetMessageLogResponse and WriteToMessageLog record the host's
' answer.
Imports TALMEBEX
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Presentation
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.Infrastructure.Library.Services
Imports TALMEBEX.Infrastructure.Layout
Imports TALMEBEX.Common.Security

Imports TALMEBEX.Services
Imports TALMEBEX.Services.Interface
Imports TALMEBEX.Services.Interface.Models.SystemAdministration
Imports TALMEBEX.Services.SystemAdministration.BusinessObjects

Imports TALMEBEX.EBTCardReader.Interface.Services
Imports TALMEBEX.EBTCardReader.Interface.Models
Imports TALMEBEX.EBTCardReader.Interface.BusinessEntities

Imports ErrorLogController.Interface.Services

Imports UserController.Interface.Services

Imports CodeController.Interface.Services

Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.EBTHostController.Interface.Services
Imports TALMEBEX.EBTHostController.Interface.BusinessEntities

Imports Microsoft.Practices.CompositeUI

Partial Public Class ModuleController
    Inherits WorkItemController
    Implements IDisposable


    ''' <summary>
    ''' Injected by CompositeUI; in this file it is used only by WriteToMessageLog to save the
    ''' translated message log dataset.
    ''' </summary>
    <ServiceDependency()> Private _msgSvc As SystemAdminProxyService.ISystemAdminProxyService
    ''' <summary>
    ''' Converts the client-side message log dataset into the service entity that _msgSvc accepts;
    ''' it is used only in WriteToMessageLog.
    ''' </summary>
    <ServiceDependency()> Private _translator As IEntityTranslatorService
#Region " Web Service Calls "

#Region " DTR Logon/Logoff Methods "

    ''' <summary>
    ''' Returns the online-household version of the head of household, with names capped at 20
    ''' characters and the suffix kept as its own field. It differs from CreateHeadOfHousehold and
    ''' CreateHeadOfHouseholdObject, which append the suffix to the last name.
    ''' </summary>
    Private Function CreateEBTOnlineHeadOfHousehold(ByVal benefitFam As cBenefitFamily, ByVal incomeFam As cIncomeFamily) As cHouseholdPerson
        Dim rtnHoH As New cHouseholdPerson

        Dim fName As String = String.Empty
        Dim lName As String = String.Empty
        Dim mName As String = String.Empty

        Dim hohBirthDt As Date = Nothing
        Dim hoh As cFamilyMember = Nothing

        Dim participants As ClientList(Of cParticipant) = benefitFam.GetCurrentParticipantsWithinEconmicUnit(incomeFam)
        ' The first foster child in the list wins, and later foster children are ignored.
        For Each participant As cParticipant In participants
            If participant.IsFosterChild Then hoh = participant.FamilyMember : Exit For
        Next
        If hoh Is Nothing Then hoh = benefitFam.Endorser
        fName = hoh.FirstName.Trim
        lName = hoh.LastName.Trim
        mName = hoh.MiddleName

        ' Truncation happens after trimming, so a 23-character last name keeps its first 20
        ' non-padded characters.
        If Not String.IsNullOrWhiteSpace(fName) AndAlso fName.Length > 20 Then
            fName = fName.Substring(0, 20)
        End If
        If Not String.IsNullOrWhiteSpace(lName) AndAlso lName.Length > 20 Then
            lName = lName.Substring(0, 20)
        End If

        ' With no BirthDt the date stays at the Date default (Nothing, the minimum DateTime), even
        ' if the other birth-date properties hold a value.
        If hoh.BirthDt.HasValue Then
            ' Under "CDP" the offset's DateTime keeps its time of day; otherwise only a date value
            ' is used.
            If _emulatorSubDir = "CDP" Then
                If hoh.BirthDtAsSaved.HasValue Then
                    hohBirthDt = hoh.BirthDtAsSaved.Value.DateTime
                Else
                    hohBirthDt = hoh.BirthDt.Value.DateTime
                End If
            Else
                If hoh.BirthDtDate.HasValue Then
                    hohBirthDt = hoh.BirthDtDate.Value
                Else
                    hohBirthDt = hoh.BirthDt.Value.Date
                End If
            End If
        End If
        ' Takes the first character of the untrimmed middle name, so any leading space in the
        ' stored value would become the initial.
        If Not String.IsNullOrWhiteSpace(mName) Then mName = mName.Substring(0, 1)

        Dim email As String = String.Empty
        ' Only Nothing is guarded, so an all-space email trims down to an empty string.
        If Not benefitFam.EmailAddress Is Nothing Then email = benefitFam.EmailAddress.Trim

        rtnHoH.FirstName = fName
        rtnHoH.LastName = lName
        rtnHoH.MiddleInitial = mName
        rtnHoH.EmailAddress = email
        ' Outside "CDP" the time part is dropped again, so the host receives a pure date.
        If _emulatorSubDir = "CDP" Then
            rtnHoH.DateOfBirth = hohBirthDt
        Else
            rtnHoH.DateOfBirth = hohBirthDt.Date
        End If
        ' Any language code other than "SPAN", including an empty one, is sent as "eng".
        If LanguageCd = "SPAN" Then
            rtnHoH.LanguageCode = "spa"
        Else
            rtnHoH.LanguageCode = "eng"
        End If
        ' Gender comes only from the member's first participant entry; it is empty when that list
        ' is empty or its code is blank.
        If hoh.cParticipantList.Count > 0 AndAlso Not String.IsNullOrWhiteSpace(hoh.cParticipantList(0).SexCd) Then
            rtnHoH.Gender = hoh.cParticipantList(0).SexCd.Trim
        Else
            rtnHoH.Gender = String.Empty
        End If
        If String.IsNullOrWhiteSpace(hoh.LastNameSuffix) Then
            rtnHoH.Suffix = String.Empty
        Else
            rtnHoH.Suffix = hoh.LastNameSuffix.Trim
        End If

        Return rtnHoH
    End Function

    Private Function CreateEBTOnlineAddress(ByVal address As cFamilyAddress, ByVal donotMail As Boolean) As cMailingAddress
        Dim rtnAddr As New cMailingAddress
        Dim adLine1 As String = String.Empty
        Dim adline2 As String = String.Empty
        Dim city As String = String.Empty
        Dim state As String = String.Empty
        Dim zipCd As String = String.Empty

        If donotMail Then
            adLine1 = "Do Not Mail"
        Else
            If Not String.IsNullOrWhiteSpace(address.StreetAddrLine1) Then
                ' The length is measured before trimming, so "  " plus 30 letters is cut to its
                ' first 30 characters and then trimmed to 28.
                If address.StreetAddrLine1.Length > 30 Then
                    adLine1 = address.StreetAddrLine1.Substring(0, 30).Trim
                Else
                    adLine1 = address.StreetAddrLine1.Trim
                End If
            End If
            If Not String.IsNullOrWhiteSpace(address.StreetAddrLine2) Then adline2 = address.StreetAddrLine2.Trim & " "
            If Not String.IsNullOrWhiteSpace(address.POBox) Then
                adline2 = adline2 & "P.O. Box " & address.POBox.Trim
            ElseIf Not String.IsNullOrWhiteSpace(address.Apartment) Then
                adline2 = adline2 & "Apartment " & address.Apartment.Trim
            End If
            'To ensure Addressline 2 doesn't exceed 30 chars
            If adline2.Length > 30 Then adline2 = adline2.Substring(0, 30)
            ' The trim removes the trailing space left when only the second street line was
            ' present, and any space exposed by the 30-character cut.
            adline2 = adline2.Trim
            If String.IsNullOrWhiteSpace(adLine1) AndAlso Not String.IsNullOrWhiteSpace(adline2) Then
                adLine1 = adline2
                adline2 = String.Empty
            End If
        End If

        ' The city is also cut before trimming, so leading spaces count toward the 25-character
        ' cap.
        If address.City.Length > 25 Then
            city = address.City.Substring(0, 25).Trim
        Else
            city = address.City.Trim
        End If
        state = address.State.Trim
        zipCd = address.ZipCode.Trim
        ' The plus-four is appended with no hyphen: "12345" and "6789" become "123456789".
        If Not String.IsNullOrWhiteSpace(address.ZipPlus4) Then zipCd = zipCd & address.ZipPlus4.Trim

        rtnAddr.AddressLine1 = adLine1
        rtnAddr.AddressLine2 = adline2
        rtnAddr.City = city
        rtnAddr.ZIPCode = zipCd
        rtnAddr.StateAbbreviation = state

        Return rtnAddr

    End Function
    ''' <summary>
    ''' Assembles the full household record. It returns Nothing when the family has no current
    ''' mailing or "P" address, so callers must check the result before use.
    ''' </summary>
    Private Function CreateHouseholdObject(ByVal benefitFam As cBenefitFamily, ByVal incomeFam As cIncomeFamily, ByVal status As String) As HouseholdObject
        Dim householdObj As New HouseholdObject
        Dim addrObj As HouseholdMailingAddressObject
        Dim hohPerson As HeadOfHouseholdPersonObject
        Dim dnm As Boolean 'dnm = Do Not Mail
        ' A non-blank investigator code switches the household type from "H" to "C".
        Dim isInvestAddress As Boolean = Not String.IsNullOrWhiteSpace(benefitFam.InvestigatorCd)
        Dim houseHoldTypeCode As String = "H"


        ' The first current address of type "M" is preferred, and the first type "P" address is
        ' used only when no "M" address exists.
        Dim bfMailAddress As cFamilyAddress = (From a As cFamilyAddress In benefitFam.CurrentAddresses
                                            Where a.AddressTypeCd.Trim = "M"
                                            Select a).FirstOrDefault
        If bfMailAddress Is Nothing Then
            bfMailAddress = (From a As cFamilyAddress In benefitFam.CurrentAddresses
                                Where a.AddressTypeCd.Trim = "P"
                                Select a).FirstOrDefault
        End If

        If bfMailAddress Is Nothing Then Return Nothing
        If isInvestAddress Then houseHoldTypeCode = "C"

        ' A Nothing do-not-mail flag counts as False, so only an explicit True suppresses the
        ' address lines.
        If Not benefitFam.DoNotMailIn Is Nothing Then
            If benefitFam.DoNotMailIn = True Then
                dnm = True
            Else
                dnm = False
            End If
        Else
            dnm = False
        End If

        hohPerson = CreateHeadOfHouseholdObject(benefitFam, incomeFam)
        If hohPerson Is Nothing Then Return Nothing

        ' The address is built only after the head of household, so both checks for Nothing finish
        ' before any object is populated.
        addrObj = CreateAddressObject(bfMailAddress, dnm)


        householdObj.HeadOfHouseholdPersonObject = hohPerson
        householdObj.HouseholdMailingAddressObject = addrObj
        ' The household ID is the economic unit number of the income family rendered as text, not
        ' an ID from the benefit family.
        householdObj.HouseholdID = incomeFam.EconomicUnitNr.ToString
        householdObj.HouseholdStatusCode = status
        householdObj.HouseholdTypeCode = houseHoldTypeCode

        Return householdObj

    End Function
    ''' <summary>
    ''' Applies the same line, city and ZIP rules as CreateEBTOnlineAddress but fills a
    ''' HouseholdMailingAddressObject.
    ''' </summary>
    Private Function CreateAddressObject(ByVal address As cFamilyAddress, ByVal donotMail As Boolean) As HouseholdMailingAddressObject
        Dim addrObj As New HouseholdMailingAddressObject

        Dim adLine1 As String = String.Empty
        Dim adline2 As String = String.Empty
        Dim city As String = String.Empty
        Dim state As String = String.Empty
        Dim zipCd As String = String.Empty


        If donotMail Then
            adLine1 = "Do Not Mail"
        Else
            If Not String.IsNullOrWhiteSpace(address.StreetAddrLine1) Then
                If address.StreetAddrLine1.Trim.Length > 30 Then
                    adLine1 = address.StreetAddrLine1.Trim.Substring(0, 30)
                Else
                    adLine1 = address.StreetAddrLine1.Trim
                End If
            End If
            If Not String.IsNullOrWhiteSpace(address.StreetAddrLine2) Then adline2 = address.StreetAddrLine2.Trim & " "
            If Not String.IsNullOrWhiteSpace(address.POBox) Then
                adline2 = adline2 & "P.O. Box " & address.POBox.Trim
            ElseIf Not String.IsNullOrWhiteSpace(address.Apartment) Then
                adline2 = adline2 & "Apartment " & address.Apartment.Trim
            End If
            'To ensure Addressline 2 doesn't exceed 30 chars
            If adline2.Length > 30 Then adline2 = adline2.Substring(0, 30)
            adline2 = adline2.Trim
            If String.IsNullOrWhiteSpace(adLine1) AndAlso Not String.IsNullOrWhiteSpace(adline2) Then
                adLine1 = adline2
                adline2 = String.Empty
            End If
        End If

        If address.City.Length > 25 Then
            city = address.City.Substring(0, 25).Trim
        Else
            city = address.City.Trim
        End If

        state = address.State.Trim
        zipCd = address.ZipCode.Trim

        If Not String.IsNullOrWhiteSpace(address.ZipPlus4) Then zipCd = zipCd & address.ZipPlus4.Trim

        addrObj.AddressLine1 = adLine1
        addrObj.AddressLine2 = adline2
        addrObj.City = city
        addrObj.ZIPCode = zipCd
        addrObj.StateAbbreviation = state

        Return addrObj

    End Function
    Private Function CreateAddress(ByVal address As cFamilyAddress, ByVal donotMail As Boolean) As cMailingAddress
        Dim addrObj As New cMailingAddress

        Dim adLine1 As String = String.Empty
        Dim adline2 As String = String.Empty
        Dim city As String = String.Empty
        Dim state As String = String.Empty
        Dim zipCd As String = String.Empty


        If donotMail Then
            adLine1 = "Do Not Mail"
        Else
            If Not String.IsNullOrWhiteSpace(address.StreetAddrLine1) Then
                If address.StreetAddrLine1.Trim.Length > 30 Then
                    adLine1 = address.StreetAddrLine1.Trim.Substring(0, 30)
                Else
                    adLine1 = address.StreetAddrLine1.Trim
                End If
            End If
            If Not String.IsNullOrWhiteSpace(address.StreetAddrLine2) Then adline2 = address.StreetAddrLine2.Trim & " "
            If Not String.IsNullOrWhiteSpace(address.POBox) Then
                adline2 = adline2 & "P.O. Box " & address.POBox.Trim
            ElseIf Not String.IsNullOrWhiteSpace(address.Apartment) Then
                adline2 = adline2 & "Apartment " & address.Apartment.Trim
            End If
            'To ensure Addressline 2 doesn't exceed 30 chars
            If adline2.Length > 30 Then adline2 = adline2.Substring(0, 30)
            adline2 = adline2.Trim
            If String.IsNullOrWhiteSpace(adLine1) AndAlso Not String.IsNullOrWhiteSpace(adline2) Then
                adLine1 = adline2
                adline2 = String.Empty
            End If
        End If

        If address.City.Length > 25 Then
            city = address.City.Substring(0, 25).Trim
        Else
            city = address.City.Trim
        End If

        state = address.State.Trim
        zipCd = address.ZipCode.Trim

        If Not String.IsNullOrWhiteSpace(address.ZipPlus4) Then zipCd = zipCd & address.ZipPlus4.Trim

        addrObj.AddressLine1 = adLine1
        addrObj.AddressLine2 = adline2
        addrObj.City = city
        addrObj.ZIPCode = zipCd
        addrObj.StateAbbreviation = state

        Return addrObj

    End Function
    ''' <summary>
    ''' Builds the head-of-household part of HouseholdObject. Names are not capped at 20 characters
    ''' here, and the suffix is appended to the last name, as in "Smith, Jr".
    ''' </summary>
    Private Function CreateHeadOfHouseholdObject(ByVal benefitFam As cBenefitFamily, ByVal incomeFam As cIncomeFamily) As HeadOfHouseholdPersonObject

        Dim hohObj As New HeadOfHouseholdPersonObject

        Dim fName As String = String.Empty
        Dim lName As String = String.Empty
        Dim mName As String = String.Empty
        Dim hohBirthDt As Date = Nothing
        ' The endorser is the starting default and a foster child overrides it, so the later check
        ' for Nothing matters only when Endorser itself is Nothing.
        Dim hoh As cFamilyMember = benefitFam.Endorser


        For Each participant As cParticipant In benefitFam.GetCurrentParticipantsWithinEconmicUnit(incomeFam)
            If participant.IsFosterChild Then hoh = participant.FamilyMember : Exit For
        Next
        If hoh Is Nothing Then hoh = benefitFam.Endorser
        fName = hoh.FirstName.Trim
        lName = hoh.LastName.Trim
        If Not String.IsNullOrWhiteSpace(hoh.LastNameSuffix) Then
            lName = lName & ", " & hoh.LastNameSuffix.Trim
        End If
        mName = hoh.MiddleName

        If hoh.BirthDt.HasValue Then
            If _emulatorSubDir = "CDP" Then
                If hoh.BirthDtAsSaved.HasValue Then
                    hohBirthDt = hoh.BirthDtAsSaved.Value.DateTime
                Else
                    hohBirthDt = hoh.BirthDt.Value.DateTime
                End If
            Else
                If hoh.BirthDtDate.HasValue Then
                    hohBirthDt = hoh.BirthDtDate.Value
                Else
                    hohBirthDt = hoh.BirthDt.Value.Date
                End If
            End If
        End If
        If Not String.IsNullOrWhiteSpace(mName) Then mName = mName.Substring(0, 1)

        Dim email As String = String.Empty
        ' The email is copied only when it has visible characters; blank or Nothing gives an empty
        ' string.
        If Not String.IsNullOrWhiteSpace(benefitFam.EmailAddress) Then email = benefitFam.EmailAddress.Trim

        hohObj.FirstName = fName
        hohObj.LastName = lName
        hohObj.MiddleInitial = mName
        hohObj.EmailAddress = email
        ' No extra .Date is applied, so under "CDP" the time of day from BirthDtAsSaved or BirthDt
        ' is passed through.
        hohObj.DateOfBirth = hohBirthDt

        Return hohObj

    End Function
    ''' <summary>
    ''' Fills a cHeadOfHouseholdPerson using the same selection and date rules as the online
    ''' version. It skips the 20-character cap, language and gender, and joins the suffix into the
    ''' last name.
    ''' </summary>
    Private Function CreateHeadOfHousehold(ByVal benefitFam As cBenefitFamily, ByVal incomeFam As cIncomeFamily) As cHeadOfHouseholdPerson
        Dim rtnHoH As New cHeadOfHouseholdPerson

        Dim fName As String = String.Empty
        Dim lName As String = String.Empty
        Dim mName As String = String.Empty
        Dim hohBirthDt As Date = Nothing
        Dim hoh As cFamilyMember = Nothing

        Dim participants As ClientList(Of cParticipant) = benefitFam.GetCurrentParticipantsWithinEconmicUnit(incomeFam)
        For Each participant As cParticipant In participants
            If participant.IsFosterChild Then hoh = participant.FamilyMember : Exit For
        Next
        If hoh Is Nothing Then hoh = benefitFam.Endorser
        fName = hoh.FirstName.Trim
        lName = hoh.LastName.Trim
        mName = hoh.MiddleName

        If hoh.BirthDt.HasValue Then
            If _emulatorSubDir = "CDP" Then
                If hoh.BirthDtAsSaved.HasValue Then
                    hohBirthDt = hoh.BirthDtAsSaved.Value.DateTime
                Else
                    hohBirthDt = hoh.BirthDt.Value.DateTime
                End If
            Else
                If hoh.BirthDtDate.HasValue Then
                    hohBirthDt = hoh.BirthDtDate.Value
                Else
                    hohBirthDt = hoh.BirthDt.Value.Date
                End If
            End If
        End If
        ' Here the suffix is appended untrimmed, whereas CreateHeadOfHouseholdObject trims it
        ' first.
        If Not String.IsNullOrWhiteSpace(hoh.LastNameSuffix) Then lName = lName & ", " & hoh.LastNameSuffix
        If Not String.IsNullOrWhiteSpace(mName) Then mName = mName.Substring(0, 1)

        Dim email As String = String.Empty
        If Not benefitFam.EmailAddress Is Nothing Then email = benefitFam.EmailAddress.Trim

        rtnHoH.FirstName = fName
        rtnHoH.LastName = lName
        rtnHoH.MiddleInitial = mName
        rtnHoH.EmailAddress = email
        If _emulatorSubDir = "CDP" Then
            rtnHoH.DateOfBirth = hohBirthDt
        Else
            rtnHoH.DateOfBirth = hohBirthDt.Date
        End If
        Return rtnHoH
    End Function


#End Region

#End Region

    ''' <summary>
    ''' Turns an EBT host return code into a new response record stamped with the current time; the
    ''' resend date is left empty.
    ''' </summary>
    Private Function GetMessageLogResponse(ByVal EBTHostReturnCd As String) As cEBTMessageLogResponse

        Dim EBTMsgResp As New cEBTMessageLogResponse


        EBTMsgResp.ID = Guid.NewGuid
        EBTMsgResp.EBTHostReturnCd = EBTHostReturnCd
        EBTMsgResp.DispositionDt = DateTimeOffset.Now
        EBTMsgResp.ResendDt = Nothing
        Select Case EBTHostReturnCd
            ' "0000" and "0018" both count as success ("S").
            Case "0000", "0018"
                EBTMsgResp.DispositionCd = "S"
            ' An empty code becomes "T"; VB string comparison treats Nothing as equal to
            ' String.Empty, so a Nothing code also lands here.
            Case String.Empty
                EBTMsgResp.DispositionCd = "T"
            ' Every other non-empty code is recorded with disposition "A".
            Case Else
                EBTMsgResp.DispositionCd = "A"
        End Select

        Return EBTMsgResp

    End Function

    ''' <summary>
    ''' Saves one message and its response as a single log entry. The passed response is changed in
    ''' place: it is linked to the new log ID and becomes a child of that log.
    ''' </summary>
    Private Sub WriteToMessageLog(ByVal xmlStr As String, ByVal msgTypeCd As String, ByVal incFID As Guid, ByVal response As cEBTMessageLogResponse)
        Dim msgLog As New cEBTMessageLog

        msgLog.EBTMessageContentsXML = xmlStr
        msgLog.EBTMessageTypeCd = msgTypeCd
        msgLog.Incf_ID = incFID
        msgLog.EBTMessageDt = DateTimeOffset.Now
        ' The log ID has to exist before the next step copies it into the response's EBTML_ID.
        msgLog.ID = Guid.NewGuid

        response.EBTML_ID = msgLog.ID
        msgLog.cEBTMessageLogResponseList.Add(response)


        Dim msgLogDataSet As New cEBTMessageLogDatasetEntity
        msgLogDataSet.cEBTMessageLogList.Add(msgLog)

        ' The log is wrapped in a one-item dataset and translated because the save call takes the
        ' service entity type. There is no error handling here, so any failure in the translation
        ' or the save reaches the caller.
        Dim msgLogDataSetEnt As EBTMessageLogDatasetEntity = _translator.Translate(Of EBTMessageLogDatasetEntity)(msgLogDataSet)
        _msgSvc.SaveEBTMessageLogs(msgLogDataSetEnt)
    End Sub


End Class
