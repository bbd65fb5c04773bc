Namespace Infrastructure.Interface

    ''' <summary>A user's access to a unit.</summary>
    Public Interface IUnitAccess

        ReadOnly Property CanAccess() As Boolean
    End Interface

End Namespace
