' Stand-in for the system parameter module's service: reads the parameters from parameters.xml
' in the host data folder.
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.SystemParameterController.Interface.Services

Namespace Host

    ''' <summary>
    ''' The system parameters of parameters.xml, one parameter element each. The file is read on
    ''' every call, so an edit counts from the next read on.
    ''' </summary>
    Public Class SystemParameterService
        Implements ISystemParameterService

        Public Function GetSystemParameter(ByVal name As String) As cSystemParameter Implements ISystemParameterService.GetSystemParameter
            Return HostData.Load(Of cSystemParameter)("parameters.xml", "parameter").FirstOrDefault(Function(parameter) parameter.Name = name)
        End Function

    End Class

End Namespace
