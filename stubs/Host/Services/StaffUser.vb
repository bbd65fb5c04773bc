' Stand-in support for the login, user and security modules' services: the staff users and the
' login session in users.xml in the host data folder.
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.UserController.Interface.BusinessEntities

Namespace Host

    ''' <summary>The login session element of users.xml: who is signed in (StfpID) and how.</summary>
    Public Class LoginSession
        Inherits cUserApplicationSetting

        Public Property SessionID() As Guid

        ''' <summary>The staff person ID of the signed-in user.</summary>
        Public Property StfpID() As Guid

        Public Shared Function Load() As LoginSession
            Return HostData.Load(Of LoginSession)(StaffUser.DataFile, "session").First()
        End Function
    End Class

    ''' <summary>A user element of users.xml: a staff person, its login name and its permissions.</summary>
    Public Class StaffUser
        Inherits cStaffPerson

        Friend Const DataFile As String = "users.xml"

        Public Property StfpID() As Guid

        ''' <summary>The login name.</summary>
        Public Property UserID() As String

        Public Property Permissions() As New List(Of UserPermission)

        Public Shared Function LoadAll() As List(Of StaffUser)
            Return HostData.Load(Of StaffUser)(DataFile, "user")
        End Function

        ''' <summary>The user the login session names; Nothing when there is none.</summary>
        Public Shared Function SignedIn() As StaffUser
            Dim stfpID As Guid = LoginSession.Load().StfpID
            Return LoadAll().FirstOrDefault(Function(user) user.StfpID = stfpID)
        End Function
    End Class

    ''' <summary>
    ''' A user's permission on a unit of an application, at a level; only for one local agency
    ''' or clinic when FFLocalAgencyID or FFClinicID is given.
    ''' </summary>
    Public Class UserPermission

        Public Property Application() As String
        Public Property UnitName() As String
        Public Property Level() As Level
        Public Property FFLocalAgencyID() As Integer?
        Public Property FFClinicID() As Integer?
    End Class

End Namespace
