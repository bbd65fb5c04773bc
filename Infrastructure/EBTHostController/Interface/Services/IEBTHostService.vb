Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports BB.Core.Libraries.Services
Imports EDIS
Imports EDISDataDefinitions
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.Collections
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.SmartParts
Imports Microsoft.Practices.CompositeUI.WinForms
Imports Microsoft.Practices.ObjectBuilder
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.CardReaderTextController.Interface.BusinessEntities
Imports TALMEBEX.CardReaderTextController.Interface.Services
Imports TALMEBEX.ClinicProxyService
Imports TALMEBEX.ClinicServices.InvestigatorFamily.Interface.BusinessEntities
Imports TALMEBEX.ClinicServices.SimpleSearch.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.CodeController.Interface.BusinessEntities
Imports TALMEBEX.CodeController.Interface.Services
Imports TALMEBEX.EBTHostController.Interface.BusinessEntities
Imports TALMEBEX.EDISController.Interface.Services
Imports TALMEBEX.ErrorLogController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.Infrastructure.Layout
Imports TALMEBEX.Infrastructure.Library.UI
Imports TALMEBEX.LAClinicCountiesController.Interface.BusinessEntities
Imports TALMEBEX.LAClinicCountiesController.Interface.Services
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.MessageBoardModule.BusinessEntities
Imports TALMEBEX.SecurityController.Interface.Services
Imports TALMEBEX.Services.ClinicServices.BusinessObjects
Imports TALMEBEX.Services.SystemAdministration.BusinessObjects
Imports TALMEBEX.SystemAdminProxyService
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.UIOutputImageController.Interface.BusinessEntities
Imports TALMEBEX.UIOutputImageController.Interface.Services
Imports TALMEBEX.UserController.Interface.BusinessEntities
Imports TALMEBEX.UserController.Interface.Services

Namespace EBTHostController.Interface.Services

Public Interface IEBTHostService

    Function AddCardHolder(ByVal incFID As Guid, ByVal cardHolder As cCardHolder, ByVal header As cMessageHeader) As String
    Function AddCardHolder(ByVal incFID As Guid, ByVal householdID As String, ByVal eWICCardNr As String, ByVal cardholderTypeCode As String, ByVal cardholderPerson As cCardholderPerson, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String)
    Function AddEBA(ByVal incFID As Guid, ByVal household As CDP.cHousehold, ByVal header As cMessageHeader) As String
    Function AddUpdatePIN(ByVal incFID As Guid, ByVal actionCode As String, ByVal eWICCardNr As String, ByVal pinData As String, ByVal header As cMessageHeader) As String
    Function AdjustBenefits(ByVal incFID As Guid, ByVal householdBenefit As cHouseholdBenefit, ByVal header As cMessageHeader) As String
    Function AdjustBenefits(ByVal incFID As Guid, ByVal monthlyFoodBenefit As Xerox.cMonthlyFoodBenefit, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String)
    Function CreateEBA(ByVal incFID As Guid, ByVal household As Xerox.cHousehold, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String)
    Function GetBenefitBalance(ByVal incFID As Guid, ByVal householdID As String, ByVal eWICCardNr As String, ByVal startDate As Date, ByVal endDate As Date, ByVal maximumRequestedCount As Integer, ByVal security As cSecurityAuthorization) As Object
    Function GetBenefitBalance(ByVal incFID As Guid, ByVal participantID As Long?, ByVal householdID As String, ByVal eWICCardNr As String, ByVal startDate As Date, ByVal endDate As Date, ByVal header As cMessageHeader) As Object
    Function GetCardHistory(ByVal incFID As Guid, ByVal eWICCardNr As String, ByVal startDate As Date, ByVal endDate As Date, ByVal cardholderTypeCode As String, ByVal householdID As String, ByVal header As cMessageHeader) As cCDPEBTHostResponse(Of List(Of cCardHistoryResult))
    Function GetCardHoldersCards(ByVal incFID As Guid, ByVal householdID As String, ByVal eWICCardNr As String, ByVal startDate As Date, ByVal endDate As Date, ByVal s2 As String, ByVal cardholderTypeCode As String, ByVal n As Integer, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of List(Of cCardholderSearchResult))
    Function ResendMessages(ByVal incFID As Guid, ByVal hostName As String) As Long
    Function SignOn(ByVal userID As String, ByVal password As String) As Object
    Function UnlockPIN(ByVal incFID As Guid, ByVal householdID As String, ByVal eWICCardNr As String, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String)
    Function UpdateCardHolder(ByVal incFID As Guid, ByVal householdID As String, ByVal eWICCardNr As String, ByVal cardStatusCode As String, ByVal cardStatusReasonCode As String, ByVal cardStatusDate As Date, ByVal replacementCardNr As String, ByVal cardholderTypeCode As String, ByVal cardholderPerson As cCardholderPerson, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String)
    Function UpdateCardholderCard(ByVal incFID As Guid, ByVal actionCode As String, ByVal cardHolder As cCardHolder, ByVal replacementCardNr As String, ByVal effectiveDate As Date, ByVal header As cMessageHeader) As String
    Function UpdateEBA(ByVal incFID As Guid, ByVal actionCode As String, ByVal effectiveDate As Date, ByVal household As CDP.cHousehold, ByVal cardTypeCode As String, ByVal x As Object, ByVal header As cMessageHeader) As String
    Function UpdateEBA(ByVal incFID As Guid, ByVal household As Xerox.cHousehold, ByVal security As cSecurityAuthorization) As cXeroxEBTHostResponse(Of String)
End Interface


End Namespace
