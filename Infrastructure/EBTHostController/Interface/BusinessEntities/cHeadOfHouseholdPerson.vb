Namespace EBTHostController.Interface.BusinessEntities

    ''' <summary>Head of a Xerox household.</summary>
    Public Class cHeadOfHouseholdPerson

        Public Property FirstName As String
        Public Property MiddleInitial As String
        Public Property LastName As String
        Public Property DateOfBirth As Date
        Public Property EmailAddress As String

    End Class

End Namespace
