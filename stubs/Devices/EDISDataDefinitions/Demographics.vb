Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports BB.Core.Libraries.Services
Imports EDIS

Namespace EDISDataDefinitions

Public Class Demographics

    Public Property ClinicID As String
    Public Property ClinicName As String
    Public Property FamilyID As Long
    Public Property HeadOfHouseholdFirstName As String
    Public Property HeadOfHouseholdLastName As String
    Public Property HeadOfHouseholdMiddleInitial As String
    Public Property Participants As Participant()
End Class


End Namespace
