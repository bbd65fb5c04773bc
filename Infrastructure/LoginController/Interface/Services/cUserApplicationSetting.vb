Namespace LoginController.Interface.Services

    ''' <summary>How the signed-in user works: connected to the host or not.</summary>
    Public Class cUserApplicationSetting

        ''' <summary>True for a connected NDT login, which never signs on to the EBT host.</summary>
        Public Property ConnecetdNDT() As Boolean

        ''' <summary>True when the user signed in disconnected, so the EBT host is not reached.</summary>
        Public Property IsDisconnectedLogin() As Boolean
    End Class

End Namespace
