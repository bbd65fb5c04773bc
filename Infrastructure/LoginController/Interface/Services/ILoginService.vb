Namespace LoginController.Interface.Services

    ''' <summary>The login session of the user signed in to the shell.</summary>
    Public Interface ILoginService

        Function GetSessionID() As Guid

        ''' <summary>The staff person ID of the signed-in user.</summary>
        Function GetStfpID() As Guid

        Function GetUserApplicationSetting() As cUserApplicationSetting

        ''' <summary>The login name of the signed-in user.</summary>
        Function GetUserID() As String

        ''' <summary>The login names of the system's users.</summary>
        Function GetUserNames() As IEnumerable(Of String)
    End Interface

End Namespace
