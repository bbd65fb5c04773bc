' Presenter for the PAN selection popup, built on ClinicServicePresenter for ISelectPANPopup. The
' view's OnLoad calls OnViewReady, which processes pending window messages before and after the
' base readiness call. It also declares globally published status and card-number events.
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.Infrastructure.Interface
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.CSViewModule
Imports System.Windows.Forms


Public Class SelectPANPopupPresenter
    Inherits CSViewModule.ClinicServicePresenter(Of ISelectPANPopup)

    <EventPublication("StatusUpdate", PublicationScope.Global)> _
    Public Event ShowStatusMessage As EventHandler(Of EventArgs(Of String))
    <EventPublication("GetCardNumber", PublicationScope.Global)> _
    Public Event GetCardNumber As EventHandler(Of EventArgs)

    Public Overrides Sub OnViewReady()
        Application.DoEvents()
        MyBase.OnViewReady(False, False)
        Application.DoEvents()
    End Sub
End Class
