Imports Microsoft.Practices.CompositeUI

Namespace Infrastructure.Interface

    ''' <summary>
    ''' A work item that builds its controller inside itself, so the controller gets this work item
    ''' and the services reached through it.
    ''' </summary>
    Public Class ControlledWorkItem(Of TController)
        Inherits WorkItem

        Private _controller As TController

        Public ReadOnly Property Controller() As TController
            Get
                Return _controller
            End Get
        End Property

        Protected Overrides Sub OnBuiltUp()
            MyBase.OnBuiltUp()
            _controller = Items.AddNew(Of TController)()
        End Sub

    End Class

End Namespace
