Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports BB.Core.Libraries.Services
Imports EDISDataDefinitions

Namespace EDIS

Public Class EDIS

    Public Function AuthenticateCard() As String
        Throw New NotImplementedException()
    End Function
    Public ReadOnly Property CardResult As CardResult
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public Function ChangePIN(ByVal attemptsAllowed As Integer) As String
        Throw New NotImplementedException()
    End Function
    Public Sub Display(ByVal text As String)
        Throw New NotImplementedException()
    End Sub
    Public Function IsTerminalDunsel() As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function PrintBenefits() As String
        Throw New NotImplementedException()
    End Function
    Public Function ReadBenefits() As List(Of BenefitsData)
        Throw New NotImplementedException()
    End Function
    Public Function ReadCardState() As CardState
        Throw New NotImplementedException()
    End Function
    Public Function ReadDemographics() As Demographics
        Throw New NotImplementedException()
    End Function
    Public Function ReadPAN() As String
        Throw New NotImplementedException()
    End Function
    Public Sub SetCardReaderText(ByVal texts As ConcurrentBag(Of CardReaderText))
        Throw New NotImplementedException()
    End Sub
    Public Sub SetCatSubcat(ByVal data As ConcurrentBag(Of CatSubcat))
        Throw New NotImplementedException()
    End Sub
    Public ReadOnly Property SupportsPrinting As Boolean
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public Function UpdateCardState() As String
        Throw New NotImplementedException()
    End Function
    Public Function VerifyPIN(ByVal attemptsAllowed As Integer) As String
        Throw New NotImplementedException()
    End Function
    Public Function WriteBenefits(ByVal benefits As List(Of BenefitsData)) As String
        Throw New NotImplementedException()
    End Function
    Public Function WriteDemographics(ByVal demographics As Demographics) As String
        Throw New NotImplementedException()
    End Function
End Class


End Namespace
