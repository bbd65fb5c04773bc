Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports BB.Core.Libraries.Services
Imports EDIS

Namespace EDISDataDefinitions

Public Class Participant

    Public Property CertificationDate As Date
    Public Property DateOfBirth As Date
    Public Property EndDate As Date
    Public Property FirstName As String
    Public Property LastName As String
    Public Property MiddleInitial As String
    Public Property ParticipantID As Long
End Class


End Namespace
