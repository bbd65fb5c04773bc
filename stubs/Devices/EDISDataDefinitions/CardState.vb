Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports BB.Core.Libraries.Services
Imports EDIS

Namespace EDISDataDefinitions

Public Class CardState

    Public Property AuthorizationDate As Date
    Public Property HotListLockDate As Date
    Public Property RevocationReason As String
    Public Property StatusChangeDate As Date
    Public Property StatusChangeReason As String
End Class


End Namespace
