' Stand-in support for the host's services: the ClientList the shell's services hand out.
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace Host

    Friend Module ClientLists

        ''' <summary>The items in a new ClientList.</summary>
        Friend Function ToClientList(Of T)(ByVal items As IEnumerable(Of T)) As ClientList(Of T)
            Dim list As New ClientList(Of T)
            list.AddRange(items)
            Return list
        End Function

    End Module

End Namespace
