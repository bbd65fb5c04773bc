' Turns host data and XML replies into module state: head-of-household details for card PAN data,
' a hot-card action on the family's active card, and the list of online benefit balances.
' FillInHOHData reads the benefit family's members and current participants.
' ProcessCardHolderReturn may set _currentIncomeFamily before calling HotCard.
' ProcessBalanceResults replaces _onlineBenefits on every call.
#Region " Imports "

Imports System.Xml.Linq
Imports System.Xml.XPath
Imports TALMEBEX.EBTCardReader.EDIS
Imports System.Security.Cryptography
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.Parser
Imports EDISDataDefinitions
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.Infrastructure.Library.Business
Imports TALMEBEX.Infrastructure.Library.UIObjects

#End Region

Partial Public Class ModuleController
    Inherits WorkItemController
    Implements IDisposable

#Region " Field Region "

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Fills panData in two passes: a general parent/guardian pick, then a pick tied to income
    ''' family incFID that overwrites it when one exists. A field with nothing to set keeps whatever
    ''' panData already held.
    ''' </summary>
    Private Sub FillInHOHData(ByRef panData As SelectPANData, _
                              ByVal bf As cBenefitFamily, _
                              ByVal incFID As Guid)

        ' First choice is parent/guardian members who are current, non-foster participants. A
        ' member with several matching participant rows appears once per row, but only the first
        ' result is read.
        Dim r = (From member In bf.cFamilyMemberList _
              Join part In bf.CurrentParticipants _
                   On member.ID Equals part.FMem_ID _
                   Where member.ParentGuardianIn AndAlso part.IsFosterChild = False _
                   Select member)

        ' When no current non-foster participant qualifies, any member flagged as parent/guardian
        ' is used instead.
        If r Is Nothing OrElse r.Count = 0 Then
            r = (From member In bf.cFamilyMemberList _
                 Where member.ParentGuardianIn _
                 Select member)
        End If

        If Not r Is Nothing AndAlso r.Count > 0 Then
            panData.hohLastName = r(0).LastName
            ' The suffix is joined to the last name unless the emulator subfolder is "CDP", and it
            ' is still stored separately below. For example, "Smith" with "Jr" gives "Smith Jr",
            ' or just "Smith" under CDP.
            If Not (String.IsNullOrWhiteSpace(r(0).LastNameSuffix) OrElse _
                _emulatorSubDir = "CDP") Then
                panData.hohLastName += " " & r(0).LastNameSuffix
            End If
            panData.hohFirstName = r(0).FirstName
            If Not String.IsNullOrWhiteSpace(r(0).MiddleName) Then
                ' Only the initial is kept, so "Anne" gives "A".
                panData.hohMiddleName = r(0).MiddleName.Substring(0, 1)
            End If
            If Not String.IsNullOrWhiteSpace(r(0).LastNameSuffix) Then
                panData.hohSuffix = r(0).LastNameSuffix
            End If
            ' Gender comes from the member's first own participant, and only when that sex code is
            ' non-blank.
            If Not r(0).cParticipantList Is Nothing Then
                If r(0).cParticipantList.Count > 0 Then
                    If Not String.IsNullOrWhiteSpace(r(0).cParticipantList(0).SexCd) Then
                        panData.gender = r(0).cParticipantList(0).SexCd
                    End If
                End If
            End If
            r = Nothing
        End If

        '-------------------------------------------------------------------------------------------------------------------

        Dim r1 = (From member In bf.cFamilyMemberList _
              Join part In bf.CurrentParticipants _
                   On member.ID Equals part.FMem_ID _
                   Where member.ParentGuardianIn AndAlso part.IsFosterChild = False AndAlso part.CINIncmFmlyID = incFID _
                   Select member)

        ' This pick narrows the first query to participants of income family incFID. If this
        ' member's sex code is blank, the earlier gender stays.
        If Not r1 Is Nothing AndAlso r1.Count > 0 Then
            panData.hohLastName = r1(0).LastName
            If Not (String.IsNullOrWhiteSpace(r1(0).LastNameSuffix) OrElse _
                  _emulatorSubDir = "CDP") Then
                panData.hohLastName += " " & r1(0).LastNameSuffix
            End If
            panData.hohFirstName = r1(0).FirstName
            ' The earlier pick's middle initial and suffix are cleared, so none of them stays
            ' beside this member's names.
            panData.hohMiddleName = Nothing
            panData.hohSuffix = Nothing
            If Not String.IsNullOrWhiteSpace(r1(0).MiddleName) Then
                panData.hohMiddleName = r1(0).MiddleName.Substring(0, 1)
            End If
            If Not String.IsNullOrWhiteSpace(r1(0).LastNameSuffix) Then
                panData.hohSuffix = r1(0).LastNameSuffix
            End If
            If Not r1(0).cParticipantList Is Nothing Then
                If r1(0).cParticipantList.Count > 0 Then
                    If Not String.IsNullOrWhiteSpace(r1(0).cParticipantList(0).SexCd) Then
                        panData.gender = r1(0).cParticipantList(0).SexCd
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Finds cardholder records with status "A002" and hot-cards the matching card with the
    ''' record's reason code and status date. Nothing happens when no record matches, no income
    ''' family owns the card number, or the family's active card differs.
    ''' </summary>
    Private Sub ProcessCardHolderReturn(ByVal xe As XElement)

        Dim eWICCardNumberText As String = String.Empty
        Dim hotCardCode As String = String.Empty
        Dim statusDate As String = String.Empty
        Dim newStatusDate As DateTimeOffset
        Dim cardStatusList As IEnumerable(Of XElement)
        Dim outerCardList As IEnumerable(Of XElement)

        ' EffectiveDate is sorted as text, descending, so the newest record comes first only when
        ' the dates share a sortable format such as yyyy-MM-dd.
        cardStatusList = From a In xe.XPathSelectElements("//CardholderSearchResultObject").Elements("CardStatusCode") _
                         Where a.Value = "A002" _
                         Order By a.Parent.Element("EffectiveDate").Value Descending _
                         Select a

        outerCardList = From a In cardStatusList Select a.Parent

        If outerCardList IsNot Nothing AndAlso outerCardList.Count > 0 Then
            ' Elements() keeps the parents' sorted order, so FirstOrDefault takes the value from
            ' the first record that carries the element.
            eWICCardNumberText = (From ewic In outerCardList.Elements("eWICCardNumber") Select ewic.Value).FirstOrDefault
            hotCardCode = (From ewic In outerCardList.Elements("CardStatusReasonCode") Select ewic.Value).FirstOrDefault
            statusDate = (From ewic In outerCardList.Elements("CardStatusDate") Select ewic.Value).FirstOrDefault
            ' CDate throws on a missing or non-date value, which ends the method before any card
            ' change.
            newStatusDate = CDate(statusDate)
            ' With no income family selected, the family whose card number matches is taken and
            ' stays in _currentIncomeFamily. The comparison is made as decimals, so "00123"
            ' matches 123.
            If _currentIncomeFamily Is Nothing Then
                For Each incfm As cIncomeFamily In _clinicServicesDataService.BenefitFamily.cIncomeFamilyList
                    If incfm.CardNr = Convert.ToDecimal(eWICCardNumberText) Then
                        _currentIncomeFamily = incfm
                        Exit For
                    End If
                Next
            End If

            If _currentIncomeFamily IsNot Nothing Then
                Dim activeCard As cEBTCard = _currentIncomeFamily.CurrentActiveCard
                ' HotCard runs only when the family's current card is still active and carries the
                ' reply's number.
                If activeCard IsNot Nothing AndAlso activeCard.IsAnActiveCard AndAlso activeCard.CardNr = Convert.ToDecimal(eWICCardNumberText) Then
                    HotCard(False, hotCardCode, newStatusDate, False)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds _onlineBenefits with one BenefitsData per BenefitBalanceObject. Item codes and
    ''' quantities go into parallel lists at matching positions.
    ''' </summary>
    Private Sub ProcessBalanceResults(ByVal xe As XElement)

        _onlineBenefits = New List(Of BenefitsData)()
        For Each balanceObject As XElement In xe.XPathSelectElements("//BenefitBalanceObject")
            Dim benefits As New BenefitsData()
            benefits.StartDate = DateTime.Parse(balanceObject.Element("BenefitStartDate").Value).Date.ToString("yyyy-MM-dd")
            benefits.EndDate = DateTime.Parse(balanceObject.Element("BenefitEndDate").Value).Date.ToString("yyyy-MM-dd")
            benefits.IssuingSiteID = balanceObject.Element("UniqueBenefitID").Value

            benefits.ItemCode.Clear()
            benefits.AvailableUnits.Clear()
            Dim noItemCode As Boolean = True
            Dim foodBenefitObject As XElement = balanceObject.XPathSelectElement("FoodBenefitObject")
            Dim foodBenefitBalanceObject As XElement = balanceObject.XPathSelectElement("//FoodBenefitBalanceObject")
            If foodBenefitObject IsNot Nothing AndAlso foodBenefitBalanceObject IsNot Nothing Then
                For Each foodBenefitBalance As XElement In balanceObject.Element("FoodBenefitObject").Elements("FoodBenefitBalanceObject")
                    ' Validate the data
                    If foodBenefitBalance.XPathSelectElement("CategoryCode") Is Nothing Then
                        ' A balance entry missing its category, subcategory or quantity ends the
                        ' loop, so that entry and all entries after it in this object are skipped.
                        Exit For
                    ElseIf foodBenefitBalance.XPathSelectElement("SubcategoryCode") Is Nothing Then
                        Exit For
                    ElseIf foodBenefitBalance.XPathSelectElement("AvailableBenefitQuantity") Is Nothing Then
                        Exit For
                    End If

                    ' Concatenate CategoryCode and SubCategoryCode
                    If Not String.IsNullOrWhiteSpace(foodBenefitBalance.Element("CategoryCode").Value) AndAlso Not String.IsNullOrWhiteSpace(foodBenefitBalance.Element("SubcategoryCode").Value) Then

                        ' The category is padded to two digits and the subcategory to three, so
                        ' "2" and "14" give "02014".
                        benefits.ItemCode.Add(foodBenefitBalance.Element("CategoryCode").Value.Trim().PadLeft(2, "0"c) + foodBenefitBalance.Element("SubcategoryCode").Value.Trim().PadLeft(3, "0"c))
                        benefits.AvailableUnits.Add(foodBenefitBalance.Element("AvailableBenefitQuantity").Value)
                        noItemCode = False
                    End If
                Next
            End If

            ' One balance object with no item code empties the whole list and stops. Earlier
            ' objects are dropped and later ones are never read, so the list ends up either
            ' complete or empty.
            If noItemCode Then
                _onlineBenefits.Clear()
                Exit Sub
            End If

            _onlineBenefits.Add(benefits)
        Next

    End Sub

#End Region

End Class
