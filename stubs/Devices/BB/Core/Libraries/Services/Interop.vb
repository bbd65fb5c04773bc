Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports EDIS
Imports EDISDataDefinitions

Namespace BB.Core.Libraries.Services

Public Class Interop

    Public Function GetDeviceInformation(ByVal challengeID As String) As DeviceInformation
        Throw New NotImplementedException()
    End Function
    Public Function GetPinInformation(ByVal challengeID As String, ByVal prompt As String, ByVal pan As String, ByVal minLength As Integer, ByVal maxLength As Integer, ByVal flag As Boolean) As PinInformation
        Throw New NotImplementedException()
    End Function
End Class


End Namespace
