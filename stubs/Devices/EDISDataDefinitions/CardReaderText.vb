Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports BB.Core.Libraries.Services
Imports EDIS

Namespace EDISDataDefinitions

Public Class CardReaderText

    Public Property language As String
    Public Property readerMsg As String
    Public Property type As String
End Class


End Namespace
