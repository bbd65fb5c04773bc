Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports EDIS
Imports EDISDataDefinitions

Namespace BB.Core.Libraries.Services

Public Class PinInformation

    Public Property Exception As String
    Public Property Ksn As String
    Public Property PinBlock As String
End Class


End Namespace
