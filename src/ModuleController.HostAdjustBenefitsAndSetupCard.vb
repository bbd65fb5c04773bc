' Sends benefit balance adjustments and new card setups to an EBT host. The controller fields
' _useEmulator and _emulatorSubDir select one of three transports: emulator XML sent through
' SendReceiveEBTHostMessage, Xerox service objects, or CDP objects with a message header, both
' sent through _ebtHostController. AdjustBenefitBalance trims and sorts the caller's BenefitsData
' list and turns each unexpired benefit period into a monthly benefit with per-item quantities.
' SetupCard validates the household, creates the account, and only after an accepted result adds
' the head of household as cardholder. Both return host result code strings, and Xerox calls store
' the returned token in the shared _securityToken.
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface
Imports TALMEBEX.EBTHostController.Interface
Imports TALMEBEX.EBTHostController.Interface.BusinessEntities
Imports EDISDataDefinitions

Partial Public Class ModuleController
    Inherits WorkItemController



#Region "Properties"
#End Region
#Region "Controller Properties"

#End Region


#Region " Adjust Benefit Balance Methods "
    ''' <summary>
    ''' Changes the caller's benefitData in place: it removes entries, re-sorts the list and, on the
    ''' emulator path, replaces item lists. It returns "0000" without any host call when nothing is
    ''' left to send, "-1" when any exception escapes, and otherwise the last host response.
    ''' </summary>
    Public Function AdjustBenefitBalance(ByVal householdID As String, ByVal incFID As Guid, ByVal eWICCardNumber As String,
                                         ByVal localAgencyID As String, ByVal clinicID As String,
                                         ByVal benefitActionCode As String, ByVal benefitData As List(Of BenefitsData)) As String
        Const APPLICATION_CODE As String = "2000"
        Dim hostResponse As String = String.Empty
        Dim nextUseDate As Date = Nothing
        Dim nextExpireDate As Date = Nothing
        Dim NextIssuingSiteID As Double? = Nothing
        Dim newMFB As ModuleController.MonthlyFoodBenefitObject = Nothing


        'create security object
        CreateXeroxSecurityObject(APPLICATION_CODE, incFID)

        'create an EBT Host message
        Try

            'Remove the benefit data that are no available benefits
            Dim removeList As New List(Of BenefitsData)
            ' Drops a benefit only when it has exactly one item with code "1" and "0" units, so
            ' {"1"}/{"0"} is removed but {"1","19123"}/{"0","2"} is kept. Matches are collected
            ' first and removed afterwards, because removing from a List during For Each over it
            ' throws.
            For Each forRemoval In benefitData
                If forRemoval.AvailableUnits.Count = 1 AndAlso forRemoval.ItemCode.Count = 1 _
                AndAlso forRemoval.ItemCode(0) = "1" AndAlso forRemoval.AvailableUnits(0) = "0" Then
                    removeList.Add(forRemoval)
                End If
            Next

            If removeList.Count > 0 Then
                For Each b As BenefitsData In removeList
                    benefitData.Remove(b)
                Next
            End If
            'If there is no benefit data then don't make a call to adjust balance
            If benefitData.Count = 0 Then
                Return "0000"
            End If

            'Sort the benefits by expiration date
            Dim bdc As IComparer(Of BenefitsData) = New BenefitsDateComparer
            ' Action code "003" swaps in BenefitsDateComparerReverse, so those periods reach the
            ' host in the opposite order to every other action.
            If benefitActionCode = "003" Then bdc = New BenefitsDateComparerReverse
            benefitData.Sort(bdc)

            ' The CDP REST path runs only when the emulator is off. Every other combination falls
            ' to the Else branch, which sends one message per benefit period.
            If _emulatorSubDir = "CDP" AndAlso _useEmulator = False Then


                Dim msgHeader As cMessageHeader = CreateCDPMessageHeader(APPLICATION_CODE, incFID, String.Empty, String.Empty)

                'Create HouseholdBenefit object
                'Create CDPBenFood object
                Dim hb As New cHouseholdBenefit
                hb.HouseholdID = householdID
                hb.CardNumber = eWICCardNumber
                hb.ActionCode = benefitActionCode

                For Each b As BenefitsData In benefitData

                    ' Date.Parse throws on an unreadable date, and the outer Catch turns that into
                    ' "-1". A period whose end date equals today is still sent, and only earlier
                    ' end dates are skipped.
                    nextUseDate = Date.Parse(b.StartDate)
                    nextExpireDate = Date.Parse(b.EndDate)

                    'Only add FoodBenefits that have not expired
                    If nextExpireDate >= Date.Now.Date Then

                        ' A non-numeric issuing site leaves the CDP issuance ID empty, whereas the
                        ' Else path uses 0 and logs it.
                        If IsNumeric(b.IssuingSiteID) Then
                            NextIssuingSiteID = Double.Parse(b.IssuingSiteID)
                        Else
                            NextIssuingSiteID = Nothing
                        End If

                        Dim cMFB As New CDP.cMonthlyFoodBenefit
                        Dim fbc As New SortedList(Of String, CDP.cFoodBenefit)
                        Dim cfb As New List(Of CDP.cFoodBenefit)
                        cMFB.BenefitBeginDate = nextUseDate
                        cMFB.BenefitEndDate = nextExpireDate
                        ' For action "003" the issuance ID is always left empty, whatever the
                        ' benefit's issuing site is.
                        If benefitActionCode = "003" Then
                            cMFB.BenefitIsuuanceID = Nothing
                        Else
                            cMFB.BenefitIsuuanceID = NextIssuingSiteID
                        End If


                        ' The loop is bounded by AvailableUnits, so ItemCode needs at least as
                        ' many entries. Each non-blank code must be at least five characters long:
                        ' "19123" splits into category "19" and subcategory "123", and a shorter
                        ' code throws, which ends in "-1".
                        For i As Integer = 0 To b.AvailableUnits.Count - 1
                            If Not String.IsNullOrWhiteSpace(b.ItemCode(i)) Then
                                Dim nfb As New CDP.cFoodBenefit
                                nfb.CategoryCode = b.ItemCode(i).Substring(0, 2)
                                nfb.SubCategoryCode = b.ItemCode(i).Substring(2, 3)
                                ' CDec throws on non-numeric units, which also yields "-1".
                                nfb.BenefitQuantity = CDec(b.AvailableUnits(i))
                                ' Positive quantities are always sent, and zero quantities are
                                ' sent only for action "003". Negative quantities are never sent.
                                If nfb.BenefitQuantity > 0 OrElse (nfb.BenefitQuantity = 0 AndAlso benefitActionCode = "003") Then
                                    ' The SortedList orders items by their full item code. A
                                    ' duplicate code within one benefit makes Add throw, so the
                                    ' whole call returns "-1".
                                    fbc.Add(b.ItemCode(i), nfb)
                                End If
                            End If
                        Next

                        For Each v As CDP.cFoodBenefit In fbc.Values
                            cfb.Add(v)
                        Next

                        ' A period left with no food items is not added, so it sends nothing for
                        ' that period.
                        If cfb.Count > 0 Then
                            cMFB.Foodbenefits = cfb
                            hb.MonthlyFoodBenefits.Add(cMFB)
                        End If

                    End If
                Next

                'Make the REST web service call
                Try
                    ' A single call carries every collected period. If no period qualified, hb is
                    ' still sent with an empty MonthlyFoodBenefits list.
                    hostResponse = _ebtHostController.AdjustBenefits(incFID, hb, msgHeader)

                Catch ex As Exception
                    ' HandleCDPExceptions runs first, and the rethrown exception is then caught by
                    ' the outer handler, which returns "-1".
                    HandleCDPExceptions(ex, "Adjust Benefits")
                    Throw ex
                End Try


            Else

                'Create a security object (zXLogin)
                Dim emulatorSecurity As SecurityAuthorizationObject = CreateSecurityObject(APPLICATION_CODE, incFID)

                ' Without an emulator security object the method returns an empty response, and no
                ' benefit is sent.
                If emulatorSecurity Is Nothing Then
                    Return hostResponse
                End If

                For Each b As BenefitsData In benefitData
                    nextUseDate = Date.Parse(b.StartDate)
                    nextExpireDate = Date.Parse(b.EndDate)

                    'Only add FoodBenefits that have not expired
                    If nextExpireDate >= Date.Now.Date Then

                        If IsNumeric(b.IssuingSiteID) Then
                            NextIssuingSiteID = Double.Parse(b.IssuingSiteID)
                        Else
                            ' Unlike the CDP path, a non-numeric issuing site becomes 0 here, and
                            ' the zero case is logged just below.
                            NextIssuingSiteID = 0
                        End If

                        'log unique benefit id if unique benefit id is zero
                        If NextIssuingSiteID = 0 Then
                            LogZeroUniqueBenefitID("AdjustBenefitBalance", 5552, b, benefitActionCode)

                        End If

                        'add one food benefit object for each type of benefit
                        Dim foodBenefitsByItemCode As New SortedList(Of String, FoodBenefitObject)
                        Dim foodBenefitObjectList As New List(Of FoodBenefitObject)
                        newMFB = New MonthlyFoodBenefitObject

                        For i As Integer = 0 To b.AvailableUnits.Count - 1
                            If Not String.IsNullOrWhiteSpace(b.ItemCode(i)) Then
                                Dim nfb As New FoodBenefitObject
                                nfb.CategoryCode = b.ItemCode(i).Substring(0, 2)
                                nfb.SubcategoryCode = b.ItemCode(i).Substring(2, 3)
                                nfb.BenefitQuantity = CDec(b.AvailableUnits(i))
                                ' Zero quantities are dropped on this path even for action "003".
                                If nfb.BenefitQuantity > 0 Then
                                    foodBenefitsByItemCode.Add(b.ItemCode(i), nfb)
                                End If
                            End If
                        Next
                        ' A period without any positive quantity is skipped entirely, including
                        ' the response check that could end the loop.
                        If foodBenefitsByItemCode.Count > 0 Then
                            For Each v As FoodBenefitObject In foodBenefitsByItemCode.Values
                                foodBenefitObjectList.Add(v)
                            Next

                            newMFB.FoodBenefitObject = foodBenefitObjectList.ToArray
                            newMFB.HouseholdID = householdID
                            newMFB.eWICCardNumber = eWICCardNumber
                            newMFB.UniqueBenefitID = NextIssuingSiteID
                            newMFB.LocalAgencyID = localAgencyID
                            newMFB.ClinicID = clinicID
                            newMFB.BenefitStartDate = nextUseDate.Date
                            newMFB.BenefitEndDate = nextExpireDate.Date
                            newMFB.BenefitActionCode = benefitActionCode

                            If newMFB IsNot Nothing Then
                                If _useEmulator Then
                                    If emulatorSecurity IsNot Nothing Then

                                        ' The emulator path rebuilds the item lists from scratch
                                        ' instead of reusing foodBenefitObjectList. Each item
                                        ' becomes code plus quantity in one string: "19123" with
                                        ' "2" gives "191232". Sorting these strings orders items
                                        ' by their five-character code.
                                        Dim sortedCodes As New List(Of String)
                                        Dim sortedUnits As New List(Of String)
                                        Dim sortedList As New List(Of String)
                                        For i As Integer = 0 To b.ItemCode.Count - 1
                                            If b.ItemCode(i).Trim.Length > 0 Then
                                                Dim CategoryCode As String = b.ItemCode(i).Substring(0, 2)
                                                Dim SubcategoryCode As String = b.ItemCode(i).Substring(2, 3)
                                                Dim BenefitQuantity As String = b.AvailableUnits(i)

                                                If CategoryCode.Trim = String.Empty Then
                                                    ' A blank category stops the scan, so items after it
                                                    ' in this benefit are not sent.
                                                    Exit For
                                                End If
                                                Dim stringToAdd As String = CategoryCode + SubcategoryCode + BenefitQuantity
                                                If BenefitQuantity > 0 Then
                                                    sortedList.Add(stringToAdd)
                                                End If
                                            End If
                                        Next
                                        sortedList.Sort()
                                        For Each item As String In sortedList
                                            ' The string is split back at position 5 into code and
                                            ' quantity. A blank or zero quantity is dropped at
                                            ' this point as well.
                                            If item.Substring(5).Trim <> String.Empty AndAlso _
                                                Double.Parse(item.Substring(5).Trim) <> 0 Then
                                                sortedCodes.Add(item.Substring(0, 5))
                                                sortedUnits.Add(item.Substring(5))
                                            End If
                                        Next
                                        ' These assignments overwrite the ItemCode and
                                        ' AvailableUnits of the BenefitsData object in the
                                        ' caller's list.
                                        b.ItemCode = sortedCodes
                                        b.AvailableUnits = sortedUnits

                                        Dim foodbenefitsXml As New XElement("FoodBenefitObject")
                                        For i As Integer = 0 To b.AvailableUnits.Count - 1
                                            Dim foodbenefitXml As New XElement("FoodBenefitObject", _
                                                                        New XElement("CategoryCode", b.ItemCode(i).Substring(0, 2)), _
                                                                        New XElement("SubcategoryCode", b.ItemCode(i).Substring(2, 3)), _
                                                                        New XElement("BenefitQuantity", b.AvailableUnits(i)))
                                            foodbenefitsXml.Add(foodbenefitXml)
                                        Next

                                        ' Dates are written as yyyy-MM-dd. The emulator's security
                                        ' XML is attached inside the monthly benefit element.
                                        Dim monthlyFoodBenefitsXml As New XElement("AdjustBenefits", _
                                        New XElement("MonthlyFoodBenefitObject", _
                                            New XElement("HouseholdID", householdID), _
                                            New XElement("eWICCardNumber", eWICCardNumber), _
                                            New XElement("UniqueBenefitID", NextIssuingSiteID), _
                                            New XElement("LocalAgencyID", localAgencyID), _
                                            New XElement("ClinicID", clinicID), _
                                            New XElement("BenefitStartDate", nextUseDate.ToString("yyyy-MM-dd")), _
                                            New XElement("BenefitEndDate", nextExpireDate.ToString("yyyy-MM-dd")), _
                                            New XElement("BenefitActionCode", benefitActionCode), _
                                            foodbenefitsXml, _
                                            emulatorSecurity.XmlValue))

                                        hostResponse = SendReceiveEBTHostMessage(APPLICATION_CODE, incFID, monthlyFoodBenefitsXml)
                                        ' Pauses one second after each emulator message before the
                                        ' next period is handled.
                                        Threading.Thread.Sleep(1000)
                                    End If

                                ElseIf _emulatorSubDir = "XEROX" Then

                                    'Create Xerox Monthly Benefit object
                                    Dim cMFB = New Xerox.cMonthlyFoodBenefit
                                    ' Takes its food items from foodBenefitObjectList, so this
                                    ' path uses the code-sorted, positive-only items built above.
                                    cMFB.BenefitActionCode = benefitActionCode
                                    cMFB.BenefitBeginDate = nextUseDate
                                    cMFB.BenefitEndDate = nextExpireDate
                                    cMFB.HouseholdID = householdID
                                    cMFB.eWICCardNumber = eWICCardNumber
                                    cMFB.UniqueBenefitID = NextIssuingSiteID
                                    cMFB.LocalAgencyID = localAgencyID
                                    cMFB.ClinicID = clinicID

                                    Dim foodBenefits As New List(Of Xerox.cFoodBenefit)
                                    'add food benefits to the monthly food benefit list
                                    For Each fb As FoodBenefitObject In foodBenefitObjectList
                                        Dim nFB As New Xerox.cFoodBenefit
                                        nFB.BenefitQuantity = fb.BenefitQuantity
                                        nFB.CategoryCode = fb.CategoryCode
                                        nFB.SubCategoryCode = fb.SubcategoryCode
                                        foodBenefits.Add(nFB)
                                    Next
                                    cMFB.FoodBenefits = foodBenefits

                                    'Create the Xerox Security object for this call
                                    Dim xeroxSecurity As cSecurityAuthorization = CreateXeroxSecurityObject(APPLICATION_CODE, incFID)

                                    'Make the web service call
                                    Dim eRes As cXeroxEBTHostResponse(Of String) = _ebtHostController.AdjustBenefits(incFID, cMFB, xeroxSecurity)

                                    ' A Nothing response is mapped to "9999". Otherwise the
                                    ' returned token replaces _securityToken for later Xerox
                                    ' calls.
                                    If eRes IsNot Nothing Then
                                        hostResponse = eRes.Result
                                        _securityToken = eRes.SecurityToken
                                    Else
                                        hostResponse = "9999"
                                    End If
                                End If
                            End If

                            ' The first response that is neither valid nor a timeout stops the
                            ' loop, and that response is returned. After a timeout the remaining
                            ' periods are still sent, and the last response wins.
                            If (Not IsValidHostResponse(hostResponse)) AndAlso (Not IsTimeout(hostResponse)) Then
                                'if an unsuccessful response or a response is received with error
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            ' Every failure in either transport path is reported as "-1" instead of being thrown
            ' to the caller.
            hostResponse = "-1"
        End Try

        Return hostResponse
    End Function

    ''' <summary>
    ''' Builds the Xerox household for validation on every path, including CDP and the emulator. The
    ''' checks run in a fixed order and the first failure wins: "1026" for no household, "1030" for
    ''' a missing head-of-household birth date, "1307" for a missing cardholder birth date, and
    ''' "1028" for a blank ZIP code.
    ''' </summary>
    Public Function SetupCard(ByVal household As cBenefitFamily, ByVal incF_ID As Guid, ByVal eWICCardNr As String) As String
        Dim applicationCode As String = "1000"
        ' The card type "A001" goes to the Xerox and emulator household builders. The CDP path
        ' passes "E001" instead.
        Dim requestCardType As String = "A001" 'A001 == AHB Card
        Dim szResult As String = String.Empty
        Dim householdID As String = String.Empty

        'Use the ehddata object to create the parameter items to call create eAB service

        Dim xeroxHH As Xerox.cHousehold = CreateHousehold(household, household.GetIncomeFamily(incF_ID), requestCardType)

        'If there is an issue with the household information then return an error code
        If xeroxHH Is Nothing Then
            Return "1026"
            'Check for the cardholder head of household date of birth
        ElseIf xeroxHH.HeadOfHouseholdPerson.DateOfBirth = Nothing Then
            Return "1030"
        ElseIf CreateCardHolderPerson(household, household.GetIncomeFamily(incF_ID)).DateOfBirth = Nothing Then
            '1307 Cardholder DOB is NULL
            Return "1307"
            'check for the cardholder head of household zip code
        ElseIf String.IsNullOrWhiteSpace(xeroxHH.HouseholdMailingAddress.ZIPCode) Then
            Return "1028"
        Else
            ' The economic unit number becomes the household ID that is later sent with the
            ' emulator and Xerox cardholder requests.
            householdID = household.GetIncomeFamily(incF_ID).EconomicUnitNr.ToString
        End If

        ' _useEmulator is tested before _emulatorSubDir, so the emulator wins even when a
        ' subdirectory is also set.
        If _useEmulator Then


            'Create a security object (zXLogin)
            Dim emulatorSecurity As SecurityAuthorizationObject = CreateSecurityObject(applicationCode, incF_ID)

            If emulatorSecurity IsNot Nothing Then

                ' The emulator household object is built and checked separately, and it can fail
                ' with "1026" or "1030" even after the Xerox household passed.
                Dim xHH As HouseholdObject = CreateHouseholdObject(household, household.GetIncomeFamily(incF_ID), requestCardType)

                'If there is an issue with the household information then return an error code
                If xHH Is Nothing Then
                    Return "1026"
                ElseIf xHH.HeadOfHouseholdPersonObject.DateOfBirth = Nothing Then
                    Return "1030"
                End If

                'Create the Create eAB Xml object
                Dim createEABXml As New XElement("CreateEBA", xHH.XmlVal, emulatorSecurity.XmlValue)
                szResult = SendReceiveEBTHostMessage(applicationCode, incF_ID, createEABXml)

            End If

        ElseIf _emulatorSubDir = "XEROX" Then

            'Create the Xerox Security object for this call

            Dim xeroxSecurity As cSecurityAuthorization = CreateXeroxSecurityObject(applicationCode, incF_ID)

            'Make the web service call
            Dim eRes As cXeroxEBTHostResponse(Of String) = _ebtHostController.CreateEBA(incF_ID, xeroxHH, xeroxSecurity)

            ' As with benefit adjustment, a Nothing response becomes "9999", and a returned token
            ' is kept for later calls.
            If eRes IsNot Nothing Then
                szResult = eRes.Result
                _securityToken = eRes.SecurityToken
            Else
                szResult = "9999"
            End If

        ElseIf _emulatorSubDir = "CDP" Then

            Dim msgHeader As cMessageHeader = CreateCDPMessageHeader(applicationCode, incF_ID, String.Empty, String.Empty)

            ' The CDP household is built again with card type "E001". Its HouseholdID is used for
            ' the cardholder step below, not the householdID string.
            Dim eHH As CDP.cHousehold = CreateEBTOnlineHousehold(household, household.GetIncomeFamily(incF_ID), "E001")

            Dim cdpResult As String = String.Empty
            cdpResult = _ebtHostController.AddEBA(incF_ID, eHH, msgHeader)

            ' A Nothing result from AddEBA becomes "9999".
            If cdpResult IsNot Nothing Then
                szResult = cdpResult
            Else
                szResult = "9999"
            End If

        End If

        ' The cardholder is added when account creation was accepted or returned "1003". In that
        ' case the cardholder response replaces the creation response as the method's result. A
        ' timeout is replaced by CreateEBATimeout, and any other result is returned unchanged.
        If IsValidHostResponse(szResult) OrElse szResult = "1003" Then

            'Call addCardholder service
            'Use the HouseholdInfo object to create the paramter items to call create eAB service

            'Call addCardholder to add the HOH as a cardholder
            applicationCode = "1300"

            'create security object
            If _useEmulator Then 'Call Xerox web service
                ' The cardholder step runs under application code "1300" instead of the "1000"
                ' used for account creation.
                Dim emulatorSecurity As SecurityAuthorizationObject = CreateSecurityObject(applicationCode, incF_ID)
                If emulatorSecurity IsNot Nothing Then

                    ' The emulator cardholder message uses type "P" together with the household ID
                    ' and card number passed in.
                    Dim cardholder As CardholderPersonObject = CreateCardHolderPersonObject(household, household.GetIncomeFamily(incF_ID))

                    'Create the Add Cardholder Xml object
                    Dim addCardholderXml As New XElement("AddCardholder", _
                                                         New XElement("HouseholdID", householdID), _
                                                         New XElement("eWICCardNumber", eWICCardNr), _
                                                         New XElement("CardholderTypeCode", "P"), _
                                                         cardholder.XmlVal, _
                                                         emulatorSecurity.XmlValue)
                    szResult = SendReceiveEBTHostMessage(applicationCode, incF_ID, addCardholderXml)
                End If

            ElseIf _emulatorSubDir = "XEROX" Then

                'Create the Xerox Security object for this call
                Dim xeroxSecurity As cSecurityAuthorization = CreateXeroxSecurityObject(applicationCode, incF_ID)

                'create a Xerox cardholder
                Dim sendTo As New cCardholderPerson With {.DateOfBirth = xeroxHH.HeadOfHouseholdPerson.DateOfBirth.Date}
                ' Copies the head of household's name and email from the Xerox household built
                ' during validation. The birth date keeps only its date part.
                With sendTo

                    .EmailAddress = xeroxHH.HeadOfHouseholdPerson.EmailAddress
                    .FirstName = xeroxHH.HeadOfHouseholdPerson.FirstName
                    .LastName = xeroxHH.HeadOfHouseholdPerson.LastName
                    .MiddleInitial = xeroxHH.HeadOfHouseholdPerson.MiddleInitial
                End With


                'Make the web service call
                Dim eRes As cXeroxEBTHostResponse(Of String) = _ebtHostController.AddCardHolder(incF_ID, householdID, eWICCardNr, "P", sendTo, xeroxSecurity)

                If eRes IsNot Nothing Then
                    szResult = eRes.Result
                    _securityToken = eRes.SecurityToken
                Else
                    szResult = "9999"
                End If

            ElseIf _emulatorSubDir = "CDP" Then

                'Create the CDP Message Header object for this call
                Dim msgHeader As cMessageHeader = CreateCDPMessageHeader(applicationCode, incF_ID, String.Empty, String.Empty)
                ' The CDP cardholder reuses the online household's mailing address and
                ' head-of-household person, and takes its phone from CardPhoneNumber.
                Dim sendTo As New cCardHolder
                Dim cdpResult As String

                'Create the CDP Household object for this call
                Dim eHH As CDP.cHousehold = CreateEBTOnlineHousehold(household, household.GetIncomeFamily(incF_ID), "E001")

                'load cardholder
                sendTo.CardholderMailingAddress = eHH.HouseholdMailingAddress
                sendTo.CardholderPerson = eHH.HeadOfHouseholdPerson
                sendTo.PhoneNumber = CardPhoneNumber(household)
                sendTo.TypeCode = "P"
                sendTo.HouseholdID = eHH.HouseholdID
                sendTo.CardNumber = eWICCardNr

                cdpResult = _ebtHostController.AddCardHolder(incF_ID, sendTo, msgHeader)


                ' A Nothing result from AddCardHolder becomes "9999".
                If cdpResult IsNot Nothing Then
                    szResult = cdpResult
                Else
                    szResult = "9999"
                End If
            End If
        ElseIf IsTimeout(szResult) Then
            ' A timeout during account creation is reported through CreateEBATimeout instead of
            ' the raw host response.
            szResult = CreateEBATimeout
        End If


        'Return the host response
        Return szResult

    End Function
#End Region


End Class
