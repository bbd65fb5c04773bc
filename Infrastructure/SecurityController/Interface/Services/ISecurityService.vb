Imports TALMEBEX.Infrastructure.Interface

Namespace SecurityController.Interface.Services

    ''' <summary>The signed-in user's permissions on the units (functions) of an application.</summary>
    Public Interface ISecurityService

        ''' <summary>The level at which the user may run the unit; Level.None when not at all.</summary>
        Function GetExecutePermissionLevel(ByVal application As String, ByVal unitName As String) As Level

        ''' <summary>Whether the user may use the unit for that local agency and clinic.</summary>
        Function GetUnitPermission(ByVal application As String, ByVal unitName As String, ByVal ffLocalAgencyID As Short?, ByVal ffClinicID As Integer?) As IUnitAccess
    End Interface

End Namespace
