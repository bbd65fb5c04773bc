Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports BB.Core.Libraries.Services
Imports EDIS

Namespace EDISDataDefinitions

Public Class BenefitsData

    Public Property AllUniqueBenefitIDs As List(Of Long)
    Public Property AvailableUnits As List(Of String)
    Public Property BeginDt As Date
    Public Property BenefitId As String
    Public Function Clone() As BenefitsData
        Throw New NotImplementedException()
    End Function
    Public Property EndDate As String
    Public Property FiscalYearMonth As String
    Public Property issaID As Object
    Public Property IssueDate As String
    Public Property IssueTime As String
    Public Property IssuingSiteID As String
    Public Property ItemCode As List(Of String)
    Public Property StartDate As String
End Class


End Namespace
