Imports TALMEBEX.Infrastructure.Interface

Namespace CSViewModule

    ''' <summary>
    ''' The presenter base of the clinic services views.
    ''' </summary>
    Public MustInherit Class ClinicServicePresenter(Of TView)
        Inherits Presenter(Of TView)

        ''' <summary>
        ''' Readies the view; the two flags are kept for the callers that pass them.
        ''' </summary>
        Public Overridable Overloads Sub OnViewReady(ByVal firstFlag As Boolean, ByVal secondFlag As Boolean)
            MyBase.OnViewReady()
        End Sub

    End Class

End Namespace
