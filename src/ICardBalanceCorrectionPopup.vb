' Contract for a popup view: show a status error and rebind data.
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities

Public Interface ICardBalanceCorrectionPopup
    Sub SetStatusBarError(ByVal errorMessage As cErrorMessage)
    Sub BindData()
End Interface
