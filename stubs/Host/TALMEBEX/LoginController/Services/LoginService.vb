' Stand-in for the login module's service, which the module also creates with New: the login
' session and the signed-in staff user of users.xml in the host data folder.
Imports Host
Imports TALMEBEX.LoginController.Interface.Services

Namespace TALMEBEX.LoginController.Services

    ''' <summary>The login session of users.xml and the user it names.</summary>
    Public Class LoginService
        Implements ILoginService

        Public Function GetSessionID() As Guid Implements ILoginService.GetSessionID
            Return LoginSession.Load().SessionID
        End Function

        Public Function GetStfpID() As Guid Implements ILoginService.GetStfpID
            Return LoginSession.Load().StfpID
        End Function

        Public Function GetUserApplicationSetting() As cUserApplicationSetting Implements ILoginService.GetUserApplicationSetting
            Return LoginSession.Load()
        End Function

        Public Function GetUserID() As String Implements ILoginService.GetUserID
            Return StaffUser.SignedIn().UserID
        End Function

        ''' <summary>The login names of every user in users.xml.</summary>
        Public Function GetUserNames() As IEnumerable(Of String) Implements ILoginService.GetUserNames
            Return StaffUser.LoadAll().Select(Function(user) user.UserID).ToList()
        End Function

    End Class

End Namespace
