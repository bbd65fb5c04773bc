' Checks whether the signed-in user may open a benefit family, turns EBT host return codes into
' messages with a rollback decision, and converts benefit and demographic data read through the
' EDIS card reader into TALMEBEX card-benefit entities. Both security checks ask ISecurityService
' about application "CS". PrintSmartCardBenefits lazily fills the shared _edis object and reads
' any PAN, benefits or demographics the caller did not pass. It then hands them to
' EDISBenefitsToTALMEBEX, which sorts foods with CompareCategoryNrandSubcategoryNr and lists
' benefit periods newest first. CheckBenefitData validates the same raw card data, and
' EBTDeliveryMode decides how quantities are scaled in both the conversion and the adjustment XML.
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.CodeController.Interface.BusinessEntities
Imports TALMEBEX.CodeController.Interface.Services
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.EDISController.Interface.Services
Imports System.Xml
Imports EDISDataDefinitions
Imports EDIS
Imports System.Text
Imports TALMEBEX.MessageBoardModule.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.WICExtensions

Partial Public Class ModuleController : Inherits WorkItemController : Implements IDisposable

    ''' <summary>
    ''' Returns True only when both the agency and clinic ids have values and the "IN Family" unit
    ''' grants access. With a blank investigator code that is enough. Otherwise the "IN - Family
    ''' Investigator" level decides: Level3 always passes, and Level2 passes only for code "LCL"
    ''' after trimming and upper-casing, so " lcl " is accepted and "ABC" is not. A missing id
    ''' returns False without calling the security service.
    ''' </summary>
    Private Function UserCanAccessFamily(ByVal benefitFamilyId As Guid, ByVal FFLocalAgencyId As Integer?, ByVal FFClinicId As Integer?, ByVal investigatorCode As String) As Boolean

        Dim access As IUnitAccess
        Dim securityLevel As Infrastructure.Interface.Level

        UserCanAccessFamily = False

        If FFClinicId.HasValue AndAlso FFLocalAgencyId.HasValue Then
            ' CShort narrows the agency id, so a value outside the Short range throws
            ' OverflowException here rather than returning False.
            access = GetAccess(UnitName:="IN Family", FFLocalAgencyId:=CShort(FFLocalAgencyId.Value), FFClinicId:=FFClinicId.Value)
            If access IsNot Nothing AndAlso access.CanAccess Then
                If Not String.IsNullOrEmpty(investigatorCode) Then
                    securityLevel = GetSecurityLevel(UnitName:="IN - Family Investigator")
                    ' Any level other than Level2 or Level3 leaves the result False even though
                    ' unit access was granted.
                    Select Case securityLevel
                        Case Infrastructure.Interface.Level.Level2
                            If investigatorCode.Trim.ToUpper = "LCL" Then
                                UserCanAccessFamily = True
                            End If
                        Case Infrastructure.Interface.Level.Level3 'HumanService worker.
                            UserCanAccessFamily = True
                    End Select
                Else
                    UserCanAccessFamily = True
                End If
            End If
        End If

    End Function

    Private Function GetSecurityLevel(ByVal unitName As String) As Infrastructure.Interface.Level
        GetSecurityLevel = Me.WorkItem.Services.Get(Of SecurityController.Interface.Services.ISecurityService)(True) _
            .GetExecutePermissionLevel("CS", _
                                       unitName)
    End Function

    ''' <summary>
    ''' The result may be Nothing, which UserCanAccessFamily treats the same as denied access.
    ''' </summary>
    Private Function GetAccess(ByVal unitName As String, ByVal FFLocalAgencyId As Short?, ByVal FFClinicId As Integer?) As IUnitAccess
        GetAccess = Me.WorkItem.Services.Get(Of SecurityController.Interface.Services.ISecurityService)(True) _
            .GetUnitPermission("CS", _
                               unitName, _
                               FFLocalAgencyId, _
                               FFClinicId)
    End Function

    ''' <summary>
    ''' hostReturnCode is ByRef, and the caller gets it back trimmed and, for a reversal, without
    ''' its leading minus. It must not be Nothing, because Trim is called on it first. A leading "-"
    ''' marks a reversal, and the rest is looked up by AssignedCd in code table 198. doNotRollback
    ''' is set on every path.
    ''' </summary>
    Private Function GetHostErrorMessage(ByRef hostReturnCode As String, ByRef doNotRollback As Boolean) As String
        Dim htErrorLookup As Hashtable
        Dim hostErrors As ClientList(Of cCode) = _codeService.GetCodeList(CodeTableNr:=198, _
                                                                          cacheList:=False).cCodeList
        Dim errorTemplate As String = "EBT Host Error: {0} - {1}"
        Dim ebtError As cCode = Nothing
        Dim isReversal As Boolean = False
        Dim originalhostReturnCode As String


        htErrorLookup = New Hashtable

        hostReturnCode = hostReturnCode.Trim
        originalhostReturnCode = hostReturnCode

        ' Only the first character is tested, so "-0123" is treated as a reversal of code "0123".
        If Not String.IsNullOrWhiteSpace(hostReturnCode) AndAlso hostReturnCode.Substring(0, 1) = "-" Then
            isReversal = True
            hostReturnCode = hostReturnCode.Substring(1)
        End If

        htErrorLookup.Add("AssignedCd", hostReturnCode)
        hostErrors.FindFirstInTheList(LookupKey:=htErrorLookup, _
                                      ObjectFound:=ebtError)

        ' The success code is tested before the lookup result, so "0000" gives an empty message
        ' and no rollback even if table 198 holds a row for it.
        If hostReturnCode = "0000" Then
            GetHostErrorMessage = String.Empty
            doNotRollback = True
        ElseIf Not ebtError Is Nothing Then
            GetHostErrorMessage = String.Format(errorTemplate, hostReturnCode, ebtError.LongDc.Trim)
            doNotRollback = False
        Else
            ' This compares the value from before the minus was stripped, so an empty code or the
            ' timeout marker is reported as a timeout. A timeout skips the rollback unless it is a
            ' reversal.
            If originalhostReturnCode.Trim = String.Empty OrElse originalhostReturnCode.Trim = CreateEBATimeout Then
                GetHostErrorMessage = "EBT Host Error: Timeout"
                If isReversal Then
                    doNotRollback = False
                Else
                    doNotRollback = True
                End If
            Else
                GetHostErrorMessage = "Unknown Error"
                doNotRollback = False
            End If
        End If

        ' Every reversal gets the guidance text, even on success. For example "-0000" yields an
        ' empty message in the first step, so the result is only the guidance text with no leading
        ' newline.
        If isReversal Then
            Dim resolutionString As Object = "There was an error logging your last EBT transaction. " & _
                                             "Do not re-try. Please check Benefit Inquiry to verify " & _
                                             "that your transaction processed or contact your supervisor."
            If Not String.IsNullOrWhiteSpace(GetHostErrorMessage) Then
                GetHostErrorMessage &= vbNewLine
            End If
            GetHostErrorMessage &= resolutionString
        End If

    End Function

    ''' <summary>
    ''' Rebuilds the element tree recursively using only local names. A leaf keeps its value and its
    ''' attributes, which are added unchanged. An element with children is rebuilt from its name and
    ''' its converted child elements only, so its own attributes and text nodes are not carried
    ''' over.
    ''' </summary>
    Private Function RemoveAllNamespaces(ByVal xmlDocument As XElement) As XElement
        Dim el As XElement
        Dim attr As XAttribute
        If (Not xmlDocument.HasElements) Then
            el = New XElement(xmlDocument.Name.LocalName)
            el.Value = xmlDocument.Value
            For Each attr In xmlDocument.Attributes()
                el.Add(attr)
            Next
            Return el
        End If
        Return New XElement(xmlDocument.Name.LocalName, _
                            xmlDocument.Elements.Select(Function(x) RemoveAllNamespaces(x)))
    End Function

    ''' <summary>
    ''' The home number is used only when DoNotCallIn has a value that is False and HomePhoneNr is
    ''' not empty. The alternate number is tried under the same rules only if no home number was
    ''' chosen. Area code and number are joined with no separator, and a flag with no value counts
    ''' as do-not-call.
    ''' </summary>
    Private Function CardPhoneNumber(ByVal houseHold As cBenefitFamily) As String

        Dim phoneNumber As Object = String.Empty

        If houseHold.DoNotCallIn.HasValue AndAlso Not houseHold.DoNotCallIn.Value Then
            If Not String.IsNullOrEmpty(houseHold.HomePhoneNr) Then
                phoneNumber = houseHold.HomePhoneAreaCd & houseHold.HomePhoneNr
            End If
        End If

        If String.IsNullOrEmpty(phoneNumber) AndAlso _
            houseHold.DoNotCallAlternateIn.HasValue AndAlso _
            Not houseHold.DoNotCallAlternateIn.Value AndAlso _
            Not String.IsNullOrEmpty(houseHold.AltPhoneNr) Then
            phoneNumber = houseHold.AltPhoneAreaCd & houseHold.AltPhoneNr
        End If

        Return phoneNumber

    End Function

    ''' <summary>
    ''' Returns the last card error text, and an empty string means the receipt was printed. When
    ''' the device cannot print by itself, any argument not supplied is read from the card. The PAN
    ''' must be exactly 16 characters. A missing PAN, benefits or demographics ends the method with
    ''' CardResult.LastErrorMessage.
    ''' </summary>
    Private Function PrintSmartCardBenefits(Optional ByVal pan As String = "", _
                                            Optional ByVal benefits As List(Of BenefitsData) = Nothing, _
                                            Optional ByVal demo As Demographics = Nothing)

        Dim lastError As String = String.Empty

        ' _edis is fetched once from the EDIS service and reused by later calls.
        If _edis Is Nothing Then
            _edis = _edisService.EDIS
        End If


        If _edis.SupportsPrinting Then
            lastError = _edis.PrintBenefits
        Else
            Dim selectPanData As SelectPANData

            If String.IsNullOrEmpty(pan) Then
                pan = _edis.ReadPAN
            End If

            If Not String.IsNullOrEmpty(pan) AndAlso pan.Length = 16 Then
                If benefits Is Nothing Then
                    benefits = _edis.ReadBenefits
                End If
                If benefits IsNot Nothing Then
                    If demo Is Nothing Then
                        demo = _edis.ReadDemographics
                    End If
                    If demo IsNot Nothing Then

                        selectPanData = New SelectPANData

                        ' Participants with ParticipantID 0 are left off the receipt's participant
                        ' list.
                        For Each participant In demo.Participants
                            If participant.ParticipantID <> 0 Then
                                selectPanData.particpants.Add(New SelectPANData.SelectPANDataParticipant(participant.FirstName, participant.LastName, New DateTimeOffset(participant.EndDate)))
                            End If
                        Next

                        ' UnLockMouse and the "Ready" status in the Finally block run even when
                        ' the conversion or the receipt printing throws.
                        LockMouse()

                        Try
                            For Each benefit In benefits
                                ' In smart card mode EDISBenefitsToTALMEBEX converts
                                ' IssuingSiteID with CInt, which throws on non-numeric text,
                                ' and this placeholder avoids that. The change is made on the
                                ' caller's benefit objects.
                                If Not IsNumeric(benefit.IssuingSiteID) Then
                                    benefit.IssuingSiteID = "00000"
                                End If
                            Next

                            ' The conversion receives the benefits after their non-numeric
                            ' IssuingSiteID values have been replaced, so CInt in smart card mode
                            ' does not fail.
                            Dim beneTALMEBEX As cEBTCardBenefits = EDISBenefitsToTALMEBEX(beneEDIS:=benefits, demoEDIS:=demo, strPAN:=pan)
                            PrintCardBenefitsReceipt(beneTALMEBEX, selectPanData)

                        Finally
                            UnLockMouse()
                            DisplayStatus("Ready")
                        End Try

                    Else
                        lastError = _edis.CardResult.LastErrorMessage
                    End If
                Else
                    lastError = _edis.CardResult.LastErrorMessage
                End If
            Else
                lastError = _edis.CardResult.LastErrorMessage
            End If
        End If

        Return lastError
    End Function

    ''' <summary>
    ''' Stores the translator service in _translator as a side effect and registers the three EBT
    ''' message log translators on it. The login values read first are kept only in locals.
    ''' </summary>
    Private Sub RegisterEntityTranslators()

        Dim loginService As ILoginService = Me.WorkItem.Services.Get(Of ILoginService)(True)
        Dim _stfpID As Guid = loginService.GetStfpID
        Dim _sessionId As Guid = loginService.GetSessionID
        Dim _eventUserNames As IEnumerable(Of String) = loginService.GetUserNames()

        _translator = Me.WorkItem.Services.Get(Of IEntityTranslatorService)(True)

        _translator.RegisterEntityTranslator(New EntityTranslators.EBTMessageLogDatasetTranslator)
        _translator.RegisterEntityTranslator(New EntityTranslators.EBTMessageLogTranslator)
        _translator.RegisterEntityTranslator(New EntityTranslators.EBTMessageLogResponseTranslator)
    End Sub

    ''' <summary>
    ''' Shows error message 10101, as its public code and description, in a modal OK/Cancel box. The
    ''' method returns True only when the user presses OK.
    ''' </summary>
    Private Function CardReaderIsReady() As Boolean
        Dim talmebexError As ErrorMessageController.Interface.BusinessEntities.cErrorMessage
        Dim reply As DialogResult

        CardReaderIsReady = False

        talmebexError = Me.WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(10101)

        reply = MessageBox.Show(text:=talmebexError.PublicErrorCd.ToString & " " & talmebexError.PublicErrorDc, _
                                caption:="Terminal Connect Confirmation", buttons:=MessageBoxButtons.OKCancel, _
                                icon:=MessageBoxIcon.Information)

        If reply = Windows.Forms.DialogResult.OK Then
            CardReaderIsReady = True
        End If

    End Function

    ''' <summary>
    ''' Creates its own LoginService instance instead of taking the one registered in
    ''' WorkItem.Services, as RegisterEntityTranslators does.
    ''' </summary>
    Private Function GetUserID() As String
        Dim loginService As ILoginService = New TALMEBEX.LoginController.Services.LoginService

        Return loginService.GetUserID

    End Function
    ''' <summary>
    ''' A Nothing input returns an empty document with no declaration. Otherwise the result is one
    ''' Issuance root with an issueDt attribute and one IssuanceDetail per non-blank item code. Each
    ''' code needs at least five characters: "01234" gives Cat "01" and SubCat "234". Shorter codes
    ''' make Substring throw.
    ''' </summary>
    Private Function CreateAdjustmentXML(ByVal OriginalFood As BenefitsData) As Xml.XmlDocument
        'Create XML DOCUMENT
        Dim XmlDoc As New Xml.XmlDocument
        Dim xmlDeclaration As Xml.XmlDeclaration
        If OriginalFood Is Nothing Then Return XmlDoc
        xmlDeclaration = XmlDoc.CreateXmlDeclaration("1.0", Nothing, Nothing)
        XmlDoc.AppendChild(xmlDeclaration)
        Dim rootNode = XmlDoc.CreateElement("Issuance")
        'Create Basic Root Node attributes
        Dim issueDate As DateTime = Date.Now
        If Not (String.IsNullOrEmpty(OriginalFood.IssueDate) OrElse String.IsNullOrEmpty(OriginalFood.IssueTime) OrElse OriginalFood.IssueTime.Length < 4) Then
            Dim dateString = OriginalFood.IssueDate
            dateString = dateString & " " & OriginalFood.IssueTime.Substring(0, 2) & ":" & OriginalFood.IssueTime.Substring(2, 2)
            ' If the string does not parse, TryParse sets issueDate to DateTime.MinValue. The
            ' current time is kept only when the date or time is missing or shorter than four
            ' characters. An IssueTime of "1430" becomes "14:30".
            DateTime.TryParse(dateString, issueDate)
        End If
        ' The attribute uses a 24-hour format, so 2:30 PM on a parsed date is written as
        ' "14:30:00".
        rootNode.SetAttribute("issueDt", issueDate.ToString("yyyy-MM-dd HH:mm:ss"))
        XmlDoc.AppendChild(rootNode)
        ' ItemCode and AvailableUnits are read as parallel arrays by the same index, so
        ' AvailableUnits needs at least as many entries as ItemCode.
        For itmCounter As Integer = 0 To OriginalFood.ItemCode.Count - 1 Step 1
            If Not String.IsNullOrWhiteSpace(OriginalFood.ItemCode(itmCounter)) Then
                Dim ItemDetail = XmlDoc.CreateElement("IssuanceDetail")
                Dim itemprop = XmlDoc.CreateElement("Cat")
                itemprop.InnerText = OriginalFood.ItemCode(itmCounter).Substring(0, 2)
                ItemDetail.AppendChild(itemprop)
                itemprop = XmlDoc.CreateElement("SubCat")
                itemprop.InnerText = OriginalFood.ItemCode(itmCounter).Substring(2, 3)
                ItemDetail.AppendChild(itemprop)
                itemprop = XmlDoc.CreateElement("Quantity")
                ' Online quantities are written unchanged and every other mode divides by 100,
                ' so 250 becomes 2.5. EDISBenefitsToTALMEBEX tests for "Smart Card" instead,
                ' so a mode that is neither is scaled here but not there.
                If EBTDeliveryMode.IsEqual("Online") Then
                    itemprop.InnerText = OriginalFood.AvailableUnits(itmCounter)
                Else
                    itemprop.InnerText = OriginalFood.AvailableUnits(itmCounter) / 100
                End If

                ItemDetail.AppendChild(itemprop)
                rootNode.AppendChild(ItemDetail)
            End If
        Next
        Return XmlDoc

    End Function
    ''' <summary>
    ''' Fills the header from the demographics, or sets FamilyID to 0 when none are given, and then
    ''' sets the card number. Each period with a non-blank StartDate and an EndDate of today or
    ''' later is converted, and its foods are sorted by category and subcategory. The periods are
    ''' then listed newest StartDate first. Both ByRef arguments are read but never reassigned.
    ''' </summary>
    Private Function EDISBenefitsToTALMEBEX(ByRef beneEDIS As List(Of BenefitsData), ByRef demoEDIS As Demographics, ByVal strPAN As String) As cEBTCardBenefits

        Dim benefits As IEnumerable(Of cEBTCardBenefitsBenefit)
        Dim cardBenefits As New cEBTCardBenefits
        Dim talmebexBenefits As ClientList(Of cEBTCardBenefitsBenefit)
        Dim middleInitial As String

        If demoEDIS Is Nothing Then
            With cardBenefits
                .FamilyID = 0
            End With
        Else
            ' A blank middle initial adds no extra space. "Ann", "B", "Smith" gives "Ann B Smith",
            ' and a blank initial gives "Ann Smith".
            middleInitial = String.Empty
            If Not String.IsNullOrWhiteSpace(demoEDIS.HeadOfHouseholdMiddleInitial) Then
                middleInitial = demoEDIS.HeadOfHouseholdMiddleInitial.Trim & " "
            End If

            With cardBenefits
                .EconomicUnit = demoEDIS.HeadOfHouseholdFirstName.Trim & " " & _
                                                                       middleInitial & _
                                                                       demoEDIS.HeadOfHouseholdLastName.Trim
                .FamilyID = demoEDIS.FamilyID

                .LAClinic = demoEDIS.ClinicName
            End With
        End If


        With cardBenefits
            .CardNumber = strPAN
            ' The benefit list is cleared before the converted periods are added, so it holds only
            ' this card's periods.
            .cEBTCardBenefitsBenefitList.Clear()

        End With
        talmebexBenefits = New ClientList(Of cEBTCardBenefitsBenefit)

        For Each bene As BenefitsData In beneEDIS
            If Not String.IsNullOrWhiteSpace(bene.StartDate) Then
                Dim beneBenefit As New cEBTCardBenefitsBenefit
                If EBTDeliveryMode.IsEqual("Smart Card") Then
                    ' In smart card mode IssuingSiteID must be numeric for CInt. Other modes
                    ' take the clinic from the demographics, when given, for every period.
                    beneBenefit.ClinicFFID = CInt(bene.IssuingSiteID)
                ElseIf demoEDIS IsNot Nothing Then
                    beneBenefit.ClinicFFID = demoEDIS.ClinicID
                End If

                ' CDate throws on an EndDate that does not parse. A blank StartDate was already
                ' filtered out above.
                beneBenefit.StartDate = CDate(bene.StartDate)
                beneBenefit.EndDate = CDate(bene.EndDate)

                beneBenefit.cEBTCardBenefitsFoodList.Clear()

                ' Periods that ended before today are dropped along with their foods, so they
                ' never reach the receipt.
                If beneBenefit.EndDate >= Date.Today Then
                    If bene.ItemCode IsNot Nothing Then
                        For itmCounter As Integer = 0 To bene.ItemCode.Count - 1 Step 1
                            If Not String.IsNullOrWhiteSpace(bene.ItemCode(itmCounter)) Then
                                Dim beneFood As New cEBTCardBenefitsFood
                                ' Item code "01234" becomes CategoryNr 1 and SubCategoryNr 234. In
                                ' smart card mode an AvailableUnits value of 250 becomes a
                                ' Quantity of 2.5.
                                beneFood.CategoryNr = CInt(bene.ItemCode(itmCounter).Substring(0, 2))
                                beneFood.SubCategoryNr = CInt(bene.ItemCode(itmCounter).Substring(2, 3))
                                beneFood.CategoryName = GetFoodCategoryDescription(beneFood.CategoryNr)
                                beneFood.SubCategoryName = GetProductDescription(beneFood.CategoryNr, beneFood.SubCategoryNr)
                                If EBTDeliveryMode.IsEqual("Smart Card") Then
                                    beneFood.Quantity = CDec(bene.AvailableUnits(itmCounter) / 100)
                                Else
                                    beneFood.Quantity = bene.AvailableUnits(itmCounter)
                                End If
                                beneBenefit.cEBTCardBenefitsFoodList.Add(beneFood)
                            End If
                        Next
                    End If

                    beneBenefit.cEBTCardBenefitsFoodList.Sort(AddressOf CompareCategoryNrandSubcategoryNr)

                    talmebexBenefits.Add(beneBenefit)

                End If

            End If

        Next
        ' OrderByDescending never returns Nothing, so the test below only skips an empty sequence.
        ' Periods with equal start dates keep their card order.
        benefits = talmebexBenefits.OrderByDescending(Function(Item As cEBTCardBenefitsBenefit) _
                                                        Item.StartDate)


        If benefits IsNot Nothing AndAlso benefits.Count > 0 Then
            cardBenefits.cEBTCardBenefitsBenefitList.AddRange(benefits)
        End If
        Return cardBenefits

    End Function

    ''' <summary>
    ''' Builds one text line per problem found and returns an empty string when the data passes.
    ''' Entries with a blank StartDate are skipped and do not update the previous dates. A date that
    ''' CDate cannot parse throws instead of adding a line.
    ''' </summary>
    Private Function CheckBenefitData(ByRef beneEDIS As List(Of BenefitsData)) As String

        Dim errors As StringBuilder = New StringBuilder
        ' Nothing for a DateTime is DateTime.MinValue, so the first valid period passes the order
        ' tests.
        Dim prevStartDate As DateTime = Nothing
        Dim prevEndDate As DateTime = Nothing
        ' Periods with either date on or before this day are left out of the start/end and order
        ' checks.
        Dim MinimumValidEndDate As DateTime = New DateTime(2000, 1, 1)
        Dim prevIndex As Integer = -1

        For index = 0 To beneEDIS.Count - 1
            Dim bene As BenefitsData
            bene = beneEDIS(index)
            If Not String.IsNullOrWhiteSpace(bene.StartDate) Then
                Dim currentStartDate As DateTime = CDate(bene.StartDate)
                Dim currentEndDate As DateTime = CDate(bene.EndDate)

                If String.IsNullOrEmpty(bene.StartDate) OrElse
                   currentStartDate = DateTime.MinValue Then
                    errors.AppendLine("Start Date is Invalid")
                End If

                If String.IsNullOrEmpty(bene.EndDate) OrElse
                    currentEndDate = DateTime.MinValue Then
                    errors.AppendLine("End Date is Invalid")
                End If

                If currentStartDate > MinimumValidEndDate AndAlso
                    currentEndDate > MinimumValidEndDate Then

                    ' prevIndex counts valid periods, so it equals index only while every earlier
                    ' entry was valid. If entry 0 has a blank start and entry 1 is valid, then 0
                    ' <> 1 and the order error is added.
                    prevIndex = prevIndex + 1
                    If currentStartDate > currentEndDate Then
                        errors.AppendLine("Start Date is lesser then End Date")
                    End If

                    ' Dates must not go backwards. A previous start of 2023-03-01 followed by a
                    ' current start of 2023-02-01 adds the order error, and an end date earlier
                    ' than the previous one does the same.
                    If ((prevStartDate > MinimumValidEndDate) _
                        AndAlso (currentStartDate < prevStartDate)) OrElse
                        ((prevEndDate > MinimumValidEndDate) _
                        AndAlso (currentEndDate < prevEndDate)) OrElse
                        prevIndex <> index Then
                        errors.AppendLine("Benefit period are not in oldest to most recent order")
                    End If

                End If

                If bene.ItemCode IsNot Nothing Then
                    ' This counts non-blank codes, so it equals i + 1 only while no earlier slot
                    ' was blank. Codes "01234", "", "02100" give a count of 2 at i = 2, which adds
                    ' the contiguity error.
                    Dim lastItemContigious As Integer = 0
                    For i = 0 To bene.ItemCode.Count - 1 Step 1
                        Dim ivalue As Integer
                        If Not String.IsNullOrWhiteSpace(bene.ItemCode(i)) Then
                            lastItemContigious = lastItemContigious + 1
                            ' Substring needs at least five characters in the code, and a shorter
                            ' non-blank code throws ArgumentOutOfRangeException.
                            If Not Integer.TryParse(bene.ItemCode(i).Substring(0, 2), ivalue) Then
                                errors.AppendLine("Category has to be numeric")
                            End If
                            If Not Integer.TryParse(bene.ItemCode(i).Substring(2, 3), ivalue) Then
                                errors.AppendLine("Subcategory has to be numeric")
                            End If
                            ' Quantities must parse as Integer, so a value such as "2.5" is
                            ' reported as non-numeric.
                            If Not Integer.TryParse(bene.AvailableUnits(i), ivalue) Then
                                errors.AppendLine("Quantity has to be numeric")
                            End If
                            If lastItemContigious <> i + 1 Then
                                errors.AppendLine("Food items are not contigious")
                            End If
                        End If
                    Next
                End If

                ' The previous dates are updated even for periods below the minimum date, and such
                ' a value then turns off the order test for the next period.
                prevStartDate = currentStartDate
                prevEndDate = currentEndDate

            End If

        Next

        Return errors.ToString

    End Function

    ''' <summary>
    ''' Sorts null entries first, then by CategoryNr ascending, then by SubCategoryNr ascending.
    ''' (1,234) comes before (2,100), and (1,100) comes before (1,234).
    ''' </summary>
    Private Function CompareCategoryNrandSubcategoryNr(ByVal x As cEBTCardBenefitsFood, _
                                                       ByVal y As cEBTCardBenefitsFood) As Integer

        If x Is Nothing Then
            If y Is Nothing Then
                ' If x is null and y is null, they're equal. 
                Return 0
            Else
                ' If x is null and y is not null, y is greater. 
                Return -1
            End If
        Else
            ' If x is not null and y is null, x is greater.
            If y Is Nothing Then
                Return 1
            Else
                Dim xIsGreater As Boolean = x.CategoryNr > y.CategoryNr
                Dim yIsGreater As Boolean = y.CategoryNr > x.CategoryNr
                If xIsGreater Then
                    Return 1
                Else
                    If yIsGreater Then
                        Return -1
                    Else
                        xIsGreater = x.SubCategoryNr > y.SubCategoryNr
                        yIsGreater = y.SubCategoryNr > x.SubCategoryNr
                        If xIsGreater Then
                            Return 1
                        Else
                            If yIsGreater Then
                                Return -1
                            Else
                                Return 0
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Function

End Class
