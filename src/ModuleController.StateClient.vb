' Finds, for the current benefit period, any food the current income family has received beyond
' its authorized units and records that excess as undistributed food. It first finds the benefit
' row starting on this month's period start day. It then totals food quantities per container from
' that date's card issuance and from later card adjustments. Each total is compared with the
' authorized units for the container's category, and any positive difference is added to the
' family's undistributed food list.
Imports System.Xml.Serialization


Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.Services
Imports Microsoft.VisualBasic
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

Imports EDISDataDefinitions
Imports EDIS
Imports BB.Core.Libraries.Services
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.WICExtensions

Partial Public Class ModuleController
    Inherits WorkItemController

    Public Sub UpdatePurchasesForTRAN(ByVal benesList As List(Of BenefitsData))

        ' The period start is this year and month on PeriodStartDay; only a benefit row starting
        ' exactly on that date is processed.
        Dim periodStart As New Date(Date.Now.Year, Date.Now.Month, PeriodStartDay)
        Dim bene As BenefitsData = benesList.Where(Function(b) (b.StartDate) = periodStart.Date).[Select](Function(bene1) bene1).FirstOrDefault()
        If Not bene Is Nothing AndAlso Convert.ToDateTime(bene.StartDate) = periodStart.Date AndAlso Not CurrentIncomeFamily Is Nothing Then
            Dim beneStartDate As Date = Convert.ToDateTime(bene.StartDate)
            ' MinValue stays in place when no matching issuance exists, so the later TransactionDt
            ' > historicalIssueDate filter admits every adjustment and only the beneStartDate
            ' bound applies.
            Dim historicalIssueDate As Date = DateTime.MinValue
            Dim oEBTUsedFood As New Dictionary(Of Guid, Decimal)
            ' Only cards that are hot or active count; other cards' issuances and adjustments are
            ' ignored.
            Dim hCards As IEnumerable(Of cEBTCard) = CurrentIncomeFamily.cEBTCardList.Where(Function(card) card.IsAHotCard OrElse card.IsAnActiveCard)

            Dim cardIssues = From card In hCards
                             From issue In card.cEBTIssuanceList
                             Select New With {.card = card, .issue = issue}

            ' Requires an issuance dated on the benefit start that has a unique issuance for this
            ' family; LastOrDefault picks the latest if several match.
            Dim historicalIssue As cEBTIssuance = (From a In cardIssues
                           From unique In a.issue.cEBTUniqueIssuanceList
                           Where (a.issue.IssueDt = beneStartDate AndAlso unique.RecipientID = CurrentIncomeFamily.ID)
                           Order By a.issue.IssueDt
                           Select a.issue).LastOrDefault()

            If Not historicalIssue Is Nothing Then
                historicalIssueDate = historicalIssue.IssueDt.DateTime
                Dim hUsedFoods = From food In historicalIssue.cEBTIssuedFoodList
                                 Where food.PCon_ID.HasValue
                                 Select food
                Dim historicalUsedFoods As List(Of cEBTIssuedFood) = hUsedFoods.ToList()
                ' Quantities are summed per container ID, so duplicate containers within an
                ' issuance merge into one total.
                For Each hFood As cEBTIssuedFood In historicalUsedFoods
                    If oEBTUsedFood.ContainsKey(hFood.PCon_ID.Value) Then
                        oEBTUsedFood(hFood.PCon_ID.Value) += hFood.Quantity
                    Else
                        oEBTUsedFood.Add(hFood.PCon_ID.Value, hFood.Quantity)
                    End If
                Next
            End If

            hCards = CurrentIncomeFamily.cEBTCardList.Where(Function(card) card.IsAHotCard OrElse card.IsAnActiveCard)
            Dim cardAdjustments = From card In hCards
                                  From adjust In card.cEBTAdjustmentTransactionList
                                  Select New With {.card = card, .adjust = adjust}

            ' Adjustments must belong to this family and fall after the matched issuance and on or
            ' after the benefit start.
            Dim adjustFoods = From a In cardAdjustments
                              Where a.adjust.Recipient_ID = CurrentIncomeFamily.ID AndAlso _
                              (a.adjust.TransactionDt > historicalIssueDate)
                              From food In a.adjust.cEBTAdjustmentFoodList
                              Where food.PCon_ID.HasValue AndAlso a.adjust.TransactionDt >= beneStartDate
                              Select food

            Dim rollbackFoods As List(Of cEBTAdjustmentFood) = adjustFoods.ToList()
            ' Adjustment quantities are added to the same per-container totals as issued food.
            For Each hFood As cEBTAdjustmentFood In rollbackFoods
                If oEBTUsedFood.ContainsKey(hFood.PCon_ID.Value) Then
                    oEBTUsedFood(hFood.PCon_ID.Value) = oEBTUsedFood(hFood.PCon_ID.Value) + hFood.Quantity
                Else
                    oEBTUsedFood.Add(hFood.PCon_ID.Value, hFood.Quantity)
                End If
            Next

            For Each pConId In oEBTUsedFood.Keys

                Dim usedQty As Decimal = oEBTUsedFood(pConId)

                Dim majCat As Short
                Dim subCat As Short
                GetCategoryFromContainer(pConId, majCat, subCat)
                ' Builds a five-digit category code, e.g. major 2 and sub 15 give "02015".
                Dim category As String = majCat.ToString("00") & subCat.ToString("000")
                Dim authorizedQty As Decimal = 0D
                ' The position found in ItemCode is used to read AvailableUnits; with no match the
                ' authorized quantity stays 0, so the whole used quantity counts as excess.
                Dim idx As Integer = bene.ItemCode.IndexOf(category)
                If idx >= 0 Then
                    ' Negative available units are treated as zero.
                    authorizedQty = IIf(bene.AvailableUnits.Item(idx) < 0, 0, bene.AvailableUnits.Item(idx))
                End If
                ' Smart card units are divided by 100, e.g. 250 becomes 2.5.
                If EBTDeliveryMode.IsEqual("Smart Card") Then
                    authorizedQty = authorizedQty / 100D
                End If
                ' E.g. used 5 against authorized 2.5 leaves 2.5 undistributed; zero or negative
                ' results record nothing.
                Dim undistributed As Decimal = usedQty - authorizedQty
                If undistributed > 0D Then
                    ' add to current - undistributed
                    Dim udFood As cEBTUndistributedFood = CurrentIncomeFamily.cEBTUndistributedFoodList.Where(Function(food) food.PCon_ID = pConId).FirstOrDefault()
                    ' An existing entry for the container is increased rather than duplicated.
                    If Not udFood Is Nothing Then
                        udFood.Quantity += undistributed
                    Else
                        udFood = New cEBTUndistributedFood
                        udFood.PCon_ID = pConId
                        udFood.Quantity = undistributed
                        ' A new entry takes the benefit start as its first use date in all three
                        ' date fields.
                        udFood.FirstUseDt = beneStartDate
                        udFood.FirstUseDtAsSaved = beneStartDate
                        udFood.FirstUseDtDate = beneStartDate.Date
                        udFood.ID = Guid.NewGuid()
                        udFood.IncF_ID = CurrentIncomeFamily.ID
                        CurrentIncomeFamily.cEBTUndistributedFoodList.Add(udFood)
                    End If

                End If
            Next
        End If
    End Sub

End Class
