Imports Microsoft.Practices.CompositeUI

Namespace Infrastructure.Interface

    ''' <summary>
    ''' The presenter of a view: the view sets itself in, the work item is injected.
    ''' </summary>
    Public MustInherit Class Presenter(Of TView)
        Implements IDisposable

        Private _workItem As WorkItem
        Private _view As TView

        <ServiceDependency()> _
        Public Property WorkItem() As WorkItem
            Get
                Return _workItem
            End Get
            Set(ByVal value As WorkItem)
                _workItem = value
            End Set
        End Property

        Public Property View() As TView
            Get
                Return _view
            End Get
            Set(ByVal value As TView)
                _view = value
            End Set
        End Property

        ''' <summary>
        ''' Called by the view once it is built and ready to show.
        ''' </summary>
        Public Overridable Sub OnViewReady()
        End Sub

        ''' <summary>
        ''' Takes the view out of the work item's smart parts.
        ''' </summary>
        Public Sub CloseView()
            If _workItem IsNot Nothing AndAlso _view IsNot Nothing Then
                _workItem.SmartParts.Remove(_view)
            End If
        End Sub

        ''' <summary>
        ''' Takes the presenter out of the event broker.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _workItem IsNot Nothing Then
                _workItem.TearDown(Me)
            End If
        End Sub

    End Class

End Namespace
