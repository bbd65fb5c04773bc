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
Imports TALMEBEX.EBTHostController.Interface.Services
Imports TALMEBEX.EDISController.Interface.Services
Imports TALMEBEX.ErrorLogController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.Infrastructure.Control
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

Namespace Infrastructure.Interface

Public MustInherit Class Presenter(Of TView)

    Public Sub CloseView()
        Throw New NotImplementedException()
    End Sub
    Public Sub Dispose()
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub OnViewReady()
        Throw New NotImplementedException()
    End Sub
    Public Property View As TView
    Public ReadOnly Property WorkItem As WorkItem
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class


End Namespace
