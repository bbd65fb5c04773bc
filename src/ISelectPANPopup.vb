' Contract the PAN selection presenter uses to show status errors on its view.
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities

Public Interface ISelectPANPopup
    Sub SetStatusBarError(ByVal errorMessage As cErrorMessage)
End Interface
