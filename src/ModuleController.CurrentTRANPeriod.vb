' Decides whether the household's latest issuance on a hot or active card belongs to the current
' period, and if so adds its food item codes to that period's benefit entry, creating the entry
' when none matches. The period is this month starting on PeriodStartDay. The issuance counts when
' a unique issuance shares its date, which brings in its issued foods, or else when that date's
' adjustments leave a positive net quantity for some container, which brings in those adjustment
' rows. The benefit list passed in is changed in place.
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Partial Public Class ModuleController
    Inherits WorkItemController

#Region "Class Variables"


#End Region


#Region "Process Positions - Positions during the EBT Card Reading Process"
#Region "Utility Functions Related to Process Positions"

    Public Sub CheckForCurrentTRANPeriod(ByVal benesList As List(Of EDISDataDefinitions.BenefitsData))
        ' New Date throws ArgumentOutOfRangeException when PeriodStartDay is larger than the
        ' number of days in the current month.
        Dim tranDate As Date = New Date(Date.Now.Year, Date.Now.Month, Me.PeriodStartDay)

        Dim tranPeriodIssuedFoodList As New List(Of cEBTIssuedFood)
        Dim tranPeriodAdjustmentFoodList As New List(Of cEBTAdjustmentFood)

        ' IssueDate needs at least 7 characters in yyyy/MM form, or Substring throws. Only the
        ' first entry whose year and month match is used, for example one starting "yyyy/03" in
        ' month 3.
        Dim CurrentTRANBene As EDISDataDefinitions.BenefitsData = (From bene In benesList Where bene.IssueDate.Substring(0, 7) = tranDate.Year.ToString("0000") + "/" + tranDate.Month.ToString("00") Select bene).FirstOrDefault
        Dim CurrentTRANBeneExists As Boolean = (CurrentTRANBene IsNot Nothing)

        ' Only the latest issue date across hot or active cards matters. When several issuances
        ' share that date, the later queries gather all of them, not just this one object.
        Dim lastIssuance As cEBTIssuance = (From card In CurrentIncomeFamily.cEBTCardList Where card.IsAHotCard OrElse card.IsAnActiveCard From issue In card.cEBTIssuanceList Order By issue.IssueDt Select issue).LastOrDefault
        Dim lastIssuanceQualifies As Boolean = False
        If lastIssuance IsNot Nothing Then
            ' Qualifies when any issuance on that date has a unique issuance row with the same
            ' date.
            lastIssuanceQualifies = (From card In CurrentIncomeFamily.cEBTCardList Where card.IsAHotCard OrElse card.IsAnActiveCard From issue In card.cEBTIssuanceList Where issue.IssueDt = lastIssuance.IssueDt From unique In issue.cEBTUniqueIssuanceList Where unique.IssueDt = lastIssuance.IssueDt Select issue).Count <> 0
            If lastIssuanceQualifies Then
                tranPeriodIssuedFoodList = (From card In CurrentIncomeFamily.cEBTCardList Where card.IsAHotCard OrElse card.IsAnActiveCard From issue In card.cEBTIssuanceList Where issue.IssueDt = lastIssuance.IssueDt From food In issue.cEBTIssuedFoodList Where food.IssueDt = lastIssuance.IssueDt Select food).ToList
            End If
        End If

        If Not lastIssuanceQualifies AndAlso lastIssuance IsNot Nothing Then
            Dim allAdjustmentFoodList As List(Of cEBTAdjustmentFood) = (From card In CurrentIncomeFamily.cEBTCardList Where card.IsAHotCard OrElse card.IsAnActiveCard From adjust In card.cEBTAdjustmentTransactionList From food In adjust.cEBTAdjustmentFoodList Where food.IssueDt = lastIssuance.IssueDt Select food).ToList
            ' Quantities are summed per container. Rows of +3 and -1 net to 2 and keep the
            ' container, while +2 and -2 net to 0 and drop it.
            Dim netQuantityByContainer As New Dictionary(Of Guid, Decimal)
            For Each item In allAdjustmentFoodList
                If netQuantityByContainer.ContainsKey(item.PCon_ID.Value) Then
                    netQuantityByContainer(item.PCon_ID.Value) += item.Quantity
                Else
                    netQuantityByContainer.Add(item.PCon_ID.Value, item.Quantity.Value)
                End If
            Next
            ' If every container nets to zero or below, the issuance does not qualify and the
            ' benefit list is left unchanged.
            lastIssuanceQualifies = netQuantityByContainer.Values.ToList.Exists(Function(x) x > 0)
            If lastIssuanceQualifies Then
                For Each item In allAdjustmentFoodList
                    ' Every row of a container with a positive net is kept, negative rows
                    ' included, since only the container's code is used below.
                    If netQuantityByContainer(item.PCon_ID.Value) > 0 Then
                        tranPeriodAdjustmentFoodList.Add(item)
                    End If
                Next
            End If
        End If

        If lastIssuanceQualifies Then
            Dim tranBene As EDISDataDefinitions.BenefitsData
            If Not CurrentTRANBeneExists Then
                tranBene = New EDISDataDefinitions.BenefitsData
                ' The new entry spans the whole period: with start day 15, it ends on day 14 of
                ' the next month.
                tranBene.StartDate = tranDate.ToString("yyyy/MM/dd")
                tranBene.EndDate = tranDate.AddMonths(1).AddDays(-1).ToString("yyyy/MM/dd")
                If benesList.Count > 0 Then
                    ' Issue details come from the first existing entry. With an empty list they
                    ' come from the current time and LAClinic.
                    tranBene.IssueDate = benesList(0).IssueDate
                    tranBene.IssueTime = benesList(0).IssueTime
                    tranBene.IssuingSiteID = benesList(0).IssuingSiteID
                Else
                    Dim issueNow As Date = Date.Now
                    tranBene.IssueDate = issueNow.ToString("yyyy/MM/dd")
                    tranBene.IssueTime = issueNow.ToString("HHmm")
                    tranBene.IssuingSiteID = Me.LAClinic
                End If
                ' The codes and units start empty, so the loops below fill them from this issuance
                ' alone.
                tranBene.AvailableUnits.Clear()
                tranBene.ItemCode.Clear()
                benesList.Add(tranBene)
            Else
                tranBene = CurrentTRANBene
                ' The codes already on the entry are not direct-ship: a 0 flag each, so the flags
                ' added below sit at the index of their codes.
                Do While tranBene.AllUniqueBenefitIDs.Count < tranBene.ItemCode.Count
                    tranBene.AllUniqueBenefitIDs.Add(0)
                Loop
            End If

            'now update the calculations of which containers to include in the food card
            For Each issuedFood In tranPeriodIssuedFoodList
                Dim category As Int16
                Dim subCategory As Int16
                ' A code already on the entry, or added by an earlier food, is skipped, so each
                ' code appears once.
                GetCategoryFromContainer(issuedFood.PCon_ID.Value, category, subCategory)

                ' The code is a 2-digit category followed by a 3-digit subcategory: category 3, subcategory 12
                ' gives "03012".
                Dim itemID As String = category.ToString("00") + subCategory.ToString("000")
                If Not tranBene.ItemCode.Contains(itemID) Then
                    ' One flag is added per new item code, so flags stay in step with the codes.
                    ' Adjustment rows always add 0.
                    tranBene.AllUniqueBenefitIDs.Add(IIf(issuedFood.DirectShipIn, 1, 0))
                    tranBene.ItemCode.Add(itemID)
                    ' Each new code gets -1 units, which keeps AvailableUnits the same length as
                    ' ItemCode.
                    tranBene.AvailableUnits.Add(-1)
                End If
            Next

            'now update the calculations of which containers to include in the food card based on depleted/returned items
            For Each adjustFood In tranPeriodAdjustmentFoodList
                Dim category As Int16
                Dim subCategory As Int16
                GetCategoryFromContainer(adjustFood.PCon_ID.Value, category, subCategory)

                Dim itemID As String = category.ToString("00") + subCategory.ToString("000")
                If Not tranBene.ItemCode.Contains(itemID) Then
                    ' Adjustment codes come after the issued-food codes. A code from the issued
                    ' foods keeps its earlier flag.
                    tranBene.AllUniqueBenefitIDs.Add(0)
                    tranBene.ItemCode.Add(itemID)
                    tranBene.AvailableUnits.Add(-1)
                End If
            Next
        End If

    End Sub
#End Region


#End Region

End Class
