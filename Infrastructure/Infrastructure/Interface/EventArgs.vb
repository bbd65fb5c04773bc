Namespace Infrastructure.Interface

    ''' <summary>Event arguments that carry one value.</summary>
    Public Class EventArgs(Of T)
        Inherits System.EventArgs

        Public Sub New(ByVal data As T)
            Me.Data = data
        End Sub

        Public Property Data() As T
    End Class

    ''' <summary>Event arguments that carry 2 values; a handler may write them back.</summary>
    Public Class EventArgs(Of T1, T2)
        Inherits System.EventArgs

        Public Sub New(ByVal first As T1, ByVal second As T2)
            Me.First = first
            Me.Second = second
        End Sub

        Public Property First() As T1
        Public Property Second() As T2
    End Class

    ''' <summary>Event arguments that carry 3 values; a handler may write them back.</summary>
    Public Class EventArgs(Of T1, T2, T3)
        Inherits System.EventArgs

        Public Sub New(ByVal first As T1, ByVal second As T2, ByVal third As T3)
            Me.First = first
            Me.Second = second
            Me.Third = third
        End Sub

        Public Property First() As T1
        Public Property Second() As T2
        Public Property Third() As T3
    End Class

    ''' <summary>Event arguments that carry 4 values; a handler may write them back.</summary>
    Public Class EventArgs(Of T1, T2, T3, T4)
        Inherits System.EventArgs

        Public Sub New(ByVal first As T1, ByVal second As T2, ByVal third As T3, ByVal fourth As T4)
            Me.First = first
            Me.Second = second
            Me.Third = third
            Me.Fourth = fourth
        End Sub

        Public Property First() As T1
        Public Property Second() As T2
        Public Property Third() As T3
        Public Property Fourth() As T4
    End Class

    ''' <summary>Event arguments that carry 5 values; a handler may write them back.</summary>
    Public Class EventArgs(Of T1, T2, T3, T4, T5)
        Inherits System.EventArgs

        Public Sub New(ByVal first As T1, ByVal second As T2, ByVal third As T3, ByVal fourth As T4, ByVal fifth As T5)
            Me.First = first
            Me.Second = second
            Me.Third = third
            Me.Fourth = fourth
            Me.Fifth = fifth
        End Sub

        Public Property First() As T1
        Public Property Second() As T2
        Public Property Third() As T3
        Public Property Fourth() As T4
        Public Property Fifth() As T5
    End Class

End Namespace
