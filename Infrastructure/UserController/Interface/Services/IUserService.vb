Imports TALMEBEX.UserController.Interface.BusinessEntities

Namespace UserController.Interface.Services

    ''' <summary>The system's users.</summary>
    Public Interface IUserService

        ''' <summary>The staff person of that ID; Nothing when there is none.</summary>
        Function GetUser(ByVal stfpID As Guid) As cStaffPerson
    End Interface

End Namespace
