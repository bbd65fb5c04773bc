Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.CodeController.Interface.BusinessEntities
Imports TALMEBEX.CodeController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports EDISDataDefinitions

''' <summary>
''' Presenter for the card balance correction popup. It shows the card's benefits, validates the
''' edits and turns the difference into adjustment records.
''' </summary>
Public Class CardBalanceCorrectionPopupPresenter
  Inherits Presenter(Of ICardBalanceCorrectionPopup)

#Region " Member variables "
  Private _cardNumber As String
  ''' <summary>
  ''' Initialized and used by the FoodCategories property.
  ''' </summary>
  ''' <remarks>Only active Category/SubCategory combinations will be stored in 
  ''' this list.
  ''' </remarks>
  Private _categories As ClientList(Of cFoodCategoryReadOnly)
  ''' <summary>
  ''' Any Products that are active are stored in this list.
  ''' </summary>
  ''' <remarks>
  ''' Initialized and used by the SubCategories property.
  ''' </remarks>
  Private _subCategories As ClientList(Of cProductReadOnly)
  Private _demographicsOnCard As Demographics
  Private _benefitsOnCard As BenefitsData
  Private _originalBenefit As BenefitsData
  Private _origBeneIndex As Integer = -1 'Used to copy benefits on card to a temp cEBTAdjustmentFood

  ''' <summary>BenefitsForDisplay is a view of the benefits on card which take all products 
  ''' that are grouped into one container and aggregates them into the Food and Cd's units so that
  ''' each Product that belongs to a Container only shows up once in the list and the units are the
  ''' summed units (in terms of the containers total units).</summary>
  Private _benefitsForDisplay As New ClientList(Of cEBTAdjustmentFood)
  ''' <summary>BenefitsForDisplayOrig should mirror BenefitsForDisplay, but only when the form is first loaded.</summary>    
  Private _benefitsForDisplayOrig As New ClientList(Of cEBTAdjustmentFood)
  Private _incomeFamily As cIncomeFamily
  Private _lastEBTIssuance As cEBTIssuance
  Private _foodAdjustments As ClientList(Of cEBTAdjustmentFood)
  Private _foodRulesService As IFoodRuleService

  Private _filteredProductList As New ClientList(Of cProductReadOnly)

  'These two member variables should not be needed for much longer.
  Private _productToContainerHashtable As New Hashtable
  Private _overwrite As Boolean '//This variable is used when cEBTAdjustmentFood is needed to specify which row to change in the FoodAdjustment list.

  Private _codeService As ICodeService
  Private _reasonCodeList As ClientList(Of cCode)

  Private _ebtDeliveryMode As String

  Private _sysParamService As ISystemParameterService
#End Region

  <ServiceDependency()> _
  Public WriteOnly Property CodeService() As ICodeService
    Set(ByVal value As ICodeService)
      _codeService = value
    End Set
  End Property

  <ServiceDependency()> _
  Public WriteOnly Property SysParamService() As ISystemParameterService
    Set(ByVal value As ISystemParameterService)
      _sysParamService = value
    End Set
  End Property

  ''' <summary>
  ''' Each read queries the system parameter service again; nothing is cached. A missing or blank
  ''' parameter falls back to "Smart Card".
  ''' </summary>
  Public ReadOnly Property EBTDeliveryMode() As String
    Get
      Dim stateAbbrev = _sysParamService.GetSystemParameter("System.StateAbbrev").CharacterValue.Trim
      Dim deliveryMode As String = String.Empty
      Dim param As cSystemParameter = _sysParamService.GetSystemParameter("EBT.EBTDeliveryMethod")
      If param IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(param.CharacterValue) Then
        deliveryMode = param.CharacterValue
      Else


        deliveryMode = "Smart Card"

      End If

      Return deliveryMode
    End Get
  End Property


  ''' <summary>
  ''' This is an exact, case-sensitive match. The "Smart Card" fallback and any other value count
  ''' as not online.
  ''' </summary>
  Public ReadOnly Property IsOnline() As Boolean
    Get
      If EBTDeliveryMode = "Online" Then
        Return True
      End If
      Return False
    End Get
  End Property

  Friend Property CardNumber() As String
    Get
      Dim cardNr As String = String.Empty
      ' With 16 or more characters, the first 16 are shown as two groups of eight and anything
      ' after them is dropped. For example, "1234567812345678" becomes "12345678-12345678".
      ' Shorter values and Nothing are returned unchanged.
      If _cardNumber IsNot Nothing AndAlso _cardNumber.Length >= 16 Then
        cardNr = _cardNumber.Substring(0, 8) + "-" + _cardNumber.Substring(8, 8)
      Else
        cardNr = _cardNumber
      End If

      Return cardNr
    End Get
    Set(ByVal value As String)
      _cardNumber = value
    End Set
  End Property

  Friend Property DemographicsOnCard() As Demographics
    Get
      Return _demographicsOnCard
    End Get
    Set(ByVal value As Demographics)
      _demographicsOnCard = value
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets a BenefitsData that represents the data that was read from the card.
  ''' </summary>
  ''' <remarks>This data represents food and cash units in terms of the smallest denominations 
  ''' possible.  For instance, cents not dollars, or ounces not containers.</remarks>
  Friend Property BenefitsOnCard() As BenefitsData
    Get
      Return _benefitsOnCard
    End Get
    Set(ByVal value As BenefitsData)
      _benefitsOnCard = value
    End Set
  End Property


  Friend Property IncomeFamily() As cIncomeFamily
    Get
      Return _incomeFamily
    End Get
    Set(ByVal value As cIncomeFamily)
      _incomeFamily = value
    End Set
  End Property

  ''' <summary>
  ''' Searches the collection of cEBTIssuance objects in the cEBTCard objects
  ''' in the participant's IncomeFamily object for the last issuance within 
  ''' the 'current benefit period'.
  ''' </summary>
  Friend ReadOnly Property LastEBTIssuance() As cEBTIssuance
    Get
      ' The result is cached only once an issuance is found. When nothing matches, the search
      ' runs again on every read. Before this runs, _benefitsOnCard must hold dates that
      ' Convert.ToDateTime can parse. An issuance qualifies when it is on an active or hot card
      ' and one of its foods has the same first-use and last-use days as the card. The latest
      ' IssueDt wins.
      If _lastEBTIssuance Is Nothing AndAlso IncomeFamily IsNot Nothing Then
        Dim start As DateTime = Convert.ToDateTime(_benefitsOnCard.StartDate)
        Dim [end] As DateTime = Convert.ToDateTime(_benefitsOnCard.EndDate)
        _lastEBTIssuance = IncomeFamily.cEBTCardList _
            .Where(Function(card) card.IsAnActiveCard OrElse card.IsAHotCard) _
            .SelectMany(Function(card) card.cEBTIssuanceList, Function(card, issue) New With {.card = card, .issue = issue}) _
            .SelectMany(Function(a) a.issue.cEBTIssuedFoodList, Function(a, food) New With {.a = a, .food = food}) _
            .Where(Function(a) a.food.FirstUseDtAsSaved.Date = start.Date AndAlso a.food.LastUseDtAsSaved.Date = [end].Date) _
            .OrderBy(Function(a) a.a.issue.IssueDt) _
            .Select(Function(a) a.a.issue) _
            .LastOrDefault()
      End If
      Return _lastEBTIssuance

    End Get
  End Property

  ''' <summary>
  ''' Gets or sets a ClientList(Of cEBTAdjustmentFood) that represents a view of the data that 
  ''' was read from the card.
  ''' </summary>
  ''' <remarks>This property name is appended with the PLIC value of "[ForDisplay]"  to describe that 
  ''' this list is aggregated data that is meant to be shown to the user.  All products that belong 
  ''' to the same container have their containers total units aggregated together in order to be 
  ''' consistent with the Food and Cash units that are meant to be recorded in the WIC database.</remarks>
  Friend ReadOnly Property BenefitsForDisplay() As ClientList(Of cEBTAdjustmentFood)
    Get
      Return _benefitsForDisplay
    End Get
  End Property

  Friend ReadOnly Property BenefitsForDisplayOrig() As ClientList(Of cEBTAdjustmentFood)
    Get
      Return _benefitsForDisplayOrig
    End Get
  End Property

  Friend Property FoodAdjustments() As ClientList(Of cEBTAdjustmentFood)
    Get
      Return _foodAdjustments
    End Get
    Set(ByVal value As ClientList(Of cEBTAdjustmentFood))
      _foodAdjustments = value
    End Set
  End Property

  <ServiceDependency()> _
Public WriteOnly Property FoodRuleService() As IFoodRuleService
    Set(ByVal value As IFoodRuleService)
      _foodRulesService = value
    End Set
  End Property

  ''' <summary>Gets all active Categories.</summary>
  ''' <value>A ClientList(Of cCategory) that contains all active Categories.</value>
  ''' <returns>A ClientList(Of cCategory) containing all active Categories.</returns>
  ''' <remarks>Active Categories are those Categories that have been flagged (in the administration screen) as active.
  ''' Since the 'SubCategories' list should only contain Categories that have active Products as children. Thus a active
  ''' Category must have active Products to be included.
  ''' </remarks>
  Friend ReadOnly Property FoodCategories() As ClientList(Of cFoodCategoryReadOnly)
    Get
      ' Loaded once and reused. ActiveFoodCategories, by contrast, queries the service on every
      ' read.
      If _categories Is Nothing Then
        'This calls gets all Categories and Products that are active and are active from the current date.
        _categories = _foodRulesService.GetFoodCategories(False, True)
      End If

      Return _categories
    End Get
  End Property

  Friend ReadOnly Property ActiveFoodCategories() As ClientList(Of cFoodCategoryReadOnly)
    Get
      Return _foodRulesService.GetFoodCategories(True, True)
    End Get
  End Property

  ''' <summary>Gets the SubCategories for adding to the GridEX control.</summary>
  ''' <value>A ClientList(Of cProduct) that will contain all SubCategories in a flat list. 
  ''' Stored in the database are subcategories which relate to food containers.</value>
  ''' <returns>A ClientList(Of cProduct) that contains all SubCategories in a flat list.</returns>
  ''' <remarks>The organization of this list is flat structured to make it easy to bind to the GridEX control.</remarks>
  Friend ReadOnly Property AllProducts() As ClientList(Of cProductReadOnly)
    Get
      If _subCategories Is Nothing Then
        _subCategories = _foodRulesService.GetProducts(False, True)
      End If
      Return _subCategories
    End Get
  End Property

  ''' <summary>Stores a ClientList(Of cProduct) of all of those Products that are related
  ''' to a particular SubCategory.</summary>
  ''' <value>ClientList(Of cProduct)</value>
  ''' <returns>A ClientList(Of cProduct) </returns>
  ''' <remarks>Client User control subscribes to the FilteredProductListChanged event and passes the event arguments to the 
  ''' GridEX control thereby re-bind the list.</remarks>
  Friend Property FilteredProductList() As ClientList(Of cProductReadOnly)
    Get
      Return _filteredProductList
    End Get
    Set(ByVal value As ClientList(Of cProductReadOnly))
      _filteredProductList = value
    End Set
  End Property

  ''' <summary>
  ''' Tells the presenter when to overwrite a Product row in the FoodAdjustments list.
  ''' </summary>
  Friend Property Overwrite() As Boolean
    Get
      Return _overwrite
    End Get
    Set(ByVal value As Boolean)
      _overwrite = value
    End Set
  End Property

  Public ReadOnly Property ReasonCodeList() As ClientList(Of cCode)
    Get
      ' Loaded once and reused for the life of the presenter.
      If _reasonCodeList Is Nothing Then
        '//Leveraging CodeController since the validation is done there - 
        '//Also adding code here is the nicer way to make sure the 
        '//code already exists. 
        'Special code:   Notes:
        'UnOpened  1317  TAX: Num of Un-opened infant formula packages OR Cts of juice
        _reasonCodeList = _codeService.GetCodeList(195, True, True).cCodeList
      End If
      Return _reasonCodeList
    End Get
  End Property


  <EventPublication("StatusUpdateWithLock", PublicationScope.Global)> _
  Public Event ShowStatusMessageWithLock As EventHandler(Of Infrastructure.Interface.EventArgs(Of String, Boolean))

  ''' <summary>
  ''' The WorkItem calls this method when the view has been successfully created and 
  ''' configured (if necessary) and is ready to display.
  ''' </summary>
  ''' <remarks>Displays a WaitPleaseWindow.</remarks>
  Public Overrides Sub OnViewReady()

    ' The True/False pair starts and then ends the locked status. DoEvents lets the message
    ' paint before the work blocks the UI thread.
    RaiseEvent ShowStatusMessageWithLock(Me, New Infrastructure.Interface.EventArgs(Of String, Boolean)("Loading Card Balance Correction...", True))
    Windows.Forms.Application.DoEvents()

    MyBase.OnViewReady()

    '//Code specific for the View
    Me.BuildBenefitsForDisplay()

    Me.View.BindData()

    ' Container lookups return Guid.Empty until this has run. Hashtable.Add throws on a repeated
    ' key, so this must run once per presenter.
    Me.BuildProductToContainerHashtable()

    RaiseEvent ShowStatusMessageWithLock(Me, New Infrastructure.Interface.EventArgs(Of String, Boolean)("Ready", False))
    Windows.Forms.Application.DoEvents()
  End Sub

  ''' <summary>
  ''' This method is used to close EligibilityView->called from presenter's CloseMyView() 
  ''' so be careful when changing this. (Used to be Public)
  ''' </summary>
  Public Sub OnCloseView()

    CloseView()

    If TypeOf View Is IDisposable Then
      'Support calling Dispose() from derived classes
      CType(View, IDisposable).Dispose()
    End If

    'This should work whether Dispose() or Dispose(ByVal disposing As Boolean) is overridden.
    Dispose()

  End Sub

  Private Sub CloseMyView(ByVal e As EventArgs(Of Boolean))
    OnCloseView()
  End Sub

  ''' <summary>
  ''' Use to rebuild the benefitsOnCard dictionary objects for  
  ''' </summary>
  Friend Sub RebuildCardBenefits()
    'Local list to use to compare the benefits for display.

    Dim correctedBenefits As ClientList(Of FIFoodQty)
    'local count also to encapsulate from the View 
    Dim currentBenefitsCount As Integer
    'Local to keep track
    Dim benefitsAsRead As New ClientList(Of FIFoodQty)

    ' Snapshot of the card as read, taken before the item lists are replaced below. The snapshot
    ' is later compared against the corrected rows. _foodAdjustments must already be set through
    ' FoodAdjustments. Records are only appended, so records from an earlier call remain in the
    ' list.
    If _benefitsOnCard IsNot Nothing AndAlso _benefitsOnCard.ItemCode IsNot Nothing Then
      For i As Integer = 0 To _benefitsOnCard.ItemCode.Count - 1
        If Not String.IsNullOrWhiteSpace(_benefitsOnCard.ItemCode(i)) Then
          Dim combinedItemCode As String = _benefitsOnCard.ItemCode(i)
          Dim itemQty As New FIFoodQty
          ' An item code is two category digits followed by three subcategory digits. For
          ' example, "02015" is category 2, subcategory 15.
          itemQty.CategoryNr = CByte(combinedItemCode.Substring(0, 2))
          itemQty.SubCategoryNr = CShort(combinedItemCode.Substring(2, 3))
          ' Smart Card units are held in hundredths. The "/" operator yields a fractional
          ' result, so "250" becomes 2.5.
          If EBTDeliveryMode = "Smart Card" Then
            itemQty.ItemQuantityDecimal = CInt(_benefitsOnCard.AvailableUnits(i)) / 100
          Else
            itemQty.ItemQuantityDecimal = CDec(_benefitsOnCard.AvailableUnits(i))
          End If

          itemQty.ContainerID = GetPConIDForFood(itemQty)
          benefitsAsRead.Add(itemQty)
        End If
      Next
    End If

    currentBenefitsCount = 0
    correctedBenefits = New ClientList(Of FIFoodQty)
    '//Erase the Benefits on Card, and rebuild. - Strategy.
    _benefitsOnCard.ItemCode = New List(Of String)
    _benefitsOnCard.AvailableUnits = New List(Of String)

    ' Every row goes into the comparison list. Direct-ship containers are left off the card
    ' itself. ItemCode and AvailableUnits share one running index, so each code stays paired
    ' with its units.
    For Each item As cEBTAdjustmentFood In _benefitsForDisplay
      Dim currentItem As New FIFoodQty


      currentItem.CategoryNr = CByte(CurrentFoodCategory(item.Ctg_ID))
      currentItem.SubCategoryNr = CShort(CurrentFoodSubcategory(item.Prod_ID))
      currentItem.ItemQuantityDecimal = item.Quantity.Value
      currentItem.ContainerID = GetPConIDForFood(currentItem)

      'Create a copy of the item before being added to correctedBenefits.
      correctedBenefits.Add(currentItem)
      'the card should be rebuilt with the latest selection
      'If it is Smart card, then update item count and unit count
      If Not IsDirectShipItem(currentItem) Then
        'Create combined item code
        Dim combinedItemCode As String = currentItem.CategoryNr.ToString().PadLeft(2, "0"c) + currentItem.SubCategoryNr.ToString().PadLeft(3, "0"c)
        'Add combined item code at current index count
        _benefitsOnCard.ItemCode.Insert(currentBenefitsCount, combinedItemCode)
        If EBTDeliveryMode = "Smart Card" Then
          ' Units are scaled back to hundredths, so 2.5 becomes 250. Convert.ToInt32 rounds a
          ' midpoint to the even value, so 234.5 becomes 234.
          _benefitsOnCard.AvailableUnits.Insert(currentBenefitsCount, Convert.ToInt32(item.Quantity * 100))
        Else
          _benefitsOnCard.AvailableUnits.Insert(currentBenefitsCount, item.Quantity)
        End If
        currentBenefitsCount = currentBenefitsCount + 1
      End If
    Next
    'If it manual, only update the benefits on card

    'Use a local ClientList for convenience.
    'DONT Initialize a local copy from the BenefitsForDisplay list.


    For Each item As FIFoodQty In correctedBenefits
      ' First pass: each corrected row is compared with the card as it was before this call,
      ' matched on ContainerID only, and the first match decides. Equal quantities add no
      ' record. Rows whose container could not be resolved all carry Guid.Empty, so they match
      ' one another.
      Dim existanceFlag As Boolean = False
      For Each temp As FIFoodQty In benefitsAsRead
        '//Special Hack: If within that container there is a product, that 
        '//if you add up the Quantities of the Products,& it amounts to the original
        '//Quantity, 
        If temp.ContainerID = item.ContainerID Then
          '//Set Exists Flag
          existanceFlag = True
          '//Is it different?
          If temp.ItemQuantityDecimal = item.ItemQuantityDecimal Then
            Exit For
          Else
            '//Set Product Qty to be 0 
            'But we need to put a negative value to the original value to keep track of change            
            Dim newvalue As New cEBTAdjustmentFood
            ' The adjustment is corrected minus card. For example, if the card held 5 and the
            ' corrected row says 3, the record carries -2.
            newvalue.Quantity = item.ItemQuantityDecimal - temp.ItemQuantityDecimal
            newvalue.Prod_ID = GetProdIDForFood(item.CategoryNr, item.SubCategoryNr)
            'New Lines of Code Starts Here
            newvalue.PCon_ID = GetPConIDForFood(item)
            newvalue.FirstUseDt = Convert.ToDateTime(_benefitsOnCard.StartDate)
            newvalue.LastUseDt = Convert.ToDateTime(_benefitsOnCard.EndDate)
            'New Lines of Code Ends Here
            _foodAdjustments.Add(newvalue)
            Exit For
          End If
        End If
      Next

      '//Didn't find a match, so set to 0
      If existanceFlag = False Then
        ' No card entry has this container, so the whole corrected quantity becomes the
        ' adjustment. For example, a newly added row of 4 gives +4.
        Dim newvalue As New cEBTAdjustmentFood
        newvalue.Quantity = item.ItemQuantityDecimal
        newvalue.Prod_ID = GetProdIDForFood(item.CategoryNr, item.SubCategoryNr)
        'New Lines of Code Starts Here
        newvalue.PCon_ID = GetPConIDForFood(item)
        newvalue.FirstUseDt = Convert.ToDateTime(_originalBenefit.StartDate)
        newvalue.LastUseDt = Convert.ToDateTime(_originalBenefit.EndDate)
        'New Lines of Code Ends Here
        _foodAdjustments.Add(newvalue)
      End If
    Next

    '//We should not only check if things are different - but also if new benefits 
    '//of a new container have been added.

    For Each item As FIFoodQty In benefitsAsRead
      ' Second pass: containers that were on the card but are absent from the corrected list. A
      ' container found in both lists was already handled by the first pass.
      Dim existanceFlag As Boolean = False
      For Each temp As FIFoodQty In correctedBenefits
        If item.ContainerID = temp.ContainerID Then
          'this means no change.
          existanceFlag = True
          Exit For
        End If
      Next

      If existanceFlag = False Then
        Dim newValue As New cEBTAdjustmentFood
        ' The removed container's whole card quantity is recorded as negative. For example, 4 on
        ' the card gives -4.
        newValue.Quantity = item.ItemQuantityDecimal * -1
        newValue.Prod_ID = GetProdIDForFood(item.CategoryNr, item.SubCategoryNr)
        'New Lines of Code Starts Here
        newValue.PCon_ID = GetPConIDForFood(item)
        newValue.FirstUseDt = Convert.ToDateTime(_originalBenefit.StartDate)
        newValue.LastUseDt = Convert.ToDateTime(_originalBenefit.EndDate)
        'New Lines of Code Ends Here
        _foodAdjustments.Add(newValue)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Looks up the last issuance's food by container. The result is False when no issuance was
  ''' found, when no food has a matching PCon_ID, or when the first match is not direct-ship.
  ''' </summary>
  Private Function IsDirectShipItem(foodItem As FIFoodQty) As Boolean
    Dim isDirectShip As Boolean = False
    If LastEBTIssuance IsNot Nothing Then
      Dim ef As cEBTIssuedFood = LastEBTIssuance.cEBTIssuedFoodList.Find(
          Function(item As cEBTIssuedFood)
            If item.PCon_ID.HasValue Then
              Return item.PCon_ID.Value = foodItem.ContainerID
            End If
            Return False
          End Function)
      If ef IsNot Nothing AndAlso ef.DirectShipIn Then
        isDirectShip = True
      End If
    End If
    Return isDirectShip
  End Function

  ''' <summary>
  ''' Builds two lists with separate objects, so edits to the display rows never reach the rows
  ''' kept as loaded. _benefitsOnCard must be set before the view is ready.
  ''' </summary>
  Private Sub BuildBenefitsForDisplay()
    'Create new instance always, not use as Clone or some other deep-copy technique.

    'at display time we need to translate the cent values into the decimal value

    _originalBenefit = _benefitsOnCard
    If _originalBenefit.ItemCode IsNot Nothing Then
      For i As Integer = 0 To _originalBenefit.ItemCode.Count - 1
        Dim combinedItemCode As String = _originalBenefit.ItemCode(i)
        If Not String.IsNullOrWhiteSpace(combinedItemCode) Then
          Dim newBenos As New cEBTAdjustmentFood
          newBenos.Category = CInt(combinedItemCode.Substring(0, 2))
          newBenos.SubCategory = CInt(combinedItemCode.Substring(2, 3))
          ' Ctg_ID and Prod_ID stay Guid.Empty when the number is not among the loaded
          ' categories or products.
          newBenos.Ctg_ID = CurrentFoodCategoryID(CByte(newBenos.Category))
          newBenos.Prod_ID = GetProdIDForFood(newBenos.Category, newBenos.SubCategory)
          If EBTDeliveryMode = "Smart Card" Then
            newBenos.Quantity = CInt(_originalBenefit.AvailableUnits(i)) / 100
          Else
            newBenos.Quantity = CDec(_originalBenefit.AvailableUnits(i))
          End If

          _benefitsForDisplay.Add(newBenos)


          Dim newBenos2 As New cEBTAdjustmentFood
          newBenos2.Category = CInt(combinedItemCode.Substring(0, 2))
          newBenos2.SubCategory = CInt(combinedItemCode.Substring(2, 3))
          newBenos2.Ctg_ID = CurrentFoodCategoryID(CByte(newBenos.Category))
          newBenos2.Prod_ID = GetProdIDForFood(newBenos.Category, newBenos.SubCategory)
          If EBTDeliveryMode = "Smart Card" Then
            newBenos2.Quantity = CInt(_originalBenefit.AvailableUnits(i)) / 100
          Else
            newBenos2.Quantity = CDec(_originalBenefit.AvailableUnits(i))
          End If

          _benefitsForDisplayOrig.Add(newBenos2)
        End If
      Next
      ' Both lists are sorted by category and then subcategory, so the display rows and the
      ' loaded rows stay in the same order.
      _benefitsForDisplay.Sort(AddressOf CompareCategoryNrandSubcategoryNr)
      _benefitsForDisplayOrig.Sort(AddressOf CompareCategoryNrandSubcategoryNr)
    End If
  End Sub

  Friend Function CompareCategoryNrandSubcategoryNr(ByVal x As cEBTAdjustmentFood, ByVal y As cEBTAdjustmentFood) As Integer
    If x Is Nothing Then
      If y Is Nothing Then
        ' If x is null and y is null, they're
        ' equal. 
        Return 0
      Else
        ' If x is null and y is not null, y
        ' is greater. 
        Return -1
      End If
    Else
      ' If x is not null...
      '
      If y Is Nothing Then
        ' ...and y is null, x is greater.
        Return 1
      Else
        ' ...and y is not null, compare the 
        ' categories, then the subcategories.
        '
        Dim xCategoryIsGreater As Boolean = x.Category > y.Category
        ' Category decides first. Subcategory is compared only when the categories are equal.
        Dim yCategoryIsGreater As Boolean = y.Category > x.Category
        If xCategoryIsGreater Then
          Return 1
        ElseIf yCategoryIsGreater Then
          Return -1
        Else
          Dim xSubCategoryIsGreater As Boolean = x.SubCategory > y.SubCategory
          Dim ySubCategoryIsGreater As Boolean = y.SubCategory > x.SubCategory
          If xSubCategoryIsGreater Then
            Return 1
          ElseIf ySubCategoryIsGreater Then
            Return -1
          Else
            Return 0
          End If
        End If
      End If
    End If
  End Function


#Region "Validate Methods"
  ''' <summary>Common method to validate the entry and view of methods or views fields, and therefore errors
  ''' can be presented to the user.</summary> 
  Public Function Validate(ByVal Reason As String, ByVal Comment As String) As Boolean
    ' The two checks run independently. When Reason is "OTHR", a Comment is also required.
    Dim result As Boolean = True

    If String.IsNullOrWhiteSpace(Reason) Then
      result = False
      Dim errorMessage As cErrorMessage
      errorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(9001)
      Dim errParams As New List(Of String)
      errParams.Add("Reason")
      errorMessage.PublicErrorDc = String.Format(errorMessage.PublicErrorDc, errParams.ToArray())
      Me.View.SetStatusBarError(errorMessage)

    End If

    If Not String.IsNullOrWhiteSpace(Reason) AndAlso Reason.IsEqual("OTHR") Then
      If String.IsNullOrWhiteSpace(Comment) Then
        result = False
        Dim errorMessage As cErrorMessage
        errorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(9012)
        Dim errParams As New List(Of String)
        errParams.Add("Comment")
        errParams.Add("Other")
        errParams.Add("Reason")
        errorMessage.PublicErrorDc = String.Format(errorMessage.PublicErrorDc, errParams.ToArray())
        Me.View.SetStatusBarError(errorMessage)

      End If
    End If

    Return result
  End Function


  ''' <summary>Overload using structure as parameter to validate the current row the user is working with before adding, editing, or updating the non-Food benefit.</summary>
  Friend Function Validate(ByRef item As cEBTAdjustmentFood) As Boolean
    Dim result As Boolean = True
    Dim hasDuplicate As Boolean = False
    Dim CategoryExpired As Boolean = False

    Dim SubcategoryExpired As Boolean = False

    ' A ByRef parameter cannot be used inside a lambda, so the lookups below use this local
    ' copy.
    Dim adjustment As cEBTAdjustmentFood = item

    Dim ActiveProduct As cProductReadOnly = Nothing
    Dim ActiveCategory As cFoodCategoryReadOnly = Nothing

    If Not item.Ctg_ID.Equals(Guid.Empty) Then
      ActiveCategory = FoodCategories.Where(Function(f) f.ID = adjustment.Ctg_ID) _
                                                   .Select(Function(f) f).FirstOrDefault
      If ActiveCategory IsNot Nothing Then
        ' To count as active, an entry must have started by today and must run to at least the
        ' last day of the current month. For a 30-day month: day 1 + 30 days - 1 day = day 30.
        Dim firstDayOfMonth As New DateTime(DateTime.Today.Year, DateTime.Today.Month, 1)
        Dim lastDayOfMonth As DateTime = firstDayOfMonth.AddDays(Convert.ToDouble(DateTime.DaysInMonth(DateTime.Today.Year, DateTime.Today.Month))).AddDays(-1)
        If ActiveCategory.EndDt.Date >= lastDayOfMonth.Date AndAlso ActiveCategory.EffectiveDt.Date <= DateTime.Now.Date Then
        Else
          CategoryExpired = True
        End If
      End If
    End If

    If Not item.Prod_ID.Equals(Guid.Empty) Then
      ActiveProduct = AllProducts.Where(Function(p) p.ID = adjustment.Prod_ID) _
                                           .Select(Function(p) p).FirstOrDefault
      If ActiveProduct IsNot Nothing Then
        Dim firstDayOfMonth As New DateTime(DateTime.Today.Year, DateTime.Today.Month, 1)
        Dim lastDayOfMonth As DateTime = firstDayOfMonth.AddDays(Convert.ToDouble(DateTime.DaysInMonth(DateTime.Today.Year, DateTime.Today.Month))).AddDays(-1)
        If ActiveProduct.EndDt.Date >= lastDayOfMonth.Date AndAlso ActiveProduct.EffectiveDt.Date <= DateTime.Now.Date Then
        Else
          SubcategoryExpired = True
        End If
      End If
    End If

    ' Duplicates are checked across the whole display list, not just this item. Only the first
    ' duplicated product is named in the error.
    Dim productList As New List(Of Guid)
    For Each food As cEBTAdjustmentFood In BenefitsForDisplay
      If food.Prod_ID <> Guid.Empty Then
        productList.Add(food.Prod_ID)
      End If
    Next

    Dim listWithDuplicates = productList.GroupBy(Function(x) x) _
                                        .Where(Function(g) g.Count > 1) _
                                        .Select(Function(y) y.Key)

    If listWithDuplicates IsNot Nothing AndAlso listWithDuplicates.Count > 0 Then
      Dim dupProduct = (From p In AllProducts()
                          Where p.ID = listWithDuplicates(0)
                          Select p).FirstOrDefault

      Dim duplicateProductError As cErrorMessage

      duplicateProductError = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(9511)
      Dim errParams As New List(Of String)
      errParams.Add(dupProduct.Name)
      errParams.Add("Adjustment List")
      duplicateProductError.PublicErrorDc = String.Format(duplicateProductError.PublicErrorDc, errParams.ToArray())
      Me.View.SetStatusBarError(duplicateProductError)


      result = False
    End If


    ' Select Case True stops at the first true case, so only one error is shown and the order of
    ' the cases sets priority. The expired checks pass when the category or product was not
    ' found in the lists. Case Else clears the status bar error.
    If result Then

      '//Conditional Validation.
      Select Case True
        Case item.Ctg_ID = Nothing OrElse item.Ctg_ID = Guid.Empty
          result = False
          Dim errorMessage As cErrorMessage
          errorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(9001)
          Dim errParams As New List(Of String)
          errParams.Add("Category Number and Name")
          errorMessage.PublicErrorDc = String.Format(errorMessage.PublicErrorDc, errParams.ToArray())
          Me.View.SetStatusBarError(errorMessage)
        Case True = If(ActiveCategory Is Nothing, False, CategoryExpired)
          result = False
          Dim errorMessage As cErrorMessage
          errorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(4846)
          Dim errParams As New List(Of String)
          errParams.Add(ActiveCategory.Name)
          errorMessage.PublicErrorDc = String.Format(errorMessage.PublicErrorDc, errParams.ToArray())
          Me.View.SetStatusBarError(errorMessage)
        Case item.Prod_ID = Nothing OrElse item.Prod_ID = Guid.Empty
          result = False
          Dim errorMessage As cErrorMessage
          errorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(9001)
          Dim errParams As New List(Of String)
          errParams.Add("Subcategory Number and Name")
          errorMessage.PublicErrorDc = String.Format(errorMessage.PublicErrorDc, errParams.ToArray())
          Me.View.SetStatusBarError(errorMessage)
        Case True = If(ActiveProduct Is Nothing, False, SubcategoryExpired)
          result = False
          Dim errorMessage As cErrorMessage
          errorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(4802)
          Dim errParams As New List(Of String)
          errParams.Add(ActiveProduct.Name)
          errorMessage.PublicErrorDc = String.Format(errorMessage.PublicErrorDc, errParams.ToArray())
          Me.View.SetStatusBarError(errorMessage)
        Case True = Not item.Quantity.HasValue
          result = False
          Dim errorMessage As cErrorMessage
          errorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(9001)
          Dim errParams As New List(Of String)
          errParams.Add("Units")
          errorMessage.PublicErrorDc = String.Format(errorMessage.PublicErrorDc, errParams.ToArray())
          Me.View.SetStatusBarError(errorMessage)
        Case Else
          Me.View.SetStatusBarError(Nothing)

      End Select
    End If

    Return result
  End Function


  ''' <summary>
  ''' The strings in parms fill the {0}, {1}, ... placeholders of the message text in order.
  ''' </summary>
  Friend Sub DisplayRequiredError(ByVal errCode As Integer, ByVal parms As List(Of String))
    Dim errorMessage As cErrorMessage
    errorMessage = WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(errCode)
    errorMessage.PublicErrorDc = String.Format(errorMessage.PublicErrorDc, parms.ToArray())
    Me.View.SetStatusBarError(errorMessage)
  End Sub
#End Region

#Region "Helper methods from other views and presenters that need to be moved"


  Private Sub BuildProductToContainerHashtable()
    For Each product As cProductReadOnly In Me.AllProducts
      If product.cProdContainerReadOnlyList.Count > 0 Then 'Only create product to container mapping if there are actually one or more containers to add to the Hashtable
        For Each container As cProdContainerReadOnly In product.cProdContainerReadOnlyList
          Me._productToContainerHashtable.Add(product.ID, container.ID)
          Exit For 'There should only be one container per product.  But in case, just map the first one.
        Next
      End If
    Next
  End Sub


  ''' <summary>
  ''' Returns Guid.Empty when the product is unknown or the container map has not yet been built.
  ''' </summary>
  Private Function GetPConIDForFood(ByRef food As cEBTAdjustmentFood) As Guid
    'I need to get the PCon for the appropriate container for this food being used
    Dim prodID As Guid = GetProdIDForFood(food.Category, food.SubCategory)

    Dim containerID As Guid = Guid.Empty

    If _productToContainerHashtable.Contains(prodID) Then
      containerID = CType(_productToContainerHashtable(prodID), Guid)
    End If

    Return containerID
  End Function

  Private Function GetPConIDForFood(ByRef food As FIFoodQty) As Guid
    'I need to get the PCon for the appropriate container for this food being used
    Dim prodID As Guid = GetProdIDForFood(food.CategoryNr, food.SubCategoryNr)

    Dim containerID As Guid = Guid.Empty

    If _productToContainerHashtable.Contains(prodID) Then
      containerID = CType(_productToContainerHashtable(prodID), Guid)
    End If

    Return containerID
  End Function


  ''' <summary>
  ''' The category number is resolved to its ID, and the subcategory number is then looked up
  ''' inside that category. The first match wins, and the result is Guid.Empty when nothing
  ''' matches.
  ''' </summary>
  Private Function GetProdIDForFood(ByVal ctg As Integer, ByVal subctg As Integer) As Guid
    Dim actualID As Guid = Guid.Empty
    '//Return the Current ProductList for the Selected FoodCategory.
    Dim ctgID As Guid = CurrentFoodCategoryID(CByte(ctg))
    Dim activeProduct = (From p In AllProducts()
                        Where p.SubCategoryNr = subctg AndAlso p.FC_ID = ctgID).FirstOrDefault
    If activeProduct IsNot Nothing Then
      actualID = activeProduct.ID
    End If

    Return actualID
  End Function

  Friend Function CurrentFoodCategoryID(ByVal ctgNr As Byte) As Guid
    Dim actualID As Guid = Guid.Empty
    Dim currentFoodCategory = (From fc As cFoodCategoryReadOnly In FoodCategories Where fc.CategoryNr = ctgNr
                              Select fc).FirstOrDefault
    If currentFoodCategory IsNot Nothing Then
      actualID = currentFoodCategory.ID
    End If

    Return actualID
  End Function

  ''' <summary>Returns the Active CategoryNumber for the User Selected Category Number.</summary>
  ''' <returns>Integer containing the actual Active Category Number.</returns>
  ''' <remarks>Supports the UI functionality that only shows Active Codes to the user.</remarks>
  Friend Function CurrentFoodCategory(ByVal ctgID As Guid) As Integer
    ' An unknown ID gives 0. RebuildCardBenefits then writes it as "00" in the item code.
    Dim actualNr As Integer = 0
    Dim foundCategory = (From fc As cFoodCategoryReadOnly In FoodCategories Where fc.ID = ctgID
                              Select fc).FirstOrDefault
    If foundCategory IsNot Nothing Then
      actualNr = foundCategory.CategoryNr
    End If

    Return actualNr
  End Function

  ''' <summary>Returns the Active SubCategoryNr for the User Selected SubCategory Number.</summary>
  ''' <returns>Integer containing the actual Active SubCategory Number.</returns>
  ''' <remarks>Supports the UI functionality that only shows Active SubCodes to the user.</remarks>
  Friend Function CurrentFoodSubcategory(ByVal prodID As Guid) As Integer
    ' An unknown ID gives 0. RebuildCardBenefits then writes it as "000" in the item code.
    Dim actualNr As Integer = 0
    Dim currentSubCategory = (From prod As cProductReadOnly In AllProducts Where prod.ID = prodID
                             Select prod).FirstOrDefault
    If currentSubCategory IsNot Nothing Then
      actualNr = currentSubCategory.SubCategoryNr
    End If

    Return actualNr
  End Function

#End Region

  'Sending only one row at the time to the grid
  Friend Function CreateFood() As cEBTAdjustmentFood
    Return New cEBTAdjustmentFood
  End Function
End Class
