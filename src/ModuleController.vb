' Holds the shared state and service access for a work item controller that manages a family's
' benefit data and EBT (electronic benefits transfer) card handling. CAB injects the services
' through the write-only setters before any other member runs. The read-only properties either
' pass straight through to those services or fetch a system parameter or code list once and cache
' it in a private field. The current income family and family clinic are set from outside and
' drive card lookups such as EBTCardItem. The print fields hold paging state for a PrintDocument,
' and the Global event publications broadcast card-benefit and card-transaction results to any
' subscriber.
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.UIOutputImageController.Interface.BusinessEntities

Partial Public Class ModuleController
    Inherits WorkItemController
    Implements IDisposable

#Region "Members and Constants"
    Private Const BASEPATH As String = "c:\MPSCWIC\"
    Private Const ServerSideObjects As Boolean = False
    Private Const CreateEBATimeout As String = "-2"
    Private Const ChangePINSkipError As String = "-9999"
    Private _readerVerified As Boolean = False
    Private _userID As String = String.Empty
    Private _edisService As EDISController.Interface.Services.IEDISService
    Private _codeService As CodeController.Interface.Services.ICodeService
    Private Const INVALID_CARD_STATE As Integer = 505 'return code to indicate invalid card state (used for smart card)
    ' --- Variables for ModuleController 
    Private _currentIncomeFamily As ClinicServicesDataModule.Interface.BusinessEntities.cIncomeFamily
    'this is the family clinic that the user selected
    Private _familyClinic As cFamilyClinic
    Private _foodRulesService As FoodRuleController.Interface.Services.IFoodRuleService
    Private _clinicServicesDataService As ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService
    Private _laService As LAClinicCountiesController.Interface.Services.ILocalAgencyService
    Private _cardReaderTextService As CardReaderTextController.Interface.Services.ICardReaderTextService
    Private _sysParamService As SystemParameterController.Interface.Services.ISystemParameterService
    Private _cardReaderTexts As ClientList(Of CardReaderTextController.Interface.BusinessEntities.cCardReaderTextReadOnly)
    Private _hotCardListByte As ClientList(Of CodeController.Interface.BusinessEntities.cCode)
    Private _ebtStatusChangeReason As ClientList(Of CodeController.Interface.BusinessEntities.cCode)
    Private _EBTCd As cEBTCard = Nothing
    Private _displayText As String
    Private _validPANBIN As String
    Private _validPANType As String = String.Empty
    ''' <summary>
    ''' Nullable so that "not yet loaded" is distinct from a loaded value. It stays Nothing until
    ''' EBT.EDIS.PINAttemptsAllowed supplies an integer.
    ''' </summary>
    Private _pinAttemptsAllowed? As Integer
    Private _systemName As String
    Private _issuanceCycle As String
    Private _edis As EDIS.EDIS
    Private _defaultErrorMsg As String = "Details not available"
    Private _simpleSearchService As ClinicProxyService.IClinicProxyService
    Private _simpleSearchEntity As ClinicServices.SimpleSearch.Interface.BusinessEntities.cFamilySearchDatasetEntity
    Private _showingOverageAndDeceased As Boolean
    Private _ebtCardNumber As String

    'load benefits from caseload search
    Private _incFID As Guid?
    Private _agency As String
    Private _clinic As String
    Private _onlineBenefits As List(Of EDISDataDefinitions.BenefitsData)
    Private _EBTDatasetEntity As List(Of cEBTCardTransaction)
    ''' <summary>
    ''' These three collections are created when the controller is built, so code using them does
    ''' not need a null check, unlike the lazily cached lists above.
    ''' </summary>
    Private _ebtTransCodeArraylist As New ArrayList()
    Private _ebtCodeTrans As New ClientList(Of CodeController.Interface.BusinessEntities.cCode)
    Private _ebtCodesOutofCirculation As New ClientList(Of CodeController.Interface.BusinessEntities.cCode)
    Private _securityToken As String = Nothing
    Private _useEmulator As Boolean = False
    Private _retryCount As Integer
    Private _urlParam As String
    Private _emulatorSubDir As String
    Private _readCardAgain As Boolean = False
    Private _ebtHostController As TALMEBEX.EBTHostController.Interface.Services.IEBTHostService

    Private _canChangePIN As Boolean
    Private _pinPadsvc As BB.Core.Libraries.Services.Interop
    Private _benefitFamilyOnly As cBenefitFamily = Nothing

    ''' <summary>
    ''' Standard IDisposable guard flag, so that repeated Dispose calls release resources only once.
    ''' </summary>
    Private disposedValue As Boolean = False

    ''' <summary>
    ''' Paging state for printing: 40 rows per page, and both the current page and the page total
    ''' start at 1 before any data is measured.
    ''' </summary>
    Private _nRowPos As Short
    Private _totalNoOfPages As Double = 1
    Private _nRowsPerPage As Short = 40
    Private _iCurrentPage As Integer = 1
    ''' <summary>
    ''' WithEvents lets methods declared with Handles _printDocument.PrintPage and similar clauses
    ''' receive the document's events without an explicit AddHandler.
    ''' </summary>
    Private WithEvents _printDocument As New PrintDocument
    Private _grdData As New DataGridView
    Private _headerImage As cUIOutputImage
    Private _footerImage As cUIOutputImage
    Private _date As DateTime
    Private _usesAutodialer As Boolean = False
    ''' <summary>
    ''' This field has no As clause, so it is typed Object and holds a boxed Boolean rather than a
    ''' Boolean.
    ''' </summary>
    Private blnNoMoreColumnHeaders = False
#End Region

#Region "Services"
    ''' <summary>
    ''' ObjectBuilder fills each ServiceDependency setter from the WorkItem's Services collection
    ''' when the controller is built. The private fields behind them are therefore non-null only
    ''' after injection, and the properties below dereference most of them without checking.
    ''' </summary>
    <ServiceDependency()> _
    Public WriteOnly Property ClinicServicesDataService() As ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService
        Set(ByVal value As ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)
            _clinicServicesDataService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property SystemAdminService() As SystemAdminProxyService.ISystemAdminProxyService
        Set(ByVal value As SystemAdminProxyService.ISystemAdminProxyService)
            ' The system-admin proxy is stored in _msgSvc, not in a field named after this
            ' property, so code using the proxy reads _msgSvc.
            _msgSvc = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property FoodRuleService() As FoodRuleController.Interface.Services.IFoodRuleService
        Set(ByVal value As FoodRuleController.Interface.Services.IFoodRuleService)
            _foodRulesService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property laService() As LAClinicCountiesController.Interface.Services.ILocalAgencyService
        Set(ByVal value As LAClinicCountiesController.Interface.Services.ILocalAgencyService)
            _laService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property CardReaderTextService() As CardReaderTextController.Interface.Services.ICardReaderTextService
        Set(ByVal value As CardReaderTextController.Interface.Services.ICardReaderTextService)
            _cardReaderTextService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property SysParamService() As SystemParameterController.Interface.Services.ISystemParameterService
        Set(ByVal value As SystemParameterController.Interface.Services.ISystemParameterService)
            _sysParamService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property EDISService() As EDISController.Interface.Services.IEDISService
        Set(ByVal value As EDISController.Interface.Services.IEDISService)
            _edisService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property CodeService() As CodeController.Interface.Services.ICodeService
        Set(ByVal value As CodeController.Interface.Services.ICodeService)
            _codeService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property EBTHostController() As TALMEBEX.EBTHostController.Interface.Services.IEBTHostService
        Set(ByVal value As TALMEBEX.EBTHostController.Interface.Services.IEBTHostService)
            _ebtHostController = value
        End Set
    End Property
#End Region

#Region "Properties"
    Public ReadOnly Property CardReaderTexts() As ClientList(Of CardReaderTextController.Interface.BusinessEntities.cCardReaderTextReadOnly)
        Get
            ' Loaded on first read and then reused. If the service returns Nothing, the cache
            ' stays empty and the next read queries again.
            If _cardReaderTexts Is Nothing Then
                _cardReaderTexts = _cardReaderTextService.GetCardReaderTexts()
            End If
            Return _cardReaderTexts
        End Get
    End Property

    Public ReadOnly Property Data() As cBenefitFamily
        Get
            ' Not cached, so each read reflects whatever BenefitFamily the data service currently
            ' holds.
            Return _clinicServicesDataService.BenefitFamily
        End Get
    End Property

    Friend Property CurrentIncomeFamily() As ClinicServicesDataModule.Interface.BusinessEntities.cIncomeFamily
        Get
            Return _currentIncomeFamily
        End Get
        Set(ByVal value As ClinicServicesDataModule.Interface.BusinessEntities.cIncomeFamily)
            _currentIncomeFamily = value
        End Set
    End Property

    Friend Property currentFamilyClinic() As cFamilyClinic
        Get
            Return _familyClinic
        End Get
        Set(ByVal value As cFamilyClinic)
            _familyClinic = value
        End Set
    End Property

    Public ReadOnly Property AllFoodItems() As ClientList(Of cFIFoodItem)
        Get
            Return _clinicServicesDataService.FIFoodItems
        End Get
    End Property

    Friend ReadOnly Property EBTCardItem() As cEBTCard
        Get
            Dim card As cEBTCard = Nothing
            ' With no current income family the result is Nothing. Otherwise the card is looked up
            ' by its number in that family's card list.
            If _currentIncomeFamily IsNot Nothing Then
                Dim criteria As New Hashtable()
                ' The active card number is preferred. When it has no value, the hot card number
                ' is used instead, and it may also be empty, in which case the search looks for an
                ' empty CardNr.
                If CurrentIncomeFamily.ActiveCardNr.HasValue Then
                    criteria.Add("CardNr", CurrentIncomeFamily.ActiveCardNr)
                Else
                    criteria.Add("CardNr", CurrentIncomeFamily.HotCardNr)
                End If
                CurrentIncomeFamily.cEBTCardList.FindFirstInTheList(criteria, card)
            End If
            Return card
        End Get
    End Property

    Default Friend ReadOnly Property cardItem(ByVal cardNumber As String) As cEBTCardDataSetEntity
        Get
            ' The service is resolved from the WorkItem with ensureExists True, so a missing
            ' registration throws rather than returning Nothing.
            Dim dataService As ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService = WorkItem.Services.Get(Of ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)(True)
            ' Convert.ToDecimal throws a FormatException for non-numeric input such as "12AB". The
            ' call's own return value is ignored; the lookup result is read back from the
            ' service's EBTCardDataSetEntity on the next line, so the two steps must stay in this
            ' order.
            dataService.GetEBTCardByCardNumber(Convert.ToDecimal(cardNumber))
            Return dataService.EBTCardDataSetEntity
        End Get
    End Property

    Friend ReadOnly Property FoodCategories() As ClientList(Of FoodRuleController.Interface.BusinessEntities.cFoodCategoryReadOnly)
        Get
            ' Not cached, so each read calls the food rule service again.
            Return _foodRulesService.GetFoodCategories(False, False)
        End Get
    End Property

    Friend ReadOnly Property AllProducts() As ClientList(Of FoodRuleController.Interface.BusinessEntities.cProductReadOnly)
        Get
            Return _foodRulesService.GetProducts(False, False)
        End Get
    End Property

    Friend ReadOnly Property signatureList() As ClientList(Of cSignatureImage)
        Get
            ' Reaches the data service through the WorkItem rather than the injected field, and
            ' assumes BenefitFamily is already loaded.
            Return WorkItem.Services.Get(Of ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)(True).BenefitFamily.cSignatureImageList
        End Get
    End Property

    Friend ReadOnly Property ValidPANBIN() As String
        Get
            ' Cached only once a non-blank value is found, so a missing or blank parameter is
            ' looked up again on every read. The value is stored untrimmed, unlike ValidPANType.
            If String.IsNullOrWhiteSpace(_validPANBIN) Then
                Dim param As SystemParameterController.Interface.BusinessEntities.cSystemParameter = _sysParamService.GetSystemParameter("EBT.ValidPANBIN")
                If param IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(param.CharacterValue) Then
                    _validPANBIN = param.CharacterValue
                End If
            End If
            Return _validPANBIN
        End Get
    End Property

    Friend ReadOnly Property ValidPANType() As String
        Get
            If String.IsNullOrWhiteSpace(_validPANType) Then
                Dim param As SystemParameterController.Interface.BusinessEntities.cSystemParameter = _sysParamService.GetSystemParameter("EBT.ValidPANType")
                If param IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(param.CharacterValue) Then
                    ' Trimmed before caching, so a stored value with padding, such as "X  ", is
                    ' returned as "X".
                    _validPANType = param.CharacterValue.Trim()
                End If
            End If
            Return _validPANType
        End Get
    End Property

    Friend ReadOnly Property PINAttemptsAllowed() As Integer
        Get
            If Not _pinAttemptsAllowed.HasValue Then
                Dim param As SystemParameterController.Interface.BusinessEntities.cSystemParameter = _sysParamService.GetSystemParameter("EBT.EDIS.PINAttemptsAllowed")
                If param IsNot Nothing Then
                    If param.IntegerValue.HasValue Then
                        _pinAttemptsAllowed = param.IntegerValue
                    End If
                End If
            End If
            ' If the parameter is missing or has no integer, the field is still Nothing here, and
            ' reading Value on an empty Nullable throws InvalidOperationException.
            Return _pinAttemptsAllowed.Value
        End Get
    End Property

    Friend ReadOnly Property SystemName() As String
        Get
            If String.IsNullOrWhiteSpace(_systemName) Then
                Dim param As SystemParameterController.Interface.BusinessEntities.cSystemParameter = _sysParamService.GetSystemParameter("System.SystemName")
                If param IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(param.CharacterValue) Then
                    _systemName = param.CharacterValue
                End If
            End If
            Return _systemName
        End Get
    End Property

    Public ReadOnly Property WaitPeriod() As Integer
        Get
            ' Unlike the other parameter properties, this one is not cached and checks the service
            ' for Nothing. It returns 0 when the service, parameter or integer value is absent.
            Dim period As Integer = 0
            If _sysParamService IsNot Nothing Then
                Dim param As SystemParameterController.Interface.BusinessEntities.cSystemParameter = _sysParamService.GetSystemParameter("EBT.ReplaceBenefitsWaitPeriod")
                If param IsNot Nothing Then
                    If param.IntegerValue.HasValue Then
                        period = param.IntegerValue.Value
                    End If
                End If
            End If
            Return period
        End Get
    End Property

    Friend ReadOnly Property FoodIssuanceCycle() As String
        Get
            If String.IsNullOrWhiteSpace(_issuanceCycle) Then
                Dim param As SystemParameterController.Interface.BusinessEntities.cSystemParameter = _sysParamService.GetSystemParameter("FI.FoodIssuanceCycle")
                If param IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(param.CharacterValue) Then
                    _issuanceCycle = param.CharacterValue
                End If
            End If
            Return _issuanceCycle
        End Get
    End Property

    Public ReadOnly Property HotCardListByte() As ClientList(Of CodeController.Interface.BusinessEntities.cCode)
        Get
            If _hotCardListByte Is Nothing Then
                ' The code list for type 192 is cached after the first successful load. When the
                ' code type is not found, the field stays Nothing and later reads retry.
                Dim codeType As CodeController.Interface.BusinessEntities.cCodeType = _codeService.GetCodeList(192)
                If codeType IsNot Nothing Then
                    _hotCardListByte = codeType.cCodeList
                End If
            End If
            Return _hotCardListByte
        End Get
    End Property

    Public ReadOnly Property EBTStatusChangeReason() As ClientList(Of CodeController.Interface.BusinessEntities.cCode)
        Get
            If _ebtStatusChangeReason Is Nothing Then
                ' Same lazy pattern as HotCardListByte, here for code type 191.
                Dim codeType As CodeController.Interface.BusinessEntities.cCodeType = _codeService.GetCodeList(191)
                If codeType IsNot Nothing Then
                    _ebtStatusChangeReason = codeType.cCodeList
                End If
            End If
            Return _ebtStatusChangeReason
        End Get
    End Property

    Private ReadOnly Property LanguageCd() As String
        Get
            ' "ENGL" is used only when no benefit family is loaded. A loaded family with no
            ' OutputLanguageCd yields Nothing, not the default.
            Dim language As String = "ENGL"
            If Data IsNot Nothing Then
                language = Data.OutputLanguageCd
            End If
            Return language
        End Get
    End Property

    Public ReadOnly Property EBTDeliveryMode() As String
        Get
            ' "System.StateAbbrev" is read and not used; a missing parameter or value is passed over.
            _sysParamService.GetSystemParameter("System.StateAbbrev")?.CharacterValue?.Trim()
            ' "Smart Card" is returned when EBT.EBTDeliveryMethod is missing or blank. Nothing is
            ' cached, so each read makes two parameter lookups.
            Dim mode As String = "Smart Card"
            Dim param As SystemParameterController.Interface.BusinessEntities.cSystemParameter = _sysParamService.GetSystemParameter("EBT.EBTDeliveryMethod")
            If param IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(param.CharacterValue) Then
                mode = param.CharacterValue
            End If
            Return mode
        End Get
    End Property

    Private ReadOnly Property ErrorMessage() As String
        Get
            Dim message As String = String.Empty
            ' A message is built only when the last EDIS card call failed. When there is no EDIS
            ' object, no result, or a successful last call, the result is an empty string.
            If _edis IsNot Nothing AndAlso _edis.CardResult IsNot Nothing AndAlso Not _edis.CardResult.LastSuccess Then
                message = _edis.CardResult.LastErrorMessage
                ' The separator is added only when both parts exist. For example, an error message
                ' of "Timeout" with an exception message of "Port closed" gives "Timeout - Port
                ' closed", and an exception alone gives just "Port closed".
                If Not String.IsNullOrWhiteSpace(message) AndAlso Not IsNothing(_edis.CardResult.LastException) Then
                    message &= " - "
                End If
                If Not IsNothing(_edis.CardResult.LastException) Then
                    message &= _edis.CardResult.LastException.Message
                End If
            End If
            Return message
        End Get
    End Property

    Public ReadOnly Property stateAdjTransCodelist() As ClientList(Of CodeController.Interface.BusinessEntities.cCode)
        Get
            ' The code list is fetched on every read with no cache. If code type 21 is not found,
            ' accessing cCodeList throws a NullReferenceException.
            Return _codeService.GetCodeList(21).cCodeList
        End Get
    End Property

    Public ReadOnly Property laClinicAdjTransCodelist() As ClientList(Of CodeController.Interface.BusinessEntities.cCode)
        Get
            ' Same as stateAdjTransCodelist but for code type 20, with the same behaviour when the
            ' code type is absent.
            Return _codeService.GetCodeList(20).cCodeList
        End Get
    End Property
#End Region

    'Events
    <EventPublication("LoadCardBenefitsBoard", PublicationScope.Global)> _
    Public Event LoadCardBenefitsBoard As EventHandler(Of Infrastructure.Interface.EventArgs(Of Boolean))

    ''' <summary>
    ''' With Global scope, the EventBroker delivers each of these topics to every matching
    ''' EventSubscription in any WorkItem. The topic string, not the event name, is what subscribers
    ''' must match. This one carries both the card benefits and a Boolean flag in a single argument.
    ''' </summary>
    <EventPublication("ShowCardBenefits", PublicationScope.Global)> _
    Public Event ShowCardBenefits As EventHandler(Of Infrastructure.Interface.EventArgs(Of MessageBoardModule.BusinessEntities.cEBTCardBenefits, Boolean))

    ''' <summary>
    ''' Carries no data; subscribers only need to know that shown card benefits should be cleared.
    ''' </summary>
    <EventPublication("ClearCardBenefits", PublicationScope.Global)> _
    Public Event ClearCardBenefits As EventHandler(Of System.EventArgs)

    ''' <summary>
    ''' The Boolean argument reports the outcome of the card reader transaction to subscribers.
    ''' </summary>
    <EventPublication("CardReaderTransactionSuccess", PublicationScope.Global)> _
    Public Event CardReaderTransactionSuccess As EventHandler(Of Infrastructure.Interface.EventArgs(Of Boolean))

    ''' <summary>
    ''' The result of an online card transaction is passed to subscribers as a string.
    ''' </summary>
    <EventPublication("OnlineCardTransactionResult", PublicationScope.Global)> _
    Public Event OnlineCardTransactionResult As EventHandler(Of Infrastructure.Interface.EventArgs(Of String))

End Class
