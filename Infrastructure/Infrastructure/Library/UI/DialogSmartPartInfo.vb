Imports Microsoft.Practices.CompositeUI.WinForms

Namespace Infrastructure.Library.UI

    ''' <summary>
    ''' Window settings for a dialog: the window workspace shows the smart part in a modal window,
    ''' so Show returns only once the smart part has closed.
    ''' </summary>
    Public Class DialogSmartPartInfo
        Inherits WindowSmartPartInfo

        Public Sub New()
            Me.Modal = True
        End Sub

    End Class

End Namespace
