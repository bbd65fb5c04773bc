Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace CodeController.Interface.BusinessEntities

    ''' <summary>A code table: its number and its codes.</summary>
    Public Class cCodeType

        Public Property CodeTableNr() As Integer

        Public Property cCodeList() As New ClientList(Of cCode)
    End Class

End Namespace
