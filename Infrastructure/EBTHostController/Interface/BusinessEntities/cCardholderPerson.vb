Namespace EBTHostController.Interface.BusinessEntities

    ''' <summary>The person a Xerox card is issued to.</summary>
    Public Class cCardholderPerson

        Public Property FirstName As String
        Public Property MiddleInitial As String
        Public Property LastName As String
        Public Property DateOfBirth As Date
        Public Property EmailAddress As String

    End Class

End Namespace
