' Sends card deactivation, card replacement and household demographic (EBA) updates to the EBT
' host through one of three transports. _useEmulator is checked first and selects the emulator,
' which receives hand-built XML through SendReceiveEBTHostMessage; otherwise _emulatorSubDir
' selects the XEROX or CDP calls on _ebtHostController. Each public function builds cardholder or
' household objects from the benefit family and the income family found by its ID, sends the
' message and returns the host's reply as a string code. "9999" stands for no reply from the
' controller, and "1026" for a cardholder or household object that could not be built. XEROX
' replies also overwrite the shared _securityToken field, and UpdateEBA sends an 1100 update
' followed by a 1400 cardholder update, returning the reply of the last message sent.
Imports EBTCardReader.Interface
Imports EBTCardReader.Interface.Controllers.CardReaderText
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.Infrastructure.Layout
Imports TALMEBEX.EBTHostController.Interface
Imports TALMEBEX.EBTHostController.Interface.BusinessEntities

Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

Partial Public Class ModuleController
    Inherits TALMEBEX.Infrastructure.Interface.WorkItemController

#Region " Module Level Variables "
#End Region

#Region " Business Rules "

    ''' <summary>
    ''' Reports a card as hot with status code A002, the reason in hotCardReason and no replacement
    ''' number, and returns the host reply. incFID must hold a value, because it is unwrapped to
    ''' Guid before any branch runs. When _useEmulator is False and _emulatorSubDir is neither XEROX
    ''' nor CDP, no message is sent and an empty string comes back; the emulator branch also returns
    ''' empty when no security object is produced.
    ''' </summary>
    Public Function DeactivateCard(ByVal household As cBenefitFamily, _
                                   ByVal householdID As String, _
                                   ByVal incFID As Guid?, _
                                   ByVal eWICCardNr As String, _
                                   ByVal hotCardReason As String) As String
        ' 1400 is passed both to the security object builders and to the send calls, so every
        ' transport here sends under the same function number.
        Const securityFunction As String = "1400"
        ' Stays empty unless a branch below assigns it, and that empty value is what is returned
        ' when nothing is sent.
        Dim strResponse As String = String.Empty
        Dim incf As cIncomeFamily


        DisplayStatus("Deactivating Card")
        ' The income family supplies the cardholder data. The chp built next is used only by the
        ' XEROX branch; the emulator and CDP branches build their own cardholder objects from the
        ' same household and income family.
        incf = household.GetIncomeFamily(CType(incFID, Guid))
        Dim chp As cCardholderPerson = CreateCardHolderPerson(household, incf)
        If _useEmulator Then
            Dim security As SecurityAuthorizationObject = CreateSecurityObject(securityFunction, CType(incFID, Guid))
            ' Without a security object no XML is built or sent and strResponse stays empty.
            If security IsNot Nothing Then
                Dim chpo As CardholderPersonObject = CreateCardHolderPersonObject(household, incf)
                Dim xml As System.Xml.Linq.XElement

                ' The same UpdateCardholder layout also serves ReplaceCard. Here the current card
                ' goes in eWICCardNumber, ReplacementeWICCardNumber is empty, and the status date
                ' is today as a four-digit year, month and day joined by dashes. The cardholder
                ' and security elements are appended last.
                xml = New System.Xml.Linq.XElement("UpdateCardholder", _
                                                   New System.Xml.Linq.XElement("HouseholdID", householdID), _
                                                   New System.Xml.Linq.XElement("eWICCardNumber", eWICCardNr), _
                                                   New System.Xml.Linq.XElement("CardStatusCode", "A002"), _
                                                   New System.Xml.Linq.XElement("CardStatusReasonCode", hotCardReason), _
                                                   New System.Xml.Linq.XElement("CardStatusDate", Date.Now.ToString("yyyy-MM-dd")), _
                                                   New System.Xml.Linq.XElement("ReplacementeWICCardNumber", String.Empty), _
                                                   New System.Xml.Linq.XElement("CardholderTypeCode", "P"), _
                                                   chpo.XmlVal, _
                                                   security.XmlValue)


                strResponse = SendReceiveEBTHostMessage(securityFunction, CType(incFID, Guid), xml)
            End If
        ElseIf _emulatorSubDir = "XEROX" Then
            Dim ebtHostResp As cXeroxEBTHostResponse(Of String)
            Dim security As cSecurityAuthorization = Me.CreateXeroxSecurityObject(securityFunction, CType(incFID, Guid))

            ' The argument order matches the emulator XML: household, card, status code, reason,
            ' status date, empty replacement number, type P, then the full cardholder person built
            ' above.
            ebtHostResp = _ebtHostController.UpdateCardHolder(CType(incFID, Guid), _
                                                              householdID, _
                                                              eWICCardNr, _
                                                              "A002", _
                                                              hotCardReason, _
                                                              DateTime.Now, _
                                                              String.Empty, _
                                                              "P", _
                                                              chp, _
                                                              security)
            ' A Nothing response is reported as 9999. Otherwise both the result code and the
            ' returned security token are kept, and the token replaces _securityToken.
            If ebtHostResp IsNot Nothing Then
                With ebtHostResp
                    strResponse = .Result
                    _securityToken = .SecurityToken
                End With
            Else
                strResponse = "9999"
            End If
        ElseIf _emulatorSubDir = "CDP" Then
            Dim cdp_msgHeader As cMessageHeader = CreateCDPMessageHeader(securityFunction, CType(incFID, Guid), "", "")
            Dim response As String = Nothing
            Dim cardHolder As cCardHolder = CreateEBTOnlineCardHolder(household, incf)

            ' A Nothing cardholder means the online cardholder could not be built from the
            ' household, so 1026 is returned without contacting the host.
            If cardHolder IsNot Nothing Then
                cardHolder.CardNumber = eWICCardNr
                cardHolder.ReasonCode = hotCardReason
                cardHolder.PhoneNumber = CardPhoneNumber(household)
                cardHolder.TypeCode = "P"
                cardHolder.HouseholdID = householdID
                ' 003 is the action code passed for deactivation, with Nothing as the replacement
                ' card. ReplaceCard passes 002 together with the new card number instead.
                response = _ebtHostController.UpdateCardholderCard(CType(incFID, Guid), "003", cardHolder, Nothing, Date.Now, cdp_msgHeader)

                If response IsNot Nothing Then
                    strResponse = response
                Else
                    strResponse = "9999"
                End If
            Else
                strResponse = "1026"
            End If
        End If

        ' Every branch reaches this line, so the status text is reset even when nothing was sent.
        DisplayStatus("Ready")
        Return strResponse
    End Function

    ''' <summary>
    ''' Sends an Update Cardholder message that retires oldCard with reason replCardReasonCd and
    ''' names eWICCardNr as its replacement, then returns the host's reply code. The branch choice,
    ''' return codes and empty-string results follow DeactivateCard. The differences are where the
    ''' new card number goes and the XEROX handling of needsHotCardTransaction, which defaults to
    ''' True and then leaves oldCard unchanged.
    ''' </summary>
    Public Function ReplaceCard(ByVal household As cBenefitFamily, _
                                ByVal householdID As String, _
                                ByVal incFID As Guid, _
                                ByVal oldCard As String, _
                                ByVal eWICCardNr As String, _
                                ByVal replCardReasonCd As String, _
                                Optional ByVal needsHotCardTransaction As Boolean = True) As String
        Const securityFunction As String = "1400"

        Dim strResponse As String = String.Empty
        Dim incf As cIncomeFamily
        DisplayStatus("Replacing Card")

        incf = household.GetIncomeFamily(incFID)

        Dim chp As cCardholderPerson = CreateCardHolderPerson(household, incf)

        ' Xerox Change:
        ' Per moving of the Xerox Hot Card completion into the create application,
        ' the ReplaceCard needs to only pass the new card number and not "replace"
        ' the current card number on the card.
        If _emulatorSubDir = "XEROX" AndAlso Not needsHotCardTransaction Then
            ' This runs before the transport branch, so it also empties eWICCardNumber in the
            ' emulator XML when _useEmulator is True and _emulatorSubDir is XEROX.
            oldCard = String.Empty
        End If

        If _useEmulator Then
            Dim security As SecurityAuthorizationObject = CreateSecurityObject(securityFunction, incFID)
            If security IsNot Nothing Then
                ' The income family is looked up again here instead of reusing incf; both lookups
                ' use the same incFID.
                Dim chpo As CardholderPersonObject = CreateCardHolderPersonObject(household, household.GetIncomeFamily(incFID))
                Dim xml As System.Xml.Linq.XElement

                ' Unlike the deactivation message, eWICCardNumber holds the card being replaced
                ' (possibly emptied above) and ReplacementeWICCardNumber holds the new card.
                xml = New System.Xml.Linq.XElement("UpdateCardholder", _
                                                   New System.Xml.Linq.XElement("HouseholdID", householdID), _
                                                   New System.Xml.Linq.XElement("eWICCardNumber", oldCard), _
                                                   New System.Xml.Linq.XElement("CardStatusCode", "A002"), _
                                                   New System.Xml.Linq.XElement("CardStatusReasonCode", replCardReasonCd), _
                                                   New System.Xml.Linq.XElement("CardStatusDate", Date.Now.ToString("yyyy-MM-dd")), _
                                                   New System.Xml.Linq.XElement("ReplacementeWICCardNumber", eWICCardNr), _
                                                   New System.Xml.Linq.XElement("CardholderTypeCode", "P"), _
                                                   chpo.XmlVal, _
                                                   security.XmlValue)


                strResponse = SendReceiveEBTHostMessage(securityFunction, incFID, xml)
            End If
        ElseIf _emulatorSubDir = "XEROX" Then
            ' Only the first name, last name, middle initial, email and the date part of the birth
            ' date are copied from chp. Any other cardholder data chp carries is therefore not
            ' sent on a XEROX replacement, whereas DeactivateCard passes chp whole.
            Dim chp1 As New cCardholderPerson
            Dim ebtHostResp As cXeroxEBTHostResponse(Of String)
            Dim security As cSecurityAuthorization = Me.CreateXeroxSecurityObject(securityFunction, incFID)


            With chp1
                .DateOfBirth = chp.DateOfBirth.Date
                .EmailAddress = chp.EmailAddress
                .FirstName = chp.FirstName
                .LastName = chp.LastName
                .MiddleInitial = chp.MiddleInitial
            End With

            ' The new card number goes in the replacement position, after the status date, and the
            ' trimmed chp1 is sent in place of chp.
            ebtHostResp = _ebtHostController.UpdateCardHolder(incFID, _
                                                              householdID, _
                                                              oldCard, _
                                                              "A002", _
                                                              replCardReasonCd, _
                                                              DateTime.Now, _
                                                              eWICCardNr, _
                                                              "P", _
                                                              chp1, _
                                                              security)
            ' Result handling is the same as in DeactivateCard: 9999 when there is no reply,
            ' otherwise the result and a new security token.
            If ebtHostResp IsNot Nothing Then
                With ebtHostResp
                    strResponse = .Result
                    _securityToken = .SecurityToken
                End With
            Else
                strResponse = "9999"
            End If

        ElseIf _emulatorSubDir = "CDP" Then
            Dim cardHolder As cCardHolder = CreateEBTOnlineCardHolder(household, incf)
            Dim cdp_msgHeader As cMessageHeader = CreateCDPMessageHeader(securityFunction, incFID, "", "")

            If cardHolder IsNot Nothing Then
                cardHolder.CardNumber = oldCard
                cardHolder.ReasonCode = replCardReasonCd
                cardHolder.PhoneNumber = CardPhoneNumber(household)
                cardHolder.TypeCode = "P"
                cardHolder.HouseholdID = householdID
                ' Action code 002 is sent with eWICCardNr as the replacement card, where
                ' deactivation sends 003 and Nothing.
                Dim response As String = _ebtHostController.UpdateCardholderCard(incFID, "002", cardHolder, eWICCardNr, Date.Now, cdp_msgHeader)

                If response IsNot Nothing Then
                    strResponse = response
                Else
                    strResponse = "9999"
                End If
            Else
                strResponse = "1026"
            End If
        End If

        DisplayStatus("Ready")
        Return strResponse
    End Function

    ''' <summary>
    ''' Validates the household, then sends the EBA demographic update (1100). If the host answered
    ''' or timed out, it follows with a 1400 cardholder update for the family's current card and
    ''' returns the code from the last message sent. Validation returns before any message: 1026
    ''' when no Xerox household can be built, 1030 when the head of household's birth date is the
    ''' default Date, and 1307 when the cardholder's is. Without a usable card, the 1100 reply is
    ''' returned; on the emulator and XEROX paths the same holds when the card has no dated latest
    ''' transaction.
    ''' </summary>
    Public Function UpdateEBA(ByVal household As cBenefitFamily, _
                              ByVal incF_ID As Guid) As String
        Dim securityFunction As String = String.Empty
        Dim headOfHouseholdEconomicUnitNr As String = String.Empty
        Dim hostResponse As String = String.Empty
        Dim incF As cIncomeFamily


        incF = household.GetIncomeFamily(incF_ID)

        ' The income family's economic unit number, not a household ID argument, becomes
        ' HouseholdID in the 1400 messages on the emulator and XEROX paths.
        headOfHouseholdEconomicUnitNr = incF.EconomicUnitNr.ToString
        ' hh is built for every transport and serves as the validation gate below, but only the
        ' XEROX branch sends it. The emulator builds a HouseholdObject, and CDP builds a CDP
        ' household with E002 instead of A001.
        Dim hh As Xerox.cHousehold = CreateHousehold(household, incF, "A001")

        'If there is no HH object to be created then return an error
        If hh Is Nothing Then
            Return "1026"

        ElseIf (hh.HeadOfHouseholdPerson.DateOfBirth = Nothing) Then
            ' Comparing a Date with Nothing compares it against the default Date value, so an
            ' unset birth date fails this test.
            Return "1030"

        Else
            'Validate that the cardholder has a valid DOB before sending the EBA Update (1100)
            Dim chp As cCardholderPerson = CreateCardHolderPerson(household, household.GetIncomeFamily(incF_ID))
            If (chp.DateOfBirth = Nothing) Then
                Return "1307"

            Else
                DisplayStatus("Updating EBT Host Demographics")

                If _useEmulator Then
                    ' Both the security object and the send are keyed by 1100 for the demographic
                    ' update, and they switch to 1400 for the follow-up.
                    securityFunction = "1100"
                    Dim security As SecurityAuthorizationObject = CreateSecurityObject(securityFunction, incF_ID)
                    ' If no 1100 security object is produced, nothing is sent, not even the 1400,
                    ' and an empty string is returned.
                    If security IsNot Nothing Then
                        Dim ho As HouseholdObject = CreateHouseholdObject(household, incF, "A001")
                        If ho IsNot Nothing Then
                            ' The birth date is checked again because the emulator's
                            ' HouseholdObject is built separately from the hh validated above.
                            If (ho.HeadOfHouseholdPersonObject.DateOfBirth = Nothing) Then
                                Return "1030"
                            Else
                                Dim xml As System.Xml.Linq.XElement

                                xml = New System.Xml.Linq.XElement("UpdateEBA", _
                                                                   ho.XmlVal, _
                                                                   security.XmlValue)
                                hostResponse = SendReceiveEBTHostMessage(securityFunction, incF_ID, xml)
                            End If



                            '' On receiving Timeout (OR) a valid host response, send an Update Cardholder (1400) transaction to
                            '' apply the most recent card transaction to the EBT host if exists else ignore this step.
                            securityFunction = "1400"
                            ' The 1400 security object is created before the reply is tested,
                            ' whether or not the follow-up is then sent.
                            security = CreateSecurityObject(securityFunction, incF_ID)
                            ' hostResponse still holds the 1100 reply here. Any reply that is
                            ' neither a timeout nor valid is returned as it is, with no 1400.
                            If (IsTimeout(hostResponse) OrElse IsValidHostResponse(hostResponse)) Then
                                If security IsNot Nothing Then
                                    Dim chpo As CardholderPersonObject = CreateCardHolderPersonObject(household, household.GetIncomeFamily(incF_ID))
                                    Dim xml As System.Xml.Linq.XElement

                                    ' The current active card is preferred, with a fallback to the
                                    ' current hot card; with neither, no 1400 goes out.
                                    Dim ebtCard As cEBTCard = incF.CurrentActiveCard
                                    If ebtCard Is Nothing Then
                                        ebtCard = incF.CurrentHotCard
                                    End If
                                    If ebtCard IsNot Nothing Then

                                        ' This msg can be sent only when there is a latest transaction.
                                        If ebtCard.MostRecentActiveOrHotTransaction.TransactionDt.HasValue Then
                                            ' Only the date part of the latest active-or-hot
                                            ' transaction is sent as the card status date. The
                                            ' status code, reason code and replacement number are
                                            ' all empty.
                                            Dim transDate As DateTime = ebtCard.MostRecentActiveOrHotTransaction.TransactionDt.Value.Date

                                            xml = New System.Xml.Linq.XElement("UpdateCardholder", _
                                                                               New System.Xml.Linq.XElement("HouseholdID", headOfHouseholdEconomicUnitNr), _
                                                                               New System.Xml.Linq.XElement("eWICCardNumber", ebtCard.CardNr.ToString), _
                                                                               New System.Xml.Linq.XElement("CardStatusCode", String.Empty), _
                                                                               New System.Xml.Linq.XElement("CardStatusReasonCode", String.Empty), _
                                                                               New System.Xml.Linq.XElement("CardStatusDate", transDate.ToString("yyyy-MM-dd")), _
                                                                               New System.Xml.Linq.XElement("ReplacementeWICCardNumber", String.Empty), _
                                                                               New System.Xml.Linq.XElement("CardholderTypeCode", "P"), _
                                                                               chpo.XmlVal, _
                                                                               security.XmlValue)

                                            ' This overwrites the 1100 reply, so the caller sees
                                            ' the 1400 result whenever both messages go out.
                                            hostResponse = SendReceiveEBTHostMessage(securityFunction, incF_ID, xml)
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' Reached when the emulator HouseholdObject cannot be built, even
                            ' though hh passed validation.
                            Return "1026"
                        End If
                    End If
                ElseIf _emulatorSubDir = "XEROX" Then
                    securityFunction = "1100"
                    Dim ebtHostResp As cXeroxEBTHostResponse(Of String)
                    Dim security As cSecurityAuthorization = Me.CreateXeroxSecurityObject(securityFunction, incF_ID)

                    ' The XEROX path sends the hh object validated above, with security created
                    ' for function 1100.
                    ebtHostResp = _ebtHostController.UpdateEBA(incF_ID, hh, security)
                    If ebtHostResp Is Nothing Then
                        hostResponse = "9999"
                    Else
                        With ebtHostResp
                            hostResponse = .Result
                            _securityToken = .SecurityToken
                        End With
                    End If

                    ' On receiving a response (OR) Timeout, send the 1400 card holder message
                    If (IsValidHostResponse(hostResponse) OrElse IsTimeout(hostResponse)) Then
                        securityFunction = "1400"
                        ' The 1100 security object is replaced by a 1400 one only after the
                        ' follow-up has been decided.
                        security = CreateXeroxSecurityObject(securityFunction, incF_ID)

                        ' Same card choice as the emulator path: active first, then hot, else no
                        ' 1400 and the 1100 result stands, as it does for a card whose latest
                        ' transaction has no date.
                        Dim ebtCard As cEBTCard = incF.CurrentActiveCard
                        If ebtCard Is Nothing Then
                            ebtCard = incF.CurrentHotCard
                        End If

                        If ebtCard IsNot Nothing AndAlso ebtCard.MostRecentActiveOrHotTransaction.TransactionDt.HasValue Then

                            Dim Card_Active_Dt As DateTime = ebtCard.MostRecentActiveOrHotTransaction.TransactionDt.Value.Date
                            ' chp is the cardholder built for the 1307 check. The status date is
                            ' the date part of the latest transaction, and the status, reason and
                            ' replacement fields are empty.
                            ebtHostResp = _ebtHostController.UpdateCardHolder(incF_ID, _
                                                                              headOfHouseholdEconomicUnitNr, _
                                                                              ebtCard.CardNr.ToString, _
                                                                              String.Empty, _
                                                                              String.Empty, _
                                                                              Card_Active_Dt, _
                                                                              String.Empty, _
                                                                              "P", _
                                                                              chp, _
                                                                              security)
                            ' A missing reply turns the overall result into 9999 even though the
                            ' 1100 update already returned a result.
                            If ebtHostResp Is Nothing Then
                                hostResponse = "9999"
                            Else
                                With ebtHostResp
                                    hostResponse = .Result
                                    _securityToken = .SecurityToken
                                End With
                            End If
                        End If
                    End If 'If (IsValidHostResponse(hostResponse) 
                ElseIf _emulatorSubDir = "CDP" Then
                    securityFunction = "1100"
                    Dim cdp_msgHeader As cMessageHeader = CreateCDPMessageHeader(securityFunction, incF_ID, "", "")
                    ' The CDP household uses E002 where the other transports use A001, and the
                    ' same E002 is passed again in the 1100 call below.
                    Dim ebtOnline_hh As CDP.cHousehold = CreateEBTOnlineHousehold(household, household.GetIncomeFamily(incF_ID), "E002")
                    Dim response As String = String.Empty

                    'Send an EBT Online 1100 message
                    response = _ebtHostController.UpdateEBA(incF_ID, _
                                                            "002", _
                                                            DateTime.Now.Date, _
                                                            ebtOnline_hh, _
                                                            "E002", _
                                                            Nothing, _
                                                            cdp_msgHeader)

                    ' A Nothing reply becomes 9999, which is then tested like any other reply
                    ' before a 1400 is considered.
                    If response IsNot Nothing Then
                        hostResponse = response
                    Else
                        hostResponse = "9999"
                    End If


                    ' On receiving a Host Response or Timeout from the CDP, Send a Card Holder message
                    If (IsValidHostResponse(hostResponse) OrElse IsTimeout(hostResponse)) Then

                        securityFunction = "1400"

                        ' Unlike the other two transports, CDP sends the 1400 for any active or
                        ' hot card without checking for a dated latest transaction, and it uses
                        ' today's date.
                        Dim ebtCard As cEBTCard = incF.CurrentActiveCard
                        If ebtCard Is Nothing Then
                            ebtCard = incF.CurrentHotCard
                        End If

                        If ebtCard IsNot Nothing Then
                            ' A fresh header is built for function 1400 rather than reusing the
                            ' 1100 header.
                            cdp_msgHeader = CreateCDPMessageHeader(securityFunction, incF_ID, "", "")
                            ' The cardholder is assembled from the CDP household already sent with
                            ' the 1100, so its address, person and household ID match that
                            ' message.
                            Dim ebtOnlCardHolder As New cCardHolder

                            ebtOnlCardHolder.CardholderMailingAddress = ebtOnline_hh.HouseholdMailingAddress
                            ebtOnlCardHolder.CardholderPerson = ebtOnline_hh.HeadOfHouseholdPerson
                            ebtOnlCardHolder.PhoneNumber = CardPhoneNumber(household)
                            ebtOnlCardHolder.TypeCode = "P"
                            ebtOnlCardHolder.HouseholdID = ebtOnline_hh.HouseholdID
                            ebtOnlCardHolder.CardNumber = ebtCard.CardNr.ToString

                            ' Action code 002 is sent with an empty string as the replacement
                            ' card, where ReplaceCard passes the new card number.
                            response = _ebtHostController.UpdateCardholderCard(incF_ID, _
                                                                               "002", _
                                                                               ebtOnlCardHolder, _
                                                                               String.Empty, _
                                                                               DateTime.Now.Date, _
                                                                               cdp_msgHeader)

                            If response IsNot Nothing Then
                                hostResponse = response
                            Else
                                hostResponse = "9999"
                            End If
                        End If

                    End If
                End If

                ' Reached only when validation passed and no return inside the branches was taken.
                DisplayStatus("Ready")

            End If
        End If

        ' This is empty when no transport matched or the emulator produced no 1100 security
        ' object; otherwise it is the reply of the last message sent.
        Return hostResponse
    End Function



#End Region

End Class
