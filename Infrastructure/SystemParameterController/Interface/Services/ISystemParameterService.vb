Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities

Namespace SystemParameterController.Interface.Services

    ''' <summary>The system parameters.</summary>
    Public Interface ISystemParameterService

        ''' <summary>The parameter of that name; Nothing when there is none.</summary>
        Function GetSystemParameter(ByVal name As String) As cSystemParameter
    End Interface

End Namespace
