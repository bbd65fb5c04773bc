Imports Microsoft.Practices.CompositeUI

Namespace Infrastructure.Interface

    ''' <summary>
    ''' The controller of a module: built in its own work item, which it gets injected, and started
    ''' with Run.
    ''' </summary>
    Public MustInherit Class WorkItemController

        Private _workItem As WorkItem

        <ServiceDependency()> _
        Public Property WorkItem() As WorkItem
            Get
                Return _workItem
            End Get
            Set(ByVal value As WorkItem)
                _workItem = value
            End Set
        End Property

        ''' <summary>
        ''' Starts the controller once it has been built.
        ''' </summary>
        Public Overridable Sub Run()
        End Sub

    End Class

End Namespace
