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
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.CodeController.Interface.BusinessEntities
Imports TALMEBEX.CodeController.Interface.Services
Imports TALMEBEX.EBTHostController.Interface.BusinessEntities
Imports TALMEBEX.EBTHostController.Interface.Services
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

Namespace ClinicServicesDataModule.Interface.BusinessEntities

Public Class cIncomeFamily

    Public Property ActiveCardNr As Decimal?
    Public Property BFam_ID As Guid
    Public Property CardNr As Decimal?
    Public Property cEBTCardList As ClientList(Of cEBTCard)
    Public Property cEBTUndistributedFoodList As ClientList(Of cEBTUndistributedFood)
    Public Function CloneMe() As cIncomeFamily
        Throw New NotImplementedException()
    End Function
    Public ReadOnly Property CurrentActiveCard As cEBTCard
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property CurrentHotCard As cEBTCard
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public Property EconomicUnitNr As Long
    Public Property EndDt As DateTimeOffset?
    Public Property HotCardEffectiveDate As DateTimeOffset?
    Public Property HotCardNr As Decimal?
    Public Property ID As Guid
    Public ReadOnly Property MostRecentActiveCard As cEBTCard
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property MostRecentHotCard As cEBTCard
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public Property PermanantHotCard As Boolean
    Public Property TransferAvailDtTm As DateTimeOffset?
    Public Property TransferAvailDtTmAsSaved As DateTimeOffset?
    Public Property TransferAvailDtTmDate As Date?
    Public Property TransferFirstUseDt As DateTimeOffset?
    Public Property TransferFirstUseDtAsSaved As DateTimeOffset?
    Public Property TransferFirstUseDtDate As Date?
    Public Property TransferLastUseDt As DateTimeOffset?
    Public Property TransferLastUseDtAsSaved As DateTimeOffset?
    Public Property TransferLastUseDtDate As Date?
End Class


End Namespace
