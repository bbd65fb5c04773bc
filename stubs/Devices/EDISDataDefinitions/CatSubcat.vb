Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports BB.Core.Libraries.Services
Imports EDIS

Namespace EDISDataDefinitions

Public Class CatSubcat

    Public Property Cat As String
    Public Property CatDesc As String
    Public Property SubCat As String
    Public Property SubCatDesc As String
    Public Property UofM As String
End Class


End Namespace
