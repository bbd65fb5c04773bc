Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports BB.Core.Libraries.Services
Imports EDISDataDefinitions

Namespace EDIS

Public Class CardResult

    Public Property LastErrorMessage As String
    Public Property LastException As Exception
    Public Property LastSuccess As Boolean
End Class


End Namespace
