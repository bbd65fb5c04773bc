' Merges food benefits read from an EBT card into an issuance record being audited, and builds a
' local agency plus clinic code for the current family's clinic. Card data arrives as per-period
' BenefitsData, whose parallel ItemCode and AvailableUnits entries become cEBTIssuedFood rows on
' the issuance, plus one cEBTUniqueIssuance per period. It also fills a hashtable of direct-ship
' item codes, keyed by period start date, for the caller. Direct-ship flags come from the latest
' issuance on the family's hot or active card, matched by category and subcategory.
Imports TALMEBEX
Imports TALMEBEX.Infrastructure
Imports TALMEBEX.Infrastructure.Interface
Imports EDISDataDefinitions
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom
Imports EDIS
Imports EDIS.HelperFunctions
Imports EDIS.Benefit
Imports TALMEBEX.EBTCardReader.Interface.BusinessEntities
Imports System.ComponentModel
Imports TALMEBEX.Infrastructure.Interface.Messaging
Imports TALMEBEX.Infrastructure.Library

Partial Public Class ModuleController
    Inherits WorkItemController
    Implements IDisposable

#Region "Fields"
#End Region

#Region "Methods"
    ''' <summary>
    ''' Fills issuanceRec in place and adds to directShipToRemove, which the caller must create
    ''' first; start dates already in it are skipped. The result is always True, so callers learn
    ''' nothing from it about what was added.
    ''' </summary>
    Private Function AggregateAuditFoodItemsFromCard(ByVal CardIssuanceList As List(Of BenefitsData), ByVal issuanceRec As cEBTIssuance, ByRef directShipToRemove As Hashtable) As Boolean
        Dim CardIssuanceFIFoodQty As New List(Of FIFoodQty)
        ' Runs before any issuance food is touched, and before UpdatePurchasesForTRAN at the end,
        ' which gets the same card list.
        CheckForCurrentTRANPeriod(CardIssuanceList)
        ' The foods of the latest issuance of the family's active or hot card, the one
        ' CheckForCurrentTRANPeriod reads, tell which containers are shipped directly.
        Dim lastIssuance As cEBTIssuance = (From card In CurrentIncomeFamily.cEBTCardList Where card.IsAHotCard OrElse card.IsAnActiveCard From issue In card.cEBTIssuanceList Order By issue.IssueDt Select issue).LastOrDefault
        If lastIssuance IsNot Nothing Then
            For Each issuedFood As cEBTIssuedFood In lastIssuance.cEBTIssuedFoodList.Where(Function(f) f.PCon_ID.HasValue)
                Dim category As Int16
                Dim subCategory As Int16
                ' Fills category and subcategory by reference so that the container can later be
                ' found from an item code's two parts.
                GetCategoryFromContainer(issuedFood.PCon_ID.Value, category, subCategory)
                CardIssuanceFIFoodQty.Add(New FIFoodQty With {.FIndex = category, .SIndex = subCategory, .ContainerID = issuedFood.PCon_ID.Value, .ItemQuantityDecimal = issuedFood.Quantity, .DirectShipInd = issuedFood.DirectShipIn})
            Next
        End If
        For Each BenefitsIssuanceData As BenefitsData In CardIssuanceList
            For i As Integer = 0 To BenefitsIssuanceData.ItemCode.Count - 1
                Dim fNum As String
                Dim sNum As String
                If Not (String.IsNullOrWhiteSpace(BenefitsIssuanceData.ItemCode(i))) Then
                    Dim itemCode As String = BenefitsIssuanceData.ItemCode(i)
                    Dim itemQty As Decimal = Nothing
                    If Not (String.IsNullOrWhiteSpace(BenefitsIssuanceData.AvailableUnits(i))) Then
                        ' Units are held in hundredths, so "350" becomes 3.5. A blank entry leaves
                        ' itemQty at zero, and a zero quantity adds no food row.
                        itemQty = Convert.ToDecimal(BenefitsIssuanceData.AvailableUnits(i)) / 100
                    End If
                    fNum = String.Empty
                    sNum = String.Empty
                    Dim FIObj As FIFoodQty = Nothing
                    If (itemCode.Length >= 4) Then
                        ' The code splits into a two-digit category and a three-digit subcategory,
                        ' read as integers so that leading zeros drop: "02015" gives fNum "2" and
                        ' sNum "15".
                        fNum = CStr(Convert.ToInt32(itemCode.Substring(0, 2)))
                        sNum = CStr(Convert.ToInt32(itemCode.Substring(2, 3)))
                        ' FIObj stays Nothing when the code is short or no food of the latest card
                        ' issuance has that category and subcategory; new positive rows then get
                        ' DirectShipIn False.
                        FIObj = CardIssuanceFIFoodQty.Find(Function(vr) vr.FIndex = fNum AndAlso vr.SIndex = sNum)

                        ' One direct-ship item code is kept per period start date.
                        If (FIObj IsNot Nothing AndAlso FIObj.DirectShipInd AndAlso Not directShipToRemove.Contains(BenefitsIssuanceData.StartDate)) Then
                            directShipToRemove.Add(BenefitsIssuanceData.StartDate, itemCode)
                        End If
                    End If


                    ' Positive quantities are added to an existing food record for the same
                    ' container and first use date. Only when none matches is a new record
                    ' made, so items repeated within a period are summed. A code too short for a
                    ' category and subcategory gets a zero food record whatever its quantity.
                    If itemQty > 0.0 AndAlso itemCode.Length >= 4 Then
                        Dim UsedIssuedFood As Boolean = False
                        For Each IssuanceFoodItems As cEBTIssuedFood In issuanceRec.cEBTIssuedFoodList
                            Dim containerID As Guid = GetContainerID(CType(fNum, Integer), CType(sNum, Integer))
                            ' This is nullable because PCon_ID is nullable; a food with no
                            ' container compares as Nothing.
                            Dim sameContainer As Boolean? = IssuanceFoodItems.PCon_ID = containerID
                            If sameContainer Is Nothing OrElse sameContainer.GetValueOrDefault() Then
                                ' A food with no container passes the outer test but fails here,
                                ' so only an exact container and start-date match takes the
                                ' quantity. Two 1.5 entries for the same container and period
                                ' leave one row with 3.
                                If (IssuanceFoodItems.FirstUseDt = CType(BenefitsIssuanceData.StartDate, Date)) AndAlso sameContainer IsNot Nothing Then
                                    UsedIssuedFood = True
                                    IssuanceFoodItems.Quantity += itemQty
                                    Exit For
                                End If
                            End If
                        Next
                        ' Reached only when no row for this container and start date exists, so
                        ' each container has at most one positive row per period start.
                        If Not (UsedIssuedFood) And itemQty > 0 Then
                            Dim EbtiFood As New cEBTIssuedFood
                            EbtiFood.ID = Guid.NewGuid
                            EbtiFood.EBTI_ID = issuanceRec.ID
                            If Not (FIObj Is Nothing) Then
                                EbtiFood.DirectShipIn = FIObj.DirectShipInd
                            Else
                                EbtiFood.DirectShipIn = False
                            End If
                            EbtiFood.FirstUseDt = CType(BenefitsIssuanceData.StartDate, Date)
                            EbtiFood.FirstUseDtDate = CType(BenefitsIssuanceData.StartDate, Date)
                            EbtiFood.FirstUseDtAsSaved = CType(BenefitsIssuanceData.StartDate, Date)
                            EbtiFood.LastUseDt = CType(BenefitsIssuanceData.EndDate, Date)
                            EbtiFood.LastUseDtDate = CType(BenefitsIssuanceData.EndDate, Date)
                            EbtiFood.LastUseDtAsSaved = CType(BenefitsIssuanceData.EndDate, Date)
                            EbtiFood.PCon_ID = GetContainerID(CType(fNum, Integer), CType(sNum, Integer))
                            EbtiFood.Quantity = itemQty
                            issuanceRec.cEBTIssuedFoodList.Add(EbtiFood)
                        End If
                    ElseIf (itemQty < 0) AndAlso itemCode.Length >= 4 Then
                        ' A negative balance still records the container for the period, but with
                        ' quantity zero.
                        Dim EbtiFood As New cEBTIssuedFood
                        EbtiFood.ID = Guid.NewGuid
                        EbtiFood.EBTI_ID = issuanceRec.ID
                        EbtiFood.DirectShipIn = False
                        ' AllUniqueBenefitIDs may be shorter than ItemCode, so the count is
                        ' checked before reading the entry at the same index.
                        If BenefitsIssuanceData.AllUniqueBenefitIDs.Count > i AndAlso BenefitsIssuanceData.AllUniqueBenefitIDs(i) = 1 Then
                            EbtiFood.DirectShipIn = True
                        End If
                        EbtiFood.FirstUseDt = CType(BenefitsIssuanceData.StartDate, Date)
                        EbtiFood.FirstUseDtDate = CType(BenefitsIssuanceData.StartDate, Date)
                        EbtiFood.FirstUseDtAsSaved = CType(BenefitsIssuanceData.StartDate, Date)
                        EbtiFood.LastUseDt = CType(BenefitsIssuanceData.EndDate, Date)
                        EbtiFood.LastUseDtDate = CType(BenefitsIssuanceData.EndDate, Date)
                        EbtiFood.LastUseDtAsSaved = CType(BenefitsIssuanceData.EndDate, Date)
                        EbtiFood.PCon_ID = GetContainerID(CType(fNum, Integer), CType(sNum, Integer))
                        EbtiFood.Quantity = 0
                        issuanceRec.cEBTIssuedFoodList.Add(EbtiFood)
                    ElseIf itemCode.Length < 4 Then
                        Dim EbtiFood As New cEBTIssuedFood
                        EbtiFood.ID = Guid.NewGuid
                        EbtiFood.EBTI_ID = issuanceRec.ID
                        EbtiFood.DirectShipIn = False
                        EbtiFood.FirstUseDt = CType(BenefitsIssuanceData.StartDate, Date)
                        EbtiFood.FirstUseDtDate = CType(BenefitsIssuanceData.StartDate, Date)
                        EbtiFood.FirstUseDtAsSaved = CType(BenefitsIssuanceData.StartDate, Date)
                        EbtiFood.LastUseDt = CType(BenefitsIssuanceData.EndDate, Date)
                        EbtiFood.LastUseDtDate = CType(BenefitsIssuanceData.EndDate, Date)
                        EbtiFood.LastUseDtAsSaved = CType(BenefitsIssuanceData.EndDate, Date)
                        EbtiFood.Quantity = 0
                        issuanceRec.cEBTIssuedFoodList.Add(EbtiFood)
                        ' Ends this period's item codes at the first short code, so later codes of
                        ' the same period are not read. The period's unique issuance row below is
                        ' still added.
                        Exit For
                    End If
                End If
            Next
            ' One row is added per BenefitsData period, whether or not any of its codes produced
            ' food.
            Dim uniqueFood As New cEBTUniqueIssuance
            uniqueFood.ID = Guid.NewGuid
            uniqueFood.EBTI_ID = issuanceRec.ID
            uniqueFood.FirstUseDt = CType(BenefitsIssuanceData.StartDate, Date)
            uniqueFood.FirstUseDtAsSaved = CType(BenefitsIssuanceData.StartDate, Date)
            uniqueFood.FirstUseDtDate = CType(BenefitsIssuanceData.StartDate, Date)
            issuanceRec.cEBTUniqueIssuanceList.Add(uniqueFood)
        Next
        UpdatePurchasesForTRAN(CardIssuanceList)
        Return True
    End Function

    ''' <summary>
    ''' Gives a five-character code: the local agency padded to two digits, followed by the clinic
    ''' padded to three.
    ''' </summary>
    Public ReadOnly Property LAClinic() As String
        Get
            ' These defaults are used when Data is Nothing, giving "00001".
            Dim LocalAgency As Short = 0
            Dim ClinicID As Integer = 1
            If (Not Data Is Nothing) Then
                ' Looks up the current family's clinic, then its local agency; both numeric IDs
                ' come from these lookups.
                Dim ClinicList As LAClinicCountiesController.Interface.BusinessEntities.cClinicList = _laService.GetClinic(Data.CurrentFamilyClinic.Cln_ID)
                LocalAgency = _laService.GetLocalAgency(ClinicList.LA_ID).FFLocalAgencyID
                ClinicID = ClinicList.FFClinicID
            End If
            Dim stateAbbreviation As String = _sysParamService.GetSystemParameter("System.StateAbbrev").CharacterValue.Trim
            ' For this state a five-digit clinic ID holds both parts. For 10305, digits two and
            ' three give local agency 3 and the last two give clinic 5, so the result is "03005".
            ' IDs of other lengths keep the looked-up values.
            If stateAbbreviation = "UT" AndAlso ClinicID.ToString.Length = 5 Then
                LocalAgency = Convert.ToInt16(ClinicID.ToString.Substring(1, 2))
                ClinicID = Convert.ToInt32(ClinicID.ToString.Substring(3, 2))
            End If

            Return LocalAgency.ToString("00") + ClinicID.ToString("000")
        End Get

    End Property

#End Region

End Class
