Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports EDIS
Imports EDISDataDefinitions

Namespace BB.Core.Libraries.Services

Public Class DeviceInformation

    Public Property Exception As String
End Class


End Namespace
