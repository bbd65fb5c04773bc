' Stand-in for the security module's service: the signed-in user's permissions from users.xml
' in the host data folder.
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.SecurityController.Interface.Services

Namespace Host

    ''' <summary>A user's access to a unit, as the security service found it.</summary>
    Public Class UnitAccess
        Implements IUnitAccess

        Private ReadOnly _canAccess As Boolean

        Public Sub New(ByVal canAccess As Boolean)
            _canAccess = canAccess
        End Sub

        Public ReadOnly Property CanAccess() As Boolean Implements IUnitAccess.CanAccess
            Get
                Return _canAccess
            End Get
        End Property
    End Class

    ''' <summary>The permissions of the user the login session of users.xml names.</summary>
    Public Class SecurityService
        Implements ISecurityService

        ''' <summary>The highest level of the user's permissions on the unit.</summary>
        Public Function GetExecutePermissionLevel(ByVal application As String, ByVal unitName As String) As Level Implements ISecurityService.GetExecutePermissionLevel
            Dim levels As List(Of Level) = Permissions(application, unitName).Select(Function(permission) permission.Level).ToList()
            If levels.Count = 0 Then
                Return Level.None
            End If
            Return levels.Max()
        End Function

        ''' <summary>
        ''' The user can access the unit when a permission on it with a level covers the agency
        ''' and clinic (a permission without them covers all).
        ''' </summary>
        Public Function GetUnitPermission(ByVal application As String, ByVal unitName As String, ByVal ffLocalAgencyID As Short?, ByVal ffClinicID As Integer?) As IUnitAccess Implements ISecurityService.GetUnitPermission
            Dim agencyID As Integer? = Nothing
            If ffLocalAgencyID.HasValue Then
                agencyID = ffLocalAgencyID.Value
            End If
            Return New UnitAccess(Permissions(application, unitName).Any(Function(permission) permission.Level <> Level.None _
                                                                             AndAlso Covers(permission.FFLocalAgencyID, agencyID) _
                                                                             AndAlso Covers(permission.FFClinicID, ffClinicID)))
        End Function

        Private Function Permissions(ByVal application As String, ByVal unitName As String) As IEnumerable(Of UserPermission)
            Dim user As StaffUser = StaffUser.SignedIn()
            If user Is Nothing Then
                Return Enumerable.Empty(Of UserPermission)()
            End If
            Return user.Permissions.Where(Function(permission) permission.Application = application AndAlso permission.UnitName = unitName)
        End Function

        ''' <summary>True when there is no limit or the value is the limit.</summary>
        Private Function Covers(ByVal limit As Integer?, ByVal value As Integer?) As Boolean
            Return Not limit.HasValue OrElse (value.HasValue AndAlso value.Value = limit.Value)
        End Function

    End Class

End Namespace
