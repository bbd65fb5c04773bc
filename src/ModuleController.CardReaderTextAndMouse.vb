' Pushes card-reader message texts and category/subcategory unit-of-measure data to the card
' reader held in _edis, raises mouse lock and unlock requests as events, and builds EBT issuance
' records for a card from its benefit data. SetCardReaderText does nothing when _edis is not set;
' otherwise it sends the reader texts first and then the joined category data.
' CreateEBTIssuanceRecord adds an issuance to the card for each issue type, then removes the item
' codes that the aggregation step flagged from the benefit lists passed in.
Imports System.Collections.Concurrent
Imports TALMEBEX.CardReaderTextController.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface

Partial Public Class ModuleController
    Inherits WorkItemController
    Implements IDisposable

#Region "Events"
#End Region

#Region "Methods"
    Private Sub SetCardReaderText()
        If _edis Is Nothing Then
            Return
        End If

        'Set CardReaderText in HH Card reader. These are messages which appear along with card transaction response. 
        Dim readerTextList As New ConcurrentBag(Of EDISDataDefinitions.CardReaderText)
        ' Each configured text becomes one reader entry carrying its type, output language and
        ' display text.
        For Each item As cCardReaderTextReadOnly In Me.CardReaderTexts
            Dim readerText As New EDISDataDefinitions.CardReaderText
            readerText.type = item.Type
            readerText.language = item.OutputLanguageCd
            readerText.readerMsg = item.DisplayText
            readerTextList.Add(readerText)
        Next

        _edis.SetCardReaderText(readerTextList)

        'get UOM from Code Table
        Dim uomList As List(Of CodeController.Interface.BusinessEntities.cCode) = _codeService.GetCodeList(CodeController.Interface.BusinessEntities.eCodes.UnitOfMeasure).cCodeList

        For Each uomItem As CodeController.Interface.BusinessEntities.cCode In uomList
            ' A description of 7 or more characters is cut to its first 5, while one of 6 or fewer
            ' stays whole. This changes the cCode objects in uomList, and the join below reads
            ' LongDc from them.
            If Not String.IsNullOrWhiteSpace(uomItem.LongDc) AndAlso uomItem.LongDc.Length > 6 Then
                uomItem.LongDc = uomItem.LongDc.Substring(0, 5)
            End If
        Next

        'Get Cat Subcat data from Food tables and Code Table for UofM combined together to build a new entity CatSubcat
        Dim catSubcatList As IEnumerable(Of EDISDataDefinitions.CatSubcat) = FoodCategories.SelectMany(Function(categoryItem) AllProducts, Function(categoryItem, subcategoryItem) New With {.categoryItem = categoryItem, .subcategoryItem = subcategoryItem}).SelectMany(Function(a) a.subcategoryItem.cProdContainerReadOnlyList, Function(a, container) New With {.joinData = a, .container = container}).SelectMany(Function(a) uomList, Function(a, codeItem) New With {a.joinData, a.container, .codeItem = codeItem}).Where(Function(a) a.joinData.subcategoryItem.FC_ID = a.joinData.categoryItem.ID _
               AndAlso a.container.ContainerSizeCd = a.codeItem.AssignedCd AndAlso Not String.IsNullOrWhiteSpace(a.codeItem.AssignedCd)).Select(Function(a) New EDISDataDefinitions.CatSubcat With {.Cat = a.joinData.categoryItem.CategoryNr.ToString, .CatDesc = a.joinData.categoryItem.ShortName, .SubCat = a.joinData.subcategoryItem.SubCategoryNr.ToString, .SubCatDesc = a.joinData.subcategoryItem.ShortName, .UofM = a.codeItem.LongDc})


        'Set CatSubcatData in HH Card Reader.
        If catSubcatList IsNot Nothing AndAlso catSubcatList.Count > 0 Then
            ' The query above cross joins categories, products, containers and units, and keeps
            ' only the rows where the product's FC_ID matches the category ID and the container
            ' size code matches a non-blank unit code. That gives one entry per matching
            ' container. The query is deferred, so both Count and this constructor run it.
            Dim catSubcatDataList As New ConcurrentBag(Of EDISDataDefinitions.CatSubcat)(catSubcatList)
            _edis.SetCatSubcat(catSubcatDataList)
        End If
    End Sub

    ''' <summary>
    ''' These four methods only raise events. Any real locking or unlocking is done by the
    ''' subscribers.
    ''' </summary>
    Private Sub LockMouse()
        RaiseEvent OnLockMouse(Me, New System.EventArgs)
    End Sub

    Private Sub UnLockMouse()
        RaiseEvent OnUnLockMouse(Me, New System.EventArgs)
    End Sub

    Private Sub TempReLockMouse()
        RaiseEvent OnTempReLockMouse(Me, New System.EventArgs)
    End Sub

    Private Sub TempUnLockMouse()
        RaiseEvent OnTempUnLockMouse(Me, New System.EventArgs)
    End Sub
 
    ''' <summary>
    ''' cardBenesList entries are changed in place, because flagged item codes are removed from
    ''' their inner lists.
    ''' </summary>
    Private Sub CreateEBTIssuanceRecord(ByVal thisIssuanceDate As Date, ByRef cardBenesList As List(Of EDISDataDefinitions.BenefitsData), ByVal CurrentCard As cEBTCard)
        'Read thru the issuance types being processed and add a benefit issuance record for each
        Dim benefitsByIssueType As New Dictionary(Of String, List(Of EDISDataDefinitions.BenefitsData))
        Dim directShipToRemove As New Hashtable
        ' There is only one issue type, "TRAN", and it maps to the whole benefit list, so the loop
        ' below runs once.
        benefitsByIssueType.Add("TRAN", cardBenesList)

        For Each ebtIssueType As String In benefitsByIssueType.Keys
            Dim newEBTIssuance As New cEBTIssuance
            newEBTIssuance.ID = Guid.NewGuid
            newEBTIssuance.EBTIssueTypeCd = ebtIssueType
            newEBTIssuance.EBTC_ID = CurrentCard.ID
            newEBTIssuance.IssueDt = thisIssuanceDate

            If Not cardBenesList Is Nothing AndAlso cardBenesList.Count > 0 Then
                ' Fills the issuance from the benefit data. It may also record entries in
                ' directShipToRemove, keyed by start date with an item code as the value, so only
                ' one code per start date can be held.
                AggregateAuditFoodItemsFromCard(benefitsByIssueType(ebtIssueType), newEBTIssuance, directShipToRemove)
            End If

            ' The issuance is added even when the benefit list is empty, so the card still gets a
            ' record for the date.
            CurrentCard.cEBTIssuanceList.Add(newEBTIssuance)
        Next

        ' Removal waits until every issuance is built, so the aggregation sees the complete lists.
        If directShipToRemove.Count > 0 Then
            For Each startDate As String In directShipToRemove.Keys
                For Each CardBeneItem As EDISDataDefinitions.BenefitsData In cardBenesList
                    If startDate = CardBeneItem.StartDate Then
                        Dim ItemCodeValue As String = directShipToRemove(startDate)
                        ' ItemCode and AvailableUnits are parallel lists, so the same index is
                        ' removed from both to keep them aligned. Only the first matching code is
                        ' removed.
                        Dim RemoveIndex = CardBeneItem.ItemCode.FindIndex(Function(Itm As String) Itm = ItemCodeValue)
                        CardBeneItem.ItemCode.RemoveAt(RemoveIndex)
                        CardBeneItem.AvailableUnits.RemoveAt(RemoveIndex)
                    End If
                Next
            Next
        End If
     
    End Sub
    
#End Region

End Class
