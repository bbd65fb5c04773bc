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

Public Class cBenefitFamily
    Inherits cWICBusinessObject

    Public Property AltPhoneAreaCd As String
    Public Property AltPhoneNr As String
    Public Property cFamilyAddressDeletedList As ClientList(Of cFamilyAddress)
    Public Property cFamilyAddressList As ClientList(Of cFamilyAddress)
    Public Property cFamilyMemberList As ClientList(Of cFamilyMember)
    Public Property cIncomeFamilyList As ClientList(Of cIncomeFamily)
    Public Property cSignatureImageList As ClientList(Of cSignatureImage)
    Public ReadOnly Property CurrentAddresses As ClientList(Of cFamilyAddress)
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property CurrentFamilyClinic As cFamilyClinic
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property CurrentParticipants As ClientList(Of cParticipant)
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public Property DoNotCallAlternateIn As Boolean?
    Public Property DoNotCallIn As Boolean?
    Public Property DoNotMailIn As Boolean?
    Public Property EmailAddress As String
    Public ReadOnly Property Endorser As cFamilyMember
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public Property FamilyFloatingDayToUse As Integer
    Public Property FFFamilyID As Long
    Public Function GetCurrentParticipantsWithinEconmicUnit(ByVal incomeFamily As cIncomeFamily) As ClientList(Of cParticipant)
        Throw New NotImplementedException()
    End Function
    Public Function GetIncomeFamily(ByVal incFID As Guid) As cIncomeFamily
        Throw New NotImplementedException()
    End Function
    Public Property HomePhoneAreaCd As String
    Public Property HomePhoneNr As String
    Public Property ID As Guid
    Public Property InvestigatorCd As String
    Public Property LAClinicId As String
    Public Property OutputLanguageCd As String
End Class


End Namespace
