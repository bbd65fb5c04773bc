Namespace EBTHostController.Interface.BusinessEntities

    ''' <summary>A CDP household's head or a CDP cardholder.</summary>
    Public Class cHouseholdPerson

        Public Property FirstName As String
        Public Property MiddleInitial As String
        Public Property LastName As String
        Public Property Suffix As String
        Public Property DateOfBirth As Date
        Public Property Gender As String
        ''' <summary>"eng" or "spa".</summary>
        Public Property LanguageCode As String
        Public Property EmailAddress As String

    End Class

End Namespace
