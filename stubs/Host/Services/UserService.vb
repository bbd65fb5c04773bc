' Stand-in for the user module's service: the staff users of users.xml in the host data folder.
Imports TALMEBEX.UserController.Interface.BusinessEntities
Imports TALMEBEX.UserController.Interface.Services

Namespace Host

    ''' <summary>The staff users of users.xml.</summary>
    Public Class UserService
        Implements IUserService

        Public Function GetUser(ByVal stfpID As Guid) As cStaffPerson Implements IUserService.GetUser
            Return StaffUser.LoadAll().FirstOrDefault(Function(user) user.StfpID = stfpID)
        End Function

    End Class

End Namespace
