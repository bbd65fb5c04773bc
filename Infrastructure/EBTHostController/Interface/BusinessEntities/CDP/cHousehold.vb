Namespace EBTHostController.Interface.BusinessEntities.CDP

    ''' <summary>A household's EBT account (EBA) at the CDP host.</summary>
    Public Class cHousehold

        ''' <summary>The economic unit number.</summary>
        Public Property HouseholdID As String
        ''' <summary>"E001" on creation, "E002" on update.</summary>
        Public Property HouseholdStatusCode As String
        ''' <summary>"H" household, "O" investigator family.</summary>
        Public Property HouseholdTypeCode As String
        Public Property HeadOfHouseholdPerson As cHouseholdPerson
        Public Property HouseholdMailingAddress As cMailingAddress

    End Class

End Namespace
